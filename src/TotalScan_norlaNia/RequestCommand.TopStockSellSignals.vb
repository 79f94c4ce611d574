' Screens a set of share symbols down to a short list by running a chain of SQL queries against
' several databases, where each step only looks at the symbols the previous step returned. The
' quoted, comma separated list in strCriteria carries the survivors from one step to the next.
' When a step produces no rows, the list becomes empty and every later step is skipped. dicResult
' holds one top_stock_ss per symbol, filled in from the price query, and dicSymbolCompare records
' which symbols each filter matched before RemoveNonDuplicateKeys is called with both
' dictionaries. Every query's timing is appended to strLog, and the log is written once at the
' end, even when an exception stopped the chain.
Imports System.Web.Services
Imports System.Xml.XPath
Imports System.Xml.Serialization
Imports System.Web
Imports System.Text
Imports System.Web.Script.Services
Imports System.Web.Script.Serialization
Imports TorneRel.Libraries.Database
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports System.Data
Imports MongoDB.Driver
Imports MongoDB.Bson
Imports System.Data.SqlClient

Namespace TotalScan_norlaNia
Partial Public Class RequestCommand

    ''' <summary>
    ''' Uses conprs for the symbol and price queries, conref for the score and pattern filters,
    ''' contech for moving averages, conpsim for dividend yield and conhtml5 for the user's
    ''' favorites. On an exception the returned item gets no symbols from this call, because
    ''' AddRange is the last step inside the Try.
    ''' </summary>
    Public Function Top_Stock_Sell_Signals(conprs As MySQLConnector, conref As MySQLConnector, contech As MySQLConnector, conpsim As MySQLConnector, conhtml5 As MySQLConnector, strUserID As String) As newtotalscan_item
        Dim obj As New newtotalscan_item
        Dim strCriteria As String = ""
        Dim strQuery As String = ""
        Dim strSQL As New StringBuilder
        Dim tmpItem As New top_stock_ss
        Dim dicResult As Dictionary(Of String, top_stock_ss) = Nothing
        Dim dicSymbolCompare As Dictionary(Of String, String) = Nothing
        Dim strStartTime As String = ""
        Dim strMethodStartTime As String = ""
        ' Elapsed milliseconds for the whole method, passed to WriteDebugLog along with the log
        ' text.
        Dim dblExecTimes As Double

#Region "Logs"
        Dim strLog As New StringBuilder
        ' Kept as a formatted string with milliseconds so it can be parsed back with CDate for the
        ' duration at the end.
        strMethodStartTime = Now.ToString("yyyy-MM-dd HH:mm:ss.fff", oGlobalCulture)
        strLog.Append("Method: " & System.Reflection.MethodBase.GetCurrentMethod().Name)
        strLog.AppendLine()
        strLog.Append("Screen: Total Scan")
        strLog.AppendLine()
#End Region

        Try
            ' The result is placed inside IN(...) unchanged, so it must already be a quoted, comma
            ' separated symbol list.
            strCriteria = _biz.GetStartSymbolFromSU_SET100(conprs)
            obj.scan_id = criteria.top_stock_sell_signals

            dicResult = New Dictionary(Of String, top_stock_ss)
            dicSymbolCompare = New Dictionary(Of String, String)

#Region "Get symbols traded in the last 30 days"

            ' Setting Length to zero empties the shared builder so each query starts from nothing.
            strSQL.Length = 0
            strSQL.Append("select dp.share,max(dp.timestamp)as timestamp ")
            strSQL.Append("FROM daily_price as dp ")
            ' The cutoff is 30 days before now, formatted as yyyy-MM-dd, and the comparison is
            ' strictly greater than. Only the share column of the result is used later.
            strSQL.Append("WHERE dp.share in(" & strCriteria & ") and dp.timestamp>'" & Now.AddDays(-30).ToString("yyyy-MM-dd", oGlobalCulture) & "' and dp.symboltypeid=0 group by dp.share")
            strQuery = strSQL.ToString.Trim

