Imports Oracle.DataAccess.Client

Namespace Global.clsSYSTM

    ''' <summary>
    ''' SYSTM（システムマスター）アクセスクラス。キーは KAISYA。
    ''' </summary>
    Public Class mclsSYSTM

        ''' <summary>
        ''' Must be open before fncシステム_get runs, since the query executes on it directly and
        ''' outside any transaction.
        ''' </summary>
        Public mcnnMate As OracleConnection
        ''' <summary>
        ''' Used only to log query errors; when it is Nothing, a failed read returns False without
        ''' logging.
        ''' </summary>
        Public mobjcommDB As clsCommDB.mclsCommDB

        ''' <summary>読込対象（要素 0 のみ使用）</summary>
        Public mudtSYSTM() As Data

        ''' <summary>
        ''' Holds one SYSTM row; fncシステム_get fills every member except mintKAISYA, which is the key
        ''' the caller sets first.
        ''' </summary>
        Public Structure Data
            Public mintKAISYA As Integer
            ''' <summary>端数処理 0 四捨五入, 1 五捨六入, 2 切り上げ, 3 切り捨て</summary>
            Public mintHASU As Integer
            ''' <summary>終了時刻 HHmm</summary>
            Public mintS_TIME As Integer
            ''' <summary>ジャーナル出力フォルダー</summary>
            Public mstrJANALDIR As String
            ''' <summary>1 単一税率, 2 複数税率, 3 混在</summary>
            Public mintMULTI_TAX As Integer
        End Structure

        Public Sub New()
            subシステム_Clear_All()
        End Sub

        ''' <summary>
        ''' ReDim without Preserve drops every value, including mintKAISYA, so the key must be set
        ''' again after a clear.
        ''' </summary>
        Public Sub subシステム_Clear_All()
            ReDim mudtSYSTM(0)
            mudtSYSTM(0).mstrJANALDIR = ""
        End Sub

        ''' <summary>
        ''' mudtSYSTM(0).mintKAISYA の行を読む。無い時・エラーの時は False。
        ''' </summary>
        Public Function fncシステム_get() As Boolean
            ' NVL turns NULL numbers into 0; JANALDIR has no NVL, so a NULL folder arrives as
            ' DBNull and ToString below yields an empty string.
            Dim strSQL As String = "SELECT NVL(HASU,0) AS HASU, NVL(S_TIME,0) AS S_TIME, JANALDIR, NVL(MULTI_TAX,0) AS MULTI_TAX" &
                                   " FROM SYSTM WHERE KAISYA = :KAISYA"
            Try
                Using cmd As New OracleCommand(strSQL, mcnnMate)
                    cmd.Parameters.Add("KAISYA", mudtSYSTM(0).mintKAISYA)
                    Using dr As OracleDataReader = cmd.ExecuteReader()
                        ' When no row is found, the fields keep whatever they held before, because
                        ' nothing is reset in this method.
                        If Not dr.Read() Then Return False
                        mudtSYSTM(0).mintHASU = CInt(dr.Item("HASU"))
                        mudtSYSTM(0).mintS_TIME = CInt(dr.Item("S_TIME"))
                        mudtSYSTM(0).mstrJANALDIR = dr.Item("JANALDIR").ToString()
                        mudtSYSTM(0).mintMULTI_TAX = CInt(dr.Item("MULTI_TAX"))
                    End Using
                End Using
                Return True
            Catch ex As Exception
                If mobjcommDB IsNot Nothing Then mobjcommDB.psbログ出力ERR("mclsSYSTM.fncシステム_get", strSQL, ex)
                Return False
            End Try
        End Function

    End Class

End Namespace
