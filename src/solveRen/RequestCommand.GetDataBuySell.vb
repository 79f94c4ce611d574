' Answers a buy/sell quote request: it decrypts the parameter, deserializes it to get a stock
' symbol, reads reference and quote data from two MySQL databases and returns an encrypted
' GetDataBuySellResult. Market status descriptions and ATO/ATC display settings are two lookup
' sets read through the ASP.NET application cache with a four-hour absolute expiry, so their
' queries run only when the cached entry is missing or empty. The latest system status code, the
' symbol's price row with five bid and offer levels, and a fixed tick-size table are then gathered
' into one GetSymbolDataBuySell. Success, validation failures and caught exceptions all end at the
' breakout label, which encrypts the response and writes a timing log.
Imports System.Web
Imports Newtonsoft.Json
Imports TorneRel.Libraries.Database
Namespace solveRen
Partial Public Class RequestCommand
    ''' <summary>
    ''' Handled failures still come back as an encrypted payload rather than an exception, so
    ''' callers tell the outcomes apart by the status and msg fields after decrypting.
    ''' </summary>
    Public Function GetDataBuySell(ByVal Param As String) As String
        Dim strResult As String = ""
        Dim sbSQL As New System.Text.StringBuilder
        Dim oResult As New GetDataBuySellResult
        Dim strDecode As String
        Dim oParam As MobileViewCustomerCreditByStockParam = Nothing
        Dim sSQLUpdateDateTime As String = ""
        Dim sPoTimestamp As String = ""
        ' Absolute cache lifetime in seconds for both lookup sets: 14400 s = 240 min = 4 hours.
        Dim dblCacheSecond As Double = 14400
        Dim sbLog As New System.Text.StringBuilder
        Dim sqlText As String = ""
        Dim start_datetime As String = ""
        Dim sSymbol As String = ""
        Dim sCacheMarketStatusKey As String = ""
        Dim oListBuySellMarketStatusCache As List(Of GetBuySellMarketStatusItem) = Nothing
        Dim oDicBuySellMarketStatusCache As Dictionary(Of String, String) = Nothing
        Dim oListSymbolDisplayAtoAtc As New List(Of GetBuySellSymbolDisplayAtoAtcItem)
        Dim oDicSymbolDisplayAtoAtcCache As Dictionary(Of String, GetBuySellSymbolDisplayAtoAtcItem) = Nothing
        Dim oListSpreadPrice As New List(Of SpreadPrice)
        Dim oResultSymbolData As GetSymbolDataBuySell = Nothing
        Dim sCacheSymbolDisplayAtoAtcKey As String = ""
        Dim strKey As String = ""
        Dim arr_key() As String = Nothing
        Dim arrFields() As String = Nothing
        Dim values() As Byte = Nothing
        Dim strResultDecode As String = ""
        Dim isFail As Boolean = False
        Dim oViewResult As ViewCustomerCreditByStockResult = Nothing

        ' start_timestamp is kept to the second for the response, while start_datetime below keeps
        ' milliseconds so the full duration can be measured at the end.
        oResult.start_timestamp = Now.ToString("yyyy-MM-dd HH:mm:ss", oGlobalCulture)
        Dim sqlStartTime As String = ""
        start_datetime = Now.ToString("yyyy-MM-dd HH:mm:ss.fff", oGlobalCulture)
        sbLog.Append("Method: " & System.Reflection.MethodBase.GetCurrentMethod().Name)
        sbLog.AppendLine()
        sbLog.Append("Screen: Qoute")
        sbLog.AppendLine()
        Try
            ' A null parameter becomes empty so the Trim and the emptiness check below cannot
            ' throw, and it produces the "Symbol is empty!" message.
            If Param Is Nothing Then Param = ""
            Param = Param.Trim

            If Param <> "" Then
                Try
                    ' The parameter is an encrypted JSON string, so decryption must come before
                    ' deserialization, and only the stock field of the result is used afterwards.
                    strDecode = Me.DecryptData(Param)
                    oParam = JsonConvert.DeserializeObject(Of MobileViewCustomerCreditByStockParam)(strDecode)
                Catch ex As Exception
                    ' A decrypt or JSON failure is logged and recorded in msg, and then the flag
                    ' sends control straight to breakout without opening any database connection.
                    _biz.DetectErrorMsg(ex, System.Reflection.MethodBase.GetCurrentMethod().ToString & " : " & ex.Message)

                    oResult.msg = "GetDataBuySell json convert error: " & ex.Message
                    isFail = True
                End Try

                ' status is never set to True on this path, so the client receives only the
                ' conversion error message.
                If isFail Then GoTo breakout
                sSymbol = oParam.stock

                ' Two connections are opened, one to the PRS server for market data and one to the
                ' new-customer server for feature configuration; Using disposes both even when
                ' GoTo breakout or an exception leaves the block.
                Using oSQL As New MySQLConnector(strDB_USERNAME, strDB_PASSWORD, strDB_PRS_IP)
                    Using oSQLNewCustomer As New MySQLConnector(strDB_USERNAME, strDB_PASSWORD, strDB_NEWCUSTOMER_IP)

                        ' The key is the lowercased method signature text plus a suffix, which
                        ' keeps it distinct from the ATO/ATC key below and from other methods'
                        ' entries.
                        sCacheMarketStatusKey = System.Reflection.MethodBase.GetCurrentMethod().ToString.Trim.ToLower & "_master_market_status_set".Trim.ToLower
                        oListBuySellMarketStatusCache = HttpContext.Current.Cache(sCacheMarketStatusKey)
                        ' A cache hit leaves the dictionary Nothing, and it is rebuilt from the
                        ' cached list further down.
                        If oListBuySellMarketStatusCache Is Nothing OrElse oListBuySellMarketStatusCache.Count <= 0 Then
                            sbSQL.Length = 0
                            sbSQL.Append("select marketstatus, status_desc ")
                            sbSQL.Append("from ref_sc;")

                            sqlText = sbSQL.ToString.Trim
                            sqlStartTime = ""
                            sqlStartTime = Now.ToString("yyyy-MM-dd HH:mm:ss.fff", oGlobalCulture)
                            Using dt As DataTable = oSQL.ExecuteToDataTable(strDB_PRS_NAME, sqlText)

                                If dt IsNot Nothing Then
                                    If dt.Rows.Count > 0 Then
                                        For Each dr As DataRow In dt.Rows

                                            ' The list and dictionary are created lazily inside
                                            ' the loop, so they stay Nothing when the query
                                            ' returns no rows.
                                            If oListBuySellMarketStatusCache Is Nothing Then oListBuySellMarketStatusCache = New List(Of GetBuySellMarketStatusItem)
                                            If oDicBuySellMarketStatusCache Is Nothing Then oDicBuySellMarketStatusCache = New Dictionary(Of String, String)

                                            Dim data_temp As New GetBuySellMarketStatusItem

                                            With data_temp
                                                ' Codes are trimmed and uppercased before they are
                                                ' used as keys, so " ab " and "AB" count as the same
                                                ' status.
                                                .status_code = dr("marketstatus").ToString.Trim.ToUpper
                                                .status_description = dr("status_desc").ToString.Trim
                                            End With

                                            ' Only the first row for a code is kept, both in the
                                            ' list that is cached and in the dictionary used for
                                            ' lookups.
                                            If Not oDicBuySellMarketStatusCache.ContainsKey(data_temp.status_code) Then
                                                oDicBuySellMarketStatusCache.Add(data_temp.status_code, data_temp.status_description)
                                                oListBuySellMarketStatusCache.Add(data_temp)
                                            End If
                                        Next
                                    End If
                                End If
                            End Using
                            sbLog.Append(_biz.SQL_Log(sqlStartTime, strDB_PRS_NAME, sqlText))
                            sbLog.AppendLine()
                            ' The list is cached rather than the dictionary, and TimeSpan.Zero
                            ' means no sliding expiration, so the entry expires four hours after
                            ' insertion however often it is read.
                            HttpContext.Current.Cache.Insert(sCacheMarketStatusKey, oListBuySellMarketStatusCache, Nothing, DateTime.Now.AddSeconds(dblCacheSecond), TimeSpan.Zero)
                        End If
                        ' Rebuilds the code-to-description lookup from the cached list when the
                        ' list came from the cache, keeping the first description for each code.
                        If oDicBuySellMarketStatusCache Is Nothing Then
                            oDicBuySellMarketStatusCache = New Dictionary(Of String, String)
                            For Each dx As GetBuySellMarketStatusItem In oListBuySellMarketStatusCache
                                If Not oDicBuySellMarketStatusCache.ContainsKey(dx.status_code) Then
                                    oDicBuySellMarketStatusCache.Add(dx.status_code, dx.status_description)
                                End If
                            Next
                        End If

                        sCacheSymbolDisplayAtoAtcKey = System.Reflection.MethodBase.GetCurrentMethod().ToString.Trim.ToLower & "_display_ato_atc_set".Trim.ToLower
                        oDicSymbolDisplayAtoAtcCache = HttpContext.Current.Cache(sCacheSymbolDisplayAtoAtcKey)
                        ' Same cache-or-query pattern as the market status set, but here the
                        ' dictionary itself is cached, keyed by status code.
                        If oDicSymbolDisplayAtoAtcCache Is Nothing OrElse oDicSymbolDisplayAtoAtcCache.Count <= 0 Then
                            sbSQL.Length = 0
                            sbSQL.Append("select value ")
                            sbSQL.Append("from tbl_trans_feature_config ")
                            ' One configuration row holds the whole display set as a single
                            ' encoded value, which _biz.Decode turns into plain text before
                            ' parsing.
                            sbSQL.Append("where feature_id='48' and name='TEXT_DISPLAY_ATO_ATC';")

                            sqlText = sbSQL.ToString.Trim
                            sqlStartTime = ""
                            sqlStartTime = Now.ToString("yyyy-MM-dd HH:mm:ss.fff", oGlobalCulture)
                            Using dtx As DataTable = oSQLNewCustomer.ExecuteToDataTable(strDB_NEWCUSTOMER_NAME, sqlText)

                                If dtx IsNot Nothing Then
                                    If dtx.Rows.Count > 0 Then
                                        For Each dr As DataRow In dtx.Rows
                                            strKey = _biz.Decode(dr("value").ToString())

                                            ' A null or blank decoded value adds no entries, and
                                            ' the dictionary then stays Nothing.
                                            If strKey Is Nothing Then strKey = ""
                                            strKey = strKey.Trim

                                            If strKey <> "" Then
                                                ' The decoded text is a "|"-separated list of
                                                ' entries, and blank entries such as the one after a
                                                ' trailing "|" are skipped.
                                                arr_key = Split(strKey, "|", -1, CompareMethod.Text)
                                                For i As Integer = 0 To UBound(arr_key)
                                                    If arr_key(i).Trim <> "" Then
                                                        ' Each entry holds four ";"-separated fields: status
                                                        ' code, wording, background-colour flag and
                                                        ' clear-PO/PC flag; an entry with fewer than four
                                                        ' fields causes an index error that the outer Catch
                                                        ' reports.
                                                        arrFields = Split(arr_key(i).Trim, ";", -1, CompareMethod.Text)

                                                        Dim oDisplayAtoAtcItem As New GetBuySellSymbolDisplayAtoAtcItem

                                                        With oDisplayAtoAtcItem
                                                            .status_code = arrFields(0).Trim.ToUpper
                                                            .wording = arrFields(1).Trim
                                                            ' Only the exact text "1" sets a flag, so the entry
                                                            ' "ABC;Some text;1;0" gives status_code "ABC",
                                                            ' wording "Some text", display_bg_color True and
                                                            ' clear_po_pc left at its default.
                                                            If arrFields(2).Trim = "1" Then
                                                                .display_bg_color = True
                                                            End If
                                                            If arrFields(3).Trim = "1" Then
                                                                .clear_po_pc = True
                                                            End If

                                                            If oDicSymbolDisplayAtoAtcCache Is Nothing Then oDicSymbolDisplayAtoAtcCache = New Dictionary(Of String, GetBuySellSymbolDisplayAtoAtcItem)

                                                            ' When several entries share a status code, the
                                                            ' first one wins.
                                                            If Not oDicSymbolDisplayAtoAtcCache.ContainsKey(.status_code) Then
                                                                oDicSymbolDisplayAtoAtcCache.Add(.status_code, oDisplayAtoAtcItem)
                                                            End If
                                                        End With
                                                    End If
                                                Next
                                            End If

                                        Next
                                    End If
                                End If
                            End Using
                            sbLog.Append(_biz.SQL_Log(sqlStartTime, strDB_NEWCUSTOMER_NAME, sqlText))
                            sbLog.AppendLine()
                            ' Nothing is cached when no entry was parsed, so the configuration
                            ' query runs again on the next request.
                            If oDicSymbolDisplayAtoAtcCache IsNot Nothing Then
                                HttpContext.Current.Cache.Insert(sCacheSymbolDisplayAtoAtcKey, oDicSymbolDisplayAtoAtcCache, Nothing, DateTime.Now.AddSeconds(dblCacheSecond), TimeSpan.Zero)
                            End If
                        End If

                        ' The dictionary's values are copied to a list because the response
                        ' carries the display settings as a list rather than a keyed map.
                        If oDicSymbolDisplayAtoAtcCache IsNot Nothing Then
                            For Each dx As GetBuySellSymbolDisplayAtoAtcItem In oDicSymbolDisplayAtoAtcCache.Values
                                oListSymbolDisplayAtoAtc.Add(dx)
                            Next
                        End If

                        ' This timestamp string is compared with the PO timestamp further down to
                        ' decide whether the PO price is returned; an empty value makes PO always
                        ' zero.
                        sSQLUpdateDateTime = _biz.GetMaxPreOpenTimePrsNew(oSQL)

                        oResultSymbolData = New GetSymbolDataBuySell
                        oResultSymbolData.display_ato_atc = oListSymbolDisplayAtoAtc

                        sbSQL.Length = 0
                        ' The newest SC row by TimeStamp gives the current system control code,
                        ' and its description comes from the market status lookup.
                        sbSQL.Append("select SysCtrlCode ")
                        sbSQL.Append("from SC ")
                        sbSQL.Append("order by TimeStamp desc ")
                        sbSQL.Append("limit 1;")

                        sqlText = sbSQL.ToString.Trim
                        sqlStartTime = ""
                        sqlStartTime = Now.ToString("yyyy-MM-dd HH:mm:ss.fff", oGlobalCulture)
                        Using dtx As DataTable = oSQL.ExecuteToDataTable(strDB_PRS_NAME, sqlText)

                            If dtx IsNot Nothing Then
                                If dtx.Rows.Count > 0 Then
                                    For Each dr As DataRow In dtx.Rows
                                        oResultSymbolData.status_code = CStr(dr("SysCtrlCode"))

                                        If oDicBuySellMarketStatusCache IsNot Nothing Then
                                            ' A code that is not in the lookup leaves
                                            ' status_description unset while status_code is still
                                            ' returned.
                                            If oDicBuySellMarketStatusCache.ContainsKey(oResultSymbolData.status_code) Then
                                                oResultSymbolData.status_description = oDicBuySellMarketStatusCache(oResultSymbolData.status_code)
                                            End If
                                        End If
                                    Next
                                End If
                            End If
                        End Using
                        sbLog.Append(_biz.SQL_Log(sqlStartTime, strDB_PRS_NAME, sqlText))
                        sbLog.AppendLine()
                        sbSQL.Length = 0
                        ' chg is computed in SQL as last price minus prior close, but it is
                        ' recomputed in code below whenever last is non-zero.
                        sbSQL.Append("select s.share as symbol, l.avgprice as avg, (l.excprice-l.priorcloseprice)as chg, l.percentchange as pchg, l.priorcloseprice as prev, s.secnum as secnum, ")
                        sbSQL.Append("l.lowerestprice as low, l.highestprice as high, s.boardlot as boardlot, ")
                        sbSQL.Append("l.excprice as last, s.ceiling as ceiling, s.floor as floor, s.ipoprice as ipo, p.LastUpdated as po_timestamp, p.POPrice as po, ")
                        sbSQL.Append("t.bidvol1 as bidvol1, t.bid1 as bid1, t.bidvol2 as bidvol2, t.bid2 as bid2, t.bidvol3 as bidvol3, ")
                        sbSQL.Append("t.bid3 as bid3, t.bidvol4 as bidvol4, t.bid4 as bid4, t.bidvol5 as bidvol5, t.bid5 as bid5, t.offvol1 as offvol1, t.off1 as off1, t.offvol2 as offvol2, t.off2 as off2, t.offvol3 as offvol3, ")
                        sbSQL.Append("t.off3 as off3, t.offvol4 as offvol4, t.off4 as off4, t.offvol5 as offvol5, t.off5 as off5 ")
                        ' The SU and PO joins are keyed on secnum, and the WHERE conditions on s
                        ' (not delisted, empty npg) drop rows with no SU match, so the left join
                        ' to SU acts like an inner join.
                        sbSQL.Append("from LE l left join TP t on(t.secnum=l.secnum) left join SU s on(l.secnum=s.secnum) left join PO p on(s.secnum=p.secnum) ")
                        ' The symbol is escaped with MySqlHelper.EscapeString before it is placed
                        ' inside the quoted literal, and a Nothing symbol becomes an empty string.
                        sbSQL.Append("where l.share='" & MySql.Data.MySqlClient.MySqlHelper.EscapeString(If(sSymbol, "")) & "' and s.delist<>'D' and s.npg='';")

                        sqlText = sbSQL.ToString.Trim
                        sqlStartTime = ""
                        sqlStartTime = Now.ToString("yyyy-MM-dd HH:mm:ss.fff", oGlobalCulture)
                        Using dt As DataTable = oSQL.ExecuteToDataTable(strDB_PRS_NAME, sqlText)

                            If dt IsNot Nothing AndAlso dt.Rows.Count > 0 Then
                                ' Each row is written into the same result object, so when several
                                ' rows match, the values of the last one are returned.
                                For Each dr As DataRow In dt.Rows

                                    With oResultSymbolData

                                        ' Every column is null-checked on its own, so a NULL
                                        ' leaves that field at its previous value (its default for
                                        ' the first row).
                                        If Not IsDBNull(dr("symbol")) Then
                                            .symbol = dr("symbol").ToString.Trim
                                        End If
                                        If Not IsDBNull(dr("secnum")) Then
                                            .secnum = CInt(dr("secnum").ToString.Trim)
                                        End If
                                        If Not IsDBNull(dr("boardlot")) Then
                                            .boardlot = CInt(dr("boardlot").ToString.Trim)
                                        End If
                                        If Not IsDBNull(dr("last")) Then
                                            .last = CDec(dr("last"))
                                        End If
                                        If Not IsDBNull(dr("prev")) Then
                                            .prev = CDec(dr("prev"))
                                        End If
                                        If Not IsDBNull(dr("high")) Then
                                            .high = CDec(dr("high"))
                                        End If
                                        If Not IsDBNull(dr("low")) Then
                                            .low = CDec(dr("low"))
                                        End If
                                        If Not IsDBNull(dr("avg")) Then
                                            .avg = CDec(dr("avg"))
                                        End If
                                        If Not IsDBNull(dr("ceiling")) Then
                                            .ceiling = CDec(dr("ceiling"))
                                        End If
                                        If Not IsDBNull(dr("floor")) Then
                                            .floor = CDec(dr("floor"))
                                        End If
                                        If Not IsDBNull(dr("chg")) Then
                                            .chg = CDec(dr("chg"))
                                        End If
                                        If Not IsDBNull(dr("pchg")) Then
                                            .pchg = CDec(dr("pchg"))
                                        End If
                                        If Not IsDBNull(dr("ipo")) Then
                                            .ipo = CDec(dr("ipo"))
                                        End If
                                        If Not IsDBNull(dr("po")) Then
                                            .po = CDec(dr("po"))
                                        End If

                                        ' Change is measured against prior close, or against the
                                        ' IPO price when there is no prior close; for example last
                                        ' 10.50 and prev 10.00 give chg 0.50 and pchg
                                        ' 0.50*100/10.00 = 5.
                                        If .last <> 0 Then
                                            If .prev <> 0 Then
                                                .chg = .last - .prev
                                                If (.chg <> 0 AndAlso .prev <> 0) Then
                                                    .pchg = .chg * 100 / .prev
                                                End If
                                            ' When last is non-zero but both prev and ipo are
                                            ' zero, chg and pchg keep the values read from the
                                            ' database.
                                            ElseIf .ipo <> 0 Then
                                                .chg = .last - .ipo
                                                If (.chg <> 0 AndAlso .ipo <> 0) Then
                                                    .pchg = .chg * 100 / .ipo
                                                End If
                                            End If
                                        Else
                                            ' Without a last trade price no change is reported,
                                            ' even if the database supplied one.
                                            .chg = 0
                                            .pchg = 0
                                        End If
                                        ' Runs after the change calculation, so a newly listed
                                        ' symbol reports its IPO price as the previous price; for
                                        ' example prev 0 and ipo 5.00 give prev 5.00.
                                        If (.prev = 0 AndAlso .ipo <> 0) Then
                                            .prev = .ipo
                                        End If

                                        ' Rounds to two decimals by formatting and parsing back;
                                        ' for example chg 0.10 on prev 0.30 gives pchg 33.333…
                                        ' which becomes 33.33.
                                        .pchg = CDec(.pchg.ToString("###0.00"))
                                        .chg = CDec(.chg.ToString("###0.00"))

                                        If Not IsDBNull(dr("po_timestamp")) Then
                                            ' The PO timestamp is normalised to "yyyy-MM-dd
                                            ' HH:mm:ss" only when it parses as a date, and
                                            ' sPoTimestamp is declared outside the loop, so it
                                            ' keeps the previous row's value when this row's
                                            ' column is NULL.
                                            sPoTimestamp = _biz.GetDtDbFormat(dr, "po_timestamp")
                                            If sPoTimestamp <> "" AndAlso IsDate(sPoTimestamp) Then
                                                sPoTimestamp = CDate(sPoTimestamp).ToString("yyyy-MM-dd HH:mm:ss")
                                            End If
                                        End If

                                        ' A new bid/offer object is made for each row, so levels
                                        ' missing in the last row are not filled from earlier
                                        ' rows.
                                        oResultSymbolData.bid_offers = New GetBidOffDataBuySell

                                        With .bid_offers

                                            ' Five price levels on each side; a NULL level stays
                                            ' at its default instead of raising an error.
                                            If Not IsDBNull(dr("bid1")) Then .bid1 = CDec(dr("bid1"))
                                            If Not IsDBNull(dr("bid2")) Then .bid2 = CDec(dr("bid2"))
                                            If Not IsDBNull(dr("bid3")) Then .bid3 = CDec(dr("bid3"))
                                            If Not IsDBNull(dr("bid4")) Then .bid4 = CDec(dr("bid4"))
                                            If Not IsDBNull(dr("bid5")) Then .bid5 = CDec(dr("bid5"))

                                            If Not IsDBNull(dr("off1")) Then .off1 = CDec(dr("off1"))
                                            If Not IsDBNull(dr("off2")) Then .off2 = CDec(dr("off2"))
                                            If Not IsDBNull(dr("off3")) Then .off3 = CDec(dr("off3"))
                                            If Not IsDBNull(dr("off4")) Then .off4 = CDec(dr("off4"))
                                            If Not IsDBNull(dr("off5")) Then .off5 = CDec(dr("off5"))

                                            ' Volumes are read as Decimal like the prices.
                                            If Not IsDBNull(dr("bidvol1")) Then .bidvol1 = CDec(dr("bidvol1"))
                                            If Not IsDBNull(dr("bidvol2")) Then .bidvol2 = CDec(dr("bidvol2"))
                                            If Not IsDBNull(dr("bidvol3")) Then .bidvol3 = CDec(dr("bidvol3"))
                                            If Not IsDBNull(dr("bidvol4")) Then .bidvol4 = CDec(dr("bidvol4"))
                                            If Not IsDBNull(dr("bidvol5")) Then .bidvol5 = CDec(dr("bidvol5"))
                                            If Not IsDBNull(dr("offvol1")) Then .offvol1 = CDec(dr("offvol1"))
                                            If Not IsDBNull(dr("offvol2")) Then .offvol2 = CDec(dr("offvol2"))
                                            If Not IsDBNull(dr("offvol3")) Then .offvol3 = CDec(dr("offvol3"))
                                            If Not IsDBNull(dr("offvol4")) Then .offvol4 = CDec(dr("offvol4"))
                                            If Not IsDBNull(dr("offvol5")) Then .offvol5 = CDec(dr("offvol5"))

                                        End With

                                        ' PO is returned only when both timestamps exist and the
                                        ' PO update is at or after the reference time from
                                        ' GetMaxPreOpenTimePrsNew; otherwise it is forced to 0 so
                                        ' an outdated PO is not shown.
                                        If sSQLUpdateDateTime <> "" AndAlso sPoTimestamp <> "" AndAlso CDate(sPoTimestamp) >= CDate(sSQLUpdateDateTime) Then

                                        Else
                                            .po = 0
                                        End If

                                    End With

                                Next
                            Else
                                ' With no matching, listed symbol the request ends here with this
                                ' message and no data, and Using still disposes the table and both
                                ' connections.
                                oResult.msg = "No data on this Symbol!"
                                GoTo breakout
                            End If
                        End Using
                        ' This log line is skipped on the no-data path, because the GoTo jumps
                        ' past it.
                        sbLog.Append(_biz.SQL_Log(sqlStartTime, strDB_PRS_NAME, sqlText))
                        sbLog.AppendLine()
                        ' Tick-size tiers: tier i covers prices from spreadList(i) to pointList(i)
                        ' with step tickList(i); for example a price of 3.00 falls in the 2 to
                        ' 4.99 tier with tick 0.02.
                        Dim spreadList() As Decimal = {0.01D, 2D, 5D, 10D, 25D, 100D, 200D, 400D}

                        ' The last value 0 is never used, because the final tier gets no
                        ' end_range.
                        Dim pointList() As Decimal = {1.99D, 4.99D, 9.99D, 24.99D, 99.99D, 199.99D, 399.99D, 0D}

                        Dim tickList() As Decimal = {0.01D, 0.02D, 0.05D, 0.1D, 0.25D, 0.5D, 1D, 2D}

                        For i As Integer = 0 To 7
                            Dim item As New SpreadPrice
                            With item
                                .start_range = spreadList(i)
                                ' The top tier, starting at 400 with tick 2, is left open-ended by
                                ' setting end_range to Nothing.
                                If i = 7 Then
                                    .end_range = Nothing
                                Else
                                    .end_range = pointList(i)
                                End If
                                .spread = tickList(i)
                            End With
                            oListSpreadPrice.Add(item)
                        Next
                        ' The tick table is built the same way on every call and does not depend
                        ' on the symbol or the database.
                        oResultSymbolData.spread_price = oListSpreadPrice

                    End Using
                End Using

                ' Reached only when the symbol query returned rows, so data is never attached on
                ' the no-data or error paths.
                oResult.data = oResultSymbolData
                oResult.status = True
                oResult.msg = "Success"

            Else
                ' An empty or null parameter skips all database work, and status is never set to
                ' True.
                oResult.msg = "Symbol is empty!"
            End If
        Catch ex As Exception
            ' Any uncaught error, including one while reading a row or parsing a configuration
            ' entry, is logged and put into msg together with the method signature, and status is
            ' never set to True.
            _biz.DetectErrorMsg(ex, System.Reflection.MethodBase.GetCurrentMethod().ToString() & " : " & ex.Message)

            oResult.msg = "ERROR : " & System.Reflection.MethodBase.GetCurrentMethod().ToString() & " : " & ex.Message
        End Try

' Normal completion, validation failures and caught exceptions all arrive here, so every handled
' request gets an end timestamp, an encrypted reply and a log entry.
breakout:
        oResult.end_timestamp = Now.ToString("yyyy-MM-dd HH:mm:ss", oGlobalCulture)

        ' The whole result object, including status, msg and timestamps, is encrypted into the
        ' returned string.
        strResult = EncryptData(oResult)

        ' The duration is taken from two millisecond-precision strings parsed back to dates, so it
        ' covers decryption, queries and encryption in milliseconds.
        Dim diff As TimeSpan = CDate(Now.ToString("yyyy-MM-dd HH:mm:ss.fff", oGlobalCulture)) - CDate(start_datetime)

        Dim methodDurations As Double = diff.TotalMilliseconds
        sbLog.Append("FullMethodDurations: " & CStr(methodDurations) & "ms")
        sbLog.AppendLine()
        ' The accumulated log holds the method and screen header, one SQL_Log entry for each query
        ' that ran, and the total duration, which is also passed on its own.
        _biz.WriteDebugLog(sbLog.ToString.Trim, methodDurations)

        Return strResult
    End Function
End Class
End Namespace
