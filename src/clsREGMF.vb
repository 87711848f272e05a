Imports Oracle.DataAccess.Client

Namespace Global.clsREGMF

    ''' <summary>
    ''' REGMF（レジマスター）アクセスクラス。
    ''' fncSQL_DataTable_EXEC で読んだ一覧を mDBTable に持ち、fncレジ集配信_変更 で
    ''' mudtREGMF(0) のレジの mbln有効(i) が True の列だけを更新する。
    ''' </summary>
    Public Class mclsREGMF

        ''' <summary>
        ''' Connection for both methods; it has to be open before either is called, because the
        ''' class never opens it.
        ''' </summary>
        Public mcnnMate As OracleConnection
        ''' <summary>
        ''' Used only for error logging; both methods test it for Nothing, so it may be left unset.
        ''' </summary>
        Public mobjcommDB As clsCommDB.mclsCommDB

        ''' <summary>最後に読んだ一覧（最初の読込前は空の表）</summary>
        Public mDBTable As New DataTable

        ''' <summary>更新対象のレジ（要素 0 のみ使用）</summary>
        Public mudtREGMF() As Data

        ''' <summary>REGMF の列順（mbln有効 の添字）</summary>
        Private ReadOnly mstrCOL() As String = {
            "KAISYA", "TENPO", "CD", "NM", "OPEN_SW", "PC_IP", "TANMATU", "KANA", "RECV_SW",
            "RECVDATE", "RECVTIME", "RECV", "RECV_CNT",
            "EODDATE", "EODTIME", "EOD", "EOD_CNT",
            "SEND_SW", "EOD_SW",
            "SENDDATE", "SENDTIME", "SEND", "SEND_CNT"}

        ''' <summary>更新する列の指定（添字 = mstrCOL の列順）</summary>
        Public mbln有効(22) As Boolean

        ''' <summary>
        ''' Holds only the key, the RECV, EOD and SEND date, time and count fields, and TNMTNO and
        ''' PGMID; columns with no field here cannot be written by fncレジ集配信_変更.
        ''' </summary>
        Public Structure Data
            Public mintKAISYA As Integer
            Public mintTENPO As Integer
            Public mintCD As Integer
            Public mintRECVDATE As Integer
            Public mintRECVTIME As Integer
            Public mintRECV As Integer
            Public mintRECV_CNT As Integer
            Public mintEODDATE As Integer
            Public mintEODTIME As Integer
            Public mintEOD As Integer
            Public mintEOD_CNT As Integer
            Public mintSENDDATE As Integer
            Public mintSENDTIME As Integer
            Public mintSEND As Integer
            Public mintSEND_CNT As Integer
            Public mintTNMTNO As Integer
            Public mstrPGMID As String
        End Structure

        ''' <summary>
        ''' Allocating element 0 here lets callers fill mudtREGMF(0) right after construction
        ''' without a ReDim of their own.
        ''' </summary>
        Public Sub New()
            ReDim mudtREGMF(0)
        End Sub

        ''' <summary>
        ''' SELECT を実行して結果を mDBTable に入れる（列は SELECT 順、名前は別名（大文字））。
        ''' </summary>
        Public Function fncSQL_DataTable_EXEC(ByVal strSQL As String) As Boolean
            ' Rows load into a local table first, so mDBTable is replaced only on success and a
            ' failed query leaves the previous result in place.
            Dim dtb As New DataTable
            Try
                Using cmd As New OracleCommand(strSQL, mcnnMate)
                    Using dr As OracleDataReader = cmd.ExecuteReader()
                        dtb.Load(dr)
                    End Using
                End Using
                mDBTable = dtb
                Return True
            Catch ex As Exception
                If mobjcommDB IsNot Nothing Then mobjcommDB.psbログ出力ERR("mclsREGMF.fncSQL_DataTable_EXEC", strSQL, ex)
                Return False
            End Try
        End Function

        ''' <summary>
        ''' mudtREGMF(0) の KAISYA/TENPO/CD のレジについて、mbln有効(i) の列と TNMTNO/PGMID/KOSDATE/KOSTIME を更新する。
        ''' </summary>
        Public Function fncレジ集配信_変更() As Boolean
            ' Starts empty so the logger receives a defined string if an exception is raised
            ' before the statement is built.
            Dim strSQL As String = ""
            Try
                Using cmd As New OracleCommand()
                    cmd.Connection = mcnnMate
                    With mudtREGMF(0)
                        ' 列順に対応する値（Nothing の列は更新しない）
                        Dim objVal() As Object = {
                            Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing,
                            .mintRECVDATE, .mintRECVTIME, .mintRECV, .mintRECV_CNT,
                            .mintEODDATE, .mintEODTIME, .mintEOD, .mintEOD_CNT,
                            Nothing, Nothing,
                            .mintSENDDATE, .mintSENDTIME, .mintSEND, .mintSEND_CNT}

                        ' The audit columns are always set, so even with no flag on the statement
                        ' still touches the row and returns True when the row exists.
                        strSQL = "UPDATE REGMF SET TNMTNO = :TNMTNO, PGMID = :PGMID, KOSDATE = :KOSDATE, KOSTIME = :KOSTIME"
                        cmd.Parameters.Add("TNMTNO", .mintTNMTNO)
                        ' A Nothing program ID is bound as an empty string.
                        cmd.Parameters.Add("PGMID", If(.mstrPGMID, ""))
                        cmd.Parameters.Add("KOSDATE", CInt(Now.ToString("yyyyMMdd")))
                        cmd.Parameters.Add("KOSTIME", CInt(Now.ToString("HHmmss")))
                        ' Stops at the shorter array; mbln有効, mstrCOL and objVal each have 23
                        ' entries, so every index is checked.
                        For i As Integer = 0 To Math.Min(mbln有効.Length, objVal.Length) - 1
                            ' A column needs both its flag and a value: slots 0 to 8 and 17 to 18
                            ' hold Nothing, so KAISYA through RECV_SW, SEND_SW and EOD_SW are
                            ' never set even if flagged. Example: flags 9 and 10 alone append ",
                            ' RECVDATE = :RECVDATE, RECVTIME = :RECVTIME".
                            If mbln有効(i) AndAlso objVal(i) IsNot Nothing Then
                                strSQL &= ", " & mstrCOL(i) & " = :" & mstrCOL(i)
                                cmd.Parameters.Add(mstrCOL(i), objVal(i))
                            End If
                        Next
                        ' Key parameters are added last to match their place after the SET list,
                        ' since ODP.NET binds by position unless BindByName is set.
                        strSQL &= " WHERE KAISYA = :KAISYA AND TENPO = :TENPO AND CD = :CD"
                        cmd.Parameters.Add("KAISYA", .mintKAISYA)
                        cmd.Parameters.Add("TENPO", .mintTENPO)
                        cmd.Parameters.Add("CD", .mintCD)
                    End With
                    cmd.CommandText = strSQL
                    ' CommandText is assigned only after the loop because the SET list depends on
                    ' the flags; True means at least one row matched the key.
                    Return cmd.ExecuteNonQuery() > 0
                End Using
            Catch ex As Exception
                If mobjcommDB IsNot Nothing Then mobjcommDB.psbログ出力ERR("mclsREGMF.fncレジ集配信_変更", strSQL, ex)
                Return False
            End Try
        End Function

    End Class

End Namespace
