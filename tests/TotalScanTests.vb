Imports Newtonsoft.Json.Linq
Imports Xunit

Public Class TotalScanTests

    ''' <summary>
    ''' Every row is dated with this text, so it falls on the latest day the scans read.
    ''' </summary>
    Private ReadOnly TodayText As String = DateTime.Today.ToString("yyyy-MM-dd")

    ''' <summary>
    ''' Every table the scans read is emptied first, so only the shares each test adds can be
    ''' answered.
    ''' </summary>
    Public Sub New()
        Sql("prs", "DELETE FROM daily_price")
        Sql("prs", "DELETE FROM SU")
        Sql("prs", "DELETE FROM LE")
        Sql("reference", "DELETE FROM f_score_g_score_detail")
        Sql("reference", "DELETE FROM tbl_trans_daily_pattern")
        Sql("technical", "DELETE FROM daily_indicator")
        Sql("psims", "DELETE FROM d_stat")
        Sql("html5", "DELETE FROM norlania_user_favorite_symbol")
        ' The scans read the latest technical day from the SET index row.
        Sql("technical", "INSERT INTO daily_indicator (symbol, symboltypeid, timestamp) VALUES (@p0, @p1, @p2)", "SET", 3, TodayText)
    End Sub

    ''' <summary>A share priced today (last 10.5, prev 10) with rows that pass every stage of scans 1 and 4.</summary>
    Private Sub AddShare(ByVal share As String, ByVal sharetype As String, ByVal set50 As Integer)
        ' The price day is today and symboltypeid 0 marks a share, unlike the SET index row stored
        ' with type 3.
        Sql("prs", "INSERT INTO daily_price (share, timestamp, symboltypeid) VALUES (@p0, @p1, @p2)", share, TodayText, 0)
        Sql("prs", "INSERT INTO SU (share, secnum, ceiling, floor, ipoprice, delist, npg, sharetype, set50, set100) VALUES (@p0, @p1, @p2, @p3, @p4, @p5, @p6, @p7, @p8, @p9)", share, 1, 13, 7, 5, "", "", sharetype, set50, 0)
        ' With a last price of 10.5 and a prior close of 10, the expected chg is 0.5 and pchg is
        ' 0.5 / 10 × 100 = 5, as ScanAnswersTheSharesThatPassEveryStage checks. The stored chg and
        ' percentchange of 0 are not what is answered.
        Sql("prs", "INSERT INTO LE (share, secnum, excprice, priorcloseprice, chg, percentchange) VALUES (@p0, @p1, @p2, @p3, @p4, @p5)", share, 1, 10.5, 10, 0, 0)
        Sql("technical", "INSERT INTO daily_indicator (symbol, symboltypeid, timestamp, sma5, sma10, sma20, sma30) VALUES (@p0, @p1, @p2, @p3, @p4, @p5, @p6)", share, 0, TodayText, 3, 2, 1, 4)
        Sql("psims", "INSERT INTO d_stat (sec_name, date, pe) VALUES (@p0, @p1, @p2)", share, TodayText, 12)
        ' The third argument, 2.5, is the compare value of the type-3 row, which comes back as
        ' cfo_4_quarter. The other two rows carry the value "Y".
        Sql("reference", "INSERT INTO f_score_g_score_detail (symbol, type_id, compare_value, value) VALUES (@p0, @p1, @p2, @p3), (@p0, @p4, @p2, @p5), (@p0, @p6, @p2, @p5)", share, 3, 2.5, "", 9, "Y", 5)
        For Each pattern As Integer In {114, 121, 26, 141}
            Sql("reference", "INSERT INTO tbl_trans_daily_pattern (share, pattern_id, symboltypeid) VALUES (@p0, @p1, @p2)", share, pattern, 1)
        Next
    End Sub

    Private Shared Function Scan(ByVal param As String) As JObject
        Return JObject.Parse(ReturnValue("HTML_NEW_DESIGN_0034", param))
    End Function

    <Fact>
    Public Sub MenuListsTheNineScansAndTrialLeavesOutThree()
        ' The parameter is "user|package". The menu comes back in the order 1, 2, 3, 7, 8, 9, 4,
        ' 5, 6, not sorted by id.
        Dim menu As JArray = JObject.Parse(ReturnValue("HTML_NEW_DESIGN_0033", "ts_user|Gold"))("data")("scan_lists")
        Assert.Equal({1, 2, 3, 7, 8, 9, 4, 5, 6}, menu.Select(Function(s) CInt(s("scan_id"))).ToArray())
        Assert.Equal("Top DCA (Dollar-Cost Averaging)", menu(0)("scan_name_en").ToString())
        Assert.All(menu, Sub(s) Assert.NotEqual("", s("short_descriptions").ToString()))
        Assert.StartsWith("https://", menu(0)("icon_url").ToString())
        Assert.EndsWith("html5/norlania/scan/images/iconsmenu/1.svg", menu(0)("icon_url").ToString())

        ' With the "Gold TRIAL" package, scans 4, 5 and 6 are left out and the order of the rest
        ' is unchanged.
        Dim trial As JArray = JObject.Parse(ReturnValue("HTML_NEW_DESIGN_0033", "ts_user|Gold TRIAL"))("data")("scan_lists")
        Assert.Equal({1, 2, 3, 7, 8, 9}, trial.Select(Function(s) CInt(s("scan_id"))).ToArray())
    End Sub

    <Fact>
    Public Sub ScanAnswersTheSharesThatPassEveryStage()
        AddShare("AAA", "S", 1)
        ' ZZZ differs from AAA only by set50 = 0, so scan 1 answers only the share with set50 set.
        AddShare("ZZZ", "S", 0)
        Sql("html5", "INSERT INTO norlania_user_favorite_symbol (user_id, symbol) VALUES (@p0, @p1)", "ts_user", "AAA")

        Dim answer As JObject = Scan("ts_user|1")
        Assert.Equal("Success", answer("msg").ToString())
        Dim share As JToken = answer("data")("symbols").Single()
        Assert.Equal("AAA", share("symbol").ToString())
        Assert.Equal(10.5, CDbl(share("last")))
        Assert.Equal(0.5, CDbl(share("chg")))
        Assert.Equal(5.0, CDbl(share("pchg")))
        Assert.Equal(3.0, CDbl(share("sma5")))
        Assert.Equal(2.5, CDbl(share("cfo_4_quarter")))
        Assert.True(CBool(share("favorite")))

        ' A scan id that is not a number is refused with this message instead of an empty list.
        Assert.Equal("Invalid Criteria ID !", Scan("ts_user|abc")("msg").ToString())
    End Sub

    <Fact>
    Public Sub StagesKeepThePassingSharesDropTheOthersAndMarkOnlyTheUsersFavourites()
        For Each share As String In {"P1", "P2", "D1"}
            AddShare(share, "S", 0)
        Next
        ' W1 differs from P1 and P2 only by sharetype "V", so scan 4 drops it.
        AddShare("W1", "V", 0)
        ' D1 fails the P/E stage, which sits between stages that every other share passes.
        Sql("psims", "DELETE FROM d_stat WHERE sec_name = @p0", "D1")
        ' "other" marks P2 and ts_user marks D1. D1 is dropped by the scan, so only P1 comes back
        ' marked as a favourite.
        Sql("html5", "INSERT INTO norlania_user_favorite_symbol (user_id, symbol) VALUES (@p0, @p1), (@p2, @p3), (@p0, @p4)", "ts_user", "P1", "other", "P2", "D1")

        Dim favourites As Dictionary(Of String, Boolean) = Scan("ts_user|4")("data")("symbols").ToDictionary(Function(s) s("symbol").ToString(), Function(s) CBool(s("favorite")))
        Assert.Equal({"P1", "P2"}, favourites.Keys.OrderBy(Function(s) s).ToArray())
        Assert.True(favourites("P1"))
        Assert.False(favourites("P2"))
    End Sub

End Class
