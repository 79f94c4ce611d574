' Builds the High Risk High Return scan by narrowing a start list of shares through a chain of
' queries: shares priced in the last 30 days, then live quote and limit filters, then a
' reference-table score, then a stored pattern, and finally a favorite flag for the user. Each
' stage turns its result rows into a quoted, comma-separated list in strWatchlist. The next stage
' runs only when that list is not empty. oSymbols holds one hrhr per surviving share. oTemp
' gathers the symbols matched by the reference queries and is passed with oSymbols to
' RemoveNonDuplicateKeys. Every query and the total duration are appended to a log written at the
' end.
Imports System.Data
Imports System.Data.SqlClient
Imports System.Web
Imports System.Web.Script.Serialization
Imports System.Security.Cryptography
Imports TorneRel.Libraries.EncryptCharacter
Imports System.Text
Imports System.Linq
Imports TorneRel.Libraries.Warrant
Imports System.Collections.Generic
Imports Newtonsoft.Json
Imports TorneRel.Libraries.Database
Imports MySql.Data.MySqlClient
Imports SolraDor
Imports PSIMS_norlaNia
Imports SCAN_norlaNia

Namespace TotalScan_norlaNia
Partial Public Class RequestCommand

#Region "High_Risk_High_Return"

	''' <summary>
	''' High Risk High Return
	''' </summary>
	Function High_Risk_High_Return(ByVal conprs As MySQLConnector, ByVal conref As MySQLConnector, ByVal conhtml5 As MySQLConnector, ByVal strUserID As String) As newtotalscan_item
		Dim resp As New newtotalscan_item

		Dim strWatchlist As String = ""
		Dim strSQL As String = ""
		Dim oSB As New StringBuilder

		Dim oHRHR As New hrhr

		Dim oSymbols As Dictionary(Of String, hrhr) = Nothing
		Dim oTemp As Dictionary(Of String, String) = Nothing

		Dim strDate As String = ""
		Dim strDateStart As String = ""

		Dim oSB_Log As New StringBuilder
		Dim duration As Double

		' The start time is taken before any query so that the logged duration covers the whole
		' method, including failed runs.
		strDateStart = Now.ToString("yyyy-MM-dd HH:mm:ss.fff", oGlobalCulture)

		oSB_Log.Append("Method: " & System.Reflection.MethodBase.GetCurrentMethod().Name)
		oSB_Log.AppendLine()
		oSB_Log.Append("Screen: " & "Total Scan")
		oSB_Log.AppendLine()

		Try
			' The returned list is placed verbatim inside the IN (...) clause, so it must already
			' be in SQL list form.
			strWatchlist = _biz.GetStartSymbolFromSU_ExDW(conprs)
			resp.scan_id = criteria.high_risk_high_return
			oSymbols = New Dictionary(Of String, hrhr)
			oTemp = New Dictionary(Of String, String)

			' table daily_price
			oSB.Length = 0
			oSB.Append("select dp.share,max(dp.timestamp)as timestamp ")
			oSB.Append("FROM daily_price as dp ")
			' Keeps only shares with a daily_price row of symbol type 0 newer than 30 days ago.
			' The selected max timestamp is never read; only the share column feeds the next
			' stage.
			oSB.Append("WHERE dp.share in(" & strWatchlist & ") and dp.timestamp>'" & Now.AddDays(-30).ToString("yyyy-MM-dd", oGlobalCulture) & "' and dp.symboltypeid=0 group by dp.share")
			strSQL = oSB.ToString().Trim()
			' Cleared here so that an empty or null result leaves it empty and every later stage
			' is skipped.
			strWatchlist = ""
			strDate = "" ' reset to empty string
			' record start time
			strDate = Now.ToString("yyyy-MM-dd HH:mm:ss.fff", oGlobalCulture)
			Using oDT As DataTable = conprs.ExecuteToDataTable(_biz.strDB_PRS_NAME, strSQL)
				If oDT IsNot Nothing Then
					If oDT.Rows.Count > 0 Then
						' Aggregate has no seed and would throw on an empty sequence, which the
						' Rows.Count check prevents. For example, rows A, B, C give 'A','B','C'.
						strWatchlist = "'" & oDT.AsEnumerable().Select(Of String)(Function(r) r.Item("share").ToString().Trim()).Aggregate(Function(current, [next]) current + "','" + [next]) & "'"
					End If
				End If
			End Using
			'Record ThisSQL into Log
			oSB_Log.Append(_biz.SQL_Log(strDate, _biz.strDB_PRS_NAME, strSQL))
			oSB_Log.AppendLine()

			If strWatchlist <> "" Then
				oSB.Length = 0
				oSB.Append("SELECT s.share as symbol, s.ceiling, s.floor, s.ipoprice as ipo, l.excprice as last, l.priorcloseprice as prev, l.chg, l.percentchange as pchg, l.accvalue, l.avgval5, round((l.accbuyvol/l.accvolume*100),3) as p_buyvol ")
				oSB.Append("FROM SU s, LE l ")
				' A share must trade above its five-day average value, that average must exceed
				' 10000, and its percent change must be positive. It must also not be delisted,
				' must have an empty npg, and must have a buy-volume share above 45. For example,
				' accbuyvol 600 over accvolume 1000 gives p_buyvol 60.000, which passes. The
				' HAVING filters on that computed alias.
				oSB.Append("WHERE l.accvalue > l.avgval5 and l.avgval5 > 10000 and l.percentchange > 0 and s.delist <> 'D' and s.npg = '' and s.share = l.share and s.secnum = l.secnum and s.share in(" & strWatchlist & ") having p_buyvol > 45 ")
				oSB.Append("order by s.share asc")
				strSQL = oSB.ToString().Trim()
				strDate = "" ' reset to empty string
				' record start time
				strDate = Now.ToString("yyyy-MM-dd HH:mm:ss.fff", oGlobalCulture)
				Using oDT As DataTable = conprs.ExecuteToDataTable(_biz.strDB_PRS_NAME, strSQL)
					If oDT IsNot Nothing Then
						If oDT.Rows.Count > 0 Then
							For Each oDR As DataRow In oDT.Rows
								oHRHR = New hrhr
								With oHRHR
									If (Not IsDBNull(oDR.Item("symbol"))) Then .symbol = oDR.Item("symbol").ToString().Trim()
									If (Not IsDBNull(oDR.Item("ceiling"))) Then .ceiling = Math.Round(oDR.Item("ceiling"), 3)
									If (Not IsDBNull(oDR.Item("floor"))) Then .floor = Math.Round(oDR.Item("floor"), 3)
									If (Not IsDBNull(oDR.Item("ipo"))) Then .ipo = Math.Round(oDR.Item("ipo"), 3)
									If (Not IsDBNull(oDR.Item("last"))) Then .last = Math.Round(oDR.Item("last"), 3)
									If (Not IsDBNull(oDR.Item("prev"))) Then .prev = Math.Round(oDR.Item("prev"), 3)
									If (Not IsDBNull(oDR.Item("chg"))) Then .chg = oDR.Item("chg").ToString().Trim()
									If (Not IsDBNull(oDR.Item("pchg"))) Then .pchg = oDR.Item("pchg").ToString().Trim()

									'compute change
									If .last <> 0 Then
										' When last is nonzero, the change is recomputed against
										' prev, or against ipo when prev is zero. For example,
										' last 10.5 and prev 10 give chg 0.5 and pchg 5. If prev
										' and ipo are both zero, the database values of chg and
										' pchg are kept.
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
										' A zero last price means no comparison is possible, so
										' both change fields are forced to zero.
										.chg = 0
										.pchg = 0
									End If
									' Rounding is applied after whichever path set the values, so
									' database and computed figures share three decimals.
									.chg = Math.Round(.chg, 3)
									.pchg = Math.Round(.pchg, 3)

									If (Not IsDBNull(oDR.Item("accvalue"))) Then .accvalue = Math.Round(oDR.Item("accvalue"), 3)
									If (Not IsDBNull(oDR.Item("avgval5"))) Then .avgval5 = Math.Round(oDR.Item("avgval5"), 3)
									If (Not IsDBNull(oDR.Item("p_buyvol"))) Then .p_buyvol = Math.Round(oDR.Item("p_buyvol"), 3)
									' A repeated symbol would make Add throw. Control then goes to
									' the Catch, and resp is returned without any symbols.
									oSymbols.Add(.symbol, oHRHR)
								End With
							Next
							' The list is rebuilt from the symbols that passed the quote filters,
							' so the reference queries only see those shares.
							strWatchlist = "'" & oDT.AsEnumerable().Select(Of String)(Function(r) r.Item("symbol").ToString().Trim()).Aggregate(Function(current, [next]) current + "','" + [next]) & "'"
						End If
					End If
					'Record ThisSQL into Log
					oSB_Log.Append(_biz.SQL_Log(strDate, _biz.strDB_PRS_NAME, strSQL))
					oSB_Log.AppendLine()
				End Using
			End If

			If strWatchlist <> "" Then
				oSB.Length = 0
				oSB.Append("SELECT fgs.symbol, fgs.compare_value ")
				oSB.Append("FROM f_score_g_score_detail fgs ")
				' Only rows with type_id 3 and a positive compare_value qualify. Grouping by
				' symbol yields one row per symbol.
				oSB.Append("WHERE fgs.symbol in(" & strWatchlist & ") and fgs.type_id = 3 and fgs.compare_value > 0 ")
				oSB.Append("group by fgs.symbol ")
				oSB.Append("order by fgs.symbol asc")
				strSQL = oSB.ToString().Trim()
				' Reset so that the pattern stage runs only when this query returns rows.
				strWatchlist = ""
				strDate = "" ' reset to empty string
				' record start time
				strDate = Now.ToString("yyyy-MM-dd HH:mm:ss.fff", oGlobalCulture)
				Using oDT_Reference As DataTable = conref.ExecuteToDataTable(_biz.strDB_REFERENCE_NAME, strSQL)
					If oDT_Reference IsNot Nothing Then
						If oDT_Reference.Rows.Count > 0 Then
							For Each oDR_Reference As DataRow In oDT_Reference.Rows
								If oSymbols.ContainsKey(oDR_Reference("symbol")) Then
									With oSymbols(oDR_Reference("symbol"))
										' The reference compare_value is stored on the matching
										' hrhr as cfo_4_quarter.
										If (Not IsDBNull(oDR_Reference.Item("compare_value"))) Then .cfo_4_quarter = Math.Round(oDR_Reference.Item("compare_value"), 3)
										oTemp.Add(oDR_Reference("symbol"), oDR_Reference("symbol"))
									End With
								End If
							Next
							' The list for the pattern stage comes from the reference rows, which
							' the IN clause limits to the previous list.
							strWatchlist = "'" & oDT_Reference.AsEnumerable().Select(Of String)(Function(r) r.Item("symbol").ToString().Trim()).Aggregate(Function(current, [next]) current + "','" + [next]) & "'"
						End If
					End If
				End Using
				'Record ThisSQL into Log
				oSB_Log.Append(_biz.SQL_Log(strDate, _biz.strDB_REFERENCE_NAME, strSQL))
				oSB_Log.AppendLine()

				'Remove NonDuplicateKeys
				Call RemoveNonDuplicateKeys(Of String, hrhr)(oSymbols, oTemp)
			End If

			If strWatchlist <> "" Then
				oSB.Length = 0
				oSB.Append("SELECT tdp.share as symbol ")
				oSB.Append("FROM tbl_trans_daily_pattern tdp ")
				' Only shares with pattern_id 26 and symbol type 1 in tbl_trans_daily_pattern
				' qualify.
				oSB.Append("WHERE tdp.share in(" & strWatchlist & ") and tdp.pattern_id = 26 and tdp.symboltypeid = 1 ")
				oSB.Append("group by tdp.share ")
				oSB.Append("order by tdp.share asc")
				strSQL = oSB.ToString().Trim()
				strWatchlist = ""
				strDate = "" ' reset to empty string
				' record start time
				strDate = Now.ToString("yyyy-MM-dd HH:mm:ss.fff", oGlobalCulture)
				Using oDT_Reference As DataTable = conref.ExecuteToDataTable(_biz.strDB_REFERENCE_NAME, strSQL)
					If oDT_Reference IsNot Nothing Then
						If oDT_Reference.Rows.Count > 0 Then
							For Each oDR_Reference As DataRow In oDT_Reference.Rows
								If oSymbols.ContainsKey(oDR_Reference("symbol")) Then
									With oSymbols(oDR_Reference("symbol"))
										oTemp.Add(oDR_Reference("symbol"), oDR_Reference("symbol"))
									End With
								End If
							Next
							strWatchlist = "'" & oDT_Reference.AsEnumerable().Select(Of String)(Function(r) r.Item("symbol").ToString().Trim()).Aggregate(Function(current, [next]) current + "','" + [next]) & "'"
						End If
					End If
				End Using
				'Record ThisSQL into Log
				oSB_Log.Append(_biz.SQL_Log(strDate, _biz.strDB_REFERENCE_NAME, strSQL))
				oSB_Log.AppendLine()

				'Remove NonDuplicateKeys
				Call RemoveNonDuplicateKeys(Of String, hrhr)(oSymbols, oTemp)
			End If

			If strWatchlist <> "" Then
				oSB.Length = 0
				oSB.Append("SELECT symbol ")
				oSB.Append("FROM norlania_user_favorite_symbol ")
				' The user id is escaped, and a Nothing value becomes an empty string. This stage
				' only sets flags and removes no symbols.
				oSB.Append("where user_id='" & MySqlHelper.EscapeString(If(strUserID, "")) & "' and symbol in(" & strWatchlist & ") ")
				strSQL = oSB.ToString().Trim()
				strDate = "" ' reset to empty string
				' record start time
				strDate = Now.ToString("yyyy-MM-dd HH:mm:ss.fff", oGlobalCulture)
				Using oDT As DataTable = conhtml5.ExecuteToDataTable(_biz.strDB_HTML5_NAME, strSQL)
					If oDT IsNot Nothing Then
						If oDT.Rows.Count > 0 Then
							For Each oDR As DataRow In oDT.Rows
								If oSymbols.ContainsKey(oDR("symbol")) Then
									With oSymbols(oDR("symbol"))
										' The favorite flag is set only for symbols still present
										' in oSymbols; other rows are ignored.
										.favorite = True
									End With
								End If
							Next
						End If
					End If
				End Using
				'Record ThisSQL into Log
				oSB_Log.Append(_biz.SQL_Log(strDate, _biz.strDB_HTML5_NAME, strSQL))
				oSB_Log.AppendLine()
			End If

			' The remaining hrhr objects are copied into the response only when every stage
			' completed without an exception.
			resp.symbols.AddRange(oSymbols.Values.ToList())
		Catch ex As Exception
			' The error is reported and execution continues, so the duration log is still written
			' and resp is still returned.
			_biz.DetectErrorMsg(ex, System.Reflection.MethodBase.GetCurrentMethod.ToString() & " : " & ex.Message)
		End Try

		' Both times are formatted with the same pattern and parsed back with CDate, giving a
		' millisecond difference.
		duration = (CDate(Now.ToString("yyyy-MM-dd HH:mm:ss.fff", oGlobalCulture)) - CDate(strDateStart)).TotalMilliseconds
		oSB_Log.Append("FullMethodDurations: " & duration & "ms")
		oSB_Log.AppendLine()
		' The full log, including every query and the duration, is written once per call.
		_biz.WriteDebugLog(oSB_Log.ToString().Trim(), duration)

		Return resp
	End Function

#End Region

End Class
End Namespace
