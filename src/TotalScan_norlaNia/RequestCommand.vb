' Builds the JSON replies for a stock-scan screen. One reply lists the scan menu and the other
' runs a single scan. GetTotalScanMenu_2023 lists the available scans, with fewer entries for
' trial packages. GetTotalscan_2023 checks the requested criteria id, opens five database
' connections and hands them to the matching scan routine. It then attaches the fixed list of
' filter conditions that describe that scan. Both methods get icon urls from InitialIconsMenu,
' which derives them from the current request url through _biz. Both also time themselves, log
' through _biz and always return a serialized result object, whether or not an error occurred.
Imports System.Web.Script.Serialization
Imports Newtonsoft.Json
Imports OnlineAsset.Libraries.Database
Imports System.Drawing.Imaging
Imports System.Text
Imports MongoDB.Driver
Imports MongoDB.Bson


Namespace TotalScan_norlaNia
Partial Public Class RequestCommand
    ''' <summary>
    ''' Shared helper for request info, error reporting and debug logging, and the source of the
    ''' database credentials and host addresses. It must be assigned before any method here is
    ''' called, because every path, including the error handlers, goes through it.
    ''' </summary>
    Public _biz As BizDLL
    ''' <summary>
    ''' Fixed culture for every timestamp string built here, so the calendar and digits do not
    ''' follow the server's own culture settings.
    ''' </summary>
    Public oGlobalCulture As Globalization.CultureInfo = New Globalization.CultureInfo("en-GB")

    ''' <summary>
    ''' Returns the scan menu as JSON. It always holds the six general scans and adds three more
    ''' only when the package is not a trial. The isTrial argument is always replaced by the package
    ''' check below, so the value a caller passes has no effect. strUserId is trimmed and lowercased
    ''' here but not otherwise used by this method.
    ''' </summary>
    Public Function GetTotalScanMenu_2023(strUserId As String, strPackage As String, Optional isTrial As Boolean = False) As String
        Dim result As String = ""
        Dim oResults As New newtotalscan_list
        Dim iResult As New newtotalscan_menu
        Dim oextResult As New NewTotalScanMenuResult
        ' Second-resolution timestamp sent back to the client; the separate millisecond start_time
        ' below is used only for the duration log.
        oextResult.start_timestamp = Now.ToString("yyyy-MM-dd HH:mm:ss", oGlobalCulture)
        Dim sStatus As String = ""

        Dim start_time As String = ""

        Dim sbLogFunc As New StringBuilder()

        ' Kept as text with milliseconds so it can be parsed back at the end and subtracted from
        ' the finish time to give FullMethodDurations.
        start_time = Now.ToString("yyyy-MM-dd HH:mm:ss.fff", oGlobalCulture)
        ' The log text starts with the method name and screen; the duration line is appended after
        ' the work finishes and the whole block is written at once.
        sbLogFunc.Append("Method: " & System.Reflection.MethodBase.GetCurrentMethod().Name)
        sbLogFunc.AppendLine()
        sbLogFunc.Append("Screen: Total Scan")
        sbLogFunc.AppendLine()

        Try
            ' Null inputs become empty strings, so the Trim and ToLower calls below cannot fail on
            ' Nothing.
            If strUserId Is Nothing Then strUserId = ""
            strUserId = strUserId.Trim().ToLower()

            If strPackage Is Nothing Then strPackage = ""
            strPackage = strPackage.Trim()

            ' Case-insensitive substring test. For example, a package of "Gold-Trial" gives InStr
            ' = 6, so it counts as a trial. An empty package gives 0 and is treated as a full
            ' package.
            If InStr(strPackage, "trial", CompareMethod.Text) > 0 Then
                isTrial = True
            Else
                isTrial = False
            End If

            ' The list must exist before the first Add; the client receives the entries in the
            ' order they are added here.
            oResults.scan_lists = New List(Of newtotalscan_menu)

            ' Each entry is a fresh object. Reusing iResult without New would add the same
            ' reference repeatedly, and every entry would end up with the last scan id.
            iResult = New newtotalscan_menu
            With iResult
                .scan_id = criteria.top_dca_dollar_cost_average
                ' The icon url is derived from the scan id just set, so scan_id must be assigned
                ' before this call inside each With block.
                .icon_url = InitialIconsMenu(.scan_id)
            End With
            oResults.scan_lists.Add(iResult)

            iResult = New newtotalscan_menu
            With iResult
                .scan_id = criteria.safest_dividend_stock
                .icon_url = InitialIconsMenu(.scan_id)
            End With
            oResults.scan_lists.Add(iResult)

            iResult = New newtotalscan_menu
            With iResult
                .scan_id = criteria.high_risk_high_return
                .icon_url = InitialIconsMenu(.scan_id)
            End With
            oResults.scan_lists.Add(iResult)

            iResult = New newtotalscan_menu
            With iResult
                .scan_id = criteria.top_dca_take_profit
                .icon_url = InitialIconsMenu(.scan_id)
            End With
            oResults.scan_lists.Add(iResult)

            iResult = New newtotalscan_menu
            With iResult
                .scan_id = criteria.top_stock_sell_signals
                .icon_url = InitialIconsMenu(.scan_id)
            End With
            oResults.scan_lists.Add(iResult)

            iResult = New newtotalscan_menu
            With iResult
                .scan_id = criteria.top_stock_sell_signals_speculate
                .icon_url = InitialIconsMenu(.scan_id)
            End With
            oResults.scan_lists.Add(iResult)

            ' These three scans are withheld from trial packages, giving 6 entries for a trial and
            ' 9 otherwise. The same ids are handled by GetTotalscan_2023 regardless of package.
            If Not isTrial Then

                iResult = New newtotalscan_menu
                With iResult
                    .scan_id = criteria.top_turnaround_stock
                    .icon_url = InitialIconsMenu(.scan_id)
                End With
                oResults.scan_lists.Add(iResult)

                iResult = New newtotalscan_menu
                With iResult
                    .scan_id = criteria.top_nvdr_trading_by_stock
                    .icon_url = InitialIconsMenu(.scan_id)
                End With
                oResults.scan_lists.Add(iResult)

                iResult = New newtotalscan_menu
                With iResult
                    .scan_id = criteria.top_strong_financial_stock
                    .icon_url = InitialIconsMenu(.scan_id)
                End With
                oResults.scan_lists.Add(iResult)

            End If

            ' Only reached when no exception occurred; msg "Success" and status True are set only
            ' on this path.
            oextResult.data = oResults
            oextResult.msg = "Success"
            oextResult.status = True
        Catch ex As Exception
            ' Reports the failure through _biz and returns the method signature and message in
            ' msg. status is not set here, so the reply keeps whatever default the result type
            ' has.
            _biz.DetectErrorMsg(ex, System.Reflection.MethodBase.GetCurrentMethod().ToString() & " : " & ex.Message)
            oextResult.msg = "ERROR : " & System.Reflection.MethodBase.GetCurrentMethod().ToString() & " : " & ex.Message
        End Try
        ' The end timestamp and serialization run after the Try block, so a JSON string is
        ' returned on both the success and the error path.
        oextResult.end_timestamp = Now.ToString("yyyy-MM-dd HH:mm:ss", oGlobalCulture)
        result = JsonConvert.SerializeObject(oextResult)
        ' Both timestamps are parsed back from their text form. For example, a start of
        ' 10:00:00.250 and an end of 10:00:01.000 give 750 ms.
        Dim TotalMilliseconds As Double = (CDate(Now.ToString("yyyy-MM-dd HH:mm:ss.fff", oGlobalCulture)) - CDate(start_time)).TotalMilliseconds
        sbLogFunc.Append("FullMethodDurations: " & TotalMilliseconds & "ms")
        sbLogFunc.AppendLine()
        ' The duration is passed separately as well as being written into the text, so the logger
        ' receives it as a number.
        _biz.WriteDebugLog(sbLogFunc.ToString().Trim(), TotalMilliseconds)
        Return result
    End Function

    ''' <summary>
    ''' Builds the https url of an SVG icon named after the given id, under the same site root as
    ''' the current request. It returns an empty string if anything fails, such as a missing request
    ''' url.
    ''' </summary>
    Private Function InitialIconsMenu(id As String) As String
        Dim iconPath As String = ""
        Try

            ' Request details come from _biz, so the icon host follows whichever host the current
            ' call arrived on.
            Dim iResults As RequestInfoItem = _biz.GetRequestInfo()

            Dim strURL As String = iResults.url
            ' Everything before the first "smartwsh" in the lowercased url is taken as the site
            ' root. If the text is absent, arrUrl(0) is the whole url.
            Dim arrUrl() As String = Split(strURL.ToLower, "smartwsh")

            ' For a root R and id 3, this gives R + "HTML5/norlaNia/Scan/Images/IconsMenu/3.svg".
            iconPath = arrUrl(0).Trim + "HTML5/norlaNia/Scan/Images/IconsMenu/" & id & ".svg"

            ' The whole path is lowercased, including the folder names, so the icon folders on the
            ' server must be reachable under lowercase names.
            iconPath = iconPath.Trim.ToLower()
            ' Requests that arrive on the trade host are pointed at the mobile host for icons;
            ' other hosts are left unchanged.
            If InStr(iconPath, "trade.marketapp.example", CompareMethod.Text) > 0 Then iconPath = iconPath.Replace("trade.marketapp.example", "mobile.marketapp.example")

            ' Forces https for plain http roots; urls that are already https are unaffected.
            iconPath = iconPath.Replace("http://", "https://")

        Catch ex As Exception
        End Try
        ' Exceptions are swallowed above, so callers get "" rather than an error and must cope
        ' with an empty icon_url.
        Return iconPath
    End Function

    ''' <summary>
    ''' Runs one scan chosen by its numeric criteria id and returns the result as JSON. strUserID is
    ''' ByRef, so the caller's variable is left trimmed and lowercased. Each case calls a scan
    ''' routine with the connections it needs, then appends the condition list that describes that
    ''' scan to the client.
    ''' </summary>
    Public Function GetTotalscan_2023(ByRef strUserID As String, ByVal selectScan As String) As String

        Dim result As String = ""
        Dim oResults As New newtotalscan_item
        Dim iResult As New NewTotalscanResult
        Dim sStatus As String = ""
        Dim strLog As String = ""
        Dim prstimes As String = ""
        Dim sbLogger As New StringBuilder()
        Dim start_time As String = ""

        Dim sbLogFunc As New StringBuilder()

        ' Client-facing start time in whole seconds; start_time below carries milliseconds for the
        ' duration.
        iResult.start_timestamp = Now.ToString("yyyy-MM-dd HH:mm:ss", oGlobalCulture)


        start_time = Now.ToString("yyyy-MM-dd HH:mm:ss.fff", oGlobalCulture)
        sbLogFunc.Append("Method: " & System.Reflection.MethodBase.GetCurrentMethod().Name)
        sbLogFunc.AppendLine()
        sbLogFunc.Append("Screen: Total Scan")
        sbLogFunc.AppendLine()

        Try

            ' Normalises the user id before it is passed to the scan routines, which receive the
            ' lowercased form.
            If strUserID Is Nothing Then strUserID = ""
            strUserID = strUserID.Trim.ToLower

            If selectScan Is Nothing Then selectScan = ""
            selectScan = selectScan.Trim

            ' IsNumeric rejects empty and non-numeric text, so "" or "abc" leave by Exit Try with
            ' msg "Invalid Criteria ID !". No status is set, and the JSON is still produced after
            ' End Try.
            If Not IsNumeric(selectScan) Then
                iResult.msg = "Invalid Criteria ID !"
                Exit Try
            End If


            ' After the numeric check, selectScan is never empty here, so this block always runs.
            If selectScan <> "" Then


                ' Five connectors are created for every scan, one per database host, all with the
                ' same credentials. The nested Using blocks dispose them in reverse order when the
                ' block ends or an exception escapes it.
                Using cn As New MySQLConnector(_biz.strUsername, _biz.strPassword, _biz.strDB_PRS_IP)
                    Using conPSIMS As New MySQLConnector(_biz.strUsername, _biz.strPassword, _biz.strDB_PSIMS_IP)
                        Using conREF As New MySQLConnector(_biz.strUsername, _biz.strPassword, _biz.strDB_REFERENCE_IP)
                            Using conTech As New MySQLConnector(_biz.strUsername, _biz.strPassword, _biz.strDB_TECHNICAL_IP)
                                Using con_html5 As New MySQLConnector(_biz.strUsername, _biz.strPassword, _biz.strDB_HTML5_IP)

                                    ' The id is converted with CInt and compared with the criteria
                                    ' values; the menu above offers the same ids.
                                    Select Case CInt(selectScan)

                                        Case criteria.top_dca_dollar_cost_average

                                            ' The scan routine builds the result item, and the
                                            ' conditions below are appended to its list, so the
                                            ' routine must return an item whose conditions list is
                                            ' not Nothing.
                                            oResults = TopDCA(cn, conREF, conTech, con_html5, strUserID)

                                            Dim conditions As condition_item
                                            conditions = New condition_item
                                            ' Each condition pairs an id from condtitions with the
                                            ' display text the client shows for it; the text does
                                            ' not drive the query.
                                            conditions.conditions_id = condtitions.dividend_continue_4_y
                                            conditions.value = "4 Years"
                                            oResults.conditions.Add(conditions)

                                            conditions = New condition_item
                                            conditions.conditions_id = condtitions.cfo_4_q
                                            conditions.value = "4 Quarter"
                                            oResults.conditions.Add(conditions)

                                            conditions = New condition_item
                                            conditions.conditions_id = condtitions.equity_growth_continue_3_y
                                            conditions.value = "3 Years"
                                            oResults.conditions.Add(conditions)

                                            conditions = New condition_item
                                            conditions.conditions_id = condtitions.netprofit_growth_percent_qoqy__1_q
                                            conditions.value = "1 Quarter"
                                            oResults.conditions.Add(conditions)

                                            conditions = New condition_item
                                            ' The same condition id can appear more than once, as
                                            ' with these two smav entries, which are told apart
                                            ' only by their value text.
                                            conditions.conditions_id = condtitions.smav
                                            conditions.value = "SMAV(5) > SMAV(10)"
                                            oResults.conditions.Add(conditions)

                                            conditions = New condition_item
                                            conditions.conditions_id = condtitions.smav
                                            conditions.value = "SMAV(10) < SMAV(30)"
                                            oResults.conditions.Add(conditions)

                                        Case criteria.safest_dividend_stock

                                            ' This is one of three scans that receive the conPSIMS
                                            ' connection; the other two are Top_Turnaround_Stocks
                                            ' and Top_Stock_Sell_Signals.
                                            oResults = Safest_Dividend_Stocks(cn, conREF, conTech, conPSIMS, con_html5, strUserID)

                                            Dim conditions As condition_item
                                            conditions = New condition_item
                                            conditions.conditions_id = condtitions.cfo_4_q
                                            conditions.value = "4 Quarter"
                                            oResults.conditions.Add(conditions)

                                            conditions = New condition_item
                                            conditions.conditions_id = condtitions.netprofit_growth_percent_qoqy__1_q
                                            conditions.value = "1 Quarter"
                                            oResults.conditions.Add(conditions)

                                            conditions = New condition_item
                                            conditions.conditions_id = condtitions.smav
                                            conditions.value = "SMAV(5) > SMAV(20)"
                                            oResults.conditions.Add(conditions)

                                            conditions = New condition_item
                                            conditions.conditions_id = condtitions.smav
                                            conditions.value = "SMAV(10) > SMAV(50)"
                                            oResults.conditions.Add(conditions)

                                            conditions = New condition_item
                                            conditions.conditions_id = condtitions.div_percent
                                            conditions.value = "> 0"
                                            oResults.conditions.Add(conditions)

                                        Case criteria.high_risk_high_return

                                            ' Gets only the PRS, reference and HTML5 connections;
                                            ' no technical or PSIMS connection is passed.
                                            oResults = High_Risk_High_Return(cn, conREF, con_html5, strUserID)

                                            Dim conditions As condition_item
                                            conditions = New condition_item
                                            conditions.conditions_id = condtitions.cfo_4_q
                                            conditions.value = "4 Quarter"
                                            oResults.conditions.Add(conditions)

                                            conditions = New condition_item
                                            conditions.conditions_id = condtitions.netprofit_growth_percent_qoqy__1_q
                                            conditions.value = "1 Quarter"
                                            oResults.conditions.Add(conditions)

                                            conditions = New condition_item
                                            conditions.conditions_id = condtitions.net_buy_vol_percent
                                            conditions.value = "> 45.00"
                                            oResults.conditions.Add(conditions)

                                            conditions = New condition_item
                                            conditions.conditions_id = condtitions.accval
                                            ' The value compares accumulated value against the
                                            ' five-day average value, and the next condition sets
                                            ' a floor of 10000 on that average.
                                            conditions.value = "> AvgVal5(K฿)"
                                            oResults.conditions.Add(conditions)

                                            conditions = New condition_item
                                            conditions.conditions_id = condtitions.avgval5
                                            conditions.value = "> 10000"
                                            oResults.conditions.Add(conditions)

                                            conditions = New condition_item
                                            conditions.conditions_id = condtitions.percent_chg
                                            conditions.value = "> 0"
                                            oResults.conditions.Add(conditions)


                                        Case criteria.top_turnaround_stock

                                            ' This scan lists seven conditions, and cfo_4_q
                                            ' appears twice with the same "4 Quarter" text.
                                            oResults = Top_Turnaround_Stocks(cn, conREF, conTech, conPSIMS, con_html5, strUserID)

                                            Dim conditions As condition_item
                                            conditions = New condition_item
                                            conditions.conditions_id = condtitions.netprofit_growth_percent_qoqy__1_q
                                            conditions.value = "1 Quarter"
                                            oResults.conditions.Add(conditions)

                                            conditions = New condition_item
                                            conditions.conditions_id = condtitions.equity_growth_continue_3_y
                                            conditions.value = "3 Years"
                                            oResults.conditions.Add(conditions)

                                            conditions = New condition_item
                                            conditions.conditions_id = condtitions.at_up_qoqy__4_q
                                            conditions.value = "4 Quarter"
                                            oResults.conditions.Add(conditions)

                                            conditions = New condition_item
                                            conditions.conditions_id = condtitions.pe
                                            conditions.value = "> 0"
                                            oResults.conditions.Add(conditions)

                                            conditions = New condition_item
                                            conditions.conditions_id = condtitions.smav
                                            conditions.value = "SMAV(10) > SMAV(20)"
                                            oResults.conditions.Add(conditions)

                                            conditions = New condition_item
                                            conditions.conditions_id = condtitions.cfo_4_q
                                            conditions.value = "4 Quarter"
                                            oResults.conditions.Add(conditions)

                                            conditions = New condition_item
                                            conditions.conditions_id = condtitions.de_decrease_qoqy
                                            ' An empty value means the condition has no threshold
                                            ' text to display.
                                            conditions.value = ""
                                            oResults.conditions.Add(conditions)

                                        Case criteria.top_nvdr_trading_by_stock

                                            ' Uses the NVDR accumulation conditions over weeks and
                                            ' days together with the same SMAV pair as the DCA
                                            ' scan.
                                            oResults = Top_NVDR_Trading_by_Stock(cn, conREF, conTech, con_html5, strUserID)

                                            Dim conditions As condition_item
                                            conditions = New condition_item
                                            conditions.conditions_id = condtitions.cfo_4_q
                                            conditions.value = "4 Quarter"
                                            oResults.conditions.Add(conditions)

                                            conditions = New condition_item
                                            conditions.conditions_id = condtitions.netprofit_growth_percent_qoqy__1_q
                                            conditions.value = "1 Quarter"
                                            oResults.conditions.Add(conditions)

                                            conditions = New condition_item
                                            conditions.conditions_id = condtitions.nvdr_accumulate_growth_percent_wow_2_w
                                            conditions.value = "2 Week"
                                            oResults.conditions.Add(conditions)

                                            conditions = New condition_item
                                            conditions.conditions_id = condtitions.nvdr_accumulate_growth_percent_dod_3_d
                                            conditions.value = "3 Day"
                                            oResults.conditions.Add(conditions)

                                            conditions = New condition_item
                                            conditions.conditions_id = condtitions.smav
                                            conditions.value = "SMAV(5) > SMAV(10)"
                                            oResults.conditions.Add(conditions)

                                            conditions = New condition_item
                                            conditions.conditions_id = condtitions.smav
                                            conditions.value = "SMAV(10) < SMAV(30)"
                                            oResults.conditions.Add(conditions)

                                        Case criteria.top_strong_financial_stock

                                            ' Combines price-drop, weekly net-buy and
                                            ' average-value thresholds with the common cash-flow
                                            ' and profit-growth checks.
                                            oResults = Top_Strong_financials_Stock(cn, conREF, conTech, con_html5, strUserID)

                                            Dim conditions As condition_item
                                            conditions = New condition_item
                                            conditions.conditions_id = condtitions.cfo_4_q
                                            conditions.value = "4 Quarter"
                                            oResults.conditions.Add(conditions)

                                            conditions = New condition_item
                                            conditions.conditions_id = condtitions.netprofit_growth_percent_qoqy__1_q
                                            conditions.value = "1 Quarter"
                                            oResults.conditions.Add(conditions)

                                            conditions = New condition_item
                                            conditions.conditions_id = condtitions.smav
                                            conditions.value = "SMAV(5) > SMAV(10)"
                                            oResults.conditions.Add(conditions)

                                            conditions = New condition_item
                                            conditions.conditions_id = condtitions.percent_price_down_in_240_d
                                            conditions.value = "> 10"
                                            oResults.conditions.Add(conditions)

                                            conditions = New condition_item
                                            conditions.conditions_id = condtitions.net_buy_vol_percent_1_w
                                            conditions.value = "> 50"
                                            oResults.conditions.Add(conditions)

                                            conditions = New condition_item
                                            conditions.conditions_id = condtitions.avgval5
                                            conditions.value = "> 10000"
                                            oResults.conditions.Add(conditions)

                                        Case criteria.top_dca_take_profit

                                            ' Shares the first four conditions with the DCA scan
                                            ' above but lists SMAV(5) < SMAV(10) instead of
                                            ' SMAV(5) > SMAV(10).
                                            oResults = TopDCATakeProfit(cn, conREF, conTech, con_html5, strUserID)

                                            Dim conditions As condition_item
                                            conditions = New condition_item
                                            conditions.conditions_id = condtitions.dividend_continue_4_y
                                            conditions.value = "4 Years"
                                            oResults.conditions.Add(conditions)

                                            conditions = New condition_item
                                            conditions.conditions_id = condtitions.cfo_4_q
                                            conditions.value = "4 Quarter"
                                            oResults.conditions.Add(conditions)

                                            conditions = New condition_item
                                            conditions.conditions_id = condtitions.equity_growth_continue_3_y
                                            conditions.value = "3 Years"
                                            oResults.conditions.Add(conditions)

                                            conditions = New condition_item
                                            conditions.conditions_id = condtitions.netprofit_growth_percent_qoqy__1_q
                                            conditions.value = "1 Quarter"
                                            oResults.conditions.Add(conditions)

                                            conditions = New condition_item
                                            conditions.conditions_id = condtitions.smav
                                            conditions.value = "SMAV(5) < SMAV(10)"
                                            oResults.conditions.Add(conditions)

                                            conditions = New condition_item
                                            conditions.conditions_id = condtitions.smav
                                            conditions.value = "SMAV(10) < SMAV(30)"
                                            oResults.conditions.Add(conditions)

                                        Case criteria.top_stock_sell_signals

                                            ' Mirrors the safest dividend conditions with both
                                            ' SMAV comparisons reversed, and receives the same
                                            ' five connections.
                                            oResults = Top_Stock_Sell_Signals(cn, conREF, conTech, conPSIMS, con_html5, strUserID)

                                            Dim conditions As condition_item
                                            conditions = New condition_item
                                            conditions.conditions_id = condtitions.cfo_4_q
                                            conditions.value = "4 Quarter"
                                            oResults.conditions.Add(conditions)

                                            conditions = New condition_item
                                            conditions.conditions_id = condtitions.netprofit_growth_percent_qoqy__1_q
                                            conditions.value = "1 Quarter"
                                            oResults.conditions.Add(conditions)

                                            conditions = New condition_item
                                            conditions.conditions_id = condtitions.smav
                                            conditions.value = "SMAV(5) < SMAV(20)"
                                            oResults.conditions.Add(conditions)

                                            conditions = New condition_item
                                            conditions.conditions_id = condtitions.smav
                                            conditions.value = "SMAV(10) < SMAV(50)"
                                            oResults.conditions.Add(conditions)

                                            conditions = New condition_item
                                            conditions.conditions_id = condtitions.div_percent
                                            conditions.value = "> 0"
                                            oResults.conditions.Add(conditions)

                                        Case criteria.top_stock_sell_signals_speculate

                                            ' Gets the same three connections as
                                            ' High_Risk_High_Return and uses net-sell thresholds
                                            ' in place of its net-buy ones.
                                            oResults = Top_Stock_Sell_Signals_Speculate(cn, conREF, con_html5, strUserID)

                                            Dim conditions As condition_item
                                            conditions = New condition_item
                                            conditions.conditions_id = condtitions.cfo_4_q
                                            conditions.value = "4 Quarter"
                                            oResults.conditions.Add(conditions)

                                            conditions = New condition_item
                                            conditions.conditions_id = condtitions.netprofit_growth_percent_qoqy__1_q
                                            conditions.value = "1 Quarter"
                                            oResults.conditions.Add(conditions)

                                            conditions = New condition_item
                                            conditions.conditions_id = condtitions.net_sell_vol_percent
                                            conditions.value = "> 55"
                                            oResults.conditions.Add(conditions)

                                            conditions = New condition_item
                                            conditions.conditions_id = condtitions.net_sell_vol_percent_1_w
                                            conditions.value = "> 50"
                                            oResults.conditions.Add(conditions)

                                            conditions = New condition_item
                                            conditions.conditions_id = condtitions.avgval5
                                            conditions.value = "> 10000"
                                            oResults.conditions.Add(conditions)

                                    End Select

                                    ' Runs after any case, including an id that matches none. In
                                    ' that case oResults is still the fresh newtotalscan_item from
                                    ' the start, and the reply reports success with that empty
                                    ' item.
                                    oResults.icon_url = InitialIconsMenu(oResults.scan_id)
                                    iResult.data = oResults
                                    ' Success is set inside the Using blocks, so a failure while
                                    ' building any connector or running a scan skips it and goes
                                    ' to the Catch.
                                    iResult.msg = "Success"
                                    iResult.status = True
                                End Using
                            End Using
                        End Using
                    End Using
                End Using

            End If

        Catch ex As Exception
            ' Logs through _biz and returns the error text in msg; status is left unset, as in the
            ' menu method.
            _biz.DetectErrorMsg(ex, System.Reflection.MethodBase.GetCurrentMethod().ToString() & " : " & ex.Message)
            iResult.msg = "ERROR : " & System.Reflection.MethodBase.GetCurrentMethod().ToString() & " : " & ex.Message
        End Try

        ' Runs on every path, including the invalid-id exit and the error path, so the client
        ' always gets an end timestamp.
        iResult.end_timestamp = Now.ToString("yyyy-MM-dd HH:mm:ss", oGlobalCulture)
        result = JsonConvert.SerializeObject(iResult)
        ' Same parse-and-subtract timing as the menu method; for example, 10:00:02.100 minus
        ' 10:00:00.600 gives 1500 ms.
        Dim TotalMilliseconds As Double = (CDate(Now.ToString("yyyy-MM-dd HH:mm:ss.fff", oGlobalCulture)) - CDate(start_time)).TotalMilliseconds
        sbLogFunc.Append("FullMethodDurations: " & TotalMilliseconds & "ms")
        sbLogFunc.AppendLine()
        ' Writes one log block per call, with the method name, screen and duration, after the
        ' result has already been serialized.
        _biz.WriteDebugLog(sbLogFunc.ToString().Trim(), TotalMilliseconds)
        Return result
    End Function

End Class
End Namespace
