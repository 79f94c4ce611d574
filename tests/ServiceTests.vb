Imports System.IO
Imports Newtonsoft.Json.Linq
Imports Xunit

Public Class ServiceTests

    ''' <summary>
    ''' Builds the compact one-line JSON {"method":…,"args":[…]} that ReturnValue is expected to
    ''' answer with; the args keep their JSON types, so 1 and True come out as a number and a
    ''' boolean rather than as strings.
    ''' </summary>
    Private Shared Function StandIn(ByVal method As String, ParamArray args() As Object) As String
        Return New JObject(New JProperty("method", method), New JProperty("args", New JArray(args))).ToString(Newtonsoft.Json.Formatting.None)
    End Function

    ''' <summary>
    ''' Climbs from the test binary's folder to the first ancestor that holds service.sh, then reads
    ''' .run/site/service.log beneath it. If no ancestor has that file, dir reaches Nothing at the
    ''' root and the loop throws.
    ''' </summary>
    Private Shared Function LogText() As String
        Dim dir As New DirectoryInfo(AppDomain.CurrentDomain.BaseDirectory)
        While Not File.Exists(Path.Combine(dir.FullName, "service.sh"))
            dir = dir.Parent
        End While
        Return File.ReadAllText(Path.Combine(dir.FullName, ".run", "site", "service.log"))
    End Function

    <Fact>
    Public Sub EmptyKeyIsRefused()
        Assert.Equal("Key Error", ReturnValue("004", "PTT", key:=""))
    End Sub

    <Fact>
    Public Sub CodesHandTheirParsedArgumentsToTheBusinessLibrary()
        Assert.Equal(StandIn("GetPriceSET", "PTT"), ReturnValue("004", "PTT"))
        Assert.Equal(StandIn("GetCurrentDate"), ReturnValue("200"))
        ' The argument is pipe-separated, and fields left off the end arrive as "", 0 and False,
        ' as the next assertion shows for "u1|p1|x".
        Assert.Equal(StandIn("GetUserPermission", "u1", "p1", "x", "y", "z", 1, True), ReturnValue("101", "u1|p1|x|y|z|1|true"))
        Assert.Equal(StandIn("GetUserPermission", "u1", "p1", "x", "", "", 0, False), ReturnValue("101", "u1|p1|x"))
    End Sub

    <Fact>
    Public Sub UnknownCodeAnswersEmpty()
        Assert.Equal("", ReturnValue("NO_SUCH_CODE", "x"))
    End Sub

    <Fact>
    Public Sub CachedCodeAnswersFromCacheWithinItsTime()
        ' A random eight-character suffix keeps the index from matching anything already cached or
        ' logged by earlier runs.
        Dim index As String = "IDX" & Guid.NewGuid().ToString("N").Substring(0, 8)
        Dim expected As String = StandIn("GetIndexValue", index)
        Assert.Equal(expected, ReturnValue("102", index))
        Assert.Equal(expected, ReturnValue("102", index))
        ' Splitting the log on the expected text gives one more piece than there are occurrences,
        ' so Length - 1 counts the calls. A count of 1 means the second request was answered from
        ' the cache.
        Dim calls As Integer = LogText().Split({expected}, StringSplitOptions.None).Length - 1
        Assert.Equal(1, calls)
    End Sub

    <Fact>
    Public Sub HashCodePassesItsAnswerThroughCompressData()
        ' The trailing '#' wraps the plain "004" answer in a CompressData call with "test-key" as
        ' the second argument.
        Assert.Equal(StandIn("CompressData", StandIn("GetPriceSET", "PTT"), "test-key"), ReturnValue("004#", "PTT"))
    End Sub

    <Fact>
    Public Sub DashboardChartSendsPayloadOnceBeforeTradingDayFlag()
        ' Fields(26) declares 27 elements, indexed 0 to 26.
        Dim fields(26) As String
        For i As Integer = 0 To 26
            fields(i) = ""
        Next
        fields(0) = "PTT" : fields(1) = "2026-01-05" : fields(2) = "2026-01-05" : fields(6) = "2" : fields(7) = "0"
        For i As Integer = 8 To 14
            fields(i) = "True"
        Next
        fields(26) = "dashboard"
        Dim answer As String = ReturnValue("007", String.Join("|", fields))
        ' The answer is the payload, then '#', then the trading-day flag. The flag is True on
        ' weekdays, so on a Saturday the second part is "False".
        Dim parts() As String = answer.Split("#"c)
        Assert.Equal(2, parts.Length)
        Assert.StartsWith("{""method"":""GetGraphNormalData_ImproveCache"",""args"":[""PTT"",", parts(0))
        Dim today As DayOfWeek = DateTime.Today.DayOfWeek
        Assert.Equal((today <> DayOfWeek.Saturday AndAlso today <> DayOfWeek.Sunday).ToString(), parts(1))

        ' The 27th field is either "dashboard" or the market-graph flag.
        fields(26) = "true"
        ' With "true" in field 26 the answer is a single JSON object with no '#', and the flag
        ' arrives as a boolean in args(28).
        Assert.True(CBool(JObject.Parse(ReturnValue("007", String.Join("|", fields)))("args")(28)))
    End Sub

    <Fact>
    Public Sub Html5AnswersOnlyWithAStoredSession()
        ' INSERT IGNORE lets the row survive from an earlier run. The next line asks as "User1"
        ' while the row holds "user1", so the check matches the user id across letter case.
        Sql("html5", "INSERT IGNORE INTO tbl_trans_authentication (user_id, session_web_id) VALUES (@p0, @p1)", "user1", "session1")
        Assert.Equal(StandIn("GetPriceSET", "PTT"), Html5ReturnValue("User1", "session1", "004", "PTT"))
        Assert.Equal("ERROR_AUTHENTICATION_EXPIRED", Html5ReturnValue("user1", "other-session", "004", "PTT"))
    End Sub

    <Fact>
    Public Sub Html5CodesThatSkipTheCheckAnswerWithoutASession()
        ' Neither "nobody" nor "none" is stored, yet this code still answers.
        Assert.Equal(StandIn("GetTradeJson", "PTT"), Html5ReturnValue("nobody", "none", "HTML_NEW_DESIGN_0037", "PTT"))
    End Sub

End Class
