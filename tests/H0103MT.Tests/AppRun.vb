Imports System.IO
Imports System.Text
Imports Oracle.DataAccess.Client

''' <summary>
''' Runs the program as its users start it: a copy of the built H0103MT.exe in its own folder with
''' its INI settings, against the test PostgreSQL (port H0103MT_TEST_PORT), under the test's Xvfb.
''' </summary>
Public Class AppRun
    Public Shared ReadOnly Port As String = If(Environment.GetEnvironmentVariable("H0103MT_TEST_PORT"), "5434")
    Public Shared ReadOnly Connect As String = "Data Source=127.0.0.1:" & Port & "/h0103mt;User Id=mate;Password=mate"
    Public ReadOnly Dir As String       'program folder
    Public ReadOnly Home As String      'LOG, FTP, JANAL
    Public Common As New Dictionary(Of String, String)
    Public Hai As New Dictionary(Of String, String)

    Public Sub New()
        Home = Path.Combine(Path.GetTempPath(), "h0103mt-" & Guid.NewGuid.ToString("N").Substring(0, 8))
        Dir = Path.Combine(Home, "app")
        For Each strSub In {"INI", "C:/MATE/CSV", "C:/CSV", "C:/Janal"}
            Directory.CreateDirectory(Path.Combine(Dir, strSub))
        Next
        For Each strSub In {"LOG", "FTP", "JANAL"}
            Directory.CreateDirectory(Path.Combine(Home, strSub))
        Next
        Dim strBin As String = AppDomain.CurrentDomain.BaseDirectory
        For Each strFile In Directory.GetFiles(strBin)
            If strFile.EndsWith(".dll") OrElse strFile.Contains("H0103MT.exe") Then File.Copy(strFile, Path.Combine(Dir, Path.GetFileName(strFile)))
        Next
        Common("Xml会社") = "1" : Common("Xml端末") = "7" : Common("XmlMATE") = "0" : Common("Xml下代表示") = "1"
        Common("Xmlオラクル") = "127.0.0.1:" & Port & "/h0103mt" : Common("XmlオラクルUSER") = "mate" : Common("XmlオラクルPASS") = "mate"
        Common("Xml実行チェック") = "False" : Common("XmlUSER_DIR") = "USER" : Common("XmlLOG_PATH") = Path.Combine(Home, "LOG")
        Hai("XmlRadioHandy") = "0" : Hai("XmlPos") = "1" : Hai("XmlFtpRoot") = Path.Combine(Home, "FTP")
        Hai("XmlKaisya") = "1" : Hai("XmlShow") = "1" : Hai("XmlTenpoTitle") = "店舗"
        Db.Reset()
        Db.Exec("INSERT INTO SYSTM (KAISYA, HASU, S_TIME, JANALDIR, MULTI_TAX) VALUES (1, 0, 2359, :DIR, 2)", Path.Combine(Home, "JANAL"))
    End Sub

    ''' <summary>Writes the settings files (Shift_JIS) as the program reads them.</summary>
    Public Sub WriteIni()
        WriteXml("共通初期設定.xml", "XmlIni", Common)
        WriteXml("H0103MT_集配信.xml", "XmlData", Hai)
        WriteXml("H0103MT_レストラン電子マネー.xml", "RestXmlData", New Dictionary(Of String, String) From {{"XmlTenpo", "-1"}})
    End Sub

    Private Sub WriteXml(strName As String, strRoot As String, dic As Dictionary(Of String, String))
        If dic Is Nothing Then Return       'a settings file left out (set to Nothing)
        Dim sb As New StringBuilder("<?xml version=""1.0"" encoding=""Shift_JIS""?>" & vbLf & "<" & strRoot & ">" & vbLf)
        For Each kv In dic
            sb.Append("  <" & kv.Key & ">" & Security.SecurityElement.Escape(kv.Value) & "</" & kv.Key & ">" & vbLf)
        Next
        sb.Append("</" & strRoot & ">" & vbLf)
        File.WriteAllText(Path.Combine(Dir, "INI", strName), sb.ToString, Encoding.GetEncoding("Shift_JIS"))
    End Sub

    ''' <summary>Register folder of the FTP root (or of the ASP root when strRoot is given).</summary>
    Public Function RegDir(intTenpo As Integer, intReg As Integer, Optional strRoot As String = Nothing) As String
        Dim strDir As String = Path.Combine(If(strRoot, Hai("XmlFtpRoot")), "KAISYA1", "TEN" & intTenpo.ToString("00000"), "REG" & intReg.ToString("000"))
        Directory.CreateDirectory(strDir)
        Return strDir
    End Function

    ''' <summary>Starts the program (writing the settings first).</summary>
    Public Function Start(Optional strArgs As String = "") As Process
        WriteIni()
        Dim psi As New ProcessStartInfo("mono", "H0103MT.exe " & strArgs) With {.WorkingDirectory = Dir, .UseShellExecute = False}
        psi.EnvironmentVariables("MONO_IOMAP") = "all"
        ' The single-instance pipe lives in TMPDIR: each run gets its own.
        psi.EnvironmentVariables("TMPDIR") = Home
        Return Process.Start(psi)
    End Function

    ''' <summary>Runs the program to its end; fails the test when it does not end in time.</summary>
    Public Sub Run(Optional strArgs As String = "", Optional intSeconds As Integer = 90)
        Using p As Process = Start(strArgs)
            If Not p.WaitForExit(intSeconds * 1000) Then
                p.Kill()
                Throw New TimeoutException("H0103MT did not end; log:" & vbLf & LogText())
            End If
        End Using
    End Sub

    Public Function LogText() As String
        Dim sb As New StringBuilder
        For Each strFile In Directory.GetFiles(Path.Combine(Home, "LOG"))
            sb.Append(File.ReadAllText(strFile, Encoding.Default))
        Next
        Return sb.ToString
    End Function

    ''' <summary>Waits for a window (or control) whose title is strTitle; its X window id, or "" when none came.</summary>
    Public Shared Function WaitWindow(strTitle As String, Optional intSeconds As Integer = 60) As String
        Dim dtmEnd As DateTime = Now.AddSeconds(intSeconds)
        Do
            Dim psi As New ProcessStartInfo("xwininfo", "-root -tree") With {.UseShellExecute = False, .RedirectStandardOutput = True, .StandardOutputEncoding = Encoding.UTF8}
            Using p As Process = Process.Start(psi)
                Dim m = Text.RegularExpressions.Regex.Match(p.StandardOutput.ReadToEnd(), "(0x[0-9a-f]+) """ & Text.RegularExpressions.Regex.Escape(strTitle) & """:")
                p.WaitForExit()
                If m.Success Then Return m.Groups(1).Value
            End Using
            Threading.Thread.Sleep(500)
        Loop While Now < dtmEnd
        Return ""
    End Function

    ''' <summary>Clicks the control titled strTitle (holding Shift when asked).</summary>
    Public Shared Sub Click(strTitle As String, Optional blnShift As Boolean = False)
        Dim strId As String = WaitWindow(strTitle)
        Assert.NotEqual("", strId)
        Xdotool("mousemove --window " & strId & " 10 8 " & If(blnShift, "keydown shift sleep 0.3 click 1 sleep 3 keyup shift", "click 1"))
    End Sub

    Public Shared Function Xdotool(strArgs As String) As String
        Dim psi As New ProcessStartInfo("xdotool", strArgs) With {.UseShellExecute = False, .RedirectStandardOutput = True}
        Using p As Process = Process.Start(psi)
            Dim strOut As String = p.StandardOutput.ReadToEnd()
            p.WaitForExit()
            Return strOut
        End Using
    End Function
