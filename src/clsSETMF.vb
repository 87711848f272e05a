Imports Oracle.DataAccess.Client

Namespace Global.clsSETMF

    ''' <summary>
    ''' SETMF（セット構成マスター）アクセスクラス。親 JAN（CD）の構成品を GYO 順に読む。
    ''' </summary>
    Public Class mclsSETMF

        ''' <summary>
        ''' Has to be open before fncGetAll; the class never opens it.
        ''' </summary>
        Public mcnnMate As OracleConnection
        Public mobjcommDB As clsCommDB.mclsCommDB

        ''' <summary>
        ''' mintKaisya, mintTenpo and mlngCd form the key fncGetAll reads, so they must be set
        ''' before each call.
        ''' </summary>
        Public mintKaisya As Integer
        Public mintTenpo As Integer
        ''' <summary>親 JAN</summary>
        Public mlngCd As Long

        ''' <summary>構成品（1 から fncGetAll の件数まで。0 は未使用）</summary>
        Public mudtSETMF() As Data

        ''' <summary>
        ''' Fields receive the NVL'd values of the SELECT, so a NULL column arrives as 0.
        ''' </summary>
        Public Structure Data
            Public mintGYO As Integer
            Public mlngJAN As Long
            Public mdecKOSU As Decimal
            Public mdecDKIN As Decimal
            Public mdecDKINS As Decimal
            Public mdecUKIN As Decimal
            Public mdecUKINS As Decimal
        End Structure

        Public Sub New()
            ReDim mudtSETMF(0)
        End Sub

        ''' <summary>
        ''' mintKaisya, mintTenpo, mlngCd の構成品を mudtSETMF(1..n) に読み、件数 n を返す。
        ''' セットでなければ 0、エラーは -1。
        ''' </summary>
        Public Function fncGetAll() As Integer
            ' NVL turns NULL columns into 0 so the CInt, CLng and CDec conversions below never see
            ' DBNull; ORDER BY GYO makes array order follow GYO.
            Dim strSQL As String = "SELECT NVL(GYO,0) AS GYO, NVL(JAN,0) AS JAN, NVL(KOSU,0) AS KOSU," &
                                   " NVL(DKIN,0) AS DKIN, NVL(DKINS,0) AS DKINS, NVL(UKIN,0) AS UKIN, NVL(UKINS,0) AS UKINS" &
                                   " FROM SETMF WHERE KAISYA = :KAISYA AND TENPO = :TENPO AND CD = :CD ORDER BY GYO"
            Dim lst As New List(Of Data)
            ' Reset before the query so that on error or with no rows the array holds only the
            ' unused element 0.
            ReDim mudtSETMF(0)
            Try
                Using cmd As New OracleCommand(strSQL, mcnnMate)
                    cmd.Parameters.Add("KAISYA", mintKaisya)
                    cmd.Parameters.Add("TENPO", mintTenpo)
                    cmd.Parameters.Add("CD", mlngCd)
                    Using dr As OracleDataReader = cmd.ExecuteReader()
                        While dr.Read()
                            Dim udt As New Data
                            udt.mintGYO = CInt(dr.Item("GYO"))
                            udt.mlngJAN = CLng(dr.Item("JAN"))
                            udt.mdecKOSU = CDec(dr.Item("KOSU"))
                            udt.mdecDKIN = CDec(dr.Item("DKIN"))
                            udt.mdecDKINS = CDec(dr.Item("DKINS"))
                            udt.mdecUKIN = CDec(dr.Item("UKIN"))
                            udt.mdecUKINS = CDec(dr.Item("UKINS"))
                            lst.Add(udt)
                        End While
                    End Using
                End Using
            Catch ex As Exception
                If mobjcommDB IsNot Nothing Then mobjcommDB.psbログ出力ERR("mclsSETMF.fncGetAll", strSQL, ex)
                ' On error the rows read so far are discarded and mudtSETMF keeps just element 0.
                Return -1
            End Try
            ' Sized to Count so slots 1 to n hold the rows. Example: three rows go into
            ' mudtSETMF(1) to (3) in GYO order and 3 is returned; the index is a position, not the
            ' GYO value.
            ReDim mudtSETMF(lst.Count)
            For i As Integer = 0 To lst.Count - 1
                mudtSETMF(i + 1) = lst(i)
            Next
            Return lst.Count
        End Function

    End Class

End Namespace
