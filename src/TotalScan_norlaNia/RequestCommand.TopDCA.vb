' Builds one Total Scan result by narrowing a starting stock list through a chain of SQL filters
' and returning the survivors with prices and indicator values. A comma-separated list of quoted
' symbols is passed from each query to the next, and each stage rebuilds it from only the rows it
' returned. A dictionary keyed by symbol holds one record per share, and later stages fill in more
' of its fields. A second dictionary collects each stage's matches and is handed to
' RemoveNonDuplicateKeys after each filter stage. Every query's timing is added to one log, which
' is written at the end together with the total duration.
Imports Microsoft.VisualBasic
Imports OnlineAsset.Libraries.Database
Imports TordanoHTML5Authen
Imports System.Data
Imports System.Web
Imports System.Web.Configuration
Imports System.Web.Script
Imports System.Web.Script.Serialization
Imports Newtonsoft.Json
Imports System.Net.Mail
Imports System.Drawing.Imaging
Imports System.Security.Cryptography
Imports System.Text
Imports OnlineAsset.Libraries.Compression
Imports OnlineAsset.Libraries.EncryptCharacter
Imports App_SubCode_SCAN.SCANTechnical
Imports MongoDB.Bson
Imports MongoDB.Driver
Imports MongoDB.Driver.Builders
Imports MongoDB
Imports BarcodeLib
Imports App_WebReferences
Imports System.Drawing.Drawing2D
Imports System.Reflection