#End Region

            ' Reset first so that a query with no rows leaves the list empty, which skips every
            ' later step.
            strCriteria = ""
            strStartTime = ""
            strStartTime = Now.ToString("yyyy-MM-dd HH:mm:ss.fff", oGlobalCulture)
            Using dtSymbol As DataTable = conprs.ExecuteToDataTable(_biz.strDB_PRS_NAME, strQuery)
                If dtSymbol IsNot Nothing AndAlso dtSymbol.Rows.Count > 0 Then
                    ' Rows AAA and BBB give 'AAA','BBB', ready for the next IN clause.
                    strCriteria = "'" & String.Join("','", (From p In dtSymbol Select p("share").ToString.Trim).ToArray) & "'"
                End If
            End Using
            strLog.Append(_biz.SQL_Log(strStartTime, _biz.strDB_PRS_NAME, strQuery))
            strLog.AppendLine()

            If strCriteria <> "" Then

#Region "Retrive Price Change from Latest Equity"

                strSQL.Length = 0
                strSQL.Append("SELECT s.share as symbol, s.ceiling, s.floor, s.ipoprice as ipo, l.excprice as last, l.priorcloseprice as prev, l.chg, l.percentchange as pchg ")
                strSQL.Append("FROM SU s, LE l ")
                ' Joins SU to LE on both share and secnum. Rows with delist 'D' or a non-empty npg
                ' are dropped.
                strSQL.Append("WHERE s.share in(" & strCriteria & ") and s.delist <> 'D' and s.npg = '' and s.share = l.share and s.secnum = l.secnum ")
                strSQL.Append("order by s.share asc")
                strQuery = strSQL.ToString.Trim

                strStartTime = ""
                strStartTime = Now.ToString("yyyy-MM-dd HH:mm:ss.fff", oGlobalCulture)
                Using dt As DataTable = conprs.ExecuteToDataTable(_biz.strDB_PRS_NAME, strQuery)
                    If Not dt Is Nothing AndAlso dt.Rows.Count > 0 Then
                        For Each row As DataRow In dt.Rows

                            ' A new instance for each row is required because the dictionary
                            ' stores the object itself.
                            tmpItem = New top_stock_ss
                            With tmpItem
                                If Not IsDBNull(row("symbol")) Then
                                    .symbol = row("symbol").ToString.Trim
                                End If
                                If Not IsDBNull(row("ceiling")) Then
                                    ' Math.Round receives the raw column value and rounds it to
                                    ' three decimals.
                                    .ceiling = Math.Round(row("ceiling"), 3)
                                End If
                                If Not IsDBNull(row("floor")) Then
                                    .floor = Math.Round(row("floor"), 3)
                                End If
                                If Not IsDBNull(row("ipo")) Then
                                    .ipo = Math.Round(row("ipo"), 3)
                                End If
                                If Not IsDBNull(row("last")) Then
                                    .last = Math.Round(row("last"), 3)
                                End If
                                If Not IsDBNull(row("prev")) Then
                                    .prev = Math.Round(row("prev"), 3)
                                End If

                                ' The stored change values are only fallbacks; the block below
                                ' replaces them whenever it can compute its own.
                                If Not IsDBNull(row("chg")) Then
                                    .chg = row("chg").ToString.Trim
                                End If

                                If Not IsDBNull(row("pchg")) Then
                                    .pchg = row("pchg").ToString.Trim
                                End If

                                ' With last 10.5 and prev 10, chg is 0.5 and pchg is 5. With prev
                                ' 0, ipo 8 and last 10, chg is 2 and pchg is 25. With prev and ipo
                                ' both 0, the stored values stay. When the computed chg is 0, pchg
                                ' keeps its stored value.
                                If .last <> 0 Then
                                    If .prev <> 0 Then
                                        .chg = .last - .prev

                                        If .chg <> 0 AndAlso .prev <> 0 Then
                                            .pchg = (.chg * 100) / .prev
                                        End If
                                    ElseIf .ipo <> 0 Then
                                        .chg = .last - .ipo

                                        If .chg <> 0 AndAlso .ipo <> 0 Then
                                            .pchg = (.chg * 100) / .ipo
                                        End If
                                    End If
                                Else
                                    ' A zero last price forces both change values to zero,
                                    ' whatever the database held.
                                    .chg = 0
                                    .pchg = 0
                                End If

                                .chg = Math.Round(.chg, 3)
                                .pchg = Math.Round(.pchg, 3)

                                ' Add throws if the join returns the same symbol twice. The Catch
                                ' then ends the method, and no symbols are returned.
                                dicResult.Add(.symbol, tmpItem)
                            End With

                        Next
                        ' From here on, the candidate list holds only symbols that have price
                        ' rows.
                        strCriteria = "'" & String.Join("','", (From p In dt Select p("symbol").ToString.Trim).ToArray) & "'"
                    End If
                    strLog.Append(_biz.SQL_Log(strStartTime, _biz.strDB_PRS_NAME, strQuery))
                    strLog.AppendLine()

                End Using

