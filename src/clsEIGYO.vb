Imports Oracle.DataAccess.Client

Namespace Global.clsEIGYO

    ''' <summary>
    ''' EIGYO（営業日）アクセスクラス。キーは KAISYA, TENPO, YMD。
    ''' </summary>
    Public Class mclsEIGYO

        ''' <summary>
        ''' Must be an open connection assigned by the caller.
        ''' </summary>
        Public mcnnMate As OracleConnection
        Public mobjcommDB As clsCommDB.mclsCommDB

        ' キー
        Public mintKAISYA As Integer
        Public mintTENPO As Integer
        Public mintYMD As Integer
        ' 曜日（日…土）
        Public mstrYOUBI As String = ""
        ' 天気
        Public mintTENKICD1 As Integer
        ' 更新端末・プログラム
        Public mintTNMTNO As Integer
        ''' <summary>
        ''' Written as given; Nothing becomes an empty string on insert.
        ''' </summary>
        Public mstrPGMID As String = ""

        ''' <summary>
        ''' データ列（天気）をクリアする。キー・曜日・端末・プログラムは呼出側が先に設定するので残す。
        ''' </summary>
        Public Sub sub_Clear_All()
            mintTENKICD1 = 0
        End Sub

        ''' <summary>
        ''' EIGYO に 1 行追加する。エラーの時は False。
        ''' </summary>
        Public Function Fnc新規作成() As Boolean
            ' HENDATE and KOSDATE both take today's date from the local clock, not from
            ' mclsCommDB.mintSYSDATE.
            Dim strSQL As String = "INSERT INTO EIGYO (KAISYA, TENPO, YMD, YOUBI, TENKICD1, HENDATE, KOSDATE, KOSTIME, TNMTNO, PGMID)" &
                                   " VALUES (:KAISYA, :TENPO, :YMD, :YOUBI, :TENKICD1, :HENDATE, :KOSDATE, :KOSTIME, :TNMTNO, :PGMID)"
            Try
                Using cmd As New OracleCommand(strSQL, mcnnMate)
                    ' Parameters are added in placeholder order for positional binding.
                    cmd.Parameters.Add("KAISYA", mintKAISYA)
                    cmd.Parameters.Add("TENPO", mintTENPO)
                    cmd.Parameters.Add("YMD", mintYMD)
                    ' If(x, "") sends an empty string when the field has been set to Nothing.
                    cmd.Parameters.Add("YOUBI", If(mstrYOUBI, ""))
                    cmd.Parameters.Add("TENKICD1", mintTENKICD1)
                    cmd.Parameters.Add("HENDATE", CInt(Now.ToString("yyyyMMdd")))
                    cmd.Parameters.Add("KOSDATE", CInt(Now.ToString("yyyyMMdd")))
                    cmd.Parameters.Add("KOSTIME", CInt(Now.ToString("HHmmss")))
                    cmd.Parameters.Add("TNMTNO", mintTNMTNO)
                    cmd.Parameters.Add("PGMID", If(mstrPGMID, ""))
                    ' True only when exactly one row was inserted; any database error goes to the
                    ' Catch and yields False.
                    Return cmd.ExecuteNonQuery() = 1
                End Using
            Catch ex As Exception
                ' Logging is skipped when mobjcommDB was never assigned.
                If mobjcommDB IsNot Nothing Then mobjcommDB.psbログ出力ERR("mclsEIGYO.Fnc新規作成", strSQL, ex)
                Return False
            End Try
        End Function

    End Class

End Namespace
