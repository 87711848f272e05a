Imports System.IO
Imports System.Text

''' <summary>Advance payments, weather and journal collection (ASP mode, one pass).</summary>
Public Class RegisterFileTests

    ''' <summary>An app with REGMF register 1/1 (MATE, open); returns the register folder of the ASP root.</summary>
    Private Shared Function NewApp(ByRef strReg As String) As AppRun
        ' strReg is returned ByRef as register 1/1's folder under USER/ARG, the root each test
        ' then passes to Run as "ARG".
        Dim app As New AppRun
        Db.Exec("INSERT INTO REGMF (KAISYA, TENPO, CD, NM, OPEN_SW, TANMATU, SEND_SW) VALUES (1, 1, 1, 'R1', 0, 'MATE', 0)")
        strReg = app.RegDir(1, 1, Path.Combine(app.Dir, "USER", "ARG"))
        Return app
    End Function

    ''' <summary>Detail line 60/80 (Field_M 0-29): date, store 1, register 1, kind, slip, department 10, quantity, price 500.</summary>
    Private Shared Function M(strRec As String, intDate As Integer, intKubn As Integer, intDenp As Integer, intKosu As Integer) As String
        ' Thirty fields: 16 is the quantity, 17 and 18 the unit prices 500 and 550, 19 and 20
        ' their totals; intKosu 2 gives 1000 and 1100. Field 12 and field 29 are 0 unless a test
        ' overrides them.
        Return String.Join(",", strRec, intDate, 1, 1, intKubn, 0, intDate, intDenp, 1, 5, 10, 0, 0, 0, 0, 0, intKosu, 500, 550,
                           500 * intKosu, 550 * intKosu, 0, 0, 0, 0, 0, 0, 10, 0, 0)
    End Function

    ''' <summary>Total line 61/81 (Field_G 0-25) with DKUBN.</summary>
    Private Shared Function T(strRec As String, intDate As Integer, intKubn As Integer, intDenp As Integer, intDkubn As Integer) As String
        ' Twenty-six fields with intDkubn at index 12; the weather test passes the weather code in
        ' that position.
        Return String.Join(",", strRec, intDate, 1, 1, intKubn, 0, intDate, intDenp, 1, 5, 1, 10, intDkubn, 1100, 0, 1100, 0, 0, 0, 0, 0, 0, 100, 0, 0, 0)
    End Function

    Private Shared Function Count(strTable As String, intDenp As Integer) As Integer
        ' Counts by DENP over the whole table; each test uses slip numbers of its own.
        Return CInt(Db.Scalar("SELECT COUNT(*) FROM " & strTable & " WHERE DENP = " & intDenp))
    End Function

    <Fact>
    Public Sub Advance_slip_is_written_with_transfer_and_a_negative_quantity_slip_is_not()
        Dim strReg As String = Nothing
        Dim app As AppRun = NewApp(strReg)
        ' With this SNAME row (MAIN 999, SUB 349, VALUE1 1), the asserts below expect the advance
        ' slip in the URTZ tables as well.
        Db.Exec("INSERT INTO SNAME (KAISYA, MAIN, SUB, NM, VALUE1) VALUES (1, 999, 349, '前受で振替作成', 1)")
        ' Slip 101 is sent twice with the same lines; the second copy must be rejected as already
        ' present. Slip 102 has quantity -1 and must be skipped.
        File.WriteAllLines(Path.Combine(strReg, "240115100000-SEND-TEN.CSV"), {
            M("80", 20240115, 1, 101, 2), T("81", 20240115, 1, 101, 0),
            M("80", 20240115, 1, 101, 2), T("81", 20240115, 1, 101, 0),
            M("80", 20240115, 1, 102, -1), T("81", 20240115, 1, 102, 0)}, New UTF8Encoding(False))
        app.Run("ARG")
        For Each strTable In {"TRTZT", "TRTZM", "URTZT", "URTZM"}
            Assert.Equal(1, Count(strTable, 101))
            Assert.Equal(0, Count(strTable, 102))
        Next
        ' KOSU 2 rather than 4 shows only one copy of slip 101 was stored.
        Assert.Equal(2D, CDec(Db.Scalar("SELECT KOSU FROM TRTZM WHERE DENP = 101")))
        Assert.Contains("前受 既に存在", app.LogText)
        Assert.Contains("数量ﾏｲﾅｽの為 作成せず", app.LogText)
        Assert.Equal(0, CInt(Db.Scalar("SELECT RECV FROM REGMF")))
    End Sub

    <Fact>
    Public Sub Without_transfer_option_an_advance_slip_goes_to_TRTZ_only_even_with_negative_quantity()
        Dim strReg As String = Nothing
        Dim app As AppRun = NewApp(strReg)
        ' Without the SNAME row, the quantity -1 slip is still stored in TRTZ, with the quantity
        ' kept as -1.
        File.WriteAllLines(Path.Combine(strReg, "240115100000-SEND-TEN.CSV"), {
            M("80", 20240115, 1, 102, -1), T("81", 20240115, 1, 102, 0)}, New UTF8Encoding(False))
        app.Run("ARG")
        Assert.Equal(1, Count("TRTZT", 102))
        Assert.Equal(-1D, CDec(Db.Scalar("SELECT KOSU FROM TRTZM WHERE DENP = 102")))
        Assert.Equal(0, Count("URTZT", 102))
    End Sub

    <Fact>
    Public Sub Set_parts_of_an_advance_line_without_a_tax_number_take_their_own()
        Dim strReg As String = Nothing
        Dim app As AppRun = NewApp(strReg)
        ' Tax number 1 is 8 and tax number 2 is 10; the set has tax number 1 and its two parts
        ' have tax number 2.
        Db.Exec("INSERT INTO TAXMF (KAISYA, CD, ZDATE, RITU1, RITU2) VALUES (1, 1, 0, 8, 8), (1, 2, 0, 10, 10)")
        Db.Exec("INSERT INTO SYOHN (KAISYA, TENPO, CD, NM, BUMON, TAXNO, SETKUB) VALUES (1, 1, 4902222222220, 'ギフト', 10, 1, 1)," &
                " (1, 1, 4903333333330, '湯呑', 10, 2, 0), (1, 1, 4904444444440, '急須', 10, 2, 0)")
        Db.Exec("INSERT INTO SETMF (KAISYA, TENPO, CD, GYO, JAN, KOSU, UKIN, UKINS) VALUES " &
                "(1, 1, 4902222222220, 1, 4903333333330, 1, 600, 660), (1, 1, 4902222222220, 2, 4904444444440, 1, 400, 440)")
        ' The line's last lookup, the size name, must succeed for the set to be expanded.
        Db.Exec("INSERT INTO SNAME (KAISYA, MAIN, SUB, NM) VALUES (1, 6, 0, 'F')")
        ' Set line (field 29 = 3) with fields 30-45, tax number (field 45) 0.
        Dim strFields() As String = M("80", 20240115, 1, 301, 1).Split(","c)
        ' Field 12 becomes the set's product code, and field 29 = 3 marks the line as a set.
        strFields(12) = "4902222222220" : strFields(29) = "3"
        ' 30 fields plus 500 and 550 plus fourteen zeros make 46, so fields 30 to 45 exist and
        ' field 45 is 0.
        File.WriteAllLines(Path.Combine(strReg, "240115100000-SEND-TEN.CSV"), {
            String.Join(",", strFields) & ",500,550" & String.Concat(Enumerable.Repeat(",0", 14)), T("81", 20240115, 1, 301, 0)}, New UTF8Encoding(False))
        app.Run("ARG")
        ' Both parts must carry tax number 2 and rate 10, their own product's values, not the
        ' set's 1 and 8; "0.##" turns a stored 10.00 into "10".
        Assert.Equal("1 2 10|2 2 10", String.Join("|", Db.Query("SELECT BGYO, TAXNO, TAXRATE FROM TRTZM WHERE DENP = 301 AND BGYO > 0 ORDER BY BGYO").Rows.Cast(Of DataRow).Select(
            Function(r) r(0).ToString & " " & r(1).ToString & " " & CDec(r(2)).ToString("0.##"))))
    End Sub

    <Fact>
    Public Sub Kind_29_slip_creates_or_updates_the_EIGYO_row_with_the_weather_code()
        Dim strReg As String = Nothing
        Dim app As AppRun = NewApp(strReg)
        ' Only the advance slip's date has a row beforehand, with weather 0; the sales slip's date
        ' has none, so one row must be updated and one created.
        Db.Exec("INSERT INTO EIGYO (KAISYA, TENPO, YMD, YOUBI, TENKICD1) VALUES (1, 1, 20240116, '火', 0)")
        ' Sales slip (61, weather 3 for Monday 15th), then advance slip (81, weather 5 for the 16th).
        File.WriteAllLines(Path.Combine(strReg, "240116100000-SEND-TEN.CSV"), {
            T("61", 20240115, 29, 201, 3), T("61", 20240115, 29, 201, 0),
            T("81", 20240116, 29, 202, 5), T("81", 20240116, 29, 202, 0)}, New UTF8Encoding(False))
        ' Each slip's second total line has weather 0, yet the non-zero code from the first line
        ' must remain.
        app.Run("ARG")
        Dim dt As DataTable = Db.Query("SELECT YMD, YOUBI, TENKICD1 FROM EIGYO WHERE KAISYA = 1 AND TENPO = 1 ORDER BY YMD")
        Assert.Equal(2, dt.Rows.Count)
        Assert.Equal({"20240115", "月", "3"}, {dt.Rows(0)(0).ToString, dt.Rows(0)(1).ToString, dt.Rows(0)(2).ToString})
        Assert.Equal({"20240116", "火", "5"}, {dt.Rows(1)(0).ToString, dt.Rows(1)(1).ToString, dt.Rows(1)(2).ToString})
        ' Kind 29 slips write neither sales nor advance rows.
        Assert.Equal(0, CInt(Db.Scalar("SELECT COUNT(*) FROM URTZT")) + CInt(Db.Scalar("SELECT COUNT(*) FROM TRTZT")))
        Assert.Equal(0, CInt(Db.Scalar("SELECT RECV FROM REGMF")))
    End Sub

    ''' <summary>Journal line: 0-5 file prefix, 6-7 key, 8-12 store, 13-15 register, 16-26 key, 27-28, 29- text.</summary>
    Private Shared Function J(strKey2 As String, strKey11 As String, strText As String) As String
        ' For example, J("01", "00000001001", "REC 1") gives the prefix, "01", store "00001",
        ' register "001", the 11-character key, "01" and then "REC 1".
        Return "240115" & strKey2 & "00001" & "001" & strKey11 & "01" & strText
    End Function

    <Fact>
    Public Sub Journal_lines_are_appended_tabbed_without_those_already_there()
        Dim strReg As String = Nothing
        Dim app As AppRun = NewApp(strReg)
        Db.Exec("INSERT INTO REGMF (KAISYA, TENPO, CD, NM, OPEN_SW, TANMATU, SEND_SW) VALUES (1, 1, 2, 'R2', 0, 'MATE', 0)")
        Dim strJnl As String = Path.Combine(app.Dir, "C:", "Janal", "Kaisya1", "240115-K1T00001R001.JNL")
        ' The first file holds four lines with keys 01 to 04.
        File.WriteAllLines(Path.Combine(strReg, "240115A-JANAL.TXT"), Enumerable.Range(1, 4).Select(Function(i) J("0" & i, "0000000" & i & "001", "REC " & i)), New UTF8Encoding(False))
        app.Run("ARG")
        File.WriteAllLines(Path.Combine(strReg, "240115B-JANAL.TXT"), {J("04", "00000004001", "REC 4"), J("05", "00000005001", "合計 500")}, New UTF8Encoding(False))
        ' Register 2: a line too short for the journal layout.
        File.WriteAllLines(Path.Combine(app.RegDir(1, 2, Path.Combine(app.Dir, "USER", "ARG")), "240115-JANAL.TXT"), {"240115"})
        app.Run("ARG")
        Dim strLines() As String = File.ReadAllLines(strJnl, Encoding.UTF8)
        Assert.Equal(5, strLines.Length)
        ' The 11-character key is split into 8 and 3 characters, "00000001" and "001", and every
        ' part is tab-separated; TrimEnd removes trailing spaces.
        Assert.Equal("24011501" & vbTab & "00001" & vbTab & "001" & vbTab & "00000001" & vbTab & "001" & vbTab & "01" & vbTab & "REC 1", strLines(0).TrimEnd)
        Assert.StartsWith("24011505", strLines(4))
        ' The line with double-byte text must still measure 75 bytes in Shift_JIS.
        Assert.Equal(75, Encoding.GetEncoding("Shift_JIS").GetByteCount(strLines(4)))
        Assert.True(File.GetAttributes(strJnl).HasFlag(FileAttributes.ReadOnly))
        ' Every JANAL input file must be gone from the register folder after the pass.
        Assert.Empty(Directory.GetFiles(strReg, "*JANAL*"))
        Dim dt As DataTable = Db.Query("SELECT EOD, EOD_CNT, EODDATE FROM REGMF ORDER BY CD")
        ' Register 1 must end with EOD 0, EOD_CNT 1 and today's date.
        Assert.Equal({"0", "1", Now.ToString("yyyyMMdd")}, {dt.Rows(0)(0).ToString, dt.Rows(0)(1).ToString, dt.Rows(0)(2).ToString})
        Assert.Equal("1", dt.Rows(1)(0).ToString)
        Assert.True(File.Exists(Path.Combine(app.Dir, "USER", "ARG", "KAISYA1", "ErrData", "T00001R002-240115-REN-JANAL.TXT")))

        ' A journal file that cannot be indexed: the lines stay, in the error folder.
        Dim strBad As String = Path.Combine(app.Dir, "C:", "Janal", "Kaisya1", "240116-K1T00001R001.JNL")
        File.WriteAllText(strBad, "x" & vbCrLf)
        File.WriteAllLines(Path.Combine(strReg, "240116-JANAL.TXT"), {J("06", "00000006001", "REC 6").Replace("240115", "240116")}, New UTF8Encoding(False))
        app.Run("ARG")
        ' The unread lines must be kept in ErrData under register 1's name, and that register's
        ' EOD becomes 1.
        Assert.True(File.Exists(Path.Combine(app.Dir, "USER", "ARG", "KAISYA1", "ErrData", "T00001R001-240116-REN-JANAL.TXT")))
        Assert.Equal("1", Db.Scalar("SELECT EOD FROM REGMF WHERE CD = 1").ToString)
    End Sub

End Class
