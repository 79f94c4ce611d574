' Runs a chain of database filters that narrows a starting set of share symbols down to those
' matching a sell-signal screen, and returns them with price data and a per-user favorite flag.
' Each step sends its survivors to the next step as a quoted, comma-separated list in strSymbol,
' and an empty list skips every later step. dicItemSS holds one top_stock_sss per symbol from the
' price query onward. The three filter queries record matches in dicFirstFilter, and each hands
' both dictionaries to RemoveNonDuplicateKeys. Every query's timing goes into SQLTracking, which
' is written to the debug log together with the method's total duration.
Imports System.Web
Imports System.Web.Services
Imports System.Web.Security
Imports System.Web.HttpContext
Imports System.Reflection
Imports Newtonsoft.Json
Imports OnlineAsset.Libraries.Database
Imports OnlineAsset.Libraries.EncryptCharacter
Imports System.Security.Cryptography
Imports System.Text
Imports OnlineAsset.Libraries.Compression

Namespace TotalScan_norlaNia
Partial Public Class RequestCommand

    ''' <summary>
    ''' Takes three open connections, one each for the price, reference and HTML5 databases, plus
    ''' the user id used for the favorite lookup. It always returns a newtotalscan_item, even when a
    ''' step throws.
    ''' </summary>
    Function Top_Stock_Sell_Signals_Speculate(conprs As MySQLConnector, conref As MySQLConnector, conhtml5 As MySQLConnector, strUserID As String) As newtotalscan_item
        Dim result As New newtotalscan_item
        Dim strSymbol As String = "", strSQLScript As String = ""
        Dim SQLQuery As New System.Text.StringBuilder
        Dim itemSS As New top_stock_sss
        Dim dicItemSS As Dictionary(Of String, top_stock_sss) = Nothing
        Dim dicFirstFilter As Dictionary(Of String, String) = Nothing
        Dim sTimeStart As String = ""
        Dim sMethodStart As String = ""
        Dim SQLTracking As New System.Text.StringBuilder
        Dim DurationTime As Double

        ' Start time for the whole method, read back at the end to compute FullMethodDurations.
        sMethodStart = Now.ToString("yyyy-MM-dd HH:mm:ss.fff", oGlobalCulture)

        SQLTracking.Append("Method: " & System.Reflection.MethodBase.GetCurrentMethod().Name) : SQLTracking.AppendLine()
        SQLTracking.Append("Screen: Total Scan") : SQLTracking.AppendLine()
        Try
            ' The returned string is placed directly inside an IN(...) clause, so it has to be an
            ' already formatted SQL value list.
            strSymbol = _biz.GetStartSymbolFromSU_ExDW(conprs)

            result.scan_id = criteria.top_stock_sell_signals_speculate
            dicItemSS = New Dictionary(Of String, top_stock_sss)
            dicFirstFilter = New Dictionary(Of String, String)

            SQLQuery.Length = 0
            SQLQuery.Append("select dp.share,max(dp.timestamp)as timestamp ")
            SQLQuery.Append("FROM daily_price as dp ")
            ' Keeps shares priced in the last 30 days, counted back from the current time, with
            ' symboltypeid 0, and returns one row per share.
            SQLQuery.Append("WHERE dp.share in(" & strSymbol & ") and dp.timestamp>'" & Now.AddDays(-30).ToString("yyyy-MM-dd", oGlobalCulture) & "' and dp.symboltypeid=0 group by dp.share")
            strSQLScript = SQLQuery.ToString.Trim
            ' Cleared before the query runs, so a query with no rows leaves strSymbol empty and
            ' every later step is skipped.
            strSymbol = "" : sTimeStart = ""
            sTimeStart = Now.ToString("yyyy-MM-dd HH:mm:ss.fff", oGlobalCulture)
            Using mydatatable As DataTable = conprs.ExecuteToDataTable(_biz.strDB_PRS_NAME, strSQLScript)
                If Not mydatatable Is Nothing AndAlso mydatatable.Rows.Count > 0 Then
                    ' Aggregate joins the shares with "', '" and the outer quotes close the ends,
                    ' so A, B, C becomes 'A', 'B', 'C'. The row-count check above matters because
                    ' Aggregate throws on an empty sequence.
                    strSymbol = "'" & (From row In mydatatable.AsEnumerable() Select row.Field(Of String)("share")).Aggregate(Function(c, n) c & "', '" & n) & "'"
                End If
            End Using
            SQLTracking.Append(_biz.SQL_Log(sTimeStart, _biz.strDB_PRS_NAME, strSQLScript)) : SQLTracking.AppendLine()

            If strSymbol <> "" Then
                SQLQuery.Length = 0
                SQLQuery.Append("SELECT s.share as symbol, s.ceiling, s.floor, s.ipoprice as ipo, l.excprice as last, l.priorcloseprice as prev, l.chg, l.percentchange as pchg, l.avgval5, round((accsellvol/accvolume*100),3)as p_sellvol ")
                SQLQuery.Append("FROM SU s, LE l ")
                ' HAVING filters on the computed p_sellvol alias. For example, accsellvol 600
                ' against accvolume 1000 gives 60.000, which passes the 55 limit, while 500 gives
                ' 50.000 and is dropped. avgval5 must also be over 10000.
                SQLQuery.Append("WHERE l.avgval5 > 10000 and s.delist <> 'D' and s.npg = '' and s.share = l.share and s.secnum = l.secnum and s.share in(" & strSymbol & ") having p_sellvol > 55 ")
                SQLQuery.Append("order by s.share asc")
                strSQLScript = SQLQuery.ToString.Trim
                ' Only the timer is reset here, not strSymbol. If this query returns no rows, the
                ' next step still receives the list from the first query, but dicItemSS is empty
                ' so no item can match.
                sTimeStart = ""
                sTimeStart = Now.ToString("yyyy-MM-dd HH:mm:ss.fff", oGlobalCulture)
                Using mydatatable As DataTable = conprs.ExecuteToDataTable(_biz.strDB_PRS_NAME, strSQLScript)
                    If Not mydatatable Is Nothing AndAlso mydatatable.Rows.Count > 0 Then
                        For Each rowData As DataRow In mydatatable.Rows
                            itemSS = New top_stock_sss
                            With itemSS
                                If Not IsDBNull(rowData("symbol")) Then .symbol = rowData.Item("symbol").ToString.Trim
                                If Not IsDBNull(rowData("ceiling")) Then .ceiling = Math.Round(rowData("ceiling"), 3)
                                If Not IsDBNull(rowData("floor")) Then .floor = Math.Round(rowData("floor"), 3)
                                If Not IsDBNull(rowData("ipo")) Then .ipo = Math.Round(rowData("ipo"), 3)
                                If Not IsDBNull(rowData("last")) Then .last = Math.Round(rowData("last"), 3)
                                If Not IsDBNull(rowData("prev")) Then .prev = Math.Round(rowData("prev"), 3)
                                If Not IsDBNull(rowData("chg")) Then .chg = rowData("chg").ToString.Trim
                                If Not IsDBNull(rowData("pchg")) Then .pchg = rowData("pchg").ToString.Trim

                                ' chg and pchg are recomputed from prices, with prev as the base
                                ' and ipo as the fallback. For example, last 1.10 and prev 1.00
                                ' give chg 0.10 and pchg 10. With last 1.10, prev 0 and ipo 0.50
                                ' they give chg 0.60 and pchg 120. If last is nonzero but prev and
                                ' ipo are both zero, the database values read above are kept.
                                If .last <> 0.0 Then
                                    If .prev <> 0.0 Then
                                        .chg = .last - .prev
                                        If .chg <> 0.0 AndAlso .prev <> 0.0 Then
                                            .pchg = (.chg * 100) / .prev
                                        End If
                                    ElseIf .ipo <> 0.0 Then
                                        .chg = .last - .ipo
                                        If .chg <> 0.0 AndAlso .ipo <> 0.0 Then
                                            .pchg = (.chg * 100) / .ipo
                                        End If
                                    End If
                                Else
                                    .chg = 0.0
                                    .pchg = 0.0
                                End If
                                ' Rounds whichever branch produced the values, including the
                                ' database values.
                                .chg = Math.Round(.chg, 3)
                                .pchg = Math.Round(.pchg, 3)

                                If Not IsDBNull(rowData("avgval5")) Then .avgval5 = Math.Round(rowData("avgval5"), 3)
                                If Not IsDBNull(rowData("p_sellvol")) Then .p_sellvol = Math.Round(rowData("p_sellvol"), 3)
                                ' A symbol returned twice would make Add throw. The Catch below
                                ' would then skip the AddRange, so symbols is returned empty.
                                dicItemSS.Add(.symbol, itemSS)
                            End With
                        Next
                        ' Replaces the starting list with only the symbols that passed the price
                        ' and sell-volume filter.
                        strSymbol = "'" & (From row In mydatatable.AsEnumerable() Select row.Field(Of String)("symbol")).Aggregate(Function(c, n) c & "', '" & n) & "'"
                    End If
                    SQLTracking.Append(_biz.SQL_Log(sTimeStart, _biz.strDB_PRS_NAME, strSQLScript)) : SQLTracking.AppendLine()
                End Using
            End If

            'Find top who's CFO stay positive for 4 Quarter 
            If strSymbol <> "" Then
                SQLQuery.Length = 0
                SQLQuery.Append("SELECT fgs.symbol, fgs.compare_value ")
                SQLQuery.Append("FROM f_score_g_score_detail fgs ")
                ' GROUP BY gives one row per symbol, so each symbol is added to dicFirstFilter at
                ' most once in this step.
                SQLQuery.Append("WHERE fgs.symbol in(" & strSymbol & ") and fgs.type_id = 3 and fgs.compare_value > 0 ")
                SQLQuery.Append("group by fgs.symbol ")
                SQLQuery.Append("order by fgs.symbol asc")
                strSQLScript = SQLQuery.ToString.Trim
                strSymbol = "" : sTimeStart = ""
                sTimeStart = Now.ToString("yyyy-MM-dd HH:mm:ss.fff", oGlobalCulture)
                Using myDatatable2 As DataTable = conref.ExecuteToDataTable(_biz.strDB_REFERENCE_NAME, strSQLScript)
                    If Not myDatatable2 Is Nothing AndAlso myDatatable2.Rows.Count > 0 Then
                        For Each rowData As DataRow In myDatatable2.Rows
                            ' Rows for symbols that are no longer in dicItemSS are ignored here,
                            ' but they still count toward the next list built below.
                            If dicItemSS.ContainsKey((rowData("symbol"))) Then
                                With dicItemSS.Item(rowData("symbol"))
                                    If Not IsDBNull(rowData("compare_value")) Then .cfo_4_quarter = Math.Round(rowData("compare_value"), 3)
                                    ' Marks the symbol as matched in this step, for the
                                    ' RemoveNonDuplicateKeys call that follows.
                                    dicFirstFilter.Add(rowData("symbol"), rowData("symbol"))
                                End With
                            End If
                        Next
                        ' The next list comes from every returned row, not only from those still
                        ' present in dicItemSS.
                        strSymbol = "'" & (From row In myDatatable2.AsEnumerable() Select row.Field(Of String)("symbol")).Aggregate(Function(c, n) c & "', '" & n) & "'"
                    End If
                End Using
                SQLTracking.Append(_biz.SQL_Log(sTimeStart, _biz.strDB_REFERENCE_NAME, strSQLScript)) : SQLTracking.AppendLine()

                'Remove non duplicated symbol
                RemoveNonDuplicateKeys(dicItemSS, dicFirstFilter)
            End If

            'Shariah Passed Patterns
            If strSymbol <> "" Then
                SQLQuery.Length = 0
                SQLQuery.Append("SELECT tdp.share as symbol ")
                SQLQuery.Append("FROM tbl_trans_daily_pattern tdp ")
                ' Only checks that a row exists for pattern 26 with symboltypeid 1. No value is
                ' read, so a match only records the symbol in dicFirstFilter.
                SQLQuery.Append("WHERE tdp.share in(" & strSymbol & ") and tdp.pattern_id = 26 and tdp.symboltypeid = 1 ")
                SQLQuery.Append("group by tdp.share ")
                SQLQuery.Append("order by tdp.share asc")
                strSQLScript = SQLQuery.ToString.Trim
                strSymbol = "" : sTimeStart = ""
                sTimeStart = Now.ToString("yyyy-MM-dd HH:mm:ss.fff", oGlobalCulture)
                Using myDatatable2 As DataTable = conref.ExecuteToDataTable(_biz.strDB_REFERENCE_NAME, strSQLScript)
                    If Not myDatatable2 Is Nothing AndAlso myDatatable2.Rows.Count > 0 Then
                        For Each rowData As DataRow In myDatatable2.Rows
                            If dicItemSS.ContainsKey((rowData("symbol"))) Then
                                With dicItemSS.Item(rowData("symbol"))
                                    ' The With block sets nothing. Only the dicFirstFilter entry
                                    ' matters for this step.
                                    dicFirstFilter.Add(rowData("symbol"), rowData("symbol"))
                                End With
                            End If
                        Next
                        strSymbol = "'" & (From row In myDatatable2.AsEnumerable() Select row.Field(Of String)("symbol")).Aggregate(Function(c, n) c & "', '" & n) & "'"
                    End If
                End Using
                SQLTracking.Append(_biz.SQL_Log(sTimeStart, _biz.strDB_REFERENCE_NAME, strSQLScript)) : SQLTracking.AppendLine()

                'Remove non duplicated symbol
                RemoveNonDuplicateKeys(dicItemSS, dicFirstFilter)
            End If

            'Top 1 Week Net Sell Vol %
            If strSymbol <> "" Then
                SQLQuery.Length = 0
                SQLQuery.Append("SELECT tdp.share as symbol, tdp.value ")
                SQLQuery.Append("FROM tbl_trans_daily_pattern tdp ")
                ' Same table as the previous step, but for pattern 178, and only rows whose value
                ' is above 55. That value is stored as net_sell_vol_percent_1w.
                SQLQuery.Append("WHERE tdp.share in(" & strSymbol & ") and tdp.pattern_id = 178 and tdp.symboltypeid = 1 and tdp.value > 55 ")
                SQLQuery.Append("group by tdp.share ")
                SQLQuery.Append("order by tdp.share asc")
                strSQLScript = SQLQuery.ToString.Trim
                strSymbol = "" : sTimeStart = ""
                sTimeStart = Now.ToString("yyyy-MM-dd HH:mm:ss.fff", oGlobalCulture)
                Using myDatatable2 As DataTable = conref.ExecuteToDataTable(_biz.strDB_REFERENCE_NAME, strSQLScript)
                    If Not myDatatable2 Is Nothing AndAlso myDatatable2.Rows.Count > 0 Then
                        For Each rowData As DataRow In myDatatable2.Rows
                            If dicItemSS.ContainsKey((rowData("symbol"))) Then
                                With dicItemSS.Item(rowData("symbol"))
                                    If Not IsDBNull(rowData("value")) Then .net_sell_vol_percent_1w = Math.Round(rowData("value"), 3)
                                    dicFirstFilter.Add(rowData("symbol"), rowData("symbol"))
                                End With
                            End If
                        Next
                        strSymbol = "'" & (From row In myDatatable2.AsEnumerable() Select row.Field(Of String)("symbol")).Aggregate(Function(c, n) c & "', '" & n) & "'"
                    End If
                End Using
                SQLTracking.Append(_biz.SQL_Log(sTimeStart, _biz.strDB_REFERENCE_NAME, strSQLScript)) : SQLTracking.AppendLine()

                'Remove non duplicated symbol
                RemoveNonDuplicateKeys(dicItemSS, dicFirstFilter)
            End If

            'Get Favorite
            If strSymbol <> "" Then
                SQLQuery.Length = 0
                SQLQuery.Append("SELECT symbol ")
                SQLQuery.Append("FROM norlania_user_favorite_symbol ")
                ' If() turns a Nothing user id into an empty string before escaping, so the query
                ' text can always be built. This step only sets flags and does not change
                ' strSymbol.
                SQLQuery.Append("where user_id='" & MySql.Data.MySqlClient.MySqlHelper.EscapeString(If(strUserID, "")) & "' and symbol in(" & strSymbol & ") ")
                strSQLScript = SQLQuery.ToString.Trim
                sTimeStart = ""
                sTimeStart = Now.ToString("yyyy-MM-dd HH:mm:ss.fff", oGlobalCulture)
                ' The favorites live in the HTML5 database, which is why this query uses the third
                ' connection.
                Using mydatatable As DataTable = conhtml5.ExecuteToDataTable(_biz.strDB_HTML5_NAME, strSQLScript)
                    If Not mydatatable Is Nothing AndAlso mydatatable.Rows.Count > 0 Then
                        For Each rowData As DataRow In mydatatable.Rows
                            If dicItemSS.ContainsKey((rowData("symbol"))) Then
                                ' Only symbols still in dicItemSS are flagged. Favorites outside
                                ' the screen result are ignored.
                                dicItemSS.Item(rowData("symbol")).favorite = True
                            End If
                        Next
                    End If
                End Using
                SQLTracking.Append(_biz.SQL_Log(sTimeStart, _biz.strDB_HTML5_NAME, strSQLScript)) : SQLTracking.AppendLine()
            End If

            ' Reached only if every step succeeded. The symbols list is filled only here, from the
            ' dictionary's values.
            result.symbols.AddRange(dicItemSS.Values.ToList)
        Catch ex As Exception
            ' The error is passed to _biz and the method carries on, returning result with scan_id
            ' set and whatever symbols were added before the failure.
            _biz.DetectErrorMsg(ex, System.Reflection.MethodBase.GetCurrentMethod().ToString & " : " & ex.Message)
        End Try

        ' Runs after both success and failure. The current time is formatted and parsed back with
        ' CDate so it can be subtracted from sMethodStart, giving elapsed milliseconds.
        DurationTime = (CDate(Now.ToString("yyyy-MM-dd HH:mm:ss.fff", oGlobalCulture)) - CDate(sMethodStart)).TotalMilliseconds
        SQLTracking.Append("FullMethodDurations: " & DurationTime & "ms") : SQLTracking.AppendLine()
        ' One log entry per call, holding every query's SQL_Log line followed by the total
        ' duration.
        _biz.WriteDebugLog(SQLTracking.ToString.Trim, DurationTime)
        Return result
    End Function

End Class
End Namespace
