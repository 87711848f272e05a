Imports System.IO

''' <summary>Start-up error paths and settings, quit time, log button and housekeeping.</summary>
Public Class LifecycleTests

    ''' <summary>Answers the 確認 message box; the program must then end.</summary>
    Private Shared Sub AnswerAndEnd(p As Process)
        ' Every start-up error case must show the 確認 box and end only after it is answered; the
        ' 30-second exit wait fails the test if the program keeps running.
        Dim strId As String = AppRun.WaitWindow("確認")
        Assert.NotEqual("", strId)
        AppRun.Xdotool("key --window " & strId & " Return")
        Assert.True(p.WaitForExit(30000))
    End Sub

    ''' <summary>"WxH" of an X window.</summary>
    Private Shared Function Geometry(strId As String) As String
        ' Takes the size from xdotool's "Geometry: 620x540" line; when nothing matches,
        ' Groups(1).Value of the failed match is an empty string.
        Return Text.RegularExpressions.Regex.Match(AppRun.Xdotool("getwindowgeometry " & strId), "Geometry: (\S+)").Groups(1).Value
    End Function

    ''' <summary>
    ''' Returns nothing, unlike WaitFor in the launch tests, so each caller asserts the condition
    ''' itself afterwards.
    ''' </summary>
    Private Shared Sub WaitUntil(cond As Func(Of Boolean), Optional intSeconds As Integer = 30)
        Dim dtmEnd As DateTime = Now.AddSeconds(intSeconds)
        Do Until cond() OrElse Now > dtmEnd
            Threading.Thread.Sleep(500)
        Loop
    End Sub

    <Fact>
    Public Sub Missing_settings_file_FtpRoot_or_database_shows_message_and_ends()
        ' With Hai set to Nothing the settings file is expected to be missing, and the log must
        ' then name ReadMyXml Failure.
        Dim app As New AppRun With {.Hai = Nothing}
        Using p As Process = app.Start()
            AnswerAndEnd(p)
        End Using
        Assert.Contains("ReadMyXml Failure", app.LogText)

        ' Each case uses a fresh AppRun, so only one setting is wrong at a time.
        app = New AppRun
        app.Hai("XmlFtpRoot") = Path.Combine(app.Home, "NOFTP")
        Using p As Process = app.Start()
            AnswerAndEnd(p)
        End Using

        app = New AppRun
        ' A loopback port where no database is expected makes opening the database fail, which the
        ' log must report as pfcDBOpen.
        app.Common("Xmlオラクル") = "127.0.0.1:1/h0103mt"
        Using p As Process = app.Start()
            AnswerAndEnd(p)
        End Using
        Assert.Contains("pfcDBOpen", app.LogText)
    End Sub

    <Fact>
    Public Sub Window_hidden_or_minimised_per_XmlShow_titled_per_mode_and_old_logs_deleted()
        Dim app As New AppRun
        app.Hai("XmlShow") = "0" : app.Hai("XmlRadioHandy") = "1"
        ' Log files are named yyyyMMdd_H0103MT.LOG; one 31 days old must be deleted and one 30
        ' days old kept, so the cut-off lies between the two ages.
        Dim strOld As String = Path.Combine(app.Home, "LOG", Today.AddDays(-31).ToString("yyyyMMdd") & "_H0103MT.LOG")
        Dim strKept As String = Path.Combine(app.Home, "LOG", Today.AddDays(-30).ToString("yyyyMMdd") & "_H0103MT.LOG")
        File.WriteAllText(strOld, "old") : File.WriteAllText(strKept, "kept")
        Using p As Process = app.Start()
            ' With XmlRadioHandy "1" the title joins both mode names; the next tests, with the
            ' default, expect only the first.
            Dim strId As String = AppRun.WaitWindow("集配信 ＆ 無線ﾊﾝﾃﾞｨｰ  Ver 1.0.0.0")
            Assert.NotEqual("", strId)
            ' WaitUntil never fails by itself; the asserts after it decide.
            WaitUntil(Function() Not File.Exists(strOld))
            Assert.False(File.Exists(strOld))
            Assert.True(File.Exists(strKept))
            Threading.Thread.Sleep(3000)    'past Shown
            ' An empty search result means no visible window has "Ver" in its name, so XmlShow "0"
            ' must hide the form after Shown.
            Assert.Equal("", AppRun.Xdotool("search --onlyvisible --name Ver"))
            p.Kill()
        End Using

        ' Xvfb has no window manager, so a minimised form stays mapped; Mono then shows only its
        ' frame (no client area), lower than the normal height of 63. Without POS (XmlPos 0) a
        ' missing FtpRoot does not stop the start.
        app = New AppRun
        app.Hai("XmlShow") = "3" : app.Hai("XmlRadioHandy") = "1" : app.Hai("XmlPos") = "0"
        app.Hai("XmlFtpRoot") = Path.Combine(app.Home, "NOFTP")
        Using p As Process = app.Start()
            Dim strId As String = AppRun.WaitWindow("無線ﾊﾝﾃﾞｨｰ  Ver 1.0.0.0")
            Assert.NotEqual("", strId)
            Threading.Thread.Sleep(3000)
            ' Split on "x" takes the height: "500x65" would give 65 and fail.
            Assert.True(CInt(Geometry(strId).Split("x"c)(1)) < 63)
            p.Kill()
        End Using
    End Sub

    <Fact>
    Public Sub Log_button_toggles_detail_size_except_with_XmlShow_2()
        ' The same clicks run for XmlShow "1", which must resize, and "2", which must not.
        For Each strShow In {"1", "2"}
            Dim app As New AppRun
            app.Hai("XmlShow") = strShow
            Using p As Process = app.Start()
                Dim strId As String = AppRun.WaitWindow("集配信  Ver 1.0.0.0")
                ' The pauses let the form finish each layout before its geometry is read.
                Threading.Thread.Sleep(2000)
                Dim strStart As String = Geometry(strId)
                AppRun.Click("履歴")
                Threading.Thread.Sleep(2000)
                ' With "1" the first click must enlarge the window to 620x540 and the second
                ' restore 500x65; with "2" both clicks must leave the starting size.
                Assert.Equal(If(strShow = "1", "620x540", strStart), Geometry(strId))
                AppRun.Click("履歴")
                Threading.Thread.Sleep(2000)
                Assert.Equal(If(strShow = "1", "500x65", strStart), Geometry(strId))
                p.Kill()
            End Using
        Next
    End Sub

    <Fact>
    Public Sub Old_backup_files_of_open_registers_deleted_at_first_register_read()
        Dim app As New AppRun
        Db.Exec("INSERT INTO REGMF (KAISYA, TENPO, CD, NM, OPEN_SW, TANMATU, SEND_SW) VALUES (1, 1, 1, 'R1', 0, 'MATE', 0)")
        ' Register 1 has OPEN_SW 0 and register 2 has OPEN_SW 1; only register 1's files are
        ' expected to be cleaned.
        Db.Exec("INSERT INTO REGMF (KAISYA, TENPO, CD, NM, OPEN_SW, TANMATU, SEND_SW) VALUES (1, 1, 2, 'R2', 1, 'MATE', 0)")
        Dim files As New Dictionary(Of String, Integer)     'file, age in days
        For Each intReg In {1, 2}
            Dim strDir As String = Path.Combine(app.RegDir(1, intReg), "BackUP")      'as subToBackUp writes it
            Directory.CreateDirectory(strDir)
            ' Ages of 40 and 20 days place one file on each side of the cut-off.
            files(Path.Combine(strDir, "200101-SEND.CSV")) = 40
            files(Path.Combine(strDir, "200102-SEND.CSV")) = 20
        Next
        For Each kv In files
            File.WriteAllText(kv.Key, "x")
            ' Windows keeps the creation time set; Mono takes the earlier of change and write time.
            File.SetCreationTime(kv.Key, Now.AddDays(-kv.Value))
            File.SetLastWriteTime(kv.Key, Now.AddDays(-kv.Value))
        Next
        ' Keys(0) is the first inserted key, register 1's 40-day file; the final array relies on
        ' the same insertion order.
        Dim strOld As String = files.Keys(0)
        Using p As Process = app.Start()
            Assert.NotEqual("", AppRun.WaitWindow("集配信  Ver 1.0.0.0"))
            WaitUntil(Function() Not File.Exists(strOld))
            p.Kill()
        End Using
        ' The order is register 1 old, register 1 recent, register 2 old, register 2 recent: only
        ' the first must be gone.
        Assert.Equal({False, True, True, True}, files.Keys.Select(Function(f) File.Exists(f)).ToArray)
    End Sub

    <Fact>
    Public Sub At_quit_time_runs_EndHostMsHT_rewrites_day_sales_csv_runs_Backup_and_closes()
        Dim app As New AppRun
        Dim strLauncher As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "../../../../../stubs/Launcher/bin/Debug/net48/Launcher.exe")
        File.Copy(strLauncher, Path.Combine(app.Dir, "EndHostMsHT.exe"))
        File.Copy(strLauncher, Path.Combine(app.Dir, "Backup.exe"))
        ' Both quit tests add the SNAME row with MAIN 999 and SUB 291 before checking the day's
        ' sales CSV.
        Db.Exec("INSERT INTO SNAME (KAISYA, MAIN, SUB, NM, VALUE1) VALUES (1, 999, 291, 'CSV', 1)")
        ' The quit moment is the first minute past S_TIME; S_TIME must still be ahead when the
        ' program reads it, else it moves to tomorrow.
        Db.Exec("UPDATE SYSTM SET S_TIME = :T", CInt(Now.AddMinutes(If(Now.Second < 40, 1, 2)).ToString("HHmm")))
        Dim strDate As String = Today.ToString("yyyyMMdd")
        Dim strMoto As String = Path.Combine(app.Dir, "C:/MATE/CSV", "MOTO" & strDate & ".CSV")
        ' The STALE line proves the file is rewritten at quit rather than left alone.
        File.WriteAllText(strMoto, "STALE" & vbCrLf)
        Using p As Process = app.Start()
            Assert.NotEqual("", AppRun.WaitWindow("集配信  Ver 1.0.0.0"))
            ' The rows are inserted after the program has started, with KOSTIME set to the current
            ' HHmmss.
            Threading.Thread.Sleep(3000)
            Dim intNow As Integer = CInt(Now.ToString("HHmmss"))
            ' :D, :D2 and :D3 all take today's date; the JAN on the URTZM row is the value the CSV
            ' must contain.
            Db.Exec("INSERT INTO URTZT (KAISYA, S_DATE, TENPO, REGNO, KUBN, KYAKU, DDATE, DENP, GYO, DKUBN, SETDATE, KOSTIME) VALUES (1, :D, 1, 1, 1, 0, :D2, 77, 1, 0, :D3, :T)", CInt(strDate), CInt(strDate), CInt(strDate), intNow)
            Db.Exec("INSERT INTO URTZM (KAISYA, S_DATE, TENPO, REGNO, KUBN, KYAKU, DDATE, DENP, GYO, JAN, KOSU, URKEI, SETDATE, KOSTIME) VALUES (1, :D, 1, 1, 1, 0, :D2, 77, 1, 4901234567894, 2, 300, :D3, :T)", CInt(strDate), CInt(strDate), CInt(strDate), intNow)
            ' 200 seconds cover up to two minutes until S_TIME plus the quit work.
            Assert.True(p.WaitForExit(200000))
        End Using
        Assert.True(File.Exists(Path.Combine(app.Dir, "EndHostMsHT.exe.Result")))
        Assert.True(File.Exists(Path.Combine(app.Dir, "Backup.exe.Result")))
        Dim strCsv As String = File.ReadAllText(strMoto)
        Assert.DoesNotContain("STALE", strCsv)
        Assert.Contains("4901234567894", strCsv)
        ' The copy under C:/CSV with the URI prefix must match the MOTO file exactly.
        Assert.Equal(strCsv, File.ReadAllText(Path.Combine(app.Dir, "C:/CSV", "URI" & strDate & ".CSV")))
        Assert.Contains("AppQuit", app.LogText)
    End Sub

    <Fact>
    Public Sub At_quit_time_without_database_runs_Backup_and_closes_leaving_the_sales_csv()
        Dim app As New AppRun
        ' Only Backup.exe is provided here, without EndHostMsHT.exe.
        File.Copy(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "../../../../../stubs/Launcher/bin/Debug/net48/Launcher.exe"), Path.Combine(app.Dir, "Backup.exe"))
        Db.Exec("INSERT INTO SNAME (KAISYA, MAIN, SUB, NM, VALUE1) VALUES (1, 999, 291, 'CSV', 1)")
        Db.Exec("UPDATE SYSTM SET S_TIME = :T", CInt(Now.AddMinutes(If(Now.Second < 40, 1, 2)).ToString("HHmm")))
        Dim strMoto As String = Path.Combine(app.Dir, "C:/MATE/CSV", "MOTO" & Today.ToString("yyyyMMdd") & ".CSV")
        File.WriteAllText(strMoto, "KEPT" & vbCrLf)
        ' The database refuses the program's user once it has started.
        Dim cnn As New Oracle.DataAccess.Client.OracleConnection(AppRun.Connect.Replace("User Id=mate", "User Id=postgres"))
        ' This connection uses another user and is opened before the limit is set, so it can still
        ' change the role and reset it afterwards.
        cnn.Open()
        Try
            Using p As Process = app.Start()
                Assert.NotEqual("", AppRun.WaitWindow("集配信  Ver 1.0.0.0"))
                Threading.Thread.Sleep(3000)
                Using cmd = cnn.CreateCommand()
                    ' From here new connections by the role mate are refused while the program is
                    ' running.
                    cmd.CommandText = "ALTER ROLE mate CONNECTION LIMIT 0"
                    cmd.ExecuteNonQuery()
                End Using
                Dim blnEnded As Boolean = p.WaitForExit(200000)
                ' Kill comes before the assert, so a hang does not leave the program running.
                If Not blnEnded Then p.Kill()
                Assert.True(blnEnded)
            End Using
        Finally
            Using cmd = cnn.CreateCommand()
                ' -1 removes the limit again; it is in Finally so the following tests can connect
                ' even after a failure.
                cmd.CommandText = "ALTER ROLE mate CONNECTION LIMIT -1"
                cmd.ExecuteNonQuery()
            End Using
            cnn.Close()
        End Try
        Assert.True(File.Exists(Path.Combine(app.Dir, "Backup.exe.Result")))
        ' Without a database the CSV must keep its prewritten content byte for byte.
        Assert.Equal("KEPT" & vbCrLf, File.ReadAllText(strMoto))
    End Sub

End Class
