' Runs the safest-dividend-stock scan as a chain of SQL filters across five connections. It starts
' from a SET100 symbol list, and each stage queries one database with the current quoted symbol
' list, then rebuilds that list from the rows it returns, so later stages only see symbols that
' passed earlier ones. The price stage creates one safe_div per symbol in a dictionary keyed by
' symbol. Later stages fill in more fields and record matching symbols in a second dictionary,
' which is passed with the first to RemoveNonDuplicateKeys after each filter. The last stage only
' flags the user's favorites, and each query plus the total duration goes into a debug log.
Imports TorneRel.Libraries.Database
Imports App_SubCode_SCAN.app_subcode_SCAN

Namespace TotalScan_norlaNia
    Partial Public Class RequestCommand

        ''' <summary>
        ''' Criteria #8 safest dividend stocks
        ''' </summary>
        ''' <param name="conprs">Connection object</param>
        ''' <param name="conref">Connection object</param>
        ''' <param name="contech">Connection object</param>
        ''' <param name="conpsim">Connection object</param>
        ''' <param name="conhtml5">Connection object</param>
        ''' <returns>Response Json</returns>
        ''' <remarks>
        ''' Create date : 04/11/2016
        ''' </remarks>
        Public Function Safest_Dividend_Stocks(ByVal conprs As MySQLConnector, _
                                               ByVal conref As MySQLConnector, _
                                               ByVal contech As MySQLConnector, _
                                               ByVal conpsim As MySQLConnector, _
                                               ByVal conhtml5 As MySQLConnector, _
                                               ByVal strUserID As String) As newtotalscan_item
            ' Returned even when an exception is caught. In that case its symbols stay as they
            ' were, because the dictionary values are only copied in at the end of the Try block.
            Dim newtotalscan_itemResult As New newtotalscan_item
            ' Carries the symbol list between stages as quoted, comma-separated text such as
            ' 'A','B', pasted directly into each IN (...) clause. An empty string means no symbols
            ' remain, and every following stage is skipped.
            Dim strList As String = ""
            Dim strSql As String = ""
            Dim sql As New Text.StringBuilder

            Dim oitem As New safe_div
            ' Maps each symbol to its safe_div. Entries are created only by the price stage; later
            ' stages look rows up by symbol to add values to the same objects.
            Dim oList As Dictionary(Of String, safe_div) = Nothing
            ' Collects the symbols that matched the current filter stage and exist in oList. It is
            ' handed to RemoveNonDuplicateKeys together with oList.
            Dim ohideitem As Dictionary(Of String, String) = Nothing
            Dim dtTimestamp As String = ""
            Dim runningfrom As String = ""

            Dim sbLog As New System.Text.StringBuilder
            ' Start time is kept as text with milliseconds, so it can be parsed back at the end to
            ' compute the method's duration.
            Dim _dtStartMethod As String = Date.Now.ToString("yyyy-MM-dd HH:mm:ss.fff", oGlobalCulture)

            sbLog.Append("Method: " & System.Reflection.MethodBase.GetCurrentMethod().Name)
            sbLog.AppendLine()
            sbLog.Append("Screen: Total Scan")
            sbLog.AppendLine()

            Try

                '========== Get startsymbol from SET100 ==========
                strList = _biz.GetStartSymbolFromSU_SET100(conprs)

                ' Set before any query runs, so the result carries the scan id even if a later
                ' stage throws.
                newtotalscan_itemResult.scan_id = criteria.safest_dividend_stock
                oList = New Dictionary(Of String, safe_div)
                ohideitem = New Dictionary(Of String, String)

                '========== 8.1 Get symbols traded in the last 30 days ==========
                sql.Length = 0
                ' Returns one row per share, with its latest price timestamp, for shares of
                ' symboltypeid 0 that have a price row newer than today minus 30 days. That cutoff
                ' is formatted as yyyy-MM-dd. Only the share column is used afterward.
                sql.Append("select dp.share,max(dp.timestamp)as timestamp ")
                sql.Append("FROM daily_price as dp ")
                sql.Append("WHERE dp.share in(" & strList & ") and dp.timestamp>'" & Date.Now.AddDays(-30).ToString("yyyy-MM-dd", oGlobalCulture) & "' and dp.symboltypeid=0 group by dp.share")
                strSql = sql.ToString.Trim()
                ' Cleared before the query so that an empty result leaves strList empty and stops
                ' the remaining stages.
                strList = ""
                runningfrom = ""
                ' Captured just before execution so SQL_Log can record when this query started.
                dtTimestamp = Date.Now.ToString("yyyy-MM-dd HH:mm:ss.fff", oGlobalCulture)
                Using dt As DataTable = conprs.ExecuteToDataTable(_biz.strDB_PRS_NAME, strSql)
                    If (dt IsNot Nothing AndAlso dt.Rows.Count > 0) Then
                        ' Aggregate joins the shares with ',' and the outer quotes complete the
                        ' list: rows X, Y, Z give 'X','Y','Z', and a single row X gives 'X'. The
                        ' row-count check matters because Aggregate without a seed throws on an
                        ' empty sequence.
                        strList = "'" & dt.AsEnumerable().Select(Function(r) r("share").ToString()).Aggregate(Function(a, b) a & "','" & b) & "'"
                    End If
                End Using

                '========== get log Activity Detail ==========
                sbLog.Append(_biz.SQL_Log(dtTimestamp, _biz.strDB_PRS_NAME, strSql))
                sbLog.AppendLine()

                ' Runs only if the 30-day query found at least one share.
                If strList <> "" Then

                    '========== 8.2 Get safe value  ==========
                    sql.Length = 0
                    ' Joins SU and LE on both share and secnum. It drops rows with delist 'D' or a
                    ' non-empty npg, and orders the result by symbol.
                    sql.Append("SELECT s.share as symbol, s.ceiling, s.floor, s.ipoprice as ipo, l.excprice as last, l.priorcloseprice as prev, l.chg, l.percentchange as pchg ")
                    sql.Append("FROM SU s, LE l ")
                    sql.Append("WHERE s.share in(" & strList & ") and s.delist <> 'D' and s.npg = '' and s.share = l.share and s.secnum = l.secnum ")
                    sql.Append("order by s.share asc")
                    strSql = sql.ToString.Trim()
                    runningfrom = ""
                    dtTimestamp = Date.Now.ToString("yyyy-MM-dd HH:mm:ss.fff", oGlobalCulture)
                    Using dr As DataTable = conprs.ExecuteToDataTable(_biz.strDB_PRS_NAME, strSql)
                        If (dr IsNot Nothing AndAlso dr.Rows.Count > 0) Then
                            For Each i As DataRow In dr.Rows
                                ' A fresh object per row, so a null column leaves that field at
                                ' its default instead of the previous symbol's value.
                                oitem = New safe_div
                                With oitem
                                    If Not IsDBNull(i("symbol")) Then
                                        .symbol = i("symbol").ToString().Trim()
                                    End If
                                    If Not IsDBNull(i("ceiling")) Then
                                        ' Ceiling, floor, ipo, last and prev are all rounded to
                                        ' three decimals before use in the change calculation
                                        ' below.
                                        .ceiling = Math.Round(i("ceiling"), 3)
                                    End If
                                    If Not IsDBNull(i("floor")) Then
                                        .floor = Math.Round(i("floor"), 3)
                                    End If
                                    If Not IsDBNull(i("ipo")) Then
                                        .ipo = Math.Round(i("ipo"), 3)
                                    End If
                                    If Not IsDBNull(i("last")) Then
                                        .last = Math.Round(i("last"), 3)
                                    End If
                                    If Not IsDBNull(i("prev")) Then
                                        .prev = Math.Round(i("prev"), 3)
                                    End If
                                    If Not IsDBNull(i("chg")) Then
                                        'chg
                                        .chg = i("chg").ToString().Trim()
                                    End If
                                    If Not IsDBNull(i("pchg")) Then
                                        'pchg
                                        .pchg = i("pchg").ToString().Trim()
                                    End If

                                    ' Change is recomputed from the last price. For example, last
                                    ' 10.5 and prev 10 give chg 0.5 and pchg 0.5 * 100 / 10 = 5.
                                    If .last <> 0 Then 'marketprice
                                        If .prev <> 0 Then
                                            .chg = (.last - .prev)
                                            If .chg <> 0 AndAlso .prev <> 0 Then
                                                .pchg = (.chg * 100) / .prev
                                            End If

                                        ' If prev is zero, the IPO price is the base instead. For
                                        ' example, last 10.5 and ipo 8 give chg 2.5 and pchg
                                        ' 31.25.
                                        ElseIf .ipo <> 0 Then
                                            .chg = (.last - .ipo)
                                            If .chg <> 0 AndAlso .ipo <> 0 Then
                                                .pchg = (.chg * 100) / .ipo
                                            End If

                                        End If

                                    Else
                                        ' Without a last price, both change values are forced to
                                        ' zero, whatever the database held.
                                        .chg = 0
                                        .pchg = 0
                                    End If
                                    .chg = Math.Round(.chg, 3)
                                    .pchg = Math.Round(.pchg, 3)

                                    ' Dictionary.Add throws on a repeated symbol. The exception
                                    ' reaches the Catch block, and the scan then returns no
                                    ' symbols.
                                    oList.Add(.symbol, oitem)
                                End With
                            Next

                            ' The next list holds only symbols that came back from SU/LE, so
                            ' delisted or npg-flagged shares never reach the later filters.
                            strList = "'" & dr.AsEnumerable().Select(Function(r) r("symbol").ToString()).Aggregate(Function(a, b) a & "','" & b) & "'"
                        End If

                        '========== get log Activity Detail ==========
                        sbLog.Append(_biz.SQL_Log(dtTimestamp, _biz.strDB_PRS_NAME, strSql))
                        sbLog.AppendLine()
                    End Using

                End If

                ' Stage 8.3 keeps symbols whose type 3 score detail has a compare_value above
                ' zero, reading from the reference database.
                If strList <> "" Then

                    '========== 8.3 Get Negative Cash-flow score = 3 ==========
                    sql.Length = 0
                    sql.Append("SELECT fgs.symbol as symbol, fgs.compare_value ")
                    sql.Append("FROM f_score_g_score_detail fgs  ")
                    ' GROUP BY symbol yields at most one row per symbol, which matters because
                    ' ohideitem.Add would throw on a repeated key.
                    sql.Append("WHERE fgs.symbol in(" & strList & ") and fgs.type_id = 3 and fgs.compare_value > 0 ")
                    sql.Append("group by fgs.symbol ")
                    sql.Append("order by fgs.symbol asc")
                    strSql = sql.ToString.Trim()
                    strList = ""
                    runningfrom = ""
                    dtTimestamp = Date.Now.ToString("yyyy-MM-dd HH:mm:ss.fff", oGlobalCulture)
                    Using dr As DataTable = conref.ExecuteToDataTable(_biz.strDB_REFERENCE_NAME, strSql)
                        If (dr IsNot Nothing AndAlso dr.Rows.Count > 0) Then
                            For Each i As DataRow In dr.Rows
                                ' Only symbols already in oList are updated and recorded. The key
                                ' is the row's object value, so the symbol text must match
                                ' exactly.
                                If oList.ContainsKey(i("symbol")) Then
                                    With oList(i("symbol"))
                                        If Not IsDBNull(i("compare_value")) Then
                                            ' The compare_value from this filter is kept on the
                                            ' item as its cfo_4_quarter figure.
                                            .cfo_4_quarter = Math.Round(i("compare_value"), 3)
                                        End If
                                        ohideitem.Add(i("symbol"), i("symbol"))
                                    End With
                                End If
                            Next
                            ' Rebuilt from every returned row, so only symbols passing this filter
                            ' go on to the pattern stage.
                            strList = "'" & dr.AsEnumerable().Select(Function(r) r("symbol").ToString()).Aggregate(Function(a, b) a & "','" & b) & "'"
                        End If
                    End Using

                    '========== get log Activity Detail ==========
                    sbLog.Append(_biz.SQL_Log(dtTimestamp, _biz.strDB_REFERENCE_NAME, strSql))
                    sbLog.AppendLine()
                    ' Called after each filtering stage, outside the row check, so it also runs
                    ' when the query returned nothing.
                    RemoveNonDuplicateKeys(oList, ohideitem)

                End If

                '========== 8.4 Get symbols with pattern 26 ==========
                If strList <> "" Then
                    sql.Length = 0
                    sql.Append("SELECT tdp.share as symbol ")
                    sql.Append("FROM tbl_trans_daily_pattern tdp ")
                    ' Presence alone decides this stage: a symbol passes if it has any row with
                    ' pattern_id 26 and symboltypeid 1, and no columns are copied.
                    sql.Append("WHERE tdp.share in(" & strList & ") and tdp.pattern_id = 26 and tdp.symboltypeid = 1 ")
                    sql.Append("group by tdp.share ")
                    sql.Append("order by tdp.share asc")
                    strSql = sql.ToString.Trim()
                    strList = ""
                    runningfrom = ""
                    dtTimestamp = Date.Now.ToString("yyyy-MM-dd HH:mm:ss.fff", oGlobalCulture)
                    Using dr As DataTable = conref.ExecuteToDataTable(_biz.strDB_REFERENCE_NAME, strSql)
                        If (dr IsNot Nothing AndAlso dr.Rows.Count > 0) Then
                            For Each i As DataRow In dr.Rows
                                If oList.ContainsKey(i("symbol")) Then
                                    With oList(i("symbol"))
                                        ohideitem.Add(i("symbol"), i("symbol"))
                                    End With
                                End If
                            Next
                            strList = "'" & dr.AsEnumerable().Select(Function(r) r("symbol").ToString()).Aggregate(Function(a, b) a & "','" & b) & "'"
                        End If
                    End Using

                    '========== get log Activity Detail ==========
                    sbLog.Append(_biz.SQL_Log(dtTimestamp, _biz.strDB_REFERENCE_NAME, strSql))
                    sbLog.AppendLine()
                    RemoveNonDuplicateKeys(oList, ohideitem)

                End If

                '========== 8.5 Get Moving Average condition ==========
                If strList <> "" Then
                    sql.Length = 0
                    sql.Append("SELECT symbol,sma5,sma10,sma20,sma50 ")
                    sql.Append("FROM daily_indicator ")
                    ' Both moving-average conditions are evaluated in SQL, at the single timestamp
                    ' returned by GetMaxTimstampTechnical. A symbol without a row at that
                    ' timestamp drops out.
                    sql.Append("WHERE symbol in(" & strList & ") and sma5 > sma20 and sma10 > sma50 and timestamp = '" & GetMaxTimstampTechnical(contech) & "'")
                    strSql = sql.ToString.Trim()
                    strList = ""
                    runningfrom = ""
                    dtTimestamp = Date.Now.ToString("yyyy-MM-dd HH:mm:ss.fff", oGlobalCulture)
                    Using dr As DataTable = contech.ExecuteToDataTable(_biz.strDB_TECHNICAL_NAME, strSql)
                        If (dr IsNot Nothing AndAlso dr.Rows.Count > 0) Then
                            For Each i As DataRow In dr.Rows
                                If oList.ContainsKey(i("symbol")) Then
                                    With oList(i("symbol"))
                                        If Not IsDBNull(i("sma5")) Then
                                            ' The four averages are copied to the item only for
                                            ' symbols that passed, each rounded to three decimals.
                                            .sma5 = Math.Round(i("sma5"), 3)
                                        End If
                                        If Not IsDBNull(i("sma10")) Then
                                            .sma10 = Math.Round(i("sma10"), 3)
                                        End If
                                        If Not IsDBNull(i("sma20")) Then
                                            .sma20 = Math.Round(i("sma20"), 3)
                                        End If
                                        If Not IsDBNull(i("sma50")) Then
                                            .sma50 = Math.Round(i("sma50"), 3)
                                        End If
                                        ohideitem.Add(i("symbol"), i("symbol"))
                                    End With
                                End If
                            Next
                            strList = "'" & dr.AsEnumerable().Select(Function(r) r("symbol").ToString()).Aggregate(Function(a, b) a & "','" & b) & "'"
                        End If
                    End Using

                    '========== get log Activity Detail ==========
                    sbLog.Append(_biz.SQL_Log(dtTimestamp, _biz.strDB_TECHNICAL_NAME, strSql))
                    sbLog.AppendLine()
                    RemoveNonDuplicateKeys(oList, ohideitem)

                End If

                '========== 8.6 Get Dividend Yield > 1 ==========
                If strList <> "" Then
                    sql.Length = 0
                    sql.Append("SELECT sec_name as symbol, dividend_yield ")
                    sql.Append("FROM d_stat ")
                    ' Keeps symbols with dividend_yield above 1 on the date given by
                    ' GetMaxTimstampPSIM. sec_name is aliased to symbol so the same dictionary
                    ' lookup works.
                    sql.Append("WHERE sec_name in(" & strList & ") and dividend_yield  > 1 and date = '" & GetMaxTimstampPSIM(conpsim) & "'")
                    strSql = sql.ToString.Trim()
                    strList = ""
                    runningfrom = ""
                    dtTimestamp = Date.Now.ToString("yyyy-MM-dd HH:mm:ss.fff", oGlobalCulture)
                    Using dr As DataTable = conpsim.ExecuteToDataTable(_biz.strDB_PSIMS_NAME, strSql)
                        If (dr IsNot Nothing AndAlso dr.Rows.Count > 0) Then
                            For Each i As DataRow In dr.Rows
                                If oList.ContainsKey(i("symbol")) Then
                                    With oList(i("symbol"))
                                        If Not IsDBNull(i("dividend_yield")) Then
                                            ' The yield is stored as trimmed text, without the
                                            ' rounding applied to the numeric fields.
                                            .dividend_yield = i("dividend_yield").ToString().Trim()
                                        End If
                                        ohideitem.Add(i("symbol"), i("symbol"))
                                    End With
                                End If
                            Next
                            strList = "'" & dr.AsEnumerable().Select(Function(r) r("symbol").ToString()).Aggregate(Function(a, b) a & "','" & b) & "'"
                        End If
                    End Using

                    '========== get log Activity Detail ==========
                    sbLog.Append(_biz.SQL_Log(dtTimestamp, _biz.strDB_PSIMS_NAME, strSql))
                    sbLog.AppendLine()
                    RemoveNonDuplicateKeys(oList, ohideitem)

                End If

                '========== 8.7 Get Personal List ==========
                If strList <> "" Then
                    sql.Length = 0
                    sql.Append("SELECT symbol ")
                    sql.Append("FROM norlania_user_favorite_symbol ")
                    ' A null user id becomes an empty string. Backslashes and single quotes are
                    ' doubled so the value stays inside its quoted MySQL literal; for example a'b
                    ' becomes a''b. strList is not cleared here because no stage follows.
                    sql.Append("where user_id='" & If(strUserID, "").Replace("\", "\\").Replace("'", "''") & "' and symbol in(" & strList & ") ")
                    strSql = sql.ToString.Trim()
                    runningfrom = ""
                    dtTimestamp = Date.Now.ToString("yyyy-MM-dd HH:mm:ss.fff", oGlobalCulture)
                    Using dr As DataTable = conhtml5.ExecuteToDataTable(_biz.strDB_HTML5_NAME, strSql)
                        If (dr IsNot Nothing AndAlso dr.Rows.Count > 0) Then
                            For Each i As DataRow In dr.Rows
                                If oList.ContainsKey(i("symbol")) Then
                                    With oList(i("symbol"))
                                        ' This stage only marks items. There is no
                                        ' RemoveNonDuplicateKeys call after it, so symbols missing
                                        ' from the user's favorites stay in the result.
                                        .favorite = True
                                    End With
                                End If
                            Next
                        End If
                    End Using

                    '========== get log Activity Detail ==========
                    sbLog.Append(_biz.SQL_Log(dtTimestamp, _biz.strDB_HTML5_NAME, strSql))
                    sbLog.AppendLine()

                End If

                ' The remaining dictionary values are copied into the result in one step, after
                ' all stages succeed.
                newtotalscan_itemResult.symbols.AddRange(oList.Values.ToList())


            Catch ex As Exception
                ' Every exception is passed to DetectErrorMsg with the method signature and
                ' message. Execution then continues to the logging and return below.
                _biz.DetectErrorMsg(ex, System.Reflection.MethodBase.GetCurrentMethod().ToString() + " : " + ex.Message)
            End Try

            ' Both times are formatted the same way and parsed with CDate before subtracting. For
            ' example, a start at 10:00:00.250 and an end at 10:00:01.000 give 750 ms.
            Dim _FullMethodDurations = (CDate(Date.Now.ToString("yyyy-MM-dd HH:mm:ss.fff", oGlobalCulture)) - CDate(_dtStartMethod)).TotalMilliseconds
            sbLog.Append("FullMethodDurations: " & _FullMethodDurations & "ms")
            sbLog.AppendLine()
            ' Written whether or not an exception occurred, so failed runs still log their queries
            ' and duration.
            _biz.WriteDebugLog(sbLog.ToString.Trim(), _FullMethodDurations)

            Return newtotalscan_itemResult
        End Function

    End Class
End Namespace
