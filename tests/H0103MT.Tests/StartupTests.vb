Imports System.IO

''' <summary>Start-up, register list, quit and log buttons.</summary>
Public Class StartupTests

    <Fact>
    Public Sub Start_connects_lists_registers_distributes_and_quits_on_shift_click()
        Dim app As New AppRun
        Db.Exec("INSERT INTO REGMF (KAISYA, TENPO, CD, NM, OPEN_SW, TANMATU, SEND_SW) VALUES (1, 1, 1, 'R1', 0, 'MATE', 0)")
        ' A department row whose name must show up in the distributed HSEND.CSV.
        Db.Exec("INSERT INTO SBUMON (KAISYA, DELFLAG, CD, NM) VALUES (1, 0, 10, '食品')")
        Dim strHsend As String = Path.Combine(app.RegDir(1, 1), "HSEND.CSV")
        Using p As Process = app.Start()
            Assert.NotEqual("", AppRun.WaitWindow("集配信  Ver 1.0.0.0"))
            Dim dtmEnd As DateTime = Now.AddSeconds(30)
            ' Polls twice a second, for up to 30 s, for the register's HSEND.CSV.
            Do Until File.Exists(strHsend) OrElse Now > dtmEnd
                Threading.Thread.Sleep(500)
            Loop
            Assert.Contains("食品", File.ReadAllText(strHsend))
            ' A plain click on the quit button must leave the program running after 3 s.
            AppRun.Click("終了")
            Threading.Thread.Sleep(3000)
            Assert.False(p.HasExited)
            ' With True the click quits, and the process must exit within 30 s.
            AppRun.Click("終了", True)
            Assert.True(p.WaitForExit(30000))
        End Using
        ' Both start and quit leave entries in the log.
        Assert.Contains("AppStart", app.LogText)
        Assert.Contains("AppQuit", app.LogText)
    End Sub

End Class
