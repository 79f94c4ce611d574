Imports Newtonsoft.Json.Linq
Imports Xunit

' Quotes for the order panel: spread price (HTML119) and buy/sell data (HTML124), read from the market databases.
Public Class QuotesTests

    ''' <summary>
    ''' Runs before each test. It empties the prs tables these tests use and replaces feature 48 in
    ''' newcustomer, then writes shares QTA and QTB.
    ''' </summary>
    Public Sub New()
        For Each table As String In {"SU", "LE", "TP", "PO", "SC", "ref_sc"}
            Sql("prs", "DELETE FROM " & table)
        Next
        Sql("newcustomer", "DELETE FROM tbl_trans_feature_config WHERE feature_id=@p0", "48")
        ' The value splits into entries on '|' and fields on ';'. The buy/sell test expects
        ' "P;ATO;1;0" back as status P, wording ATO, display_bg_color True and clear_po_pc False.
        Sql("newcustomer", "INSERT INTO tbl_trans_feature_config (feature_id, name, value) VALUES (@p0, @p1, @p2)", "48", "TEXT_DISPLAY_ATO_ATC", "P;ATO;1;0|O;;0;1")
        Sql("prs", "INSERT INTO ref_sc (marketstatus, status_desc) VALUES (@p0, @p1), (@p2, @p3)", "O", "Open", "P", "Pre-open")
        ' Pre-open P is stamped at midnight today and O now, so the current status is O Open.
        Sql("prs", "INSERT INTO SC (SysCtrlCode, TimeStamp) VALUES (@p0, @p1), (@p2, @p3)", "P", DateTime.Today, "O", DateTime.Now)
        ' QTA trades on a previous close with a fresh pre-open price; QTB has no previous close and a pre-open price from before today's pre-open.
        Dim su As String = "INSERT INTO SU (share, secnum, sharename, ipoprice, ceiling, floor, boardlot, delist, npg) VALUES (@p0, @p1, @p2, @p3, @p4, @p5, @p6, @p7, @p8)"
        Sql("prs", su, "QTA", 1, "QTA PCL", 10D, 14.3D, 7.7D, 100, "", "")
        Sql("prs", su, "QTB", 2, "QTB PCL", 10D, 13D, 7D, 100, "", "")
        Dim le As String = "INSERT INTO LE (share, secnum, priorcloseprice, excprice, avgprice, percentchange, highestprice, lowerestprice) VALUES (@p0, @p1, @p2, @p3, @p4, @p5, @p6, @p7)"
        Sql("prs", le, "QTA", 1, 11D, 11.5D, 11.2D, 4.55D, 11.8D, 10.9D)
        ' QTB's priorcloseprice is 0, so prev falls back to ipoprice 10. That gives chg 12 - 10 =
        ' 2 and pchg 2 / 10 * 100 = 20.
        Sql("prs", le, "QTB", 2, 0D, 12D, 11.5D, 0D, 12D, 11D)
        ' The 21 placeholders @p0 to @p20 are generated to match the 21 columns. Only QTA (secnum
        ' 1) gets bid and offer levels.
        Sql("prs", "INSERT INTO TP (secnum, bid1, bid2, bid3, bid4, bid5, bidvol1, bidvol2, bidvol3, bidvol4, bidvol5, off1, off2, off3, off4, off5, offvol1, offvol2, offvol3, offvol4, offvol5) VALUES (" &
            String.Join(", ", Enumerable.Range(0, 21).Select(Function(i) "@p" & i)) & ")",
            1, 11.4D, 11.3D, 11.2D, 11.1D, 11D, 100, 200, 300, 400, 500, 11.5D, 11.6D, 11.7D, 11.8D, 11.9D, 600, 700, 800, 900, 1000)
        ' QTA's pre-open price is stamped now. QTB's is stamped one second before midnight,
        ' earlier than the P row.
        Sql("prs", "INSERT INTO PO (secnum, POPrice, LastUpdated) VALUES (@p0, @p1, @p2), (@p3, @p4, @p5)", 1, 11.3D, DateTime.Now, 2, 11.6D, DateTime.Today.AddSeconds(-1))
    End Sub

    Private Shared Function SpreadPrice(ByVal symbol As String) As JToken
        Dim answer As JObject = JObject.Parse(ReturnValue("HTML119", "{""user_id"":""u1"",""symbol"":""" & symbol & """}"))
        ' Fails with the whole answer as its message when status is false, so callers read data
        ' directly.
        Assert.True(answer.Value(Of Boolean)("status"), answer.ToString())
        Return answer("data")
    End Function

    Private Shared Function BuySell(ByVal symbol As String) As JObject
        ' Status is left unchecked so the unknown-symbol case can be asserted.
        Return JObject.Parse(ReturnValue("HTML124", "{""stock"":""" & symbol & """}"))
    End Function

    <Fact>
    Public Sub SpreadPriceGivesPricesAndMarksTheBandThatHoldsLast()
        ' Lowercase input comes back as "QTA", and every value is a string with two decimals.
        Dim data As JToken = SpreadPrice("qta")
        Assert.Equal("QTA", data.Value(Of String)("symbol"))
        Assert.Equal({"14.30", "7.70", "11.50", "11.00", "0.50", "4.55"}, {"ceiling", "floor", "last", "prev", "chg", "pchg"}.Select(Function(k) data.Value(Of String)(k)))
        Assert.Equal(8, data("range").Count())
        ' Of the 8 bands only the one starting at 10.00 is active, since it holds last 11.50. Its
        ' spread is 0.10.
        Assert.Equal({"10.00"}, data("range").Where(Function(r) r.Value(Of Boolean)("active")).Select(Function(r) r.Value(Of String)("min")))
        Assert.Equal("0.10", data("current").Value(Of String)("spread"))

        ' A share with no LE row yet is answered from SU alone.
        Sql("prs", "INSERT INTO SU (share, secnum, sharename, ipoprice, ceiling, floor, boardlot, delist, npg) VALUES ('QTC', 3, 'QTC PCL', 10, 13, 7, 100, '', '')")
        Assert.Equal("0.00", SpreadPrice("QTC").Value(Of String)("last"))
    End Sub

    <Fact>
    Public Sub BuySellGivesQuoteStatusLevelsAndDisplayEntries()
        Dim answer As JObject = BuySell("QTA")
        Assert.True(answer.Value(Of Boolean)("status"), answer.ToString())
        Dim data As JToken = answer("data")
        ' These are the same prices as numbers. po 11.3 is QTA's pre-open price stamped after the
        ' pre-open time.
        Assert.Equal({11.5D, 11D, 0.5D, 4.55D, 11.8D, 10.9D, 11.2D, 14.3D, 7.7D, 11.3D}, {"last", "prev", "chg", "pchg", "high", "low", "avg", "ceiling", "floor", "po"}.Select(Function(k) data.Value(Of Decimal)(k)))
        Assert.Equal("O", data.Value(Of String)("status_code"))
        Assert.Equal("Open", data.Value(Of String)("status_description"))
        Dim levels As JToken = data("bid_offers")
        Assert.Equal({11.4D, 100D, 11.5D, 600D, 11D, 500D, 11.9D, 1000D}, {"bid1", "bidvol1", "off1", "offvol1", "bid5", "bidvol5", "off5", "offvol5"}.Select(Function(k) levels.Value(Of Decimal)(k)))
        Assert.Equal({"P:ATO:True:False", "O::False:True"}, data("display_ato_atc").Select(Function(d) d.Value(Of String)("status_code") & ":" & d.Value(Of String)("wording") & ":" & d.Value(Of Boolean)("display_bg_color").ToString() & ":" & d.Value(Of Boolean)("clear_po_pc").ToString()))
        Assert.Equal(8, data("spread_price").Count())
        ' The top band has no upper end, so its end_range is JSON null.
        Assert.Equal(JTokenType.Null, data("spread_price")(7)("end_range").Type)

        Dim none As JObject = BuySell("NOSUCH")
        Assert.False(none.Value(Of Boolean)("status"))
        Assert.Equal("No data on this Symbol!", none.Value(Of String)("msg"))
    End Sub

    <Fact>
    Public Sub PrevOfZeroFallsBackToTheIpoPrice()
        Dim spread As JToken = SpreadPrice("QTB")
        Assert.Equal({"2.00", "20.00"}, {"chg", "pchg"}.Select(Function(k) spread.Value(Of String)(k)))
        Dim data As JToken = BuySell("QTB")("data")
        Assert.Equal({2D, 20D, 10D}, {"chg", "pchg", "prev"}.Select(Function(k) data.Value(Of Decimal)(k)))
    End Sub

    <Fact>
    Public Sub PreOpenPriceOlderThanThePreOpenTimeIsSentAsZero()
        ' QTB's 11.6 was stamped one second before the midnight P row, so it is answered as 0.
        Assert.Equal(0D, BuySell("QTB")("data").Value(Of Decimal)("po"))
    End Sub

End Class
