' Loads the form's settings from a Shift_JIS XML file, sets up the window and startup state from
' them, connects to the database once the form is shown, then runs one pass of subLoop from a
' one-shot timer. Control passes from Load (fncReadMyIni, window setup, purge of old logs) to
' Shown (fncInitDB, then Timer1 is enabled) to Timer1_Tick (subLoop, then a close request).
' mblnLoop is shared by these handlers: while it is True, FormClosing cancels every close.
' sbProcess starts an external program no more often than a set interval and logs its .Result
' file.
Option Explicit On

Imports System.Text
Imports System.IO
Imports clsCommDB

Imports MySharedf.cls共通処理
Imports MySharedf.clsDataConnect
Imports MySharedf.clsJYOUGEN
Imports System.Data.OleDb

Imports MySharedf.clsJUTBS_SOUSIN
Imports MySharedf
Imports System.Runtime.InteropServices ''20140222 標準化対応（EXCELオブジェクト解放処理使用）
Imports System.Threading

''2020/07/08 Start
Imports Frm売掛
Imports MySharedf.clsIppanTenpoSoukatu
''2020/07/08 End

Partial Public Class frmH0103MT
    Inherits System.Windows.Forms.Form

#Region "コントロール"
#End Region

#Region "変数"
    ''' <summary>
    ''' While True, FormClosing cancels any close. Timer1_Tick sets it before subLoop, and a failed
    ''' Shown or FormClosed resets it.
    ''' </summary>
    Private mblnLoop As Boolean = False

    ''' <summary>
    ''' The array bound 30 gives 31 flags, indexed 0 to 30.
    ''' </summary>
    Private mblnH0120起動済(30) As Boolean
    Private mintN As Integer = 0
    ''' <summary>
    ''' Holds the time of the last external run. Its default value formats as 10101, which fails the
    ''' 20000101 check in sbProcess, so the first call seeds it with Now.
    ''' </summary>
    Private mdtmOldProcTime As DateTime
#End Region

#Region "XMLファイル"
    Dim mblnFirst As Boolean = True
    Dim mintCount As Integer = 0

    ''' <summary>
    ''' intRtn is never set on success, so it returns 0; it returns -1 for a missing file and -2 for
    ''' any other failure, including malformed XML. Success fills mudtXmlIni.
    ''' </summary>
    Private Function fncReadMyIni() As Integer

        Dim strXmlIni As String
        Dim intRtn As Integer

        strXmlIni = Application.StartupPath & "\INI\H0103MT_集配信.xml"

        ''-------------------- デシリアライズ
        Dim enc As Encoding = Encoding.GetEncoding("Shift_JIS")
        Dim Serializer As New System.Xml.Serialization.XmlSerializer(GetType(XmlData))

        Try

            Using sr As StreamReader = New StreamReader(strXmlIni, enc)

                mudtXmlIni = CType(Serializer.Deserialize(sr), XmlData)

            End Using

        Catch ex_fnf As FileNotFoundException
            ''ファイルが存在しない

            intRtn = -1

        Catch ex As Exception
            '' その他エラー発生

            intRtn = -2

        End Try

        Return intRtn

    End Function
#End Region

#Region "フォームイベント"
    Private Sub H0103MT_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim intDelDate As Integer
        Dim strPattern As String
        Dim strMsg As String = ""

        gstrVER = " Ver " & Me.ProductVersion
        glstBoxLog = lstLog

        ' End stops the process at once, so FormClosed and its cleanup never run.
        If Not fncStartMain() Then
            End
        End If

        ' Any nonzero result aborts startup, whether the file is missing or unreadable.
        If 0 <> fncReadMyIni() Then
            strMsg = "設定ファイル(H0103MT_集配信.Xml)の取得に失敗しました。" & vbCrLf & "        集配信 の起動を中止します。"
            MessageBox.Show(strMsg, "確認", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            Write_Log("ReadMyIni", "■ReadMyXml Failure   :" & strMsg)
            End
        End If

        gint顧客作成しない = modH0103MyTool.fncCheck_CInt(mudtXmlIni.XmlKmfCreate)

        Dim strLogPath As String
        Dim strUserDir As String

        ' A command-line argument switches to ASP mode and replaces FtpRoot, e.g. argument abc
        ' gives mstrPATH\mstrUSER_DIR\abc. The start log line is written only without an argument,
        ' matching the quit log in FormClosed.
        If Command() <> "" Then
            gblnASP = True
            strUserDir = Path.Combine(gobjCommDB.mstrPATH, gobjCommDB.mstrUSER_DIR)
            mudtXmlIni.XmlFtpRoot = Path.Combine(strUserDir, Command())
            btnLog.Visible = False
        Else
            Write_Log("Load", "AppStart *******************")
            lblAccessK.Visible = False
            lblKaisya.Visible = False
        End If

        ' The FtpRoot directory is checked only when XmlPos is "1", and after the ASP override, so
        ' the combined path is the one tested.
        If Trim(mudtXmlIni.XmlPos) = "1" AndAlso Not Directory.Exists(Trim(mudtXmlIni.XmlFtpRoot)) Then
            strMsg = "設定ﾌｧｲﾙ(H0103MT_集配信.Xml)の FtpRootのﾃﾞｨﾚｸﾄﾘｰが存在しません。" & vbCrLf & "FtpRoot = " & mudtXmlIni.XmlFtpRoot & vbCrLf & "        集配信 の起動を中止します。"
            MessageBox.Show(strMsg, "確認", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            End
        End If

        ReadRestIni()

        With Me
            ' Values other than "0", "1" and "3" leave the designer layout unchanged.
            Select Case Trim(mudtXmlIni.XmlShow)
                Case "0"
                    .Visible = False
                Case "1"
                    .TopMost = False
                    .Width = C_WIDTH_NORMAL
                    .Height = C_HEIGHT_NORMAL
                Case "3"
                    .WindowState = FormWindowState.Minimized
                    .FormBorderStyle = Windows.Forms.FormBorderStyle.Sizable
                    .MinimizeBox = True
                    .TopMost = False
                    .Width = C_WIDTH_NORMAL
                    .Height = C_HEIGHT_NORMAL_3
            End Select

            .lblKaisya.Text = ""
            .lblTenpo.Text = ""
            .lblReg.Text = ""
            .lblAccess1.Text = mudtXmlIni.XmlTenpoTitle

            ' When only the radio handy is on and XmlShow is "1", the form narrows by the hidden
            ' lblAccess2's width and btnQuit shifts left by the same amount.
            If Trim(mudtXmlIni.XmlPos) = "1" And Trim(mudtXmlIni.XmlRadioHandy) = "1" Then
                .Text = "集配信 ＆ 無線ﾊﾝﾃﾞｨｰ " & gstrVER
            ElseIf Trim(mudtXmlIni.XmlPos) = "1" Then
                .Text = "集配信 " & gstrVER
            ElseIf Trim(mudtXmlIni.XmlRadioHandy) = "1" Then
                If Trim(mudtXmlIni.XmlShow) = "1" Then
                    .Width -= lblAccess2.Width
                    .btnQuit.Left -= lblAccess2.Width
                End If
                .Text = "無線ﾊﾝﾃﾞｨｰ " & gstrVER
                .lblAccess1.Text = "ＩＰ"
                .lblAccess2.Visible = False
                .lblReg.Visible = False
            End If

            .Left = 0
        End With

        With Me
            .lbl対象件数.Text = ""
            .lbl正常件数.Text = ""
            .lbl内容不正件数.Text = ""
            .lbl書込失敗件数.Text = ""
            .lblResultMsg.Text = ""
            .lblResultMsg.ForeColor = Color.Blue
            .lblDenp.Text = ""
            .lblRegNo.Text = ""
            .lblUriFile.Text = ""
            .lblUriResult.Text = ""
        End With

        gintUpdateRegNo = modH0103MyTool.fncCheck_CInt(mudtXmlIni.XmlUpdateRegNo)
        gint顧客番号除く = modH0103MyTool.fncCheck_CInt(mudtXmlIni.XmlExceptKyaku)
        gintKmfTaxKubn = modH0103MyTool.fncCheck_CInt(mudtXmlIni.XmlKmfTaxKubn)

        ''古いログファイルの削除
        strLogPath = gstrIniLOG_PATH
        strPattern = "*_" & My.Application.Info.AssemblyName & ".LOG"
        ' The cutoff is the date 30 days before today, as an eight-digit yyyyMMdd integer, applied
        ' to files matching *_<assembly name>.LOG.
        intDelDate = CInt(Today.AddDays(-30).ToString("yyyyMMdd"))
        DeleteOldyyyyMMddFile(strLogPath, strPattern, intDelDate)
    End Sub

    Private Sub H0103MT_Shown(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Shown
        ' Hides the form again now that it has been shown, for the hidden setting "0".
        If Trim(mudtXmlIni.XmlShow) = "0" Then
            Me.Visible = False
        End If

        ' Paints the form before the database initialization starts.
        Me.Refresh()

        ' An empty string means success; anything else is the message to show.
        Dim strErr As String = fncInitDB()

        If strErr <> "" Then
            MessageBox.Show(strErr, "確認", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            ' Cleared first so the FormClosing handler does not cancel this Close.
            mblnLoop = False
            Me.Close()
        Else
            DeleteBackUpFile()
            gobjURTZ.mbln売変フラグ = CheckExsist売変フラグ()
            lblCircle.ForeColor = Color.GreenYellow
            ' The timer starts only after a successful initialization; New sets its interval to
            ' 2000 ms.
            Timer1.Enabled = True
        End If
    End Sub

    Private Sub frmH0103MT_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        If mblnLoop Then
            e.Cancel = True
        End If
    End Sub

    Private Sub H0103MT_FormClosed(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosedEventArgs) Handles Me.FormClosed
        mblnLoop = False

        gobjCommDB.psb共通終了()
        ' The connection is closed only if still open, and gobjCommDB is then released.
        If gobjCommDB.mcnnMate.State = ConnectionState.Open Then
            gobjCommDB.mcnnMate.Close()
        End If
        gobjCommDB = Nothing

        If Not gblnASP Then
            Write_Log("FormClosed", "AppQuit  *******************")
        End If
    End Sub
#End Region

#Region "Timer"
    ''' <summary>
    ''' The timer is disabled first so this handler runs only once. subLoop runs on the UI thread,
    ''' and the Close that follows is cancelled if mblnLoop is still True.
    ''' </summary>
    Private Sub Timer1_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles Timer1.Tick
        '    ''取得間隔はタイマー間隔
        Timer1.Enabled = False

        Me.Refresh()

        mblnLoop = True
        '' ''■ループメイン
        subLoop()

        Me.Close()
    End Sub

    ''20180208 _#2 外部呼出し処理追加
    Private Sub sbProcess()

        Dim strExeFile As String
        Dim strStartUpPath As String
        Dim dtmBufTime As DateTime
        Dim HohanFileResult As String = ""

        ' 自プログラムの実行ディレクトリ取得
        strStartUpPath = My.Computer.FileSystem.CurrentDirectory
        ' ファイル名のフルパス作成
        strExeFile = System.IO.Directory.GetCurrentDirectory() + "\" & gstr外部呼出プログラム
        ' 存在チエック
        If System.IO.File.Exists(strExeFile) = False Then
            Exit Sub
        End If

        ' Seeding with Now means the first run waits a full interval.
        If CLng(Format(mdtmOldProcTime, "yyyyMMdd")) < 20000101 Then
            mdtmOldProcTime = Now
        End If

        '' 次回呼出時間
        dtmBufTime = Now

        ' The interval is rounded to whole seconds; with 60 the program runs only once Now reaches
        ' the last run time plus 60 seconds.
        If dtmBufTime < DateAdd(DateInterval.Second, Convert.ToInt32(gdec呼出間隔), mdtmOldProcTime) Then
            Exit Sub
        End If
        mdtmOldProcTime = Now

        ' The result file sits beside the program in the current directory, named
        ' <program>.Result.
        HohanFileResult = strStartUpPath & "\" & gstr外部呼出プログラム & ".Result"

        ' Logs and deletes any earlier output before the run, so the second call logs only this
        ' run's lines.
        sbResultLog_Write(HohanFileResult)

        ' Handles pending UI messages before WaitForExit blocks the UI thread until the program
        ' ends.
        System.Windows.Forms.Application.DoEvents()

        Dim myProcess As New System.Diagnostics.Process()
        ' Only the bare program name is given, so the process is found by the usual Process.Start
        ' lookup, not by the checked full path.
        myProcess.StartInfo.FileName = gstr外部呼出プログラム
        myProcess.Start()

        myProcess.WaitForExit()
        myProcess.Dispose()

        sbResultLog_Write(HohanFileResult)
    End Sub

    Private Sub sbResultLog_Write(ByVal strHohanFileResult As String)

        ' A missing file does nothing. Otherwise each line is logged under the program name with
        ' .Result, then the file is deleted.
        If System.IO.File.Exists(strHohanFileResult) = True Then
            Dim sr As New IO.StreamReader(strHohanFileResult, System.Text.Encoding.GetEncoding("Shift_JIS"))
            Dim strLine As String

            Do While (sr.Peek() >= 0)

                strLine = sr.ReadLine()

                Write_Log(gstr外部呼出プログラム & ".Result ", strLine)

            Loop

            sr.Close()

            System.IO.File.Delete(strHohanFileResult)

        End If

    End Sub
#End Region

    Public Sub New()
        MyBase.New()

        'この呼び出しは、Windows フォーム デザイナで必要です。
        InitializeComponent()

        'タイマー無効・間隔2秒
        Timer1.Enabled = False
        Timer1.Interval = 2000

    End Sub

End Class