#End Region

            End If

            If strCriteria <> "" Then

#Region "f_score cfo"

                strSQL.Length = 0
                strSQL.Append("SELECT fgs.symbol as symbol, fgs.compare_value ")
                strSQL.Append("FROM f_score_g_score_detail fgs  ")
                ' Group by symbol returns one row for each matching symbol, so each symbol is
                ' recorded in the compare dictionary at most once per step.
                strSQL.Append("WHERE fgs.symbol in(" & strCriteria & ") and fgs.type_id = 3 and fgs.compare_value > 0 ")
                strSQL.Append("group by fgs.symbol ")
                strSQL.Append("order by fgs.symbol asc")
                strQuery = strSQL.ToString.Trim

                ' Cleared before the query so that an empty result ends the chain.
                strCriteria = ""
                strStartTime = ""
                strStartTime = Now.ToString("yyyy-MM-dd HH:mm:ss.fff", oGlobalCulture)
                Using dt As DataTable = conref.ExecuteToDataTable(_biz.strDB_REFERENCE_NAME, strQuery)
                    If dt IsNot Nothing AndAlso dt.Rows.Count > 0 Then
                        For Each row As DataRow In dt.Rows
                            ' The key is not trimmed here, unlike the criteria strings. A padded
                            ' symbol would fail this lookup and not be recorded.
                            If dicResult.ContainsKey(CStr(row("symbol"))) = True Then ' check symbol
                                With dicResult(CStr(row("symbol")))

                                    If Not IsDBNull(row("compare_value")) Then
                                        .cfo_4_quarter = Math.Round(row("compare_value"), 3)
                                    End If

                                    dicSymbolCompare.Add(CStr(row("symbol")), CStr(row("symbol")))

                                End With
                            End If
                        Next
                        ' The next criteria come from this query's rows, which the IN clause
                        ' already limits to earlier survivors.
                        strCriteria = "'" & String.Join("','", (From p In dt Select p("symbol").ToString.Trim).ToArray) & "'"
                    End If
                End Using
                strLog.Append(_biz.SQL_Log(strStartTime, _biz.strDB_REFERENCE_NAME, strQuery))
                strLog.AppendLine()

                ' Runs whenever this step runs, even if the query returned no rows, so an empty
                ' match set is still passed to RemoveNonDuplicateKeys.
                Call RemoveNonDuplicateKeys(Of String, top_stock_ss)(dicResult, dicSymbolCompare)
#End Region

            End If

            If strCriteria <> "" Then
                'sell signals
#Region "Base on Technical"

                strSQL.Length = 0
                strSQL.Append("SELECT tdp.share as symbol ")
                strSQL.Append("FROM tbl_trans_daily_pattern tdp ")
                ' Grouping gives at most one row per share, however many matching pattern rows it
                ' has.
                strSQL.Append("WHERE tdp.share in(" & strCriteria & ") and tdp.pattern_id = 26 and tdp.symboltypeid = 1 ")
                strSQL.Append("group by tdp.share ")
                strSQL.Append("order by tdp.share asc")
                strQuery = strSQL.ToString.Trim

                strCriteria = ""
                strStartTime = ""
                strStartTime = Now.ToString("yyyy-MM-dd HH:mm:ss.fff", oGlobalCulture)
                Using dt As DataTable = conref.ExecuteToDataTable(_biz.strDB_REFERENCE_NAME, strQuery)
                    If dt IsNot Nothing AndAlso dt.Rows.Count > 0 Then
                        For Each row As DataRow In dt.Rows
                            If dicResult.ContainsKey(CStr(row("symbol"))) = True Then ' check symbol
                                With dicResult(CStr(row("symbol")))
                                    ' This step copies no fields. It only records that the symbol
                                    ' matched.
                                    dicSymbolCompare.Add(CStr(row("symbol")), CStr(row("symbol")))
                                End With
                            End If
                        Next
                        strCriteria = "'" & String.Join("','", (From p In dt Select p("symbol").ToString.Trim).ToArray) & "'"
                    End If
                End Using
                strLog.Append(_biz.SQL_Log(strStartTime, _biz.strDB_REFERENCE_NAME, strQuery))
                strLog.AppendLine()

                ' Same removal step as after the score filter, now with the symbols that matched
                ' the pattern.
                Call RemoveNonDuplicateKeys(Of String, top_stock_ss)(dicResult, dicSymbolCompare)
