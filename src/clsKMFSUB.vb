Imports Oracle.DataAccess.Client

Namespace Global.clsKMFSUB

    ''' <summary>
    ''' 顧客SUBマスター(KMFSUB、キー KAISYA・CD = 顧客番号)。VALUE1 は売上個数の累計。
    ''' 接続は mobjcommDB.mcnnMate を使う。
    ''' </summary>
    Public Class mclsKMFSUB

        ''' <summary>
        ''' Supplies both the connection mcnnMate and the error logger for fncUpdateVALUE1, so it
        ''' has to be assigned before that method runs.
        ''' </summary>
        Public mobjcommDB As clsCommDB.mclsCommDB

        ''' <summary>
        ''' 伝票 objURTZ の売上個数 (明細 1～mintM_udt_Max のうち商品行 (JAN＞0) で、分割セットの構成品
        ''' (BGYO≠0) を除いた KOSU の合計) を、会社 mintKaisya・顧客番号 mudtKey.lngKYAKU の VALUE1 に足す。
        ''' 行が無ければ作る。成功で True。intMode は使わない (呼出元は 0)。
        ''' </summary>
        Public Function fncUpdateVALUE1(ByVal objURTZ As clsURTZ.ClsURTZ, ByVal intMode As Integer) As Boolean
            Dim decKOSU As Decimal = 0
            ' Lines are read from index 1 to mintM_udt_Max, so element 0 is never counted.
            ' Example: a line with JAN 45, BGYO 0 and KOSU 2, a set component with BGYO 1 and KOSU
            ' 1, and a line with JAN 0 and KOSU 5 give decKOSU 2.
            For i As Integer = 1 To objURTZ.mintM_udt_Max
                With objURTZ.mudtM(i)
                    If .lngJAN > 0 AndAlso .intBGYO = 0 Then decKOSU += .decKOSU
                End With
            Next

            Dim intDate As Integer = CInt(Format(Now, "yyyyMMdd"))
            Dim intTime As Integer = CInt(Format(Now, "HHmmss"))
            ' The increment is done in SQL through NVL, so a row whose VALUE1 is NULL starts from
            ' 0 instead of staying NULL.
            Dim strSQL As String = "UPDATE KMFSUB SET VALUE1 = NVL(VALUE1, 0) + :VALUE1, HENDATE = :HENDATE, KOSDATE = :KOSDATE," &
                                   " KOSTIME = :KOSTIME, TNMTNO = :TNMTNO, PGMID = :PGMID WHERE KAISYA = :KAISYA AND CD = :CD"
            Try
                ' Parameters are added in placeholder order because ODP.NET binds by position
                ' unless BindByName is set.
                Using cmd As New OracleCommand(strSQL, mobjcommDB.mcnnMate)
                    cmd.Parameters.Add("VALUE1", decKOSU)
                    cmd.Parameters.Add("HENDATE", intDate)
                    cmd.Parameters.Add("KOSDATE", intDate)
                    cmd.Parameters.Add("KOSTIME", intTime)
                    cmd.Parameters.Add("TNMTNO", objURTZ.mintTNMTNO)
                    cmd.Parameters.Add("PGMID", objURTZ.mstrPGMID)
                    cmd.Parameters.Add("KAISYA", objURTZ.mintKaisya)
                    cmd.Parameters.Add("CD", objURTZ.mudtKey.lngKYAKU)
                    ' Zero rows updated means no row exists yet for this company and customer, so
                    ' control falls through to the INSERT; returning inside Using still disposes
                    ' the command.
                    If cmd.ExecuteNonQuery() > 0 Then Return True
                End Using

                ' strSQL is overwritten here, so the Catch logs whichever statement was running
                ' when the exception came. A new row starts VALUE1 at decKOSU and stamps SETDATE
                ' instead of HENDATE.
                strSQL = "INSERT INTO KMFSUB (KAISYA, CD, VALUE1, SETDATE, KOSDATE, KOSTIME, TNMTNO, PGMID)" &
                         " VALUES (:KAISYA, :CD, :VALUE1, :SETDATE, :KOSDATE, :KOSTIME, :TNMTNO, :PGMID)"
                Using cmd As New OracleCommand(strSQL, mobjcommDB.mcnnMate)
                    cmd.Parameters.Add("KAISYA", objURTZ.mintKaisya)
                    cmd.Parameters.Add("CD", objURTZ.mudtKey.lngKYAKU)
                    cmd.Parameters.Add("VALUE1", decKOSU)
                    cmd.Parameters.Add("SETDATE", intDate)
                    cmd.Parameters.Add("KOSDATE", intDate)
                    cmd.Parameters.Add("KOSTIME", intTime)
                    cmd.Parameters.Add("TNMTNO", objURTZ.mintTNMTNO)
                    cmd.Parameters.Add("PGMID", objURTZ.mstrPGMID)
                    Return cmd.ExecuteNonQuery() = 1
                End Using
            Catch ex As Exception
                mobjcommDB.psbログ出力ERR("clsKMFSUB.fncUpdateVALUE1", strSQL, ex)
                Return False
            End Try
        End Function

    End Class

End Namespace
