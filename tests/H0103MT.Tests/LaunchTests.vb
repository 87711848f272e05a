Imports System.IO

''' <summary>ASP mode, handheld terminal, helper program and H0120TY.</summary>
Public Class LaunchTests

    ''' <summary>Puts the stand-in program (stubs/Launcher) beside the program under strName.</summary>
    Private Shared Sub AddProgram(app As AppRun, strName As String)
        ' Each round climbs one folder from the test binaries until a folder holding "stubs" is
        ' found; TrimEnd is needed because GetDirectoryName of a path ending in "/" only strips
        ' the slash and would not move up.
        Dim strDir As String = AppDomain.CurrentDomain.BaseDirectory
        Do Until Directory.Exists(Path.Combine(strDir, "stubs"))
            strDir = Path.GetDirectoryName(strDir.TrimEnd("/"c))
        Loop
        File.Copy(Path.Combine(strDir, "stubs/Launcher/bin/Debug/net48/Launcher.exe"), Path.Combine(app.Dir, strName))
    End Sub

    ''' <summary>The lines the stand-in strName recorded in app.Dir.</summary>
    Private Shared Function Results(app As AppRun, strName As String) As String()
        Dim strFile As String = Path.Combine(app.Dir, strName & ".Result")
        Return If(File.Exists(strFile), File.ReadAllLines(strFile), {})
    End Function

    ''' <summary>Waits until f() holds (at most intSeconds); its last value.</summary>
    Private Shared Function WaitFor(f As Func(Of Boolean), Optional intSeconds As Integer = 40) As Boolean
        ' Polls every half second until f holds or the deadline passes, then calls f once more, so
        ' the result reflects the state at the end; the default 40 seconds allows about 80 polls.
        Dim dtmEnd As DateTime = Now.AddSeconds(intSeconds)
        Do Until f() OrElse Now > dtmEnd
            Threading.Thread.Sleep(500)
        Loop
        Return f()
    End Function

    <Fact>
    Public Sub Asp_argument_serves_the_user_folder_for_one_pass_and_closes()
        Dim app As New AppRun
        Db.Exec("INSERT INTO REGMF (KAISYA, TENPO, CD, NM, OPEN_SW, TANMATU, SEND_SW) VALUES (1, 1, 1, 'R1', 0, 'MATE', 0)")
        Db.Exec("INSERT INTO SBUMON (KAISYA, DELFLAG, CD, NM) VALUES (1, 0, 10, '食品')")
        ' The three-argument RegDir puts the register folder under USER/SHOP1, the folder named to
        ' Run below; the two-argument strFtpReg is checked afterwards to prove the argument
        ' redirects the output rather than adding a second copy.
        Dim strAspReg As String = app.RegDir(1, 1, Path.Combine(app.Dir, "USER", "SHOP1"))
        Dim strFtpReg As String = app.RegDir(1, 1)
        app.Run("SHOP1")
        Assert.Contains("食品", File.ReadAllText(Path.Combine(strAspReg, "HSEND.CSV")))
        Assert.False(File.Exists(Path.Combine(strFtpReg, "HSEND.CSV")))
        ' On this platform "C:/Janal/Kaisya1" is not a rooted path, so Path.Combine places it
        ' inside app.Dir, where the program's drive-letter folder ends up.
        Assert.True(Directory.Exists(Path.Combine(app.Dir, "C:/Janal/Kaisya1")))
    End Sub

    <Fact>
    Public Sub Handheld_program_starts_on_first_pass_and_when_Handy_holds_terminal_files()
        Dim app As New AppRun
        app.Hai("XmlRadioHandy") = "1"
        AddProgram(app, "FrmHandy.exe")
        Dim strHandy As String = Path.Combine(app.Dir, "Handy")
        Directory.CreateDirectory(Path.Combine(strHandy, "10.1"))
        Directory.CreateDirectory(Path.Combine(strHandy, "10.1.1.5"))
        Using p As Process = app.Start()
            Try
                Assert.True(WaitFor(Function() Results(app, "FrmHandy.exe").Length >= 1))
                Assert.Contains("FrmHandy.exe /auto=1 ", Results(app, "FrmHandy.exe")(0))
                ' Files of other names, or in a folder that is not an IP address, do not count.
                File.WriteAllText(Path.Combine(strHandy, "1UriSend.dat"), "")
                File.WriteAllText(Path.Combine(strHandy, "10.1", "1UriSend.dat"), "")
                ' Eight seconds give the program time to see the two files; Assert.Single then
                ' proves neither of them caused a second start.
                Threading.Thread.Sleep(8000)
                Assert.Single(Results(app, "FrmHandy.exe"))
                File.WriteAllText(Path.Combine(strHandy, "10.1.1.5", "1UriSend.dat"), "")
                ' Only a file in the four-part folder may cause the second recorded start.
                Assert.True(WaitFor(Function() Results(app, "FrmHandy.exe").Length >= 2))
            Finally
                ' Kill runs in Finally so a failed assertion does not leave the program running;
                ' Using then releases the Process.
                p.Kill()
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub Helper_program_starts_at_most_every_interval_and_its_result_is_logged_once()
        Dim app As New AppRun
        AddProgram(app, "ExtCall.exe")
        ' The SNAME row with MAIN 999 and SUB 173 names the helper in NM2; with VALUE2 at 6, the
        ' starts checked below should come at least about six seconds apart.
        Db.Exec("INSERT INTO SNAME (KAISYA, MAIN, SUB, NM2, VALUE1, VALUE2) VALUES (1, 999, 173, 'ExtCall.exe', 1, 6)")
        ' Group 1 takes two whitespace-free tokens joined by one space, a date and a time, which
        ' CDate parses below.
        Dim rx As New Text.RegularExpressions.Regex("ExtCall\.exe\.Result\s+ExtCall\.exe\s+(\S+ \S+)")
        Using p As Process = app.Start()
            Try
                ' Sixty seconds for three logged results leaves room over the six-second interval.
                Assert.True(WaitFor(Function() rx.Matches(app.LogText).Count >= 3, 60))
            Finally
                p.Kill()
            End Try
        End Using
        Dim lstTimes = rx.Matches(app.LogText).Cast(Of Text.RegularExpressions.Match).Select(Function(m) CDate(m.Groups(1).Value)).ToList
        ' Each start is logged once (the file is deleted after reading), VALUE2 seconds apart.
        Assert.Equal(lstTimes.Count, lstTimes.Distinct.Count)
        For i As Integer = 1 To lstTimes.Count - 1
            ' The lower bound of 5 is one second below VALUE2, allowing for log times kept to
            ' whole seconds; the upper bound only asks for each start to follow the previous
            ' within the wait.
            Assert.InRange((lstTimes(i) - lstTimes(i - 1)).TotalSeconds, 5, 60)
        Next
    End Sub

    <Fact>
    Public Sub Helper_program_named_but_missing_stops_start_up()
        Dim app As New AppRun
        ' The same SNAME row, but without AddProgram, so ExtCall.exe is absent from app.Dir.
        Db.Exec("INSERT INTO SNAME (KAISYA, MAIN, SUB, NM2, VALUE1, VALUE2) VALUES (1, 999, 173, 'ExtCall.exe', 1, 6)")
        Using p As Process = app.Start()
            Dim strId As String = AppRun.WaitWindow("確認")
            ' An empty id means no 確認 window appeared.
            Assert.NotEqual("", strId)
            AppRun.Xdotool("key --window " & strId & " Return")
            Assert.True(p.WaitForExit(30000))
        End Using
    End Sub

    <Fact>
    Public Sub H0120TY_starts_once_in_the_time_slot_of_now()
        Dim app As New AppRun
        AddProgram(app, "H0120TY.exe")
        app.Hai("XmlH0120Dir") = app.Home
        ' Slot 0 (00:00 up to now) is over; slot 1 runs from now to midnight.
        app.Hai("XmlH0120Time") = "00:00," & Now.ToString("HH:mm")
        Using p As Process = app.Start()
            Try
                Assert.True(WaitFor(Function() Results(app, "H0120TY.exe").Length >= 1))
                ' Eight more seconds after the first start give a second start in the same slot
                ' time to appear; Assert.Single checks after Kill that none did.
                Threading.Thread.Sleep(8000)
            Finally
                p.Kill()
            End Try
        End Using
        Assert.Single(Results(app, "H0120TY.exe"))
    End Sub

End Class
