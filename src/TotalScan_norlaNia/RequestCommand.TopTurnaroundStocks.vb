' Runs a chain of SQL screens across several databases to build the stock list for one Total Scan
' result, attaching price, moving-average, PE and CFO figures to each symbol. Each stage takes the
' quoted symbol list built from the previous stage's rows and queries one database. It copies
' values into the top_turn entries in tt_list, records matches in tt_matched, and then passes both
' dictionaries to RemoveNonDuplicateKeys. A stage that returns no rows leaves strSymbol empty, so
' every later stage is skipped. A last stage flags the user's favorites without filtering, and
' each finished query plus the total duration goes to the debug log.
Imports Microsoft.VisualBasic
Imports System.Web.HttpContext
Imports System.Data
Imports System.Text
Imports MySql.Data.MySqlClient
Imports TorneRel.Libraries.Database
Imports TorneRel.Libraries.Warrant
Imports TorneRel.Libraries.Compression

Namespace TotalScan_norlaNia
Partial Public Class RequestCommand

#Region " Method "
    ''' <summary>
    ''' Each connector is used only with its own database name: conprs for prices and the SU/LE
    ''' tables, contech for indicators, conpsim for PE data, conref for score and pattern tables,
    ''' and conhtml5 for favorites. The method never throws to the caller, because failures are
    ''' caught below and a result object is always returned.
    ''' </summary>
    Public Function Top_Turnaround_Stocks(ByVal conprs As MySQLConnector _
                                        , ByVal conref As MySQLConnector _
                                        , ByVal contech As MySQLConnector _
                                        , ByVal conpsim As MySQLConnector _
                                        , ByVal conhtml5 As MySQLConnector _
                                        , ByVal strUserID As String) As newtotalscan_item
        ' scan_id is set on this object before any query runs, so a failed scan still returns a
        ' result labelled with its scan type.
        Dim result As New newtotalscan_item()
        Dim objCmd As New StringBuilder
        Dim strQuery As String = ""
        Dim strSymbol As String = ""
        Dim tt As New top_turn
        Dim tt_list As Dictionary(Of String, top_turn) = Nothing
        Dim tt_matched As Dictionary(Of String, String) = Nothing
        Dim strQueryLogTime As String = ""
        Dim strCurrentTime As String = ""
        Dim objSQLLog As New StringBuilder
        Dim timeSpanVal As Double
        ' The start time is kept as a formatted string with milliseconds and is parsed back at the
        ' end to compute the whole method's duration.
        strCurrentTime = Now.ToString("yyyy-MM-dd HH:mm:ss.fff", oGlobalCulture)
        objSQLLog.Append("Method: " & System.Reflection.MethodBase.GetCurrentMethod().Name)
        objSQLLog.AppendLine()
        objSQLLog.Append("Screen: Total Scan")
        objSQLLog.AppendLine()
        Try
            ' The returned value is spliced directly between the parentheses of an IN clause, so
            ' it must already be a quoted, comma-separated symbol list.
            strSymbol = _biz.GetStartSymbolFromSU_ExDW(conprs)
            result.scan_id = criteria.top_turnaround_stock
            tt_list = New Dictionary(Of String, top_turn)
            tt_matched = New Dictionary(Of String, String)
            ' One StringBuilder is reused for every query, so each stage resets its length before
            ' appending new SQL.
            objCmd.Length = 0
            objCmd.Append("select dp.share,max(dp.timestamp)as timestamp ")
            objCmd.Append("FROM daily_price as dp ")
            ' The date filter keeps shares with a daily price strictly after the day thirty days
            ' before now, using date-only format. For example, a run on the 31st of a month uses
            ' the 1st as the cutoff. The max timestamp column is selected but only the share
            ' column is read below.
            objCmd.Append("WHERE dp.share in(" & strSymbol & ") and dp.timestamp>'" & Now.AddDays(-30).ToString("yyyy-MM-dd", oGlobalCulture) & "' and dp.symboltypeid=0 group by dp.share")
            strQuery = objCmd.ToString.Trim()
            ' strSymbol is cleared before the result is read, so if no share has a recent price it
            ' stays empty and the next stage is skipped.
            strSymbol = ""
            strQueryLogTime = ""
            strQueryLogTime = Now.ToString("yyyy-MM-dd HH:mm:ss.fff", oGlobalCulture)
            Using dt2 = conprs.ExecuteToDataTable(_biz.strDB_PRS_NAME, strQuery)
                If Not dt2 Is Nothing Then
                    If dt2.Rows.Count > 0 Then
                        ' Aggregate joins the shares with "','" and the outer quotes close the
                        ' list. Rows A, B and C give 'A','B','C', and a single row A gives 'A'.
                        ' Aggregate without a seed fails on an empty sequence, which the row-count
                        ' check above prevents.
                        strSymbol = "'" + (From f In dt2 Select share = f("share").ToString()).Aggregate(Function(f1, f2) f1 + "','" + f2) + "'"
                    End If
                End If
            End Using
            ' The logged time was captured before the query ran, so each log entry records when
            ' its query started, not when it ended.
            objSQLLog.Append(_biz.SQL_Log(strQueryLogTime, _biz.strDB_PRS_NAME, strQuery))
            objSQLLog.AppendLine()

            ' Unlike the later stages, this block does not clear strSymbol before querying. If the
            ' join returns no rows, the recent-price list carries on into the SMA stage, where no
            ' symbol is found in the empty tt_list.
            If strSymbol <> "" Then
                objCmd.Length = 0
                objCmd.Append("SELECT s.share as symbol, s.ceiling, s.floor, s.ipoprice as ipo, l.excprice as last, l.priorcloseprice as prev, l.chg, l.percentchange as pchg ")
                objCmd.Append("FROM SU s, LE l ")
                ' This join drops shares marked delisted with 'D' or with a non-empty npg, and it
                ' pairs SU and LE rows on both share and secnum.
                objCmd.Append("WHERE s.share in(" + strSymbol + ") and s.delist <> 'D' and s.npg = '' and s.share = l.share and s.secnum = l.secnum ")
                objCmd.Append("order by s.share asc")
                strQuery = objCmd.ToString.Trim()
                strQueryLogTime = ""
                strQueryLogTime = Now.ToString("yyyy-MM-dd HH:mm:ss.fff", oGlobalCulture)
                Using dt2 = conprs.ExecuteToDataTable(_biz.strDB_PRS_NAME, strQuery)
                    If Not dt2 Is Nothing Then
                        If dt2.Rows.Count > 0 Then
                            For Each dr2 As DataRow In dt2.Rows
                                tt = New top_turn
                                With tt
                                    If Not IsDBNull(dr2("symbol")) Then .symbol = dr2("symbol").ToString.Trim()
                                    ' Prices are rounded to three decimals as they are copied; a
                                    ' NULL column leaves the top_turn field at its default.
                                    If Not IsDBNull(dr2("ceiling")) Then .ceiling = Math.Round(dr2("ceiling"), 3)
                                    If Not IsDBNull(dr2("floor")) Then .floor = Math.Round(dr2("floor"), 3)
                                    If Not IsDBNull(dr2("ipo")) Then .ipo = Math.Round(dr2("ipo"), 3)
                                    If Not IsDBNull(dr2("last")) Then .last = Math.Round(dr2("last"), 3)
                                    If Not IsDBNull(dr2("prev")) Then .prev = Math.Round(dr2("prev"), 3)
                                    If Not IsDBNull(dr2("chg")) Then .chg = dr2("chg").ToString.Trim()
                                    If Not IsDBNull(dr2("pchg")) Then .pchg = dr2("pchg").ToString.Trim()

                                    ' The change is recomputed rather than trusted from LE. For
                                    ' example, last 10.5 and prev 10 give chg 0.5 and pchg 5. With
                                    ' prev 0 and ipo 8, last 10 gives chg 2 and pchg 25. If last
                                    ' is 0, both are forced to 0. If last is set but prev and ipo
                                    ' are both 0, the database chg and pchg are kept.
                                    If .last <> 0 Then
                                        If .prev <> 0 Then
                                            .chg = .last - .prev
                                            If (.chg <> 0) AndAlso (.prev <> 0) Then
                                                .pchg = (.chg * 100) / .prev
                                            End If
                                        ElseIf .ipo <> 0 Then
                                            .chg = .last - .ipo
                                            If (.chg <> 0) AndAlso (.ipo <> 0) Then
                                                .pchg = (.chg * 100) / .ipo
                                            End If
                                        End If
                                    Else
                                        .chg = 0
                                        .pchg = 0
                                    End If

                                    ' Rounding happens once, after whichever branch ran, so both
                                    ' stored and recomputed changes end with three decimals.
                                    .chg = Math.Round(.chg, 3)
                                    .pchg = Math.Round(.pchg, 3)

                                    ' Dictionary.Add fails on a repeated key, so a share that the
                                    ' SU/LE join returns twice raises an exception and ends the
                                    ' scan in the Catch.
                                    tt_list.Add(.symbol, tt)
                                End With
                            Next
                            ' The next stage's list is rebuilt from this join's rows, so shares
                            ' dropped by the delist or npg filters are no longer queried.
                            strSymbol = "'" + (From f In dt2 Select symbol = f("symbol").ToString()).Aggregate(Function(f1, f2) f1 + "','" + f2) + "'"
                        End If
                    End If
                    objSQLLog.Append(_biz.SQL_Log(strQueryLogTime, _biz.strDB_PRS_NAME, strQuery))
                    objSQLLog.AppendLine()
                End Using
            End If

            '2.SMA10 > SMA20
            If strSymbol <> "" Then
                objCmd.Length = 0
                ' Only symbols whose sma10 is above sma20 come back, and both averages are stored
                ' on the entry rounded to three decimals.
                objCmd.Append("SELECT symbol,sma10,sma20 ")
                objCmd.Append("FROM daily_indicator ")
                ' A symbol is kept only if it has an indicator row dated exactly at the returned
                ' timestamp. There is no GROUP BY, so two rows for one symbol on that date would
                ' make tt_matched.Add throw.
                objCmd.Append("WHERE symbol in(" & strSymbol & ") and  sma10 > sma20 and timestamp = '" & GetMaxTimstampTechnical(contech) & "'")
                strQuery = objCmd.ToString().Trim()
                strSymbol = ""
                strQueryLogTime = ""
                strQueryLogTime = Now.ToString("yyyy-MM-dd HH:mm:ss.fff", oGlobalCulture)
                Using dt2 = contech.ExecuteToDataTable(_biz.strDB_TECHNICAL_NAME, strQuery)
                    If Not dt2 Is Nothing Then
                        If dt2.Rows.Count > 0 Then
                            For Each dr2 As DataRow In dt2.Rows
                                If tt_list.ContainsKey(dr2("symbol")) Then
                                    With tt_list.Item(dr2("symbol"))
                                        If Not IsDBNull(dr2("sma10")) Then .sma10 = Math.Round(dr2("sma10"), 3)
                                        If Not IsDBNull(dr2("sma20")) Then .sma20 = Math.Round(dr2("sma20"), 3)

                                        tt_matched.Add(dr2("symbol"), dr2("symbol"))
                                    End With
                                End If
                            Next
                            ' The next list is built from every row this query returned, including
                            ' any symbol that is not a key of tt_list.
                            strSymbol = "'" + (From f In dt2 Select symbol = f("symbol").ToString()).Aggregate(Function(f1, f2) f1 + "','" + f2) + "'"
                        End If
                    End If
                End Using
                objSQLLog.Append(_biz.SQL_Log(strQueryLogTime, _biz.strDB_TECHNICAL_NAME, strQuery))
                objSQLLog.AppendLine()

                ' tt_matched holds the symbols this stage matched. Its Add throws if a symbol is
                ' already a key, so any duplicate row ends the whole scan in the Catch.
                RemoveNonDuplicateKeys(tt_list, tt_matched)
            End If

            '3.PER Ratio > 0
            If strSymbol <> "" Then
                objCmd.Length = 0
                ' pe is stored as trimmed text rather than a rounded number, and the query keeps
                ' only rows with a positive pe dated at the date returned by GetMaxTimstampPSIM.
                objCmd.Append("SELECT sec_name as symbol, pe ")
                objCmd.Append("FROM d_stat ")
                objCmd.Append("WHERE sec_name in(" & strSymbol & ") and pe > 0 and date = '" & GetMaxTimstampPSIM(conpsim) & "'")
                strQuery = objCmd.ToString().Trim()
                strSymbol = ""
                strQueryLogTime = ""
                strQueryLogTime = Now.ToString("yyyy-MM-dd HH:mm:ss.fff", oGlobalCulture)
                Using dt2 = conpsim.ExecuteToDataTable(_biz.strDB_PSIMS_NAME, strQuery)
                    If Not dt2 Is Nothing Then
                        If dt2.Rows.Count > 0 Then
                            For Each dr2 As DataRow In dt2.Rows
                                If tt_list.ContainsKey(dr2("symbol")) Then
                                    With tt_list.Item(dr2("symbol"))
                                        If Not IsDBNull(dr2("pe")) Then .pe = dr2("pe").ToString.Trim()
                                        tt_matched.Add(dr2("symbol"), dr2("symbol"))
                                    End With
                                End If
                            Next
                            strSymbol = "'" + (From f In dt2 Select symbol = f("symbol").ToString()).Aggregate(Function(f1, f2) f1 + "','" + f2) + "'"
                        End If
                    End If
                End Using
                objSQLLog.Append(_biz.SQL_Log(strQueryLogTime, _biz.strDB_PSIMS_NAME, strQuery))
                objSQLLog.AppendLine()

                RemoveNonDuplicateKeys(tt_list, tt_matched)
            End If

            '4.CFO/4Q >0
            If strSymbol <> "" Then
                objCmd.Length = 0
                objCmd.Append("SELECT fgs.symbol, fgs.compare_value ")
                objCmd.Append("FROM f_score_g_score_detail fgs ")
                ' GROUP BY gives one row per symbol, so tt_matched.Add cannot see the same symbol
                ' twice within this stage. compare_value then comes from any one of the grouped
                ' rows.
                objCmd.Append("WHERE fgs.symbol in(" + strSymbol + ") and fgs.type_id = 3 and fgs.compare_value > 0 ")
                objCmd.Append("group by fgs.symbol ")
                objCmd.Append("order by fgs.symbol asc")
                strQuery = objCmd.ToString.Trim()
                strSymbol = ""
                strQueryLogTime = ""
                strQueryLogTime = Now.ToString("yyyy-MM-dd HH:mm:ss.fff", oGlobalCulture)
                Using dt2 = conref.ExecuteToDataTable(_biz.strDB_REFERENCE_NAME, strQuery)
                    If Not dt2 Is Nothing Then
                        If dt2.Rows.Count > 0 Then
                            For Each dr2 As DataRow In dt2.Rows
                                If tt_list.ContainsKey(dr2("symbol")) Then
                                    With tt_list.Item(dr2("symbol"))
                                        ' The grouped compare_value is rounded to three decimals
                                        ' and stored as cfo_4_quarter; rows are already limited to
                                        ' type_id 3 with a positive value.
                                        If Not IsDBNull(dr2("compare_value")) Then .cfo_4_quarter = Math.Round(dr2("compare_value"), 3)
                                        tt_matched.Add(dr2("symbol"), dr2("symbol"))
                                    End With
                                End If
                            Next
                            strSymbol = "'" + (From f In dt2 Select symbol = f("symbol").ToString()).Aggregate(Function(f1, f2) f1 + "','" + f2) + "'"
                        End If
                    End If
                End Using
                objSQLLog.Append(_biz.SQL_Log(strQueryLogTime, _biz.strDB_REFERENCE_NAME, strQuery))
                objSQLLog.AppendLine()

                RemoveNonDuplicateKeys(tt_list, tt_matched)
            End If

            '5.EPS increasing
            If strSymbol <> "" Then
                objCmd.Length = 0
                objCmd.Append("SELECT tdp.share as symbol ")
                objCmd.Append("FROM tbl_trans_daily_pattern tdp ")
                ' This stage copies no values. A symbol passes only if at least one row exists for
                ' this pattern_id with symboltypeid 1. GROUP BY ensures each symbol appears once.
                objCmd.Append("WHERE tdp.share in(" + strSymbol + ") and tdp.pattern_id = 141 and tdp.symboltypeid = 1 ")
                objCmd.Append("group by tdp.share ")
                objCmd.Append("order by tdp.share asc")
                strQuery = objCmd.ToString.Trim()
                strSymbol = ""
                strQueryLogTime = ""
                strQueryLogTime = Now.ToString("yyyy-MM-dd HH:mm:ss.fff", oGlobalCulture)
                Using dt2 = conref.ExecuteToDataTable(_biz.strDB_REFERENCE_NAME, strQuery)
                    If Not dt2 Is Nothing Then
                        If dt2.Rows.Count > 0 Then
                            For Each dr2 As DataRow In dt2.Rows
                                If tt_list.ContainsKey(dr2("symbol")) Then
                                    With tt_list.Item(dr2("symbol"))
                                        tt_matched.Add(dr2("symbol"), dr2("symbol"))
                                    End With
                                End If
                            Next
                            strSymbol = "'" + (From f In dt2 Select symbol = f("symbol").ToString()).Aggregate(Function(f1, f2) f1 + "','" + f2) + "'"
                        End If
                    End If
                End Using
                objSQLLog.Append(_biz.SQL_Log(strQueryLogTime, _biz.strDB_REFERENCE_NAME, strQuery))
                objSQLLog.AppendLine()

                RemoveNonDuplicateKeys(tt_list, tt_matched)
            End If

            '6.Revenue increasing
            If strSymbol <> "" Then
                objCmd.Length = 0
                objCmd.Append("SELECT tdp.share as symbol ")
                objCmd.Append("FROM tbl_trans_daily_pattern tdp ")
                ' This stage has the same membership-only shape as the previous one, but uses a
                ' different pattern_id.
                objCmd.Append("WHERE tdp.share in(" + strSymbol + ") and tdp.pattern_id = 121 and tdp.symboltypeid = 1 ")
                objCmd.Append("group by tdp.share ")
                objCmd.Append("order by tdp.share asc")
                strQuery = objCmd.ToString.Trim()
                strSymbol = ""
                strQueryLogTime = ""
                strQueryLogTime = Now.ToString("yyyy-MM-dd HH:mm:ss.fff", oGlobalCulture)
                Using dt2 = conref.ExecuteToDataTable(_biz.strDB_REFERENCE_NAME, strQuery)
                    If Not dt2 Is Nothing Then
                        If dt2.Rows.Count > 0 Then
                            For Each dr2 As DataRow In dt2.Rows
                                If tt_list.ContainsKey(dr2("symbol")) Then
                                    With tt_list.Item(dr2("symbol"))
                                        tt_matched.Add(dr2("symbol"), dr2("symbol"))
                                    End With
                                End If
                            Next
                            strSymbol = "'" + (From f In dt2 Select symbol = f("symbol").ToString()).Aggregate(Function(f1, f2) f1 + "','" + f2) + "'"
                        End If
                    End If
                End Using
                objSQLLog.Append(_biz.SQL_Log(strQueryLogTime, _biz.strDB_REFERENCE_NAME, strQuery))
                objSQLLog.AppendLine()

                RemoveNonDuplicateKeys(tt_list, tt_matched)
            End If

            '7.FY EVAL > 1 ZACKS r4
            If strSymbol <> "" Then
                objCmd.Length = 0
                objCmd.Append("SELECT fgs.symbol, fgs.compare_value ")
                objCmd.Append("FROM f_score_g_score_detail fgs ")
                ' type_id is compared as a quoted string here, and a symbol passes when any row of
                ' that type has value 'Y'. Only the symbol column is used below.
                objCmd.Append("WHERE fgs.symbol in(" + strSymbol + ") and type_id='9' and value='Y' ")
                objCmd.Append("group by fgs.symbol ")
                objCmd.Append("order by fgs.symbol asc")
                strQuery = objCmd.ToString.Trim()
                strSymbol = ""
                strQueryLogTime = ""
                strQueryLogTime = Now.ToString("yyyy-MM-dd HH:mm:ss.fff", oGlobalCulture)
                Using dt2 = conref.ExecuteToDataTable(_biz.strDB_REFERENCE_NAME, strQuery)
                    If Not dt2 Is Nothing Then
                        If dt2.Rows.Count > 0 Then
                            For Each dr2 As DataRow In dt2.Rows
                                If tt_list.ContainsKey(dr2("symbol")) Then
                                    With tt_list.Item(dr2("symbol"))
                                        tt_matched.Add(dr2("symbol"), dr2("symbol"))
                                    End With
                                End If
                            Next
                            strSymbol = "'" + (From f In dt2 Select symbol = f("symbol").ToString()).Aggregate(Function(f1, f2) f1 + "','" + f2) + "'"
                        End If
                    End If
                End Using
                objSQLLog.Append(_biz.SQL_Log(strQueryLogTime, _biz.strDB_REFERENCE_NAME, strQuery))
                objSQLLog.AppendLine()

                RemoveNonDuplicateKeys(tt_list, tt_matched)
            End If

            '8.FY1 Est r4
            If strSymbol <> "" Then
                objCmd.Length = 0
                objCmd.Append("SELECT fgs.symbol, fgs.compare_value ")
                objCmd.Append("FROM f_score_g_score_detail fgs ")
                ' This stage has the same shape as the previous f_score_g_score_detail stage, but
                ' uses a different type_id.
                objCmd.Append("WHERE fgs.symbol in(" + strSymbol + ") and type_id='5' and value='Y' ")
                objCmd.Append("group by fgs.symbol ")
                objCmd.Append("order by fgs.symbol asc")
                strQuery = objCmd.ToString.Trim()
                strSymbol = ""
                strQueryLogTime = ""
                strQueryLogTime = Now.ToString("yyyy-MM-dd HH:mm:ss.fff", oGlobalCulture)
                Using dt2 = conref.ExecuteToDataTable(_biz.strDB_REFERENCE_NAME, strQuery)
                    If Not dt2 Is Nothing Then
                        If dt2.Rows.Count > 0 Then
                            For Each dr2 As DataRow In dt2.Rows
                                If tt_list.ContainsKey(dr2("symbol")) Then
                                    With tt_list.Item(dr2("symbol"))
                                        tt_matched.Add(dr2("symbol"), dr2("symbol"))
                                    End With
                                End If
                            Next
                            strSymbol = "'" + (From f In dt2 Select symbol = f("symbol").ToString()).Aggregate(Function(f1, f2) f1 + "','" + f2) + "'"
                        End If
                    End If
                End Using
                objSQLLog.Append(_biz.SQL_Log(strQueryLogTime, _biz.strDB_REFERENCE_NAME, strQuery))
                objSQLLog.AppendLine()

                RemoveNonDuplicateKeys(tt_list, tt_matched)
            End If

            '11.Favorite stock
            If strSymbol <> "" Then
                objCmd.Length = 0
                objCmd.Append("SELECT symbol ")
                objCmd.Append("FROM norlania_user_favorite_symbol ")
                ' A null user ID becomes an empty string, and the ID is escaped before being
                ' quoted into the SQL. This stage does not clear strSymbol and does not call
                ' RemoveNonDuplicateKeys, so it only flags entries and never removes any.
                objCmd.Append("where user_id='" & MySqlHelper.EscapeString(If(strUserID, "")) & "' and symbol in(" & strSymbol & ") ")
                strQuery = objCmd.ToString.Trim()
                strQueryLogTime = ""
                strQueryLogTime = Now.ToString("yyyy-MM-dd HH:mm:ss.fff", oGlobalCulture)
                Using dt2 = conhtml5.ExecuteToDataTable(_biz.strDB_HTML5_NAME, strQuery)
                    If Not dt2 Is Nothing Then
                        If dt2.Rows.Count > 0 Then
                            For Each dr2 As DataRow In dt2.Rows
                                If tt_list.ContainsKey(dr2("symbol")) Then
                                    With tt_list.Item(dr2("symbol"))
                                        ' favorite is only ever set to True here, so symbols
                                        ' absent from the user's list keep the default value of
                                        ' the field.
                                        .favorite = True
                                    End With
                                End If
                            Next
                        End If
                    End If
                End Using
                objSQLLog.Append(_biz.SQL_Log(strQueryLogTime, _biz.strDB_HTML5_NAME, strQuery))
                objSQLLog.AppendLine()
            End If

            ' Whatever entries remain in tt_list after the stages are copied into the result. If
            ' an exception occurs earlier, this line is skipped and no symbols are added from this
            ' call.
            result.symbols.AddRange(tt_list.Values().ToList)
        Catch ex As Exception
            ' The error is reported with the method signature and message and then swallowed, so
            ' the caller gets the partly filled result instead of an exception.
            _biz.DetectErrorMsg(ex, Reflection.MethodBase.GetCurrentMethod().ToString() & " : " & ex.Message)
        End Try

        ' The current time is formatted and parsed the same way as the start string, and the
        ' difference in milliseconds is the full method duration.
        timeSpanVal = (CDate(Now.ToString("yyyy-MM-dd HH:mm:ss.fff", oGlobalCulture)) - CDate(strCurrentTime)).TotalMilliseconds
        objSQLLog.Append("FullMethodDurations: " & timeSpanVal & "ms")
        objSQLLog.AppendLine()
        ' Logging sits outside the Try, so the collected query log and the duration are written
        ' whether or not the scan failed.
        _biz.WriteDebugLog(objSQLLog.ToString.Trim, timeSpanVal)

        Return result
    End Function

#End Region

End Class
End Namespace
