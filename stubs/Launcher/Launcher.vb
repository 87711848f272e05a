' Stand-in for the programs of the suite that H0103MT launches and this machine lacks (FrmHandy.exe,
' EndHostMsHT.exe, Backup.exe, H0120TY.exe and the SNAME 999/173 helper). It only records its start:
' its own file name, its arguments and the time, appended as a line to "<own file name>.Result" in the
' current folder; then it exits 0. The start command copies it under each name.
Module Launcher
    Function Main(ByVal args() As String) As Integer
        Dim strName As String = IO.Path.GetFileName(Reflection.Assembly.GetEntryAssembly().Location)
        IO.File.AppendAllText(strName & ".Result",
                              strName & " " & String.Join(" ", args) & " " & Now.ToString("yyyy/MM/dd HH:mm:ss") & vbCrLf,
                              Text.Encoding.GetEncoding("Shift_JIS"))
        Return 0
    End Function
End Module
