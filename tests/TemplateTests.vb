Imports System.Text
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports Xunit

Public Class TemplateTests

    ''' <summary>
    ''' Add takes the broker id from the text before '-', so this user belongs to broker 98.
    ''' </summary>
    Private Const User As String = "98-C0001"
    Private Const ThaiUser As String = "88-C0002"
    Private Const LimitName As String = "LIMIT_FAVORITE_TEMPLATE_NUMBER"

    ' Standard templates by privilege level 1 to 4; Trade is the trading group's (6).
    Private ReadOnly Names() As String = {"Trend", "Chart", "กราฟ", "Trade"}

    ''' <summary>
    ''' Xunit builds a new instance for each test, so this runs before every test. It restores one
    ''' connection row for broker 98 and clears the template tables. It stores hotkeys 1 to 3, five
    ''' standard templates and groups 1 and 6. Then it rebuilds the customer package chain for User.
    ''' </summary>
    Public Sub New()
        Sql("template", "DELETE FROM tblDatabaseConnection")
        Sql("template", "INSERT INTO tblDatabaseConnection (sId, sHost, iPort, sDatabase, sUserId, sPassword) VALUES (@p0, @p1, @p2, @p3, @p4, @p5)", "98", "127.0.0.1", 3306, "template_broker", "app", "app")
        For Each table As String In {"tblTemplateHotkey", "tblStandardTemplate", "tblCustomStdTemplate", "tblCustomTemplate", "tblGroupTemplate", "tblGroupByTemplate", "tblFavoriteTemplate"}
            Sql("template_broker", "DELETE FROM " & table)
        Next
        Sql("template_broker", "INSERT INTO tblTemplateHotkey (iHotKeyCode, sHotkeys) VALUES (1, 'F1'), (2, 'F2'), (3, 'F3')")
        ' The Thai name is stored as TIS-620 bytes, its vowel as the %3U code.
        Dim thai() As Byte = Encoding.GetEncoding(874).GetBytes("กร%3Uฟ")
        ' Privilege levels run 1 to 4 in Names order. 'Off' has bEnabled 0 and never appears in
        ' the listing. Hotkey codes 1, 1, 2 and 3 map to F1, F1, F2 and F3.
        Sql("template_broker", "INSERT INTO tblStandardTemplate (sName, sDescription, iPrivilagePackage, bIsDefault, iHotKeysCode, bEnabled) VALUES " &
            "('Trend', 'trend', 1, 1, 1, 1), ('Chart', 'chart', 2, 0, 1, 1), (@p0, 'thai', 3, 0, 2, 1), ('Trade', 'trade', 4, 0, 3, 1), ('Off', 'off', 1, 0, 1, 0)", thai)
        Sql("template_broker", "INSERT INTO tblGroupTemplate (id, sName, sDescription, bEnabled) VALUES (1, 'All', 'all', 1), (6, 'Trading', 'trading', 1)")
        Sql("template_broker", "INSERT INTO tblGroupByTemplate (iGroupId, sTemplateName) VALUES (1, 'Trend'), (1, 'Chart'), (6, 'Trade')")

        ' The deletes key on the test's own ids (group TPL, packages 9001 and 9002), so reruns
        ' start without duplicate rows.
        Sql("newcustomer", "DELETE FROM customer_user WHERE user_id = @p0", User)
        Sql("newcustomer", "DELETE FROM tbl_trans_customer_package WHERE group_id = 'TPL'")
        Sql("newcustomer", "DELETE FROM tbl_trans_package_feature WHERE package_id IN (9001, 9002)")
        Sql("newcustomer", "DELETE FROM tbl_trans_package_config WHERE package_id IN (9001, 9002)")
        Sql("newcustomer", "DELETE FROM tbl_trans_feature_config WHERE feature_id = 84 AND name = @p0", LimitName)
        Sql("callcenter", "DELETE FROM tbl_trans_subscribe WHERE username = @p0", ThaiUser)
        ' The user's package has the trading feature.
        Sql("newcustomer", "INSERT INTO customer_user (user_id, group_id) VALUES (@p0, 'TPL')", User)
        ' This builds the chain User → group TPL → package 9001 → feature 302, whose i2Trade
        ' config is 'Y'.
        Sql("newcustomer", "INSERT INTO tbl_trans_customer_package (group_id, package_id) VALUES ('TPL', 9001)")
        Sql("newcustomer", "INSERT INTO tbl_trans_package_feature (package_id, feature_id) VALUES (9001, 302)")
        Sql("newcustomer", "INSERT INTO tbl_trans_package_config (package_id, feature_id, name, value) VALUES (9001, 302, 'i2Trade', 'Y')")
    End Sub

    ''' <summary>
    ''' Serializes the anonymous object as the JSON parameter and parses the reply; every template
    ''' command answers with msg, and the listing also answers with data.
    ''' </summary>
    Private Shared Function Job(ByVal cmd As String, ByVal param As Object) As JObject
        Return JObject.Parse(ReturnValue(cmd, JsonConvert.SerializeObject(param)))
    End Function

    ''' <summary>
    ''' The Success assertion fails the calling test right here if the listing is refused.
    ''' </summary>
    Private Shared Function List(ByVal package As String) As JToken
        Dim answer As JObject = Job("HTML_NEW_DESIGN_0040", New With {.sUserId = User, .iBrokerId = "98", .Package = package})
        Assert.Equal("Success", answer("msg").ToString())
        Return answer("data")
    End Function

    ''' <summary>
    ''' The broker id is derived from userId, so "98-C0001" gives "98" and "88-C0002" gives "88".
    ''' Type 0 names a standard template and type 1 a custom one.
    ''' </summary>
    Private Shared Function Add(ByVal template As String, ByVal type As Integer, Optional ByVal userId As String = User) As String
        Return Job("HTML_NEW_DESIGN_0041", New With {.sUserId = userId, .iBrokerId = userId.Split("-"c)(0), .Package = "Gold", .Template = template, .Type = type})("msg").ToString()
    End Function

    Private Shared Function Remove(ByVal template As String, ByVal type As Integer) As String
        Return Job("HTML_NEW_DESIGN_0042", New With {.sUserId = User, .iBrokerId = "98", .Template = template, .Type = type})("msg").ToString()
    End Function

    ''' <summary>
    ''' Gives the bIsLock flags as text such as "1,1,0,0". ToDictionary throws if a template name
    ''' repeats, and the indexer throws if a name in Names is missing.
    ''' </summary>
    Private Function Locks(ByVal package As String) As String
        Dim templates = List(package)("template").ToDictionary(Function(t) t("sName").ToString())
        Return String.Join(",", Names.Select(Function(n) templates(n)("bIsLock").ToString()))
    End Function

    <Fact>
    Public Sub ListsStandardGroupCustomAndFavouriteTemplates()
        ' This per-user row moves Trend from hotkey code 1 to 3, which is why Trend lists with F3.
        Sql("template_broker", "INSERT INTO tblCustomStdTemplate (sUserId, sName, iHotKeysCode) VALUES (@p0, 'Trend', 3)", User)
        Sql("template_broker", "INSERT INTO tblCustomTemplate (sUserId, iBrokerId, sName, sDescription, iHotKeysCode) VALUES (@p0, 98, 'Mine', 'mine', 2)", User)
        ' Favourites are stored as comma-separated names, one row per user and broker.
        Sql("template_broker", "INSERT INTO tblFavoriteTemplate (sUserId, iBrokerId, sFavoriteCustomTemplateNames, sFavoriteTemplateIds) VALUES (@p0, 98, 'Mine', 'Trend,กราฟ')", User)

        Dim data As JToken = List("Silver")
        Dim templates = data("template").ToDictionary(Function(t) t("sName").ToString())
        Assert.Equal(Names.OrderBy(Function(n) n), templates.Keys.OrderBy(Function(n) n))
        ' At Silver the first two levels are flagged "1" and the last two "0".
        Assert.Equal("1,1,0,0", String.Join(",", Names.Select(Function(n) templates(n)("bIsLock").ToString())))
        Assert.Equal("F3", templates("Trend")("sHotkeys").ToString())
        Assert.Equal("F2", templates("กราฟ")("sHotkeys").ToString())
        ' The Trading group is listed because the package has the trading feature switched on.
        Assert.Equal({"All: Trend,Chart", "Trading: Trade"}, data("groupTemplate").Select(Function(g) g("name").ToString() & ": " & String.Join(",", g("templates").Values(Of String)())))
        Assert.Equal({"Mine mine F2"}, data("customTemplate").Select(Function(c) String.Join(" ", c("sName"), c("sDescription"), c("sHotkeys"))))
        Assert.Equal({"Trend", "กราฟ"}, data("favoritestandard").Values(Of String)())
        Assert.Equal({"Mine"}, data("favoritecustom").Values(Of String)())
    End Sub

    <Fact>
    Public Sub ListsTemplatesWithoutAHotkeyGroupsInAnyRowOrderAndOnlyThisBrokersFavourites()
        ' Hotkey code 9 has no tblTemplateHotkey row, so Bare, the custom Chart and Loose all list
        ' with an empty sHotkeys.
        Sql("template_broker", "INSERT INTO tblStandardTemplate (sName, sDescription, iPrivilagePackage, bIsDefault, iHotKeysCode, bEnabled) VALUES ('Bare', 'bare', 1, 0, 9, 1)")
        Sql("template_broker", "INSERT INTO tblCustomStdTemplate (sUserId, sName, iHotKeysCode) VALUES (@p0, 'Chart', 9)", User)
        Sql("template_broker", "INSERT INTO tblCustomTemplate (sUserId, iBrokerId, sName, sDescription, iHotKeysCode) VALUES (@p0, 98, 'Loose', 'loose', 9)", User)
        Sql("template_broker", "DELETE FROM tblGroupByTemplate")
        Sql("template_broker", "INSERT INTO tblGroupTemplate (id, sName, sDescription, bEnabled) VALUES (2, 'Two', 'two', 1)")
        ' Rows of the two groups are interleaved on purpose, and the assertion below sorts the
        ' groups before comparing.
        Sql("template_broker", "INSERT INTO tblGroupByTemplate (iGroupId, sTemplateName) VALUES (2, 'Chart'), (1, 'Trend'), (2, 'Bare'), (1, 'Chart')")
        ' The user has a second favourites row under broker 97, which must not show up in broker
        ' 98's listing.
        Sql("template_broker", "INSERT INTO tblFavoriteTemplate (sUserId, iBrokerId, sFavoriteCustomTemplateNames, sFavoriteTemplateIds) VALUES (@p0, 98, 'Loose', 'Trend'), (@p0, 97, 'Other', 'Chart')", User)
        ' Without the trading feature the group rows come in the order they were stored.
        Sql("newcustomer", "UPDATE tbl_trans_package_config SET value = 'N' WHERE package_id = 9001 AND name = 'i2Trade'")

        Dim data As JToken = List("Platinum")
        Dim templates = data("template").ToDictionary(Function(t) t("sName").ToString())
        Assert.Equal("", templates("Bare")("sHotkeys").ToString())
        Assert.Equal("", templates("Chart")("sHotkeys").ToString())
        Assert.Equal("", data("customTemplate").Single()("sHotkeys").ToString())
        Assert.Equal({"All: Trend,Chart", "Two: Chart,Bare"}, data("groupTemplate").Select(Function(g) g("name").ToString() & ": " & String.Join(",", g("templates").Values(Of String)())).OrderBy(Function(g) g))
        Assert.Equal({"Trend"}, data("favoritestandard").Values(Of String)())
        Assert.Equal({"Loose"}, data("favoritecustom").Values(Of String)())
    End Sub

    <Fact>
    Public Sub AddsAFavouriteOnceAndUpToThePackageLimit()
        ' A limit of 2 counts standard and custom favourites together. Trend and Mine fill it, so
        ' Chart is refused, and the refused add stores nothing.
        Sql("newcustomer", "INSERT INTO tbl_trans_package_config (package_id, feature_id, name, value) VALUES (9001, 84, @p0, '2')", LimitName)
        Assert.Equal("Success", Add("Trend", 0))
        ' A repeated add is refused and leaves a single entry.
        Assert.Equal("Already Favorite this Template", Add("Trend", 0))
        Assert.Equal("Success", Add("Mine", 1))
        Assert.Equal("Reach Maximum Favorite Templates", Add("Chart", 0))
        Dim data As JToken = List("Gold")
        Assert.Equal({"Trend"}, data("favoritestandard").Values(Of String)())
        Assert.Equal({"Mine"}, data("favoritecustom").Values(Of String)())
    End Sub

    <Fact>
    Public Sub RemovesAFavourite()
        Sql("template_broker", "INSERT INTO tblFavoriteTemplate (sUserId, iBrokerId, sFavoriteCustomTemplateNames, sFavoriteTemplateIds) VALUES (@p0, 98, 'Mine', 'Trend,Chart')", User)
        Assert.Equal("Success", Remove("Trend", 0))
        Assert.Equal("Success", Remove("Mine", 1))
        Dim data As JToken = List("Gold")
        Assert.Equal({"Chart"}, data("favoritestandard").Values(Of String)())
        ' Removing the only custom favourite leaves favoritecustom as JSON null, not an empty
        ' array.
        Assert.Equal(JTokenType.Null, data("favoritecustom").Type)
    End Sub

    <Fact>
    Public Sub Html5RunsTheTemplateJobsForAStoredSessionOnly()
        ' A session id that was never stored is refused before the job runs.
        Assert.Equal("ERROR_AUTHENTICATION_EXPIRED", Html5ReturnValue("someone", "eft_user_norlania", "HTML_NEW_DESIGN_0040", JsonConvert.SerializeObject(New With {.sUserId = User, .iBrokerId = "98", .Package = "Gold"})))
        Sql("html5", "INSERT IGNORE INTO tbl_trans_authentication (user_id, session_web_id) VALUES (@p0, @p1)", "someone", "template-session")
        ' Sends each template command through the session check as "someone" and parses the reply.
        Dim html5 = Function(cmd As String, param As Object) JObject.Parse(Html5ReturnValue("someone", "template-session", cmd, JsonConvert.SerializeObject(param)))
        Assert.Equal("Success", html5("HTML_NEW_DESIGN_0041", New With {.sUserId = User, .iBrokerId = "98", .Template = "Chart", .Type = 0})("msg").ToString())
        Assert.Equal({"Chart"}, html5("HTML_NEW_DESIGN_0040", New With {.sUserId = User, .iBrokerId = "98", .Package = "Gold"})("data")("favoritestandard").Values(Of String)())
        Assert.Equal("Success", html5("HTML_NEW_DESIGN_0042", New With {.sUserId = User, .iBrokerId = "98", .Template = "Chart", .Type = 0})("msg").ToString())
        ' Once the only standard favourite is removed, favoritestandard comes back null.
        Assert.Equal(JTokenType.Null, html5("HTML_NEW_DESIGN_0040", New With {.sUserId = User, .iBrokerId = "98", .Package = "Gold"})("data")("favoritestandard").Type)
    End Sub

    <Fact>
    Public Sub PackageNameSetsTheLevelTemplatesAreLockedBy()
        ' Basic, Silver, Gold and Platinum act as levels 1 to 4. bIsLock is "1" for each template
        ' whose privilege level is at or below that level, so Gold gives 1,1,1,0 because Trade is
        ' level 4.
        Assert.Equal("1,1,1,0", Locks("Gold"))
        Assert.Equal("1,1,1,1", Locks("Platinum"))
        Assert.Equal("1,0,0,0", Locks("Basic"))
    End Sub

    <Fact>
    Public Sub TradingTemplatesNeedTheTradingFeatureSwitchedOn()
        ' With i2Trade set to 'N', the Trade template and the Trading group drop out even at
        ' Platinum.
        Sql("newcustomer", "UPDATE tbl_trans_package_config SET value = 'N' WHERE package_id = 9001 AND name = 'i2Trade'")
        Dim data As JToken = List("Platinum")
        ' Sorting by position in Names makes the comparison independent of row order.
        Assert.Equal({"Trend", "Chart", "กราฟ"}, data("template").Select(Function(t) t("sName").ToString()).OrderBy(Function(n) Array.IndexOf(Names, n)))
        Assert.Equal({"All"}, data("groupTemplate").Select(Function(g) g("name").ToString()))
    End Sub

    <Fact>
    Public Sub FavouriteLimitComesFromThePackageElseTheFeatureConfig()
        ' Both packages allow 1 favourite and the feature default allows 3. With 9001's row, Trend
        ' fits and Chart is refused. Once that row is deleted the default of 3 applies and Chart
        ' fits as the second favourite.
        Sql("newcustomer", "INSERT INTO tbl_trans_package_config (package_id, feature_id, name, value) VALUES (9001, 84, @p0, '1'), (9002, 84, @p0, '1')", LimitName)
        Sql("newcustomer", "INSERT INTO tbl_trans_feature_config (feature_id, name, value) VALUES (84, @p0, '3')", LimitName)
        Assert.Equal("Success", Add("Trend", 0))
        Assert.Equal("Reach Maximum Favorite Templates", Add("Chart", 0))
        Sql("newcustomer", "DELETE FROM tbl_trans_package_config WHERE package_id = 9001 AND feature_id = 84")
        Assert.Equal("Success", Add("Chart", 0))

        ' A Thai broker's user gets the package from the call centre's subscription.
        Sql("callcenter", "INSERT INTO tbl_trans_subscribe (username, service_id, product_id, status_code, start_date, end_date) VALUES (@p0, 9002, 1, 'A', @p1, @p2)", ThaiUser, DateTime.Today.AddDays(-1), DateTime.Today.AddDays(1))
        Assert.Equal("Success", Add("Trend", 0, ThaiUser))
        Assert.Equal("Reach Maximum Favorite Templates", Add("Chart", 0, ThaiUser))
    End Sub

End Class
