' Reads the terminal master table REGMF and, for each terminal row whose OPEN_SW is 0 and whose
' TANMATU is MATE, processes the CSV files in that terminal's folder under the FTP root. Syori_Pos
' loads the table into gobjRegMF.mDBTable and reuses it over many calls. For each such row it
' calls Syori_PosUriage, which renames and imports receive files, and Check_SendCompete, which
' records finished sends; both end in UpdateRegMaster writing one terminal record through
' gobjRegMF. Imported files are appended to a backup in BackUP, failed ones go to the company's
' ErrData folder, and backups older than a month are purged on the first pass. The fncMakeSQL_
' functions build master-table queries that share one column layout.
#Region "Imports宣言"


#End Region

Imports System.IO
Imports clsCommDB
Imports clsEIGYO
Imports H0103MT.modMyMF_IndexGet

Partial Public Class frmH0103MT
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Each call refreshes the grid and works through every qualifying terminal row. The table is
    ''' re-read only when mintCount is 0. A successful read sets mintCount to 1, the following calls
    ''' raise it to 91, and it is then reset to 0, so the table is read again on every 91st call.
    ''' When a read fails, mintCount stays 0 and the next call tries again.
    ''' </summary>
    Private Sub Syori_Pos()
        Dim strSQL As String = ""
        Dim intStartTick As Integer = 0
        Dim blnRet As Boolean = False

        'SQL文作成
        strSQL += " select "
        strSQL += "  NVL(KAISYA       ,0 ) AS KAISYA"
        strSQL += " ,NVL(TENPO        ,0 ) AS TENPO"
        strSQL += " ,NVL(CD           ,0 ) AS CD"
        strSQL += " ,NVL(NM         ,' ' ) AS NM"
        strSQL += " ,NVL(OPEN_SW    ,0   ) AS OPEN_SW"
        strSQL += " ,NVL(PC_IP      ,' ' ) AS PC_IP"
        strSQL += " ,NVL(TANMATU    ,' ' ) AS TANMATU"
        strSQL += " ,NVL(RECVDATE   ,0   ) AS RECVDATE"
        strSQL += " ,NVL(RECVTIME   ,0   ) AS RECVTIME"
        strSQL += " ,NVL(RECV       ,0   ) AS RECV"
        strSQL += " ,NVL(RECV_CNT   ,0   ) AS RECV_CNT"
        strSQL += " ,NVL(EODDATE    ,0   ) AS EODDATE"
        strSQL += " ,NVL(EODTIME    ,0   ) AS EODTIME"
        strSQL += " ,NVL(EOD        ,0   ) AS EOD"
        strSQL += " ,NVL(EOD_CNT    ,0   ) AS EOD_CNT"
        strSQL += " ,NVL(SEND_SW    ,0   ) AS SEND_SW"
        strSQL += " ,NVL(SENDDATE   ,0   ) AS SENDDATE"
        strSQL += " ,NVL(SENDTIME   ,0   ) AS SENDTIME"
        strSQL += " ,NVL(SEND       ,0   ) AS SEND"
        strSQL += " ,NVL(SEND_CNT   ,0   ) AS SEND_CNT"
        strSQL += " from REGMF "
        ' With an XmlKaisya setting of "0", rows for every company are read. Any other setting
        ' limits the query to gintIni会社. The value is an Integer, so concatenating it cannot break
        ' the SQL.
        If mudtXmlIni.XmlKaisya <> "0" Then
            strSQL += " where KAISYA = " + gintIni会社.ToString
        End If
        'シーケンス順でソート
        strSQL += " order by KAISYA, TENPO, CD "

        'ターミナルマスター読込
        If mintCount = 0 Then
            ' blnRet is only True after a fresh read. On the cached calls it stays False, and the
            ' Or in the next test lets the cached mDBTable be used.
            blnRet = gobjRegMF.fncSQL_DataTable_EXEC(strSQL)
        End If

        If blnRet = True Or mintCount > 0 Then
            mintCount += 1
            ' Once the count passes 90 it is reset to 0, so the next call reloads REGMF from the
            ' database.
            If mintCount > 90 Then
                mintCount = 0
            End If
            Me.dgvRegMf.DataSource = gobjRegMF.mDBTable
            Me.dgvRegMf.Refresh()

            ' mblnFirst is cleared before DeleteBackUpFile runs. If that purge throws, it
            ' propagates out of this sub, because there is no Try here, and it is not retried on
            ' later calls.
            If mblnFirst = True Then
                mblnFirst = False
                DeleteBackUpFile()
            End If
            Distribute(gobjRegMF.mDBTable)
            Dim row As DataRow
            For Each row In gobjRegMF.mDBTable.Rows
                ' This is the same filter that DeleteBackUpFile uses. The NVL defaults in the
                ' query keep CInt from meeting a DBNull. VB's And evaluates both sides.
                If CInt(row("OPEN_SW")) = 0 And row("TANMATU").ToString.Trim.ToUpper = "MATE" Then
                    ' gintNowKaisya is assigned before the Bumon index call and before both
                    ' per-terminal steps, so all of them run with this row's company.
                    gintNowKaisya = CInt(row("KAISYA"))
                    Dim cboBumon As ComboBox = Nothing
                    subMF_Index_Get_Bumon(cboBumon)
                    With Me
                        .lblCircle.ForeColor = Drawing.Color.Blue
                        .lblAccess1.Text = mudtXmlIni.XmlTenpoTitle
                        .lblTenpo.Text = row("TENPO").ToString
                        .lblKaisya.Text = gintNowKaisya.ToString
                        .lblReg.Text = row("CD").ToString
                        .pnlStatus.Refresh()
                    End With

                    ' For the same row, receive files are handled first and the send-completion
                    ' check comes after.
                    Syori_PosUriage(row)
                    Check_SendCompete(row)
                End If
            Next
        Else
            ' This is reached only when a fresh read fails. mintCount is still 0, so the read is
            ' retried on the next call.
            Write_Log("Syori_Pos", "■RegMf Read Failure ")
            Exit Sub
        End If
    End Sub

    ''' <summary>
    ''' Processes the files in the terminal's folder one at a time. It normalises each receive
    ''' file's name into a -REN- form and tries to import it up to three times. A clean import goes
    ''' to backup, any other result goes to the error folder, and either way the RECV fields of the
    ''' terminal record are updated. An exception stops the remaining files in this folder for this
    ''' row.
    ''' </summary>
    Private Sub Syori_PosUriage(row As DataRow)
        Dim intStartTick As Integer = 0
        ' The full path is built later as strPosRecvDir plus a bare file name, so this directory
        ' is expected to end with a path separator.
        Dim strPosRecvDir As String = GetRegDir(row, mudtXmlIni.XmlFtpRoot)
        Dim strFile As String = ""
        Dim blnFindFile As Boolean = False

        Try
            If Directory.Exists(strPosRecvDir) = False Then
                Exit Sub
            End If

            Dim strFoundPosFile As String
            ' GetFiles returns the listing taken at the start. A file renamed during this loop is
            ' therefore not visited again until the next pass.
            For Each strFoundPosFile In My.Computer.FileSystem.GetFiles(strPosRecvDir)
                Dim fInfo As FileInfo = My.Computer.FileSystem.GetFileInfo(strFoundPosFile)
                Dim strFoundPosFileName As String = fInfo.Name.ToUpper
                blnFindFile = False

                ' Syori_Janal is called for every file in the folder, whatever its suffix. Its
                ' result does not change what happens next.
                If Syori_Janal(strFoundPosFile, row) = True Then
                End If

                '受信ファイルがあれば、ファイルのリネイム
                If 0 < strFoundPosFileName.IndexOf("-REN-SEND.CSV") Then
                    ' The name is upper-cased, so strFile and every rename target are upper case
                    ' too. IndexOf must be greater than 0, which means the suffix can appear
                    ' anywhere in the name except at its very start.
                    strFile = strFoundPosFileName
                    blnFindFile = True
                End If

                If blnFindFile = False Then
                    If 0 < strFoundPosFileName.IndexOf("-SEND-TEN.CSV") Then
                        ' The new-format name is turned into its -REN- form, for example
                        ' ABC-SEND-TEN.CSV becomes ABC-REN-SEND.CSV. The file counts as found only
                        ' if fncReName reports success.
                        strFile = strFoundPosFileName.Replace("-SEND-TEN.CSV", "-REN-SEND.CSV")
                        blnFindFile = fncReName(strFoundPosFile, strFile)
                    End If
                End If

                '受信ファイルがあれば（旧フォーマット）、ファイルのリネイム
                If blnFindFile = False Then
                    ' The old-format RECV names are checked only after both SEND forms, so a name
                    ' matching several patterns is handled by the first one that matches.
                    If 0 < strFoundPosFileName.IndexOf("-REN-RECV.CSV") Then
                        strFile = strFoundPosFileName
                        blnFindFile = True
                    End If
                End If

                If blnFindFile = False Then
                    If 0 < strFoundPosFileName.IndexOf("-RECV-TEN.CSV") Then
                        strFile = strFoundPosFileName.Replace("-RECV-TEN.CSV", "-REN-RECV.CSV")
                        blnFindFile = fncReName(strFoundPosFile, strFile)
                    End If
                End If


                '受信ファイルが発見できた時
                If blnFindFile = True Then
                    ' These status labels are refreshed one by one so the form repaints while the
                    ' import is still running on this thread.
                    Me.lblUriResult.Text = "Find File = " + strFile
                    Me.lblUriResult.Refresh()
                    Me.lblCircle.ForeColor = Drawing.Color.Red

                    Me.pnlStatus.Refresh()

                    Dim intResult, intStatus, intCount As Integer

                    ' Results 0 and 1 stop the retries. Any other result waits one second and
                    ' tries again, up to three attempts, including a one-second wait after the
                    ' third.
                    For i As Integer = 1 To 3
                        intResult = ToUritzFromPos(strPosRecvDir + strFile, intCount)

                        If intResult = 0 Or intResult = 1 Then
                            Exit For
                        End If
                        System.Threading.Thread.Sleep(1000)
                    Next

                    ' Only a result of 0 counts as a clean import and is backed up. A result of 1
                    ' stops the retries, but like every other non-zero result it sends the file to
                    ' the error folder.
                    If intResult = 0 Then
                        subToBackUp(strPosRecvDir, strFile)
                    Else
                        ' The RECV fields are then updated with the final intResult and whatever
                        ' intCount holds after the attempts.
                        subToErrDir(row, strFile)
                    End If

                    'データ取り込み時、取引件数を更新
                    Call UpdateRegMaster("RECV", row, intResult, intCount)

                End If '●End Of If blnFindFile = True
            Next
        Catch ex As Exception
            ' The message text is logged and the exception goes no further, so Syori_Pos carries
            ' on with the next terminal row.
            Write_Log("Syori_PosUriage", "★Error : " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Looks for *-REN-HSEND.CSV files whose first 12 characters form a valid timestamp. For each
    ''' one it records SEND completion with that timestamp and then deletes the file. Files with
    ''' invalid names are left in place and checked again on every pass.
    ''' </summary>
    Private Sub Check_SendCompete(row As DataRow)
        Dim strPosSendDir As String
        Try
            strPosSendDir = GetRegDir(row, mudtXmlIni.XmlFtpRoot)
            If Directory.Exists(strPosSendDir) = False Then
                Exit Sub
            End If

            Dim strPosFileName As String
            ' Only the top level of the terminal folder is searched, so the BackUP subfolder is
            ' not included.
            For Each strPosFileName In My.Computer.FileSystem.GetFiles(strPosSendDir, Microsoft.VisualBasic.FileIO.SearchOption.SearchTopLevelOnly, "*-REN-HSEND.CSV")
                Dim fInfo As FileInfo = My.Computer.FileSystem.GetFileInfo(strPosFileName)
                ' This needs the name to start with yyMMddHHmmss. Any other name returns False and
                ' the file is skipped.
                If fncCheckDateType(fInfo.Name) = True Then
                    'SEND処理中表示
                    With Me
                        .lblCircle.ForeColor = Drawing.Color.Red
                        .lblAccess1.Text = mudtXmlIni.XmlTenpoTitle
                        .lblTenpo.Text = row("TENPO").ToString
                        .lblReg.Text = row("CD").ToString
                        .lblCircle.Refresh()
                    End With

                    ' Adding "20" gives a 14-character 20yyMMddHHmmss string. UpdateRegMaster
                    ' takes the 20yyMMdd part as the date and the HHmm part as the time, so the
                    ' seconds are dropped.
                    Dim strDateTime As String = "20" + fInfo.Name.Substring(0, 12)
                    '売上データ集配信完了処理
                    Call UpdateRegMaster("SEND", row, 0, 1, strDateTime)


                    ' UpdateRegMaster catches and logs its own failures. This log line and the
                    ' delete that follows therefore run even when the database update fails.
                    Write_Log("SendCompete", "○Success from PosFtpGet" + strPosFileName)
                    '送信完了したHead部ファイルを削除
                    My.Computer.FileSystem.DeleteFile(strPosFileName)
                End If
            Next
        Catch ex As Exception
            Write_Log("Check_SendCompete", "★Error : " & ex.Message)
        End Try
    End Sub