#End Region

            End If

            If strCriteria <> "" Then

#Region "Retrive top_stock_sell_signals from daily_indicator cross-sectional"

                strSQL.Length = 0
                strSQL.Append("SELECT symbol,sma5,sma10,sma20,sma50 ")
                strSQL.Append("FROM daily_indicator ")
                ' Keeps symbols whose 5-day average is below the 20-day and whose 10-day is below
                ' the 50-day, on the latest technical timestamp only. For example, sma5 9.8, sma20
                ' 10.2, sma10 9.9 and sma50 10.5 pass.
                strSQL.Append("WHERE symbol in(" & strCriteria & ") and sma5 < sma20 and sma10 < sma50 and timestamp = '" & GetMaxTimstampTechnical(contech) & "'")
                strQuery = strSQL.ToString.Trim

                strCriteria = ""
                strStartTime = ""
                strStartTime = Now.ToString("yyyy-MM-dd HH:mm:ss.fff", oGlobalCulture)
                Using dt As DataTable = contech.ExecuteToDataTable(_biz.strDB_TECHNICAL_NAME, strQuery)
                    If dt IsNot Nothing AndAlso dt.Rows.Count > 0 Then
                        For Each row As DataRow In dt.Rows
                            ' Copies the four averages into the surviving item before recording
                            ' the match.
                            If dicResult.ContainsKey(CStr(row("symbol"))) = True Then ' check symbol
                                With dicResult(CStr(row("symbol")))
                                    If Not IsDBNull(row("sma5")) Then
                                        .sma5 = Math.Round(row("sma5"), 3)
                                    End If
                                    If Not IsDBNull(row("sma10")) Then
                                        .sma10 = Math.Round(row("sma10"), 3)
                                    End If
                                    If Not IsDBNull(row("sma20")) Then
                                        .sma20 = Math.Round(row("sma20"), 3)
                                    End If
                                    If Not IsDBNull(row("sma50")) Then
                                        .sma50 = Math.Round(row("sma50"), 3)
                                    End If
                                    dicSymbolCompare.Add(CStr(row("symbol")), CStr(row("symbol")))
                                End With
                            End If
                        Next
                        strCriteria = "'" & String.Join("','", (From p In dt Select p("symbol").ToString.Trim).ToArray) & "'"
                    End If
                End Using
                strLog.Append(_biz.SQL_Log(strStartTime, _biz.strDB_TECHNICAL_NAME, strQuery))
                strLog.AppendLine()

                ' After this call, the result holds only symbols that also passed the moving
                ' average condition.
                Call RemoveNonDuplicateKeys(Of String, top_stock_ss)(dicResult, dicSymbolCompare)

#End Region

            End If

            If strCriteria <> "" Then

#Region "Pre-Filter by Fundamental"


