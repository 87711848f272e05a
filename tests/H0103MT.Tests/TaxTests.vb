Imports H0103MT
Imports Oracle.DataAccess.Client

''' <summary>The tax and rounding rules every slip's amounts rest on (cls共通, clsTAXMF, fncRound).</summary>
Public Class TaxTests

    ''' <summary>
    ''' 105 plus 10 % = 115.5 goes to 116 under codes 0 and 2 and to 115 under 1 and 3. 110 less 8 %
    ''' = 101.85… goes to 102, except under code 3, which gives 101.
    ''' </summary>
    <Theory>
    <InlineData(0, 116, 102)>
    <InlineData(1, 115, 102)>
    <InlineData(2, 116, 102)>
    <InlineData(3, 115, 101)>
    Public Sub Tax_added_and_taken_out_round_by_the_SYSTM_HASU_code(intHasu As Integer, intWith As Integer, intWithout As Integer)
        Dim objTax As New cls共通.mclsTAX
        Assert.Equal(CDec(intWith), objTax.GetPriceWithTax(105D, 10D, 0, intHasu))          '115.5
        ' A negative price mirrors the positive one: −115.5 becomes −116 or −115 under the same
        ' codes.
        Assert.Equal(-CDec(intWith), objTax.GetPriceWithTax(-105D, 10D, 0, intHasu))
        Assert.Equal(CDec(intWithout), objTax.GetPriceWithoutTax(110D, 8D, 0, intHasu))      '101.85…
        ' subTAXOut reads its inputs from these fields and writes mdecTAXOutData, which must match
        ' GetPriceWithoutTax for the same code.
        objTax.mdecTAXInData = 110D : objTax.mintTAX = 8D : objTax.mintInType = intHasu
        objTax.subTAXOut()
        Assert.Equal(CDec(intWithout), objTax.mdecTAXOutData)
    End Sub

    <Fact>
    Public Sub FncRound_follows_its_type_codes()
        ' The second argument keeps one decimal place, and the type decides the digit after it, as
        ' in 1.21 going up to 1.3 under type 3.
        Assert.Equal(1.2D, fncRound(1.25D, 1, 1))     '切捨て
        Assert.Equal(1.25D, fncRound(1.25D, 1, 2))    'そのまま
        Assert.Equal(1.3D, fncRound(1.21D, 1, 3))     '切り上げ
        Assert.Equal(1.3D, fncRound(1.25D, 1, 4))     '四捨五入
    End Sub

    <Fact>
    Public Sub GetTaxInfo_gives_the_rate_in_force_on_the_date()
        Db.Reset()
        ' Code 1 switches from 8 to 10 on 20191001; code 2 has ZDATE 0, so its RITU1 of 8 holds on
        ' every date.
        Db.Exec("INSERT INTO TAXMF (KAISYA, CD, NM, ZDATE, RITU1, RITU2) VALUES (1, 1, '標準', 20191001, 8, 10)")
        Db.Exec("INSERT INTO TAXMF (KAISYA, CD, NM, ZDATE, RITU1, RITU2) VALUES (1, 2, '軽減', 0, 8, 10)")
        Dim cnn As New OracleConnection(AppRun.Connect)
        cnn.Open()
        Try
            ' GetTaxInfo reads through the globals, so gobjCommDB and gobjTaxmf both get this open
            ' connection, and gintNowKaisya picks the company.
            gobjCommDB.mcnnMate = cnn
            gobjTaxmf.mcnnMate = cnn
            gobjTaxmf.mobjcommDB = gobjCommDB
            gintNowKaisya = 1
            Assert.Equal(8D, gobjTaxmf.GetTaxInfo(1, 20190930).RITU)
            Assert.Equal(10D, gobjTaxmf.GetTaxInfo(1, 20191001).RITU)
            Assert.Equal(10D, gobjTaxmf.GetTaxInfo(1, 0).RITU)           '0 = system date
            Assert.Equal(8D, gobjTaxmf.GetTaxInfo(2, 20300101).RITU)     'no switch date
            ' Code 3 has no row, so the result is Nothing; company 2 below has no TAXMF rows
            ' either.
            Assert.Null(gobjTaxmf.GetTaxInfo(3, 20300101))
            gintNowKaisya = 2
            Assert.Null(gobjTaxmf.GetTaxInfo(1, 20300101))
        Finally
            ' Closing in Finally frees the connection even when an assert fails.
            cnn.Close()
        End Try
    End Sub

End Class
