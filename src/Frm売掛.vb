Imports Oracle.DataAccess.Client

Namespace Global.Frm売掛

    ''' <summary>
    ''' 売掛残：顧客の売掛残高を保存済みの売上伝票（URTZT の支払行）から求める。
    ''' </summary>
    Public Class cls売掛

        ''' <summary>
        ''' Supplied by the caller and never opened or closed here, so it must already be open when
        ''' Get売掛残 runs.
        ''' </summary>
        Private mcnnMate As OracleConnection

        Public Sub New(ByVal cnnMate As OracleConnection)
            mcnnMate = cnnMate
        End Sub

        ''' <summary>
        ''' 顧客番号 lngKYAKU の売掛残（会社 gintNowKaisya、削除されていない伝票）。
        '''   ＋ 売掛の支払行：DKUBN が名称（SNAME MAIN 7）に「売掛」を含む支払手段の DATA1（返品はマイナスで減る）
        '''   － 入金：取引区分 30 の伝票の支払行（DKUBN 1～20）の DATA1
        ''' lngCCD・intMode は使わない（呼び出しは常に 0）。読めなければ 0。
        ''' </summary>
        Public Function Get売掛残(ByVal lngKYAKU As Long, ByVal lngCCD As Long, ByVal intMode As Integer) As Decimal
            ' One pass sums both kinds of row with opposite signs. For example, a 売掛 sale of 5000,
            ' a 売掛 return of -1000 and a KUBN 30 deposit of 3000 give 5000 - 1000 - 3000 = 1000,
            ' and COALESCE turns the no-row case into 0.
            Dim strSQL As String = "SELECT COALESCE(SUM(CASE WHEN KUBN = 30 THEN -DATA1 ELSE DATA1 END), 0) FROM URTZT" &
                " WHERE KAISYA = :KAISYA AND KYAKU = :KYAKU AND DELDATE = 0 AND DKUBN BETWEEN 1 AND 20" &
                " AND (KUBN = 30 OR DKUBN IN (SELECT SUB FROM SNAME WHERE KAISYA = :KAISYA2 AND MAIN = 7 AND NM LIKE '%売掛%'))"
            Try
                Using cmd As New OracleCommand(strSQL, mcnnMate)
                    ' Parameters are added in placeholder order because ODP.NET binds by position
                    ' unless BindByName is set, which is also why the company is bound twice under
                    ' two names.
                    cmd.Parameters.Add("KAISYA", H0103MT.gintNowKaisya)
                    cmd.Parameters.Add("KYAKU", lngKYAKU)
                    cmd.Parameters.Add("KAISYA2", H0103MT.gintNowKaisya)
                    Return CDec(cmd.ExecuteScalar())
                End Using
            Catch ex As Exception
                H0103MT.gobjCommDB.psbログ出力ERR("Get売掛残", strSQL, ex)
                Return 0
            End Try
        End Function

    End Class

End Namespace