#Region "Dividend Yield PSIM"

                strSQL.Length = 0
                strSQL.Append("SELECT sec_name as symbol, dividend_yield ")
                strSQL.Append("FROM d_stat ")
                ' Keeps rows with a dividend yield above 1 on the latest date returned by
                ' GetMaxTimstampPSIM.
                strSQL.Append("WHERE sec_name in(" & strCriteria & ") and dividend_yield  > 1 and date = '" & GetMaxTimstampPSIM(conpsim) & "'")
                strQuery = strSQL.ToString.Trim

                strCriteria = ""
                strStartTime = ""
                strStartTime = Now.ToString("yyyy-MM-dd HH:mm:ss.fff", oGlobalCulture)
                Using dt As DataTable = conpsim.ExecuteToDataTable(_biz.strDB_PSIMS_NAME, strQuery)
                    If dt IsNot Nothing AndAlso dt.Rows.Count > 0 Then
                        For Each row As DataRow In dt.Rows
                            If dicResult.ContainsKey(CStr(row("symbol"))) = True Then ' check symbol
                                With dicResult(CStr(row("symbol")))
                                    If Not IsDBNull(row("dividend_yield")) Then
                                        ' Stored as trimmed text rather than rounded like the
                                        ' numeric fields.
                                        .dividend_yield = row("dividend_yield").ToString.Trim()
                                    End If
                                    dicSymbolCompare.Add(CStr(row("symbol")), CStr(row("symbol")))
                                End With
                            End If
                        Next
                        strCriteria = "'" & String.Join("','", (From p In dt Select p("symbol").ToString.Trim).ToArray) & "'"
                    End If
                End Using
                strLog.Append(_biz.SQL_Log(strStartTime, _biz.strDB_PSIMS_NAME, strQuery))
                strLog.AppendLine()

                Call RemoveNonDuplicateKeys(Of String, top_stock_ss)(dicResult, dicSymbolCompare)

#End Region

#End Region

            End If

            ' Favorites do not filter anything. The list is not reset and there is no removal call
            ' afterwards, so a missing favorite only leaves the flag unset.
            If strCriteria <> "" Then
                strSQL.Length = 0
                strSQL.Append("SELECT symbol ")
                strSQL.Append("FROM norlania_user_favorite_symbol ")
                ' A Nothing user id becomes an empty string. Backslashes are doubled before
                ' quotes, so the quote doubling is not undone.
                strSQL.Append("where user_id='" & If(strUserID, "").Replace("\", "\\").Replace("'", "''") & "' and symbol in(" & strCriteria & ") ")
                strQuery = strSQL.ToString.Trim

                strStartTime = ""
                strStartTime = Now.ToString("yyyy-MM-dd HH:mm:ss.fff", oGlobalCulture)
                Using dt As DataTable = conhtml5.ExecuteToDataTable(_biz.strDB_HTML5_NAME, strQuery)
                    If dt IsNot Nothing AndAlso dt.Rows.Count > 0 Then
                        For Each row As DataRow In dt.Rows
                            ' Only symbols still in the result are flagged; other favorite rows
                            ' are ignored.
                            If dicResult.ContainsKey(CStr(row("symbol"))) = True Then
                                With dicResult(CStr(row("symbol")))
                                    .favorite = True
                                End With
                            End If
                        Next
                    End If
                End Using
                strLog.Append(_biz.SQL_Log(strStartTime, _biz.strDB_HTML5_NAME, strQuery))
                strLog.AppendLine()
            End If

            ' Returns whatever remains in the result dictionary after the last step that ran.
            obj.symbols.AddRange(dicResult.Values.ToList)

        Catch ex As Exception
            ' The error is passed to DetectErrorMsg, and the method still falls through to the log
            ' write and return.
            _biz.DetectErrorMsg(ex, System.Reflection.MethodBase.GetCurrentMethod().ToString & " : " & ex.Message)
        End Try

#Region "Debug Flow and durations"

        ' Reformatting Now and parsing both strings keeps the two timestamps at the same
        ' millisecond precision.
        dblExecTimes = (CDate(Now.ToString("yyyy-MM-dd HH:mm:ss.fff", oGlobalCulture)) - CDate(strMethodStartTime)).TotalMilliseconds
        strLog.Append("FullMethodDurations: " & dblExecTimes & "ms")
        strLog.AppendLine()
        ' Written on both success and failure, with every query logged before the point where the
        ' method stopped.
        _biz.WriteDebugLog(strLog.ToString.Trim, dblExecTimes)

#End Region

        ' scan_id is set early, so a failure after that point still returns an item carrying the
        ' scan id.
        Return obj
    End Function

End Class
End Namespace
