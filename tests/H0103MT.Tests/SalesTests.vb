Imports System.IO
Imports System.Text

''' <summary>Sales collection, sales CSV and error dialog.</summary>
Public Class SalesTests
    ''' <summary>
    ''' Folder name passed both to app.Run and, under app.Dir\USER, to RegDir, so the run and the
    ''' written sales file point at the same place.
    ''' </summary>
    Private Const ASP As String = "ARG"
    ''' <summary>
    ''' xUnit builds a new SalesTests for each test, so every test has its own AppRun and runs the
    ''' constructor's inserts first.
    ''' </summary>
    Private ReadOnly app As New AppRun

    ''' <summary>
    ''' Seeds the masters that the expected rows are computed from: one register, two tax codes, two
    ''' departments, four products (one of them a set of two parts) and customer 77.
    ''' </summary>
    Public Sub New()
        Db.Exec("INSERT INTO REGMF (KAISYA, TENPO, CD, NM, OPEN_SW, TANMATU, SEND_SW) VALUES (1, 1, 1, 'R1', 0, 'MATE', 0)")
        ' Tax code 1 has ZDATE 0 and rate 8; code 2 moves from RITU1 8 to RITU2 10 on 20191001, so
        ' the slips, dated 20240510, get 8 % under code 1 and 10 % under code 2.
        Db.Exec("INSERT INTO TAXMF (KAISYA, CD, ZDATE, RITU1, RITU2) VALUES (1, 1, 0, 8, 8), (1, 2, 20191001, 8, 10)")
        ' Department 10 costs at 60 % with tax code 1, and department 20 at 65 % with tax code 2;
        ' lines that name only a department take these.
        Db.Exec("INSERT INTO BUMON (KAISYA, CD, NM, KANA, GENKARITU, TAXNO) VALUES (1, 10, '食品', 'ｼｮｸﾋﾝ', 60, 1), (1, 20, '雑貨', 'ｻﾞｯｶ', 65, 2)")
        ' Products with a unit (TANI, SNAME 18 name): the line's last lookup is then the unit name.
        Db.Exec("INSERT INTO SNAME (KAISYA, MAIN, SUB, NM) VALUES (1, 18, 1, '個')")
        ' 4902222222220 has SETKUB 1, making it a set whose parts are the SETMF rows below; the
        ' other three are plain products, and their DKIN/DKINS are the unit costs put on sale
        ' lines (DKEI 120 = 2 × 60 for the first product).
        Db.Exec("INSERT INTO SYOHN (KAISYA, TENPO, CD, NM, BUMON, TAXNO, DKIN, DKINS, UKIN, UKINS, SETKUB, TANI) VALUES " &
                "(1, 1, 4901111111110, 'お茶', 10, 1, 60, 66, 100, 108, 0, 1), (1, 1, 4902222222220, 'ギフト', 10, 1, 500, 540, 900, 972, 1, 1)," &
                "(1, 1, 4903333333330, '湯呑', 20, 2, 300, 330, 600, 660, 0, 1), (1, 1, 4904444444440, '急須', 20, 2, 200, 220, 400, 440, 0, 1)")
        ' The parts' prices add up to 1000 (1100 with tax) against the set's sale of 900 (990), so
        ' the 100 and 110 below are spread 600:400 as 60/40 and 66/44, giving 540/360 and 594/396.
        Db.Exec("INSERT INTO SETMF (KAISYA, TENPO, CD, GYO, JAN, KOSU, DKIN, DKINS, UKIN, UKINS) VALUES " &
                "(1, 1, 4902222222220, 1, 4903333333330, 1, 300, 330, 600, 660), (1, 1, 4902222222220, 2, 4904444444440, 1, 200, 220, 400, 440)")
        ' Slips carry the card code CCD 5001, which resolves to customer number 77 holding 120
        ' points.
        Db.Exec("INSERT INTO KMF (KAISYA, CD, CCD, NM, POINT) VALUES (1, 77, 5001, '山田', 120)")
    End Sub

    ''' <summary>A record 60 line (fields 0-44) of slip denp.</summary>
    Private Shared Function M(denp As Integer, ccd As Long, gyo As Integer, bumon As Integer, jan As Long, kosu As Integer, urkin As Integer, urkins As Integer) As String
        ' Field 5 is the customer code, 7 the slip, 8 the line, 10 the department, 12 the JAN, 16
        ' the quantity, 17/18 the unit prices and 19/20 their totals; fields 14 and 36 stay 0 and
        ' empty for a test to set. For example, quantity 2 at 100/108 gives 200 and 216.
        Return String.Join(",", 60, 20240510, 1, 1, 1, ccd, 20240510, denp, gyo, 5, bumon, 1, jan, 0, 0, 0, kosu, urkin, urkins, kosu * urkin, kosu * urkins,
                           0, 0, 0, 0, 0, 1, 1200, 0, 0, urkin, urkins, 0, 0, 0, 0, "", 0, "", "", 0, 0, "", 0, "")
    End Function

    ''' <summary>A record 61 line (fields 0-31) of slip denp: tender / total kind dkubn with DATA1..DATA13.</summary>
    Private Shared Function T(denp As Integer, ccd As Long, dkubn As Integer, ParamArray data() As Integer) As String
        ' Thirteen slots, so DATA values not given stay 0: T(101, 5001, 28, 0, 30, 0, -10) sets
        ' DATA2 = 30 and DATA4 = -10, the earned and used points. More than thirteen values would
        ' make CopyTo throw.
        Dim d(12) As Integer
        data.CopyTo(d, 0)
        ' Fields 0-12 are the header with dkubn last, 13-25 the thirteen DATA values, and the
        ' fixed tail fills 26-31.
        Return String.Join(",", 61, 20240510, 1, 1, 1, ccd, 20240510, denp, 0, 5, 1, 1200, dkubn) & "," & String.Join(",", d) & ",0,0,0,0,,1"
    End Function

    Private Shared Sub WriteSales(strDir As String, ParamArray lines() As String)
        ' Every call writes the same name, so a later call in one test replaces the file. The
        ' name's 240510120000 reappears in the backup name and in the renamed error file. There is
        ' no byte-order mark, so the first field starts directly with 60.
        File.WriteAllLines(Path.Combine(strDir, "240510120000-SEND-TEN.CSV"), lines, New UTF8Encoding(False))
    End Sub

    ''' <summary>The rows of a query as text: values joined by " ", rows by "|" (numbers without trailing zeros).</summary>
    Private Shared Function Text(strSQL As String) As String
        ' Decimals print with at most two places and no trailing zeros (8.00 becomes 8). A null
        ' prints as nothing, which is why the department line's expected row ends in a space.
        Return String.Join("|", Db.Query(strSQL).Rows.Cast(Of DataRow).Select(
            Function(r) String.Join(" ", r.ItemArray.Select(Function(v) If(TypeOf v Is Decimal, CDec(v).ToString("0.##"), v.ToString)))))
    End Function

    <Fact>
    Public Sub Sales_file_is_imported_with_products_sets_departments_customers_and_points()
        ' HASU 3 rounds slip 101's department cost up: 1001 × 65 % = 650.65 becomes 651, and 651 ×
        ' 1.10 = 716.1 is cut to 716.
        Db.Exec("UPDATE SYSTM SET HASU = 3")
        ' Slip 100 is already stored with DATA1 999 and no lines; the file's slip 100 must leave
        ' both as they are.
        Db.Exec("INSERT INTO URTZT (KAISYA, S_DATE, TENPO, REGNO, KUBN, KYAKU, DDATE, DENP, GYO, DKUBN, DATA1) VALUES (1, 20240510, 1, 1, 1, 0, 20240510, 100, 1, 0, 999)")
        ' Directory for the seeded register under USER\ARG; the run must leave it empty.
        Dim strDir As String = app.RegDir(1, 1, Path.Combine(app.Dir, "USER", ASP))
        ' Slip 101's total 2307 = 216 + 1101 + 990 over its product, department and set lines.
        ' Slip 102 uses card code 5002, which no customer has.
        WriteSales(strDir,
            M(100, 0, 1, 10, 4901111111110, 1, 100, 108), T(100, 0, 0, 108, 0, 108),
            M(101, 5001, 1, 10, 4901111111110, 2, 100, 108), M(101, 5001, 2, 20, 0, 1, 1001, 1101), M(101, 5001, 3, 10, 4902222222220, 1, 900, 990),
            T(101, 5001, 1, 2307), T(101, 5001, 28, 0, 30, 0, -10), T(101, 5001, 0, 2307, 0, 2307, 0, 0, 0, 0, 0, 0, 196),
            M(102, 5002, 1, 10, 4901111111110, 1, 100, 108), T(102, 5002, 1, 108), T(102, 5002, 0, 108, 0, 108))
        ' Runs the program once over the directory; every assert below reads what it left behind.
        app.Run(ASP)

        ' The file is renamed, imported, appended to BackUP\<6>-SEND.CSV and deleted; REGMF has result and line count.
        Assert.Empty(Directory.GetFiles(strDir))
        ' The backup name keeps the first six digits of 240510120000 and holds the raw lines as
        ' written.
        Assert.Contains(M(101, 5001, 2, 20, 0, 1, 1001, 1101), File.ReadAllText(Path.Combine(strDir, "BackUP", "240510-SEND.CSV")))
        ' RECV is 0 here and 1 after the bad-line test, and RECVDATE is the day of the run.
        Assert.Equal("0 4 " & Today.ToString("yyyyMMdd"), Text("SELECT RECV, RECV_CNT, RECVDATE FROM REGMF"))
        ' The existing slip 100 is skipped.
        Assert.Equal("999 0", Text("SELECT DATA1, (SELECT COUNT(*) FROM URTZM WHERE DENP = 100) FROM URTZT WHERE DENP = 100"))

        ' Slip 101 of customer code 5001 = number 77: total first, then tender and points. Points: DATA5 and
        ' KMF.POINT = stored 120 + earned 30 - used 10, and the customer is sent (SKMF).
        Assert.Equal("1 0 2307 0 77 5001|2 1 2307 0 77 5001|3 28 0 140 77 5001", Text("SELECT GYO, DKUBN, DATA1, DATA5, KYAKU, CCD FROM URTZT WHERE DENP = 101 ORDER BY GYO"))
        Assert.Equal("140 140", Text("SELECT POINT, (SELECT POINT FROM SKMF WHERE CD = 77) FROM KMF WHERE CD = 77"))
        ' Lines: product from SYOHN (rate 8 of TAXMF 1); department at 65 % cost (HASU 3: cost rounded up by
        ' fncRound type 3, tax-included cost cut down; rate 10 of TAXMF 2 after its ZDATE); set header.
        Assert.Equal("1 4901111111110 10 0 2 60 66 120 200 200 216 8 8 お茶|" &
                     "2 0 20 0 1 651 716 651 1001 1001 1101 10 10 |" &
                     "3 4902222222220 10 1 1 500 540 500 900 900 990 8 8 ギフト",
                     Text("SELECT GYO, JAN, BUMON, MKUBN, KOSU, DKIN, DKINS, DKEI, UKEI, URKEI, URKEIS, TAXRATE, TAXRATE_D, NAME FROM URTZM WHERE DENP = 101 ORDER BY GYO"))
        ' Set parts in SITZM under the header's line: the 100 / 110 below the parts' price spread 60:40.
        Assert.Equal("3 1 4903333333330 540 60 594 66|3 2 4904444444440 360 40 396 44",
                     Text("SELECT GYO, BGYO, JAN, URKEI, NEBK, URKEIS, NEBKS FROM SITZM WHERE DENP = 101 AND BGYO > 0 ORDER BY BGYO"))
        ' Slip 102's unknown customer code 5002 is created as customer 5002.
        Assert.Equal("5002 1 20240510 5002", Text("SELECT CD, TENPO, NYUKAI, (SELECT KYAKU FROM URTZT WHERE DENP = 102 AND GYO = 1) FROM KMF WHERE CCD = 5002"))
    End Sub

    <Fact>
    Public Sub Special_price_cost_comes_from_TOKBI_and_the_nationality_code_from_SNAME_57()
        ' TOKBI cost 55 with and without tax alike: the pre-tax cost is taken out at department 10's rate 8 (55 / 1.08).
        Db.Exec("INSERT INTO TOKBI (KAISYA, TENPO, CD, JAN, DKIN, DKINS) VALUES (1, 1, 3, 4901111111110, 55, 55)")
        ' The name USA in field 36 resolves through SNAME 57 to code 840.
        Db.Exec("INSERT INTO SNAME (KAISYA, MAIN, SUB, NM) VALUES (1, 57, 840, 'USA')")
        ' Starts from an ordinary line and overwrites field 14 with the special-price code 3 and
        ' field 36 with the nationality name.
        Dim strFields() As String = M(101, 0, 1, 10, 4901111111110, 1, 100, 108).Split(","c)
        strFields(14) = "3" : strFields(36) = "USA"
        WriteSales(app.RegDir(1, 1, Path.Combine(app.Dir, "USER", ASP)), String.Join(",", strFields), T(101, 0, 1, 108), T(101, 0, 0, 108, 0, 108))
        app.Run(ASP)
        ' 55 / 1.08 = 50.9… is stored as 51, while DKINS keeps 55.
        Assert.Equal("3 51 55 USA 840", Text("SELECT TOKUBAI, DKIN, DKINS, MEN_STATE, MEN_STATE_CD FROM URTZM WHERE DENP = 101"))
    End Sub

    <Fact>
    Public Sub Store_0_products_are_copied_to_the_store_or_read_as_they_are_under_SNAME_40()
        ' Only a store-0 row exists for this JAN, with no row for store 1.
        Db.Exec("INSERT INTO SYOHN (KAISYA, TENPO, CD, NM, BUMON, TAXNO, UKIN, UKINS, TANI) VALUES (1, 0, 4906666666660, '本部品', 10, 1, 100, 108, 1)")
        Dim strDir As String = app.RegDir(1, 1, Path.Combine(app.Dir, "USER", ASP))
        WriteSales(strDir, M(101, 0, 1, 10, 4906666666660, 1, 100, 108), T(101, 0, 1, 108), T(101, 0, 0, 108, 0, 108))
        app.Run(ASP)
        ' Without SNAME 999/40, the first run copies the store-0 product into store 1 under the
        ' same name.
        Assert.Equal("0 本部品|1 本部品", Text("SELECT TENPO, NM FROM SYOHN WHERE CD = 4906666666660 ORDER BY TENPO"))
        ' With products company-wide (999/40) the store-0 product serves the line and no store copy is made.
        Db.Exec("DELETE FROM SYOHN WHERE TENPO = 1")
        Db.Exec("INSERT INTO SNAME (KAISYA, MAIN, SUB, NM, VALUE1) VALUES (1, 999, 40, 'x', 1)")
        WriteSales(strDir, M(102, 0, 1, 10, 4906666666660, 1, 100, 108), T(102, 0, 1, 108), T(102, 0, 0, 108, 0, 108))
        app.Run(ASP)
        ' Only the store-0 row remains, yet slip 102's line still gets its name.
        Assert.Equal("0", Text("SELECT TENPO FROM SYOHN WHERE CD = 4906666666660"))
        Assert.Equal("本部品", Text("SELECT NAME FROM URTZM WHERE DENP = 102"))
    End Sub

    <Fact>
    Public Sub Department_without_a_cost_rate_takes_the_store_rate_of_the_last_two_months_from_SITZM()
        ' GENKARITU 0 leaves department 30 with no rate of its own.
        Db.Exec("INSERT INTO BUMON (KAISYA, CD, NM, GENKARITU, TAXNO) VALUES (1, 30, '惣菜', 0, 1)")
        ' Today's date keeps the row inside the two-month window, and its cost of 700 on sales of
        ' 1000 gives a 70 % rate.
        Db.Exec("INSERT INTO SITZM (KAISYA, S_DATE, TENPO, REGNO, KUBN, DENP, GYO, BUMON, DKEI, UKEI) VALUES (1, :D, 1, 1, 1, 1, 1, 30, 700, 1000)",
                CInt(Today.ToString("yyyyMMdd")))
        WriteSales(app.RegDir(1, 1, Path.Combine(app.Dir, "USER", ASP)), M(101, 0, 1, 30, 0, 1, 200, 216), T(101, 0, 1, 216), T(101, 0, 0, 216, 0, 216))
        app.Run(ASP)
        ' 200 × 70 % = 140.
        Assert.Equal("140", Text("SELECT DKIN FROM URTZM WHERE DENP = 101"))
    End Sub

    <Fact>
    Public Sub Options_create_products_write_back_prices_and_fill_loans_order_sales_receivables_and_rewrite_slips()
        ' 999/29 price write-back, 401 loans for tender 3, 389 order-sales copy, 253 receivables, 254 KMFSUB; no 43 row: creation.
        Db.Exec("INSERT INTO SNAME (KAISYA, MAIN, SUB, NM, VALUE1, VALUE2) VALUES (1, 999, 29, 'x', 1, 0), (1, 999, 401, 'x', 1, 3)," &
                " (1, 999, 389, 'x', 1, 0), (1, 999, 253, 'x', 0, 1), (1, 999, 254, 'x', 0, 1), (1, 7, 3, '売掛', 0, 0)")
        ' This register's stored slip 101 is replaced, not skipped as slip 100 was in the first
        ' test.
        app.Hai("XmlUpdateRegNo") = "1"
        ' The old slip has total 999 and one line with JAN 999, and both must disappear.
        Db.Exec("INSERT INTO URTZT (KAISYA, S_DATE, TENPO, REGNO, KUBN, KYAKU, DDATE, DENP, GYO, DKUBN, DATA1) VALUES (1, 20240510, 1, 1, 1, 77, 20240510, 101, 1, 0, 999)")
        Db.Exec("INSERT INTO URTZM (KAISYA, S_DATE, TENPO, REGNO, KUBN, KYAKU, DDATE, DENP, GYO, JAN) VALUES (1, 20240510, 1, 1, 1, 77, 20240510, 101, 1, 999)")
        ' Slip 101 totals 810 = 2 × 130 + 550 and is paid with tender kind 3 (named in SNAME 7/3),
        ' with 60 in DATA10. 4905555555550 is not in SYOHN. The order-sales copy expects ZEI 60
        ' and KEI 750 = 810 − 60, and the loan rows 260, 550 and 810.
        WriteSales(app.RegDir(1, 1, Path.Combine(app.Dir, "USER", ASP)),
            M(101, 5001, 1, 10, 4901111111110, 2, 120, 130), M(101, 5001, 2, 20, 4905555555550, 1, 500, 550),
            T(101, 5001, 3, 810), T(101, 5001, 0, 810, 0, 810, 0, 0, 0, 0, 0, 0, 60))
        app.Run(ASP)

        ' The old slip of register 1 (XmlUpdateRegNo) is replaced.
        Assert.Equal("810", Text("SELECT DATA1 FROM URTZT WHERE DENP = 101 AND DKUBN = 0"))
        ' Only the file's two lines remain; the old line with JAN 999 is gone.
        Assert.Equal("4901111111110|4905555555550", Text("SELECT JAN FROM URTZM ORDER BY GYO"))
        ' The known product takes the register's price; the unknown one is made from department 20 and sent.
        Assert.Equal("120 130", Text("SELECT UKIN, UKINS FROM SYOHN WHERE CD = 4901111111110"))
        ' The new product takes department 20's name and its 65 % cost: 500 × 0.65 = 325.
        Assert.Equal("1 雑貨 20 4 500 550 325", Text("SELECT TENPO, NM, BUMON, KINKYU, UKIN, UKINS, DKIN FROM SYOHN WHERE CD = 4905555555550"))
        ' SSYOHN holds the copy of the new product that goes to the registers.
        Assert.Equal("1 雑貨", Text("SELECT TENPO, NM FROM SSYOHN WHERE CD = 4905555555550"))
        ' Loan rows: the lines, then the tender as kind 99.
        Assert.Equal("1 1 260|1 2 550|99 3 810", Text("SELECT KUBN, GYO, URKEI FROM URLOAN WHERE KYAKU = 77 AND DENP = 101 ORDER BY KUBN, GYO"))
        ' Order-sales copy of the product lines: kind 11, tax and pre-tax total of the slip.
        Assert.Equal("11 1 1 60 750|11 1 2 60 750", Text("SELECT KUBN, MKUBN, GYO, ZEI, KEI FROM JUTZT WHERE DENP = 101 ORDER BY GYO"))
        ' Receivable balance, items bought, and the customer sent to the registers.
        Assert.Equal("810 3 1", Text("SELECT URIZAN, (SELECT VALUE1 FROM KMFSUB WHERE CD = 77), (SELECT COUNT(*) FROM SKMF WHERE CD = 77) FROM KMF WHERE CD = 77"))
    End Sub

    <Fact>
    Public Sub Sales_csv_gets_each_imported_slip_and_unknown_products_stay_uncreated_with_43()
        ' This folder is stored as NM2 of SNAME 999/230, and the sales CSV is copied there as
        ' URI<date>.CSV.
        Dim strUri As String = Path.Combine(app.Home, "URI")
        Db.Exec("INSERT INTO SNAME (KAISYA, MAIN, SUB, NM, NM2, VALUE1) VALUES (1, 999, 291, 'x', '', 1), (1, 999, 230, 'x', :NM2, 0)," &
                " (1, 999, 43, 'x', '', 1), (1, 7, 1, '現金', '', 0)", strUri)
        ' The comma in the store name exercises the CSV quoting.
        Db.Exec("INSERT INTO TENPO (KAISYA, CD, NM) VALUES (1, 1, '本店,駅前')")
        WriteSales(app.RegDir(1, 1, Path.Combine(app.Dir, "USER", ASP)),
            M(101, 0, 1, 10, 4906666666660, 1, 300, 324), T(101, 0, 1, 324), T(101, 0, 0, 324, 0, 324))
        app.Run(ASP)

        ' SNAME 999/43 with VALUE1 1 keeps the unknown JAN out of both SYOHN and SSYOHN.
        Assert.Equal("0 0", Text("SELECT COUNT(*), (SELECT COUNT(*) FROM SSYOHN) FROM SYOHN WHERE CD = 4906666666660"))
        Dim strDate As String = Today.ToString("yyyyMMdd")
        ' Where C:/ is not a root, Path.Combine puts "C:/MATE/CSV" under app.Dir.
        Dim strMoto As String = File.ReadAllText(Path.Combine(app.Dir, "C:/MATE/CSV", "MOTO" & strDate & ".CSV"))
        ' A name with a comma is quoted, so it stays one column.
        Assert.Equal("1,""本店,駅前"",20240510,1200,1,101,売上,0,5,1,4906666666660,0,10,未登録,1,0,0,0,324,300,0,1,現金,", strMoto.TrimEnd())
        ' The URI copy must match the MOTO file exactly.
        Assert.Equal(strMoto, File.ReadAllText(Path.Combine(strUri, "URI" & strDate & ".CSV")))
    End Sub

    <Fact>
    Public Sub Set_whose_part_product_is_missing_is_imported_without_parts()
        ' The set's only part, 4909999999990, has no SYOHN row.
        Db.Exec("INSERT INTO SYOHN (KAISYA, TENPO, CD, NM, BUMON, TAXNO, UKIN, UKINS, SETKUB, TANI) VALUES (1, 1, 4907777777770, '詰合せ', 10, 1, 500, 540, 1, 1)")
        Db.Exec("INSERT INTO SETMF (KAISYA, TENPO, CD, GYO, JAN, KOSU, UKIN, UKINS) VALUES (1, 1, 4907777777770, 1, 4909999999990, 1, 500, 540)")
        Dim strDir As String = app.RegDir(1, 1, Path.Combine(app.Dir, "USER", ASP))
        WriteSales(strDir, M(101, 0, 1, 10, 4907777777770, 1, 500, 540), T(101, 0, 1, 540), T(101, 0, 0, 540, 0, 540))
        app.Run(ASP)
        Assert.Contains("バラ商品情報 無し", app.LogText)
        ' The slip still counts as received: RECV stays 0 and no ErrData folder is made.
        Assert.Equal("0", Text("SELECT RECV FROM REGMF"))
        Assert.False(Directory.Exists(Path.Combine(app.Dir, "USER", ASP, "KAISYA1", "ErrData")))
        ' The set header line is stored, with no part rows under it.
        Assert.Equal("4907777777770 0", Text("SELECT JAN, (SELECT COUNT(*) FROM SITZM WHERE BGYO > 0) FROM URTZM WHERE DENP = 101"))
    End Sub

    <Fact>
    Public Sub Bad_line_moves_the_file_to_ErrData_and_shows_the_error_dialog()
        ' Called without the USER path, unlike the other tests; the failed file ends up under
        ' XmlFtpRoot.
        Dim strDir As String = app.RegDir(1, 1)
        ' The second line stops at field 12 with a short JAN, so most of a record-60 line is
        ' missing.
        WriteSales(strDir, M(101, 0, 1, 10, 4901111111110, 1, 100, 108), "60,20240510,1,1,1,0,20240510,101,2,5,10,1,49011")
        ' Unlike Run, Start leaves the program's window open, so the dialog can be read and
        ' clicked.
        Using p As Process = app.Start()
            Assert.NotEqual("", AppRun.WaitWindow("処理エラー発生"))
            ' xwininfo lists each window's name in double quotes followed by a colon, so the
            ' labels below are matched with that quoting.
            Dim strTree As String = WindowTree()
            Assert.Contains("""対象ﾌｫﾙﾀﾞｰ： " & app.Hai("XmlFtpRoot") & "\KAISYA1\ErrData\"":", strTree)
            ' The file was renamed with a T00001R001- prefix and -REN before the failure, and the
            ' dialog shows that name.
            Assert.Contains("""対象ファイル： T00001R001-240510120000-REN-SEND.CSV"":", strTree)
            ' The time label is checked only for today's date and an hh:mm:ss pattern.
            Assert.Matches("""発生時刻：" & Today.ToString("yyyy/MM/dd") & " \d\d:\d\d:\d\d"":", strTree)
            AppRun.Click("閉じる")
            ' Polls every half second for up to 10 s until the dialog leaves the window tree.
            Dim dtmEnd As DateTime = Now.AddSeconds(10)
            Do While WindowTree().Contains("""処理エラー発生"":") AndAlso Now < dtmEnd
                Threading.Thread.Sleep(500)
            Loop
            Assert.DoesNotContain("""処理エラー発生"":", WindowTree())
            ' As in the start-up test, only the click with True makes the program quit.
            AppRun.Click("終了", True)
            Assert.True(p.WaitForExit(30000))
        End Using
        ' The bad file is moved whole into ErrData under XmlFtpRoot.
        Assert.True(File.Exists(Path.Combine(app.Hai("XmlFtpRoot"), "KAISYA1", "ErrData", "T00001R001-240510120000-REN-SEND.CSV")))
        Assert.Empty(Directory.GetFiles(strDir))
        ' RECV 1 marks the failed receive.
        Assert.Equal("1", Text("SELECT RECV FROM REGMF"))
    End Sub

    Private Shared Function WindowTree() As String
        ' Reading as UTF-8 keeps the Japanese window names comparable with the test strings.
        Dim psi As New ProcessStartInfo("xwininfo", "-root -tree") With {.UseShellExecute = False, .RedirectStandardOutput = True, .StandardOutputEncoding = Encoding.UTF8}
        Using p As Process = Process.Start(psi)
            ' ReadToEnd returns once xwininfo closes its output, so the whole tree is read before
            ' the process is disposed.
            Return p.StandardOutput.ReadToEnd()
        End Using
    End Function

End Class
