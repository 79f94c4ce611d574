Imports System.Text
Imports System.Web
Imports Newtonsoft.Json
Imports OnlineAsset.Libraries.Database

''' <summary>
''' Answers the market screen's JSON request by building up to three independent sections in one
''' call, over three MySQL connections. RequestCommand.GetMarketData parses a GetMarketDataParam and
''' fills three sections: index or stock summaries with intraday close and volume series, NVDR net
''' buy and sell leaders with a percent-compare volume ranking, and a four-level TFEX tree with
''' statuses, default contracts and rolled-up totals. Each section is stored in the MarketData_items
''' inside a GetDataForMarketResult, and that envelope is serialized even after an exception in the
''' Try. BizDLL supplies settings, symbol typing, titles, row date formatting and logging, and each
''' executed query is appended to one debug log that is written at the end.
''' </summary>
Public Class Market
    ''' <summary>
    ''' Holds the business helper that supplies connection settings, symbol lookup and logging for
    ''' the market request.
    ''' </summary>
    Public Class RequestCommand
        ''' <summary>
        ''' Needed before any work starts. GetMarketData reads the two chart period settings from
        ''' this helper before its Try block, so a Nothing helper makes the call throw to its caller
        ''' instead of returning a JSON error. Inside the Try the helper supplies the three server
        ''' addresses, the database names and the credentials. It also resolves symbol types and
        ''' titles, formats date columns of rows, writes the per-query SQL log and the final debug
        ''' log, and receives any caught exception.
        ''' </summary>
        Public _biz As BizDLL = Nothing
        ''' <summary>
        ''' Only stores the helper. No connection is opened and nothing is checked here. Connections
        ''' are created inside each GetMarketData call from the helper's fields as they are at that
        ''' moment, so one instance can serve repeated calls and picks up settings changed between
        ''' them.
        ''' </summary>
        Public Sub New(biz As BizDLL)
            _biz = biz
        End Sub
        ''' <summary>
        ''' Must be set by the caller before GetMarketData. It formats the request stamps and the
        ''' SQL date bounds.
        ''' </summary>
        Public oGlobalCulture As System.Globalization.CultureInfo
        ''' <summary>
        ''' Takes the request as JSON and returns the result as JSON. Every failure is caught and
        ''' reported in msg rather than thrown. Three sections are built independently: index charts
        ''' (pullhtml01), NVDR and volume ranking (pullhtml02), and the derivatives tree
        ''' (pullhtml03).
        ''' </summary>
        Public Function GetMarketData(ByVal strParam As String) As String
            ' Created before the Try so that the Catch can still record the message and status,
            ' and so that the envelope is serialized on every path that reaches the end.
            ' start_timestamp is taken first, so the reported duration covers parameter parsing,
            ' the three sections and the closing of the connections.
            Dim result As New GetDataForMarketResult()

            ' With oGlobalCulture left Nothing, formatting falls back to the current culture.
            result.start_timestamp = Now.ToString("yyyy-MM-dd HH:mm:ss", oGlobalCulture)

            Dim oParam As New GetMarketDataParam()

            Dim jsonResult As String = ""
            Dim getDataSymbol As String = ""
            Dim getChgSymbol As String = ""
            Dim getDataStartDateParam As String = ""
            Dim getPcmpr As String = ""
            Dim getAvgval5 As String = ""
            Dim getBuyVol As String = ""
            Dim getSellVol As String = ""
            Dim getPchg As String = ""
            Dim strSql As String = ""
            ' Set per item by the helper. Only the ten SET-side types listed in the Select below
            ' produce chart data. Any other result, including SymbolUnknown, adds nothing to
            ' chart_data for that item and puts the symbol error into msg.
            Dim getDataSymbolType As BizDLL.SymbolTypes = BizDLL.SymbolTypes.SymbolUnknown
            ' Chosen by the trading-date loop and shared by every charted symbol, because the loop
            ' returns at once when this is already non-empty. It is yyyy-MM-dd text that is
            ' concatenated into SQL bounds and parsed with CDate. When no source row gives a date
            ' it stays empty, and the daily queries then compare against an empty bound. The
            ' summary's CDate on it then throws, and the request ends in the Catch.
            Dim strLastTradingDate As String = ""
            Dim dblClose As Double = 0
            Dim strDataTime As String = ""
            Dim strLatestTime As String = ""
            Dim dblPrevall As Double = 0
            ' Working list of the current symbol's close points, in the order they are emitted:
            ' pre-open, morning, break, then afternoon. It is cleared per symbol and copied into
            ' that symbol's close_records. The dictionary beside it, keyed by timestamp text,
            ' stops a second point at a time already taken. Break markers that must share a
            ' timestamp with a real point are appended to this list alone.
            Dim getDataClosePrice5M As New List(Of Data_Chart.GetChartDataForMarketSetRecordClose)
            Dim getDataVol5M As New List(Of Data_Chart.GetChartDataForMarketSetRecordVol)
            ' One guard shared by both break-fill loops. Each loop sets it False when its next
            ' step reaches the break end, so it must be True again before the next loop can add
            ' anything. It is reset per symbol, and again between the close pass and the volume
            ' pass.
            Dim continueBreak As Boolean = True
            Dim strBreakEnd As String = ""
            Dim strSymbolTitle As String = ""
            ' Keys are compared as exact text, so two points collide only when their strings are
            ' identical. A bucket stamped 10:35:07 and a generated point at 10:35:00 are different
            ' keys and both stay in the list. A bucket stamped 10:35:00 would lose to an earlier
            ' point with that text.
            Dim getDataClosePrice5MDic As New Dictionary(Of String, Data_Chart.GetChartDataForMarketSetRecordClose)
            Dim getDataVol5MDic As New Dictionary(Of String, Data_Chart.GetChartDataForMarketSetRecordVol)

            Dim arrTitle() As String = Nothing
            Dim decVol As Decimal = 0
            Dim strShare As String = ""
            Dim dblHigh As Double = 0
            Dim dblLow As Double = 0
            Dim dblOpen As Double = 0
            Dim dblLast As Double = 0
            Dim getindextable As String = ""
            ' Chart bucket widths in minutes: 3 for close and 4 for volume, unless the helper's
            ' period settings are numeric. They are copied into every charted symbol as
            ' close_period and vol_period with a matching name. They also serve as the divisor of
            ' the minute in the bucket SQL and as the step of the two break-fill loops.
            Dim closePeriod As Integer = 3
            Dim volPeriod As Integer = 4
            Dim intSymbolTypeId As Integer = 0
            Dim no_chg_number As Integer = 0
            Dim up_number As Integer = 0
            Dim down_number As Integer = 0
            Dim decAccVal As Decimal = 0
            Dim decAccVol As Decimal = 0
            Dim dblChg As Double = 0
            Dim dblPChg As Double = 0
            Dim arrSymbolList() As String = Nothing
            Dim getMarketStatus As List(Of Data_Chart.GetChartDataForMarketSetMarketStatus) = Nothing
            Dim getStatusSC As String = ""
            Dim getStatusDescription As String = ""
            Dim dicMarketStatus As Dictionary(Of String, String) = Nothing
            ' Session flags decided by the trading-date loop. getDataThroughBreak asks for -1 gap
            ' points between 12:30:00 and 14:29:59, and getDataAfternoon asks for the 14:30:00 to
            ' 17:30:00 queries. Both stay False when the live path finds the session still in its
            ' morning, so only morning points are drawn then. Like the trading date they are
            ' request-wide and apply to every symbol charted after they are set.
            Dim getDataThroughBreak As Boolean = False
            Dim getDataAfternoon As Boolean = False
            ' Only ever set to True, when SC has any 'O' row, and never cleared. After the first
            ' charted symbol the answer therefore holds for the rest of the request. While it is
            ' False the morning, break and afternoon series are skipped and a chart keeps only its
            ' pre-open points.
            Dim getOpenToday As Boolean = False
            ' Tells a break fill whether the query just before it returned any row. It is cleared
            ' per symbol and again before the volume pass, because the close gap and the volume
            ' gap are decided separately from their own morning queries.
            Dim getMorningData As Boolean = False
            ' The cache key is built from this method's signature plus a fixed suffix, so all
            ' instances and requests share one cached status list.
            Dim marketMaster As String = System.Reflection.MethodBase.GetCurrentMethod().ToString().Trim().ToLower() & ("_master_market_status").Trim().ToLower()
            ' Seconds for the absolute expiry of the cached status list. With AddSeconds, 14400
            ' seconds places the expiry four hours after insertion, and nothing renews it while it
            ' is being read.
            Dim masterExpireTimeout As Double = 14400
            Dim getChart As Boolean = False
            Dim arrSymbolItem() As String = Nothing
            Dim intSecnum As Integer = 0
            ' Today as yyyy-MM-dd text. CDate parses it back as midnight, so comparing a stored
            ' date against it asks whether that date falls on today or later, whatever its time of
            ' day.
            Dim checkToday As String = Now.ToString("yyyy-MM-dd", oGlobalCulture)
            Dim getAdhocData As Boolean = False
            ' Raw period settings from the helper. They may be Nothing, blank or non-numeric. The
            ' chart block turns numeric ones into whole minutes and otherwise leaves the default
            ' periods in place.
            Dim getDataTextIndex As String = _biz.strMarketGraphIndexPeriod
            Dim getDataTextVolume As String = _biz.strMarketGraphVolumePeriod
            ' Fixed lunch-break bounds as clock text. They are joined to the trading date for the
            ' gap points and are returned as the four break timestamps of every charted symbol,
            ' even when no gap was drawn.
            Dim breakStartTime As String = "12:30:00"
            Dim breakEndTime As String = "14:29:59"
            Dim strOpenTime As String = ""

            ' The NVDR leaders are created up front, so each is returned as an object even when
            ' its query finds no row. The percent-compare list is also made here, so it is
            ' returned empty rather than Nothing when no share qualifies.
            Dim rankBuy As New Data_Ranking.GetMarketNvdrRankingSymbol
            Dim rankSell As New Data_Ranking.GetMarketNvdrRankingSymbol
            Dim rankPcmpr As New List(Of Data_Ranking.GetMarketPcmprRankingSymbol)

            ' Holds the rounded closeprice_before of the NVDR row being read. That row's change
            ' and percent change are measured against it, not against last.
            Dim dblClosePriceBefore As Double = 0

            ' SQL fragments for the percent-compare WHERE clause. Each starts empty, so an absent
            ' or non-numeric filter adds nothing. Each is built only from a value that passed
            ' IsNumeric and was converted to Decimal, so only operator text from the fixed list
            ' and a number are placed into the SQL.
            Dim condForPcmpr As String = ""
            Dim condForAvgval5 As String = ""
            Dim condForBuyvol As String = ""
            Dim condForSellvol As String = ""
            Dim condForChg As String = ""

            ' Copied from excludeDW, whose parameter default is True. It decides which of the two
            ' percent-compare queries is built.
            Dim getExcludeDW As Boolean = False

            ' Maps an instrument class id, read as productid from sc_3i, to that class's current
            ' market status code. It is the first of the two lookups that give each TFEX tree node
            ' its status.
            Dim dicRefMarketStatus3I As New Dictionary(Of String, String)
            ' Status codes and descriptions from ref_3i, in code order. The list itself is
            ' returned as tfex_data.market_status, and a description dictionary is built from it.
            Dim marketStatus3i As List(Of Data_TFEXList.GetMarketDataTfexListMarketStatus) = Nothing
            Dim dicMarketStatus3I As New Dictionary(Of String, String)

            Dim getInstrumentClassId As String = ""

            ' Level-two nodes keyed by instrument group type. The dictionary is created when the
            ' first group row is read, so it stays Nothing when the group table returns no row.
            Dim dicTFEXInstrumentclassGroup As Dictionary(Of String, Data_TFEXList.GetMarketDataTfexListSymbolItem) = Nothing

            Dim isSpecial As Boolean = False
            Dim getRefStatusCode As String = ""
            Dim hasRefMarketStatus As Boolean = False

            ' Default contract objects keyed by symbol, shared across all groups so that each
            ' price row can find the object it should fill. The first object added for a symbol is
            ' the one that receives its prices.
            Dim dicTFEXDefaultSymbol As New Dictionary(Of String, Data_TFEXList.GetMarketDataTfexListDefaultSymbol)
            Dim getTfexStatus As String = ""
            Dim getCeiling As String = CStr(0)
            Dim getFloor As String = CStr(0)

            ' WHERE fragment that limits open interest to the newest stored day. It is computed
            ' once per request and stays empty when oi_37 yields no parsable timestamp.
            Dim strOpenInterestCond As String = ""

            ' Flat lookup from an instrument class id or a sub-group id to its tree node, across
            ' every group. Open interest, deals and volume are written into the tree through it
            ' before the totals roll up.
            Dim dicRefTFEXSymbol As New Dictionary(Of String, Data_TFEXList.GetMarketDataTfexListSymbolItem)

            ' Collects the quoted id list for the open interest and deal queries from the flat
            ' lookup's keys.
            Dim sbInstrumentclassIdList As New System.Text.StringBuilder()
            Dim instrumentclassIdList As String = ""

            ' Start stamps for the SQL log. Each query resets one just before it runs, so every
            ' log entry carries its own start time. The symbol variant is used by queries nested
            ' inside the group-type row loop, so the outer query's stamp is kept for its own log
            ' entry.
            Dim strSqlStartTime As String = ""
            Dim strSymbolSqlStartTime As String = ""

            ' Collects the method name, the screen name and one SQL_Log entry per query that
            ' returned, then the total duration. It is written once, after the Try, so a failed
            ' request still logs the queries that ran before the failure.
            Dim debugstring As New System.Text.StringBuilder()
            ' Start of the logged duration. Milliseconds are kept, so the logged figure is finer
            ' than the envelope's whole-second duration.
            Dim strDebugTime As String = Now.ToString("yyyy-MM-dd HH:mm:ss.fff", oGlobalCulture)

            debugstring.Append("Method: " & System.Reflection.MethodBase.GetCurrentMethod().Name)
            debugstring.AppendLine()
            debugstring.Append("Screen: Market")
            debugstring.AppendLine()

            ' The summary being built for the current charted symbol. A new object is made per
            ' symbol, so no field of one symbol's summary carries over to the next.
            Dim dataSymbol As Data_Chart.GetChartDataForMarketSetDataSymbol
            ' The five pre-open clock times are put into this array again for each charted symbol
            ' that asked for a chart.
            Dim arrPreOpenTime() As String

            Try
                ' A body of "null" yields Nothing, so the next line throws and the request ends in
                ' the Catch.
                oParam = JsonConvert.DeserializeObject(Of GetMarketDataParam)(strParam)

                ' Copies each request field to a local. The string fields may be Nothing when the
                ' JSON sets them to null. The blocks below turn Nothing into empty text before
                ' trimming. For the operator, VB compares Nothing as an empty string, so it falls
                ' back to ">=".
                getDataSymbol = oParam.symbol
                getChgSymbol = oParam.pchg_symbol
                getDataStartDateParam = oParam.strdate
                getPcmpr = oParam.pcmpr
                getAvgval5 = oParam.avgval5
                getBuyVol = oParam.pbuy_vol
                getSellVol = oParam.psell_vol
                getPchg = oParam.pchg
                ' The parameter class defaults this to True, so the share-type exclusion applies
                ' unless the request turns it off.
                getExcludeDW = oParam.excludeDW
                ' Starts as the login flag, but the trading-date loop may force it to True. It
                ' decides whether index figures come from the live index tables or from the stored
                ' daily tables. It also decides whether the latest timestamp comes from the index
                ' table and whether TFEX open interest, deals and volume are loaded.
                getAdhocData = oParam.islogin

                '###################################################
                If (oParam.pullhtml01) Then
                    ' The period settings are turned into trimmed text, so a missing setting
                    ' behaves like a blank one and keeps its default.
                    If (getDataTextIndex Is Nothing) Then
                        getDataTextIndex = ""
                    End If
                    If (getDataTextVolume Is Nothing) Then
                        getDataTextVolume = ""
                    End If

                    getDataTextIndex = getDataTextIndex.Trim()
                    getDataTextVolume = getDataTextVolume.Trim()
                    ' A numeric setting replaces the default period of 3 minutes for close and 4
                    ' for volume. Conversion to Integer rounds a fractional value. The period must
                    ' be positive because the break-fill loops advance by it.
                    If (getDataTextIndex <> "") Then
                        If (IsNumeric(getDataTextIndex)) Then
                            ' Visual Basic's conversion rounds a half to the even integer. A
                            ' setting of 4.5 gives a period of 4 and 5.5 gives 6, while 4.4 gives
                            ' 4.
                            getDataTextIndex = CType(getDataTextIndex, Integer)
                            closePeriod = CType(getDataTextIndex, Integer)
                        End If
                    End If
                    If (getDataTextVolume <> "") Then
                        If (IsNumeric(getDataTextVolume)) Then
                            getDataTextVolume = CType(getDataTextVolume, Integer)
                            volPeriod = CType(getDataTextVolume, Integer)
                        End If
                    End If
                    ' A missing or blank symbol list becomes SET, so the chart section has at
                    ' least one item to look up.
                    If (getDataSymbol Is Nothing OrElse getDataSymbol.Trim() = "") Then
                        getDataSymbol = "SET"
                    End If
                    ' Defaults to SET and uppercases the whole list, so symbol types are looked up
                    ' in one case. A blank item between separators is skipped below.
                    getDataSymbol = getDataSymbol.Trim().ToUpper()
                End If

                'conditions for ranking
                If (oParam.pullhtml02) Then
                    ' Only these six operators may reach the SQL text. Anything else, including
                    ' Nothing, becomes ">=".
                    If (getChgSymbol <> "=" AndAlso getChgSymbol <> "<>" AndAlso getChgSymbol <> "<" AndAlso getChgSymbol <> ">" AndAlso getChgSymbol <> "<=" AndAlso getChgSymbol <> ">=") Then
                        getChgSymbol = ">="
                    End If

                    ' strdate is only normalised here. Later it is tested for emptiness alone, so
                    ' any non-empty value suppresses the percent-compare query, whether IsDate
                    ' accepts it or not. Its date value never reaches a query.
                    If (getDataStartDateParam Is Nothing) Then
                        getDataStartDateParam = ""
                    End If
                    getDataStartDateParam = getDataStartDateParam.Trim()
                    If (getDataStartDateParam <> "") Then
                        If (IsDate(getDataStartDateParam)) Then
                            ' A value that IsDate accepts is rewritten as yyyy-MM-dd. Text it
                            ' rejects is kept as given and still counts as non-empty.
                            getDataStartDateParam = CType(getDataStartDateParam, Date).ToString("yyyy-MM-dd")
                        End If
                    End If

                    ' Each ranking filter is handled the same way: Nothing becomes empty text, the
                    ' value is trimmed, and only then is it tested with IsNumeric.
                    If (getPcmpr Is Nothing) Then
                        getPcmpr = ""
                    End If
                    getPcmpr = getPcmpr.Trim()
                    If (getPcmpr <> "") Then
                        If (IsNumeric(getPcmpr)) Then
                            ' Each filter is added only when the value is numeric. A blank or
                            ' non-numeric value leaves that filter out instead of failing.
                            condForPcmpr = " and l.comp_vol>=" & CType(getPcmpr, Decimal)
                        End If
                    End If
                    If (getAvgval5 Is Nothing) Then
                        getAvgval5 = ""
                    End If
                    getAvgval5 = getAvgval5.Trim()
                    If (getAvgval5 <> "") Then
                        If (IsNumeric(getAvgval5)) Then
                            ' The parameter default 10000 gives the fragment " and
                            ' l.avgval5>=10000", which keeps only rows whose avgval5 reaches that
                            ' figure. A request that sends an empty avgval5 drops this filter
                            ' entirely.
                            condForAvgval5 = " and l.avgval5>=" & CType(getAvgval5, Decimal)
                        End If
                    End If
                    If (getBuyVol Is Nothing) Then
                        getBuyVol = ""
                    End If
                    getBuyVol = getBuyVol.Trim()
                    If (getBuyVol <> "") Then
                        If (IsNumeric(getBuyVol)) Then
                            ' Buy share of the day's volume, in percent to two decimals. Example:
                            ' accbuyvol 6000 of accvolume 10000 gives 60.00, so pbuy_vol "55"
                            ' keeps the row.
                            condForBuyvol = " and round(l.accbuyvol/l.accvolume*100,2)>=" & CType(getBuyVol, Decimal)
                        End If
                    End If
                    If (getSellVol Is Nothing) Then
                        getSellVol = ""
                    End If
                    getSellVol = getSellVol.Trim()
                    If (getSellVol <> "") Then
                        If (IsNumeric(getSellVol)) Then
                            ' Mirror of the buy filter, on accsellvol. Example: accsellvol 3000 of
                            ' accvolume 10000 gives 30.00, so psell_vol "40" drops the row and
                            ' "25" keeps it. The accvolume conditions in the query exclude rows
                            ' with zero volume.
                            condForSellvol = " and round(l.accsellvol/l.accvolume*100,2)>=" & CType(getSellVol, Decimal)
                        End If
                    End If
                    If (getPchg Is Nothing) Then
                        getPchg = ""
                    End If
                    getPchg = getPchg.Trim()
                    If (getPchg <> "") Then
                        If (IsNumeric(getPchg)) Then
                            ' Percent change against the prior close. Example: chg 0.50 on
                            ' priorcloseprice 10.00 gives 5.00, which passes pchg "3" with ">=".
                            condForChg = " and round(l.chg*100/l.priorcloseprice,2)" & getChgSymbol & "" & CType(getPchg, Decimal)
                        End If
                    End If
                End If

                ' All three connections are opened for every call, even when a section is off.
                ' They are disposed in reverse order on every exit.
                Using connPRS As New MySQLConnector(_biz.strUsername, _biz.strPassword, _biz.strDB_PRS_IP)
                    ' Futures data has its own server. This connection is also passed to the
                    ' helper for symbol typing and titles, so it is needed even for a chart-only
                    ' request.
                    Using connTfex As New MySQLConnector(_biz.strUsername, _biz.strPassword, _biz.strDB_TFEX_IP)
                        ' The third connection is used only by the stored daily breadth query,
                        ' which runs for indices when the request is not in adhoc mode.
                        Using connPsims As New MySQLConnector(_biz.strUsername, _biz.strPassword, _biz.strDB_PSIMS_IP)

                            ' data is created before any section runs. A request with all three
                            ' sections turned off therefore still returns an empty data object
                            ' rather than Nothing.
                            If (result.data Is Nothing) Then
                                result.data = New MarketData_items
                            End If

                            'pull chart data (for all index symbol ex.SET,SET50,SET100)
                            If (oParam.pullhtml01 AndAlso getDataSymbol <> "") Then
                                getDataSymbol = getDataSymbol.Trim()
                                ' Both ':' and ';' work as item separators, because colons are
                                ' turned into semicolons before the split.
                                getDataSymbol = getDataSymbol.Replace(":", ";")
                                ' The symbol list uses ':' or ';' between items and ',' inside an
                                ' item. Example: "SET,True:SET50,False" gives SET with a chart and
                                ' SET50 without. An item without a comma is a bare symbol with no
                                ' chart. The flag counts as on for "1", "Y" or "TRUE" in any case.
                                arrSymbolList = Split(getDataSymbol, ";", -1, CompareMethod.Text)
                                ' Items are processed in request order, and chart_data.symbols
                                ' keeps that order. getDataSymbol is reused as the loop's current
                                ' item, and the TFEX section later overwrites it with group and
                                ' type names.
                                For idxSymbol As Integer = 0 To UBound(arrSymbolList)
                                    getDataSymbol = arrSymbolList(idxSymbol).Trim()
                                    If (getDataSymbol <> "") Then
                                        ' Per-item state is cleared, so an item without a comma
                                        ' cannot inherit the previous item's parts or chart flag.
                                        arrSymbolItem = Nothing
                                        getChart = False
                                        strDataTime = ""
                                        If (InStr(getDataSymbol, ",", CompareMethod.Text) > 0) Then
                                            arrSymbolItem = Split(getDataSymbol, ",", -1, CompareMethod.Text)
                                        End If
                                        If (arrSymbolItem IsNot Nothing) Then
                                            If (arrSymbolItem.Length >= 1) Then
                                                ' The first part is the symbol. Parts after the flag
                                                ' are ignored, so "SET50,Y,extra" still charts
                                                ' SET50.
                                                getDataSymbol = arrSymbolItem(0).Trim().ToUpper()
                                            End If
                                            If (arrSymbolItem.Length >= 2) Then
                                                ' Any other flag text leaves the chart off. This
                                                ' includes an empty flag, as in "SET,", and words
                                                ' such as "yes".
                                                If (arrSymbolItem(1).Trim().ToUpper() = "1" OrElse arrSymbolItem(1).Trim().ToUpper() = "Y" OrElse arrSymbolItem(1).Trim().ToUpper() = "TRUE") Then
                                                    getChart = True
                                                End If
                                            End If
                                        End If
                                        ' strShare keeps the symbol text for the daily and stock
                                        ' queries and for the returned symbol field. getDataSymbol
                                        ' feeds the title lookup, the breadth table choice and the
                                        ' chart queries.
                                        strShare = getDataSymbol
                                        ' Type resolution is delegated to the helper, which
                                        ' receives both the price connection and the futures
                                        ' connection.
                                        getDataSymbolType = _biz.GetSymbolTypeNew(getDataSymbol, connPRS, connTfex)
                                        Select Case getDataSymbolType
                                            ' The ten charted types share one path: open check,
                                            ' trading date, status, totals, previous close, title,
                                            ' summary, then the optional chart series.
                                            Case BizDLL.SymbolTypes.SymbolSET, BizDLL.SymbolTypes.SymbolSETIndex, BizDLL.SymbolTypes.SymbolSET50Index, BizDLL.SymbolTypes.SymbolSET100Index, BizDLL.SymbolTypes.SymbolMAIIndex, BizDLL.SymbolTypes.SymbolSETHDIndex, BizDLL.SymbolTypes.SymbolsSETIndex, BizDLL.SymbolTypes.SymbolSETCLMVIndex, BizDLL.SymbolTypes.SymbolSETTHSIIndex, BizDLL.SymbolTypes.SymbolSETWBIndex
                                                dataSymbol = New Data_Chart.GetChartDataForMarketSetDataSymbol
                                                ' The chart lists, the break flag, the two periods,
                                                ' prices, totals, change and breadth counts are reset
                                                ' per symbol, so a symbol whose queries return no row
                                                ' reports zero. strLastTradingDate, getOpenToday and
                                                ' the session flags are declared for the whole
                                                ' request.
                                                dblPrevall = 0
                                                dblOpen = 0
                                                dblHigh = 0
                                                dblLow = 0
                                                dblLast = 0
                                                decAccVal = 0
                                                decAccVol = 0
                                                dblChg = 0
                                                dblPChg = 0
                                                no_chg_number = 0
                                                up_number = 0
                                                down_number = 0
                                                getDataClosePrice5MDic.Clear()
                                                getDataClosePrice5M.Clear()
                                                getDataVol5MDic.Clear()
                                                getDataVol5M.Clear()
                                                continueBreak = True
                                                dataSymbol.close_period = closePeriod
                                                ' Example: closePeriod 5 gives close_period_name "5
                                                ' minute", and volPeriod 4 gives "4 minute".
                                                dataSymbol.close_period_name = closePeriod & " minute"
                                                dataSymbol.vol_period = volPeriod
                                                dataSymbol.vol_period_name = volPeriod & " minute"

                                                'check market opened today
                                                strSql = "select SysCtrlCode, TimeStamp "
                                                strSql &= "from SC "
                                                strSql &= "where SysCtrlCode='O' "
                                                strSql &= "order by TimeStamp asc "
                                                strSql &= "limit 1;"
                                                strSql = strSql.Trim()
                                                strSqlStartTime = ""
                                                strSqlStartTime = Now.ToString("yyyy-MM-dd HH:mm:ss.fff", oGlobalCulture)
                                                ' Each DataTable is disposed when its Using block
                                                ' ends. Its rows are copied into plain variables
                                                ' inside the block, so nothing refers to the table
                                                ' afterwards.
                                                Using dtOpenToday As DataTable = connPRS.ExecuteToDataTable(_biz.strDB_PRS_NAME, strSql)
                                                    If (dtOpenToday IsNot Nothing AndAlso dtOpenToday.Rows.Count > 0) Then
                                                        For Each drOpenToday As DataRow In dtOpenToday.Rows
                                                            ' Set inside the row loop, so one row is enough.
                                                            ' Nothing in the method clears it again.
                                                            getOpenToday = True
                                                        Next
                                                    End If
                                                End Using
                                                ' Each query is logged through the helper with its
                                                ' start stamp, database name and SQL text once it
                                                ' has returned, whether or not it produced rows.
                                                debugstring.Append(_biz.SQL_Log(strSqlStartTime, _biz.strDB_PRS_NAME, strSql))
                                                debugstring.AppendLine()

                                                'find last trading date
                                                Do
                                                    If (strLastTradingDate <> "") Then
                                                        Exit Do
                                                    End If
                                                    ' Adhoc path. The earliest of the 'S', 'P' and 'O'
                                                    ' rows shows whether today's session has any status
                                                    ' yet.
                                                    If (getAdhocData) Then
                                                        strSql = "select SysCtrlCode, TimeStamp "
                                                        strSql &= "from SC "
                                                        strSql &= "where SysCtrlCode in('S', 'P', 'O') "
                                                        strSql &= "order by TimeStamp asc "
                                                        strSql &= "limit 1;"
                                                        strSql = strSql.Trim()
                                                        strSqlStartTime = ""
                                                        strSqlStartTime = Now.ToString("yyyy-MM-dd HH:mm:ss.fff", oGlobalCulture)
                                                        Using dtFirstStatus As DataTable = connPRS.ExecuteToDataTable(_biz.strDB_PRS_NAME, strSql)
                                                            If (dtFirstStatus IsNot Nothing AndAlso dtFirstStatus.Rows.Count > 0) Then
                                                                For Each drFirstStatus As DataRow In dtFirstStatus.Rows
                                                                    ' With limit 1 there is at most one row, so
                                                                    ' strDataTime ends as that row's text, reduced to a
                                                                    ' date when it parses, or stays empty.
                                                                    strDataTime = _biz.GetDtDbFormat(drFirstStatus, "TimeStamp")
                                                                    If (strDataTime <> "" AndAlso IsDate(strDataTime)) Then
                                                                        strDataTime = CDate(strDataTime).ToString("yyyy-MM-dd")
                                                                    End If
                                                                Next
                                                            End If
                                                        End Using
                                                        debugstring.Append(_biz.SQL_Log(strSqlStartTime, _biz.strDB_PRS_NAME, strSql))
                                                        debugstring.AppendLine()
                                                        ' Only a first status dated today or later counts as
                                                        ' a live session. Otherwise the latest stored day is
                                                        ' used as a full day.
                                                        If (strDataTime <> "" AndAlso IsDate(strDataTime) AndAlso CDate(strDataTime) >= CDate(checkToday)) Then
                                                            ' The break scan runs only while the flag is still
                                                            ' False. Once a pass has set it, later passes keep
                                                            ' it.
                                                            If (Not getDataThroughBreak) Then
                                                                strSql = "select SysCtrlCode, TimeStamp "
                                                                strSql &= "from SC "
                                                                ' Both 'I' and 'O' rows are read newest first, so
                                                                ' the most recent event decides which case applies.
                                                                strSql &= "where SysCtrlCode='I' or SysCtrlCode='O' "
                                                                strSql &= "order by TimeStamp desc;"
                                                                strSql = strSql.Trim()
                                                                strSqlStartTime = ""
                                                                strSqlStartTime = Now.ToString("yyyy-MM-dd HH:mm:ss.fff", oGlobalCulture)
                                                                Using dtBreakStatus As DataTable = connPRS.ExecuteToDataTable(_biz.strDB_PRS_NAME, strSql)
                                                                    If (dtBreakStatus IsNot Nothing AndAlso dtBreakStatus.Rows.Count > 0) Then
                                                                        ' Rows come newest first. An 'I' row seen before any
                                                                        ' qualifying 'O' row marks that the session has
                                                                        ' passed the break. An 'O' row at or before 13:00
                                                                        ' does not stop the scan, so older rows are still
                                                                        ' checked.
                                                                        For Each drBreakStatus As DataRow In dtBreakStatus.Rows
                                                                            ' Codes are compared trimmed and uppercased, so
                                                                            ' padding or lower case in the stored code still
                                                                            ' matches.
                                                                            Dim strSysCtrlCode As String = drBreakStatus("SysCtrlCode").ToString().Trim().ToUpper()
                                                                            If (strSysCtrlCode = "I") Then
                                                                                getDataThroughBreak = True
                                                                                Exit For
                                                                            End If
                                                                            If (strSysCtrlCode = "O") Then
                                                                                ' Only an 'O' row whose stamp parses as a date is
                                                                                ' tested. Otherwise the scan moves on to the next
                                                                                ' older row.
                                                                                strOpenTime = _biz.GetDtDbFormat(drBreakStatus, "TimeStamp")
                                                                                If (strOpenTime <> "" AndAlso IsDate(strOpenTime)) Then
                                                                                    strOpenTime = CDate(strOpenTime).ToString("HH:mm:ss")
                                                                                    ' Both sides are time-only values on the same base
                                                                                    ' date, so this compares clock times. An opening
                                                                                    ' after 13:00 means the morning session is over, so
                                                                                    ' the break gap and afternoon data are both wanted.
                                                                                    If (CDate(strOpenTime) > CDate("13:00:00")) Then
                                                                                        ' Example: an 'O' row at 14:30:05 is after 13:00:00,
                                                                                        ' so both flags are set and the scan stops. One at
                                                                                        ' 09:55:00 is not, and older rows are still read.
                                                                                        getDataThroughBreak = True
                                                                                        getDataAfternoon = True
                                                                                        Exit For
                                                                                    End If
                                                                                End If
                                                                            End If
                                                                        Next
                                                                    End If
                                                                End Using
                                                                debugstring.Append(_biz.SQL_Log(strSqlStartTime, _biz.strDB_PRS_NAME, strSql))
                                                                debugstring.AppendLine()
                                                            End If
                                                        Else
                                                            ' Adhoc path with no status dated today. The latest
                                                            ' SET index daily date of the last 30 days is
                                                            ' charted as a full day.
                                                            strSql = "select max(timestamp)as timestamp "
                                                            strSql &= "from daily_price "
                                                            ' Unlike the non-login path, there is no upper bound
                                                            ' here, so a daily row for today is accepted as the
                                                            ' trading date.
                                                            strSql &= "where share='SET' and symboltypeid='3' and timestamp>='" & Now.AddDays(-30).ToString("yyyy-MM-dd", oGlobalCulture) & "';"
                                                            strSql = strSql.Trim()
                                                            strSqlStartTime = ""
                                                            strSqlStartTime = Now.ToString("yyyy-MM-dd HH:mm:ss.fff", oGlobalCulture)
                                                            Using dtLatestDaily As DataTable = connPRS.ExecuteToDataTable(_biz.strDB_PRS_NAME, strSql)
                                                                If (dtLatestDaily IsNot Nothing AndAlso dtLatestDaily.Rows.Count > 0) Then
                                                                    For Each drLatestDaily As DataRow In dtLatestDaily.Rows
                                                                        ' Only a value that parses as a date sets the two
                                                                        ' flags. The helper's text is copied to strDataTime
                                                                        ' either way.
                                                                        strDataTime = _biz.GetDtDbFormat(drLatestDaily, "timestamp")
                                                                        If (strDataTime <> "" AndAlso IsDate(strDataTime)) Then
                                                                            strDataTime = CDate(strDataTime).ToString("yyyy-MM-dd")
                                                                            getDataThroughBreak = True
                                                                            getDataAfternoon = True
                                                                        End If
                                                                    Next
                                                                End If
                                                            End Using
                                                            debugstring.Append(_biz.SQL_Log(strSqlStartTime, _biz.strDB_PRS_NAME, strSql))
                                                            debugstring.AppendLine()
                                                        End If
                                                        ' The shared trading date is whatever strDataTime
                                                        ' holds at this point: today's date on the live
                                                        ' path, or the daily maximum otherwise.
                                                        strLastTradingDate = strDataTime
                                                        Exit Do
                                                    End If

                                                    ' Non-login path. Using the daily table and the SC
                                                    ' start status, it chooses the previous stored day,
                                                    ' the latest stored day, or a switch to adhoc mode.
                                                    Dim strMaxTradeDate As String = ""
                                                    strSql = "select max(timestamp)as timestamp "
                                                    strSql &= "from daily_price "
                                                    ' Latest SET index daily date within the last 30
                                                    ' days, up to and including today.
                                                    strSql &= "where share='SET' and symboltypeid='3' and timestamp>='" & Now.AddDays(-30).ToString("yyyy-MM-dd", oGlobalCulture) & "' and timestamp<='" & Now.ToString("yyyy-MM-dd") & "';"
                                                    strSql = strSql.Trim()
                                                    strSqlStartTime = ""
                                                    strSqlStartTime = Now.ToString("yyyy-MM-dd HH:mm:ss.fff", oGlobalCulture)
                                                    Using dtMaxTradeDate As DataTable = connPRS.ExecuteToDataTable(_biz.strDB_PRS_NAME, strSql)
                                                        If (dtMaxTradeDate IsNot Nothing AndAlso dtMaxTradeDate.Rows.Count > 0) Then
                                                            For Each drMaxTradeDate As DataRow In dtMaxTradeDate.Rows
                                                                ' The text is kept even when it does not parse. The
                                                                ' comparison that follows converts it with CDate.
                                                                strMaxTradeDate = _biz.GetDtDbFormat(drMaxTradeDate, "timestamp")
                                                                If (strMaxTradeDate <> "" AndAlso IsDate(strMaxTradeDate)) Then
                                                                    strMaxTradeDate = CDate(strMaxTradeDate).ToString("yyyy-MM-dd")
                                                                End If
                                                            Next
                                                        End If
                                                    End Using
                                                    debugstring.Append(_biz.SQL_Log(strSqlStartTime, _biz.strDB_PRS_NAME, strSql))
                                                    debugstring.AppendLine()
                                                    ' An empty strMaxTradeDate (no SET index row in the
                                                    ' last 30 days) makes CDate throw. The request then
                                                    ' ends in the Catch with no chart data.
                                                    If (CDate(strMaxTradeDate) >= CDate(checkToday)) Then
                                                        'today already closed, use previous trading date
                                                        strSql = "select max(timestamp)as timestamp "
                                                        strSql &= "from daily_price "
                                                        ' A daily row for today means the session has been
                                                        ' written out. This path shows the latest earlier
                                                        ' trading date as a full day, with break gap and
                                                        ' afternoon.
                                                        strSql &= "where share='SET' and symboltypeid='3' and timestamp>='" & Now.AddDays(-30).ToString("yyyy-MM-dd", oGlobalCulture) & "' and timestamp<'" & Now.ToString("yyyy-MM-dd") & "';"
                                                        strSql = strSql.Trim()
                                                        strSqlStartTime = ""
                                                        strSqlStartTime = Now.ToString("yyyy-MM-dd HH:mm:ss.fff", oGlobalCulture)
                                                        Using dtPrevTradeDate As DataTable = connPRS.ExecuteToDataTable(_biz.strDB_PRS_NAME, strSql)
                                                            If (dtPrevTradeDate IsNot Nothing AndAlso dtPrevTradeDate.Rows.Count > 0) Then
                                                                For Each drPrevTradeDate As DataRow In dtPrevTradeDate.Rows
                                                                    strDataTime = _biz.GetDtDbFormat(drPrevTradeDate, "timestamp")
                                                                    If (strDataTime <> "" AndAlso IsDate(strDataTime)) Then
                                                                        strDataTime = CDate(strDataTime).ToString("yyyy-MM-dd")
                                                                        getDataThroughBreak = True
                                                                        getDataAfternoon = True
                                                                    End If
                                                                Next
                                                            End If
                                                        End Using
                                                        debugstring.Append(_biz.SQL_Log(strSqlStartTime, _biz.strDB_PRS_NAME, strSql))
                                                        debugstring.AppendLine()
                                                        ' The earlier stored day becomes the date shared by
                                                        ' every charted symbol in the request.
                                                        strLastTradingDate = strDataTime
                                                        Exit Do
                                                    End If

                                                    ' Session start date from the first 'S' row
                                                    ' returned. The query has no ORDER BY, so when SC
                                                    ' holds several 'S' rows the server decides which
                                                    ' one is read.
                                                    Dim strStartDate As String = ""
                                                    strSql = "select SysCtrlCode, TimeStamp "
                                                    strSql &= "from SC "
                                                    strSql &= "where SysCtrlCode='S' "
                                                    strSql &= "limit 1;"
                                                    strSql = strSql.Trim()
                                                    strSqlStartTime = ""
                                                    strSqlStartTime = Now.ToString("yyyy-MM-dd HH:mm:ss.fff", oGlobalCulture)
                                                    Using dtStartStatus As DataTable = connPRS.ExecuteToDataTable(_biz.strDB_PRS_NAME, strSql)
                                                        If (dtStartStatus IsNot Nothing AndAlso dtStartStatus.Rows.Count > 0) Then
                                                            For Each drStartStatus As DataRow In dtStartStatus.Rows
                                                                strStartDate = _biz.GetDtDbFormat(drStartStatus, "TimeStamp")
                                                                If (strStartDate <> "" AndAlso IsDate(strStartDate)) Then
                                                                    strStartDate = CDate(strStartDate).ToString("yyyy-MM-dd")
                                                                End If
                                                            Next
                                                        End If
                                                    End Using
                                                    debugstring.Append(_biz.SQL_Log(strSqlStartTime, _biz.strDB_PRS_NAME, strSql))
                                                    debugstring.AppendLine()
                                                    ' Needs an 'S' row in SC. Without one strStartDate
                                                    ' stays empty, CDate throws, and the request goes to
                                                    ' the Catch.
                                                    If (CDate(strStartDate) >= CDate(checkToday)) Then
                                                        ' strMaxTradeDate is earlier than today here,
                                                        ' because the previous check already left the loop
                                                        ' for today or later.
                                                        strDataTime = strMaxTradeDate
                                                        ' Today's session has begun, but no daily row exists
                                                        ' yet. Without login the latest stored full day is
                                                        ' shown instead of the live session.
                                                        getDataThroughBreak = True
                                                        getDataAfternoon = True
                                                        strLastTradingDate = strDataTime
                                                        Exit Do
                                                    End If
                                                    ' Changes the request mode for everything that
                                                    ' follows, not just the trading date. The live index
                                                    ' tables are read later, latest_timestamp comes from
                                                    ' the index table, and TFEX open interest and deals
                                                    ' are loaded, exactly as for islogin=True.
                                                    getAdhocData = True
                                                Loop

                                                'master market status
                                                getMarketStatus = CType(HttpContext.Current.Cache(marketMaster), List(Of Data_Chart.GetChartDataForMarketSetMarketStatus))
                                                ' An empty cached list counts as a miss and is
                                                ' loaded again.
                                                If (getMarketStatus Is Nothing OrElse getMarketStatus.Count <= 0) Then
                                                    ' Needs at least one ref_sc row. Otherwise
                                                    ' getMarketStatus stays Nothing, which neither the
                                                    ' cache insert nor the loop over it below accepts.
                                                    strSql = "select marketstatus, status_desc "
                                                    strSql &= "from ref_sc;"
                                                    strSql = strSql.Trim()
                                                    strSqlStartTime = ""
                                                    strSqlStartTime = Now.ToString("yyyy-MM-dd HH:mm:ss.fff", oGlobalCulture)
                                                    Using dtMarketStatus As DataTable = connPRS.ExecuteToDataTable(_biz.strDB_PRS_NAME, strSql)
                                                        If (dtMarketStatus IsNot Nothing AndAlso dtMarketStatus.Rows.Count > 0) Then
                                                            For Each drMarketStatus As DataRow In dtMarketStatus.Rows
                                                                ' The list and the dictionary are both created on
                                                                ' the first row, which is why an empty ref_sc leaves
                                                                ' both of them Nothing.
                                                                If (getMarketStatus Is Nothing) Then
                                                                    getMarketStatus = New List(Of Data_Chart.GetChartDataForMarketSetMarketStatus)
                                                                End If
                                                                If (dicMarketStatus Is Nothing) Then
                                                                    dicMarketStatus = New Dictionary(Of String, String)
                                                                End If
                                                                ' Codes are trimmed and uppercased, and the first
                                                                ' row per code wins. The SC lookup below matches
                                                                ' only when the SC code is stored in that same form.
                                                                If (Not dicMarketStatus.ContainsKey(drMarketStatus("marketstatus").ToString().Trim().ToUpper())) Then
                                                                    dicMarketStatus.Add(drMarketStatus("marketstatus").ToString().Trim().ToUpper(), drMarketStatus("status_desc").ToString().Trim())
                                                                    Dim marketStatusSet As New Data_Chart.GetChartDataForMarketSetMarketStatus
                                                                    With marketStatusSet
                                                                        .status_code = drMarketStatus("marketstatus").ToString().Trim().ToUpper()
                                                                        .status_description = drMarketStatus("status_desc").ToString().Trim()
                                                                    End With
                                                                    getMarketStatus.Add(marketStatusSet)
                                                                End If
                                                            Next
                                                        End If
                                                    End Using
                                                    debugstring.Append(_biz.SQL_Log(strSqlStartTime, _biz.strDB_PRS_NAME, strSql))
                                                    debugstring.AppendLine()
                                                    ' Inserted with an absolute expiry and TimeSpan.Zero
                                                    ' as the sliding window. Changes to ref_sc therefore
                                                    ' reach this method only after four hours, however
                                                    ' often the list is read.
                                                    HttpContext.Current.Cache.Insert(marketMaster, getMarketStatus, Nothing, DateTime.Now.AddSeconds(masterExpireTimeout), TimeSpan.Zero)
                                                End If
                                                ' On a cache hit the lookup dictionary is rebuilt
                                                ' from the cached list. It is built once per request
                                                ' because it persists across symbols.
                                                If (dicMarketStatus Is Nothing) Then
                                                    dicMarketStatus = New Dictionary(Of String, String)
                                                    For Each unitMarketStatusSet In getMarketStatus
                                                        If (Not dicMarketStatus.ContainsKey(unitMarketStatusSet.status_code)) Then
                                                            dicMarketStatus.Add(unitMarketStatusSet.status_code, unitMarketStatusSet.status_description)
                                                        End If
                                                    Next
                                                End If

                                                'current market status
                                                If (getStatusSC = "") Then
                                                    strSql = "select SysCtrlCode as status_code "
                                                    strSql &= "from SC "
                                                    ' Only the newest SC row is taken. Its code is kept
                                                    ' as stored, without trimming or case change.
                                                    strSql &= "order by TimeStamp desc "
                                                    strSql &= "limit 1;"
                                                    strSql = strSql.Trim()
                                                    strSqlStartTime = ""
                                                    strSqlStartTime = Now.ToString("yyyy-MM-dd HH:mm:ss.fff", oGlobalCulture)
                                                    Using dtStatusSC As DataTable = connPRS.ExecuteToDataTable(_biz.strDB_PRS_NAME, strSql)
                                                        If (dtStatusSC IsNot Nothing AndAlso dtStatusSC.Rows.Count > 0) Then
                                                            For Each drStatusSC As DataRow In dtStatusSC.Rows
                                                                If (drStatusSC("status_code") IsNot DBNull.Value) Then
                                                                    getStatusSC = CStr(drStatusSC("status_code"))
                                                                    ' The description is filled only when the code
                                                                    ' matches a cached key exactly. Otherwise
                                                                    ' status_description stays empty while status_code
                                                                    ' is still reported.
                                                                    If (dicMarketStatus IsNot Nothing AndAlso dicMarketStatus.ContainsKey(getStatusSC)) Then
                                                                        getStatusDescription = dicMarketStatus(getStatusSC)
                                                                    End If
                                                                End If
                                                            Next
                                                        End If
                                                    End Using
                                                    debugstring.Append(_biz.SQL_Log(strSqlStartTime, _biz.strDB_PRS_NAME, strSql))
                                                    debugstring.AppendLine()
                                                End If

                                                ' Indices use symboltypeid 3, and each gets its live
                                                ' table and a sector or index number. That number
                                                ' feeds the breadth query and is returned as secnum.
                                                Select Case getDataSymbolType
                                                    Case BizDLL.SymbolTypes.SymbolSETIndex
                                                        ' Each index case sets the same three values. For
                                                        ' example, a SET50 index symbol reads live figures
                                                        ' from is_set50 and reports secnum 95.
                                                        intSymbolTypeId = 3
                                                        getindextable = "IU"
                                                        intSecnum = 99
                                                    Case BizDLL.SymbolTypes.SymbolSET50Index
                                                        intSymbolTypeId = 3
                                                        getindextable = "is_set50"
                                                        intSecnum = 95
                                                    Case BizDLL.SymbolTypes.SymbolSET100Index
                                                        intSymbolTypeId = 3
                                                        getindextable = "is_set100"
                                                        intSecnum = 90
                                                    Case BizDLL.SymbolTypes.SymbolMAIIndex
                                                        intSymbolTypeId = 3
                                                        getindextable = "IU_MAI"
                                                        intSecnum = 98
                                                    Case BizDLL.SymbolTypes.SymbolsSETIndex
                                                        intSymbolTypeId = 3
                                                        getindextable = "is_sset"
                                                        intSecnum = 89
                                                    Case BizDLL.SymbolTypes.SymbolSETWBIndex
                                                        intSymbolTypeId = 3
                                                        getindextable = "is_setwb"
                                                        intSecnum = 85
                                                    Case BizDLL.SymbolTypes.SymbolSETCLMVIndex
                                                        intSymbolTypeId = 3
                                                        getindextable = "is_setclmv"
                                                        intSecnum = 87
                                                    Case BizDLL.SymbolTypes.SymbolSETHDIndex
                                                        intSymbolTypeId = 3
                                                        getindextable = "is_sethd"
                                                        intSecnum = 88
                                                    Case BizDLL.SymbolTypes.SymbolSETTHSIIndex
                                                        intSymbolTypeId = 3
                                                        getindextable = "is_setthsi"
                                                        intSecnum = 86
                                                    Case BizDLL.SymbolTypes.SymbolSET
                                                        ' A stock reads daily rows with symboltypeid 0 and
                                                        ' has no live index table, so the live index blocks
                                                        ' below are skipped for it.
                                                        intSymbolTypeId = 0
                                                        getindextable = ""
                                                        ' Stocks have no index table, so breadth stays at
                                                        ' zero. The LE totals read here are replaced by the
                                                        ' daily row below when that row has them.
                                                        strSql = "select s.secnum, l.accvolume, l.accvalue "
                                                        strSql &= "from SU s left join LE l on(s.secnum=l.secnum) "
                                                        ' The symbol is escaped before it goes into the SQL
                                                        ' text. Only listed rows are read: delist must
                                                        ' differ from 'D' and npg must be empty.
                                                        strSql &= "where s.share='" & MySql.Data.MySqlClient.MySqlHelper.EscapeString(strShare) & "' and s.delist<>'D' and s.npg='';"
                                                        strSql = strSql.Trim()
                                                        strSqlStartTime = ""
                                                        strSqlStartTime = Now.ToString("yyyy-MM-dd HH:mm:ss.fff", oGlobalCulture)
                                                        Using dtStock As DataTable = connPRS.ExecuteToDataTable(_biz.strDB_PRS_NAME, strSql)
                                                            If (dtStock IsNot Nothing AndAlso dtStock.Rows.Count > 0) Then
                                                                For Each drStock As DataRow In dtStock.Rows
                                                                    ' When several SU rows match, the last row read sets
                                                                    ' the sector number and the totals.
                                                                    intSecnum = CInt(drStock("secnum"))
                                                                    decAccVal = CDec(drStock("accvalue"))
                                                                    decAccVol = CDec(drStock("accvolume"))
                                                                Next
                                                            End If
                                                        End Using
                                                        debugstring.Append(_biz.SQL_Log(strSqlStartTime, _biz.strDB_PRS_NAME, strSql))
                                                        debugstring.AppendLine()
                                                End Select

                                                'previous close
                                                strSql = "select closeprice as prev, openprice as open, high, low "
                                                strSql &= "from daily_price "
                                                ' Latest daily row strictly before the trading date,
                                                ' within 30 days. Stocks use symboltypeid 0 and
                                                ' indices 3.
                                                strSql &= "where share='" & MySql.Data.MySqlClient.MySqlHelper.EscapeString(strShare) & "' and timestamp>='" & Now.AddDays(-30).ToString("yyyy-MM-dd") & "' and timestamp<'" & strLastTradingDate & "' and symboltypeid='" & intSymbolTypeId & "' "
                                                strSql &= "order by timestamp desc "
                                                strSql &= "limit 1;"
                                                strSql = strSql.Trim()
                                                strSqlStartTime = ""
                                                strSqlStartTime = Now.ToString("yyyy-MM-dd HH:mm:ss.fff", oGlobalCulture)
                                                ' prev stays 0 when no earlier daily row exists in
                                                ' the 30-day window. chg then equals last, and pchg
                                                ' stays 0.
                                                Using dtPrev As DataTable = connPRS.ExecuteToDataTable(_biz.strDB_PRS_NAME, strSql)
                                                    If (dtPrev IsNot Nothing AndAlso dtPrev.Rows.Count > 0) Then
                                                        For Each drPrev As DataRow In dtPrev.Rows
                                                            If (drPrev("prev") IsNot DBNull.Value) Then
                                                                dblPrevall = CDbl(drPrev("prev"))
                                                            End If
                                                        Next
                                                    End If
                                                End Using
                                                debugstring.Append(_biz.SQL_Log(strSqlStartTime, _biz.strDB_PRS_NAME, strSql))
                                                debugstring.AppendLine()

                                                'last trading day price
                                                strSql = "select closeprice as last, openprice as open, high, low, volumetrade, valuetrade "
                                                strSql &= "from daily_price "
                                                ' Latest daily row up to and including the trading
                                                ' date. It gives open, high, low, last and totals
                                                ' unless the live index values replace them below.
                                                strSql &= "where share='" & MySql.Data.MySqlClient.MySqlHelper.EscapeString(strShare) & "' and timestamp>='" & Now.AddDays(-30).ToString("yyyy-MM-dd") & "' and timestamp<='" & strLastTradingDate & "' and symboltypeid='" & intSymbolTypeId & "' "
                                                strSql &= "order by timestamp desc "
                                                strSql &= "limit 1;"
                                                strSql = strSql.Trim()
                                                strSqlStartTime = ""
                                                strSqlStartTime = Now.ToString("yyyy-MM-dd HH:mm:ss.fff", oGlobalCulture)
                                                ' Each column is applied only when it is not null,
                                                ' so a missing column keeps the value that was reset
                                                ' to zero for this symbol, or the stock total read
                                                ' from LE.
                                                Using dtLastDaily As DataTable = connPRS.ExecuteToDataTable(_biz.strDB_PRS_NAME, strSql)
                                                    If (dtLastDaily IsNot Nothing AndAlso dtLastDaily.Rows.Count > 0) Then
                                                        For Each drLastDaily As DataRow In dtLastDaily.Rows
                                                            If (drLastDaily("open") IsNot DBNull.Value) Then
                                                                dblOpen = CDbl(drLastDaily("open"))
                                                            End If
                                                            If (drLastDaily("low") IsNot DBNull.Value) Then
                                                                dblLow = CDbl(drLastDaily("low"))
                                                            End If
                                                            If (drLastDaily("high") IsNot DBNull.Value) Then
                                                                dblHigh = CDbl(drLastDaily("high"))
                                                            End If
                                                            If (drLastDaily("last") IsNot DBNull.Value) Then
                                                                dblLast = CDbl(drLastDaily("last"))
                                                            End If
                                                            If (drLastDaily("volumetrade") IsNot DBNull.Value) Then
                                                                decAccVol = CDec(drLastDaily("volumetrade"))
                                                                If (decAccVol <> 0) Then
                                                                    ' Daily volume is divided by 10 before it is
                                                                    ' reported. Example: 12345670 becomes 1234567. The
                                                                    ' zero check only skips a division that would give 0
                                                                    ' anyway.
                                                                    decAccVol = decAccVol / 10
                                                                End If
                                                            End If
                                                            ' Daily value is kept as stored, while daily volume
                                                            ' is scaled.
                                                            If (drLastDaily("valuetrade") IsNot DBNull.Value) Then
                                                                decAccVal = CDec(drLastDaily("valuetrade"))
                                                            End If
                                                        Next
                                                    End If
                                                End Using
                                                debugstring.Append(_biz.SQL_Log(strSqlStartTime, _biz.strDB_PRS_NAME, strSql))
                                                debugstring.AppendLine()

                                                ' Stocks keep the daily open, high and low. Only
                                                ' indices in adhoc mode replace them from the live
                                                ' table.
                                                If (getDataSymbolType <> BizDLL.SymbolTypes.SymbolSET) Then
                                                    If (getAdhocData) Then
                                                        ' Open is the index at the first row that has traded
                                                        ' value, not the first row of the table.
                                                        strSql = "select realindex as open "
                                                        ' The table name comes from the fixed per-type
                                                        ' choices above, not from the request.
                                                        strSql &= "from " & getindextable & " "
                                                        strSql &= "where totvalue>0 "
                                                        strSql &= "order by timestamp asc "
                                                        strSql &= "limit 1;"
                                                        strSql = strSql.Trim()
                                                        strSqlStartTime = ""
                                                        strSqlStartTime = Now.ToString("yyyy-MM-dd HH:mm:ss.fff", oGlobalCulture)
                                                        Using dtIndexOpen As DataTable = connPRS.ExecuteToDataTable(_biz.strDB_PRS_NAME, strSql)
                                                            If (dtIndexOpen IsNot Nothing AndAlso dtIndexOpen.Rows.Count > 0) Then
                                                                For Each drIndexOpen As DataRow In dtIndexOpen.Rows
                                                                    If (drIndexOpen("open") IsNot DBNull.Value) Then
                                                                        dblOpen = CDbl(drIndexOpen("open"))
                                                                    End If
                                                                Next
                                                            End If
                                                        End Using
                                                        debugstring.Append(_biz.SQL_Log(strSqlStartTime, _biz.strDB_PRS_NAME, strSql))
                                                        debugstring.AppendLine()

                                                        ' High and low come from the newest row with traded
                                                        ' value, which carries the running extremes.
                                                        strSql = "select highestindex as high, lowestindex as low "
                                                        strSql &= "from " & getindextable & " "
                                                        strSql &= "where totvalue>0 "
                                                        strSql &= "order by timestamp desc "
                                                        strSql &= "limit 1;"
                                                        strSql = strSql.Trim()
                                                        strSqlStartTime = ""
                                                        strSqlStartTime = Now.ToString("yyyy-MM-dd HH:mm:ss.fff", oGlobalCulture)
                                                        Using dtIndexHighLow As DataTable = connPRS.ExecuteToDataTable(_biz.strDB_PRS_NAME, strSql)
                                                            If (dtIndexHighLow IsNot Nothing AndAlso dtIndexHighLow.Rows.Count > 0) Then
                                                                For Each drIndexHighLow As DataRow In dtIndexHighLow.Rows
                                                                    If (drIndexHighLow("low") IsNot DBNull.Value) Then
                                                                        dblLow = CDbl(drIndexHighLow("low"))
                                                                    End If
                                                                    If (drIndexHighLow("high") IsNot DBNull.Value) Then
                                                                        dblHigh = CDbl(drIndexHighLow("high"))
                                                                    End If
                                                                Next
                                                            End If
                                                        End Using
                                                        debugstring.Append(_biz.SQL_Log(strSqlStartTime, _biz.strDB_PRS_NAME, strSql))
                                                        debugstring.AppendLine()
                                                    End If
                                                End If

                                                ' Only indices have a table name at this point, so
                                                ' live figures and breadth are never read for a
                                                ' stock.
                                                If (getindextable <> "") Then
                                                    strLatestTime = ""
                                                    If (getAdhocData) Then
                                                        ' The newest row of the live index table, whatever
                                                        ' its traded value, supplies last, change, totals,
                                                        ' breadth and the latest stamp.
                                                        strSql = "select nochg as no_chg_number, declines as down_number, advances as up_number, timestamp as latest_timestamp, realindex as last, totvalue as acc_val, totshare as acc_vol, indexchange as chg "
                                                        strSql &= "from " & getindextable & " "
                                                        strSql &= "order by timestamp desc "
                                                        strSql &= "limit 1;"
                                                        strSql = strSql.Trim()
                                                        strSqlStartTime = ""
                                                        strSqlStartTime = Now.ToString("yyyy-MM-dd HH:mm:ss.fff", oGlobalCulture)
                                                        Using dtIndexLast As DataTable = connPRS.ExecuteToDataTable(_biz.strDB_PRS_NAME, strSql)
                                                            If (dtIndexLast IsNot Nothing AndAlso dtIndexLast.Rows.Count > 0) Then
                                                                For Each drIndexLast As DataRow In dtIndexLast.Rows
                                                                    If (drIndexLast("last") IsNot DBNull.Value) Then
                                                                        ' A live last replaces the daily close, so in adhoc
                                                                        ' mode an index reports the table's newest
                                                                        ' realindex.
                                                                        dblLast = CDbl(drIndexLast("last"))
                                                                    End If
                                                                    If (drIndexLast("chg") IsNot DBNull.Value) Then
                                                                        ' The live index gives only the change, so the
                                                                        ' previous close is rebuilt from it. Example: last
                                                                        ' 1600.50 and indexchange -5.25 give prev 1605.75.
                                                                        ' This overrides the daily-table previous close.
                                                                        dblPrevall = CDbl(dblLast - drIndexLast("chg"))
                                                                    End If
                                                                    If (drIndexLast("acc_val") IsNot DBNull.Value) Then
                                                                        decAccVal = CDec(drIndexLast("acc_val"))
                                                                    End If
                                                                    If (drIndexLast("acc_vol") IsNot DBNull.Value) Then
                                                                        decAccVol = CDec(drIndexLast("acc_vol"))
                                                                        If (decAccVol <> 0) Then
                                                                            ' Index share totals are divided by 1000 before they
                                                                            ' are reported. Example: 5000000 becomes 5000. This
                                                                            ' replaces the daily-table volume read above for the
                                                                            ' same symbol.
                                                                            decAccVol = decAccVol / 1000
                                                                        End If
                                                                    End If
                                                                    If (drIndexLast("no_chg_number") IsNot DBNull.Value) Then
                                                                        no_chg_number = CInt(drIndexLast("no_chg_number"))
                                                                    End If
                                                                    If (drIndexLast("down_number") IsNot DBNull.Value) Then
                                                                        down_number = CInt(drIndexLast("down_number"))
                                                                    End If
                                                                    If (drIndexLast("up_number") IsNot DBNull.Value) Then
                                                                        up_number = CInt(drIndexLast("up_number"))
                                                                    End If
                                                                    If (drIndexLast("latest_timestamp") IsNot DBNull.Value) Then
                                                                        ' latest_timestamp is taken from the live stamp only
                                                                        ' here. Without it the summary falls back to the
                                                                        ' trading date at 17:00:00.
                                                                        strLatestTime = _biz.GetDtDbFormat(drIndexLast, "latest_timestamp")
                                                                        If (strLatestTime <> "" AndAlso IsDate(strLatestTime)) Then
                                                                            strLatestTime = CDate(strLatestTime).ToString("yyyy-MM-dd HH:mm:ss", oGlobalCulture)
                                                                            If (getAdhocData) Then
                                                                                dataSymbol.latest_timestamp = strLatestTime
                                                                            End If
                                                                        End If
                                                                    End If
                                                                Next
                                                            End If
                                                        End Using
                                                        debugstring.Append(_biz.SQL_Log(strSqlStartTime, _biz.strDB_PRS_NAME, strSql))
                                                        debugstring.AppendLine()
                                                    Else
                                                        ' Stored breadth for the trading date gives the up,
                                                        ' unchanged and down counts only. Last and the
                                                        ' totals stay as read from the daily row.
                                                        strSql = "select no_sec_adv as up_number, no_sec_nochange as no_chg_number, no_sec_decline as down_number "
                                                        ' Without login, breadth comes from the stored daily
                                                        ' tables. SET and MAI are read by sector with
                                                        ' different mk_type values, and every other index by
                                                        ' index number. The choice goes by the symbol text,
                                                        ' not by the symbol type.
                                                        Select Case getDataSymbol
                                                            Case "SET"
                                                                strSql &= "from D_Sector "
                                                                ' Example: SET reads D_Sector with sector_no 99 and
                                                                ' mk_type 'A', MAI reads it with 98 and 'S', and
                                                                ' SET50 reads D_Set50 with index_no 95.
                                                                strSql &= "where sector_no='" & intSecnum & "' and date='" & strLastTradingDate & "' and mk_type='A';"
                                                            Case "MAI"
                                                                strSql &= "from D_Sector "
                                                                strSql &= "where sector_no='" & intSecnum & "' and date='" & strLastTradingDate & "' and mk_type='S';"
                                                            Case Else
                                                                strSql &= "from D_Set50 "
                                                                strSql &= "where index_no='" & intSecnum & "' and date='" & strLastTradingDate & "' and mk_type='A';"
                                                        End Select
                                                        strSql = strSql.Trim()
                                                        strSqlStartTime = ""
                                                        strSqlStartTime = Now.ToString("yyyy-MM-dd HH:mm:ss.fff", oGlobalCulture)
                                                        ' This query runs on the third connection against
                                                        ' its own database, unlike every other chart query.
                                                        Using dtSector As DataTable = connPsims.ExecuteToDataTable(_biz.strDB_PSIMS_NAME, strSql)
                                                            If (dtSector IsNot Nothing AndAlso dtSector.Rows.Count > 0) Then
                                                                For Each drSector As DataRow In dtSector.Rows
                                                                    If (drSector("no_chg_number") IsNot DBNull.Value) Then
                                                                        no_chg_number = CInt(drSector("no_chg_number"))
                                                                    End If
                                                                    If (drSector("down_number") IsNot DBNull.Value) Then
                                                                        down_number = CInt(drSector("down_number"))
                                                                    End If
                                                                    If (drSector("up_number") IsNot DBNull.Value) Then
                                                                        up_number = CInt(drSector("up_number"))
                                                                    End If
                                                                Next
                                                            End If
                                                        End Using
                                                        debugstring.Append(_biz.SQL_Log(strSqlStartTime, _biz.strDB_PRS_NAME, strSql))
                                                        debugstring.AppendLine()
                                                    End If
                                                End If

                                                ' The title lookup is delegated to the helper. A
                                                ' Nothing result is treated as no title.
                                                strSymbolTitle = _biz.GetSymbolTitle(getDataSymbol, getDataSymbolType, connPRS, connTfex, Nothing, False, False, False, False, False)
                                                If (strSymbolTitle Is Nothing) Then
                                                    strSymbolTitle = ""
                                                End If
                                                strSymbolTitle = strSymbolTitle.Trim()
                                                If (strSymbolTitle <> "") Then
                                                    ' Only the part before the first '#' is shown as the
                                                    ' title.
                                                    arrTitle = Split(strSymbolTitle, "#", -1, CompareMethod.Text)
                                                    ' Example: a title "Name#Other" becomes "Name". Text
                                                    ' without '#' is kept whole.
                                                    strSymbolTitle = arrTitle(0).Trim()
                                                End If

                                                With dataSymbol
                                                    ' Example: last 1610 and prev 1600 give chg 10 and
                                                    ' pchg 0.625, shown as 0.63. pchg is computed only
                                                    ' for a nonzero change and a nonzero prev, else it is 0.
                                                    dblChg = dblLast - dblPrevall
                                                    If (dblChg <> 0 AndAlso dblPrevall <> 0) Then
                                                        dblPChg = dblChg * 100 / dblPrevall
                                                    End If
                                                    .symbol = strShare
                                                    ' Rounds to two decimals by formatting with a group
                                                    ' separator and parsing the text back. Example:
                                                    ' 1234.567 becomes "1,234.57" and then 1234.57. Both
                                                    ' steps use the current thread culture, so the text
                                                    ' parses back in the same culture.
                                                    .prev = CDbl(dblPrevall.ToString("#,##0.00"))
                                                    .title = strSymbolTitle
                                                    .high = CDbl(dblHigh.ToString("#,##0.00"))
                                                    .low = CDbl(dblLow.ToString("#,##0.00"))
                                                    .last = CDbl(dblLast.ToString("#,##0.00"))
                                                    .open = CDbl(dblOpen.ToString("#,##0.00"))
                                                    .no_chg_number = no_chg_number
                                                    .up_number = up_number
                                                    .down_number = down_number
                                                    ' Totals are reported as read, with no two-decimal
                                                    ' rounding, after any scaling applied above.
                                                    .acc_val = decAccVal
                                                    .acc_vol = decAccVol
                                                    .chg = CDbl(dblChg.ToString("#,##0.00"))
                                                    .pchg = CDbl(dblPChg.ToString("#,##0.00"))
                                                    ' For indices this is the fixed number from the type
                                                    ' choices. For stocks it is the secnum read from SU,
                                                    ' or 0 when no row matched.
                                                    .secnum = intSecnum
                                                    .symbol_type = getDataSymbolType
                                                    ' Without a live stamp the day is reported as
                                                    ' complete at 17:00:00.
                                                    If (strLatestTime = "") Then
                                                        strLatestTime = CDate(strLastTradingDate).ToString("yyyy-MM-dd") & " 17:00:00"
                                                    End If
                                                    .latest_timestamp = strLatestTime
                                                    .status_code = getStatusSC
                                                    .status_description = getStatusDescription
                                                    ' Session bounds for the chart axis. start_timestamp
                                                    ' also supplies the date of the pre-open points and
                                                    ' the lower bound of the morning close query.
                                                    .start_timestamp = CDate(strLastTradingDate).ToString("yyyy-MM-dd") & " 09:30:00"
                                                    .end_timestamp = CDate(strLastTradingDate).ToString("yyyy-MM-dd") & " 17:00:00"
                                                End With

                                                ' Cleared so the chart steps do not start from the
                                                ' summary's latest time.
                                                strLatestTime = ""
                                                ' From here getindextable names the per-minute price
                                                ' table used for every chart query.
                                                getindextable = "m1_price"

                                                'pre-open points
                                                If (getChart) Then
                                                    ' Five points, five minutes apart, from the session
                                                    ' start to 09:50:00 on the trading date.
                                                    arrPreOpenTime = New String() {"09:30:00", "09:35:00", "09:40:00", "09:45:00", "09:50:00"}
                                                    For idxTime As Integer = 0 To UBound(arrPreOpenTime)
                                                        Dim preOpenClose As New Data_Chart.GetChartDataForMarketSetRecordClose
                                                        With preOpenClose
                                                            .timestamp = CDate(dataSymbol.start_timestamp).ToString("yyyy-MM-dd") & " " & arrPreOpenTime(idxTime).Trim()
                                                            ' Pre-open points hold the previous close, so the
                                                            ' close series starts flat at prev. The matching
                                                            ' volume points carry 0.
                                                            .close = dataSymbol.prev
                                                            ' The five pre-open points claim their timestamps in
                                                            ' the dictionary first. A real bucket whose
                                                            ' timestamp string matches one of them exactly is
                                                            ' then dropped below. Example with closePeriod 5:
                                                            ' the morning bucket at 09:50:00 loses to the flat
                                                            ' prev-close point at 09:50:00.
                                                            If (Not getDataClosePrice5MDic.ContainsKey(.timestamp)) Then
                                                                getDataClosePrice5M.Add(preOpenClose)
                                                                getDataClosePrice5MDic.Add(.timestamp, preOpenClose)
                                                            End If
                                                        End With
                                                        Dim preOpenVol As New Data_Chart.GetChartDataForMarketSetRecordVol
                                                        With preOpenVol
                                                            .timestamp = CDate(dataSymbol.start_timestamp).ToString("yyyy-MM-dd") & " " & arrPreOpenTime(idxTime).Trim()
                                                            .vol = 0
                                                            If (Not getDataVol5MDic.ContainsKey(.timestamp)) Then
                                                                getDataVol5M.Add(preOpenVol)
                                                                getDataVol5MDic.Add(.timestamp, preOpenVol)
                                                            End If
                                                        End With
                                                    Next
                                                End If

                                                getMorningData = False
                                                If (getChart) Then
                                                    ' Without any 'O' row in SC the chart keeps only its
                                                    ' pre-open points, even when a trading date was
                                                    ' found.
                                                    If (getOpenToday) Then
                                                        'morning close
                                                        strSql = "select date_sub(timestamp,interval mod(minute(timestamp)," & closePeriod & ") minute)as timestamp, max(unix_timestamp(timestamp)+closeprice)-max(unix_timestamp(timestamp))as close "
                                                        strSql &= "from " & getindextable & " "
                                                        ' The morning window runs from the session start at
                                                        ' 09:30:00 to 13:00:00 on the trading date.
                                                        strSql &= "where share='" & MySql.Data.MySqlClient.MySqlHelper.EscapeString(getDataSymbol) & "' and symboltypeid='" & intSymbolTypeId & "' and timestamp>='" & dataSymbol.start_timestamp & "' and timestamp<='" & strLastTradingDate & " 13:00:00' "
                                                        ' Floors each timestamp to a multiple of the period
                                                        ' within its hour, and seconds are kept. Example
                                                        ' with closePeriod 5: 10:37 groups under 10:35.
                                                        ' Buckets restart at every hour, so a period that
                                                        ' does not divide 60 leaves a short bucket before
                                                        ' the hour. Example with 7: minutes 56 to 59 form
                                                        ' one bucket.
                                                        strSql &= "group by date_sub(timestamp,interval mod(minute(timestamp)," & closePeriod & ") minute) "
                                                        strSql &= "order by timestamp asc;"
                                                        strSql = strSql.Trim()
                                                        strSqlStartTime = ""
                                                        strSqlStartTime = Now.ToString("yyyy-MM-dd HH:mm:ss.fff", oGlobalCulture)
                                                        Using dtMorningClose As DataTable = connPRS.ExecuteToDataTable(_biz.strDB_PRS_NAME, strSql)
                                                            If (dtMorningClose IsNot Nothing AndAlso dtMorningClose.Rows.Count > 0) Then
                                                                For Each drMorningClose As DataRow In dtMorningClose.Rows
                                                                    dblClose = 0
                                                                    strDataTime = _biz.GetDtDbFormat(drMorningClose, "timestamp")
                                                                    If (strDataTime <> "" AndAlso IsDate(strDataTime)) Then
                                                                        strDataTime = CDate(strDataTime).ToString("yyyy-MM-dd HH:mm:ss")
                                                                    End If
                                                                    If (drMorningClose("close") IsNot DBNull.Value) Then
                                                                        dblClose = CDbl(drMorningClose("close"))
                                                                    End If
                                                                    Dim morningClose As New Data_Chart.GetChartDataForMarketSetRecordClose
                                                                    morningClose.timestamp = strDataTime
                                                                    ' Rounded to two decimals by the same
                                                                    ' format-and-parse step that the summary uses.
                                                                    morningClose.close = CDbl(dblClose.ToString("#,##0.00"))
                                                                    If (Not getDataClosePrice5MDic.ContainsKey(morningClose.timestamp)) Then
                                                                        getDataClosePrice5M.Add(morningClose)
                                                                        getDataClosePrice5MDic.Add(morningClose.timestamp, morningClose)
                                                                    End If
                                                                    ' strLatestTime follows the newest morning bucket.
                                                                    ' The break fill reads the list's last entry
                                                                    ' instead.
                                                                    strLatestTime = strDataTime
                                                                    getMorningData = True
                                                                Next
                                                            End If
                                                        End Using
                                                        debugstring.Append(_biz.SQL_Log(strSqlStartTime, _biz.strDB_PRS_NAME, strSql))
                                                        debugstring.AppendLine()

                                                        'fill break time for close
                                                        If (getDataThroughBreak) Then
                                                            ' The close gap is drawn only when the morning query
                                                            ' returned rows. With no morning rows there is
                                                            ' neither gap nor flat run to the break, and any
                                                            ' afternoon points follow the pre-open ones
                                                            ' directly.
                                                            If (getMorningData) Then
                                                                strLatestTime = ""
                                                                If (getDataClosePrice5M IsNot Nothing AndAlso getDataClosePrice5M.Count > 0) Then
                                                                    ' The last entry is the newest morning bucket, or a
                                                                    ' pre-open point when every morning bucket repeated
                                                                    ' a pre-open timestamp. Its close becomes the level
                                                                    ' of the flat run to 12:30:00.
                                                                    strLatestTime = getDataClosePrice5M(getDataClosePrice5M.Count - 1).timestamp
                                                                    dblClose = getDataClosePrice5M(getDataClosePrice5M.Count - 1).close
                                                                End If
                                                                ' A morning series that already ends exactly at
                                                                ' 12:30:00 gets only a -1 marker there. That marker
                                                                ' is not put in the dictionary, so two entries share
                                                                ' the 12:30:00 timestamp: the real close, then the
                                                                ' gap marker.
                                                                If (CDate(strLatestTime).ToString("HH:mm:ss") = "12:30:00" AndAlso dblClose <> -1) Then
                                                                    Dim breakStartGap As New Data_Chart.GetChartDataForMarketSetRecordClose
                                                                    strDataTime = strLastTradingDate & " " & breakStartTime
                                                                    breakStartGap.timestamp = strDataTime
                                                                    breakStartGap.close = -1
                                                                    getDataClosePrice5M.Add(breakStartGap)
                                                                End If
                                                                ' A morning series that ends before 12:30:00 is
                                                                ' first extended with a point at 12:30:00 that
                                                                ' repeats the last close. A -1 marker at the same
                                                                ' timestamp follows, so the line runs flat to the
                                                                ' break and then stops.
                                                                If (strLatestTime <> "" AndAlso CDate(strLatestTime) < CDate(strLastTradingDate & " " & breakStartTime)) Then
                                                                    Dim breakStartClose As New Data_Chart.GetChartDataForMarketSetRecordClose
                                                                    strDataTime = strLastTradingDate & " " & breakStartTime
                                                                    breakStartClose.timestamp = strDataTime
                                                                    ' Example: a morning series that ends at 12:15:00
                                                                    ' with close 1602.40 gets a 12:30:00 point at
                                                                    ' 1602.40, followed by the -1 marker.
                                                                    breakStartClose.close = CDbl(dblClose.ToString("#,##0.00"))
                                                                    If (Not getDataClosePrice5MDic.ContainsKey(breakStartClose.timestamp)) Then
                                                                        getDataClosePrice5M.Add(breakStartClose)
                                                                        getDataClosePrice5MDic.Add(breakStartClose.timestamp, breakStartClose)
                                                                    End If
                                                                    Dim breakStartMark As New Data_Chart.GetChartDataForMarketSetRecordClose
                                                                    strDataTime = strLastTradingDate & " " & breakStartTime
                                                                    breakStartMark.timestamp = strDataTime
                                                                    breakStartMark.close = -1
                                                                    getDataClosePrice5M.Add(breakStartMark)
                                                                End If
                                                                ' The loop steps from the break start, not from the
                                                                ' last morning bucket.
                                                                strLatestTime = strLastTradingDate & " " & breakStartTime
                                                                strBreakEnd = strLastTradingDate & " " & breakEndTime
                                                                ' Steps from 12:30:00 by closePeriod minutes and
                                                                ' stops at the first step that reaches 14:29:59.
                                                                ' With closePeriod 3 it adds -1 points at 12:33
                                                                ' through 14:27, and strDataTime ends at 14:30:00.
                                                                ' closePeriod must be positive, or this loop never
                                                                ' reaches the break end.
                                                                While continueBreak
                                                                    strDataTime = CDate(strLatestTime).AddMinutes(closePeriod).ToString("yyyy-MM-dd HH:mm:ss")
                                                                    If (CDate(strDataTime) >= CDate(strBreakEnd)) Then
                                                                        continueBreak = False
                                                                    End If
                                                                    If (continueBreak) Then
                                                                        Dim breakClose As New Data_Chart.GetChartDataForMarketSetRecordClose
                                                                        breakClose.timestamp = CDate(strDataTime).ToString("yyyy-MM-dd HH:mm:ss")
                                                                        breakClose.close = -1
                                                                        ' A step that lands on a timestamp already in the
                                                                        ' dictionary adds nothing there. A real morning
                                                                        ' bucket after 12:30:00 therefore keeps its close
                                                                        ' instead of becoming a gap point.
                                                                        If (Not getDataClosePrice5MDic.ContainsKey(breakClose.timestamp)) Then
                                                                            getDataClosePrice5M.Add(breakClose)
                                                                            getDataClosePrice5MDic.Add(breakClose.timestamp, breakClose)
                                                                        End If
                                                                    End If
                                                                    strLatestTime = strDataTime
                                                                End While
                                                                ' Closes the gap at the first step past the break
                                                                ' end, 14:30:00 with closePeriod 3. It is appended
                                                                ' without a dictionary check, so an afternoon bucket
                                                                ' at that same timestamp is still added after it.
                                                                Dim breakEndClose As New Data_Chart.GetChartDataForMarketSetRecordClose
                                                                breakEndClose.timestamp = strDataTime
                                                                breakEndClose.close = -1
                                                                getDataClosePrice5M.Add(breakEndClose)
                                                            End If
                                                        End If

                                                        'afternoon close
                                                        If (getDataAfternoon) Then
                                                            ' The afternoon window is 14:30:00 to 17:30:00 on
                                                            ' the trading date, after the gap.
                                                            strSql = "select date_sub(timestamp,interval mod(minute(timestamp)," & closePeriod & ") minute)as timestamp, max(unix_timestamp(timestamp)+closeprice)-max(unix_timestamp(timestamp))as close "
                                                            strSql &= "from " & getindextable & " "
                                                            ' Afternoon buckets use the same newest-row close.
                                                            ' strLastTradingDate supplies the date of both
                                                            ' bounds.
                                                            strSql &= "where share='" & MySql.Data.MySqlClient.MySqlHelper.EscapeString(getDataSymbol) & "' and symboltypeid='" & intSymbolTypeId & "' and timestamp>='" & strLastTradingDate & " 14:30:00' and timestamp<='" & strLastTradingDate & " 17:30:00' "
                                                            strSql &= "group by date_sub(timestamp,interval mod(minute(timestamp)," & closePeriod & ") minute) "
                                                            strSql &= "order by timestamp asc;"
                                                            strSql = strSql.Trim()
                                                            strSqlStartTime = ""
                                                            strSqlStartTime = Now.ToString("yyyy-MM-dd HH:mm:ss.fff", oGlobalCulture)
                                                            Using dtAfternoonClose As DataTable = connPRS.ExecuteToDataTable(_biz.strDB_PRS_NAME, strSql)
                                                                If (dtAfternoonClose IsNot Nothing AndAlso dtAfternoonClose.Rows.Count > 0) Then
                                                                    For Each drAfternoonClose As DataRow In dtAfternoonClose.Rows
                                                                        dblClose = 0
                                                                        strDataTime = _biz.GetDtDbFormat(drAfternoonClose, "timestamp")
                                                                        If (strDataTime <> "" AndAlso IsDate(strDataTime)) Then
                                                                            strDataTime = CDate(strDataTime).ToString("yyyy-MM-dd HH:mm:ss")
                                                                        End If
                                                                        If (drAfternoonClose("close") IsNot DBNull.Value) Then
                                                                            dblClose = CDbl(drAfternoonClose("close"))
                                                                        End If
                                                                        Dim afternoonClose As New Data_Chart.GetChartDataForMarketSetRecordClose
                                                                        afternoonClose.timestamp = strDataTime
                                                                        afternoonClose.close = CDbl(dblClose.ToString("#,##0.00"))
                                                                        If (Not getDataClosePrice5MDic.ContainsKey(afternoonClose.timestamp)) Then
                                                                            getDataClosePrice5M.Add(afternoonClose)
                                                                            getDataClosePrice5MDic.Add(afternoonClose.timestamp, afternoonClose)
                                                                        End If
                                                                        strLatestTime = strDataTime
                                                                    Next
                                                                End If
                                                            End Using
                                                            debugstring.Append(_biz.SQL_Log(strSqlStartTime, _biz.strDB_PRS_NAME, strSql))
                                                            debugstring.AppendLine()
                                                        End If

                                                        ' The close fill loop left continueBreak False.
                                                        ' Without this reset the volume fill loop below
                                                        ' would not run at all.
                                                        continueBreak = True
                                                        ' The volume break fill must depend only on morning
                                                        ' volume rows, not on whether morning close rows
                                                        ' were found.
                                                        getMorningData = False

                                                        'morning volume
                                                        strSql = "select date_sub(timestamp,interval mod(minute(timestamp)," & volPeriod & ") minute)as timestamp, sum(volumetrade)as vol "
                                                        strSql &= "from " & getindextable & " "
                                                        ' Unlike the close query, the volume window starts
                                                        ' at midnight, so rows before 09:30:00 are summed
                                                        ' into their own buckets.
                                                        strSql &= "where share='" & MySql.Data.MySqlClient.MySqlHelper.EscapeString(getDataSymbol) & "' and symboltypeid='" & intSymbolTypeId & "' and timestamp>='" & strLastTradingDate & " 00:00:00' and timestamp<='" & strLastTradingDate & " 13:00:00' "
                                                        strSql &= "group by date_sub(timestamp,interval mod(minute(timestamp)," & volPeriod & ") minute) "
                                                        strSql &= "order by timestamp asc;"
                                                        strSql = strSql.Trim()
                                                        strSqlStartTime = ""
                                                        strSqlStartTime = Now.ToString("yyyy-MM-dd HH:mm:ss.fff", oGlobalCulture)
                                                        Using dtMorningVol As DataTable = connPRS.ExecuteToDataTable(_biz.strDB_PRS_NAME, strSql)
                                                            If (dtMorningVol IsNot Nothing AndAlso dtMorningVol.Rows.Count > 0) Then
                                                                For Each drMorningVol As DataRow In dtMorningVol.Rows
                                                                    decVol = 0
                                                                    strDataTime = _biz.GetDtDbFormat(drMorningVol, "timestamp")
                                                                    If (strDataTime <> "" AndAlso IsDate(strDataTime)) Then
                                                                        strDataTime = CDate(strDataTime).ToString("yyyy-MM-dd HH:mm:ss")
                                                                    End If
                                                                    If (drMorningVol("vol") IsNot DBNull.Value) Then
                                                                        decVol = CDec(drMorningVol("vol"))
                                                                    End If
                                                                    Dim morningVol As New Data_Chart.GetChartDataForMarketSetRecordVol
                                                                    morningVol.timestamp = strDataTime
                                                                    ' Volume passes through the same format-and-parse
                                                                    ' rounding, which keeps two decimals.
                                                                    morningVol.vol = CDec(decVol.ToString("#,##0.00"))
                                                                    If (Not getDataVol5MDic.ContainsKey(morningVol.timestamp)) Then
                                                                        getDataVol5M.Add(morningVol)
                                                                        getDataVol5MDic.Add(morningVol.timestamp, morningVol)
                                                                    End If
                                                                    strLatestTime = strDataTime
                                                                    getMorningData = True
                                                                Next
                                                            End If
                                                        End Using
                                                        debugstring.Append(_biz.SQL_Log(strSqlStartTime, _biz.strDB_PRS_NAME, strSql))
                                                        debugstring.AppendLine()

                                                        'fill break time for volume
                                                        If (getDataThroughBreak) Then
                                                            If (getMorningData) Then
                                                                ' The volume fill starts directly at the break
                                                                ' start. It does not look at the last morning
                                                                ' bucket.
                                                                strLatestTime = strLastTradingDate & " " & breakStartTime
                                                                strBreakEnd = strLastTradingDate & " " & breakEndTime
                                                                ' The volume gap gets only -1 points between 12:30
                                                                ' and 14:29:59, with no start or end markers, unlike
                                                                ' the close series.
                                                                While continueBreak
                                                                    strDataTime = CDate(strLatestTime).AddMinutes(volPeriod).ToString("yyyy-MM-dd HH:mm:ss")
                                                                    If (CDate(strDataTime) >= CDate(strBreakEnd)) Then
                                                                        continueBreak = False
                                                                    End If
                                                                    If (continueBreak) Then
                                                                        Dim breakVol As New Data_Chart.GetChartDataForMarketSetRecordVol
                                                                        breakVol.timestamp = CDate(strDataTime).ToString("yyyy-MM-dd HH:mm:ss")
                                                                        breakVol.vol = -1
                                                                        If (Not getDataVol5MDic.ContainsKey(breakVol.timestamp)) Then
                                                                            getDataVol5M.Add(breakVol)
                                                                            getDataVol5MDic.Add(breakVol.timestamp, breakVol)
                                                                        End If
                                                                    End If
                                                                    strLatestTime = strDataTime
                                                                End While
                                                            End If
                                                        End If

                                                        'afternoon volume
                                                        If (getDataAfternoon) Then
                                                            strSql = "select date_sub(timestamp,interval mod(minute(timestamp)," & volPeriod & ") minute)as timestamp, sum(volumetrade)as vol "
                                                            strSql &= "from " & getindextable & " "
                                                            strSql &= "where share='" & MySql.Data.MySqlClient.MySqlHelper.EscapeString(getDataSymbol) & "' and symboltypeid='" & intSymbolTypeId & "' and timestamp>='" & strLastTradingDate & " 14:30:00' and timestamp<='" & strLastTradingDate & " 17:30:00' "
                                                            strSql &= "group by date_sub(timestamp,interval mod(minute(timestamp)," & volPeriod & ") minute) "
                                                            strSql &= "order by timestamp asc;"
                                                            strSql = strSql.Trim()
                                                            strSqlStartTime = ""
                                                            strSqlStartTime = Now.ToString("yyyy-MM-dd HH:mm:ss.fff", oGlobalCulture)
                                                            Using dtAfternoonVol As DataTable = connPRS.ExecuteToDataTable(_biz.strDB_PRS_NAME, strSql)
                                                                If (dtAfternoonVol IsNot Nothing AndAlso dtAfternoonVol.Rows.Count > 0) Then
                                                                    For Each drAfternoonVol As DataRow In dtAfternoonVol.Rows
                                                                        decVol = 0
                                                                        strDataTime = _biz.GetDtDbFormat(drAfternoonVol, "timestamp")
                                                                        If (strDataTime <> "" AndAlso IsDate(strDataTime)) Then
                                                                            strDataTime = CDate(strDataTime).ToString("yyyy-MM-dd HH:mm:ss")
                                                                        End If
                                                                        If (drAfternoonVol("vol") IsNot DBNull.Value) Then
                                                                            decVol = CDec(drAfternoonVol("vol"))
                                                                        End If
                                                                        Dim afternoonVol As New Data_Chart.GetChartDataForMarketSetRecordVol
                                                                        afternoonVol.timestamp = strDataTime
                                                                        ' Afternoon volume is stored as summed, without the
                                                                        ' rounding step that morning volume gets.
                                                                        afternoonVol.vol = decVol
                                                                        If (Not getDataVol5MDic.ContainsKey(afternoonVol.timestamp)) Then
                                                                            getDataVol5M.Add(afternoonVol)
                                                                            getDataVol5MDic.Add(afternoonVol.timestamp, afternoonVol)
                                                                        End If
                                                                        strLatestTime = strDataTime
                                                                        ' Without login the newest afternoon volume bucket
                                                                        ' becomes the reported latest time.
                                                                        If (Not getAdhocData) Then
                                                                            dataSymbol.latest_timestamp = strLatestTime
                                                                        End If
                                                                    Next
                                                                End If
                                                            End Using
                                                            debugstring.Append(_biz.SQL_Log(strSqlStartTime, _biz.strDB_PRS_NAME, strSql))
                                                            debugstring.AppendLine()
                                                        End If
                                                    End If
                                                End If

                                                ' dataSymbol is new for each symbol, so these lists
                                                ' start empty and receive exactly this symbol's
                                                ' points.
                                                If (dataSymbol.close_records Is Nothing) Then
                                                    dataSymbol.close_records = New List(Of Data_Chart.GetChartDataForMarketSetRecordClose)
                                                End If
                                                ' Every symbol's chart lists are copied here before
                                                ' they are cleared for the next symbol.
                                                dataSymbol.close_records.AddRange(getDataClosePrice5M)
                                                If (dataSymbol.vol_records Is Nothing) Then
                                                    dataSymbol.vol_records = New List(Of Data_Chart.GetChartDataForMarketSetRecordVol)
                                                End If
                                                dataSymbol.vol_records.AddRange(getDataVol5M)
                                                ' With no traded value or volume on the day, open,
                                                ' high, low and breadth would only repeat stale or
                                                ' default figures, so they are zeroed. last, prev
                                                ' and chg are kept.
                                                If (dataSymbol.acc_val <= 0 OrElse dataSymbol.acc_vol <= 0) Then
                                                    dataSymbol.high = 0
                                                    dataSymbol.low = 0
                                                    dataSymbol.open = 0
                                                    dataSymbol.up_number = 0
                                                    dataSymbol.down_number = 0
                                                    dataSymbol.no_chg_number = 0
                                                End If
                                                ' The break bounds are reported for every charted
                                                ' symbol, whether a gap was drawn or not.
                                                dataSymbol.close_start_break_timestamp = strLastTradingDate & " " & breakStartTime
                                                dataSymbol.close_end_break_timestamp = strLastTradingDate & " " & breakEndTime
                                                dataSymbol.vol_start_break_timestamp = strLastTradingDate & " " & breakStartTime
                                                dataSymbol.vol_end_break_timestamp = strLastTradingDate & " " & breakEndTime
                                                If (result.data.chart_data Is Nothing) Then
                                                    result.data.chart_data = New Data_Chart.GetChartDataForMarketSetData
                                                End If
                                                If (result.data.chart_data.symbols Is Nothing) Then
                                                    result.data.chart_data.symbols = New List(Of Data_Chart.GetChartDataForMarketSetDataSymbol)
                                                End If
                                                ' Symbols are appended in the order they were
                                                ' requested.
                                                result.data.chart_data.symbols.Add(dataSymbol)
                                                ' Only the first charted symbol sets the shared
                                                ' status list.
                                                If (result.data.chart_data.market_status Is Nothing) Then
                                                    result.data.chart_data.market_status = getMarketStatus
                                                End If
                                                ' Success is marked as soon as one symbol is
                                                ' charted, even when a later symbol is unknown.
                                                result.status = True
                                            Case Else
                                                ' Unknown or non-index symbols add nothing to
                                                ' chart_data.
                                                result.msg = "Please correct your symbol !"
                                        End Select
                                    End If
                                Next
                            End If

                            'pull nvdr and ranking
                            If (oParam.pullhtml02) Then
                                'nvdr net buy
                                strSql = "select s.boardlot, acc.symbol as symbol, acc.closeprice_before as close_price_before, acc.summary_acc_nvdr as acc_val, l.excprice as last, l.priorcloseprice as prev, l.ceiling as ceiling, l.floor as floor, acc.timestamp as timestamp "
                                strSql &= "from tbl_trans_accumulate_nvdr acc left join LE l on(l.share=acc.symbol) left join SU s on(l.share=s.share and l.secnum=s.secnum) "
                                ' Period '1' only. Net buy is the largest positive accumulated
                                ' value, and net sell below is the most negative one. With no
                                ' matching row the ranking object is still returned, with its
                                ' fields unset.
                                strSql &= "where acc.summary_acc_nvdr>0 and acc.period='1' "
                                strSql &= "order by acc.summary_acc_nvdr desc "
                                strSql &= "limit 1;"
                                strSql = strSql.Trim()
                                strSqlStartTime = ""
                                strSqlStartTime = Now.ToString("yyyy-MM-dd HH:mm:ss.fff", oGlobalCulture)
                                Using dtNvdrBuy As DataTable = connPRS.ExecuteToDataTable(_biz.strDB_PRS_NAME, strSql)
                                    If (dtNvdrBuy IsNot Nothing AndAlso dtNvdrBuy.Rows.Count > 0) Then
                                        For Each drNvdrBuy As DataRow In dtNvdrBuy.Rows
                                            ' With limit 1 this block runs at most once. The type
                                            ' fields are set only when a row exists.
                                            With rankBuy
                                                .nvdr_ranking_type = "NVDR_NET_BUY"
                                                .nvdr_ranking_type_desc = "NET BUY"
                                                If (drNvdrBuy("symbol") IsNot DBNull.Value) Then
                                                    .symbol = CStr(drNvdrBuy("symbol"))
                                                End If
                                                If (drNvdrBuy("last") IsNot DBNull.Value) Then
                                                    ' Prices are rounded by formatting the Decimal as
                                                    ' text and parsing it back as Double, which keeps
                                                    ' two decimals.
                                                    .last = CDbl(CDec(drNvdrBuy("last")).ToString("#,##0.00"))
                                                End If
                                                If (drNvdrBuy("prev") IsNot DBNull.Value) Then
                                                    .prev = CDbl(CDec(drNvdrBuy("prev")).ToString("#,##0.00"))
                                                End If
                                                If (drNvdrBuy("close_price_before") IsNot DBNull.Value) Then
                                                    dblClosePriceBefore = CDbl(CDec(drNvdrBuy("close_price_before")).ToString("#,##0.00"))
                                                End If
                                                ' Change here is prior close minus the stored
                                                ' closeprice_before, not last minus prev. Example:
                                                ' prev 25.50 and before 25.00 give chg 0.50 and pchg
                                                ' 2.00. pchg is computed only when both are nonzero.
                                                .chg = .prev - dblClosePriceBefore
                                                If (.chg <> 0 AndAlso dblClosePriceBefore <> 0) Then
                                                    .pchg = .chg * 100 / dblClosePriceBefore
                                                End If
                                                If (drNvdrBuy("boardlot") IsNot DBNull.Value) Then
                                                    .boardlot = CDec(drNvdrBuy("boardlot"))
                                                End If
                                                ' Both change figures are rounded after they are
                                                ' computed, so pchg comes from the unrounded change.
                                                .chg = CDbl(.chg.ToString("#,##0.00"))
                                                .pchg = CDbl(CDec(.pchg).ToString("#,##0.00"))
                                                If (drNvdrBuy("ceiling") IsNot DBNull.Value) Then
                                                    .ceiling = CDbl(CDec(drNvdrBuy("ceiling")).ToString("#,##0.00"))
                                                End If
                                                If (drNvdrBuy("floor") IsNot DBNull.Value) Then
                                                    .floor = CDbl(CDec(drNvdrBuy("floor")).ToString("#,##0.00"))
                                                End If
                                                If (drNvdrBuy("acc_val") IsNot DBNull.Value) Then
                                                    .acc_val = CDec(drNvdrBuy("acc_val"))
                                                End If
                                                If (drNvdrBuy("timestamp") IsNot DBNull.Value) Then
                                                    .timestamp = _biz.GetDtDbFormat(drNvdrBuy, "timestamp")
                                                    If (.timestamp <> "" AndAlso IsDate(.timestamp)) Then
                                                        ' NVDR stamps are returned as dd/MM/yyyy, unlike the
                                                        ' yyyy-MM-dd HH:mm:ss stamps of the chart section.
                                                        .timestamp = CDate(.timestamp).ToString("dd/MM/yyyy")
                                                    End If
                                                End If
                                            End With
                                        Next
                                    End If
                                End Using
                                debugstring.Append(_biz.SQL_Log(strSqlStartTime, _biz.strDB_PRS_NAME, strSql))
                                debugstring.AppendLine()

                                'nvdr net sell
                                strSql = "select s.boardlot, acc.symbol as symbol, acc.closeprice_before as close_price_before, acc.summary_acc_nvdr as acc_val, l.excprice as last, l.priorcloseprice as prev, l.ceiling as ceiling, l.floor as floor, acc.timestamp as timestamp "
                                strSql &= "from tbl_trans_accumulate_nvdr acc left join LE l on(l.share=acc.symbol) left join SU s on(l.share=s.share and l.secnum=s.secnum) "
                                strSql &= "where acc.summary_acc_nvdr<0 and acc.period='1' "
                                strSql &= "order by acc.summary_acc_nvdr asc "
                                strSql &= "limit 1;"
                                strSql = strSql.Trim()
                                strSqlStartTime = ""
                                strSqlStartTime = Now.ToString("yyyy-MM-dd HH:mm:ss.fff", oGlobalCulture)
                                Using dtNvdrSell As DataTable = connPRS.ExecuteToDataTable(_biz.strDB_PRS_NAME, strSql)
                                    If (dtNvdrSell IsNot Nothing AndAlso dtNvdrSell.Rows.Count > 0) Then
                                        For Each drNvdrSell As DataRow In dtNvdrSell.Rows
                                            With rankSell
                                                .nvdr_ranking_type = "NVDR_NET_SELL"
                                                .nvdr_ranking_type_desc = "NET SELL"
                                                If (drNvdrSell("symbol") IsNot DBNull.Value) Then
                                                    .symbol = CStr(drNvdrSell("symbol"))
                                                End If
                                                If (drNvdrSell("last") IsNot DBNull.Value) Then
                                                    .last = CDbl(CDec(drNvdrSell("last")).ToString("#,##0.00"))
                                                End If
                                                If (drNvdrSell("boardlot") IsNot DBNull.Value) Then
                                                    .boardlot = CDec(drNvdrSell("boardlot"))
                                                End If
                                                If (drNvdrSell("prev") IsNot DBNull.Value) Then
                                                    .prev = CDbl(CDec(drNvdrSell("prev")).ToString("#,##0.00"))
                                                End If
                                                If (drNvdrSell("close_price_before") IsNot DBNull.Value) Then
                                                    dblClosePriceBefore = CDbl(CDec(drNvdrSell("close_price_before")).ToString("#,##0.00"))
                                                End If
                                                .chg = .prev - dblClosePriceBefore
                                                If (.chg <> 0 AndAlso dblClosePriceBefore <> 0) Then
                                                    .pchg = .chg * 100 / dblClosePriceBefore
                                                End If
                                                .chg = CDbl(.chg.ToString("#,##0.00"))
                                                .pchg = CDbl(CDec(.pchg).ToString("#,##0.00"))
                                                If (drNvdrSell("ceiling") IsNot DBNull.Value) Then
                                                    .ceiling = CDbl(CDec(drNvdrSell("ceiling")).ToString("#,##0.00"))
                                                End If
                                                If (drNvdrSell("floor") IsNot DBNull.Value) Then
                                                    .floor = CDbl(CDec(drNvdrSell("floor")).ToString("#,##0.00"))
                                                End If
                                                If (drNvdrSell("acc_val") IsNot DBNull.Value) Then
                                                    .acc_val = CDec(drNvdrSell("acc_val"))
                                                End If
                                                If (drNvdrSell("timestamp") IsNot DBNull.Value) Then
                                                    .timestamp = _biz.GetDtDbFormat(drNvdrSell, "timestamp")
                                                    If (.timestamp <> "" AndAlso IsDate(.timestamp)) Then
                                                        .timestamp = CDate(.timestamp).ToString("dd/MM/yyyy")
                                                    End If
                                                End If
                                            End With
                                        Next
                                    End If
                                End Using
                                debugstring.Append(_biz.SQL_Log(strSqlStartTime, _biz.strDB_PRS_NAME, strSql))
                                debugstring.AppendLine()

                                'percent compare volume ranking
                                strSql = ""
                                ' The percent-compare query is built only when strdate is empty.
                                If (getDataStartDateParam = "") Then
                                    If (Not getExcludeDW) Then
                                        ' Example with only avgval5 at its default: the WHERE
                                        ' clause ends in " and l.accvolume>0 and l.avgval5>=10000
                                        ' and l.priorcloseprice<>0 and l.accvolume<>0", and the
                                        ' top five by comp_vol come back.
                                        strSql &= "select s.boardlot, l.share as symbol, l.avgvol5, l.priorcloseprice as prev, l.comp_vol as pcmpr, l.excprice as last, s.ceiling, s.floor "
                                        strSql &= "from LE l, SU s "
                                        ' Rows with comp_vol equal to 99999, a zero prior close or
                                        ' no volume are left out, so the ranking and the percent
                                        ' filters never divide by a zero prior close. The top five
                                        ' are ranked by comp_vol, with ties going to the higher
                                        ' volume.
                                        strSql &= "where l.secnum=s.secnum and s.share=l.share " & condForPcmpr & " and l.comp_vol<>99999 and s.delist<>'D' and s.npg='' and l.accvolume>0" & condForAvgval5 & " and l.priorcloseprice<>0" & condForChg & " and l.accvolume<>0" & condForBuyvol & condForSellvol & " "
                                        strSql &= "order by l.comp_vol desc, l.accvolume "
                                        strSql &= "desc limit 5;"
                                    Else
                                        strSql &= "select s.boardlot, l.share as symbol, l.avgvol5, l.priorcloseprice as prev, l.comp_vol as pcmpr, l.excprice as last, s.ceiling, s.floor "
                                        strSql &= "from LE l, SU s "
                                        ' With excludeDW the share types 'V', 'DWC' and 'DWP' are
                                        ' also left out. This is the default.
                                        strSql &= "where l.secnum=s.secnum and l.share=s.share " & condForPcmpr & " and l.comp_vol<>99999 and s.delist<>'D' and s.npg='' and (s.sharetype<>'V' and s.sharetype<>'DWC' and s.sharetype<>'DWP') and l.accvolume>0" & condForAvgval5 & " and l.priorcloseprice<>0" & condForChg & " and l.accvolume<>0" & condForBuyvol & condForSellvol & " "
                                        strSql &= "order by l.comp_vol desc, l.accvolume desc "
                                        strSql &= "limit 5;"
                                    End If
                                End If
                                strSql = strSql.Trim()
                                strSqlStartTime = ""
                                strSqlStartTime = Now.ToString("yyyy-MM-dd HH:mm:ss.fff", oGlobalCulture)
                                Using dtPcmpr As DataTable = connPRS.ExecuteToDataTable(_biz.strDB_PRS_NAME, strSql)
                                    If (dtPcmpr IsNot Nothing AndAlso dtPcmpr.Rows.Count > 0) Then
                                        For Each drPcmpr As DataRow In dtPcmpr.Rows
                                            ' Each returned row becomes one ranking entry in query
                                            ' order. percent_cmpr therefore holds at most five
                                            ' symbols, highest comp_vol first.
                                            Dim pcmprSymbol As New Data_Ranking.GetMarketPcmprRankingSymbol
                                            With pcmprSymbol
                                                If (drPcmpr("symbol") IsNot DBNull.Value) Then
                                                    .symbol = CStr(drPcmpr("symbol"))
                                                End If
                                                If (drPcmpr("last") IsNot DBNull.Value) Then
                                                    .last = CDbl(CDec(drPcmpr("last")).ToString("#,##0.00"))
                                                End If
                                                If (drPcmpr("prev") IsNot DBNull.Value) Then
                                                    .prev = CDbl(CDec(drPcmpr("prev")).ToString("#,##0.00"))
                                                End If
                                                ' Change here is last minus prior close. Example:
                                                ' last 10.40 and prev 10.00 give chg 0.40 and pchg
                                                ' 4.00.
                                                .chg = .last - .prev
                                                If (.chg <> 0 AndAlso .prev <> 0) Then
                                                    .pchg = .chg * 100 / .prev
                                                End If
                                                .chg = CDbl(.chg.ToString("#,##0.00"))
                                                .pchg = CDbl(CDec(.pchg).ToString("#,##0.00"))
                                                If (drPcmpr("ceiling") IsNot DBNull.Value) Then
                                                    .ceiling = CDbl(CDec(drPcmpr("ceiling")).ToString("#,##0.00"))
                                                End If
                                                If (drPcmpr("floor") IsNot DBNull.Value) Then
                                                    .floor = CDbl(CDec(drPcmpr("floor")).ToString("#,##0.00"))
                                                End If
                                                If (drPcmpr("avgvol5") IsNot DBNull.Value) Then
                                                    .avg_vol5 = CDec(drPcmpr("avgvol5"))
                                                End If
                                                If (drPcmpr("boardlot") IsNot DBNull.Value) Then
                                                    .boardlot = CDec(drPcmpr("boardlot"))
                                                End If
                                                If (drPcmpr("pcmpr") IsNot DBNull.Value) Then
                                                    ' pcmpr is comp_vol rounded to two decimals.
                                                    .pcmpr = CDbl(CDec(drPcmpr("pcmpr")).ToString("#,##0.00"))
                                                End If
                                                rankPcmpr.Add(pcmprSymbol)
                                            End With
                                        Next
                                    End If
                                End Using
                                debugstring.Append(_biz.SQL_Log(strSqlStartTime, _biz.strDB_PRS_NAME, strSql))
                                debugstring.AppendLine()

                                If (result.data.ranking_data Is Nothing) Then
                                    result.data.ranking_data = New Data_Ranking.GetMarketRankingData
                                End If
                                ' The three ranking results are stored together. percent_cmpr is
                                ' the list made up front, so it is empty rather than Nothing when
                                ' no row qualified.
                                result.data.ranking_data.nvdr_net_buy = rankBuy
                                result.data.ranking_data.nvdr_net_sell = rankSell
                                result.data.ranking_data.percent_cmpr = rankPcmpr
                            End If
                            'end pull nvdr

                            If (oParam.pullhtml03) Then
                                'start get Status and Last status for TFEX
                                strSql = "select marketstatus, status_desc "
                                strSql &= "from ref_3i "
                                strSql &= "order by marketstatus asc;"
                                strSql = strSql.Trim()
                                strSqlStartTime = ""
                                strSqlStartTime = Now.ToString("yyyy-MM-dd HH:mm:ss.fff", oGlobalCulture)
                                Using dtMarketStatusTfex As DataTable = connTfex.ExecuteToDataTable(_biz.strDB_TFEX_NAME, strSql)
                                    If (dtMarketStatusTfex IsNot Nothing AndAlso dtMarketStatusTfex.Rows.Count > 0) Then
                                        For Each drMarketStatusTfex As DataRow In dtMarketStatusTfex.Rows
                                            Dim marketStatusTfex As New Data_TFEXList.GetMarketDataTfexListMarketStatus
                                            With marketStatusTfex
                                                If (Not IsDBNull(drMarketStatusTfex("marketstatus"))) Then
                                                    .status_code = CStr(drMarketStatusTfex("marketstatus"))
                                                End If
                                                If (Not IsDBNull(drMarketStatusTfex("status_desc"))) Then
                                                    .status_description = CStr(drMarketStatusTfex("status_desc"))
                                                End If
                                            End With
                                            If (marketStatus3i Is Nothing) Then
                                                marketStatus3i = New List(Of Data_TFEXList.GetMarketDataTfexListMarketStatus)
                                            End If
                                            ' Keeps ref_3i order, sorted by status code, for the
                                            ' returned status list.
                                            marketStatus3i.Add(marketStatusTfex)
                                        Next
                                    End If
                                End Using
                                debugstring.Append(_biz.SQL_Log(strSqlStartTime, _biz.strDB_TFEX_NAME, strSql))
                                debugstring.AppendLine()

                                ' Needs at least one ref_3i row. Otherwise marketStatus3i stays
                                ' Nothing, this loop throws, and the request ends in the Catch.
                                For Each unitMarketStatus In marketStatus3i
                                    ' The first description per status code wins.
                                    If (Not dicMarketStatus3I.ContainsKey(unitMarketStatus.status_code)) Then
                                        dicMarketStatus3I.Add(unitMarketStatus.status_code, unitMarketStatus.status_description)
                                    End If
                                Next
                                'end get Status and Last status for TFEX

                                'get round sc status
                                strSql = "select productid as instrumentclassid, marketstatus "
                                strSql &= "from sc_3i;"
                                strSql = strSql.Trim()
                                strSqlStartTime = ""
                                strSqlStartTime = Now.ToString("yyyy-MM-dd HH:mm:ss.fff", oGlobalCulture)
                                Using dtRoundByInstrumentClassId As DataTable = connTfex.ExecuteToDataTable(_biz.strDB_TFEX_NAME, strSql)
                                    If (dtRoundByInstrumentClassId IsNot Nothing AndAlso dtRoundByInstrumentClassId.Rows.Count > 0) Then
                                        For Each drRound As DataRow In dtRoundByInstrumentClassId.Rows
                                            ' Rows with a null id or status are skipped, and the
                                            ' first status per id wins.
                                            If ((Not IsDBNull(drRound("instrumentclassid"))) AndAlso (Not IsDBNull(drRound("marketstatus"))) AndAlso (Not dicRefMarketStatus3I.ContainsKey(CStr(drRound("instrumentclassid"))))) Then
                                                dicRefMarketStatus3I.Add(CStr(drRound("instrumentclassid")), CStr(drRound("marketstatus")))
                                            End If
                                        Next
                                    End If
                                End Using
                                debugstring.Append(_biz.SQL_Log(strSqlStartTime, _biz.strDB_TFEX_NAME, strSql))
                                debugstring.AppendLine()
                                'end get round sc status

                                'add Tfex symbol list
                                Dim addTfex As New Data_TFEXList.GetMarketDataTfexListSymbolItem
                                ' Root of the TFEX tree. It holds level two (groups), then level
                                ' three (instrument classes), then level four (sub-groups).
                                With addTfex
                                    .instrument_class_id = "ALL"
                                    .symbol = "TFEX"
                                    .title = "Thailand Future Exchange"
                                End With
                                ' Group types in ascending order become the level-two nodes of the
                                ' TFEX tree.
                                strSql = "select mi.instrumentgrouptype, mi.instrumentgrouptype_name "
                                strSql &= "from tbl_master_instrumentgrouptype_ref mi "
                                strSql &= "order by mi.instrumentgrouptype asc;"
                                strSql = strSql.Trim()
                                strSqlStartTime = ""
                                strSqlStartTime = Now.ToString("yyyy-MM-dd HH:mm:ss.fff", oGlobalCulture)
                                Using dtListInstrumentclassIdByGroup As DataTable = connTfex.ExecuteToDataTable(_biz.strDB_TFEX_NAME, strSql)
                                    If (dtListInstrumentclassIdByGroup IsNot Nothing AndAlso dtListInstrumentclassIdByGroup.Rows.Count > 0) Then
                                        For Each drGroup As DataRow In dtListInstrumentclassIdByGroup.Rows
                                            ' The id and name variables are not reset per row, so
                                            ' a null column keeps the previous row's value.
                                            If (drGroup("instrumentgrouptype") IsNot DBNull.Value) Then
                                                getInstrumentClassId = CStr(drGroup("instrumentgrouptype"))
                                            End If
                                            If (drGroup("instrumentgrouptype_name") IsNot DBNull.Value) Then
                                                getDataSymbol = CStr(drGroup("instrumentgrouptype_name"))
                                            End If
                                            'add level2 symbol list
                                            strSymbolTitle = "Total " & getDataSymbol.Trim()
                                            Dim addTfexForGroup As New Data_TFEXList.GetMarketDataTfexListSymbolItem
                                            With addTfexForGroup
                                                .title = strSymbolTitle
                                                .symbol = getDataSymbol
                                                .instrument_class_id = getInstrumentClassId
                                            End With
                                            If (dicTFEXInstrumentclassGroup Is Nothing) Then
                                                dicTFEXInstrumentclassGroup = New Dictionary(Of String, Data_TFEXList.GetMarketDataTfexListSymbolItem)
                                            End If
                                            ' Group types must be unique. A repeated
                                            ' instrumentgrouptype makes Add throw and ends the
                                            ' request in the Catch.
                                            dicTFEXInstrumentclassGroup.Add(addTfexForGroup.instrument_class_id, addTfexForGroup)
                                            'end add level2 symbol list
                                        Next
                                    End If
                                End Using
                                debugstring.Append(_biz.SQL_Log(strSqlStartTime, _biz.strDB_TFEX_NAME, strSql))
                                debugstring.AppendLine()

                                'get instrumentclass by group
                                For Each unitTfexGroup In dicTFEXInstrumentclassGroup.Values
                                    ' Per-group lookup of level-three nodes keyed by instrument
                                    ' class id. A new one is built for every group.
                                    Dim dicTfexSymbol As Dictionary(Of String, Data_TFEXList.GetMarketDataTfexListSymbolItem) = Nothing

                                    Dim dataTfexSymbol As Data_TFEXList.GetMarketDataTfexListSymbolItem = Nothing
                                    'add level3 symbol list
                                    dataTfexSymbol = unitTfexGroup.clone()
                                    getInstrumentClassId = dataTfexSymbol.instrument_class_id
                                    If (addTfex.symbols Is Nothing) Then
                                        addTfex.symbols = New List(Of Data_TFEXList.GetMarketDataTfexListSymbolItem)
                                    End If
                                    addTfex.symbols.Add(dataTfexSymbol)

                                    strSql = "select tmg.market_grouptype_id, tmg.instrumentclassid, tmg.instrumenttype_name, tmg.special as is_special, tmg.ref_market_status "
                                    strSql &= "from tbl_trans_market_grouptype_ref tmg "
                                    ' getInstrumentClassId still holds the group type here. The
                                    ' row loop below overwrites it with each row's class id.
                                    strSql &= "where tmg.instrumentgrouptype='" & getInstrumentClassId & "' "
                                    strSql &= "order by tmg.market_grouptype_id asc;"
                                    strSql = strSql.Trim()
                                    strSqlStartTime = ""
                                    strSqlStartTime = Now.ToString("yyyy-MM-dd HH:mm:ss.fff", oGlobalCulture)
                                    Using dtListInstrumentclassIdByGroupId As DataTable = connTfex.ExecuteToDataTable(_biz.strDB_TFEX_NAME, strSql)
                                        If (dtListInstrumentclassIdByGroupId IsNot Nothing AndAlso dtListInstrumentclassIdByGroupId.Rows.Count > 0) Then
                                            For Each drMarketGroupType As DataRow In dtListInstrumentclassIdByGroupId.Rows
                                                ' Per-row flags are reset, so a row without a
                                                ' special mark or reference status does not inherit
                                                ' the previous row's.
                                                isSpecial = False
                                                getRefStatusCode = ""
                                                If (drMarketGroupType("instrumentclassid") IsNot DBNull.Value) Then
                                                    getInstrumentClassId = CStr(drMarketGroupType("instrumentclassid"))
                                                End If
                                                If (drMarketGroupType("instrumenttype_name") IsNot DBNull.Value) Then
                                                    getDataSymbol = CStr(drMarketGroupType("instrumenttype_name"))
                                                    strSymbolTitle = getDataSymbol
                                                End If
                                                If (drMarketGroupType("ref_market_status") IsNot DBNull.Value) Then
                                                    getRefStatusCode = CStr(drMarketGroupType("ref_market_status"))
                                                End If
                                                ' Only "Y", after trim and uppercase, marks the item
                                                ' as special.
                                                If (drMarketGroupType("is_special") IsNot DBNull.Value AndAlso drMarketGroupType("is_special").ToString().Trim().ToUpper() = "Y") Then
                                                    isSpecial = True
                                                End If
                                                'get roundsc
                                                hasRefMarketStatus = True
                                                ' An empty ref_market_status falls back to the
                                                ' instrument class id. That id then serves both as
                                                ' the marketcode filter of the symbol query and as
                                                ' the key for the round status lookup.
                                                If (getRefStatusCode = "") Then
                                                    hasRefMarketStatus = False
                                                    getRefStatusCode = getInstrumentClassId
                                                End If
                                                'end get roundsc

                                                'add level3 symbol list
                                                Dim addTfexForDic As New Data_TFEXList.GetMarketDataTfexListSymbolItem
                                                With addTfexForDic
                                                    .title = strSymbolTitle
                                                    .symbol = getDataSymbol
                                                    .instrument_class_id = getInstrumentClassId
                                                    .ref_status_code = getRefStatusCode
                                                    .is_special = isSpecial
                                                End With
                                                If (dicTfexSymbol Is Nothing) Then
                                                    dicTfexSymbol = New Dictionary(Of String, Data_TFEXList.GetMarketDataTfexListSymbolItem)
                                                End If
                                                ' Instrument class ids must be unique within a
                                                ' group, or Add throws.
                                                dicTfexSymbol.Add(addTfexForDic.instrument_class_id, addTfexForDic)
                                                'end add level3 symbol list

                                                'get loop symbol
                                                strSql = "select s.instrumentclassid, s.symbol, s.instrumentgrouptype, s.instrumenttypeid, s.underlyingid "
                                                strSql &= "from su_3m s, ts_3n t "

                                                ' For group 'O' the instrumentclassid filter is left
                                                ' out even with a reference status, so every option
                                                ' series of that marketcode competes for the single
                                                ' default below.
                                                If (hasRefMarketStatus) Then
                                                    If (dataTfexSymbol.instrument_class_id = "O") Then
                                                        ' lasttradingdate is stored as ddMMyyyy text.
                                                        ' Characters 5 to 8 give the year, 3 to 4 the month
                                                        ' and 1 to 2 the day, rebuilt as yyyy-MM-dd. Only
                                                        ' series whose last trading date is today or later
                                                        ' are candidates.
                                                        strSql &= "where s.symbol=t.symbol and unix_timestamp(date_format(concat(mid(s.lasttradingdate,5,4),'-',mid(s.lasttradingdate,3,2),'-',mid(s.lasttradingdate,1,2)),'%Y-%m-%d'))>=unix_timestamp(curdate()) and s.instrumentgrouptype='" & dataTfexSymbol.instrument_class_id & "' and s.marketcode='" & addTfexForDic.ref_status_code & "' "
                                                    Else
                                                        ' Other groups with a reference status narrow the
                                                        ' candidates to the instrument class as well as to
                                                        ' the marketcode.
                                                        strSql &= "where s.symbol=t.symbol and unix_timestamp(date_format(concat(mid(s.lasttradingdate,5,4),'-',mid(s.lasttradingdate,3,2),'-',mid(s.lasttradingdate,1,2)),'%Y-%m-%d'))>=unix_timestamp(curdate()) and s.instrumentgrouptype='" & dataTfexSymbol.instrument_class_id & "' and s.marketcode='" & addTfexForDic.ref_status_code & "' and s.instrumentclassid='" & addTfexForDic.instrument_class_id & "' "
                                                    End If
                                                Else
                                                    ' Without a reference status, the marketcode filter
                                                    ' uses the instrument class id that the fallback
                                                    ' above copied in.
                                                    strSql &= "where s.symbol=t.symbol and unix_timestamp(date_format(concat(mid(s.lasttradingdate,5,4),'-',mid(s.lasttradingdate,3,2),'-',mid(s.lasttradingdate,1,2)),'%Y-%m-%d'))>=unix_timestamp(curdate()) and s.instrumentgrouptype='" & dataTfexSymbol.instrument_class_id & "' and s.marketcode='" & addTfexForDic.ref_status_code & "' "
                                                End If

                                                ' Only the 'TXM' and 'TXS' references rank by traded
                                                ' volume before open interest. All others rank by
                                                ' open interest alone.
                                                If (dataTfexSymbol.instrument_class_id = "F") Then
                                                    Dim getRefSymbol As String = addTfexForDic.ref_status_code
                                                    If (getRefSymbol = "TXM" OrElse getRefSymbol = "TXS") Then
                                                        strSql &= "order by t.totalvolume desc, t.openinterest desc "
                                                    Else
                                                        strSql &= "order by t.openinterest desc "
                                                    End If
                                                Else
                                                    strSql &= "order by t.openinterest desc "
                                                End If
                                                ' Group 'O' keeps one default symbol and a fixed
                                                ' title. Every other group keeps the top two.
                                                If (dataTfexSymbol.instrument_class_id = "O") Then
                                                    strSql &= "limit 1;"
                                                    ' Group 'O' nodes carry this fixed title in place of
                                                    ' the type name.
                                                    addTfexForDic.title = "SET50 Index Options"
                                                Else
                                                    strSql &= "limit 2;"
                                                End If
                                                strSql = strSql.Trim()
                                                strSymbolSqlStartTime = ""
                                                strSymbolSqlStartTime = Now.ToString("yyyy-MM-dd HH:mm:ss.fff", oGlobalCulture)
                                                Using dtdefaultSymbol As DataTable = connTfex.ExecuteToDataTable(_biz.strDB_TFEX_NAME, strSql)
                                                    If (dtdefaultSymbol IsNot Nothing AndAlso dtdefaultSymbol.Rows.Count > 0) Then
                                                        ' Each returned contract becomes a default symbol of
                                                        ' the level-three node, in ranked order: at most
                                                        ' two, or one for group 'O'.
                                                        For Each drDefaultSymbol As DataRow In dtdefaultSymbol.Rows
                                                            Dim defaultTfexSymbol As New Data_TFEXList.GetMarketDataTfexListDefaultSymbol
                                                            With defaultTfexSymbol
                                                                If (Not IsDBNull(drDefaultSymbol("symbol"))) Then
                                                                    .symbol = CStr(drDefaultSymbol("symbol"))
                                                                End If
                                                            End With
                                                            If (addTfexForDic.default_symbols Is Nothing) Then
                                                                addTfexForDic.default_symbols = New List(Of Data_TFEXList.GetMarketDataTfexListDefaultSymbol)
                                                            End If
                                                            addTfexForDic.default_symbols.Add(defaultTfexSymbol)
                                                        Next
                                                    End If
                                                End Using
                                                debugstring.Append(_biz.SQL_Log(strSymbolSqlStartTime, _biz.strDB_TFEX_NAME, strSql))
                                                debugstring.AppendLine()
                                                'end get loop symbol

                                                strSql = "select tsm.sub_market_grouptype_id, tsm.sub_market_grouptype_name, tsm.ref_market_status "
                                                strSql &= "from tbl_trans_sub_market_grouptype_ref tsm "
                                                ' Sub-groups are found by this row's
                                                ' market_grouptype_id and become level-four children
                                                ' of the node.
                                                strSql &= "where tsm.market_grouptype_id='" & drMarketGroupType("market_grouptype_id") & "' "
                                                strSql &= "order by tsm.sub_market_grouptype_id asc;"
                                                strSql = strSql.Trim()
                                                strSymbolSqlStartTime = ""
                                                strSymbolSqlStartTime = Now.ToString("yyyy-MM-dd HH:mm:ss.fff", oGlobalCulture)
                                                Using dtListInstrumentclassIdBySubGroupId As DataTable = connTfex.ExecuteToDataTable(_biz.strDB_TFEX_NAME, strSql)
                                                    If (dtListInstrumentclassIdBySubGroupId IsNot Nothing AndAlso dtListInstrumentclassIdBySubGroupId.Rows.Count > 0) Then
                                                        For Each drSubMarketGroupType As DataRow In dtListInstrumentclassIdBySubGroupId.Rows
                                                            Dim tfexSymbol As New Data_TFEXList.GetMarketDataTfexListSymbolItem
                                                            With tfexSymbol
                                                                ' The id and name variables carry over from earlier
                                                                ' rows when a column is null.
                                                                If (drSubMarketGroupType("sub_market_grouptype_id") IsNot DBNull.Value) Then
                                                                    getInstrumentClassId = CStr(drSubMarketGroupType("sub_market_grouptype_id"))
                                                                End If
                                                                If (drSubMarketGroupType("sub_market_grouptype_name") IsNot DBNull.Value) Then
                                                                    getDataSymbol = CStr(drSubMarketGroupType("sub_market_grouptype_name"))
                                                                    strSymbolTitle = CStr(drSubMarketGroupType("sub_market_grouptype_name"))
                                                                End If

                                                                'fixed options symbol
                                                                If (dataTfexSymbol.instrument_class_id = "O") Then
                                                                    ' Example: a sub-group named "put" in group 'O'
                                                                    ' becomes "Put Options", and "CALL" becomes "Call
                                                                    ' Options". Other names are kept as they are.
                                                                    Dim strOptionName As String = getDataSymbol.Trim().ToUpper()
                                                                    If (strOptionName = "Put".Trim().ToUpper()) Then
                                                                        getDataSymbol = "Put Options"
                                                                        strSymbolTitle = getDataSymbol
                                                                    ElseIf (strOptionName = "Call".Trim().ToUpper()) Then
                                                                        getDataSymbol = "Call Options"
                                                                        strSymbolTitle = getDataSymbol
                                                                    End If
                                                                End If

                                                                .instrument_class_id = getInstrumentClassId
                                                                .symbol = getDataSymbol
                                                                .title = strSymbolTitle

                                                                If (drSubMarketGroupType("ref_market_status") IsNot DBNull.Value) Then
                                                                    .ref_status_code = CStr(drSubMarketGroupType("ref_market_status"))
                                                                End If
                                                            End With
                                                            If (addTfexForDic.symbols Is Nothing) Then
                                                                addTfexForDic.symbols = New List(Of Data_TFEXList.GetMarketDataTfexListSymbolItem)
                                                            End If
                                                            addTfexForDic.symbols.Add(tfexSymbol)
                                                        Next
                                                    End If
                                                End Using
                                                debugstring.Append(_biz.SQL_Log(strSymbolSqlStartTime, _biz.strDB_TFEX_NAME, strSql))
                                                debugstring.AppendLine()
                                                'end add level3 symbol
                                            Next
                                        End If
                                    End Using
                                    debugstring.Append(_biz.SQL_Log(strSqlStartTime, _biz.strDB_TFEX_NAME, strSql))
                                    debugstring.AppendLine()
                                    'end get instrumentclass by group

                                    Dim getTodaySymbols As String = ""
                                    Dim sbTodaySymbolList As New System.Text.StringBuilder()
                                    ' Needs at least one tbl_trans_market_grouptype_ref row per
                                    ' group. Otherwise dicTfexSymbol stays Nothing and this loop
                                    ' throws.
                                    For Each unitTfexSubGroup In dicTfexSymbol.Values
                                        Dim loopTfexSymbol = unitTfexSubGroup
                                        If (loopTfexSymbol IsNot Nothing AndAlso loopTfexSymbol.default_symbols IsNot Nothing AndAlso loopTfexSymbol.default_symbols.Count > 0) Then
                                            For Each unitTfexDefaultSymbol In loopTfexSymbol.default_symbols
                                                ' Symbols are quoted into an IN list for the price
                                                ' query.
                                                sbTodaySymbolList.Append("'" & unitTfexDefaultSymbol.symbol & "', ")
                                                If (Not dicTFEXDefaultSymbol.ContainsKey(unitTfexDefaultSymbol.symbol)) Then
                                                    dicTFEXDefaultSymbol.Add(unitTfexDefaultSymbol.symbol, unitTfexDefaultSymbol)
                                                End If
                                            Next
                                        End If
                                    Next
                                    ' Trimming removes the last space and leaves a trailing comma,
                                    ' which the next step cuts off.
                                    getTodaySymbols = sbTodaySymbolList.ToString().Trim()
                                    ' Groups with no current default symbols skip the price query.
                                    If (getTodaySymbols <> "") Then
                                        ' Drops the trailing comma left by the loop. Example:
                                        ' "'S1', 'S2', " is trimmed to "'S1', 'S2',", then cut and
                                        ' trimmed to "'S1', 'S2'".
                                        getTodaySymbols = Trim(getTodaySymbols.Substring(0, getTodaySymbols.Length - 1))

                                        ' Current prices for the group's default contracts, joined
                                        ' to settlement data and limited to contracts whose last
                                        ' trading date is today or later.
                                        strSql = "select l.symbol, t.status, l.last as last, l.chg as chg, l.accumvolume as acc_vol, l.timestamp as timestamp, t.openinterest as openinterest, t.priorsettle as priorsettle, t.settle as settle, t.ceiling, t.floor "
                                        strSql &= "from le_3s l left join ts_3n t on (l.symbol=t.symbol) left join su_3m s on (l.symbol=s.symbol) "
                                        strSql &= "where l.symbol in(" & getTodaySymbols & ") and unix_timestamp(date_format(concat(mid(s.lasttradingdate,5,4),'-',mid(s.lasttradingdate,3,2),'-',mid(s.lasttradingdate,1,2)),'%Y-%m-%d'))>=unix_timestamp(curdate());"
                                        strSql = strSql.Trim()
                                        strSqlStartTime = ""
                                        strSqlStartTime = Now.ToString("yyyy-MM-dd HH:mm:ss.fff", oGlobalCulture)
                                        Using dtSymbolFortfex As DataTable = connTfex.ExecuteToDataTable(_biz.strDB_TFEX_NAME, strSql)
                                            If (dtSymbolFortfex IsNot Nothing AndAlso dtSymbolFortfex.Rows.Count > 0) Then
                                                For Each drSymbolTfex As DataRow In dtSymbolFortfex.Rows
                                                    ' Per-row values are reset, so a null ceiling, floor
                                                    ' or status reads as zero or empty rather than as
                                                    ' the previous contract's value.
                                                    getTfexStatus = ""
                                                    getCeiling = CStr(0)
                                                    getFloor = CStr(0)
                                                    ' The dictionary holds the first default-symbol
                                                    ' object seen for each symbol. A symbol that is a
                                                    ' default in two sub-groups gets prices only on that
                                                    ' first object, and the copy in the other sub-group
                                                    ' keeps its empty fields.
                                                    If (dicTFEXDefaultSymbol.ContainsKey(CStr(drSymbolTfex("symbol")))) Then
                                                        Dim tfexDataSymbol = dicTFEXDefaultSymbol(CStr(drSymbolTfex("symbol")))
                                                        With tfexDataSymbol
                                                            If (Not IsDBNull(drSymbolTfex("ceiling"))) Then
                                                                getCeiling = CStr(drSymbolTfex("ceiling"))
                                                            End If
                                                            If (Not IsDBNull(drSymbolTfex("floor"))) Then
                                                                getFloor = CStr(drSymbolTfex("floor"))
                                                            End If
                                                            ' Ceiling and floor go to text and back in the
                                                            ' current culture, so a row without them reports 0.
                                                            .ceiling = CDbl(getCeiling)
                                                            .floor = CDbl(getFloor)
                                                            If (Not IsDBNull(drSymbolTfex("chg"))) Then
                                                                .chg = CDec(CDec(drSymbolTfex("chg")).ToString("#,##0.00"))
                                                            End If
                                                            If (Not IsDBNull(drSymbolTfex("last"))) Then
                                                                .last = CDbl(CDec(drSymbolTfex("last")).ToString("#,##0.00"))
                                                            End If
                                                            If (Not IsDBNull(drSymbolTfex("settle"))) Then
                                                                .settle = CDbl(CDec(drSymbolTfex("settle")).ToString("#,##0.00"))
                                                            End If
                                                            If (Not IsDBNull(drSymbolTfex("priorsettle"))) Then
                                                                .prior_settle = CDbl(CDec(drSymbolTfex("priorsettle")).ToString("#,##0.00"))
                                                            End If
                                                            If (Not IsDBNull(drSymbolTfex("acc_vol"))) Then
                                                                .acc_vol = CDec(drSymbolTfex("acc_vol"))
                                                            End If
                                                            If (Not IsDBNull(drSymbolTfex("status"))) Then
                                                                getTfexStatus = CStr(drSymbolTfex("status"))
                                                            End If

                                                            'settle price is used only for settled status
                                                            If (getTfexStatus <> "" AndAlso getTfexStatus <> "SM" AndAlso getTfexStatus <> "FS") Then
                                                                ' Example: status SM or FS keeps settle, and so does
                                                                ' an empty status. Any other status zeroes it, which
                                                                ' skips the settle-based change below.
                                                                .settle = 0
                                                            End If
                                                            ' Without a prior settle there is nothing to measure
                                                            ' a change from, so chg and pchg are cleared rather
                                                            ' than left at the le_3s value.
                                                            If (.prior_settle = 0) Then
                                                                .chg = Nothing
                                                                .pchg = Nothing
                                                            Else
                                                                ' Replaces the traded change with settle minus prior
                                                                ' settle only when there is a settle and some
                                                                ' volume. Example: settle 905.50, prior 900.00 gives
                                                                ' chg 5.50, and pchg 5.50*100/900 = 0.61.
                                                                If (.settle <> 0 AndAlso .acc_vol > 0) Then
                                                                    .chg = CDec(CDec(.settle - .prior_settle).ToString("#,##0.00"))
                                                                End If
                                                                If (.chg <> 0) Then
                                                                    ' The percent change uses the prior settle as its
                                                                    ' base, after the change is converted to Double.
                                                                    .pchg = CDec(CDec(System.Convert.ToDouble(.chg * 100) / .prior_settle).ToString("#,##0.00"))
                                                                End If
                                                            End If
                                                        End With
                                                    End If
                                                Next
                                            End If
                                        End Using
                                        debugstring.Append(_biz.SQL_Log(strSqlStartTime, _biz.strDB_TFEX_NAME, strSql))
                                        debugstring.AppendLine()
                                    End If

                                    'get Status and Descripton
                                    For Each unitTfexSubSymbol In dicTfexSymbol.Values
                                        Dim loopTfex1LevelSymbol = unitTfexSubSymbol

                                        'get status
                                        If (loopTfex1LevelSymbol.ref_status_code <> "") Then
                                            If (dicRefMarketStatus3I.ContainsKey(loopTfex1LevelSymbol.ref_status_code)) Then
                                                loopTfex1LevelSymbol.status_code = dicRefMarketStatus3I(loopTfex1LevelSymbol.ref_status_code)
                                                If (loopTfex1LevelSymbol.status_code <> "") Then
                                                    If (dicMarketStatus3I.ContainsKey(loopTfex1LevelSymbol.status_code)) Then
                                                        loopTfex1LevelSymbol.status_description = dicMarketStatus3I(loopTfex1LevelSymbol.status_code)
                                                    End If
                                                End If
                                            End If
                                        End If
                                        'end get status

                                        If (dataTfexSymbol.symbols Is Nothing) Then
                                            dataTfexSymbol.symbols = New List(Of Data_TFEXList.GetMarketDataTfexListSymbolItem)
                                        End If
                                        ' Level-three instrument class ids and level-four
                                        ' sub-group ids share one key space, and the first entry
                                        ' per key wins. An id used twice receives open interest,
                                        ' deals and volume on the first item only.
                                        If (Not dicRefTFEXSymbol.ContainsKey(loopTfex1LevelSymbol.instrument_class_id)) Then
                                            dicRefTFEXSymbol.Add(loopTfex1LevelSymbol.instrument_class_id, loopTfex1LevelSymbol)
                                        End If

                                        ' Nodes are placed under the level-two node here, after
                                        ' their defaults and sub-groups were attached.
                                        dataTfexSymbol.symbols.Add(loopTfex1LevelSymbol)
                                        If (unitTfexSubSymbol.symbols IsNot Nothing AndAlso unitTfexSubSymbol.symbols.Count > 0) Then
                                            For Each unitTfexSubSubSymbol In loopTfex1LevelSymbol.symbols
                                                Dim loopTfex2LevelSymbol = unitTfexSubSubSymbol

                                                ' Level-four nodes use the same two-step status
                                                ' lookup with their own reference code.
                                                If (loopTfex2LevelSymbol.ref_status_code <> "") Then
                                                    If (dicRefMarketStatus3I.ContainsKey(loopTfex2LevelSymbol.ref_status_code)) Then
                                                        loopTfex2LevelSymbol.status_code = dicRefMarketStatus3I(loopTfex2LevelSymbol.ref_status_code)
                                                        If (loopTfex2LevelSymbol.status_code <> "") Then
                                                            If (dicMarketStatus3I.ContainsKey(loopTfex2LevelSymbol.status_code)) Then
                                                                loopTfex2LevelSymbol.status_description = dicMarketStatus3I(loopTfex2LevelSymbol.status_code)
                                                            End If
                                                        End If
                                                    End If
                                                End If

                                                ' Adds level-four items to the lookup only. They are
                                                ' already children of the level-three item.
                                                If (Not dicRefTFEXSymbol.ContainsKey(loopTfex2LevelSymbol.instrument_class_id)) Then
                                                    If (loopTfex1LevelSymbol.symbols Is Nothing) Then
                                                        loopTfex1LevelSymbol.symbols = New List(Of Data_TFEXList.GetMarketDataTfexListSymbolItem)
                                                    End If
                                                    dicRefTFEXSymbol.Add(loopTfex2LevelSymbol.instrument_class_id, loopTfex2LevelSymbol)
                                                End If
                                            Next
                                        End If
                                    Next
                                    'end get Status and Descripton
                                Next

                                ' Open interest, deals and volume are loaded only in adhoc mode.
                                ' Otherwise those fields keep the values the items were created
                                ' with.
                                If (getAdhocData AndAlso dicRefTFEXSymbol.Count > 0) Then
                                    sbInstrumentclassIdList.Length = 0
                                    For Each unitSymbolKey In dicRefTFEXSymbol.Keys
                                        sbInstrumentclassIdList.Append("'" & unitSymbolKey & "', ")
                                    Next
                                    instrumentclassIdList = sbInstrumentclassIdList.ToString().Trim()
                                    If (instrumentclassIdList <> "") Then
                                        ' Same trailing-comma removal as for the symbol list,
                                        ' giving "'A', 'B'".
                                        instrumentclassIdList = Trim(instrumentclassIdList.Substring(0, instrumentclassIdList.Length - 1))
                                        ' Limits open interest to rows from the day of the newest
                                        ' oi_37 timestamp. Example: a newest stamp at 16:45 on a
                                        ' given day keeps rows from 00:00:00 of that day. With
                                        ' oi_37 empty the condition stays empty and every row is
                                        ' read, so the last row per class wins.
                                        If (strOpenInterestCond = "") Then
                                            strSql = "select max(timestamp)as timestamp "
                                            strSql &= "from oi_37;"
                                            strSql = strSql.Trim()
                                            strSqlStartTime = ""
                                            strSqlStartTime = Now.ToString("yyyy-MM-dd HH:mm:ss.fff", oGlobalCulture)
                                            Using dtLatestDateTimeFromNewTfex As DataTable = connTfex.ExecuteToDataTable(_biz.strDB_TFEX_NAME, strSql)
                                                If (dtLatestDateTimeFromNewTfex IsNot Nothing AndAlso dtLatestDateTimeFromNewTfex.Rows.Count > 0) Then
                                                    For Each drLatestOI As DataRow In dtLatestDateTimeFromNewTfex.Rows
                                                        strOpenInterestCond = _biz.GetDtDbFormat(drLatestOI, "timestamp")
                                                        If (strOpenInterestCond <> "" AndAlso IsDate(strOpenInterestCond)) Then
                                                            strOpenInterestCond = " and timestamp>='" & CType(strOpenInterestCond, Date).ToString("yyyy-MM-dd") & " 00:00:00'"
                                                        End If
                                                    Next
                                                End If
                                            End Using
                                            debugstring.Append(_biz.SQL_Log(strSqlStartTime, _biz.strDB_TFEX_NAME, strSql))
                                            debugstring.AppendLine()
                                        End If

                                        ' Rows for all registered ids are read at once, with the
                                        ' day condition appended when one was found.
                                        strSql = "select instrumentclassid, openinterest as prev_openint "
                                        strSql &= "from oi_37 "
                                        strSql &= "where instrumentclassid in(" & instrumentclassIdList & ")" & strOpenInterestCond & ";"
                                        strSql = strSql.Trim()
                                        strSqlStartTime = ""
                                        strSqlStartTime = Now.ToString("yyyy-MM-dd HH:mm:ss.fff", oGlobalCulture)
                                        Using dtOpenInterestfromNewTfex As DataTable = connTfex.ExecuteToDataTable(_biz.strDB_TFEX_NAME, strSql)
                                            If (dtOpenInterestfromNewTfex IsNot Nothing AndAlso dtOpenInterestfromNewTfex.Rows.Count > 0) Then
                                                For Each drOpenInterest As DataRow In dtOpenInterestfromNewTfex.Rows
                                                    ' Open interest rows for ids not in the lookup are
                                                    ' ignored. Several rows for one id overwrite each
                                                    ' other, and the last row read wins.
                                                    If (dicRefTFEXSymbol.ContainsKey(CStr(drOpenInterest("instrumentclassid")))) Then
                                                        Dim unitSymbol = dicRefTFEXSymbol(CStr(drOpenInterest("instrumentclassid")))
                                                        If (drOpenInterest("prev_openint") IsNot DBNull.Value) Then
                                                            unitSymbol.prev_openint = CType(drOpenInterest("prev_openint"), Decimal)
                                                        End If
                                                    End If
                                                Next
                                            End If
                                        End Using
                                        debugstring.Append(_biz.SQL_Log(strSqlStartTime, _biz.strDB_TFEX_NAME, strSql))
                                        debugstring.AppendLine()

                                        'Select for deal and volume trade
                                        strSql = "select instrumentclassid, totaldeal as deals, totalvolume as vol "
                                        strSql &= "from ms_38 "
                                        strSql &= "where instrumentclassid in(" & (instrumentclassIdList) & ");"
                                        strSql = strSql.Trim()
                                        strSqlStartTime = ""
                                        strSqlStartTime = Now.ToString("yyyy-MM-dd HH:mm:ss.fff", oGlobalCulture)
                                        Using dtDealVoloumefromNewTfex As DataTable = connTfex.ExecuteToDataTable(_biz.strDB_TFEX_NAME, strSql)
                                            If (dtDealVoloumefromNewTfex IsNot Nothing AndAlso dtDealVoloumefromNewTfex.Rows.Count > 0) Then
                                                For Each drDealVolume As DataRow In dtDealVoloumefromNewTfex.Rows
                                                    ' Deals and volume are matched to tree items the
                                                    ' same way as open interest, and the last row per id
                                                    ' wins.
                                                    If (dicRefTFEXSymbol.ContainsKey(CStr(drDealVolume("instrumentclassid")))) Then
                                                        Dim unitSymbol = dicRefTFEXSymbol(CStr(drDealVolume("instrumentclassid")))

                                                        If (drDealVolume("deals") IsNot DBNull.Value) Then
                                                            unitSymbol.deals = CType(drDealVolume("deals"), Decimal)
                                                        End If
                                                        If (drDealVolume("vol") IsNot DBNull.Value) Then
                                                            unitSymbol.vol = CType(drDealVolume("vol"), Decimal)
                                                        End If
                                                    End If
                                                Next
                                            End If
                                        End Using
                                        debugstring.Append(_biz.SQL_Log(strSqlStartTime, _biz.strDB_TFEX_NAME, strSql))
                                        debugstring.AppendLine()
                                        'End Select for volume and deal trade
                                    End If
                                End If

                                ' Rolls totals up the tree: level four into level three, level
                                ' three into level two, level two into the root. A node is reset
                                ' to 0 only when it has children, so a childless node keeps its
                                ' own loaded values. The root is never reset and starts from the
                                ' values it was created with.
                                For Each Tfex3LevelSymbol In addTfex.symbols
                                    'calculate for root
                                    If (Tfex3LevelSymbol.symbols IsNot Nothing AndAlso Tfex3LevelSymbol.symbols.Count > 0) Then
                                        Tfex3LevelSymbol.deals = 0
                                        Tfex3LevelSymbol.vol = 0
                                        ' A parent's totals are rebuilt from its children, so
                                        ' values loaded for a parent directly are discarded
                                        ' whenever it has children.
                                        Tfex3LevelSymbol.prev_openint = 0
                                        ' Level-three items without children are added as they
                                        ' are, with whatever deals, volume and open interest they
                                        ' were given directly.
                                        For Each sumlevel2 In Tfex3LevelSymbol.symbols
                                            ' Example: a level-three node whose children hold 10
                                            ' and 15 deals gets 25. A level-two node with that
                                            ' child and a childless sibling holding 5 gets 30, and
                                            ' the root adds 30.
                                            If (sumlevel2.symbols IsNot Nothing AndAlso sumlevel2.symbols.Count > 0) Then
                                                sumlevel2.deals = 0
                                                sumlevel2.vol = 0
                                                sumlevel2.prev_openint = 0
                                                For Each sumlevel3 In sumlevel2.symbols
                                                    sumlevel2.deals += sumlevel3.deals
                                                    sumlevel2.vol += sumlevel3.vol
                                                    sumlevel2.prev_openint += sumlevel3.prev_openint
                                                Next
                                            End If
                                            Tfex3LevelSymbol.deals += sumlevel2.deals
                                            Tfex3LevelSymbol.vol += sumlevel2.vol
                                            Tfex3LevelSymbol.prev_openint += sumlevel2.prev_openint
                                        Next
                                    End If
                                    ' The root adds onto the values it was created with.
                                    addTfex.deals += Tfex3LevelSymbol.deals
                                    addTfex.vol += Tfex3LevelSymbol.vol
                                    addTfex.prev_openint += Tfex3LevelSymbol.prev_openint
                                Next

                                'end add list

                                If (result.data.tfex_data Is Nothing) Then
                                    result.data.tfex_data = New Data_TFEXList.GetMarketDataTfexListData
                                End If
                                ' The TFEX section returns the full status list together with the
                                ' tree root.
                                result.data.tfex_data.market_status = marketStatus3i
                                result.data.tfex_data.symbols = addTfex
                                'end get tfex data
                            End If

                        End Using
                    End Using
                End Using

                ' Success, unless an unknown symbol left its message above.
                If result.msg = "" Then result.msg = "Success"
                ' status is True whenever the Try completes, including when msg carries the symbol
                ' error. Only the Catch sets it False.
                result.status = True
            Catch ex As Exception
                ' The exception text goes back to the caller in msg. The helper receives the
                ' method signature together with the same text.
                result.msg = ex.Message
                result.status = False
                _biz.DetectErrorMsg(ex, System.Reflection.MethodBase.GetCurrentMethod().ToString() & " : " & ex.Message)
            End Try

            ' Set after the Try, so the envelope's duration has both stamps. Unlike the start
            ' stamp, it is formatted with the current culture.
            result.end_timestamp = Now.ToString("yyyy-MM-dd HH:mm:ss")
            ' Serialization reads the duration property, so the duration is computed here, with
            ' both stamps already in place.
            jsonResult = JsonConvert.SerializeObject(result)
            Dim strEndDebugTime As String = Now.ToString("yyyy-MM-dd HH:mm:ss.fff", oGlobalCulture)
            ' Measured from text stamps with millisecond precision, so the logged duration is
            ' finer than the result's duration property.
            Dim tsDebug As TimeSpan = CType(strEndDebugTime, Date) - CType(strDebugTime, Date)
            Dim dblDebugMS As Double = tsDebug.TotalMilliseconds
            debugstring.Append("FullMethodDurations: " & CType(dblDebugMS, String) & "ms")
            debugstring.AppendLine()
            ' The debug log is written after serialization, so its duration includes building the
            ' JSON.
            _biz.WriteDebugLog(debugstring.ToString().Trim(), dblDebugMS)
            GetMarketData = jsonResult
        End Function

        ''' <summary>
        ''' One field per section. A section that was not requested stays Nothing in the JSON.
        ''' </summary>
        Public Class MarketData_items
            ''' <summary>
            ''' Each field is filled only by its own section.
            ''' </summary>
            Public chart_data As Data_Chart.GetChartDataForMarketSetData = Nothing
            Public ranking_data As Data_Ranking.GetMarketRankingData = Nothing
            Public tfex_data As Data_TFEXList.GetMarketDataTfexListData = Nothing
        End Class
        ''' <summary>
        ''' JSON envelope. status reports success, msg holds "Success" or the error text, and data
        ''' holds the sections that were requested.
        ''' </summary>
        Public Class GetDataForMarketResult
            ''' <summary>
            ''' msg starts empty, so the Try's final check can tell whether the chart section
            ''' already set a message.
            ''' </summary>
            Public msg As String = ""
            Public status As Boolean = False
            ''' <summary>
            ''' Set to a new object once the connections are open. It stays Nothing when parsing or
            ''' connecting fails.
            ''' </summary>
            Public data As MarketData_items = Nothing
            ''' <summary>
            ''' Both stamps are whole-second text, which duration parses back with CDate.
            ''' </summary>
            Public start_timestamp As String = ""
            Public end_timestamp As String = ""

            ''' <summary>
            ''' Milliseconds between the two stamps as text. Both stamps carry whole seconds, so the
            ''' result is a multiple of 1000. Example: 10:00:01 to 10:00:03 gives "2000". Reading it
            ''' before end_timestamp is set makes CDate fail.
            ''' </summary>
            Public ReadOnly Property duration() As String
                Get
                    Dim result As String
                    Dim lapseTime As New TimeSpan
                    lapseTime = CDate(end_timestamp) - CDate(start_timestamp)
                    result = lapseTime.TotalMilliseconds
                    Return result
                End Get
            End Property
        End Class
        ''' <summary>
        ''' Missing JSON fields keep these initial values, because deserialization fills a newly
        ''' constructed instance. By default all three sections are built, SET is charted, SET50 and
        ''' mai are not, and ranking keeps only avgval5 of at least 10000 and leaves out the 'V',
        ''' 'DWC' and 'DWP' share types.
        ''' </summary>
        Public Class GetMarketDataParam
            Public pullhtml01 As Boolean = True
            Public pullhtml02 As Boolean = True
            Public pullhtml03 As Boolean = True
            ''' <summary>
            ''' Default chart list: SET charted, SET50 and mai not charted. The whole list is
            ''' uppercased before lookup, so mai is looked up as MAI.
            ''' </summary>
            Public symbol As String = "SET,True:SET50,False:mai,False"
            ''' <summary>
            ''' Any non-empty strdate turns off the percent-compare query.
            ''' </summary>
            Public strdate As String = ""
            ''' <summary>
            ''' Held as text, so the filter is applied only when the value passes IsNumeric.
            ''' </summary>
            Public avgval5 As String = "10000"
            Public pcmpr As String = ""
            Public pbuy_vol As String = ""
            Public psell_vol As String = ""
            Public pchg As String = ""
            Public excludeDW As Boolean = True
            ''' <summary>
            ''' Operator for the pchg filter only. The other filters use &gt;= regardless.
            ''' </summary>
            Public pchg_symbol As String = ">="
            ''' <summary>
            ''' Defaults to adhoc mode, in which index figures come from the live index tables.
            ''' </summary>
            Public islogin As Boolean = True
        End Class
    End Class

End Class
