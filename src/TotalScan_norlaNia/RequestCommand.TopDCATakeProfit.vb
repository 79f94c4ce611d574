' Builds one Total Scan result by passing a starting symbol list through a chain of SQL stages on
' four MySQL connections, then returning the remaining symbols with price, moving-average and
' cash-flow fields and a favorite flag. Each stage places the previous stage's quoted symbol list
' inside an IN clause and rebuilds strSymbol from its own rows, so an empty list skips every later
' stage. The price stage creates one top_dca_take_profit per symbol in dicSymbol. Later filter
' stages record matching symbols in dicSymbolTemp and then call RemoveNonDuplicateKeys with both
' dictionaries. A debug log collects each statement with its start time and is written on success
' or failure.
Imports System.Security.Cryptography
Imports System.Text
Imports System.Web
Imports Newtonsoft.Json
Imports System.Text.RegularExpressions
Imports TordanoHTML5Authen
Imports System.Web.Services
Imports OnlineAsset.Libraries.Database


Imports MongoDB.Bson
Imports MongoDB.Driver
Imports com.misaren.tordano.service

Namespace TotalScan_norlaNia
Partial Public Class RequestCommand

    ''' <summary>
    ''' Takes the four connections it queries, in this order: conprs for symbols and prices, contech
    ''' for indicators, conref for score and pattern tables, and conhtml5 for favorites. strUserID
    ''' only affects the favorite flags.
    ''' </summary>
    Public Function TopDCATakeProfit(ByVal conprs As MySQLConnector, ByVal conref As MySQLConnector, ByVal contech As MySQLConnector, ByVal conhtml5 As MySQLConnector, ByVal strUserID As String) As newtotalscan_item
        Dim result As New newtotalscan_item

        Dim strSymbol As String = ""
        Dim strSQL_Main As String = ""
        Dim objSQL As New StringBuilder()
        Dim objTopDC As New top_dca_take_profit
        Dim dicSymbol As Dictionary(Of String, top_dca_take_profit) = Nothing
        Dim dicSymbolTemp As Dictionary(Of String, String) = Nothing
        Dim strTimestamp As String = ""
        Dim strStartTime As String = ""
        Dim objDebugLog As New StringBuilder()

        ' Stored as a formatted string with milliseconds, because the duration at the end is
        ' worked out by parsing two strings of this same format.
        strStartTime = Now.ToString("yyyy-MM-dd HH:mm:ss.fff", oGlobalCulture)

        objDebugLog.Append("Method: " & System.Reflection.MethodBase.GetCurrentMethod().Name)
        objDebugLog.AppendLine()
        objDebugLog.Append("Screen: Total Scan")
        objDebugLog.AppendLine()

        Try

            ' Used as is inside IN(...), so the returned text must already be a comma-separated
            ' list of quoted symbols.
            strSymbol = _biz.GetStartSymbolFromSU_SET50(conprs)

            ' Set before any query runs, so a caught exception still returns a result that carries
            ' the scan id.
            result.scan_id = criteria.top_dca_take_profit

            dicSymbol = New Dictionary(Of String, top_dca_take_profit)
            dicSymbolTemp = New Dictionary(Of String, String)

            ' The one StringBuilder is reused for every stage. Setting Length to 0 clears the
            ' previous statement before the next one is built.
            objSQL.Length = 0
            objSQL.Append("select dp.share,max(dp.timestamp)as timestamp ")
            objSQL.Append("FROM daily_price as dp ")
            ' Keeps symbols that have a symboltypeid 0 price row dated after the day 30 days
            ' before now. The comparison is strict, so a row stamped exactly at midnight of that
            ' boundary day does not count.
            objSQL.Append("WHERE dp.share in(" & strSymbol & ") and dp.timestamp>'" & Now.AddDays(-30).ToString("yyyy-MM-dd", oGlobalCulture) & "' and dp.symboltypeid=0 group by dp.share")
            strSQL_Main = objSQL.ToString().Trim()

            ' Cleared so that, if the first query returns no rows, strSymbol stays empty and every
            ' later stage is skipped.
            strSymbol = ""
            strTimestamp = ""
            ' Marks when this query starts. SQL_Log receives it together with the database name
            ' and the statement.
            strTimestamp = Now.ToString("yyyy-MM-dd HH:mm:ss.fff", oGlobalCulture)

            Using resultSQLMain = conprs.ExecuteToDataTable(_biz.strDB_PRS_NAME, strSQL_Main)

                If Not resultSQLMain Is Nothing AndAlso resultSQLMain.Rows.Count > 0 Then

                    ' Joins the share column into a quoted list. For example, rows A, B, C give
                    ' 'A','B','C'. Aggregate without a seed throws on an empty sequence, which the
                    ' row-count check above prevents.
                    strSymbol = "'" & (From row In resultSQLMain Select CStr(row.Item("share"))).Aggregate(Function(current, nextValue) current & "','" & nextValue) & "'"

                End If

            End Using

            objDebugLog.Append(_biz.SQL_Log(strTimestamp, _biz.strDB_PRS_NAME, strSQL_Main))
            objDebugLog.AppendLine()


            'query 2
            If strSymbol <> "" Then
                ' Unlike the later stages, strSymbol is not cleared here. If this query returns no
                ' rows, the query-1 list carries forward while dicSymbol stays empty, so later
                ' stages find no keys to match.
                objSQL.Length = 0

                objSQL.Append("SELECT s.share as symbol, s.ceiling, s.floor, s.ipoprice as ipo, l.excprice as last, l.priorcloseprice as prev, l.chg, l.percentchange as pchg ")
                objSQL.Append("FROM SU s, LE l ")
                ' Joins SU and LE on both share and secnum. It drops delisted ('D') rows and rows
                ' whose npg is not empty.
                objSQL.Append("WHERE s.share in(" & strSymbol & ") and s.delist <> 'D' and s.npg = '' and s.share = l.share and s.secnum = l.secnum ")
                objSQL.Append("order by s.share asc")

                strSQL_Main = objSQL.ToString().Trim()

                strTimestamp = ""
                strTimestamp = Now.ToString("yyyy-MM-dd HH:mm:ss.fff", oGlobalCulture)

                Using resultSQLMain = conprs.ExecuteToDataTable(_biz.strDB_PRS_NAME, strSQL_Main)

                    If Not resultSQLMain Is Nothing AndAlso resultSQLMain.Rows.Count > 0 Then

                        For Each drrow As DataRow In resultSQLMain.Rows

                            ' A fresh object is needed for each row, because the dictionary stores
                            ' the reference.
                            objTopDC = New top_dca_take_profit

                            With objTopDC

                                If Not IsDBNull(drrow("symbol")) Then .symbol = drrow("symbol").ToString.Trim()
                                ' The value is passed as Object and rounded to 3 decimals, so
                                ' 12.3456 becomes 12.346. Columns that are DBNull keep the
                                ' object's default value.
                                If Not IsDBNull(drrow("ceiling")) Then .ceiling = Math.Round(drrow("ceiling"), 3)
                                If Not IsDBNull(drrow("floor")) Then .floor = Math.Round(drrow("floor"), 3)
                                If Not IsDBNull(drrow("ipo")) Then .ipo = Math.Round(drrow("ipo"), 3)
                                If Not IsDBNull(drrow("last")) Then .last = Math.Round(drrow("last"), 3)
                                If Not IsDBNull(drrow("prev")) Then .prev = Math.Round(drrow("prev"), 3)
                                If Not IsDBNull(drrow("chg")) Then .chg = drrow("chg").ToString.Trim()
                                If Not IsDBNull(drrow("pchg")) Then .pchg = drrow("pchg").ToString.Trim()

                                'Calculate Chage and Percent Change 
                                If .last <> 0 Then
                                    If .prev <> 0 Then
                                        .chg = (.last - .prev)
                                        If .chg <> 0 AndAlso .prev <> 0 Then
                                            .pchg = (.chg * 100) / .prev
                                        End If
                                    ' The IPO price is the fallback base when there is no prior
                                    ' close. If both prev and ipo are 0, chg and pchg keep the
                                    ' values read from the row.
                                    ElseIf .ipo <> 0 Then
                                        .chg = (.last - .ipo)
                                        If .chg <> 0 AndAlso .ipo <> 0 Then
                                            .pchg = (.chg * 100) / .ipo
                                        End If
                                    End If
                                Else
                                    ' With no last price, both values are forced to zero, whatever
                                    ' the row held.
                                    .chg = 0
                                    .pchg = 0
                                End If

                                ' Rounds the results of both the computed branch and the fallback
                                ' branch to 3 decimals.
                                .chg = Math.Round(.chg, 3)
                                .pchg = Math.Round(.pchg, 3)

                                ' Dictionary.Add throws on a key it already holds. If the join
                                ' returns two rows for one share, control jumps to the Catch and
                                ' no symbols are returned.
                                dicSymbol.Add(.symbol, objTopDC)

                            End With

                        Next

                        ' Rebuilt from this query's rows. These match the keys just added to
                        ' dicSymbol.
                        strSymbol = "'" & (From row In resultSQLMain Select CStr(row.Item("symbol"))).Aggregate(Function(current, nextValue) current & "','" & nextValue) & "'"

                    End If

                    objDebugLog.Append(_biz.SQL_Log(strTimestamp, _biz.strDB_PRS_NAME, strSQL_Main))
                    objDebugLog.AppendLine()

                End Using

            End If

            'query 3
            If strSymbol <> "" Then

                objSQL.Length = 0
                objSQL.Append("SELECT symbol,sma5,sma10,sma30 ")
                objSQL.Append("FROM daily_indicator ")
                ' Keeps only symbols whose averages are ordered sma5 < sma10 < sma30 at the
                ' timestamp from GetMaxTimstampTechnical. That call runs while the string is being
                ' built, before this query executes.
                objSQL.Append("WHERE symbol in(" & strSymbol & ") and sma5<sma10 and sma10<sma30 and timestamp = '" & GetMaxTimstampTechnical(contech) & "'")
                strSQL_Main = objSQL.ToString().Trim()

                ' Cleared before the query, so no matching rows means an empty list and the end of
                ' the chain.
                strSymbol = ""
                strTimestamp = ""
                strTimestamp = Now.ToString("yyyy-MM-dd HH:mm:ss.fff", oGlobalCulture)

                Using resultSQLMain = contech.ExecuteToDataTable(_biz.strDB_TECHNICAL_NAME, strSQL_Main)

                    If Not resultSQLMain Is Nothing AndAlso resultSQLMain.Rows.Count > 0 Then

                        For Each rowData As DataRow In resultSQLMain.Rows

                            'check if the symbol is not same then add new symbol to object
                            If dicSymbol.ContainsKey(rowData("symbol")) Then
                                With dicSymbol(rowData("symbol"))

                                    If Not IsDBNull(rowData("sma5")) Then .sma5 = Math.Round(rowData("sma5"), 3)
                                    If Not IsDBNull(rowData("sma10")) Then .sma10 = Math.Round(rowData("sma10"), 3)
                                    If Not IsDBNull(rowData("sma30")) Then .sma30 = Math.Round(rowData("sma30"), 3)

                                    ' Records that this symbol passed the stage. Add throws if the
                                    ' key is already in dicSymbolTemp, so what
                                    ' RemoveNonDuplicateKeys leaves there matters to every later
                                    ' stage.
                                    dicSymbolTemp.Add(rowData("symbol"), rowData("symbol"))

                                End With
                            End If
                        Next

                        ' Built from every returned row, not only the ones found in dicSymbol.
                        ' This list is the input for the next stage.
                        strSymbol = "'" & (From row In resultSQLMain Select CStr(row.Item("symbol"))).Aggregate(Function(current, nextValue) current & "','" & nextValue) & "'"
                    End If
                End Using

                objDebugLog.Append(_biz.SQL_Log(strTimestamp, _biz.strDB_TECHNICAL_NAME, strSQL_Main))
                objDebugLog.AppendLine()

                ' Called only inside this If, so a stage that is skipped never changes dicSymbol.
                RemoveNonDuplicateKeys(dicSymbol, dicSymbolTemp)
            End If

            If strSymbol <> "" Then

                objSQL.Length = 0
                objSQL.Append("SELECT fgs.symbol, fgs.compare_value ")
                objSQL.Append("FROM f_score_g_score_detail fgs ")
                ' Keeps symbols with a type_id 3 row whose compare_value is positive. That value
                ' is stored as cfo_4_quarter.
                objSQL.Append("WHERE fgs.symbol in(" & strSymbol & ") and fgs.type_id = 3 and fgs.compare_value > 0 ")
                objSQL.Append("group by fgs.symbol ")
                objSQL.Append("order by fgs.symbol asc")
                strSQL_Main = objSQL.ToString().Trim()

                strSymbol = ""
                strTimestamp = ""
                strTimestamp = Now.ToString("yyyy-MM-dd HH:mm:ss.fff", oGlobalCulture)

                Using resultSQLMain = conref.ExecuteToDataTable(_biz.strDB_REFERENCE_NAME, strSQL_Main)

                    If Not resultSQLMain Is Nothing AndAlso resultSQLMain.Rows.Count > 0 Then

                        For Each rowData As DataRow In resultSQLMain.Rows

                            'check if the symbol is not same then add new symbol to object
                            If dicSymbol.ContainsKey(rowData("symbol")) Then
                                With dicSymbol(rowData("symbol"))

                                    ' Only the symbols that pass this filter get cfo_4_quarter
                                    ' set. Symbols that fail are handed to RemoveNonDuplicateKeys
                                    ' below.
                                    If Not IsDBNull(rowData("compare_value")) Then .cfo_4_quarter = Math.Round(rowData("compare_value"), 3)

                                    dicSymbolTemp.Add(rowData("symbol"), rowData("symbol"))

                                End With
                            End If
                        Next

                        strSymbol = "'" & (From row In resultSQLMain Select CStr(row.Item("symbol"))).Aggregate(Function(current, nextValue) current & "','" & nextValue) & "'"
                    End If
                End Using

                objDebugLog.Append(_biz.SQL_Log(strTimestamp, _biz.strDB_REFERENCE_NAME, strSQL_Main))
                objDebugLog.AppendLine()

                RemoveNonDuplicateKeys(dicSymbol, dicSymbolTemp)

            End If

            If strSymbol <> "" Then

                objSQL.Length = 0
                objSQL.Append("SELECT tdp.share as symbol ")
                objSQL.Append("FROM tbl_trans_daily_pattern tdp ")
                ' The three pattern stages that follow differ only in pattern_id (26, 114, 121).
                ' Because each feeds the next, a symbol remains only if it has a symboltypeid 1
                ' row for every one of them.
                objSQL.Append("WHERE tdp.share in(" & strSymbol & ") and tdp.pattern_id = 26 and tdp.symboltypeid = 1 ")
                objSQL.Append("group by tdp.share ")
                objSQL.Append("order by tdp.share asc")
                strSQL_Main = objSQL.ToString().Trim()

                strSymbol = ""
                strTimestamp = ""
                strTimestamp = Now.ToString("yyyy-MM-dd HH:mm:ss.fff", oGlobalCulture)

                Using resultSQLMain = conref.ExecuteToDataTable(_biz.strDB_REFERENCE_NAME, strSQL_Main)

                    If Not resultSQLMain Is Nothing AndAlso resultSQLMain.Rows.Count > 0 Then

                        For Each rowData As DataRow In resultSQLMain.Rows

                            'check if the symbol is not same then add new symbol to object
                            If dicSymbol.ContainsKey(rowData("symbol")) Then

                                ' Pattern stages copy no columns. They only mark the symbol as
                                ' having passed, ready for RemoveNonDuplicateKeys.
                                dicSymbolTemp.Add(rowData("symbol"), rowData("symbol"))

                            End If
                        Next

                        strSymbol = "'" & (From row In resultSQLMain Select CStr(row.Item("symbol"))).Aggregate(Function(current, nextValue) current & "','" & nextValue) & "'"
                    End If
                End Using

                objDebugLog.Append(_biz.SQL_Log(strTimestamp, _biz.strDB_REFERENCE_NAME, strSQL_Main))
                objDebugLog.AppendLine()

                RemoveNonDuplicateKeys(dicSymbol, dicSymbolTemp)
            End If

            If strSymbol <> "" Then

                objSQL.Length = 0
                objSQL.Append("SELECT tdp.share as symbol ")
                objSQL.Append("FROM tbl_trans_daily_pattern tdp ")
                ' Narrows the list left by the pattern 26 stage.
                objSQL.Append("WHERE tdp.share in(" & strSymbol & ") and tdp.pattern_id = 114 and tdp.symboltypeid = 1 ")
                objSQL.Append("group by tdp.share ")
                objSQL.Append("order by tdp.share asc")
                strSQL_Main = objSQL.ToString().Trim()

                strSymbol = ""
                strTimestamp = ""
                strTimestamp = Now.ToString("yyyy-MM-dd HH:mm:ss.fff", oGlobalCulture)

                Using resultSQLMain = conref.ExecuteToDataTable(_biz.strDB_REFERENCE_NAME, strSQL_Main)

                    If Not resultSQLMain Is Nothing AndAlso resultSQLMain.Rows.Count > 0 Then

                        For Each rowData As DataRow In resultSQLMain.Rows

                            'check if the symbol is not same then add new symbol to object
                            If dicSymbol.ContainsKey(rowData("symbol")) Then

                                dicSymbolTemp.Add(rowData("symbol"), rowData("symbol"))

                            End If
                        Next

                        strSymbol = "'" & (From row In resultSQLMain Select CStr(row.Item("symbol"))).Aggregate(Function(current, nextValue) current & "','" & nextValue) & "'"
                    End If
                End Using

                objDebugLog.Append(_biz.SQL_Log(strTimestamp, _biz.strDB_REFERENCE_NAME, strSQL_Main))
                objDebugLog.AppendLine()

                RemoveNonDuplicateKeys(dicSymbol, dicSymbolTemp)
            End If

            If strSymbol <> "" Then

                objSQL.Length = 0
                objSQL.Append("SELECT tdp.share as symbol ")
                objSQL.Append("FROM tbl_trans_daily_pattern tdp ")
                ' Last filter stage. Its row list becomes the input for the favorites lookup.
                objSQL.Append("WHERE tdp.share in(" & strSymbol & ") and tdp.pattern_id = 121 and tdp.symboltypeid = 1 ")
                objSQL.Append("group by tdp.share ")
                objSQL.Append("order by tdp.share asc")
                strSQL_Main = objSQL.ToString().Trim()

                strSymbol = ""
                strTimestamp = ""
                strTimestamp = Now.ToString("yyyy-MM-dd HH:mm:ss.fff", oGlobalCulture)

                Using resultSQLMain = conref.ExecuteToDataTable(_biz.strDB_REFERENCE_NAME, strSQL_Main)

                    If Not resultSQLMain Is Nothing AndAlso resultSQLMain.Rows.Count > 0 Then

                        For Each rowData As DataRow In resultSQLMain.Rows

                            'check if the symbol is not same then add new symbol to object
                            If dicSymbol.ContainsKey(rowData("symbol")) Then

                                dicSymbolTemp.Add(rowData("symbol"), rowData("symbol"))

                            End If
                        Next

                        strSymbol = "'" & (From row In resultSQLMain Select CStr(row.Item("symbol"))).Aggregate(Function(current, nextValue) current & "','" & nextValue) & "'"
                    End If
                End Using

                objDebugLog.Append(_biz.SQL_Log(strTimestamp, _biz.strDB_REFERENCE_NAME, strSQL_Main))
                objDebugLog.AppendLine()

                RemoveNonDuplicateKeys(dicSymbol, dicSymbolTemp)
            End If

            ' Query User Favorite from html5 DB.
            If strSymbol <> "" Then
                objSQL.Length = 0
                objSQL.Append("SELECT symbol ")
                objSQL.Append("FROM norlania_user_favorite_symbol ")
                ' A Nothing user id becomes an empty string before escaping, so the query still
                ' runs and matches whatever rows have that empty id.
                objSQL.Append("where user_id='" & MySql.Data.MySqlClient.MySqlHelper.EscapeString(If(strUserID, "")) & "' and symbol in(" & strSymbol & ") ")
                strSQL_Main = objSQL.ToString().Trim()

                strTimestamp = ""
                strTimestamp = Now.ToString("yyyy-MM-dd HH:mm:ss.fff", oGlobalCulture)

                Using resultSQLMain = conhtml5.ExecuteToDataTable(_biz.strDB_HTML5_NAME, strSQL_Main)

                    If Not resultSQLMain Is Nothing AndAlso resultSQLMain.Rows.Count > 0 Then

                        For Each rowFav As DataRow In resultSQLMain.Rows

                            'check if the symbol is not same then add new symbol to object
                            If dicSymbol.ContainsKey(rowFav("symbol")) Then
                                With dicSymbol(rowFav("symbol"))

                                    ' Entries with no favorite row keep the default value of
                                    ' favorite.
                                    .favorite = True

                                End With
                            End If
                        Next

                    End If
                End Using

                objDebugLog.Append(_biz.SQL_Log(strTimestamp, _biz.strDB_HTML5_NAME, strSQL_Main))
                objDebugLog.AppendLine()

            End If

            ' Reached only when no exception occurred. Whatever dicSymbol holds after all stages
            ' is copied into the result, in the dictionary's enumeration order.
            result.symbols.AddRange(dicSymbol.Values().ToList())

        Catch ex As Exception
            ' Any failure in any stage ends up here. The exception is reported and not rethrown,
            ' so the caller receives the result without the symbols this run collected.
            _biz.DetectErrorMsg(ex, System.Reflection.MethodBase.GetCurrentMethod().ToString & " : " & ex.Message)
        End Try

        ' Subtracts the parsed start time from the parsed current time to get milliseconds. This
        ' covers every stage that ran, including runs that ended in the Catch.
        Dim duration As Double = (CDate(Now.ToString("yyyy-MM-dd HH:mm:ss.fff", oGlobalCulture)) - CDate(strStartTime)).TotalMilliseconds
        objDebugLog.Append("FullMethodDurations: " & duration & "ms")
        objDebugLog.AppendLine()

        ' Placed after the Try block, so the log and duration are written for both successful and
        ' failed runs.
        Call _biz.WriteDebugLog(objDebugLog.ToString().Trim(), duration)

        Return result
    End Function

End Class
End Namespace
