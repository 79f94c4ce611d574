' Runs a multi-stage stock screen for the Total Scan screen. It starts from a symbol list supplied
' by _biz and keeps the shares that have a recent daily price. It then loads quote data for shares
' that pass the SU/LE conditions and narrows that set through technical, cash-flow and
' daily-pattern filters in turn. Each stage passes its survivors to the next through str_result, a
' quoted comma-separated list placed inside SQL IN clauses, and an empty list skips every later
' stage. Surviving shares are top_strong items in dictItems that each stage updates in place; a
' final lookup flags the caller's favourites. Every SQL statement and the total duration go into a
' debug log written at the end.
Imports Microsoft.VisualBasic
Imports System
Imports System.Data
Imports System.Collections.Generic
Imports System.Linq
Imports System.Web
Imports OnlineAsset.Libraries.Database
Imports OnlineAsset.Libraries.Configuration
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Security.Cryptography

Imports SCAN_norlaNia


Namespace TotalScan_norlaNia
    Partial Public Class RequestCommand

        ''' <summary>
        ''' Takes one connector per database (prices, reference, technical, HTML5) plus the user
        ''' whose favourites are flagged. The item is returned even when a stage throws. In that
        ''' case the Catch logs the error and no symbols are added, because AddRange is the last
        ''' step inside the Try.
        ''' </summary>
        Public Function Top_Strong_financials_Stock(ByVal conprs As MySQLConnector, ByVal conref As MySQLConnector, ByVal contech As MySQLConnector, ByVal conhtml5 As MySQLConnector, ByVal strUserID As String) As newtotalscan_item
            Dim newscan_item As New newtotalscan_item
            Dim str_result As String = ""
            Dim strSQL As String = ""
            Dim sb As New StringBuilder
            Dim oItem As New top_strong
            ' Keyed by symbol, it holds one top_strong per share that passed the quote stage.
            ' Later stages change these same objects rather than creating new ones.
            Dim dictItems As Dictionary(Of String, top_strong) = Nothing
            ' Collects the symbols matched by the current filter stage and is handed, together
            ' with dictItems, to RemoveNonDuplicateKeys after each stage.
            Dim dict As Dictionary(Of String, String) = Nothing
            Dim sDebugTimeStart As String = ""
            Dim sDebugTimeEnd As String = ""
            Dim sbDebug As New StringBuilder

            ' The start time is kept as a formatted string and parsed back at the end to work out
            ' the method's duration.
            sDebugTimeStart = Now.ToString("yyyy-MM-dd HH:mm:ss.fff", oGlobalCulture)
            sbDebug.Append("Method: " & System.Reflection.MethodBase.GetCurrentMethod().Name)
            sbDebug.AppendLine()
            sbDebug.Append("Screen: Total Scan")
            sbDebug.AppendLine()

            Try
                ' The result is placed directly inside the IN clause below, so it has to be a
                ' quoted comma-separated list of shares.
                str_result = _biz.GetStartSymbolFromSU_ExDW(conprs)

                newscan_item.scan_id = criteria.top_strong_financial_stock

                dictItems = New Dictionary(Of String, top_strong)

                dict = New Dictionary(Of String, String)

                sb.Length = 0
                sb.Append("select dp.share,max(dp.timestamp)as timestamp ")
                sb.Append("FROM daily_price as dp ")
                ' Keeps shares that have a symboltypeid 0 price row later than the date 30 days
                ' before today. Grouping gives one row per share, and the max timestamp column is
                ' not read afterwards.
                sb.Append("WHERE dp.share in(" & str_result & ") and dp.timestamp>'" & Now.AddDays(-30).ToString("yyyy-MM-dd", oGlobalCulture) & "' and dp.symboltypeid=0 group by dp.share")
                strSQL = sb.ToString().Trim
                ' Cleared before the query so that, if no share has a recent price, str_result
                ' stays empty and every later stage is skipped.
                str_result = ""
                Dim sNowDB As String = ""
                sNowDB = Now.ToString("yyyy-MM-dd HH:mm:ss.fff", oGlobalCulture)
                Using dt As DataTable = conprs.ExecuteToDataTable(_biz.strDB_PRS_NAME, strSQL)
                    If dt IsNot Nothing AndAlso dt.Rows.Count > 0 Then

                        ' Joins the share column into the next stage's IN list; for example, rows
                        ' A and B give 'A','B'. Aggregate throws on an empty sequence, which the
                        ' row-count check above rules out.
                        str_result = "'" & dt.AsEnumerable().Select(Function(r) r.Field(Of String)("share")).Aggregate(Function(current, [next]) current + "','" + [next]) & "'"

                    End If
                End Using
                sbDebug.Append(_biz.SQL_Log(sNowDB, _biz.strDB_PRS_NAME, strSQL))
                sbDebug.AppendLine()


                If str_result <> "" Then
                    sb.Length = 0
                    sb.Append("SELECT s.share as symbol, s.ceiling, s.floor, s.ipoprice as ipo, l.excprice as last, l.priorcloseprice as prev, l.chg, l.percentchange as pchg, l.avgval5 ")
                    sb.Append("FROM SU s, LE l ")
                    ' Joins SU to LE on both share and secnum and requires delist other than 'D',
                    ' an empty npg and avgval5 above 10000. Sorting by share keeps the dictionary
                    ' and the next list in symbol order.
                    sb.Append("WHERE s.share in(" & str_result & ") and s.delist <> 'D' and s.npg = '' and s.share = l.share and s.secnum = l.secnum and l.avgval5 > 10000 ")
                    sb.Append("order by s.share asc")

                    strSQL = sb.ToString().Trim
                    sNowDB = ""
                    sNowDB = Now.ToString("yyyy-MM-dd HH:mm:ss.fff", oGlobalCulture)
                    Using dt As DataTable = conprs.ExecuteToDataTable(_biz.strDB_PRS_NAME, strSQL)
                        If dt IsNot Nothing AndAlso dt.Rows.Count > 0 Then

                            For Each dr As DataRow In dt.Rows
                                oItem = New top_strong

                                With oItem
                                    If Not IsDBNull(dr.Item("symbol")) Then .symbol = dr.Item("symbol").ToString.Trim

                                    ' The row values are Objects, so Math.Round depends on
                                    ' late-bound conversion to a number; each value is rounded to
                                    ' 3 decimals.
                                    If Not IsDBNull(dr.Item("ceiling")) Then .ceiling = Math.Round(dr.Item("ceiling"), 3)
                                    If Not IsDBNull(dr.Item("floor")) Then .floor = Math.Round(dr.Item("floor"), 3)
                                    If Not IsDBNull(dr.Item("ipo")) Then .ipo = Math.Round(dr.Item("ipo"), 3)

                                    If Not IsDBNull(dr.Item("last")) Then .last = Math.Round(dr.Item("last"), 3)
                                    If Not IsDBNull(dr.Item("prev")) Then .prev = Math.Round(dr.Item("prev"), 3)

                                    ' chg and pchg start with the LE values. They survive only
                                    ' when the branch below leaves them alone, which happens when
                                    ' last is nonzero but both prev and ipo are zero.
                                    If Not IsDBNull(dr.Item("chg")) Then .chg = dr.Item("chg").ToString.Trim
                                    If Not IsDBNull(dr.Item("pchg")) Then .pchg = dr.Item("pchg").ToString.Trim

                                    ' Recomputes the change from the rounded prices, against prev
                                    ' when it is set and otherwise against the IPO price. Example:
                                    ' last 10.5 and prev 10 give chg 0.5 and pchg 0.5*100/10 = 5.
                                    ' Last 3, prev 0 and ipo 2 give chg 1 and pchg 50.
                                    If .last <> 0 Then
                                        If .prev <> 0 Then
                                            .chg = .last - .prev

                                            If .chg <> 0 AndAlso .prev <> 0 Then
                                                .pchg = .chg * 100 / .prev
                                            End If
                                        Else
                                            If .ipo <> 0 Then
                                                .chg = .last - .ipo

                                                If .chg <> 0 AndAlso .ipo <> 0 Then
                                                    .pchg = .chg * 100 / .ipo
                                                End If
                                            End If
                                        End If
                                    Else
                                        ' With no last price there is nothing to compare, so both
                                        ' values are forced to zero whatever LE held.
                                        .chg = 0
                                        .pchg = 0
                                    End If

                                    ' Rounding runs after every branch, so values kept from LE are
                                    ' also cut to 3 decimals.
                                    .chg = Math.Round(.chg, 3)
                                    .pchg = Math.Round(.pchg, 3)

                                    If Not IsDBNull(dr.Item("avgval5")) Then .avgval5 = Math.Round(dr.Item("avgval5"), 3)

                                    ' Add throws if the symbol is already in dictItems. A share
                                    ' with more than one matching LE row therefore ends the scan
                                    ' in the Catch below, and the result carries no symbols.
                                    dictItems.Add(.symbol, oItem)
                                End With

                            Next

                            ' The next IN list is built from every returned row in symbol order.
                            ' It matches the dictItems keys because both come from the same rows.
                            str_result = "'" & dt.AsEnumerable().Select(Function(r) r.Field(Of String)("symbol")).Aggregate(Function(current, [next]) current + "','" + [next]) & "'"

                        End If
                        sbDebug.Append(_biz.SQL_Log(sNowDB, _biz.strDB_PRS_NAME, strSQL))
                        sbDebug.AppendLine()
                    End Using

                End If


                '2.เทคนิคอล Stock ปิดแนวต้าน MA5 ตัดขึ้น MA10
                If str_result <> "" Then
                    ' Keeps symbols whose sma5 is above sma10 at the latest technical timestamp.
                    ' GetMaxTimstampTechnical reads that timestamp from contech while the SQL
                    ' string is being built.
                    sb.Length = 0
                    sb.Append("SELECT symbol,sma5,sma10 ")
                    sb.Append("FROM daily_indicator ")
                    sb.Append("WHERE symbol in(" & str_result & ") and sma5>sma10 and timestamp = '" & GetMaxTimstampTechnical(contech) & "'")
                    strSQL = sb.ToString().Trim
                    ' Reset so that a stage with no matching rows ends the chain and skips every
                    ' later filter.
                    str_result = ""
                    sNowDB = ""
                    sNowDB = Now.ToString("yyyy-MM-dd HH:mm:ss.fff", oGlobalCulture)
                    Using dt As DataTable = contech.ExecuteToDataTable(_biz.strDB_TECHNICAL_NAME, strSQL)
                        If dt IsNot Nothing AndAlso dt.Rows.Count > 0 Then
                            For Each dr As DataRow In dt.Rows
                                ' Only shares already in dictItems are updated and recorded in
                                ' dict. dict.Add throws if the symbol is already present, which
                                ' would send the whole scan to the Catch.
                                If dictItems.ContainsKey(dr.Item("symbol")) Then
                                    With dictItems(dr.Item("symbol"))
                                        If Not IsDBNull(dr.Item("sma5")) Then .sma5 = Math.Round(dr.Item("sma5"), 3)
                                        If Not IsDBNull(dr.Item("sma10")) Then .sma10 = Math.Round(dr.Item("sma10"), 3)
                                        dict.Add(dr.Item("symbol"), dr.Item("symbol"))
                                    End With
                                End If
                            Next

                            ' Unlike dict, this list takes every returned symbol, including ones
                            ' that are not keys in dictItems, and it becomes the input of the
                            ' cash-flow stage.
                            str_result = "'" & dt.AsEnumerable().Select(Function(r) r.Field(Of String)("symbol")).Aggregate(Function(current, [next]) current + "','" + [next]) & "'"

                        End If
                    End Using
                    sbDebug.Append(_biz.SQL_Log(sNowDB, _biz.strDB_TECHNICAL_NAME, strSQL))
                    sbDebug.AppendLine()

                    '//เก็บข้อมูลหุ้นที่ตรงกับ Condition และ ยังไม่เคยซ้ำกัน
                    RemoveNonDuplicateKeys(dictItems, dict)

                End If


                '3 บริษัทแนะนำไม่มีปัญหา CFO 4 ไตรมาส เป็นบวก เทียบกับงบประจำปี 
                'symbol, cfo_4_quarter
                If str_result <> "" Then
                    ' Selects type_id 3 rows with a positive compare_value from the reference
                    ' database. Grouping by symbol gives one row per share, and its compare_value
                    ' is stored as cfo_4_quarter.
                    sb.Length = 0
                    sb.Append("SELECT fgs.symbol, fgs.compare_value ")
                    sb.Append("FROM f_score_g_score_detail fgs ")
                    sb.Append("WHERE fgs.symbol in(" & str_result & ") and fgs.type_id = 3 and fgs.compare_value > 0 ")
                    sb.Append("group by fgs.symbol ")
                    sb.Append("order by fgs.symbol asc")

                    strSQL = sb.ToString().Trim
                    str_result = ""
                    sNowDB = ""
                    sNowDB = Now.ToString("yyyy-MM-dd HH:mm:ss.fff", oGlobalCulture)
                    Using dt As DataTable = conref.ExecuteToDataTable(_biz.strDB_REFERENCE_NAME, strSQL)
                        If dt IsNot Nothing AndAlso dt.Rows.Count > 0 Then
                            For Each dr As DataRow In dt.Rows
                                If dictItems.ContainsKey(dr.Item("symbol")) Then
                                    With dictItems(dr.Item("symbol"))
                                        If Not IsDBNull(dr.Item("compare_value")) Then .cfo_4_quarter = Math.Round(dr.Item("compare_value"), 3)
                                        dict.Add(dr.Item("symbol"), dr.Item("symbol"))
                                    End With
                                End If
                            Next

                            ' Only symbols with a positive compare_value reach the next stage, so
                            ' a share without such a row drops out here.
                            str_result = "'" & dt.AsEnumerable().Select(Function(r) r.Field(Of String)("symbol")).Aggregate(Function(current, [next]) current + "','" + [next]) & "'"

                        End If
                    End Using
                    sbDebug.Append(_biz.SQL_Log(sNowDB, _biz.strDB_REFERENCE_NAME, strSQL))
                    sbDebug.AppendLine()

                    '//เก็บข้อมูลหุ้นที่ตรงกับ Condition และ ยังไม่เคยซ้ำกัน
                    RemoveNonDuplicateKeys(dictItems, dict)
                End If

                'pattern_of_day
                '@ 26 ปิดแนวต้าน Pivot R1 อ่อนกว่า R2
                If str_result <> "" Then
                    ' For pattern 26 only the presence of the pattern counts. No value is read; a
                    ' match is just recorded in dict and carried forward in the list.
                    sb.Length = 0
                    sb.Append("SELECT tdp.share as symbol ")
                    sb.Append("FROM tbl_trans_daily_pattern tdp ")
                    sb.Append("WHERE tdp.share in(" & str_result & ") and tdp.pattern_id = 26 and tdp.symboltypeid = 1 ")
                    sb.Append("group by tdp.share ")
                    sb.Append("order by tdp.share asc")

                    strSQL = sb.ToString().Trim
                    str_result = ""
                    sNowDB = ""
                    sNowDB = Now.ToString("yyyy-MM-dd HH:mm:ss.fff", oGlobalCulture)
                    Using dt As DataTable = conref.ExecuteToDataTable(_biz.strDB_REFERENCE_NAME, strSQL)
                        If dt IsNot Nothing AndAlso dt.Rows.Count > 0 Then
                            For Each dr As DataRow In dt.Rows
                                If dictItems.ContainsKey(dr.Item("symbol")) Then
                                    With dictItems(dr.Item("symbol"))
                                        ' Registering the symbol is the only effect for this
                                        ' pattern; the top_strong item itself is left unchanged.
                                        dict.Add(dr.Item("symbol"), dr.Item("symbol"))
                                    End With
                                End If
                            Next
                            str_result = "'" & dt.AsEnumerable().Select(Function(r) r.Field(Of String)("symbol")).Aggregate(Function(current, [next]) current + "','" + [next]) & "'"
                        End If
                    End Using
                    sbDebug.Append(_biz.SQL_Log(sNowDB, _biz.strDB_REFERENCE_NAME, strSQL))
                    sbDebug.AppendLine()

                    '//เก็บข้อมูลหุ้นที่ตรงกับ Condition และ ยังไม่เคยซ้ำกัน
                    RemoveNonDuplicateKeys(dictItems, dict)
                End If

                'pattern_of_day
                '@7 ราคาลดลงติดต่อกัน ?วัน ?%
                If str_result <> "" Then
                    ' Pattern 106 rows count only when value is above 10, and that value is stored
                    ' as percent_price_down on the matching item.
                    sb.Length = 0
                    sb.Append("SELECT tdp.share as symbol, tdp.value ")
                    sb.Append("FROM tbl_trans_daily_pattern tdp ")
                    sb.Append("WHERE tdp.share in(" & str_result & ") and tdp.pattern_id = 106 and tdp.symboltypeid = 1 and value > 10 ")
                    sb.Append("group by tdp.share ")
                    sb.Append("order by tdp.share asc")

                    strSQL = sb.ToString().Trim
                    str_result = ""
                    sNowDB = ""
                    sNowDB = Now.ToString("yyyy-MM-dd HH:mm:ss.fff", oGlobalCulture)
                    Using dt As DataTable = conref.ExecuteToDataTable(_biz.strDB_REFERENCE_NAME, strSQL)
                        If dt IsNot Nothing AndAlso dt.Rows.Count > 0 Then
                            For Each dr As DataRow In dt.Rows
                                If dictItems.ContainsKey(dr.Item("symbol")) Then
                                    With dictItems(dr.Item("symbol"))
                                        If Not IsDBNull(dr.Item("value")) Then .percent_price_down = Math.Round(dr.Item("value"), 3)

                                        dict.Add(dr.Item("symbol"), dr.Item("symbol"))
                                    End With
                                End If
                            Next

                            str_result = "'" & dt.AsEnumerable().Select(Function(r) r.Field(Of String)("symbol")).Aggregate(Function(current, [next]) current + "','" + [next]) & "'"

                        End If
                    End Using
                    sbDebug.Append(_biz.SQL_Log(sNowDB, _biz.strDB_REFERENCE_NAME, strSQL))
                    sbDebug.AppendLine()

                    '//เก็บข้อมูลหุ้นที่ตรงกับ Condition และ ยังไม่เคยซ้ำกัน
                    RemoveNonDuplicateKeys(dictItems, dict)
                End If

                'pattern_of_day
                '@7 Net buy สูงสุดอย่างผิดปกติ ซื้อแต่ไม่ขาย
                If str_result <> "" Then
                    ' Pattern 177 rows count only when value is above 50, and that value is stored
                    ' as percent_net_buy. This is the last stage that narrows the list.
                    sb.Length = 0
                    sb.Append("SELECT tdp.share as symbol, tdp.value ")
                    sb.Append("FROM tbl_trans_daily_pattern tdp ")
                    sb.Append("WHERE tdp.share in(" & str_result & ") and tdp.pattern_id = 177 and tdp.symboltypeid = 1 and value > 50 ")
                    sb.Append("group by tdp.share ")
                    sb.Append("order by tdp.share asc")

                    strSQL = sb.ToString().Trim
                    str_result = ""
                    sNowDB = ""
                    sNowDB = Now.ToString("yyyy-MM-dd HH:mm:ss.fff", oGlobalCulture)
                    Using dt As DataTable = conref.ExecuteToDataTable(_biz.strDB_REFERENCE_NAME, strSQL)
                        If dt IsNot Nothing AndAlso dt.Rows.Count > 0 Then
                            For Each dr As DataRow In dt.Rows
                                If dictItems.ContainsKey(dr.Item("symbol")) Then
                                    With dictItems(dr.Item("symbol"))
                                        If Not IsDBNull(dr.Item("value")) Then .percent_net_buy = Math.Round(dr.Item("value"), 3)

                                        dict.Add(dr.Item("symbol"), dr.Item("symbol"))
                                    End With
                                End If
                            Next

                            str_result = "'" & dt.AsEnumerable().Select(Function(r) r.Field(Of String)("symbol")).Aggregate(Function(current, [next]) current + "','" + [next]) & "'"

                        End If
                    End Using
                    sbDebug.Append(_biz.SQL_Log(sNowDB, _biz.strDB_REFERENCE_NAME, strSQL))
                    sbDebug.AppendLine()

                    '//เก็บข้อมูลหุ้นที่ตรงกับ Condition และ ยังไม่เคยซ้ำกัน
                    RemoveNonDuplicateKeys(dictItems, dict)
                End If

                ' The favourite lookup only flags entries. It neither narrows str_result nor
                ' removes anything from dictItems.
                If str_result <> "" Then
                    ' The user id is escaped with MySqlHelper.EscapeString, and Nothing is treated
                    ' as an empty string. In that case only rows with an empty user_id can match.
                    sb.Length = 0
                    sb.Append("SELECT symbol ")
                    sb.Append("FROM norlania_user_favorite_symbol ")
                    sb.Append("where user_id='" & MySql.Data.MySqlClient.MySqlHelper.EscapeString(If(strUserID, "")) & "' and symbol in(" & str_result & ") ")
                    strSQL = sb.ToString().Trim

                    sNowDB = ""
                    sNowDB = Now.ToString("yyyy-MM-dd HH:mm:ss.fff", oGlobalCulture)
                    ' This query runs on the HTML5 database through conhtml5, separate from the
                    ' price, reference and technical connectors used earlier.
                    Using dt As DataTable = conhtml5.ExecuteToDataTable(_biz.strDB_HTML5_NAME, strSQL)
                        If dt IsNot Nothing AndAlso dt.Rows.Count > 0 Then
                            For Each dr As DataRow In dt.Rows
                                If dictItems.ContainsKey(dr.Item("symbol")) Then
                                    With dictItems(dr.Item("symbol"))
                                        .favorite = True
                                    End With
                                End If
                            Next
                        End If
                    End Using
                    sbDebug.Append(_biz.SQL_Log(sNowDB, _biz.strDB_HTML5_NAME, strSQL))
                    sbDebug.AppendLine()
                End If

                ' Everything left in dictItems is returned, so which shares appear depends on the
                ' RemoveNonDuplicateKeys calls above.
                newscan_item.symbols.AddRange(dictItems.Values.ToList)


            Catch ex As Exception
                ' The exception is logged with the method signature and message and is not
                ' rethrown, so the caller always gets a normal return.
                _biz.DetectErrorMsg(ex, System.Reflection.MethodBase.GetCurrentMethod().ToString & " : " & ex.Message)
            End Try

            sDebugTimeEnd = Now.ToString("yyyy-MM-dd HH:mm:ss.fff", oGlobalCulture)
            ' Both timestamps were stored as formatted strings, so CDate parses them back before
            ' subtracting. For example, a start at 10:00:12.250 and an end at 10:00:13.100 give
            ' 850 ms.
            Dim diff As Double = (CDate(sDebugTimeEnd) - CDate(sDebugTimeStart)).TotalMilliseconds
            sbDebug.Append("FullMethodDurations: " & diff & "ms")
            sbDebug.AppendLine()

            ' Runs on both the success and the failure path and passes the duration separately
            ' from the collected SQL log text.
            _biz.WriteDebugLog(sbDebug.ToString.Trim, diff)
            ' After a failure or an empty stage the item holds no symbols, because nothing is
            ' added before the final AddRange.
            Return newscan_item
        End Function

    End Class
End Namespace
