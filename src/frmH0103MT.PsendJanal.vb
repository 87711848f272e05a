' Moves data between database tables, register folders and journal files, showing progress on the
' form's status labels. Make_EtcTable and fncMake_PSEND tag a company's (or store's) rows with
' PGMID 'H0103MT', read them through per-table SQL builders, append them to each target register's
' folder, then delete only the tagged rows. subSyori_Handy polls the handy folder and its IP-named
' subfolders for incoming files. Syori_Janal renames a journal file and merges its lines into .JNL
' files through AppendJanal, which skips lines whose key MakeIndex has already loaded into the
' shared mlngKey array, so MakeIndex must rerun whenever the target file changes.
Imports System.IO

Partial Public Class frmH0103MT
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' その他テーブル作成処理
    ''' </summary>
    ''' <param name="intKaisya">会社コード</param>
    ''' <param name="dtbRegmf">登録マスター</param>
    ''' <remarks></remarks>
    Private Sub Make_EtcTable(ByVal intKaisya As Integer, _
                                ByVal dtbRegMf As DataTable)
        Dim strSQL As String = ""               'SQL文、MAX(SEQNO)取得用
        Dim strSub As String = ""               'SQL文、その他
        Dim intMestUpdateCount As Integer = 0
        Dim intQueryUpdateCount As Integer = 0
        Dim sqlCmd As String = ""
        Dim i As Integer
        Dim intWork As Integer = 0

        'テーブル配列の生成
        Dim MakeTBL() As String = {"SBUMON", "STANTO", "SSNAME", "SKMF", "SBUNRI", "STAXMF", "STRANS"}

        ' One Try covers the whole loop, so an exception in any table is logged and the tables
        ' after it in MakeTBL are not processed in this call.
        Try

            ' Tables are handled in array order, and each one that has tagged rows is read,
            ' written out and deleted on its own.
            For i = 0 To MakeTBL.Length - 1

                '宅転送テーブル（STRANS）が存在しない場合は飛ばす
                If MakeTBL(i) = "STRANS" Then
                    sqlCmd = ""
                    sqlCmd = sqlCmd + " SELECT "
                    sqlCmd = sqlCmd + "       1"
                    sqlCmd = sqlCmd + " FROM  USER_TABLES "
                    sqlCmd = sqlCmd + " WHERE TABLE_NAME = '" & MakeTBL(i) & "'"
                    ' A result below 1 from the USER_TABLES query is taken as the table being
                    ' absent. Only STRANS gets this check; the other six tables are updated
                    ' directly.
                    intWork = fncExecuteRead(sqlCmd)
                    If intWork < 1 Then
                        Continue For
                    End If
                End If

                '該当レコードが存在するかチェック
                sqlCmd = ""
                ' The UPDATE both tags the rows to send and counts them, so a count of zero or
                ' less means nothing is pending for this company in this table. Rows inserted
                ' after this statement keep their own PGMID, so the DELETE below removes only what
                ' was tagged here and leaves later rows for the next run.
                sqlCmd = sqlCmd & "UPDATE " & MakeTBL(i) & " SET PGMID = 'H0103MT'"
                sqlCmd = sqlCmd & " WHERE KAISYA = " & intKaisya.ToString

                intQueryUpdateCount = fncExecuteNonQuery(sqlCmd)
                If intQueryUpdateCount <= 0 Then
                    Continue For
                End If

                ' The red circle signals that data was found for this table; Refresh forces the
                ' repaint now, before the work that follows.
                lblCircle.ForeColor = Color.Red
                pnlStatus.Refresh()

                Dim dtbSrtext As New DataTable  'データ抽出用（仮）

                '一時データテーブル検索SQL情報取得
                Select Case MakeTBL(i)
                    Case "SBUMON" : strSQL = fncMakeSQL_SBUMON(intKaisya)
                    Case "STANTO" : strSQL = fncMakeSQL_STANTO(intKaisya)
                    Case "SSNAME" : strSQL = fncMakeSQL_SSNAME(intKaisya)
                    Case "SKMF" : strSQL = fncMakeSQL_SKMF(intKaisya)
                    Case "SBUNRI" : strSQL = fncMakeSQL_SBUNRI(intKaisya)
                    Case "STAXMF" : strSQL = fncMakeSQL_STAXMF(intKaisya)
                    Case "STRANS" : strSQL = fncMakeSQL_STRANS(intKaisya)
                End Select


                '一時データテーブル用SQL実行
                If gobjTENPO.pfcSQL_DataTable_EXEC(strSQL, dtbSrtext) AndAlso
                   0 < dtbSrtext.Rows.Count Then

                    ' Columns are made writable so cells of the fetched rows can be assigned below
                    ' without a read-only error.
                    For Each objColumn As DataColumn In dtbSrtext.Columns
                        objColumn.ReadOnly = False
                    Next

                    ' For SKMF when gintUserダケシタ is 0, CHR_02 and CHR_07 lose their hyphens and a
                    ' blank CHR_02 takes CHR_07's value; e.g. CHR_02 '' and CHR_07 '12-34' both
                    ' end up as '1234'.
                    If MakeTBL(i) = "SKMF" AndAlso
                       gintUserダケシタ = 0 Then

                        For Each objRow As DataRow In dtbSrtext.Rows
                            objRow("CHR_02") = Replace(objRow("CHR_02").ToString(), "-", "")
                            objRow("CHR_07") = Replace(objRow("CHR_07").ToString(), "-", "")

                            If Trim(objRow("CHR_02").ToString()) = "" Then
                                objRow("CHR_02") = objRow("CHR_07")
                            End If
                        Next
                    End If

                    '該当会社レコード（その他）
                    If AppendAllRegDir(intKaisya, dtbRegMf, dtbSrtext, 0) Then

                        ' The delete runs only after AppendAllRegDir reports success, so a failed
                        ' write leaves the tagged rows in place; the next run's UPDATE tags them
                        ' again and they are resent.
                        strSub = ""
                        strSub = strSub & " DELETE FROM " & MakeTBL(i)
                        strSub = strSub & "   WHERE KAISYA = " & intKaisya.ToString
                        strSub = strSub & "     AND PGMID = 'H0103MT'"

                        'データの送信が済んだ物を削除する
                        If 0 > fncExecuteNonQuery(strSub) Then
                        End If
                    Else
                        '書込対象ファイルなし
                    End If
                Else
                    '該当会社レコードなし
                End If

            Next

        Catch ex As Exception
            ' The Sub returns nothing, so this log line is the only record that a table was left
            ' unprocessed.
            Write_Log("Make_EtcTable", "★Error : " & ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' For every row whose NUM_06 is 9, looks up the department in NUM_01 for gintNowKaisya and,
    ''' when the lookup succeeds, replaces NUM_06 with that department's mintURITAX. Rows with other
    ''' values, and rows whose lookup fails, keep NUM_06 as it was.
    ''' </summary>
    Private Sub CheckTaxCode(ByRef dtbTemp As DataTable)
        Dim strSql As String = ""
        Dim i As Integer
        Dim intTakanocnt As Integer
        intTakanocnt = dtbTemp.Columns.Count

        For Each objColumn As DataColumn In dtbTemp.Columns
            objColumn.ReadOnly = False
        Next

        ' mudtBUMON is cut to one entry that serves as both request (company and code) and result
        ' of fnc部門_get; it is reused for every row, so each lookup overwrites the previous one.
        ReDim gobjBumon.mudtBUMON(0)

        For Each objRow As DataRow In dtbTemp.Rows
            If CInt(objRow("NUM_06")) = 9 Then
                gobjBumon.mudtBUMON(0).mintKAISYA = gintNowKaisya
                gobjBumon.mudtBUMON(0).mintCD = CInt(objRow("NUM_01"))
                If gobjBumon.fnc部門_get = True Then
                    objRow("NUM_06") = gobjBumon.mudtBUMON(0).mintURITAX
                End If
            End If
        Next

    End Sub
    ''' <summary>
    ''' Resolves each row's NUM_06 the same way CheckTaxCode does, but with the department taken
    ''' from NUM_05, then derives one price from the other: KUKINS1 from KUKIN1 when NUM_06 is 0,
    ''' KUKIN1 from KUKINS1 when it is 1. Any other value leaves both prices unchanged.
    ''' </summary>
    Private Sub Set_KUKIN1(ByRef dtbTemp As DataTable)
        ' Today's date as a yyyyMMdd integer, passed with the tax number to GetTaxInfo for every
        ' row.
        Dim intServerDate As Integer = CInt(Today.ToString("yyyyMMdd"))   'サーバー日付
        Dim clsTax As New cls共通.mclsTAX()
        Dim intTaxNo As Integer
        Dim objTaxInfo As clsTAXMF.TaxInfo

        For Each objColumn As DataColumn In dtbTemp.Columns
            objColumn.ReadOnly = False
        Next

        ReDim gobjBumon.mudtBUMON(0)

        For Each objRow As DataRow In dtbTemp.Rows

            If CInt(objRow("NUM_06")) = 9 Then

                gobjBumon.mudtBUMON(0).mintKAISYA = gintNowKaisya
                gobjBumon.mudtBUMON(0).mintCD = CInt(objRow("NUM_05"))

                If gobjBumon.fnc部門_get = True Then
                    objRow("NUM_06") = gobjBumon.mudtBUMON(0).mintURITAX
                End If
            End If

            intTaxNo = CInt(objRow("TAXNO"))

            ' A TAXNO of 0 falls back to tax number 1, so every row still gets a rate lookup.
            If intTaxNo = 0 Then
                intTaxNo = 1
            End If

            objTaxInfo = gobjTaxmf.GetTaxInfo(intTaxNo, intServerDate)

            ' When GetTaxInfo returns Nothing, the row keeps both prices unchanged.
            If objTaxInfo IsNot Nothing Then
                '税込の商品
                If CInt(objRow("NUM_06")) = 0 Then

                    ' Both conversions pass objTaxInfo.RITU and gint端数処理 to the mclsTAX helpers,
                    ' so rounding follows that global setting.
                    objRow("KUKINS1") = clsTax.GetPriceWithTax(CDec(objRow("KUKIN1")), objTaxInfo.RITU, 0, gint端数処理)

                    '税別の商品
                ElseIf CInt(objRow("NUM_06")) = 1 Then

                    objRow("KUKIN1") = clsTax.GetPriceWithoutTax(CDec(objRow("KUKINS1")), objTaxInfo.RITU, 0, gint端数処理)

                End If
            End If
        Next
    End Sub
    ''' <summary>
    ''' データ送信(通常)
    ''' </summary>
    ''' <param name="row">データ行</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function fncMake_PSEND(ByVal row As DataRow, _
                                    ByVal dtbRegMf As DataTable) As Boolean
        ' Every table below is filtered by both company and store taken from the register row,
        ' unlike Make_EtcTable, which filters by company alone.
        Dim intKaisya As Integer = CInt(row("KAISYA"))  '会社コード
        Dim intTenpo As Integer = CInt(row("TENPO"))    '店コード

        Dim strWhere As String = ""
        Dim strSQL As String = ""               'SQL文、MAX(SEQNO)取得用
        Dim strSub As String = ""               'SQL文、その他
        Dim intMestUpdateCount As Integer = 0
        Dim intQueryUpdateCount As Integer = 0
        Dim sqlCmd As String = ""
        Dim i As Integer
        Dim intWork As Integer = 0
        Dim blnPatternCsv As Boolean = False
        Dim blnUpdateRegmess As Boolean = True

        'テーブル配列の生成
        Dim MakeTBL() As String = {"SPOSPARA", "STNDER", "SPRISET", "SADVERT", "SPKEY", "SFSCKEY"}

        ' Unlike Make_EtcTable, every table here gets the USER_TABLES existence check before it is
        ' touched.
        For i = 0 To MakeTBL.Length - 1

            'テーブルが存在しない場合は飛ばす
            sqlCmd = ""
            sqlCmd = sqlCmd + " SELECT "
            sqlCmd = sqlCmd + "       1"
            sqlCmd = sqlCmd + " FROM  USER_TABLES "
            sqlCmd = sqlCmd + " WHERE TABLE_NAME = '" & MakeTBL(i) & "'"
            intWork = fncExecuteRead(sqlCmd)
            If intWork < 1 Then
                Continue For
            End If

            '該当レコードが存在するかチェック
            sqlCmd = ""
            ' Tags this company's and store's rows; the update count doubles as the check that
            ' there is anything to send.
            sqlCmd = sqlCmd & "UPDATE " & MakeTBL(i) & " SET PGMID = 'H0103MT'"
            sqlCmd = sqlCmd & "  WHERE KAISYA = " & intKaisya.ToString
            sqlCmd = sqlCmd & "  AND TENPO = " & intTenpo.ToString

            intQueryUpdateCount = fncExecuteNonQuery(sqlCmd)
            If intQueryUpdateCount <= 0 Then
                Continue For
            End If

            lblCircle.ForeColor = Color.Red
            pnlStatus.Refresh()

            Dim dtbSrtext As New DataTable  'データ抽出用（仮）

            '一時データテーブル検索SQL情報取得
            Select Case MakeTBL(i)
                Case "SPOSPARA" : blnPatternCsv = False
                Case "STNDER" : blnPatternCsv = False
                Case "SPRISET" : blnPatternCsv = False
                ' For SADVERT, SPKEY and SFSCKEY, blnPatternCsv True makes AppendCSVPSEND take the
                ' header's record count from the first row's RECCNT instead of the number of rows
                ' passed.
                Case "SADVERT" : strSQL = fncMakeSQL_SADVERT(intKaisya, intTenpo)
                    blnPatternCsv = True
                Case "SPKEY" : strSQL = fncMakeSQL_SPKEY(intKaisya, intTenpo)
                    blnPatternCsv = True
                Case "SFSCKEY" : strSQL = fncMakeSQL_SFSCKEY(intKaisya, intTenpo)
                    blnPatternCsv = True
            End Select


            '一時データテーブル用SQL実行
            blnUpdateRegmess = gobjTENPO.pfcSQL_DataTable_EXEC(strSQL, dtbSrtext)
            If blnUpdateRegmess AndAlso
               0 < dtbSrtext.Rows.Count Then
                '該当会社レコード（その他）
                blnUpdateRegmess = AppendAllRegDirPSEND(intKaisya, dtbRegMf, dtbSrtext, blnPatternCsv, intTenpo)
                If blnUpdateRegmess Then

                    strSub = ""
                    strSub = strSub & " DELETE FROM " & MakeTBL(i)
                    strSub = strSub & "   WHERE KAISYA = " & intKaisya.ToString
                    strSub = strSub & "   AND TENPO = " & intTenpo.ToString
                    strSub = strSub & "   AND PGMID = 'H0103MT'"

                    'データの送信が済んだ物を削除する
                    If 0 > fncExecuteNonQuery(strSub) Then
                        blnUpdateRegmess = False
                    End If
                Else
                    '書込対象ファイルなし
                End If
            Else
                '該当会社レコードなし
            End If

        Next

        Return blnUpdateRegmess

    End Function

    ''' <summary>
    ''' Appends the rows to the PSEND file of every register in the store that is not open, not yet
    ''' sent and has terminal type MATE, creating the register's folder if needed. Failed appends
    ''' are retried once after a pause, and the result is False only if a retry fails.
    ''' </summary>
    Private Function AppendAllRegDirPSEND(ByVal intKaisya As Integer, _
                                            ByVal dtbRegMf As DataTable, _
                                            ByVal dtbTemp As DataTable, _
                                            ByVal blnPattern As Boolean, _
                                    Optional ByVal intTenpo As Integer = 0) As Boolean

        Dim blnResult As Boolean = True     '処理結果
        Dim blnResultFinal As Boolean = True    '最終処理結果

        Dim strFileName As String = ""

        Dim lstFileName As New List(Of String)
        Dim lstDataRows As New ArrayList

        Dim strNowDir As String = ""

        Dim intRow As Integer = 0
        Dim intSanshootai As Integer = 0

        'pos_para,stnder用　空ファイル生成
        Dim dataRows() As DataRow = dtbTemp.Select("REGNO=0")
        intSanshootai = dataRows.Length

        Dim regRows() As DataRow
        ' With the default intTenpo of 0, registers whose TENPO is 0 are selected.
        regRows = dtbRegMf.Select("TENPO=" & intTenpo)

        '登録マスターに登録されている直下の全ての子ノード対象
        For Each dataRow As DataRow In regRows
            '未オープン＆未送信
            If CInt(dataRow("OPEN_SW")) = 0 And
                    CInt(dataRow("SEND_SW")) = 0 And
                    dataRow("TANMATU").ToString().Trim().ToUpper() = "MATE" Then

                '移動先のパス（マスターからパス情報ID取得している為　WITH込み)
                strNowDir = GetRegDir(dataRow, mudtXmlIni.XmlFtpRoot)

                If Not Directory.Exists(strNowDir) Then
                    Directory.CreateDirectory(strNowDir)
                End If
                '転送ファイル名
                strFileName = strNowDir & C_FILE_PSEND

                '同期の場合店コード無しでも参照して書込み
                If intSanshootai > 0 Then
                    blnResult = AppendCSVPSEND(strFileName, dataRows, blnPattern)
                Else
                    dataRows = dtbTemp.Select("REGNO=" & dataRow("CD").ToString())
                    If 0 < dataRows.Length Then
                        blnResult = AppendCSVPSEND(strFileName, dataRows, blnPattern)
                    Else
                        ' A register with no matching rows counts as success and is not queued for
                        ' retry.
                        blnResult = True
                    End If
                End If
                '失敗があった場合は追加情報保存
                If blnResult = False Then
                    ' The file name and its row set go in at the same index of the two lists,
                    ' which the retry loop relies on to pair them.
                    lstFileName.Add(strFileName)
                    lstDataRows.Add(dataRows)
                End If
            End If
        Next

        ' Retries happen only after this one-second wait; AppendCSVPSEND opens with
        ' FileShare.None, so an open that failed while another handle held the file may succeed
        ' later.
        Threading.Thread.Sleep(1000)

        intRow = 0
        ' Each failed write gets exactly one retry, with intRow keeping lstFileName paired with
        ' its row set.
        For Each objDataRows As DataRow() In lstDataRows
            strFileName = lstFileName(intRow)
            blnResult = AppendCSVPSEND(strFileName, objDataRows, blnPattern)

            '失敗があった場合は最終結果をエラーとする
            If blnResult = False Then
                blnResultFinal = False
            End If
            intRow += 1
        Next

        Return blnResultFinal

    End Function

    ''' <summary>
    ''' Appends one block per pattern to the file: a header line starting with 0, one line starting
    ''' with 1 per row, and a trailer starting with 9. The first row supplies KUBN, RECCNT, PATTERN
    ''' and the column count, and both callers pass at least one row; any exception, including a
    ''' failed open, is logged and returns False.
    ''' </summary>
    Private Function AppendCSVPSEND(ByVal strFileName As String, _
                                    ByVal drwTemps() As DataRow, _
                                    ByVal blnPattern As Boolean) As Boolean

        Dim tmpPAT As Integer
        ' Body fields come from columns 3 to intCntEnd, and the first two slots hold the '1'
        ' marker and the running number; e.g. 6 columns give intCntEnd 5 and a body line
        ' '1,seq,col3,col4,col5'.
        Dim intCntEnd As Integer = drwTemps(0).ItemArray.Length - 1
        Dim i As Integer
        Dim intRecCount As Integer      'レコード件数

        Dim FirstPAT As Integer = 0     'PAT識別用
        Dim CsvPAT As Integer = 0       'PAT識別用
        Dim strArrayHD(0 To 8) As String
        Dim strArrayBD(0 To 4) As String
        Dim strArray(0 To intCntEnd - 1) As String

        Dim strCsvKubun As String = ""
        Dim strCsvDate As String = ""
        Dim strCsvTime As String = ""

        Dim cStream As Stream
        Dim writeStM As StreamWriter

        Try
            ' FileMode.Append creates the file when it is missing; FileShare.None makes the open
            ' fail while another handle has the file, which sends the caller to its retry.
            cStream = File.Open(strFileName, FileMode.Append, FileAccess.Write, FileShare.None)
            writeStM = New StreamWriter(cStream, System.Text.Encoding.Default)
            Using writeStM
                ' AutoFlush pushes each line out as it is written, so lines written before an
                ' exception remain in the file.
                writeStM.AutoFlush = True

                strCsvKubun = drwTemps(0).Item("KUBN").ToString

                strCsvDate = Format(DateTime.Today, "yyyyMMdd")
                strCsvTime = Format(DateTime.Now, "HHmmss")

                ' With blnPattern the header count is RECCNT of the first row; otherwise it is the
                ' number of rows passed, e.g. 3 rows give '3'.
                If blnPattern Then
                    intRecCount = CInt(drwTemps(0).Item("RECCNT"))
                Else
                    intRecCount = drwTemps.Length
                End If

                ' KUBN 58 and 60 carry a PATTERN column: the header gets a ninth field with the
                ' pattern zero-padded to six digits, e.g. 42 becomes '000042'.
                If strCsvKubun.Equals("58") Or strCsvKubun.Equals("60") Then

                    ReDim strArrayHD(0 To 8)

                    strArrayHD(8) = CInt(drwTemps(0).Item("PATTERN")).ToString("00000" & "#")

                    '1回目のPATを現在バッファリングしているPATと同じ扱いにして初回のヘッダ・ボディーまわりをスキップする
                    FirstPAT = CInt(drwTemps(0).Item("PATTERN"))

                Else

                    ' Other kinds get an eight-field header, and tmpPAT and FirstPAT both stay 0,
                    ' so the whole row set is written as a single block.
                    ReDim strArrayHD(0 To 7)

                End If

                strArrayHD(0) = "0"
                ' The header's second field is 0 here and after every pattern break, since CsvPAT
                ' is 0 at both points.
                strArrayHD(1) = CsvPAT.ToString
                strArrayHD(2) = strCsvKubun
                strArrayHD(3) = strCsvDate
                strArrayHD(4) = strCsvTime
                strArrayHD(5) = strCsvDate
                strArrayHD(6) = strCsvTime
                strArrayHD(7) = intRecCount.ToString

                writeStM.WriteLine(String.Join(",", strArrayHD))


                For Each relRow As DataRow In drwTemps

                    If strCsvKubun.Equals("58") Or strCsvKubun.Equals("60") Then
                        tmpPAT = CInt(relRow("PATTERN"))
                    End If

                    'PATの切り替わりで書き出し
                    If tmpPAT <> FirstPAT Then
                        CsvPAT = CsvPAT + 1
                        strArrayBD(0) = "9"
                        strArrayBD(1) = CsvPAT.ToString
                        strArrayBD(2) = strCsvKubun
                        strArrayBD(3) = strCsvDate
                        strArrayBD(4) = strCsvTime
                        writeStM.WriteLine(String.Join(",", strArrayBD))
                        CsvPAT = 0
                        ' Fresh date and time are taken, so each new block's header and trailer
                        ' carry the moment that block started.
                        strCsvDate = Format(DateTime.Today, "yyyyMMdd")
                        strCsvTime = Format(DateTime.Now, "HHmmss")
                        strArrayHD(0) = "0"
                        strArrayHD(1) = CsvPAT.ToString
                        strArrayHD(2) = strCsvKubun
                        strArrayHD(3) = strCsvDate
                        strArrayHD(4) = strCsvTime
                        strArrayHD(5) = strCsvDate
                        strArrayHD(6) = strCsvTime
                        strArrayHD(7) = relRow("RECCNT").ToString
                        If strCsvKubun.Equals("58") Or strCsvKubun.Equals("60") Then
                            strArrayHD(8) = tmpPAT.ToString("00000" & "#")
                        End If
                        writeStM.WriteLine(String.Join(",", strArrayHD))
                    End If

                    ' Each body line gets the next number in its block, starting from 1.
                    strArray(0) = "1"
                    CsvPAT = CsvPAT + 1
                    strArray(1) = CsvPAT.ToString

                    For i = 3 To intCntEnd
                        strArray(i - 1) = relRow(i).ToString
                    Next

                    writeStM.WriteLine(String.Join(",", strArray))

                    ' ReDim clears the array so no field of this row carries into the next one.
                    ReDim strArray(0 To intCntEnd - 1)

                    'バッファ PAT切替えの比較用
                    If strCsvKubun.Equals("58") Or strCsvKubun.Equals("60") Then
                        ' FirstPAT follows the row just written, so a break happens only when a
                        ' row's pattern differs from the one before it; rows must arrive grouped
                        ' by pattern, or one pattern is split over several blocks.
                        FirstPAT = tmpPAT
                    End If

                Next

                ' The final trailer closes the last block numbered one past its body lines, e.g. 3
                ' body lines give '9,4,...'.
                CsvPAT = CsvPAT + 1
                strArrayBD(0) = "9"
                strArrayBD(1) = CsvPAT.ToString
                strArrayBD(2) = strCsvKubun
                strArrayBD(3) = strCsvDate
                strArrayBD(4) = strCsvTime
                writeStM.WriteLine(String.Join(",", strArrayBD))
            End Using

            Write_Log("AppendCSVPSEND", "○Append Success " & strFileName)

        Catch ex As Exception
            ' AppendAllRegDirPSEND uses the False return to queue this file for its single retry.
            Write_Log("AppendCSVPSEND", "■Append Failure " & strFileName & "  " & ex.Message)
            Return False
        End Try

        Return True

    End Function
    ''' <summary>
    ''' Reports whether any incoming file waits in the handy folder or in one of its IP-named
    ''' subfolders, stopping at the first folder with a hit. The root is checked first with
    ''' *Uri.dat, *HT.dat and Dummy.dmy; the subfolders use *UriSend.dat, *MaeSend.dat and *HT.dat.
    ''' </summary>
    Private Function subSyori_Handy(ByVal blnBeforeQuit As Boolean) As Boolean

        Dim strHANDYPath As String = gstrAPL_PATH & C_DIR_HANDY
        ' Room for C_MAX_HHT + 1 (65) subfolders.
        Dim strIPRoot(C_MAX_HHT) As String
        Dim intIPCnt As Integer = -1
        Dim colIPDir As System.Collections.ObjectModel.ReadOnlyCollection(Of String)
        Dim intRetu As Integer
        Dim objIPDir As System.IO.DirectoryInfo
        Dim strSocFile() As String = {"*Uri.dat", "*HT.dat", "Dummy.dmy"}

        '直下優先で処理を行う
        If Syori_RcvFile(strHANDYPath, strSocFile) = True Then
            Return True
        End If


        strSocFile(0) = "*UriSend.dat"
        strSocFile(1) = "*MaeSend.dat"
        strSocFile(2) = "*HT.dat"
        ' Only direct subfolders are scanned, and only those whose name passes CheckIPdir.
        colIPDir = My.Computer.FileSystem.GetDirectories(strHANDYPath)

        For Each strIPDir As String In colIPDir
            objIPDir = My.Computer.FileSystem.GetDirectoryInfo(strIPDir)
            intRetu = CheckIPdir(objIPDir.Name)
            If 0 < intRetu Then
                intIPCnt += 1
                strIPRoot(intIPCnt) = strIPDir

                '全てのIPフォルダー配下のData_Bakフォルダ内のファイルの削除処理を起動する
                If blnBeforeQuit = True Then
                    subDeleteOldFile(strIPDir & C_DIR_BACK & "\")
                End If

                If Syori_RcvFile(strIPDir, strSocFile) = True Then
                    Return True
                End If
            End If
        Next

        Return False

    End Function

    ''' <summary>
    ''' Returns the position of the second dot in the name, or -1 when it has fewer than two dots;
    ''' e.g. 'AB.CD.EF' gives 5 and 'HT01' gives -1. The caller accepts any value above 0.
    ''' </summary>
    Private Function CheckIPdir(ByVal strDir As String) As Integer
        Dim intPos As Integer

        intPos = strDir.IndexOf("."c)
        If intPos <> -1 Then
            intPos = strDir.IndexOf("."c, intPos + 1)
        End If

        Return intPos
    End Function

    ''' <summary>
    ''' Sets the status labels for the folder being scanned and returns whether it holds at least
    ''' one top-level file matching any of the patterns; the circle turns blue while scanning and
    ''' red on a hit.
    ''' </summary>
    Private Function Syori_RcvFile(ByVal strDir As String, ByVal strFileType() As String) As Boolean
        Dim colSocFile As System.Collections.ObjectModel.ReadOnlyCollection(Of String)
        Dim arrTemp() As String
        ' For an IP folder, the text after the last dot of the path becomes the store label, e.g.
        ' a path ending in '.EF' shows 'EF'.
        arrTemp = strDir.Split("."c)

        colSocFile = My.Computer.FileSystem.GetFiles(strDir, FileIO.SearchOption.SearchTopLevelOnly, strFileType)

        With Me
            .lblCircle.ForeColor = Color.Blue
            ' The handy root is recognized by an exact string match with gstrAPL_PATH &
            ' C_DIR_HANDY, the same expression subSyori_Handy passes in.
            If strDir = gstrAPL_PATH & C_DIR_HANDY Then
                .lblAccess1.Text = "ＨＴ"
                .lblTenpo.Text = "収集ﾃﾞｰﾀ"
            Else
                If 0 < arrTemp.Length Then
                    .lblAccess1.Text = "ＩＰ"
                    .lblTenpo.Text = arrTemp(arrTemp.Length - 1)
                End If
            End If
            .pnlStatus.Refresh()
        End With

        If 0 < colSocFile.Count Then
            lblCircle.ForeColor = Color.Red
            lblCircle.Refresh()
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Returns True when the file has a -REN-JANAL.TXT name, or a -JANAL.TXT name that was renamed
    ''' to it, and False otherwise or on an exception. A file already carrying -REN- is used without
    ''' renaming, so a file left behind by an earlier attempt is processed again.
    ''' </summary>
    Private Function Syori_Janal(ByVal strFileFullName As String, ByVal row As DataRow) As Boolean
        Dim objFileInfo As System.IO.FileInfo
        Dim strSocFile As String
        Dim strReName As String
        Dim blnUriFind As Boolean
        Dim intResult As Integer
        Dim strFileName As String

        Try

            'ファイル属性の取得
            strReName = ""
            blnUriFind = False
            objFileInfo = My.Computer.FileSystem.GetFileInfo(strFileFullName)

            ' The name is upper-cased first, so the suffix match ignores case and strReName is
            ' built in upper case.
            strSocFile = objFileInfo.Name.ToUpper

            ' IndexOf must be above 0, so a name made of the suffix alone is not matched; e.g.
            ' '0001-JANAL.TXT' becomes '0001-REN-JANAL.TXT'.
            If 0 < strSocFile.IndexOf("-REN-JANAL.TXT") Then
                strReName = strSocFile
                blnUriFind = True
            End If

            If blnUriFind = False Then
                If 0 < strSocFile.IndexOf("-JANAL.TXT") Then
                    strReName = strSocFile.Replace("-JANAL.TXT", "-REN-JANAL.TXT")
                    ' If the rename fails, blnUriFind stays False and the function returns False
                    ' without importing.
                    blnUriFind = fncReName(strFileFullName, strReName)
                End If
            End If

            '解析ファイル発見
            If blnUriFind = True Then
                lblUriResult.Text = "Find File = " & strReName
                lblUriResult.Refresh()
                lblCircle.ForeColor = Color.Red
                pnlStatus.Refresh()

                strFileName = objFileInfo.DirectoryName & "\" & strReName

                ' AppendJanal returns 0 on success, 1 when the failure message holds its fixed
                ' text and -1 on any other failure; only 0 and -1 are handled, so a 1 leaves the
                ' renamed file for a later pass.
                intResult = AppendJanal(strFileName, gstrDirJanal, row("KAISYA").ToString)

                If intResult = 0 Then
                    '取込完了
                    System.IO.File.Delete(strFileName)
                    ' Success deletes the renamed source and the error path moves it with
                    ' subToErrDir; both update the register's EOD state, differing only in the
                    ' third argument, 0 against 1.
                    UpdateRegMaster("EOD", row, 0, 1, "")
                ElseIf intResult = -1 Then
                    '取込不可エラー
                    subToErrDir(row, strReName)
                    UpdateRegMaster("EOD", row, 1, 1, "")
                End If

                ' True is returned for any found file, whatever the import result.
                Return True

            End If
            Return False
        Catch ex As Exception
            Write_Log("Syori_Janal", "★Error : " & ex.Message & "  " & "File=" & strFileFullName)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Splits the source's lines into .JNL files named from fixed positions of each line, skips
    ''' lines whose key already exists in the target, and writes the rest through AddTab. Returns 0
    ''' on success, 1 when the exception message contains the fixed text checked below, and -1 on
    ''' any other failure.
    ''' </summary>
    Private Function AppendJanal(ByVal strSocFile As String, ByVal strDirJanal As String, ByVal strKaisya As String) As Integer

        Dim tmpData As String = ""
        Dim strPreFileName As String = ""
        Dim strKey As String = ""
        Dim strGetFileName As String
        Dim swZenmen As StreamWriter = Nothing
        Dim intRetu As Integer = -1
        Dim writePrevFileName As String = ""
        Dim intCnt As Integer = 0

        Dim fsZenmen As FileStream = Nothing

        ' Adds a trailing backslash when missing; an empty strDirJanal throws here, outside the
        ' Try, so the exception reaches Syori_Janal's handler.
        If strDirJanal(strDirJanal.Length - 1) <> "\"c Then
            strDirJanal = strDirJanal & "\"
        End If

        Try

            ' The source is read in the system default encoding, while targets are written in
            ' UTF-8.
            Using sr As New StreamReader(strSocFile, System.Text.Encoding.Default)
                Do Until sr.EndOfStream
                    tmpData = sr.ReadLine

                    ' Target name: chars 0-5, '-K', the company, 'T', chars 8-12, 'R', chars
                    ' 13-15, '.JNL'; e.g. a line starting 'AAAAAA1122222333' with company '5' goes
                    ' to 'AAAAAA-K5T22222R333.JNL'. A line shorter than 27 characters throws and
                    ' fails the whole file.
                    strGetFileName = strDirJanal & tmpData.Substring(0, 6) & "-K" & strKaisya & "T" & tmpData.Substring(8, 5) _
                                        & "R" & tmpData.Substring(13, 3) & ".JNL"


                    ' A new writer opens only when the target name changes, so consecutive lines
                    ' for one target share one stream and one key index.
                    If writePrevFileName <> strGetFileName Then
                        'ファイルが変わる
                        If swZenmen IsNot Nothing Then
                            ' The previous target is closed and then marked read-only; MakeIndex
                            ' clears the flag again if a later line returns to that target.
                            swZenmen.Close()
                            swZenmen = Nothing
                            If fsZenmen IsNot Nothing Then
                                fsZenmen.Close()
                                fsZenmen = Nothing
                            End If

                            '書込完了後読み取り専用に変更
                            System.IO.File.SetAttributes(writePrevFileName, FileAttributes.ReadOnly Or System.IO.File.GetAttributes(writePrevFileName))

                        End If

                        'キー生成
                        ' A target that cannot be indexed fails the whole file (-1), so the
                        ' source goes to the error folder and no line is lost.
                        If MakeIndex(strGetFileName) <> 0 Then
                            Throw New IOException("MakeIndex " & strGetFileName)
                        End If

                        ' FileShare.Read lets other readers open the target while it is being
                        ' appended to.
                        fsZenmen = New FileStream(strGetFileName, FileMode.Append, FileAccess.Write, FileShare.Read)
                        swZenmen = New StreamWriter(fsZenmen, System.Text.Encoding.UTF8) With {.NewLine = vbCrLf}

                    End If
                    writePrevFileName = strGetFileName

                    'キーの取得
                    strKey = tmpData.Substring(6, 2) & tmpData.Substring(16, 11)

                    ' mlngKey holds only the keys present when the target was indexed, sorted by
                    ' MakeIndex as BinarySearch requires; lines written in this run are not added,
                    ' so only repeats of earlier content are skipped. CLng throws if the key is
                    ' not numeric.
                    If Array.BinarySearch(mlngKey, CLng(strKey)) < 0 Then
                        '存在しない場合は書き込み
                        swZenmen.WriteLine(AddTab(tmpData))
                        intCnt += 1
                    End If
                Loop
            End Using

            ' Reached only after every line of the source was handled.
            intRetu = 0

            Write_Log("AppendJanal", "○Append Success " & strSocFile & " 件数 = " & intCnt.ToString)

        Catch ex As Exception
            Write_Log("AppendJanal", "■Append Failure " & strSocFile & "  " & ex.Message)
            ' Only a message containing this exact text yields 1, so the match depends on the
            ' language of the exception message.
            If 0 <= ex.Message.IndexOf("別のプロセスで使用されているため") Then
                intRetu = 1
            End If
        Finally
            ' Finally closes and marks the last target read-only on both the success and failure
            ' paths.
            If swZenmen IsNot Nothing Then
                swZenmen.Close()
                swZenmen = Nothing
                If fsZenmen IsNot Nothing Then
                    fsZenmen.Close()
                    fsZenmen = Nothing
                End If

                '書込完了後読み取り専用に変更
                System.IO.File.SetAttributes(strGetFileName, FileAttributes.ReadOnly Or System.IO.File.GetAttributes(strGetFileName))

            End If
        End Try

        Return intRetu

    End Function

    ''' <summary>
    ''' Loads the key of every line already in strFileName into mlngKey and sorts it for
    ''' AppendJanal's BinarySearch. A missing file gives an empty array and 0; a read or parse error
    ''' gives -2.
    ''' </summary>
    Private Function MakeIndex(ByVal strFileName As String) As Integer

        Dim lngFileLen As Long
        Dim intMaxCnt As Integer
        Dim intCnt As Integer = 0
        Dim intRetu As Integer = 0
        Dim strBuff As String
        Dim strKey As String = ""

        If Not File.Exists(strFileName) Then
            ReDim mlngKey(-1)
            Return 0
        End If

        '読み取り専用を解除
        System.IO.File.SetAttributes(strFileName, File.GetAttributes(strFileName) And Not System.IO.FileAttributes.ReadOnly)

        lngFileLen = My.Computer.FileSystem.GetFileInfo(strFileName).Length
        ' The slot count assumes each stored line takes C_RecSize_JANAL bytes, so a file of
        ' exactly 3 records gives 3 slots; a file shorter than one record gives an empty array,
        ' and more lines than slots throw and return -2.
        intMaxCnt = CInt(lngFileLen \ C_RecSize_JANAL)

        ReDim mlngKey(intMaxCnt - 1)

        Try
            Using fsJnl As New FileStream(strFileName, FileMode.Open, FileAccess.Read, FileShare.Read)
                Using srJnl As New StreamReader(fsJnl, System.Text.Encoding.UTF8)

                    Do Until srJnl.EndOfStream
                        strBuff = srJnl.ReadLine

                        ' Stored lines are in AddTab's tabbed form, so chars 6-7, 19-26 and 28-30
                        ' here are source chars 6-7, 16-23 and 24-26, giving the same 13-digit key
                        ' AppendJanal builds from chars 6-7 and 16-26.
                        strKey = strBuff.Substring(6, 2) & strBuff.Substring(19, 8) & strBuff.Substring(28, 3)

                        mlngKey(intCnt) = CLng(strKey)

                        intCnt += 1
                    Loop
                End Using
            End Using

            Array.Sort(mlngKey)

        Catch ex As Exception
            intRetu = -2
            Write_Log("MakeIndex", "■MakeIndex Failure " & strFileName & "  " & ex.Message)
        End Try

        Return intRetu

    End Function

    ''' <summary>
    ''' Puts a tab after source chars 0-7, 8-12, 13-15, 16-23, 24-26 and 27-28, keeps the rest from
    ''' char 29, then fixes the result at 75 Shift_JIS bytes. The source needs at least 29
    ''' characters, or Substring throws.
    ''' </summary>
    Private Function AddTab(ByVal strSoc As String) As String
        Dim strBuff As String

        strBuff = strSoc.Substring(0, 8) & _
                    vbTab & _
                    strSoc.Substring(8, 5) & _
                    vbTab & _
                    strSoc.Substring(13, 3) & _
                    vbTab & _
                    strSoc.Substring(16, 8) & _
                    vbTab & _
                    strSoc.Substring(24, 3) & _
                    vbTab & _
                    strSoc.Substring(27, 2) & _
                    vbTab & _
                    strSoc.Substring(29, strSoc.Length - 29)


        Return GetFixedByteSize(strBuff, 75)

    End Function

    ''' <summary>
    ''' 固定長文字列作成
    ''' </summary>
    ''' <param name="strSorce">加工前文字列</param>
    ''' <param name="intWidth">バイト長</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetFixedByteSize(ByVal strSorce As String, ByVal intWidth As Integer) As String
        ' Space-padding to intWidth characters gives at least intWidth bytes, and then exactly the
        ' first intWidth bytes are kept; e.g. 'AB' with width 5 becomes 'AB   '.
        Dim encSJIS As System.Text.Encoding = System.Text.Encoding.GetEncoding("Shift_JIS")
        Dim byteArray As Byte()
        byteArray = encSJIS.GetBytes(strSorce.PadRight(intWidth))
        Dim ResultValue As String = encSJIS.GetString(byteArray, 0, intWidth)

        ' When the decoded text ends in '・', the last byte is dropped and, if that leaves fewer
        ' than intWidth bytes, one space is appended so the result is back to intWidth bytes.
        If ResultValue.EndsWith("・") Then
            ResultValue = encSJIS.GetString(byteArray, 0, intWidth - 1)
            If encSJIS.GetByteCount(ResultValue) < intWidth Then
                ResultValue &= " "
            End If
        End If

        Return ResultValue
    End Function


End Class
