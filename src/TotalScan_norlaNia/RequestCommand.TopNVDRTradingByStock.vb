' Builds the result for the top NVDR trading by stock scan by narrowing a seed list of symbols
' through a chain of SQL queries across the price, technical, reference and HTML5 connections.
' Each stage turns the symbols it returned into a quoted, comma-separated list that becomes the IN
' clause of the next stage, so a stage that returns no rows leaves the list empty and every later
' stage is skipped. Per-symbol records are built once from the price tables into one dictionary
' keyed by symbol, then enriched in place and passed with the matched keys to
' RemoveNonDuplicateKeys after each filter stage. Every query, plus the total duration, goes into
' one debug log entry written at the end, even when a step throws.
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization
Imports System.Security.Cryptography
Imports Newtonsoft.Json
Imports TorneRel.Libraries.Database
Imports TorneRel.Libraries.EncryptCharacter
Imports TorneRel.Libraries.Compression
Imports MongoDB.Bson
Imports MongoDB.Driver
Imports System.Text.RegularExpressions
Imports jmail
Imports System.Data
Imports TordanoHTML5Authen
Imports System.Data.OleDb
Imports MySql.Data.MySqlClient
Imports TorneRel.Libraries.Warrant
Imports System.Globalization.CultureInfo
Imports System.Web.HttpContext
Imports BarcodeLib
Imports System.Drawing.Image
Imports System.Drawing.Imaging
Imports System.Text.Encoding

