' Runs the form's polling loop and pushes master-table changes out as CSV files to per-register
' folders. subLoop wakes about once a second and opens the Oracle connection held by gobjCommDB.
' It then optionally runs the handheld program, POS processing and an external program, and at the
' quit time it backs up sales files and starts the shutdown programs. Distribute walks the
' register-master rows that are open, not sending and of terminal type MATE, and creates each
' register folder through GetRegDir. On each change of company or shop it calls the fncMake_
' functions, which mark table rows with PGMID 'H0103MT', read them, append them through
' AppendAllRegDir and AppendCSV, and delete the marked rows only after every append succeeded.
Imports System.IO
Imports clsCommDB.CommDB
Imports clsTENPO.TENPO
Imports H0103MT.frmH0103MT.XmlData
Imports Microsoft.VisualBasic.FileIO
Imports Oracle.DataAccess.Client
Imports System.Threading
Imports System.Windows.Forms
Imports System.Text
Imports System.Xml.Serialization

Partial Public Class frmH0103MT
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' メインループ
    ''' </summary>
    Private Sub subLoop()
        ' blnFirst forces the handheld program to run on the first pass even when
        ' subSyori_Handy(False) returns False, and it is cleared after that run. Because the
        ' condition uses Or rather than OrElse, subSyori_Handy is still called on every pass where
        ' the setting and file checks hold.
        Dim blnFirst As Boolean = True
        Dim strH0120TYDir As String
        Dim exp As Exception
        ' btnQuit_Click clears mblnLoop with Shift held, and so does the quit-time branch below.
        ' The DoEvents calls let that click be handled while this loop owns the UI thread.
        While mblnLoop
            System.Threading.Thread.Sleep(1000)
            Application.DoEvents()


            Try
                If gobjCommDB.mcnnMate.State <> ConnectionState.Open Then
                    gobjCommDB.mcnnMate.Open()
                End If

            Catch exp
                Write_Log("mblnLoop", "▲Error Oracle Open : " & exp.Message)
                ' Format(Now, "yyyyMMddHHmm") yields a 12-digit number whose digits run from most
                ' to least significant, so a plain Long comparison against glngQuitDateTime orders
                ' times correctly.
                If glngQuitDateTime < CLng(Format(Now, "yyyyMMddHHmm")) Or gblnASP Then
                    ' Past the quit time, or in ASP mode, a failed open skips the work and jumps
                    ' straight to the shutdown steps instead of retrying.
                    GoTo Lfor
                End If
                ' Otherwise the loop waits a further three seconds and retries the open on the
                ' next pass.
                System.Threading.Thread.Sleep(3000)
                Continue While
            End Try

            If Trim(mudtXmlIni.XmlRadioHandy) = "1" AndAlso
               IO.File.Exists("FrmHandy.exe") AndAlso (subSyori_Handy(False) Or blnFirst) Then

                ' The handheld program gets /auto=1, and the loop blocks for up to 300000 ms,
                ' which is five minutes, waiting for it to exit.
                Dim objProc As New Process
                With objProc.StartInfo
                    .FileName = "FrmHandy.exe"
                    .Arguments = "/auto=1"
                    .WindowStyle = ProcessWindowStyle.Normal
                End With
                objProc.Start()
                objProc.WaitForExit(300000)
                objProc.Dispose()
                blnFirst = False
            End If

            If gblnASP Then
                ' In ASP mode the Janal directory is per company, built from gintIni会社, and is
                ' created on first use.
                gstrDirJanal = IO.Path.GetFullPath("C:\Janal\Kaisya" & gintIni会社.ToString)
                If Not My.Computer.FileSystem.DirectoryExists(gstrDirJanal) Then
                    My.Computer.FileSystem.CreateDirectory(gstrDirJanal)
                End If
            End If


            If Trim(mudtXmlIni.XmlPos) = "1" Then
                Syori_Pos()
            End If

            If gstr外部呼出プログラム <> "" Then
                sbProcess()
            End If

            ' GreenYellow marks a finished cycle; Distribute switches the label to Blue and the
            ' fncMake_ functions switch it to Red while they work.
            lblCircle.ForeColor = Color.GreenYellow
            lblCircle.Refresh()
Lfor:
            ' Lfor is reached both after a normal pass and through the GoTo above, with the same
            ' quit test. In ASP mode this branch is always taken, so the loop runs one pass only.
            If glngQuitDateTime < CLng(Format(Now, "yyyyMMddHHmm")) Or gblnASP Then

                ' Clearing mblnLoop makes this the last pass, but the rest of the body still runs:
                ' the connection is closed and the H0120 check is still made.
                mblnLoop = False
                Dim strEndHostMsHTExe As String = gstrAPL_PATH & "\EndHostMsHT.exe"
                If IO.File.Exists(strEndHostMsHTExe) And Not gblnASP Then
                    Shell(strEndHostMsHTExe, AppWinStyle.Hide)
                End If

                '終了時にCSV吸い上げを行う
                ' When the database cannot be opened, the sales files are left as they are and
                ' the shutdown steps go on.
                If gblnWriteCsv And Not gblnASP Then
                    Try
                        If gobjCommDB.mcnnMate.State <> ConnectionState.Open Then
                            gobjCommDB.mcnnMate.Open()
                        End If

                        ' The sales file object is built from the start date and the CSV copy
                        ' directory. Copy runs only when Write reports success.
                        Dim objUriFile As New clsUriFile(gintSTART_Date, gstrCsvCopyDirectry)
                        ' 売上ﾌｧｲﾙをﾊﾞｯｸｱｯﾌﾟ
                        If objUriFile.Write(gintSTART_Date, gintSTART_Time, True) Then
                            objUriFile.Copy()
                        End If
                        OracleConnection.ClearAllPools()
                        If gobjCommDB.mcnnMate.State = ConnectionState.Open Then
                            gobjCommDB.mcnnMate.Close()
                        End If
                    Catch exp
                        Write_Log("mblnLoop", "▲Error Oracle Open : " & exp.Message)
                    End Try
                End If

                Dim strBackupExe As String = gstrAPL_PATH & "\Backup.exe"
                If IO.File.Exists(strBackupExe) And Not gblnASP Then
                    Shell(strBackupExe, AppWinStyle.NormalFocus)
                End If
            End If

            ' The connection is closed and the pools cleared at the end of every pass, so the open
            ' at the top of the next pass starts from a closed connection.
            OracleConnection.ClearAllPools()
            If gobjCommDB.mcnnMate.State = ConnectionState.Open Then
                gobjCommDB.mcnnMate.Close()
            End If

            ' The H0120TY launch check runs only when a directory is configured and actually
            ' exists.
            strH0120TYDir = Trim(mudtXmlIni.XmlH0120Dir)
            If strH0120TYDir <> "" AndAlso IO.Directory.Exists(strH0120TYDir) Then
                CheckStart_H0120TY()
            End If

            System.Threading.Thread.Sleep(1000)
            Application.DoEvents()
        End While
    End Sub

    ''' <summary>
    ''' ファイル名称の変更
    ''' </summary>
    ''' <param name="strFileName"></param>
    ''' <param name="strReFileName"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function fncReName(ByVal strFileName As String, ByVal strReFileName As String) As Boolean

        ' Failure is reported by a False return and a log line instead of an exception. RenameFile
        ' expects a bare new name; a path in strReFileName makes it throw, which lands in the
        ' catch.
        Try
            My.Computer.FileSystem.RenameFile(strFileName, strReFileName)
            Write_Log("fncReName", "○ReName Success   FileName = " & strFileName)
            Return True
        Catch objEr As Exception
            Write_Log("fncReName", "▲ReName Failure   FileName = " & strFileName)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' 終了
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub btnQuit_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnQuit.Click
        ' Only a click made while Shift is held stops the loop; a plain click leaves mblnLoop
        ' unchanged.
        With My.Computer.Keyboard
            If .ShiftKeyDown Then
                mblnLoop = False
            End If
        End With
    End Sub

    ''' <summary>
    ''' 古いログファイルの削除
    ''' </summary>
    ''' <param name="strDir"></param>
    ''' <remarks></remarks>
    Private Sub subDeleteOldFile(ByVal strDir As String)
        ' A missing directory is skipped without error.
        If Not My.Computer.FileSystem.DirectoryExists(strDir) Then Exit Sub

        With My.Computer.FileSystem
            ' GetFiles here lists only the top-level files of strDir; subfolders are not visited.
            For Each strFile As String In .GetFiles(strDir)
                Dim objFileInfo As System.IO.FileInfo = .GetFileInfo(strFile)
                ' A file is deleted once two calendar months have passed since its creation time.
                ' For example, a file created on the 10th of a month goes after the 10th two
                ' months later.
                If objFileInfo.CreationTime.AddMonths(2) < Now Then
                    .DeleteFile(strFile)
                End If
            Next
        End With

    End Sub

    ''' <summary>
    ''' サイズチェック・Move
    ''' </summary>
    Private Sub subCheckSize_Move(ByVal strFileName As String, ByVal strBackFile As String, ByVal lngMaxKbyte As Long)

        If My.Computer.FileSystem.FileExists(strFileName) Then
            Dim lngFSize As Long = My.Computer.FileSystem.GetFileInfo(strFileName).Length

            ' The limit is in kilobytes. With lngMaxKbyte = 1024, files over 1,048,576 bytes are
            ' copied to strBackFile, overwriting any earlier backup, and the original is then
            ' deleted.
            If lngFSize > lngMaxKbyte * 1024 Then
                My.Computer.FileSystem.CopyFile(strFileName, strBackFile, True)
                My.Computer.FileSystem.DeleteFile(strFileName)
            End If
        End If

    End Sub

    ''' <summary>
    ''' TEST ROCK
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub TestLock()
        Dim strWork As String
        Dim intFile As Integer = 1
        Dim strShareFiles As String = gstrAPL_PATH & "\Handy\10.1.1.191\ShareTestUrisend.dat"

        ' The file is opened in binary mode with LockReadWrite, so other processes can neither
        ' read nor write it until FileClose releases it.
        FileOpen(intFile, strShareFiles, OpenMode.Binary, , OpenShare.LockReadWrite)

        strWork = "60000100300070001192305503200200000000000000000001+0005+0001200005080128444443+000003501419360030下の段          " & vbCrLf
        FilePut(intFile, strWork)

        strWork = "60000100300070002978488135621000000000000000000001+0001+0000250005080128444443+000003501419390030本の上の段      " & vbCrLf
        FilePut(intFile, strWork)

        strWork = "61000100300070001+00014500+000690+00012400+00012400+00000000080128141945444441+0000000000000000000000001        0" & vbCrLf
        FilePut(intFile, strWork)

        FileClose(intFile)
    End Sub

    Private Sub btnLog_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnLog.Click
        ' A XmlShow setting of "2" disables switching the window size.
        If Trim(mudtXmlIni.XmlShow) = "2" Then
            Exit Sub
        End If

        ' Each click toggles between the detail size and the normal size. The normal height
        ' depends on whether XmlShow is "3".
        If Me.Width <> C_WIDTH_DETAIL Then
            Me.Width = C_WIDTH_DETAIL
            Me.Height = C_HEIGHT_DETAIL
        Else
            Me.Width = C_WIDTH_NORMAL
            If Trim(mudtXmlIni.XmlShow) = "3" Then
                Me.Height = C_HEIGHT_NORMAL_3
            Else
                Me.Height = C_HEIGHT_NORMAL
            End If
        End If
    End Sub

    ''' <summary>
    ''' H0120TY.exeの起動チェック
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub CheckStart_H0120TY()
        Const C_SPLIT_STR As String = ","
        Dim intEndTime As Integer
        Dim intStartTime As Integer
        Dim intNowTime As Integer
        Dim strH0120TYFile As String = gstrAPL_PATH & "\H0120TY.exe"
        ' XmlH0120Time is a comma-separated list of HH:mm times; colons are removed and "00" is
        ' appended to each entry to form HHmmss. For example, "09:00,13:30" becomes 90000 and
        ' 133000.
        Dim strStartTimes As String = Trim(mudtXmlIni.XmlH0120Time).Replace(":", "")
        Dim strStartTimeArray() As String = strStartTimes.Split(C_SPLIT_STR)
        Dim i As Integer

        For i = 0 To strStartTimeArray.Length - 1
            ' Each slot's window runs from its start to the next slot's start, and the last slot
            ' runs to 240000. With the example above the windows are 90000–133000 and
            ' 133000–240000, so the times must be in ascending order for the windows to be
            ' non-empty.
            intStartTime = CInt(strStartTimeArray(i) & "00")
            If i = strStartTimeArray.Length - 1 Then
                intEndTime = 240000
            Else
                intEndTime = CInt(strStartTimeArray(i + 1) & "00")
            End If
            intNowTime = CInt(Now.ToString("HHmmss"))

            ' mblnH0120起動済 needs one element per slot. Its flag makes each slot launch at most
            ' once, because nothing in this method clears it.
            If Not mblnH0120起動済(i) And intNowTime >= intStartTime And intNowTime < intEndTime Then
                Write_Log("CheckStart_H0120TY", "H0120TY 起動時刻")
                ' The flag is set even when H0120TY.exe is absent, so a missing file is logged
                ' once per slot rather than on every pass.
                mblnH0120起動済(i) = True

                If IO.File.Exists(strH0120TYFile) Then
                    Shell(strH0120TYFile, AppWinStyle.MinimizedNoFocus)
                End If

                ' At most one launch happens per call.
                Exit For
            End If
        Next
    End Sub


    Private Sub ReadRestIni()
        Dim strFileName As String = Application.StartupPath & "\INI\H0103MT_レストラン電子マネー.xml"
        ' The XML settings file is read as Shift_JIS and deserialized into RestXmlData.
        Dim enc = Encoding.GetEncoding("Shift_JIS")
        Dim Serializer = New XmlSerializer(GetType(RestXmlData))

        Try
            Using sr = New StreamReader(strFileName, enc)
                gudtRestXmlIni = CType(Serializer.Deserialize(sr), RestXmlData)
            End Using
            gstrRestTenpo = gudtRestXmlIni.XmlTenpo
            Dim INTKEY As Integer = 0
            ' Each of the 20 XmlKubn fields is added under the keys "1" to "20" only when it
            ' parses as an integer. The stored value is the original string, and INTKEY is only a
            ' scratch target for TryParse.
            If Integer.TryParse(gudtRestXmlIni.XmlKubn1, INTKEY) Then gditRestTender.Add("1", gudtRestXmlIni.XmlKubn1)
            INTKEY = 0
            If Integer.TryParse(gudtRestXmlIni.XmlKubn2, INTKEY) Then gditRestTender.Add("2", gudtRestXmlIni.XmlKubn2)
            INTKEY = 0
            If Integer.TryParse(gudtRestXmlIni.XmlKubn3, INTKEY) Then gditRestTender.Add("3", gudtRestXmlIni.XmlKubn3)
            INTKEY = 0
            If Integer.TryParse(gudtRestXmlIni.XmlKubn4, INTKEY) Then gditRestTender.Add("4", gudtRestXmlIni.XmlKubn4)
            INTKEY = 0
            If Integer.TryParse(gudtRestXmlIni.XmlKubn5, INTKEY) Then gditRestTender.Add("5", gudtRestXmlIni.XmlKubn5)
            INTKEY = 0
            If Integer.TryParse(gudtRestXmlIni.XmlKubn6, INTKEY) Then gditRestTender.Add("6", gudtRestXmlIni.XmlKubn6)
            INTKEY = 0
            If Integer.TryParse(gudtRestXmlIni.XmlKubn7, INTKEY) Then gditRestTender.Add("7", gudtRestXmlIni.XmlKubn7)
            INTKEY = 0
            If Integer.TryParse(gudtRestXmlIni.XmlKubn8, INTKEY) Then gditRestTender.Add("8", gudtRestXmlIni.XmlKubn8)
            INTKEY = 0
            If Integer.TryParse(gudtRestXmlIni.XmlKubn9, INTKEY) Then gditRestTender.Add("9", gudtRestXmlIni.XmlKubn9)
            INTKEY = 0
            If Integer.TryParse(gudtRestXmlIni.XmlKubn10, INTKEY) Then gditRestTender.Add("10", gudtRestXmlIni.XmlKubn10)
            INTKEY = 0
            If Integer.TryParse(gudtRestXmlIni.XmlKubn11, INTKEY) Then gditRestTender.Add("11", gudtRestXmlIni.XmlKubn11)
            INTKEY = 0
            If Integer.TryParse(gudtRestXmlIni.XmlKubn12, INTKEY) Then gditRestTender.Add("12", gudtRestXmlIni.XmlKubn12)
            INTKEY = 0
            If Integer.TryParse(gudtRestXmlIni.XmlKubn13, INTKEY) Then gditRestTender.Add("13", gudtRestXmlIni.XmlKubn13)
            INTKEY = 0
            If Integer.TryParse(gudtRestXmlIni.XmlKubn14, INTKEY) Then gditRestTender.Add("14", gudtRestXmlIni.XmlKubn14)
            INTKEY = 0
            If Integer.TryParse(gudtRestXmlIni.XmlKubn15, INTKEY) Then gditRestTender.Add("15", gudtRestXmlIni.XmlKubn15)
            INTKEY = 0
            If Integer.TryParse(gudtRestXmlIni.XmlKubn16, INTKEY) Then gditRestTender.Add("16", gudtRestXmlIni.XmlKubn16)
            INTKEY = 0
            If Integer.TryParse(gudtRestXmlIni.XmlKubn17, INTKEY) Then gditRestTender.Add("17", gudtRestXmlIni.XmlKubn17)
            INTKEY = 0
            If Integer.TryParse(gudtRestXmlIni.XmlKubn18, INTKEY) Then gditRestTender.Add("18", gudtRestXmlIni.XmlKubn18)
            INTKEY = 0
            If Integer.TryParse(gudtRestXmlIni.XmlKubn19, INTKEY) Then gditRestTender.Add("19", gudtRestXmlIni.XmlKubn19)
            INTKEY = 0
            If Integer.TryParse(gudtRestXmlIni.XmlKubn20, INTKEY) Then gditRestTender.Add("20", gudtRestXmlIni.XmlKubn20)
        Catch ex As System.IO.FileNotFoundException
            ' Any failure, including a missing file, sets gstrRestTenpo to "-1". Tender entries
            ' added before the failure stay in gditRestTender.
            gstrRestTenpo = "-1"
        Catch ex As Exception
            gstrRestTenpo = "-1"
        End Try

    End Sub

    ''' <summary>
    ''' 会社、店舗、レジ毎に分配
    ''' </summary>
    ''' <param name="dtbRegMf"></param>
    ''' <remarks></remarks>
    Private Sub Distribute(ByVal dtbRegMf As DataTable)
        ' intKaisyaSUM and intTenpoSUM hold the previous row's company and shop, starting at 0.
        ' Change detection therefore relies on the table's rows arriving grouped by company and
        ' then by shop.
        Dim intTenpo As Integer
        Dim intKaisyaSUM As Integer = 0
        Dim intTenpoSUM As Integer = 0
        Dim lstMakeKaisya As New List(Of Integer)
        Dim strRegDir As String = ""
        Dim lngLoop As Integer = 0

        Try
            'フォルダの作成
            For Each rowRegMf As DataRow In dtbRegMf.Rows
                ' This is the same open/not-sending/MATE filter that AppendAllRegDir applies;
                ' TANMATU is compared after trimming and upper-casing.
                If CInt(rowRegMf("OPEN_SW")) = 0 And CInt(rowRegMf("SEND_SW")) = 0 And rowRegMf("TANMATU").ToString.Trim.ToUpper = "MATE" Then  '開局中
                    gintNowKaisya = CInt(rowRegMf("KAISYA"))
                    intTenpo = CInt(rowRegMf("TENPO"))

                    With Me
                        .lblCircle.ForeColor = Color.Blue
                        .lblAccess1.Text = mudtXmlIni.XmlTenpoTitle
                        .lblTenpo.Text = rowRegMf("TENPO").ToString
                        .lblKaisya.Text = gintNowKaisya.ToString
                        .lblReg.Text = rowRegMf("CD").ToString
                        .pnlStatus.Refresh()
                    End With
                    strRegDir = GetRegDir(rowRegMf, mudtXmlIni.XmlFtpRoot)

                    If Not Directory.Exists(strRegDir) Then
                        Directory.CreateDirectory(strRegDir)
                    End If

                    ' When gintSyohnTenpoLock is 1, SSYOHN and SMIXMT (index 0) are built once per
                    ' company, using shop 0. Otherwise the branch below builds them per shop.
                    If intKaisyaSUM <> gintNowKaisya Then
                        lstMakeKaisya.Add(gintNowKaisya)
                        If gintSyohnTenpoLock = 1 Then
                            fncMake_SSYOHN(rowRegMf, dtbRegMf)
                            fncMake_MIXMT_TOKBI(rowRegMf, dtbRegMf, 0)
                        End If
                    End If

                    ' For example, the rows company 1/shop 1/reg 1, company 1/shop 1/reg 2 and
                    ' company 1/shop 2/reg 1 trigger company and shop work on the first row,
                    ' nothing on the second, and shop work only on the third.
                    If intKaisyaSUM <> gintNowKaisya Or intTenpoSUM <> intTenpo Then
                        If gintSyohnTenpoLock <> 1 Then
                            fncMake_SSYOHN(rowRegMf, dtbRegMf)
                            fncMake_MIXMT_TOKBI(rowRegMf, dtbRegMf, 0)
                        End If

                        ' STOKBI (1), SSYRITU (2) and PSEND are always built per shop. The Boolean
                        ' results of the fncMake_ calls are not checked here.
                        fncMake_MIXMT_TOKBI(rowRegMf, dtbRegMf, 1)
                        fncMake_MIXMT_TOKBI(rowRegMf, dtbRegMf, 2)

                        fncMake_PSEND(rowRegMf, dtbRegMf)
                    End If

                    intKaisyaSUM = gintNowKaisya
                    intTenpoSUM = intTenpo

                End If
            Next

            'その他マスタ作成
            For Each intKaisyaWk As Integer In lstMakeKaisya
                ' Each company in lstMakeKaisya gets Make_EtcTable once, after all registers have
                ' been handled.
                Make_EtcTable(intKaisyaWk, dtbRegMf)
            Next

        Catch exp As Exception
            ' An exception stops processing of all remaining rows and is only logged.
            Write_Log("Distribute", "★Error : " & exp.Message)
        End Try

    End Sub

    ''' <summary>
    ''' RegDir取得
    ''' </summary>
    ''' <param name="row"></param>
    ''' <param name="strPathRoot">FTPルート</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function GetRegDir(ByVal row As DataRow, ByVal strPathRoot As String) As String
        Dim strRegDir As String
        Dim strFTPROOT As String = Trim(strPathRoot)

        'ROOTパス
        If strFTPROOT.Chars(strFTPROOT.Length - 1) <> "\"c Then
            ' The backslash is appended so the root joins the KAISYA segment correctly.
            strFTPROOT &= "\"
        End If

        '会社、店舗、レジ
        strRegDir = strFTPROOT & _
              "KAISYA" & row("KAISYA").ToString & _
              "\TEN" & Format(row("TENPO"), "00000") & _
              "\REG" & Format(row("CD"), "000") & "\"

        ' For root "D:\FTP", KAISYA 1, TENPO 12 and CD 3 the result is
        ' "D:\FTP\KAISYA1\TEN00012\REG003\". The company is unpadded, the shop is padded to five
        ' digits and the register to three.
        Return strRegDir
    End Function

    ''' <summary>
    ''' SSYOHN作成
    ''' </summary>
    ''' <param name="row">レジマスタデータ</param>
    ''' <param name="dtbRegMf">レジマスタデータテーブル</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function fncMake_SSYOHN(ByVal row As DataRow, ByVal dtbRegMf As DataTable) As Boolean
        Dim intTanka As Integer = 0
        Dim strSQL As String
        Dim lngCount As Integer = 0
        Dim blnFlag As Boolean = True
        Dim intKaisya As Integer = CInt(row("KAISYA"))
        Dim lngTenpo As Integer = -1

        ' Shop 0 selects the company-wide rows when the SSYOHN lock mode is on.
        If gintSyohnTenpoLock = 1 Then
            lngTenpo = 0
        Else
            lngTenpo = CInt(row("TENPO"))
        End If

        Dim lngCount1 As Integer = 0
        Dim Tanka1 As New DataTable
        strSQL = ""
        ' Marking the rows fixes the set that the final DELETE may remove; rows not marked by this
        ' UPDATE do not match it.
        strSQL &= "UPDATE SSYOHN SET PGMID = 'H0103MT'"
        strSQL &= "  WHERE KAISYA = " & intKaisya.ToString
        strSQL &= "  AND TENPO = " & lngTenpo.ToString
        lngCount1 = fncExecuteNonQuery(strSQL)
        ' When no rows are marked there is nothing to send, and the function returns True without
        ' touching any folder.
        If lngCount1 > 0 Then
            lblCircle.ForeColor = Color.Red
            pnlStatus.Refresh()
            'パラメタを指定して一覧表示
            strSQL = fncMakeSQL_SSYOHN(intKaisya, lngTenpo)
            blnFlag = gobjTENPO.pfcSQL_DataTable_EXEC(strSQL, Tanka1)
            If blnFlag AndAlso 0 < Tanka1.Rows.Count Then
                ' CheckTaxCode is applied to the fetched rows before they are written.
                CheckTaxCode(Tanka1)
                blnFlag = AppendAllRegDir(intKaisya, dtbRegMf, Tanka1, lngTenpo)
                ' With XmlSSYOHN51 set to "1", a second result set is passed through Set_KUKIN1
                ' and appended as well. Its CHR_02 values get the same 40-byte treatment in
                ' AppendCSV as KUBUN 1.
                If Trim(mudtXmlIni.XmlSSYOHN51) = "1" And blnFlag Then
                    Dim Tanka51 As New DataTable
                    strSQL = fncMakeSQL_SSYOHN_51(intKaisya, lngTenpo)
                    blnFlag = gobjTENPO.pfcSQL_DataTable_EXEC(strSQL, Tanka51)
                    Set_KUKIN1(Tanka51)
                    blnFlag = blnFlag AndAlso AppendAllRegDir(intKaisya, dtbRegMf, Tanka51, lngTenpo)
                    If blnFlag Then
                        Write_Log("AppendCSV51", "○Append Success SSYOHN 区分51")
                    Else
                        Write_Log("AppendCSV51", "■Append Failure SSYOHN 区分51")
                    End If
                End If
                ' The marked rows are deleted only when every append succeeded. Otherwise they
                ' stay in the table and are picked up again by the next UPDATE on a later pass.
                If blnFlag Then
                    ' UPDATE　分　DEL凍結 START
                    strSQL = ""
                    strSQL &= " DELETE FROM SSYOHN"
                    strSQL &= "   WHERE KAISYA = " & intKaisya.ToString
                    strSQL &= "   AND TENPO = " & lngTenpo.ToString
                    strSQL &= "   AND PGMID = 'H0103MT'"
                    ' A negative count from fncExecuteNonQuery is taken as failure of the delete.
                    If 0 > fncExecuteNonQuery(strSQL) Then
                        blnFlag = False
                    End If
                    ' UPDATE　分　DEL凍結 END

                End If
            End If
        End If

        Return blnFlag
    End Function

    ''' <summary>
    ''' SMIXMT、STOKBI、SSYRITU作成
    ''' </summary>
    ''' <param name="row">レジマスタデータ</param>
    ''' <param name="dtbRegMf">レジマスタデータテーブル</param>
    ''' <param name="i"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function fncMake_MIXMT_TOKBI(ByVal row As DataRow, ByVal dtbRegMf As DataTable, ByVal i As Integer) As Boolean

        Dim intTanka As Integer = 0
        Dim strSQL As String
        Dim lngCount As Integer = 0
        Dim blnFlag As Boolean = True
        ' The value of i picks the table: 0 is SMIXMT, 1 is STOKBI and 2 is SSYRITU.
        Dim strTableName() As String = {"SMIXMT", "STOKBI", "SSYRITU"}
        Dim intKaisya As Integer = CInt(row("KAISYA"))
        Dim lngTenpo As Integer = CInt(row("TENPO"))
        ' Only SMIXMT follows the company-wide lock mode; STOKBI and SSYRITU always use the row's
        ' shop.
        If gintSyohnTenpoLock = 1 AndAlso i = 0 Then
            lngTenpo = 0
        End If
        Dim lngCount1 As Integer = 0
        strSQL = ""
        strSQL &= "UPDATE " & strTableName(i) & " SET PGMID = 'H0103MT'"
        strSQL &= "  WHERE KAISYA = " & intKaisya.ToString
        strSQL &= "  AND TENPO = " & lngTenpo.ToString
        lngCount1 = fncExecuteNonQuery(strSQL)
        If lngCount1 <= 0 Then
            Return True
        Else


            lblCircle.ForeColor = Color.Red
            pnlStatus.Refresh()

            Dim Tanka1 As New DataTable
            Select Case strTableName(i)
                Case "SMIXMT"
                    strSQL = fncMakeSQL_SMIXMT(intKaisya, lngTenpo)
                Case "STOKBI"
                    strSQL = fncMakeSQL_STOKBI(intKaisya, lngTenpo)
                Case "SSYRITU"
                    strSQL = fncMakeSQL_SSYRITU(intKaisya, lngTenpo)
            End Select
            blnFlag = gobjTENPO.pfcSQL_DataTable_EXEC(strSQL, Tanka1)
            ' If the query succeeds but returns no rows, the marked rows are left in place and
            ' True is returned.
            If blnFlag AndAlso 0 < Tanka1.Rows.Count Then
                blnFlag = AppendAllRegDir(intKaisya, dtbRegMf, Tanka1, lngTenpo)
                If blnFlag Then
                    ' UPDATE　分　DEL凍結 START
                    strSQL = ""
                    strSQL &= " DELETE FROM " & strTableName(i)
                    strSQL &= "   WHERE KAISYA = " & intKaisya.ToString
                    strSQL &= "   AND TENPO = " & lngTenpo.ToString
                    strSQL &= "   AND PGMID = 'H0103MT'"
                    If 0 > fncExecuteNonQuery(strSQL) Then
                        blnFlag = False
                    End If

                    ' UPDATE　分　DEL凍結 END

                End If
            End If

            Return blnFlag
        End If
    End Function

    ''' <summary>
    ''' レジフォルダに対してCSVファイルへの出力を行う
    ''' </summary>
    ''' <param name="intKaisya"></param>
    ''' <param name="dtbRegMf"></param>
    ''' <param name="dtbTemp">出力データテーブル</param>
    ''' <param name="intTenpo"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function AppendAllRegDir(ByVal intKaisya As Integer, ByVal dtbRegMf As DataTable, ByVal dtbTemp As DataTable, Optional ByVal intTenpo As Integer = 0) As Boolean
        Dim strRegDir As String = ""
        Dim lstNotAppend As New List(Of String)
        Dim blnExec As Boolean
        Dim blnReturn As Boolean = True
        Dim strFileName As String = ""

        For Each rowRegMf As DataRow In dtbRegMf.Rows
            blnExec = (CInt(rowRegMf("OPEN_SW")) = 0 And CInt(rowRegMf("SEND_SW")) = 0 And rowRegMf("TANMATU").ToString.Trim.ToUpper = "MATE")

            ' An intTenpo of 0 sends to every qualifying register of the company; any other value
            ' limits the output to that shop's registers.
            If blnExec And CInt(rowRegMf("KAISYA")) = intKaisya And (intTenpo = 0 Or CInt(rowRegMf("TENPO")) = intTenpo) Then
                strRegDir = GetRegDir(rowRegMf, mudtXmlIni.XmlFtpRoot)

                If Not Directory.Exists(strRegDir) Then
                    Directory.CreateDirectory(strRegDir)
                End If

                ' Every register gets the same C_FILE_SEND file name inside its own folder.
                strFileName = strRegDir & C_FILE_SEND

                ' Folders whose first append fails are collected for one retry instead of failing
                ' at once.
                If Not AppendCSV(strFileName, dtbTemp) Then
                    lstNotAppend.Add(strFileName)
                End If
            End If
        Next

        ' After a one-second pause each failed folder is retried once. Only a second failure makes
        ' the result False.
        Threading.Thread.Sleep(1000)

        For Each str As String In lstNotAppend
            If Not AppendCSV(str, dtbTemp) Then
                blnReturn = False
            End If
        Next

        Return blnReturn
    End Function

    ''' <summary>
    ''' CSV出力
    ''' </summary>
    ''' <param name="strFileName">ファイル名称</param>
    ''' <param name="dtbTemp">出力するデータテーブル</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function AppendCSV(ByVal strFileName As String, ByVal dtbTemp As DataTable) As Boolean
        Dim strCsvStrings As String = ""
        Dim intCol As Integer
        Dim intColCount As Integer = dtbTemp.Columns.Count
        Try
            ' FileMode.Append creates the file if it is missing. FileShare.None makes the open
            ' throw while another process holds the file, which is reported as False.
            Dim cStream As Stream = File.Open(strFileName, FileMode.Append, FileAccess.Write, FileShare.None)
            ' Encoding.Default writes in the system ANSI code page, and disposing the writer also
            ' closes cStream.
            Using cSw As New StreamWriter(cStream, Encoding.Default)
                cSw.AutoFlush = True
                Dim cCol As DataColumnCollection = dtbTemp.Columns

                For Each cRow As DataRow In dtbTemp.Rows
                    strCsvStrings = ""
                    For intCol = 0 To intColCount - 1
                        ' KUBUN is read only for the CHR_02 column, thanks to AndAlso. For KUBUN 1
                        ' or 51 that value goes through GetFixedByteSize with 40.
                        If cCol.Item(intCol).ColumnName = "CHR_02" AndAlso (CInt(cRow("KUBUN")) = 1 Or CInt(cRow("KUBUN")) = 51) Then
                            '商品名のバイト数設定
                            strCsvStrings &= GetFixedByteSize(cRow(intCol).ToString, 40) & ","
                        Else
                            ' Every value, the last included, is followed by a comma with no
                            ' quoting, so each line ends with a trailing comma.
                            strCsvStrings &= cRow(intCol).ToString & ","
                        End If

                    Next

                    cSw.WriteLine(strCsvStrings)
                Next
            End Using

            Write_Log("AppendCSV", "○Append Success " & strFileName)
        Catch ex As Exception
            Write_Log("AppendCSV", "■Append Failure " & strFileName & "  " & ex.Message)
            Return False
        End Try

        Return True
    End Function


End Class