End Class

''' <summary>SQL on the test database through the program's Oracle client.</summary>
Public Module Db
    Public Function Exec(strSQL As String, ParamArray values() As Object) As Integer
        Dim cnn As New OracleConnection(AppRun.Connect)
        cnn.Open()
        Try
            Using cmd As OracleCommand = cnn.CreateCommand()
                cmd.CommandText = strSQL
                Dim i As Integer = 0
                For Each m As Text.RegularExpressions.Match In Text.RegularExpressions.Regex.Matches(strSQL, "(?<![:\w]):([A-Z_0-9]+)")
                    If i < values.Length Then cmd.Parameters.Add(m.Groups(1).Value, values(i))
                    i += 1
                Next
                Return cmd.ExecuteNonQuery()
            End Using
        Finally
            cnn.Close()
        End Try
    End Function

    Public Function Query(strSQL As String) As DataTable
        Dim cnn As New OracleConnection(AppRun.Connect)
        cnn.Open()
        Try
            Using cmd As OracleCommand = cnn.CreateCommand()
                cmd.CommandText = strSQL
                Dim dt As New DataTable
                Using rdr = cmd.ExecuteReader()
                    dt.Load(rdr)
                End Using
                Return dt
            End Using
        Finally
            cnn.Close()
        End Try
    End Function

    Public Function Scalar(strSQL As String) As Object
        Dim dt As DataTable = Query(strSQL)
        Return If(dt.Rows.Count = 0, Nothing, dt.Rows(0)(0))
    End Function

    ''' <summary>Empties every table of the schema.</summary>
    Public Sub Reset()
        For Each row As DataRow In Query("SELECT TABLENAME FROM PG_TABLES WHERE SCHEMANAME = 'public'").Rows
            Exec("TRUNCATE " & row(0).ToString)
        Next
    End Sub
End Module