Namespace TotalScan_norlaNia
Partial Public Class RequestCommand


    ''' <summary>
    ''' Queries the price database through conprs, the reference database through conref, the
    ''' technical database through contech and the user-favourite table through conhtml5. strUserID
    ''' only decides which symbols are flagged as favourites. Any exception is logged and swallowed,
    ''' and the item is still returned.
    ''' </summary>
    Function TopDCA(ByVal conprs As MySQLConnector, _
                    ByVal conref As MySQLConnector, _
                    ByVal contech As MySQLConnector, _
                    ByVal conhtml5 As MySQLConnector, _
                    ByVal strUserID As String) As newtotalscan_item
        Dim objResult As New newtotalscan_item
        Dim strSymbolList As String = ""
        Dim strSQL As String = ""
        Dim sb As New StringBuilder

        Dim objDca As New top_dca
        ' Holds one record per surviving symbol. Its Values become the result list, so this
        ' dictionary, not strSymbolList, decides what is returned.
        Dim objSymbol As Dictionary(Of String, top_dca) = Nothing
        ' Collects the symbols each filter stage matched in objSymbol. RemoveNonDuplicateKeys then
        ' uses it to prune objSymbol.
        Dim objSymbolMatched As Dictionary(Of String, String) = Nothing

        Dim dateTime_Start As String = ""
        Dim timestamp As String = ""
        Dim strSQLLog As New StringBuilder
        Dim duration_Tol As Double

        ' Taken before any work is done, so the duration at the end also covers the seed lookup
        ' and every query.
        timestamp = Now.ToString("yyyy-MM-dd HH:mm:ss.fff", oGlobalCulture)
        strSQLLog.Append("Method: " & System.Reflection.MethodBase.GetCurrentMethod().Name)
        strSQLLog.AppendLine()
        strSQLLog.Append("Screen: Total Scan")
        strSQLLog.AppendLine()

        Try
            ' Seeds the chain with a ready-made quoted list from the helper, which is pasted
            ' straight into the first IN clause.
            strSymbolList = _biz.GetStartSymbolFromSU_SET50(conprs)
            objResult.scan_id = criteria.top_dca_dollar_cost_average
            objSymbol = New Dictionary(Of String, top_dca)
            objSymbolMatched = New Dictionary(Of String, String)

            sb.Length = 0
            sb.Append("select dp.share,max(dp.timestamp)as timestamp ")
            sb.Append("FROM daily_price as dp ")
            ' Keeps only shares that have a daily price row with symboltypeid 0 dated after
            ' midnight 30 days ago. Grouping by share returns one row per symbol, so the next list
            ' has no repeats.
            sb.Append("WHERE dp.share in(" & strSymbolList & ") and dp.timestamp>'" & Now.AddDays(-30).ToString("yyyy-MM-dd", oGlobalCulture) & "' and dp.symboltypeid=0 group by dp.share")
            strSQL = sb.ToString.Trim
            ' The list is cleared before it is rebuilt. If the query returns no rows it stays
            ' empty, and every later stage is skipped.
            strSymbolList = ""
            dateTime_Start = ""
            dateTime_Start = Now.ToString("yyyy-MM-dd HH:mm:ss.fff", oGlobalCulture)
            Using dtPrs As DataTable = conprs.ExecuteToDataTable(_biz.strDB_PRS_NAME, strSQL)
                If dtPrs IsNot Nothing Then
                    If dtPrs.Rows.Count > 0 Then
                        ' The Rows.Count check is required because Aggregate without a seed throws
                        ' on an empty sequence. For rows A, B and C the result is 'A','B','C', and
                        ' a single row A gives 'A'.
                        strSymbolList = "'" & dtPrs.AsEnumerable().Select(Function(r) r.Field(Of String)("share")).Aggregate(Function(acc, item) acc & "','" & item) & "'"
                    End If
                End If
            End Using

            strSQLLog.Append(_biz.SQL_Log(dateTime_Start, _biz.strDB_PRS_NAME, strSQL))
            strSQLLog.AppendLine()

            If strSymbolList <> "" Then
                sb.Length = 0
                sb.Append("SELECT s.share as symbol, s.ceiling, s.floor, s.ipoprice as ipo, l.excprice as last, l.priorcloseprice as prev, l.chg, l.percentchange as pchg ")
                sb.Append("FROM SU s, LE l ")
                ' Drops shares flagged 'D' in delist or with a non-empty npg. It joins each share
                ' to its LE row on both share and secnum.
                sb.Append("WHERE s.share in(" & strSymbolList & ") and s.delist <> 'D' and s.npg = '' and s.share = l.share and s.secnum = l.secnum ")
                sb.Append("order by s.share asc")
                strSQL = sb.ToString.Trim

                dateTime_Start = ""
                dateTime_Start = Now.ToString("yyyy-MM-dd HH:mm:ss.fff", oGlobalCulture)
                Using dr_prs As DataTable = conprs.ExecuteToDataTable(_biz.strDB_PRS_NAME, strSQL)
                    If dr_prs IsNot Nothing Then
                        If dr_prs.Rows.Count > 0 Then
                            For Each row_prs As DataRow In dr_prs.Rows
                                ' A fresh record per row; reusing objDca would make every
                                ' dictionary entry point at the same object.
                                objDca = New top_dca
                                With objDca
                                    If Not IsDBNull(row_prs("symbol")) Then
                                        .symbol = row_prs("symbol").ToString.Trim
                                    End If
                                    If Not IsDBNull(row_prs("ceiling")) Then
                                        ' Prices are rounded to three decimals as they are read. A
                                        ' NULL column leaves that field at its default.
                                        .ceiling = Math.Round(row_prs("ceiling"), 3)
                                    End If
                                    If Not IsDBNull(row_prs("floor")) Then
                                        .floor = Math.Round(row_prs("floor"), 3)
                                    End If
                                    If Not IsDBNull(row_prs("ipo")) Then
                                        .ipo = Math.Round(row_prs("ipo"), 3)
                                    End If
                                    If Not IsDBNull(row_prs("last")) Then
                                        .last = Math.Round(row_prs("last"), 3)
                                    End If
                                    If Not IsDBNull(row_prs("prev")) Then
                                        .prev = Math.Round(row_prs("prev"), 3)
                                    End If
                                    If Not IsDBNull(row_prs("chg")) Then
                                        ' The database chg and pchg are only a fallback. They
                                        ' survive only when last is non-zero but both prev and ipo
                                        ' are zero, because every other branch below overwrites
                                        ' them.
                                        .chg = row_prs("chg").ToString.Trim
                                    End If
                                    If Not IsDBNull(row_prs("pchg")) Then
                                        .pchg = row_prs("pchg").ToString.Trim
                                    End If

                                    ' Change is measured from the previous close, or from the IPO
                                    ' price when there is no previous close. For example, last
                                    ' 10.5 and prev 10 give chg 0.5 and pchg 5. With prev 0, ipo 4
                                    ' and last 5, chg is 1 and pchg 25.
                                    If .last <> 0 Then
                                        If .prev <> 0 Then
                                            .chg = .last - .prev
                                            ' When chg is zero, pchg keeps whatever value it
                                            ' already had. This is the database value, or zero if
                                            ' that column was NULL.
                                            If .chg <> 0 AndAlso .prev <> 0 Then
                                                .pchg = .chg * 100.0 / .prev
                                            End If
                                        Else
                                            If .ipo <> 0 Then
                                                .chg = .last - .ipo
                                                If .chg <> 0 AndAlso .ipo <> 0 Then
                                                    .pchg = .chg * 100.0 / .ipo
                                                End If
                                            End If
                                        End If
                                    Else
                                        ' A zero last price means no trade, so both changes are
                                        ' forced to zero whatever the database held.
                                        .chg = 0
                                        .pchg = 0
                                    End If

                                    ' Rounds after the arithmetic, so a pchg such as 100 / 3 is
                                    ' stored as 33.333.
                                    .chg = Math.Round(.chg, 3)
                                    .pchg = Math.Round(.pchg, 3)

                                    ' Add throws if the price query returns the same symbol twice.
                                    ' That exception goes to the Catch, and no symbols at all are
                                    ' added to the result.
                                    objSymbol.Add(.symbol, objDca)
                                End With
                            Next
                            ' The list is rebuilt from the rows that passed the price query, so
                            ' symbols dropped by the delist or npg tests are not checked again.
                            strSymbolList = "'" & dr_prs.AsEnumerable().Select(Function(r) r.Field(Of String)("symbol")).Aggregate(Function(acc, item) acc & "','" & item) & "'"
                        End If
                    End If

                    strSQLLog.Append(_biz.SQL_Log(dateTime_Start, _biz.strDB_PRS_NAME, strSQL))
                    strSQLLog.AppendLine()
                End Using
            End If

            'check symbol from ref
            If strSymbolList <> "" Then
                sb.Length = 0
                sb.Append("SELECT tdp.share as symbol, fgs.compare_value ")
                sb.Append("FROM f_score_g_score_detail fgs left join tbl_trans_daily_pattern tdp on(fgs.symbol = tdp.share) ")
                ' This stage needs a row with pattern_id 114 and symboltypeid 1 in the daily
                ' pattern table, together with a type_id 3 score row whose compare_value is
                ' positive. The next two stages repeat this query with pattern 121 and then
                ' pattern 26.
                sb.Append("WHERE tdp.share in(" & strSymbolList & ") and tdp.pattern_id = 114 and tdp.symboltypeid = 1 and fgs.type_id = 3 and fgs.compare_value > 0 ")
                sb.Append("group by tdp.share ")
                sb.Append("order by  tdp.share asc")
                strSQL = sb.ToString.Trim

                ' Cleared before the query, so a stage that returns no rows ends the filter chain.
                ' The dictionary is then returned in whatever state RemoveNonDuplicateKeys left
                ' it.
                strSymbolList = ""
                dateTime_Start = ""
                dateTime_Start = Now.ToString("yyyy-MM-dd HH:mm:ss.fff", oGlobalCulture)
                Using dr_ref As DataTable = conref.ExecuteToDataTable(_biz.strDB_REFERENCE_NAME, strSQL)
                    If dr_ref IsNot Nothing Then
                        If dr_ref.Rows.Count > 0 Then
                            For Each row_ref As DataRow In dr_ref.Rows
                                ' Rows for symbols not in objSymbol are ignored here, but they
                                ' still go into the next list built below.
                                If objSymbol.ContainsKey(row_ref("symbol")) Then
                                    With objSymbol(row_ref("symbol"))
                                        If Not IsDBNull(row_ref("compare_value")) Then
                                            ' All three pattern stages write the same field, so a
                                            ' symbol that passes all of them ends with the
                                            ' compare_value from the pattern 26 query.
                                            .cfo_4_quarter = Math.Round(row_ref("compare_value"), 3)
                                        End If
                                    End With
                                    ' Dictionary.Add throws if the key is present, so
                                    ' objSymbolMatched must not still hold this symbol from an
                                    ' earlier stage when this line runs.
                                    objSymbolMatched.Add(row_ref("symbol"), row_ref("symbol"))
                                End If
                            Next
                            ' The next stage sees only the symbols this query returned.
                            strSymbolList = "'" & dr_ref.AsEnumerable().Select(Function(r) r.Field(Of String)("symbol")).Aggregate(Function(acc, item) acc & "','" & item) & "'"
                        End If
                    End If
                End Using

                strSQLLog.Append(_biz.SQL_Log(dateTime_Start, _biz.strDB_REFERENCE_NAME, strSQL))
                strSQLLog.AppendLine()

                ' Runs only when this stage ran. Its input is the matches collected in
                ' objSymbolMatched.
                RemoveNonDuplicateKeys(objSymbol, objSymbolMatched)
            End If

            'check symbol from ref
            If strSymbolList <> "" Then
                sb.Length = 0
                sb.Append("SELECT tdp.share as symbol, fgs.compare_value ")
                sb.Append("FROM f_score_g_score_detail fgs left join tbl_trans_daily_pattern tdp on(fgs.symbol = tdp.share) ")
                sb.Append("WHERE tdp.share in(" & strSymbolList & ") and tdp.pattern_id = 121 and tdp.symboltypeid = 1 and fgs.type_id = 3 and fgs.compare_value > 0 ")
                sb.Append("group by tdp.share ")
                sb.Append("order by  tdp.share asc")
                strSQL = sb.ToString.Trim

                strSymbolList = ""
                dateTime_Start = ""
                dateTime_Start = Now.ToString("yyyy-MM-dd HH:mm:ss.fff", oGlobalCulture)
                Using dr_ref As DataTable = conref.ExecuteToDataTable(_biz.strDB_REFERENCE_NAME, strSQL)
                    If dr_ref IsNot Nothing Then
                        If dr_ref.Rows.Count > 0 Then
                            For Each row_ref As DataRow In dr_ref.Rows
                                If objSymbol.ContainsKey(row_ref("symbol")) Then
                                    With objSymbol(row_ref("symbol"))
                                        If Not IsDBNull(row_ref("compare_value")) Then
                                            ' Overwrites the value set by the pattern 114 stage
                                            ' for the same symbol.
                                            .cfo_4_quarter = Math.Round(row_ref("compare_value"), 3)
                                        End If
                                    End With
                                    objSymbolMatched.Add(row_ref("symbol"), row_ref("symbol"))
                                End If
                            Next
                            strSymbolList = "'" & dr_ref.AsEnumerable().Select(Function(r) r.Field(Of String)("symbol")).Aggregate(Function(acc, item) acc & "','" & item) & "'"
                        End If
                    End If
                End Using

                strSQLLog.Append(_biz.SQL_Log(dateTime_Start, _biz.strDB_REFERENCE_NAME, strSQL))
                strSQLLog.AppendLine()

                RemoveNonDuplicateKeys(objSymbol, objSymbolMatched)
            End If

            'check symbol from ref
            If strSymbolList <> "" Then
                sb.Length = 0
                sb.Append("SELECT tdp.share as symbol, fgs.compare_value ")
                sb.Append("FROM f_score_g_score_detail fgs left join tbl_trans_daily_pattern tdp on(fgs.symbol = tdp.share) ")
                ' Last of the three pattern filters. Its output list feeds the moving-average
                ' check.
                sb.Append("WHERE tdp.share in(" & strSymbolList & ") and tdp.pattern_id = 26 and tdp.symboltypeid = 1 and fgs.type_id = 3 and fgs.compare_value > 0 ")
                sb.Append("group by tdp.share ")
                sb.Append("order by  tdp.share asc")
                strSQL = sb.ToString.Trim

                strSymbolList = ""
                dateTime_Start = ""
                dateTime_Start = Now.ToString("yyyy-MM-dd HH:mm:ss.fff", oGlobalCulture)
                Using dr_ref As DataTable = conref.ExecuteToDataTable(_biz.strDB_REFERENCE_NAME, strSQL)
                    If dr_ref IsNot Nothing Then
                        If dr_ref.Rows.Count > 0 Then
                            For Each row_ref As DataRow In dr_ref.Rows
                                If objSymbol.ContainsKey(row_ref("symbol")) Then
                                    With objSymbol(row_ref("symbol"))
                                        If Not IsDBNull(row_ref("compare_value")) Then
                                            .cfo_4_quarter = Math.Round(row_ref("compare_value"), 3)
                                        End If
                                    End With
                                    objSymbolMatched.Add(row_ref("symbol"), row_ref("symbol"))
                                End If
                            Next
                            strSymbolList = "'" & dr_ref.AsEnumerable().Select(Function(r) r.Field(Of String)("symbol")).Aggregate(Function(acc, item) acc & "','" & item) & "'"
                        End If
                    End If
                End Using

                strSQLLog.Append(_biz.SQL_Log(dateTime_Start, _biz.strDB_REFERENCE_NAME, strSQL))
                strSQLLog.AppendLine()

                RemoveNonDuplicateKeys(objSymbol, objSymbolMatched)
            End If

            If strSymbolList <> "" Then
                sb.Length = 0
                sb.Append("SELECT symbol,sma5,sma10,sma30 ")
                sb.Append("FROM daily_indicator ")
                ' Requires sma5 above sma10 and sma10 below sma30 on the latest technical
                ' timestamp. GetMaxTimstampTechnical runs inline here, which adds a query that has
                ' no entry of its own in the log.
                sb.Append("WHERE symbol in(" & strSymbolList & ") and sma5>sma10 and sma10 < sma30 and timestamp = '" & GetMaxTimstampTechnical(contech) & "'")
                strSQL = sb.ToString.Trim

                ' Cleared here as in the earlier stages, so no technical match means the favourite
                ' lookup is skipped.
                strSymbolList = ""
                dateTime_Start = ""
                dateTime_Start = Now.ToString("yyyy-MM-dd HH:mm:ss.fff", oGlobalCulture)
                Using dr_tech As DataTable = contech.ExecuteToDataTable(_biz.strDB_TECHNICAL_NAME, strSQL)
                    If dr_tech IsNot Nothing Then
                        If dr_tech.Rows.Count > 0 Then
                            For Each row_tech As DataRow In dr_tech.Rows
                                If objSymbol.ContainsKey(row_tech("symbol")) Then
                                    With objSymbol(row_tech("symbol"))
                                        If Not IsDBNull(row_tech("sma5")) Then
                                            .sma5 = Math.Round(row_tech("sma5"), 3)
                                        End If
                                        If Not IsDBNull(row_tech("sma10")) Then
                                            .sma10 = Math.Round(row_tech("sma10"), 3)
                                        End If
                                        If Not IsDBNull(row_tech("sma30")) Then
                                            .sma30 = Math.Round(row_tech("sma30"), 3)
                                        End If
                                    End With
                                    ' The same Add rule holds here: objSymbolMatched must not still
                                    ' hold the symbol from the cash-flow stages.
                                    objSymbolMatched.Add(row_tech("symbol"), row_tech("symbol"))
                                End If
                            Next
                            ' This becomes the final candidate list, and the favourite query is
                            ' limited to it.
                            strSymbolList = "'" & dr_tech.AsEnumerable().Select(Function(r) r.Field(Of String)("symbol")).Aggregate(Function(acc, item) acc & "','" & item) & "'"
                        End If
                    End If
                End Using

                strSQLLog.Append(_biz.SQL_Log(dateTime_Start, _biz.strDB_TECHNICAL_NAME, strSQL))
                strSQLLog.AppendLine()

                ' Last pruning step. After this, objSymbol holds exactly what the result will
                ' contain.
                RemoveNonDuplicateKeys(objSymbol, objSymbolMatched)
            End If

            If strSymbolList <> "" Then
                'getFromHTML5
                sb.Length = 0
                sb.Append("SELECT symbol ")
                sb.Append("FROM norlania_user_favorite_symbol ")
                ' A Nothing user ID becomes an empty string, and the value is escaped before it is
                ' embedded in the literal.
                sb.Append("where user_id='" & Global.MySql.Data.MySqlClient.MySqlHelper.EscapeString(If(strUserID, "")) & "' and symbol in(" & strSymbolList & ") ")
                strSQL = sb.ToString.Trim

                dateTime_Start = ""
                dateTime_Start = Now.ToString("yyyy-MM-dd HH:mm:ss.fff", oGlobalCulture)
                Using dr As DataTable = conhtml5.ExecuteToDataTable(_biz.strDB_HTML5_NAME, strSQL)
                    If dr IsNot Nothing Then
                        If dr.Rows.Count > 0 Then
                            For Each row As DataRow In dr.Rows
                                ' This stage only sets the flag on symbols already in objSymbol.
                                ' It neither rebuilds strSymbolList nor prunes, so a user with no
                                ' favourites gets the same set of symbols.
                                If objSymbol.ContainsKey(row("symbol")) Then
                                    With objSymbol(row("symbol"))
                                        .favorite = True
                                    End With
                                End If
                            Next
                        End If
                    End If
                End Using

                strSQLLog.Append(_biz.SQL_Log(dateTime_Start, _biz.strDB_HTML5_NAME, strSQL))
                strSQLLog.AppendLine()
            End If

            ' Reached only if nothing in the Try threw. After an exception, no symbols are added,
            ' but scan_id may already be set.
            objResult.symbols.AddRange(objSymbol.Values.ToList())

        Catch ex As Exception
            ' Logs the error instead of rethrowing, so the caller always gets an item back.
            _biz.DetectErrorMsg(ex, System.Reflection.MethodBase.GetCurrentMethod().ToString() & " : " & ex.Message)
        End Try

        ' Both ends are rendered with the same format and parsed back with CDate, so the
        ' difference keeps millisecond precision.
        duration_Tol = (CDate(Now.ToString("yyyy-MM-dd HH:mm:ss.fff", oGlobalCulture)) - CDate(timestamp)).TotalMilliseconds

        strSQLLog.Append("FullMethodDurations: " & duration_Tol & "ms")
        strSQLLog.AppendLine()

        ' Runs after the Try, so the log is written whether the scan succeeded or failed.
        _biz.WriteDebugLog(strSQLLog.ToString.Trim, duration_Tol)

        Return objResult
    End Function


End Class

End Namespace
