' Helper routines for RequestCommand: one trims a dictionary to the keys found in a second one,
' and two return the latest data date from two MySQL databases as a "yyyy-MM-dd" string. Both date
' functions follow the same path: read the ASP.NET cache, query the database on a miss, store the
' result for one hour, and fall back to today's date. The constructor stores the BizDLL that
' supplies the database names.
Imports Microsoft.VisualBasic
Imports System.Web
Imports _Mobile
Imports System.Data
Imports System.Collections.Generic

Namespace TotalScan_norlaNia
Partial Public Class RequestCommand


    ''' <summary>
    ''' Keeps only the dict1 entries whose keys also exist in dict2; for example, dict1 {a,b,c} and
    ''' dict2 {a,c} leaves dict1 as {a,c}.
    ''' </summary>
    Public Sub RemoveNonDuplicateKeys(Of TKey, TValue)(ByRef dict1 As Dictionary(Of TKey, TValue), ByRef dict2 As Dictionary(Of TKey, String))
        ' Trimming only happens when the counts differ; dict2 is cleared either way, so the next
        ' stage starts with an empty key list.
        If dict1.Count <> dict2.Count Then
            ' Keys are gathered first because removing from dict1 while enumerating its Keys would
            ' throw.
            Dim keys = New List(Of TKey)()
            For Each key In dict1.Keys
                If Not dict2.ContainsKey(key) Then
                    keys.Add(key)
                End If
            Next

            For Each key In keys
                dict1.Remove(key)
            Next
        End If
        dict2.Clear()
    End Sub

    Public Function GetMaxTimstampTechnical(ByVal contech As OnlineAsset.Libraries.Database.MySQLConnector) As String
        ' The key is the lowercased method signature plus a suffix, so each date function gets its
        ' own cache entry.
        Dim key As String = System.Reflection.MethodBase.GetCurrentMethod().ToString().Trim().ToLower() & "_max_time_technical"

        ' 3600 seconds, used as an absolute expiry with no sliding renewal.
        Dim cacheTime As Double = 1 * 60 * 60

        ''find Cache
        Dim val As String = ""
        Dim strSQL As String = ""

        ''get Cached
        val = HttpContext.Current.Cache(key)

        ' A cache miss returns Nothing, so it is turned into "" to let one blank check cover both
        ' a miss and a blank value.
        If val Is Nothing Then
            val = ""
        End If
        val = val.Trim()

        If val = "" Then
            strSQL = "SELECT Max(timestamp) as timestamp from daily_indicator where symbol = 'SET' and symboltypeid = 3"

            Using dt As DataTable = contech.ExecuteToDataTable(_biz.strDB_TECHNICAL_NAME, strSQL)
                If dt IsNot Nothing Then
                    If dt.Rows.Count > 0 AndAlso Not IsDBNull(dt.Rows(0)("timestamp")) Then
                        val = CDate(dt.Rows(0)("timestamp").ToString()).ToString("yyyy-MM-dd", oGlobalCulture)
                    End If
                End If
            End Using
            HttpContext.Current.Cache.Insert(key, val, Nothing, DateTime.Now.AddSeconds(cacheTime), TimeSpan.Zero)
        End If

        ''default value
        If val = "" Then
            ' With no row or a NULL maximum, the current date is returned instead.
            val = Now.ToString("yyyy-MM-dd", oGlobalCulture)
        End If

        Return val
    End Function

    Public Function GetMaxTimstampPSIM(ByVal conpsim As OnlineAsset.Libraries.Database.MySQLConnector) As String
        Dim key As String = System.Reflection.MethodBase.GetCurrentMethod().ToString().Trim().ToLower() & "_max_time_psim"

        Dim cacheTime As Double = 1 * 60 * 60

        ''find Cache
        Dim val As String = ""
        Dim strSQL As String = ""

        ''get Cached
        val = HttpContext.Current.Cache(key)

        If val Is Nothing Then
            val = ""
        End If
        val = val.Trim()

        If val = "" Then
            ' Only rows from the last month count, so an older table yields NULL and the today
            ' fallback applies.
            strSQL = "select max(date) as timestamp from d_stat where date>date_add(now(),interval - 1 month)"

            Using dt As DataTable = conpsim.ExecuteToDataTable(_biz.strDB_PSIMS_NAME, strSQL)
                If dt IsNot Nothing Then
                    If dt.Rows.Count > 0 AndAlso Not IsDBNull(dt.Rows(0)("timestamp")) Then
                        val = CDate(dt.Rows(0)("timestamp").ToString()).ToString("yyyy-MM-dd", oGlobalCulture)
                    End If
                End If
            End Using
            HttpContext.Current.Cache.Insert(key, val, Nothing, DateTime.Now.AddSeconds(cacheTime), TimeSpan.Zero)
        End If

        ''default value
        If val = "" Then
            val = Now.ToString("yyyy-MM-dd", oGlobalCulture)
        End If

        Return val
    End Function

    ''' <summary>
    ''' Both date functions read their database names from _biz, so it must be set here.
    ''' </summary>
    Sub New(biz As BizDLL)
        _biz = biz
    End Sub

End Class
End Namespace
