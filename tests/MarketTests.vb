Imports Newtonsoft.Json.Linq
Imports Xunit

' Market overview (HTML_NEW_DESIGN_0036) over HTTP, with the rows each test puts into prs, psims and tfex.
Public Class MarketTests

    Private ReadOnly Today As Date = Date.Today
    Private ReadOnly Yesterday As Date = Date.Today.AddDays(-1)

    ''' <summary>
    ''' xUnit builds a new instance for each test, so this runs before every test and empties every
    ''' table the tests write in prs, psims and tfex. Parallel runs are off in Client, so no test
    ''' sees another's rows.
    ''' </summary>
    Public Sub New()
        For Each table As String In {"SC", "ref_sc", "daily_price", "SU", "LE", "IU", "m1_price", "tbl_trans_accumulate_nvdr"}
            Sql("prs", "DELETE FROM " & table)
        Next
        Sql("psims", "DELETE FROM D_Sector")
        For Each table As String In {"ref_3i", "sc_3i", "tbl_master_instrumentgrouptype_ref", "tbl_trans_market_grouptype_ref", "su_3m", "ts_3n", "tbl_trans_sub_market_grouptype_ref", "le_3s", "oi_37", "ms_38"}
            Sql("tfex", "DELETE FROM " & table)
        Next
        ' The index chart test expects code O, written by AddSession, to come back as "O Open"
        ' through this table.
        Sql("prs", "INSERT INTO ref_sc (marketstatus, status_desc) VALUES ('S', 'Start'), ('O', 'Open'), ('I', 'Intermission')")
    End Sub

    ''' <summary>
    ''' Parses the "d" text as JSON and fails unless msg matches. A test that expects an error
    ''' passes that message here.
    ''' </summary>
    Private Shared Function Market(ByVal param As String, Optional ByVal msg As String = "Success") As JObject
        Dim answer As JObject = JObject.Parse(ReturnValue("HTML_NEW_DESIGN_0036", param))
        Assert.Equal(msg, answer("msg").ToString())
        Return answer
    End Function

    ''' <summary>
    ''' Asks only for the chart part (pullhtml01 true, the others false) for one symbol written as
    ''' "symbol,True". Returns the first entry of chart_data.symbols. The Boolean is lowercased so
    ''' the param stays valid JSON.
    ''' </summary>
    Private Shared Function Chart(ByVal symbol As String, ByVal islogin As Boolean) As JObject
        Dim answer As JObject = Market("{""pullhtml01"":true,""pullhtml02"":false,""pullhtml03"":false,""symbol"":""" & symbol & ",True"",""islogin"":" & islogin.ToString().ToLower() & "}")
        Return CType(answer("data")("chart_data")("symbols")(0), JObject)
    End Function

    ''' <summary>
    ''' Substring(11, 5) takes hour and minute out of a "yyyy-MM-dd HH:mm:ss" timestamp, and CDbl
    ''' makes 1600.0 print as 1600. So a record at 10:05 with close 1610.5 gives "10:05=1610.5".
    ''' </summary>
    Private Shared Function Points(ByVal records As JToken, ByVal field As String) As String
        Return String.Join(" ", records.Select(Function(r) r("timestamp").ToString().Substring(11, 5) & "=" & CDbl(r(field)).ToString()))
    End Function

    ''' <summary>
    ''' S is stamped at 08:30 (8.5 hours) and O at 10:00, so the day's latest code is O.
    ''' </summary>
    Private Sub AddSession(ByVal day As Date)
        Sql("prs", "INSERT INTO SC (SysCtrlCode, TimeStamp) VALUES ('S', @p0), ('O', @p1)", day.AddHours(8.5), day.AddHours(10))
    End Sub

    Private Sub AddDaily(ByVal share As String, ByVal typeId As Integer, ByVal day As Date, ByVal open As Decimal, ByVal high As Decimal, ByVal low As Decimal, ByVal close As Decimal, ByVal volume As Decimal, ByVal value As Decimal)
        Sql("prs", "INSERT INTO daily_price (share, symboltypeid, timestamp, openprice, high, low, closeprice, volumetrade, valuetrade) VALUES (@p0, @p1, @p2, @p3, @p4, @p5, @p6, @p7, @p8)", share, typeId, day, open, high, low, close, volume, value)
    End Sub

    Private Sub AddMinute(ByVal share As String, ByVal typeId As Integer, ByVal time As Date, ByVal close As Decimal, ByVal volume As Decimal)
        Sql("prs", "INSERT INTO m1_price (share, symboltypeid, timestamp, closeprice, volumetrade) VALUES (@p0, @p1, @p2, @p3, @p4)", share, typeId, time, close, volume)
    End Sub

    <Fact>
    Public Sub SetIndexChartComesFromTheLiveIndexRows()
        AddSession(Today)
        ' The rows are at 09:54 (9.9 hours), 10:00 and 10:07. The expected last, high, low, change
        ' and the up/down/unchanged counts match the 10:07 row, and open 1605 matches the 10:00
        ' row. Prev 1600 equals 1610.5 minus 10.5, and acc_vol 5000 is totshare 5000000 / 1000.
        Sql("prs", "INSERT INTO IU (timestamp, realindex, highestindex, lowestindex, indexchange, totvalue, totshare, advances, declines, nochg) VALUES " &
            "(@p0, 1600, 1600, 1600, 0, 0, 0, 0, 0, 0), (@p1, 1605, 1606, 1601, 5, 1000, 2000000, 100, 50, 30), (@p2, 1610.5, 1612, 1599, 10.5, 3000, 5000000, 200, 150, 80)",
            Today.AddHours(9.9), Today.AddHours(10), Today.AddHours(10).AddMinutes(7))
        ' The 10:00 and 10:03 rows fall into the 10:00 point, which shows the later close 1606 and
        ' volume 100 + 200 = 300. The 10:07 row makes the 10:05 point. Points from 09:30 to 09:50,
        ' before any minute row, carry prev 1600 with volume 0.
        AddMinute("SET", 3, Today.AddHours(10), 1605, 100)
        AddMinute("SET", 3, Today.AddHours(10).AddMinutes(3), 1606, 200)
        AddMinute("SET", 3, Today.AddHours(10).AddMinutes(7), 1610.5, 70)

        Dim s As JObject = Chart("SET", True)
        Assert.Equal("O Open", s("status_code").ToString() & " " & s("status_description").ToString())
        ' pchg is 10.5 / 1600 * 100 = 0.65625, expected as 0.66.
        Assert.Equal(New Double() {1600, 1610.5, 10.5, 0.66, 1605, 1612, 1599}, {"prev", "last", "chg", "pchg", "open", "high", "low"}.Select(Function(f) CDbl(s(f))))
        Assert.Equal(New Double() {200, 150, 80, 5000}, {"up_number", "down_number", "no_chg_number", "acc_vol"}.Select(Function(f) CDbl(s(f))))
        Assert.Equal("09:30=1600 09:35=1600 09:40=1600 09:45=1600 09:50=1600 10:00=1606 10:05=1610.5", Points(s("close_records"), "close"))
        Assert.Equal("09:30=0 09:35=0 09:40=0 09:45=0 09:50=0 10:00=300 10:05=70", Points(s("vol_records"), "vol"))
    End Sub

    <Fact>
    Public Sub ShareChartComesFromItsDailyAndMinuteRows()
        ' Without login, a session started today with no daily row yet shows the latest stored day.
        AddSession(Today)
        AddDaily("SET", 3, Yesterday, 1590, 1610, 1580, 1600, 5000000, 70000000)
        ' The expected title is the sharename up to the '#'.
        Sql("prs", "INSERT INTO SU (secnum, share, sharename, sharetype, delist, npg, boardlot, ceiling, floor) VALUES (10, 'PTT', 'PTT PCL#other', 'S', '', '', 100, 45, 25)")
        ' accvolume here is 2000000, yet the expected acc_vol 1234567 is a tenth of yesterday's
        ' daily volumetrade 12345670.
        Sql("prs", "INSERT INTO LE (secnum, share, accvolume, accvalue) VALUES (10, 'PTT', 2000000, 70000000)")
        AddDaily("PTT", 0, Yesterday.AddDays(-1), 33, 34, 32, 33.5, 100, 1000)
        AddDaily("PTT", 0, Yesterday, 34, 35.25, 33.75, 35, 12345670, 420000000)
        ' The rows at 10:01 and 14:41 land in the 10:00 and 14:40 points. 14:40 is also the
        ' expected latest_timestamp.
        AddMinute("PTT", 0, Yesterday.AddHours(10).AddMinutes(1), 35.25, 1000)
        AddMinute("PTT", 0, Yesterday.AddHours(14).AddMinutes(41), 35.5, 3000)

        Dim s As JObject = Chart("PTT", False)
        Assert.Equal("PTT PCL", s("title").ToString())
        ' Prev is the earlier day's close 33.5, so chg is 35 - 33.5 = 1.5 and pchg is 1.5 / 33.5 *
        ' 100 = 4.477..., expected as 4.48.
        Assert.Equal(New Double() {33.5, 35, 1.5, 4.48, 34, 35.25, 33.75, 1234567}, {"prev", "last", "chg", "pchg", "open", "high", "low", "acc_vol"}.Select(Function(f) CDbl(s(f))))
        Assert.Equal(Yesterday.ToString("yyyy-MM-dd") & " 14:40:00", s("latest_timestamp").ToString())
        Dim closes As String = Points(s("close_records"), "close")
        ' Before the first minute row the points carry prev 33.5. Then 12:30 appears twice, once
        ' with the carried close 35.25 and once with -1. Later points without a minute row hold -1
        ' in close and volume.
        Assert.StartsWith("09:30=33.5 09:35=33.5 09:40=33.5 09:45=33.5 09:50=33.5 10:00=35.25 12:30=35.25 12:30=-1 12:35=-1 ", closes)
        Assert.EndsWith(" 14:25=-1 14:30=-1 14:40=35.5", closes)
        Dim vols As String = Points(s("vol_records"), "vol")
        Assert.Contains(" 09:50=0 10:00=1000 12:35=-1 ", vols)
        Assert.EndsWith(" 14:25=-1 14:40=3000", vols)
    End Sub

    <Fact>
    Public Sub ClosedTodayWithoutLoginShowsThePreviousDayFromTheDailyTables()
        AddSession(Today)
        ' The expected figures come from yesterday's row, with the day before as prev, so today's
        ' row is not used without login.
        AddDaily("SET", 3, Today, 1610, 1620, 1600, 1615, 9000000, 90000000)
        AddDaily("SET", 3, Yesterday, 1590, 1610, 1580, 1600, 5000000, 70000000)
        AddDaily("SET", 3, Yesterday.AddDays(-1), 1570, 1590, 1560, 1580, 4000000, 60000000)
        ' The expected 300 up, 200 down and 100 unchanged match the mk_type 'A' row, not the 'S'
        ' row of ones. The column order puts no_sec_nochange before no_sec_decline.
        Sql("psims", "INSERT INTO D_Sector (sector_no, date, mk_type, no_sec_adv, no_sec_nochange, no_sec_decline) VALUES (99, @p0, 'A', 300, 100, 200), (99, @p0, 'S', 1, 1, 1)", Yesterday)

        Dim s As JObject = Chart("SET", False)
        Assert.Equal(Yesterday.ToString("yyyy-MM-dd") & " 09:30:00", s("start_timestamp").ToString())
        ' chg is 1600 - 1580 = 20 and pchg is 20 / 1580 * 100 = 1.2658..., expected as 1.27.
        ' acc_vol 500000 is a tenth of yesterday's volumetrade.
        Assert.Equal(New Double() {1580, 1600, 20, 1.27, 1590, 1610, 1580, 500000}, {"prev", "last", "chg", "pchg", "open", "high", "low", "acc_vol"}.Select(Function(f) CDbl(s(f))))
        Assert.Equal(New Double() {300, 200, 100}, {"up_number", "down_number", "no_chg_number"}.Select(Function(f) CDbl(s(f))))
    End Sub

    <Fact>
    Public Sub EachSymbolOfAListAnswersAsWhenAskedAlone()
        ' An index, then a share with no price rows of its own, then a share whose change is 0.
        AddSession(Today)
        ' The latest row has last 1395.5 and change -4.5, so prev is 1400 and pchg is -4.5 / 1400
        ' * 100 = -0.3214..., expected as -0.32.
        Sql("prs", "INSERT INTO IU (timestamp, realindex, highestindex, lowestindex, indexchange, totvalue, totshare, advances, declines, nochg) VALUES " &
            "(@p0, 1402, 1402, 1402, 2, 100, 1000, 10, 20, 30), (@p1, 1395.5, 1403, 1395, -4.5, 300, 5000, 40, 50, 60)", Today.AddHours(10).AddMinutes(2), Today.AddHours(10).AddMinutes(11))
        Sql("prs", "INSERT INTO SU (secnum, share, sharename, sharetype, delist, npg, boardlot) VALUES (40, 'NEWCO', 'New Co', 'S', '', '', 100), (41, 'KBANK', 'Kasikornbank', 'S', '', '', 100)")
        Sql("prs", "INSERT INTO LE (secnum, share, accvolume, accvalue) VALUES (40, 'NEWCO', 0, 0), (41, 'KBANK', 0, 0)")
        AddDaily("KBANK", 0, Yesterday, 149, 151, 148, 150, 1000, 150000)
        AddDaily("KBANK", 0, Today, 150, 152, 149, 150, 2000, 300000)
        ' Entries in the list are joined by ':', each being the symbol followed by ",False".
        Dim param As String = "{""pullhtml01"":true,""pullhtml02"":false,""pullhtml03"":false,""islogin"":true,""symbol"":"""

        Dim together As JToken = Market(param & "SET,False:NEWCO,False:KBANK,False""}")("data")("chart_data")("symbols")
        Assert.Equal(-0.32, CDbl(together(0)("pchg")))
        For Each i As Integer In {0, 1, 2}
            ' Each single request uses the symbol that together(i) reports, so comparing whole
            ' JSON texts holds whatever order the list answer uses.
            Dim alone As JToken = Market(param & together(i)("symbol").ToString() & ",False""}")("data")("chart_data")("symbols")(0)
            Assert.Equal(alone.ToString(), together(i).ToString())
        Next
    End Sub

    <Fact>
    Public Sub SymbolNeitherIndexNorListedShareGetsNoChart()
        ' OLD is in SU with delist 'D', and XYZ has no SU row at all.
        Sql("prs", "INSERT INTO SU (secnum, share, sharename, sharetype, delist, npg, boardlot) VALUES (13, 'OLD', 'Old PCL', 'S', 'D', '', 100)")
        Dim answer As JObject = Market("{""pullhtml01"":true,""pullhtml02"":false,""pullhtml03"":false,""symbol"":""XYZ,True:OLD,True""}", "Please correct your symbol !")
        Assert.Equal(JTokenType.Null, answer("data")("chart_data").Type)
    End Sub

    <Fact>
    Public Sub RankingGivesNvdrNetBuyAndSellAndTheFilteredPercentCompareTop()
        Sql("prs", "INSERT INTO SU (secnum, share, sharetype, delist, npg, boardlot, ceiling, floor) VALUES (10, 'PTT', 'S', '', '', 100, 45, 25), (11, 'AOT', 'S', '', '', 100, 80, 40), (12, 'DW01', 'DWC', '', '', 100, 2, 1)")
        Sql("prs", "INSERT INTO LE (secnum, share, excprice, priorcloseprice, ceiling, floor, accvolume, avgvol5, avgval5, comp_vol) VALUES " &
            "(10, 'PTT', 35.5, 35, 45, 25, 2000000, 1000000, 50000000, 200), (11, 'AOT', 62, 60, 80, 40, 500000, 1000000, 50000000, 50), (12, 'DW01', 1.5, 1.4, 2, 1, 900000, 100000, 50000000, 900)")
        ' PTT and AOT have period 1 rows, and AOT has a larger period 2 row of 9000000, yet the
        ' expected net buy is PTT with 5000000.
        Sql("prs", "INSERT INTO tbl_trans_accumulate_nvdr (symbol, period, timestamp, closeprice_before, summary_acc_nvdr) VALUES " &
            "('PTT', 1, @p0, 34.5, 5000000), ('AOT', 1, @p0, 59, -3000000), ('AOT', 2, @p0, 59, 9000000)", Yesterday.AddHours(18))

        Dim r As JToken = Market("{""pullhtml01"":false,""pullhtml02"":true,""pullhtml03"":false,""pcmpr"":""100""}")("data")("ranking_data")
        Dim buy As JToken = r("nvdr_net_buy"), sell As JToken = r("nvdr_net_sell")
        Assert.Equal("PTT " & Yesterday.ToString("dd/MM/yyyy") & " AOT", buy("symbol").ToString() & " " & buy("timestamp").ToString() & " " & sell("symbol").ToString())
        ' These match chg = prev - closeprice_before and pchg = chg / closeprice_before * 100. For
        ' PTT that is 35 - 34.5 = 0.5 and 1.449..., shown as 1.45. For AOT it is 60 - 59 = 1 and 1
        ' / 59 * 100 = 1.69.
        Assert.Equal(New Double() {35.5, 35, 0.5, 1.45, 5000000, 1, 1.69, -3000000}, {buy("last"), buy("prev"), buy("chg"), buy("pchg"), buy("acc_val"), sell("chg"), sell("pchg"), sell("acc_val")}.Select(Function(v) CDbl(v)))
        ' Only PTT is left: AOT's comp_vol 50 is under 100, and DW01, though at 900, is the only
        ' DWC share.
        Dim top As JToken = Assert.Single(r("percent_cmpr"))
        ' Here the LE prices are used: 35.5 - 35 = 0.5 and 0.5 / 35 * 100 = 1.428..., expected as
        ' 1.43. pcmpr is PTT's comp_vol 200.
        Assert.Equal(New Double() {0.5, 1.43, 200, 45, 100}, {top("chg"), top("pchg"), top("pcmpr"), top("ceiling"), top("boardlot")}.Select(Function(v) CDbl(v)))
        Assert.Equal("PTT", top("symbol").ToString())
    End Sub

    <Fact>
    Public Sub TfexTreeGivesGroupsDefaultSymbolsAndRolledUpTotals()
        ' The last trading day is ten days ahead, written ddMMyyyy like su_3m's values. S50U gets
        ' yesterday instead and is absent from the expected symbol lists.
        Dim lastDay As String = Today.AddDays(10).ToString("ddMMyyyy")
        Sql("tfex", "INSERT INTO ref_3i (marketstatus, status_desc) VALUES ('O', 'Open'), ('C', 'Closed')")
        Sql("tfex", "INSERT INTO sc_3i (productid, marketstatus) VALUES ('S50', 'O'), ('GF', 'C')")
        ' The name 'Futures' is expected back inside the group title "Total Futures".
        Sql("tfex", "INSERT INTO tbl_master_instrumentgrouptype_ref (instrumentgrouptype, instrumentgrouptype_name) VALUES ('F', 'Futures')")
        Sql("tfex", "INSERT INTO tbl_trans_market_grouptype_ref (market_grouptype_id, instrumentgrouptype, instrumentclassid, instrumenttype_name, special, ref_market_status) VALUES (1, 'F', 'S50', 'SET50 Futures', 'N', 'S50'), (2, 'F', 'GF', 'Gold Futures', 'Y', '')")
        ' These two sub groups, Index then Mini, are what the S50 node lists under symbols.
        Sql("tfex", "INSERT INTO tbl_trans_sub_market_grouptype_ref (sub_market_grouptype_id, market_grouptype_id, sub_market_grouptype_name, ref_market_status) VALUES ('S50F1', 1, 'Index', 'S50'), ('S50F2', 1, 'Mini', 'S50')")
        Sql("tfex", "INSERT INTO su_3m (symbol, instrumentclassid, instrumentgrouptype, marketcode, lasttradingdate) VALUES ('S50Z', 'S50', 'F', 'S50', @p0), ('S50H', 'S50', 'F', 'S50', @p0), ('S50U', 'S50', 'F', 'S50', @p1), ('GFZ', 'GF', 'F', 'GF', @p0)", lastDay, Yesterday.ToString("ddMMyyyy"))
        Sql("tfex", "INSERT INTO ts_3n (symbol, status, priorsettle, settle, ceiling, floor, totalvolume, openinterest) VALUES ('S50Z', 'SM', 900, 905.5, 1000, 800, 100, 5000), ('S50H', '', 910, 0, 1000, 800, 10, 3000), ('S50U', '', 910, 0, 1000, 800, 10, 9000), ('GFZ', '', 0, 0, 30000, 20000, 0, 100)")
        Sql("tfex", "INSERT INTO le_3s (symbol, last, chg, accumvolume) VALUES ('S50Z', 906, 6, 100), ('S50H', 912, 2, 10), ('GFZ', 25000, 10, 5)")
        ' The totals expect today's 16:45 figures; the S50F1 row of 1 dated yesterday is not
        ' counted.
        Sql("tfex", "INSERT INTO oi_37 (instrumentclassid, timestamp, openinterest) VALUES ('S50F1', @p0, 4000), ('S50F2', @p0, 1000), ('S50F1', @p1, 1), ('GF', @p0, 70)", Today.AddHours(16.75), Yesterday.AddHours(16.75))
        Sql("tfex", "INSERT INTO ms_38 (instrumentclassid, totaldeal, totalvolume) VALUES ('S50F1', 30, 300), ('S50F2', 5, 50), ('GF', 2, 20)")
        Dim param As String = "{""pullhtml01"":false,""pullhtml02"":false,""pullhtml03"":true,""islogin"":"

        Dim root As JToken = Market(param & "true}")("data")("tfex_data")("symbols")
        Dim group As JToken = Assert.Single(root("symbols"))
        Dim s50 As JToken = group("symbols")(0), gold As JToken = group("symbols")(1)
        Assert.Equal("Total Futures|S50 O Open Index,Mini S50Z,S50H|GF C Closed True GFZ", group("title").ToString() & "|" &
            s50("instrument_class_id").ToString() & " " & s50("status_code").ToString() & " " & s50("status_description").ToString() & " " & String.Join(",", s50("symbols").Select(Function(x) x("symbol").ToString())) & " " & String.Join(",", s50("default_symbols").Select(Function(x) x("symbol").ToString())) & "|" &
            gold("instrument_class_id").ToString() & " " & gold("status_code").ToString() & " " & gold("status_description").ToString() & " " & gold("is_special").ToString() & " " & gold("default_symbols")(0)("symbol").ToString())
        Dim z As JToken = s50("default_symbols")(0), h As JToken = s50("default_symbols")(1)
        ' S50Z, with settle 905.5, gets chg 905.5 - 900 = 5.5 and pchg 0.611..., shown as 0.61.
        ' S50H, with settle 0, keeps le_3s chg 2 and pchg 2 / 910 * 100 = 0.22.
        Assert.Equal(New Double() {906, 905.5, 900, 5.5, 0.61, 100, 1000, 800, 912, 0, 2, 0.22}, {z("last"), z("settle"), z("prior_settle"), z("chg"), z("pchg"), z("acc_vol"), z("ceiling"), z("floor"), h("last"), h("settle"), h("chg"), h("pchg")}.Select(Function(v) CDbl(v)))
        ' Each node gives vol, prev_openint and deals in turn. The Index sub group gives 300,
        ' 4000, 30 and S50 sums its two sub groups to 350, 5000, 35. Gold gives 20, 70, 2, and the
        ' root sums both to 370, 5070, 37.
        Assert.Equal(New Double() {300, 4000, 30, 350, 5000, 35, 20, 70, 2, 370, 5070, 37}, {s50("symbols")(0), s50, gold, root}.SelectMany(Function(n) {n("vol"), n("prev_openint"), n("deals")}).Select(Function(v) CDbl(v)))

        ' Without login open interest, deals and volume are not loaded.
        root = Market(param & "false}")("data")("tfex_data")("symbols")
        Assert.Equal(New Double() {0, 0, 0}, {root("vol"), root("prev_openint"), root("deals")}.Select(Function(v) CDbl(v)))
    End Sub

End Class