Namespace TotalScan_norlaNia
Partial Public Class RequestCommand

    ''' <summary>
    ''' Takes the price (conprs), reference (conref), technical (contech) and HTML5 (conhtml5)
    ''' connections plus a user id that is used only to flag favourites. It returns a
    ''' newtotalscan_item whose symbols list is filled only when every step succeeds.
    ''' </summary>
    Function Top_NVDR_Trading_by_Stock(ByVal conprs As MySQLConnector, ByVal conref As MySQLConnector, ByVal contech As MySQLConnector, ByVal conhtml5 As MySQLConnector, ByVal strUserID As String) As newtotalscan_item
        Dim sql As String = ""

        'tbl_trans_daily_pattern
        Dim sbSQL As New Text.StringBuilder
        Dim oResult As New newtotalscan_item
        Dim i_top_nvdr As New top_nvdr
        Dim dicAllResults As Dictionary(Of String, top_nvdr) = Nothing
        ' Collects the symbols matched by each filter stage and is handed with dicAllResults to
        ' RemoveNonDuplicateKeys. It is never cleared between stages.
        Dim dicResults As Dictionary(Of String, String) = Nothing
        ' Carries the IN-clause list between stages, for example 'AAA','BBB'. Each stage clears it
        ' before querying, so a stage with no rows leaves it empty.
        Dim strStartSymbol As String = ""
        Dim strTotalScanDateTime As String = ""
        Dim strStartDateTime As String = ""
        ' Gathers the method name, the screen, every logged query and the total duration into the
        ' single text passed to WriteDebugLog.
        Dim sbAllSQL As New System.Text.StringBuilder

        ' Keeps the start time as formatted text so it can be parsed back with CDate for the
        ' duration at the end.
        strStartDateTime = Now.ToString("yyyy-MM-dd HH:mm:ss.fff", oGlobalCulture)
        sbAllSQL.Append("Method: " & System.Reflection.MethodBase.GetCurrentMethod().Name)
        sbAllSQL.AppendLine()
        sbAllSQL.Append("Screen: " & "Total Scan")
        sbAllSQL.AppendLine()


        Try
            ' The seed list is spliced straight into the IN clause below, so it must already be in
            ' quoted, comma-separated form.
            strStartSymbol = _biz.GetStartSymbolFromSU_SET100(conprs)

            ' Setting scan_id before any query keeps it on the returned object even when a later
            ' step throws.
            oResult.scan_id = criteria.top_nvdr_trading_by_stock

            dicAllResults = New Dictionary(Of String, top_nvdr)
            dicResults = New Dictionary(Of String, String)

            'start from daily_price
            sbSQL.Length = 0
            sbSQL.Append("select dp.share,max(dp.timestamp)as timestamp ")
            sbSQL.Append("FROM daily_price as dp ")
            ' Keeps only shares with a symboltypeid 0 daily_price row dated after 30 days before
            ' today. The max timestamp is selected, but only the share column is read.
            sbSQL.Append("WHERE dp.share in(" & strStartSymbol & ") and dp.timestamp>'" & Now.AddDays(-30).ToString("yyyy-MM-dd", oGlobalCulture) & "' and dp.symboltypeid=0 group by dp.share")
            sql = sbSQL.ToString().Trim()
            ' Cleared here so that an empty result from this query leaves nothing for the next
            ' stage to use.
            strStartSymbol = ""
            strTotalScanDateTime = ""

            ' Each query gets its own timestamp, taken just before it runs, for SQL_Log.
            strTotalScanDateTime = Now.ToString("yyyy-MM-dd HH:mm:ss.fff", oGlobalCulture)
            Using dt As DataTable = conprs.ExecuteToDataTable(_biz.strDB_PRS_NAME, sql)
                If Not dt Is Nothing AndAlso dt.Rows.Count > 0 Then
                    ' Aggregate joins the values with "','" and the outer quotes close the ends,
                    ' so rows AAA and BBB give 'AAA','BBB'. Aggregate throws on an empty sequence,
                    ' which is why the row-count check comes first.
                    strStartSymbol = "'" & (From row As DataRow In dt
                                            Select share = row.Item("share").ToString()).Aggregate(Function(i, j) i & "','" & j) & "'"
                End If
            End Using
            sbAllSQL.Append(_biz.SQL_Log(strTotalScanDateTime, _biz.strDB_PRS_NAME, sql))
            sbAllSQL.AppendLine()

            If Not strStartSymbol = "" Then
                sbSQL.Length = 0
                sbSQL.Append("SELECT s.share as symbol, s.ceiling, s.floor, s.ipoprice as ipo, l.excprice as last, l.priorcloseprice as prev, l.chg, l.percentchange as pchg ")
                sbSQL.Append("FROM SU s, LE l ")
                ' Drops rows whose delist is 'D' or whose npg is not empty. Matching on both share
                ' and secnum pairs each SU row with its LE row.
                sbSQL.Append("WHERE s.share in(" & strStartSymbol & ") and s.delist <> 'D' and s.npg = '' and s.share = l.share and s.secnum = l.secnum ")
                sbSQL.Append("order by s.share asc")
                sql = sbSQL.ToString().Trim()
                strTotalScanDateTime = ""

                strTotalScanDateTime = Now.ToString("yyyy-MM-dd HH:mm:ss.fff", oGlobalCulture)
                Using dt As DataTable = conprs.ExecuteToDataTable(_biz.strDB_PRS_NAME, sql)
                    If Not dt Is Nothing AndAlso dt.Rows.Count > 0 Then
                        For Each dr As DataRow In dt.Rows
                            i_top_nvdr = New top_nvdr
                            With i_top_nvdr
                                ' A DBNull column leaves that field at its top_nvdr default, which
                                ' is zero for the numeric checks below.
                                If Not IsDBNull(dr.Item("symbol")) Then
                                    .symbol = dr.Item("symbol").ToString().Trim()
                                End If
                                If Not IsDBNull(dr.Item("ceiling")) Then
                                    .ceiling = Math.Round(dr.Item("ceiling"), 3)
                                End If
                                If Not IsDBNull(dr.Item("floor")) Then
                                    .floor = Math.Round(dr.Item("floor"), 3)
                                End If
                                If Not IsDBNull(dr.Item("ipo")) Then
                                    .ipo = Math.Round(dr.Item("ipo"), 3)
                                End If
                                If Not IsDBNull(dr.Item("last")) Then
                                    .last = Math.Round(dr.Item("last"), 3)
                                End If
                                If Not IsDBNull(dr.Item("prev")) Then
                                    .prev = Math.Round(dr.Item("prev"), 3)
                                End If
                                If Not IsDBNull(dr.Item("chg")) Then
                                    ' chg and pchg first take the stored values as text. These
                                    ' survive only when last is non-zero while prev and ipo are
                                    ' both zero, because every other branch overwrites them.
                                    .chg = dr.Item("chg").ToString().Trim()
                                End If
                                If Not IsDBNull(dr.Item("pchg")) Then
                                    .pchg = dr.Item("pchg").ToString().Trim()
                                End If

                                ' Recomputes the change from prices. With last 10.5 and prev 10,
                                ' chg is 0.5 and pchg is 0.5*100/10 = 5. With no prev, ipo becomes
                                ' the base: last 3 and ipo 2 give chg 1 and pchg 50.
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
                                    ' Without a last price, both change fields are forced to zero,
                                    ' whatever the database held.
                                    .chg = 0
                                    .pchg = 0
                                End If

                                ' Rounding happens here, after the branches, so every path ends
                                ' with three decimals.
                                .chg = Math.Round(.chg, 3)
                                .pchg = Math.Round(.pchg, 3)

                                ' Add throws on a symbol seen twice, which ends the scan through
                                ' the Catch with no symbols added to the result.
                                dicAllResults.Add(.symbol, i_top_nvdr)
                            End With
                        Next

                        ' The next list is built from every row of this query, in the ascending
                        ' symbol order set by the ORDER BY.
                        strStartSymbol = "'" & (From row As DataRow In dt
                               Select symbol = row.Item("symbol").ToString()).Aggregate(Function(i, j) i & "','" & j) & "'"

                    End If
                    sbAllSQL.Append(_biz.SQL_Log(strTotalScanDateTime, _biz.strDB_PRS_NAME, sql))
                    sbAllSQL.AppendLine()

                End Using
            End If

            If Not strStartSymbol = "" Then
                sbSQL.Length = 0
                sbSQL.Append("SELECT symbol,sma5,sma10,sma30 ")
                sbSQL.Append("FROM daily_indicator ")
                ' Keeps symbols whose sma5 is above sma10 while sma10 is below sma30, for example
                ' 12, 11 and 13. Only rows at the timestamp returned by GetMaxTimstampTechnical on
                ' the technical connection are read.
                sbSQL.Append("WHERE symbol in(" & strStartSymbol & ") and sma5>sma10 and sma10 < sma30 and timestamp = '" & GetMaxTimstampTechnical(contech) & "'")
                sql = sbSQL.ToString().Trim()
                strStartSymbol = ""
                strTotalScanDateTime = ""

                strTotalScanDateTime = Now.ToString("yyyy-MM-dd HH:mm:ss.fff", oGlobalCulture)
                Using dt As DataTable = contech.ExecuteToDataTable(_biz.strDB_TECHNICAL_NAME, sql)
                    If Not dt Is Nothing AndAlso dt.Rows.Count > 0 Then
                        For Each dr As DataRow In dt.Rows
                            If dicAllResults.ContainsKey(dr.Item("symbol")) Then
                                Dim i_top As top_nvdr = dicAllResults(dr.Item("symbol"))

                                If Not IsDBNull(dr.Item("sma5")) Then i_top.sma5 = Math.Round(dr.Item("sma5"), 3)
                                If Not IsDBNull(dr.Item("sma10")) Then i_top.sma10 = Math.Round(dr.Item("sma10"), 3)
                                If Not IsDBNull(dr.Item("sma30")) Then i_top.sma30 = Math.Round(dr.Item("sma30"), 3)

                                dicResults.Add(dr.Item("symbol"), dr.Item("symbol"))

                            End If
                        Next
                        strStartSymbol = "'" & (From row As DataRow In dt
                                                Select symbol = row.Item("symbol").ToString()).Aggregate(Function(i, j) i & "','" & j) & "'"
                    End If
                End Using
                sbAllSQL.Append(_biz.SQL_Log(strTotalScanDateTime, _biz.strDB_TECHNICAL_NAME, sql))
                sbAllSQL.AppendLine()

                ' Narrowing runs only after the whole result set is read, so the lookups above see
                ' the dictionary as it stood before this stage.
                RemoveNonDuplicateKeys(dicAllResults, dicResults)
            End If

            If Not strStartSymbol = "" Then
                sbSQL.Length = 0
                sbSQL.Append("SELECT fgs.symbol, fgs.compare_value ")
                sbSQL.Append("FROM f_score_g_score_detail fgs ")
                ' Filters on type_id 3 with a positive compare_value, and GROUP BY gives one row
                ' per symbol.
                sbSQL.Append("WHERE fgs.symbol in(" & strStartSymbol & ") and fgs.type_id = 3 and fgs.compare_value > 0 ")
                sbSQL.Append("group by fgs.symbol ")
                sbSQL.Append("order by fgs.symbol asc")
                sql = sbSQL.ToString().Trim()
                strStartSymbol = ""
                strTotalScanDateTime = ""

                strTotalScanDateTime = Now.ToString("yyyy-MM-dd HH:mm:ss.fff", oGlobalCulture)
                Using dt As DataTable = conref.ExecuteToDataTable(_biz.strDB_REFERENCE_NAME, sql)
                    If Not dt Is Nothing AndAlso dt.Rows.Count > 0 Then
                        For Each dr As DataRow In dt.Rows
                            If dicAllResults.ContainsKey(dr.Item("symbol")) Then
                                Dim i_top As top_nvdr = dicAllResults(dr.Item("symbol"))
                                If Not IsDBNull(dr.Item("compare_value")) Then
                                    ' The value set here is overwritten by each later pattern
                                    ' stage that matches the same symbol.
                                    i_top.cfo_4_quarter = Math.Round(dr.Item("compare_value"), 3)
                                End If
                                dicResults.Add(dr.Item("symbol"), dr.Item("symbol"))
                            End If
                        Next
                        strStartSymbol = "'" & (From row As DataRow In dt
                                                Select symbol = row.Item("symbol").ToString()).Aggregate(Function(i, j) i & "','" & j) & "'"
                    End If
                End Using
                sbAllSQL.Append(_biz.SQL_Log(strTotalScanDateTime, _biz.strDB_REFERENCE_NAME, sql))
                sbAllSQL.AppendLine()

                RemoveNonDuplicateKeys(dicAllResults, dicResults)
            End If

            If Not strStartSymbol = "" Then
                sbSQL.Length = 0
                sbSQL.Append("SELECT tdp.share as symbol, fgs.compare_value  ")
                ' Conditions on tdp in the WHERE clause drop any fgs row without a matching tdp
                ' row, so the left join acts like an inner join. fgs is not filtered by type_id
                ' here, unlike the previous stage.
                sbSQL.Append("FROM f_score_g_score_detail fgs left join tbl_trans_daily_pattern tdp on(fgs.symbol = tdp.share) ")
                sbSQL.Append("WHERE tdp.share in(" & strStartSymbol & ") and tdp.pattern_id = 26 and tdp.symboltypeid = 1 and fgs.compare_value > 0 ")    '26=Trading summary
                sbSQL.Append("group by tdp.share ")
                sbSQL.Append("order by tdp.share asc")
                sql = sbSQL.ToString().Trim()
                strStartSymbol = ""
                strTotalScanDateTime = ""

                strTotalScanDateTime = Now.ToString("yyyy-MM-dd HH:mm:ss.fff", oGlobalCulture)
                Using dt As DataTable = conref.ExecuteToDataTable(_biz.strDB_REFERENCE_NAME, sql)
                    If Not dt Is Nothing AndAlso dt.Rows.Count > 0 Then
                        For Each dr As DataRow In dt.Rows
                            If dicAllResults.ContainsKey(dr.Item("symbol")) Then
                                Dim itop As top_nvdr = dicAllResults(dr.Item("symbol"))
                                If Not IsDBNull(dr.Item("compare_value")) Then
                                    ' Replaces the cfo_4_quarter set by the type_id 3 stage with
                                    ' this query's compare_value.
                                    itop.cfo_4_quarter = Math.Round(dr.Item("compare_value"), 3)
                                End If
                                dicResults.Add(dr.Item("symbol"), dr.Item("symbol"))
                            End If
                        Next
                        strStartSymbol = "'" & (From row As DataRow In dt
                            Select symbol = row.Item("symbol").ToString()).Aggregate(Function(i, j) i & "','" & j) & "'"

                    End If
                End Using
                sbAllSQL.Append(_biz.SQL_Log(strTotalScanDateTime, _biz.strDB_REFERENCE_NAME, sql))
                sbAllSQL.AppendLine()

                RemoveNonDuplicateKeys(dicAllResults, dicResults)
            End If

            If Not strStartSymbol = "" Then
                sbSQL.Length = 0
                sbSQL.Append("SELECT tdp.share as symbol, fgs.compare_value  ")
                sbSQL.Append("FROM f_score_g_score_detail fgs left join tbl_trans_daily_pattern tdp on(fgs.symbol = tdp.share) ")
                ' Same shape as the pattern 26 stage, but it requires pattern 134 and takes its
                ' compare_value.
                sbSQL.Append("WHERE tdp.share in(" & strStartSymbol & ") and tdp.pattern_id = 134 and tdp.symboltypeid = 1 and fgs.compare_value > 0 ")    '134=Price Momentum
                sbSQL.Append("group by tdp.share ")
                sbSQL.Append("order by tdp.share asc")
                sql = sbSQL.ToString().Trim()
                strStartSymbol = ""
                strTotalScanDateTime = ""

                strTotalScanDateTime = Now.ToString("yyyy-MM-dd HH:mm:ss.fff", oGlobalCulture)
                Using dt As DataTable = conref.ExecuteToDataTable(_biz.strDB_REFERENCE_NAME, sql)
                    If Not dt Is Nothing AndAlso dt.Rows.Count > 0 Then
                        For Each dr As DataRow In dt.Rows
                            If dicAllResults.ContainsKey(dr.Item("symbol")) Then
                                Dim itop As top_nvdr = dicAllResults(dr.Item("symbol"))
                                If Not IsDBNull(dr.Item("compare_value")) Then
                                    itop.cfo_4_quarter = Math.Round(dr.Item("compare_value"), 3)
                                End If
                                dicResults.Add(dr.Item("symbol"), dr.Item("symbol"))
                            End If
                        Next
                        strStartSymbol = "'" & (From row As DataRow In dt
                            Select symbol = row.Item("symbol").ToString()).Aggregate(Function(i, j) i & "','" & j) & "'"
                    End If
                End Using
                sbAllSQL.Append(_biz.SQL_Log(strTotalScanDateTime, _biz.strDB_REFERENCE_NAME, sql))
                sbAllSQL.AppendLine()

                RemoveNonDuplicateKeys(dicAllResults, dicResults)
            End If

            If Not strStartSymbol = "" Then
                sbSQL.Length = 0
                sbSQL.Append("SELECT tdp.share as symbol, fgs.compare_value  ")
                sbSQL.Append("FROM f_score_g_score_detail fgs left join tbl_trans_daily_pattern tdp on(fgs.symbol = tdp.share) ")
                ' The last filter stage. Its list feeds the favourites lookup, and its
                ' compare_value is what cfo_4_quarter finally holds.
                sbSQL.Append("WHERE tdp.share in(" & strStartSymbol & ") and tdp.pattern_id = 24 and tdp.symboltypeid = 1 and fgs.compare_value > 0 ")    '24=Price % Change
                sbSQL.Append("group by tdp.share ")
                sbSQL.Append("order by tdp.share asc")
                sql = sbSQL.ToString().Trim()
                strStartSymbol = ""
                strTotalScanDateTime = ""

                strTotalScanDateTime = Now.ToString("yyyy-MM-dd HH:mm:ss.fff", oGlobalCulture)
                Using dt As DataTable = conref.ExecuteToDataTable(_biz.strDB_REFERENCE_NAME, sql)
                    If Not dt Is Nothing AndAlso dt.Rows.Count > 0 Then
                        For Each dr As DataRow In dt.Rows
                            If dicAllResults.ContainsKey(dr.Item("symbol")) Then
                                Dim itop As top_nvdr = dicAllResults(dr.Item("symbol"))
                                If Not IsDBNull(dr.Item("compare_value")) Then
                                    itop.cfo_4_quarter = Math.Round(dr.Item("compare_value"), 3)
                                End If
                                dicResults.Add(dr.Item("symbol"), dr.Item("symbol"))
                            End If
                        Next
                        strStartSymbol = "'" & (From row As DataRow In dt
                            Select symbol = row.Item("symbol").ToString()).Aggregate(Function(i, j) i & "','" & j) & "'"
                    End If
                End Using
                sbAllSQL.Append(_biz.SQL_Log(strTotalScanDateTime, _biz.strDB_REFERENCE_NAME, sql))
                sbAllSQL.AppendLine()

                RemoveNonDuplicateKeys(dicAllResults, dicResults)
            End If

            ' This stage only flags records. It neither narrows the dictionary nor resets
            ' strStartSymbol.
            If Not strStartSymbol = "" Then
                sbSQL.Length = 0
                sbSQL.Append("SELECT symbol ")
                sbSQL.Append("FROM norlania_user_favorite_symbol ")
                ' Backslashes are doubled first and single quotes second, so the user id cannot
                ' end the quoted literal early.
                sbSQL.Append("where user_id='" & Replace(Replace(strUserID, "\", "\\"), "'", "''") & "' and symbol in(" & strStartSymbol & ") ")
                sql = sbSQL.ToString.Trim
                strTotalScanDateTime = ""

                strTotalScanDateTime = Now.ToString("yyyy-MM-dd HH:mm:ss.fff", oGlobalCulture)
                Using dt As DataTable = conhtml5.ExecuteToDataTable(_biz.strDB_HTML5_NAME, sql)
                    If Not dt Is Nothing AndAlso dt.Rows.Count > 0 Then
                        For Each dr As DataRow In dt.Rows
                            If dicAllResults.ContainsKey(dr.Item("symbol")) Then
                                ' Symbols not in the dictionary are ignored, so the flag only
                                ' touches records that survived every filter.
                                dicAllResults(dr.Item("symbol")).favorite = True
                            End If
                        Next
                    End If
                End Using
                sbAllSQL.Append(_biz.SQL_Log(strTotalScanDateTime, _biz.strDB_HTML5_NAME, sql))
                sbAllSQL.AppendLine()
            End If


            ' Results are added only here. Any exception earlier skips this line, so the caller
            ' gets a result with scan_id set but nothing added to symbols.
            oResult.symbols.AddRange(dicAllResults.Values.ToList)


        Catch ex As Exception
            ' The exception is reported through DetectErrorMsg and not rethrown, so the method
            ' still writes its log and returns.
            _biz.DetectErrorMsg(ex, System.Reflection.MethodBase.GetCurrentMethod.ToString & " : " & ex.Message)
        End Try

        Dim dblFullMethodDurations As Double

        ' Both times pass through the same format and CDate, so only the elapsed time differs. A
        ' start of 10:00:00.250 and an end of 10:00:01.100 give 850 ms.
        dblFullMethodDurations = (CDate(Now.ToString("yyyy-MM-dd HH:mm:ss.fff", oGlobalCulture)) - CDate(strStartDateTime)).TotalMilliseconds

        sbAllSQL.Append("FullMethodDurations: " & dblFullMethodDurations & "ms")
        sbAllSQL.AppendLine()

        ' One log entry is written per call, including calls that hit the Catch.
        _biz.WriteDebugLog(sbAllSQL.ToString.Trim, dblFullMethodDurations)


        ' On failure the returned object still carries scan_id and any content it held when it was
        ' created.
        Return oResult
    End Function


End Class
End Namespace