#Region "レジマスター情報更新"
    ''' <summary>
    ''' レジマスター情報を更新する
    ''' </summary>
    ''' <param name="strMode"></param>
    ''' <param name="row"></param>
    ''' <param name="intErr"></param>
    ''' <param name="intCount"></param>
    ''' <remarks></remarks>
    Private Sub UpdateRegMaster(strMode As String, row As DataRow, intErr As Integer, intCount As Integer, Optional strDateTime As String = "")
        ' Sends a one-row update for a single terminal. Every mbln有効 flag is cleared, the key
        ' fields come from the row, and only the four flags for the chosen mode are switched on. A
        ' strMode other than RECV, EOD or SEND still calls the update, with no flag set. The
        ' numbers passed in are stored as they are: the import result or 0, and the record count
        ' or 1.
        Dim intCol As Integer
        Try
            'RegMaster情報の更新
            For intCol = 0 To gobjRegMF.mbln有効.Length - 1
                ' The flags belong to gobjRegMF and keep their values between calls. Without this
                ' reset, flags left on by an earlier mode would still be set.
                gobjRegMF.mbln有効(intCol) = False
            Next

            ' ReDim discards earlier entries, so each call sends exactly one record at index 0.
            ReDim gobjRegMF.mudtREGMF(0)
            With gobjRegMF.mudtREGMF(0)
                .mintKAISYA = CInt(row("KAISYA"))
                .mintTENPO = CInt(row("TENPO"))
                .mintCD = CInt(row("CD"))
                .mintTNMTNO = gintIni端末
                .mstrPGMID = gstrPGMID

                Select Case strMode
                    Case "RECV"
                        '     売上データ集信終了時便データ更新
                        .mintRECVDATE = CInt(Format(Now, "yyyyMMdd"))
                        .mintRECVTIME = CInt(Format(Now, "HHmm"))
                        .mintRECV = intErr
                        .mintRECV_CNT = intCount

                        gobjRegMF.mbln有効(9) = True
                        gobjRegMF.mbln有効(10) = True
                        gobjRegMF.mbln有効(11) = True
                        gobjRegMF.mbln有効(12) = True

                    Case "EOD"
                        '     売上データ集信終了時便データ更新
                        .mintEODDATE = CInt(Format(Now, "yyyyMMdd"))
                        .mintEODTIME = CInt(Format(Now, "HHmm"))
                        .mintEOD = intErr
                        .mintEOD_CNT = intCount


                        gobjRegMF.mbln有効(13) = True
                        gobjRegMF.mbln有効(14) = True
                        gobjRegMF.mbln有効(15) = True
                        gobjRegMF.mbln有効(16) = True

                    Case "SEND"
                        '     売上データ集信終了時便データ更新
                        .mintSENDDATE = CInt(strDateTime.Substring(0, 8))
                        .mintSENDTIME = CInt(strDateTime.Substring(8, 4))
                        .mintSEND = intErr
                        .mintSEND_CNT = intCount


                        gobjRegMF.mbln有効(19) = True
                        gobjRegMF.mbln有効(20) = True
                        gobjRegMF.mbln有効(21) = True
                        gobjRegMF.mbln有効(22) = True

                End Select

            End With

            ' A False return is logged and not passed back to the caller. Callers carry on as if
            ' the update had succeeded.
            If gobjRegMF.fncレジ集配信_変更() = False Then
                Write_Log("UpdateRegMaster", "■RegMf Update Failure  " + strMode)
            End If
        Catch ex As Exception
            Write_Log("UpdateRegMaster", "★Error : " & ex.Message)

        End Try
    End Sub

    ''' <summary>
    ''' Checks that the first 12 characters form yyMMdd followed by HHmmss. A name shorter than 12
    ''' characters, or with non-numeric characters there, throws inside CInt or Substring and is
    ''' logged, and False is returned.
    ''' </summary>
    Private Function fncCheckDateType(strFileName As String) As Boolean
        Dim bRetc As Boolean = False
        Try
            Dim strDate As String
            Dim intTime As Integer

            strDate = strFileName.Substring(0, 6)
            intTime = CInt(strFileName.Substring(6, 6))
            ' CInt removes leading zeros and the "00/00/00" pattern puts them back, so the six
            ' digits become yy/MM/dd. Adding "20" makes a four-digit year before IsDate checks it.
            If IsDate("20" + Format(CInt(strDate), "00/00/00")) = True Then
                ' The time is checked the same way. For example, 93045 is formatted as 09:30:45,
                ' while a value such as 256000 becomes 25:60:00 and fails.
                If IsDate(Format(intTime, "00:00:00")) = True Then
                    bRetc = True
                End If
            End If

        Catch ex As Exception
            Write_Log("fncCheckDateType", "■Not DateFileName " + strFileName)
        End Try
        Return bRetc
    End Function

    ''' <summary>
    ''' Runs once per session from Syori_Pos. It deletes files in each qualifying terminal's BackUP
    ''' folder that were created more than one month before now. There is no Try here, so a locked
    ''' file stops the purge and the exception goes to the caller.
    ''' </summary>
    Private Sub DeleteBackUpFile()
        Dim row As DataRow
        Dim strBackUpDir As String = ""

        For Each row In gobjRegMF.mDBTable.Rows
            If CInt(row("OPEN_SW")) = 0 And row("TANMATU").ToString.Trim.ToUpper = "MATE" Then
                '取り込んだデータをBackUpファイルに追加する

                strBackUpDir = GetRegDir(row, mudtXmlIni.XmlFtpRoot) + "BackUP\"

                ' A terminal without a BackUP folder is skipped. This sub does not create one;
                ' subToBackUp does.
                If Directory.Exists(strBackUpDir) = False Then
                    Continue For
                End If
                Dim strSubFile As String
                For Each strSubFile In My.Computer.FileSystem.GetFiles(strBackUpDir)
                    Dim fi As FileInfo = My.Computer.FileSystem.GetFileInfo(strSubFile)
                    ' The age is measured from the file's creation time, and subToBackUp keeps
                    ' appending to existing files, so a backup is deleted one month after it was
                    ' first created even if data was added later.
                    If fi.CreationTime.AddMonths(1) < Now Then
                        My.Computer.FileSystem.DeleteFile(strSubFile)
                    End If
                Next
            End If
        Next
    End Sub

    ''' <summary>
    ''' Appends an imported file to a backup named after the first six characters of its name, then
    ''' deletes the original. If the copy fails, the original stays in place under its -REN- name
    ''' and is picked up again on the next pass.
    ''' </summary>
    Private Sub subToBackUp(strRecvDir As String, strFileName As String)
        Dim strBackUpDir As String = strRecvDir + "BackUP\"

        ' The folder is created outside the Try, so a failure here goes to the Catch in
        ' Syori_PosUriage.
        If Directory.Exists(strBackUpDir) = False Then
            Directory.CreateDirectory(strBackUpDir)
        End If

        Try
            Dim strBackUpFile As String
            Dim strSrcFile As String
            ' The name must be at least six characters long. Every file whose name starts with the
            ' same six characters goes into one backup, so the copy of a SEND file and the copy of
            ' a RECV file share the same -SEND.CSV file.
            Dim strPrefix As String = strFileName.Substring(0, 6)
            strSrcFile = strRecvDir + strFileName
            strBackUpFile = strBackUpDir + strPrefix + "-SEND.CSV"

            ' Reading and writing both use the system default encoding, so the content is not
            ' re-encoded. Copying line by line normalises line endings and adds a final line
            ' break.
            Using reader As New System.IO.StreamReader(strSrcFile, System.Text.Encoding.Default)
                ' The True argument opens the backup for appending, so earlier content is kept.
                Using writer As New System.IO.StreamWriter(strBackUpFile, True, System.Text.Encoding.Default)
                    '内容を全て読み込む
                    While reader.EndOfStream = False
                        writer.WriteLine(reader.ReadLine)
                    End While
                End Using
            End Using

            'BackUpファイルに追加出来たら、必要なし

            My.Computer.FileSystem.DeleteFile(strRecvDir + strFileName)
        Catch ex As Exception
            ' The source file is deleted only after the copy finishes. When this Catch is reached,
            ' the original file is still in place.
            Write_Log("subToBackUp", "■Failure  BackUpﾌｫﾙﾀﾞｰへのAppend " + strFileName)
        End Try
    End Sub

    ''' <summary>
    ''' Moves a file that failed to import into FtpRoot\KAISYA&lt;company&gt;\ErrData\ under a name
    ''' that includes the store and terminal codes, then shows frmErrMsg pointing at it.
    ''' </summary>
    Private Sub subToErrDir(row As DataRow, strFileName As String)
        Dim strErrDir As String
        Dim strErrFile As String
        Dim strPosRecvDir As String
        Try
            strPosRecvDir = GetRegDir(row, mudtXmlIni.XmlFtpRoot)
            ' A blank XmlFtpRoot makes the Chars index -1, which throws, so the move is skipped
            ' and only the failure is logged.
            Dim strFtpRoot As String = Trim(mudtXmlIni.XmlFtpRoot)
            strErrDir = ""
            If strFtpRoot.Chars(strFtpRoot.Length - 1) <> "\" Then
                strFtpRoot += "\"
            End If
            ' The error folder is shared by every store and terminal of the company, which is why
            ' the file name below adds the store and terminal codes.
            strErrDir = strFtpRoot + "KAISYA" + row("KAISYA").ToString + "\ErrData\"
            If Directory.Exists(strErrDir) = False Then
                Directory.CreateDirectory(strErrDir)
            End If

            With row
                ' The codes are zero-padded, so TENPO 12 and CD 3 give the prefix T00012R003- in
                ' front of the original name.
                strErrFile = strErrDir + "T" + Format(.Item("TENPO"), "00000") + "R" + Format(.Item("CD"), "000") + "-" + strFileName
                ' The True argument overwrites an earlier error file with the same name.
                My.Computer.FileSystem.MoveFile(strPosRecvDir + strFileName, strErrFile, True)

                Dim objfrmErrDlg As frmErrMsg
                ' The form's default instance is used, so each failure fills in and shows the same
                ' dialog. Show is modeless, so processing carries on.
                objfrmErrDlg = frmErrMsg
                objfrmErrDlg.gstrDir = strErrDir
                ' Removing the folder part leaves only the file name in gstrFile.
                objfrmErrDlg.gstrFile = Replace(strErrFile, strErrDir, "")
                frmErrMsg.Show()
            End With
        Catch ex As Exception
            Write_Log("subToErrDir", "■Failure  ErrDataﾌｫﾙﾀﾞｰへの移動 " + strFileName)
        End Try
    End Sub

#End Region

#Region "SQL文作成"
    ''' <summary>
    ''' Builds the item query for one company and store. KUBUN is 1, and the columns follow the
    ''' shared layout KUBUN, DELFLAG, CD_01, CD_02, NUM_01 to NUM_20 and CHR_01 to CHR_08, with
    ''' NUM_21 to NUM_30 added at the end.
    ''' </summary>
    Private Function fncMakeSQL_SSYOHN(intKaisya As Integer, intTenpo As Integer) As String
        Dim strWork As String

        strWork = ""
        'SQL文作成
        strWork += " SELECT "
        ' Each builder returns a fixed KUBUN constant: 1 here, 2 for SBUMON, 3 for STANTO, 6 for
        ' SMIXMT and 7 for STOKBI. This tells apart rows that share the same column names.
        strWork += "                1   AS KUBUN"                                         '商品処理
        strWork += " ,NVL(DELFLAG  ,0 ) AS DELFLAG"                                       '削除ﾌﾗｸﾞ
        strWork += " ,NVL(CD       ,0 ) AS CD_01"                                         'コード
        strWork += " ,NVL(SCD      ,0 ) AS CD_02"                                         '小コード
        strWork += " ,NVL(BUMON    ,0 ) AS NUM_01"                                        '部門ｺｰﾄﾞ
        strWork += " ,NVL(CLASS    ,0 ) AS NUM_02"                                        'クラス
        strWork += " ,NVL(MAKER    ,0 ) AS NUM_03"                                        'メーカー
        strWork += " ,NVL(MAKER    ,0 ) AS NUM_04"                                        'メーカー
        strWork += " ,NVL(KISETU   ,0 ) AS NUM_05"                                        '季節商品
        strWork += " ,NVL(URITAX   ,0 ) AS NUM_06"                                        '内外税
        strWork += " ,NVL(DKIN     ,0 ) AS NUM_07"                                        '通常売価
        strWork += " ,NVL(DKINS    ,0 ) AS NUM_08"                                        '通常下代
        ' TRUNC with 0 digits drops the fractional part of the amount, so 1980.5 becomes 1980.
        ' NUM_10, NUM_16 and NUM_17 are handled the same way.
        strWork += " ,TRUNC(NVL(UKIN ,0), 0) AS NUM_09"                                        '売出し売価
        strWork += " ,TRUNC(NVL(UKINS ,0), 0) AS NUM_10"                                        '売出し下代
        strWork += " ,NVL(ITAK     ,0 ) AS NUM_11"                                        '委託区分
        strWork += " ,NVL(NKUBN1   ,0 ) AS NUM_12"                                        '値札区分
        strWork += " ,NVL(MENKUBN  ,0 ) AS NUM_13"                                        '免許区分
        strWork += " ,NVL(SSDATE   ,0 ) AS NUM_14"
        strWork += " ,NVL(MIX      ,0 ) AS NUM_15"                                        '混在区分
        strWork += " ,TRUNC(NVL(TEIKA ,0), 0) AS NUM_16"                                        '定価
        strWork += " ,TRUNC(NVL(TUKIN ,0), 0) AS NUM_17"                                        '積送金額
        strWork += " ,NVL(NBRITU   ,0 ) AS NUM_18"                                        '値下げ率
        strWork += " ,NVL(NKUBN2   ,0 ) AS NUM_19"                                        '値下区分
        strWork += " ,NVL(PBAISU   ,0 ) AS NUM_20"                                        '売上金額（小数点以下桁数）
        strWork += " ,NVL(NM     ,' ' ) AS CHR_01"                                        '商品名
        strWork += " ,NVL(KANA   ,' ' ) AS CHR_02"                                        '商品名カナ
        strWork += " ,NVL(HINBAN ,' ' ) AS CHR_03"                                        '品番
        strWork += " ,NVL(COLOR  ,' ' ) AS CHR_04"                                        'カラー
        strWork += " ,NVL(SSIZE  ,' ' ) AS CHR_05"                                        'サイズ
        ' The three amounts are joined into one text column, and a missing amount becomes 0. For
        ' example, 100, 200 and a null give "100/200/0".
        strWork += " , ( TO_CHAR(NVL(KUKIN1, 0)) || '/' || TO_CHAR(NVL(KUKIN2, 0)) || '/' || TO_CHAR(NVL(KUKIN3, 0)) ) AS CHR_06"
        ' When gblnMKUBN is off, CHR_07 is six spaces, so the column is always present.
        If gblnMKUBN = True Then
            strWork += " ,NVL(MKUBN   ,0 ) AS CHR_07"                                        '値段区分
        Else
            strWork += " ,       '      '   AS CHR_07"                                        '値段区分
        End If
        strWork += " ,NVL(NM     ,' ' ) AS CHR_08"                                        '名称マスター参照
        ' NUM_21 to NUM_30 exist only in this query. The other builders stop at NUM_20.
        strWork += " ,NVL(FPOINT        ,0 ) AS NUM_21"                                     '少数店ポイント
        strWork += " ,NVL(TANI          ,0 ) AS NUM_22"                                     '単位
        strWork += " ,NVL(IRISUU        ,0 ) AS NUM_23"                                     '入数
        strWork += " ,NVL(COLONO        ,0 ) AS NUM_24"                                     'カラーNO
        strWork += " ,NVL(SIZENO        ,0 ) AS NUM_25"                                     'サイズNO
        strWork += " ,0                      AS NUM_26"                                     'バーコードフラグ
        strWork += " ,NVL(TAXNO         ,0 ) AS NUM_27"                                     '１個目の割引消費税税率番号
        strWork += " ,NVL(TAXNO2        ,0 ) AS NUM_28"                                     '２個目の割引消費税税率番号
        strWork += " ,NVL(UKIN_K2       ,0 ) AS NUM_29"                                     '売出し売価
        strWork += " ,NVL(UKINS_K2      ,0 ) AS NUM_30"                                     '売出し下代
        strWork += " FROM SSYOHN "

        '会社・店指定
        strWork += " WHERE KAISYA = " + intKaisya.ToString
        strWork += "   AND TENPO = " + intTenpo.ToString
        strWork += "   AND PGMID = 'H0103MT'"

        ' The company, the store and PGMID 'H0103MT' all have to match. The numbers are Integer
        ' parameters, so nothing in them needs quoting.
        fncMakeSQL_SSYOHN = strWork
    End Function

    ''' <summary>
    ''' Builds the query for one store with KUBUN 6. The source columns fill NUM_01 to NUM_10 and
    ''' CHR_01, and the remaining slots are padded with 0 or six spaces to keep the shared layout.
    ''' </summary>
    Private Function fncMakeSQL_SMIXMT(intKaisya As Integer, intTenpo As Integer) As String
        Dim strWork As String

        strWork = ""
        'SQL文作成
        strWork += " SELECT "
        strWork += "                6   AS KUBUN"                                         '混在マスター
        strWork += " ,NVL(DELFLAG  ,0 ) AS DELFLAG"                                       '削除ﾌﾗｸﾞ
        strWork += " ,NVL(CD       ,0 ) AS CD_01"                                         'コード
        strWork += " ,              0   AS CD_02"                                         '小コード
        strWork += " ,NVL(STRDATE  ,0 ) AS NUM_01"                                        '開始日付
        strWork += " ,NVL(ENDDATE  ,0 ) AS NUM_02"                                        '終了日付
        strWork += " ,NVL(STRTIME  ,0 ) AS NUM_03"                                        '開始時間
        strWork += " ,NVL(ENDTIME  ,0 ) AS NUM_04"                                        '終了時間
        strWork += " ,NVL(KOSU1    ,0 ) AS NUM_05"                                        '個数１
        strWork += " ,NVL(KIN1     ,0 ) AS NUM_06"                                        '金額１
        strWork += " ,NVL(KOSU2    ,0 ) AS NUM_07"                                        '個数２
        strWork += " ,NVL(KIN2     ,0 ) AS NUM_08"                                        '金額２
        strWork += " ,NVL(KOSU3    ,0 ) AS NUM_09"                                        '個数３
        strWork += " ,NVL(KIN3     ,0 ) AS NUM_10"                                        '金額３
        ' These constant columns keep the column count and names the same as in the other
        ' builders.
        strWork += " ,              0   AS NUM_11"
        strWork += " ,              0   AS NUM_12"
        strWork += " ,              0   AS NUM_13"
        strWork += " ,              0   AS NUM_14"
        strWork += " ,              0   AS NUM_15"
        strWork += " ,              0   AS NUM_16"
        strWork += " ,              0   AS NUM_17"
        strWork += " ,              0   AS NUM_18"
        strWork += " ,              0   AS NUM_19"
        strWork += " ,              0   AS NUM_20"
        strWork += " ,NVL(NM     ,' ' ) AS CHR_01"                                        '商品名
        strWork += " ,       '      '   AS CHR_02"
        strWork += " ,       '      '   AS CHR_03"
        strWork += " ,       '      '   AS CHR_04"
        strWork += " ,       '      '   AS CHR_05"
        strWork += " ,       '      '   AS CHR_06"
        strWork += " ,       '      '   AS CHR_07"
        strWork += " ,       '      '   AS CHR_08"
        strWork += " FROM SMIXMT "

        '会社指定
        strWork += " WHERE KAISYA = " + intKaisya.ToString
        strWork += "   AND TENPO = " + intTenpo.ToString
        strWork += "   AND PGMID = 'H0103MT'"

        fncMakeSQL_SMIXMT = strWork
    End Function

    ''' <summary>
    ''' Builds the query for one store with KUBUN 7. Here CD_01 comes from JAN and CD_02 from CD,
    ''' and only NUM_01 to NUM_10 carry data.
    ''' </summary>
    Private Function fncMakeSQL_STOKBI(intKaisya As Integer, intTenpo As Integer) As String
        Dim strWork As String

        strWork = ""
        'SQL文作成
        strWork += " SELECT "
        strWork += "                7   AS KUBUN"                                         '特売マスター
        strWork += " ,NVL(DELFLAG  ,0 ) AS DELFLAG"                                       '削除ﾌﾗｸﾞ
        strWork += " ,NVL(JAN      ,0 ) AS CD_01"                                         'コード
        strWork += " ,NVL(CD       ,0 ) AS CD_02"                                         '小コード
        strWork += " ,NVL(STRDATE  ,0 ) AS NUM_01"                                        '開始日付
        strWork += " ,NVL(ENDDATE  ,0 ) AS NUM_02"                                        '終了日付
        strWork += " ,NVL(STRTIME  ,0 ) AS NUM_03"                                        '開始時間
        strWork += " ,NVL(ENDTIME  ,0 ) AS NUM_04"                                        '終了時間
        strWork += " ,TRUNC(NVL(UKIN ,0), 0) AS NUM_05"                                        '売出し売価
        strWork += " ,NVL(DKIN     ,0 ) AS NUM_06"                                        '通常売価
        strWork += " ,NVL(MIX      ,0 ) AS NUM_07"                                        '混在ｾｯﾄ
        strWork += " ,COALESCE(TAXNO    ,0 ) AS NUM_08"                                   '１個目の割引消費税税率番号
        strWork += " ,COALESCE(TAXNO2   ,0 ) AS NUM_09"                                   '２個目の割引消費税税率番号
        strWork += " ,COALESCE(UKIN_K   ,0 ) AS NUM_10"                                   '売出し売価より取得に変更
        strWork += " ,              0   AS NUM_11"
        strWork += " ,              0   AS NUM_12"
        strWork += " ,              0   AS NUM_13"
        strWork += " ,              0   AS NUM_14"
        strWork += " ,              0   AS NUM_15"
        strWork += " ,              0   AS NUM_16"
        strWork += " ,              0   AS NUM_17"
        strWork += " ,              0   AS NUM_18"
        strWork += " ,              0   AS NUM_19"
        strWork += " ,              0   AS NUM_20"
        strWork += " ,       '      '   AS CHR_01"
        strWork += " ,       '      '   AS CHR_02"
        strWork += " ,       '      '   AS CHR_03"
        strWork += " ,       '      '   AS CHR_04"
        strWork += " ,       '      '   AS CHR_05"
        strWork += " ,       '      '   AS CHR_06"
        strWork += " ,       '      '   AS CHR_07"
        strWork += " ,       '      '   AS CHR_08"
        strWork += " FROM STOKBI "

        '会社指定
        strWork += " WHERE KAISYA = " + intKaisya.ToString
        strWork += "   AND TENPO = " + intTenpo.ToString
        strWork += "   AND PGMID = 'H0103MT'"

        ' This is the only builder that sorts its rows, ordering them by CD.
        strWork += " ORDER BY CD "

        fncMakeSQL_STOKBI = strWork
    End Function

    ''' <summary>
    ''' Builds the query for a whole company with KUBUN 2. There is no store filter, so every store
    ''' of the company gets the same rows.
    ''' </summary>
    Private Function fncMakeSQL_SBUMON(intKaisya As Integer) As String
        Dim strWork As String

        'SQL文作成
        strWork = ""
        strWork += " SELECT "
        ' Eighteen of the twenty NUM slots carry data, with NUM_20 fixed at 0. CHR_01 and CHR_02
        ' hold the name and the kana name.
        strWork += "                2   AS KUBUN"                                         '部門マスター
        strWork += " ,NVL(DELFLAG  ,0 ) AS DELFLAG"                                       '削除ﾌﾗｸﾞ
        strWork += " ,NVL(CD       ,0 ) AS CD_01"                                         'コード
        strWork += " ,              0   AS CD_02"
        strWork += " ,NVL(GRUP     ,0 ) AS NUM_01"                                        'ｸﾞﾙｰﾌﾟ
        strWork += " ,NVL(BKUBN2   ,0 ) AS NUM_02"                                        '分類
        strWork += " ,NVL(GENKARITU,0 ) AS NUM_03"                                        '部門平均原価率
        strWork += " ,NVL(IKUBN    ,0 ) AS NUM_04"                                        '委託
        strWork += " ,NVL(ISIIRE   ,0 ) AS NUM_05"                                        '委託仕入
        strWork += " ,NVL(KRRKI    ,0 ) AS NUM_06"                                        '軽減税率適用
        strWork += " ,NVL(KYKF     ,0 ) AS NUM_07"                                        '協約フラグ
        strWork += " ,NVL(ZKUBN    ,0 ) AS NUM_08"
        strWork += " ,NVL(URITAX   ,0 ) AS NUM_09"                                        '内外税
        strWork += " ,NVL(BKUBN1   ,0 ) AS NUM_10"                                        '部門割引区分
        strWork += " ,NVL(NBRITU   ,0 ) AS NUM_11"                                        '値下率
        strWork += " ,NVL(NBSDATE  ,0 ) AS NUM_12"                                        '値下開始日付
        strWork += " ,NVL(NBEDATE  ,0 ) AS NUM_13"                                        '値下終了日付
        strWork += " ,NVL(NKUBN2   ,0 ) AS NUM_14"                                        '値下区分
        strWork += " ,NVL(PBAISU   ,0 ) AS NUM_15"                                        '売上金額（小数点以下）
        strWork += " ,NVL(MKUBN    ,0 ) AS NUM_16"                                        '値段区分
        strWork += " ,NVL(MENKUBN  ,0 ) AS NUM_17"                                        '免許区分
        strWork += " ,COALESCE(TAXNO    ,0 ) AS NUM_18"                                   '１個目の割引消費税税率番号
        strWork += " ,COALESCE(TAXNO2   ,0 ) AS NUM_19"                                   '２個目の割引消費税税率番号
        strWork += " ,              0   AS NUM_20"
        strWork += " ,NVL(NM     ,' ' ) AS CHR_01"                                        '名称
        strWork += " ,NVL(KANA   ,' ' ) AS CHR_02"                                        '商品名カナ
        strWork += " ,       '      '   AS CHR_03"
        strWork += " ,       '      '   AS CHR_04"
        strWork += " ,       '      '   AS CHR_05"
        strWork += " ,       '      '   AS CHR_06"
        strWork += " ,       '      '   AS CHR_07"
        strWork += " ,       '      '   AS CHR_08"
        strWork += " FROM SBUMON "

        '会社指定
        strWork += " WHERE KAISYA = " + intKaisya.ToString
        strWork += "   AND PGMID = 'H0103MT'"

        fncMakeSQL_SBUMON = strWork
    End Function

    ''' <summary>
    ''' Builds the query for a whole company with KUBUN 3. The record's own TENPO goes into NUM_01,
    ''' and the permission flag columns and LEVELNO fill NUM_02 to NUM_17.
    ''' </summary>
    Private Function fncMakeSQL_STANTO(intKaisya As Integer) As String
        Dim strWork As String

        strWork = ""
        'SQL文作成
        strWork = ""
        strWork += " SELECT "
        ' Only CHR_01 carries text. The other CHR slots are padded with six spaces, like in the
        ' other builders.
        strWork += "                3   AS KUBUN"                                         '担当者マスター
        strWork += " ,NVL(DELFLAG  ,0 ) AS DELFLAG"                                       '削除ﾌﾗｸﾞ
        strWork += " ,NVL(CD       ,0 ) AS CD_01"                                         'コード
        strWork += " ,              0   AS CD_02"
        strWork += " ,NVL(TENPO    ,0 ) AS NUM_01"
        strWork += " ,NVL(ANSYO    ,0 ) AS NUM_02"
        strWork += " ,NVL(OPNFLG   ,0 ) AS NUM_03"
        strWork += " ,NVL(URIFLG   ,0 ) AS NUM_04"
        strWork += " ,NVL(HENFLG   ,0 ) AS NUM_05"
        strWork += " ,NVL(VIDFLG   ,0 ) AS NUM_06"
        strWork += " ,NVL(TENFLG   ,0 ) AS NUM_07"
        strWork += " ,NVL(CLSFLG   ,0 ) AS NUM_08"
        strWork += " ,NVL(JNLFLG   ,0 ) AS NUM_09"
        strWork += " ,NVL(MONFLG  ,0 ) AS NUM_10"
        strWork += " ,NVL(XPRFLG   ,0 ) AS NUM_11"
        strWork += " ,NVL(NIPFLG   ,0 ) AS NUM_12"
        strWork += " ,NVL(PRMFLG   ,0 ) AS NUM_13"
        strWork += " ,NVL(KAKFLG   ,0 ) AS NUM_14"
        strWork += " ,NVL(SYOFLG   ,0 ) AS NUM_15"
        strWork += " ,NVL(KANFLG   ,0 ) AS NUM_16"
        strWork += " ,NVL(LEVELNO  ,0 ) AS NUM_17"
        strWork += " ,              0   AS NUM_18"
        strWork += " ,              0   AS NUM_19"
        strWork += " ,              0   AS NUM_20"
        strWork += " ,NVL(NM     ,' ' ) AS CHR_01"                                        '名称
        strWork += " ,       '      '   AS CHR_02"
        strWork += " ,       '      '   AS CHR_03"
        strWork += " ,       '      '   AS CHR_04"
        strWork += " ,       '      '   AS CHR_05"
        strWork += " ,       '      '   AS CHR_06"
        strWork += " ,       '      '   AS CHR_07"
        strWork += " ,       '      '   AS CHR_08"
        strWork += " FROM STANTO "

        '会社指定
        strWork += " WHERE KAISYA = " + intKaisya.ToString
        strWork += "   AND PGMID = 'H0103MT'"

        fncMakeSQL_STANTO = strWork
    End Function
#End Region

End Class
