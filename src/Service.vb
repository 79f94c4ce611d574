Imports System.Web
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.ComponentModel

Imports System.Collections.Generic
Imports System.Reflection
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.Script.Serialization

Imports System.Web.Script.Services


Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

Imports MongoDB.Bson
Imports MongoDB.Driver

Imports TorneRel.Libraries.Database

<System.Web.Services.WebService(Namespace:="http://10.88.40.3/webservices/")> _
<System.Web.Services.WebServiceBinding(ConformsTo:=WsiProfiles.BasicProfile1_1)> _
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
<ScriptService()> _
Public Class Service
    Inherits System.Web.Services.WebService

    ''' <summary>
    ''' The one business-layer object that every command in this class goes through. Each call
    ''' writes request fields such as strRequestCmd onto it, and its methods read them back. Flags
    ''' such as bSessionTradeExpired come back through it to Html5ReturnValue.
    ''' </summary>
    Private _biz As BizDLL = Nothing


    ''' <summary>
    ''' Gives the business layer a reference to this service instance. Neither web method checks
    ''' _biz for Nothing before using it, so this construction is what lets them run at all.
    ''' </summary>
    Public Sub New()
        _biz = New BizDLL(Me)
    End Sub

    ''' <summary>
    ''' Makes a value fit inside a single-quoted MySQL string literal by doubling each backslash and
    ''' each single quote; Nothing becomes an empty string. Example: a\b'c becomes a\\b''c.
    ''' Backslashes are doubled because MySQL treats them as escape characters inside quoted strings
    ''' by default.
    ''' </summary>
    Private Shared Function EscapeSqlValue(ByVal value As String) As String
        If value Is Nothing Then Return ""
        Return value.Replace("\", "\\").Replace("'", "''")
    End Function

    ''' <summary>
    ''' Entry point for HTML5 clients. A short list of commands goes straight to ReturnValue with no
    ''' session check. Every other command first needs a tbl_trans_authentication row matching the
    ''' caller's user id and web session id. Failures come back as ordinary return text, either
    ''' "[Html5 Return Value] " plus a message or "ERROR_AUTHENTICATION_EXPIRED", never as SOAP
    ''' faults, so clients must inspect the string.
    ''' </summary>
    <WebMethod(EnableSession:=True)> _
    Public Function Html5ReturnValue(ByVal strUserId As String, ByVal strSessionWebId As String, ByVal strKeyAuth As String, ByVal strCmd As String, ByVal strParam As String) As String
        ' strRes stays empty unless a branch below assigns it, so a path that sets nothing returns
        ' an empty string rather than Nothing.
        Dim strRes As String = ""
        ' bCheck marks commands exempt from the session lookup, and bHasSessionTrade records
        ' whether the lookup found a usable row. Both start False, so a call counts as
        ' unauthenticated until one of them is set.
        Dim bCheck As Boolean = False
        Dim bHasSessionTrade As Boolean = False
        ' Trimming and lowercasing here means the SQL lookup and the HTML010 field both see the
        ' same normalized id. These two lines run before the Try. A Nothing user id or session id
        ' therefore raises NullReferenceException to the caller instead of becoming the error
        ' string.
        strUserId = strUserId.Trim().ToLower()
        strSessionWebId = strSessionWebId.Trim()
        Try
            ' Copies the raw request onto the business layer before any branching, so logging and
            ' business methods can see the caller's id, key, command and parameter. ReturnValue
            ' later writes the key, command and parameter again, with HTML010's extended parameter
            ' if it was changed.
            _biz.strRequestUserid = strUserId
            _biz.strRequestKeyAuth = strKeyAuth
            _biz.strRequestCmd = strCmd
            _biz.strRequestParam = strParam

            ' Fills in the protocol prefix when it is unset. In Visual Basic, comparing a String
            ' with Nothing behaves like comparing it with "", so either test alone catches both an
            ' unset and an empty value.
            If _biz.strProtocalHTTP = Nothing OrElse _biz.strProtocalHTTP = "" Then
                _biz.strProtocalHTTP = "http://"
            End If
            ' Replaces Nothing with "" before Trim. Without this, Trim would throw inside the Try
            ' and every call would turn into the error string.
            If _biz.strSupportBidOfferSet10Spread Is Nothing Then _biz.strSupportBidOfferSet10Spread = ""
            _biz.strSupportBidOfferSet10Spread = _biz.strSupportBidOfferSet10Spread.Trim()

            ' Only "Y" in any case, after trimming, turns the spread flag on. Nothing in this
            ' class ever sets bSupportBidOfferSet10Spread back to False.
            If _biz.strSupportBidOfferSet10Spread <> "" Then
                If _biz.strSupportBidOfferSet10Spread.Trim().ToUpper() = "Y" Then
                    _biz.bSupportBidOfferSet10Spread = True
                End If
            End If

            ' These commands skip the session lookup and go straight to ReturnValue, so they work
            ' before any web session exists. Their result is returned as is and
            ' bSessionTradeExpired is not consulted. Adding a command to this list removes its
            ' session requirement.
            If strCmd = "HTML014" Or strCmd = "HTML019" Or strCmd = "HTML020" Or strCmd = "HTML020NEW" Or strCmd = "HTML032" Or strCmd = "HTML020_BUY_SELL" Or strCmd = "HTML124" Or strCmd = "HTML_NEW_DESIGN_0037" Then
                bCheck = True
                strRes = ReturnValue(strKeyAuth, strCmd, strParam)
            End If

            If Not bCheck Then
                ' The lookup runs when the key equals KeyAuth (ignoring case and padding) or is
                ' any non-blank text. A blank key skips it unless KeyAuth is also blank, which
                ' leaves bHasSessionTrade False and produces the expiry message below. A Nothing
                ' key throws at Trim and is reported by the Catch.
                If strKeyAuth.Trim().ToLower() = _biz.KeyAuth.Trim().ToLower() OrElse strKeyAuth.Trim() <> "" Then
                    ' Both values go through EscapeSqlValue before being joined into the query
                    ' text. The user id was already lowercased above, so a stored id must match in
                    ' lowercase for a row to be found.
                    Dim strSql As String = "select session_web_id from tbl_trans_authentication where user_id='" & EscapeSqlValue(strUserId) & "' and session_web_id='" & EscapeSqlValue(strSessionWebId) & "';"
                    ' Credentials and host come from the business layer. The nested Using blocks
                    ' close the connection and dispose the DataTable even when the query throws;
                    ' the exception then reaches the Catch below.
                    Using mySQLDbConnector As New MySQLConnector(_biz.strUsername, _biz.strPassword, _biz.strDB_HTML5_IP)
                        Using dt As DataTable = mySQLDbConnector.ExecuteToDataTable(_biz.strDB_HTML5_NAME, strSql)
                            If Not dt Is Nothing Then
                                If dt.Rows.Count > 0 Then
                                    ' One row with a non-blank session_web_id is enough to pass,
                                    ' and duplicate rows change nothing. Rows whose column is
                                    ' blank or whitespace count as no session.
                                    For Each rowResult As DataRow In dt.Rows
                                        If rowResult("session_web_id").ToString().Trim() <> "" Then
                                            bHasSessionTrade = True
                                        End If
                                    Next
                                End If
                            End If
                        End Using
                    End Using
                End If
            End If


            ' Only commands that found a session reach ReturnValue here. Every other non-exempt
            ' command falls to the ElseIf and gets "ERROR_AUTHENTICATION_EXPIRED" without running
            ' the command at all.
            If Not bCheck AndAlso bHasSessionTrade Then
                ' HTML010 receives the verified user id as an extra trailing pipe-separated field,
                ' so ReturnValue sees one more field than the client sent. Example: Param "a|b"
                ' with user id "u1" becomes "a|b|u1".
                If strCmd = "HTML010" Then
                    strParam = strParam + "|" + strUserId
                End If

                strRes = ReturnValue(strKeyAuth, strCmd, strParam)
                ' ReturnValue clears bSessionTradeExpired before dispatching, so this flag
                ' reflects only what the business method just run reported. When it is set, the
                ' computed result is discarded and the expiry message is returned instead.
                If _biz.bSessionTradeExpired Then
                    strRes = "ERROR_AUTHENTICATION_EXPIRED"
                End If
            ElseIf Not bCheck Then
                strRes = "ERROR_AUTHENTICATION_EXPIRED"
            End If

        Catch ex As Exception
            ' Logs the exception through the business layer. The message is then returned to the
            ' client prefixed with "[Html5 Return Value] ", so failure is signalled only by the
            ' text.
            _biz.DetectErrorMsg(ex, MethodBase.GetCurrentMethod.ToString & " : " & ex.Message)
            strRes = "[Html5 Return Value] " & ex.Message
        End Try

        Return strRes
    End Function

    ''' <summary>
    ''' Main command dispatcher. Param is split on "|" into positional fields, Cmd picks the
    ''' business call, and the text result may be cached in the ASP.NET Context.Cache and may be
    ''' compressed. A "#" anywhere in Cmd requests compression, and a comma in Cmd makes the result
    ''' empty. Missing fields, unconvertible numbers or Booleans, and business exceptions all reach
    ''' the outer Catch and come back as "[Return Value] " plus the message.
    ''' </summary>
    <WebMethod(EnableSession:=True)> _
    Public Function ReturnValue(ByVal Key As String, ByVal Cmd As String, ByVal Param As String) As String

        ' Set again here because ReturnValue is a web method in its own right and can be called
        ' without Html5ReturnValue having filled these fields first.
        _biz.strRequestKeyAuth = Key
        _biz.strRequestCmd = Cmd
        _biz.strRequestParam = Param

        ' intAddSec starts at 0, and only a cache-enabled case that misses the cache sets it. Only
        ' a positive value makes the result get stored after dispatch.
        Dim strRes As String = ""
        Dim arrStr() As String
        Dim bSetCache As Boolean = False
        ' Cleared at the start of each call so that a True left by an earlier command cannot leak
        ' into Html5ReturnValue's expiry check for this one.
        _biz.bSessionTradeExpired = False

        ' The same defaults as in Html5ReturnValue, repeated because this method can also be
        ' invoked directly.
        If _biz.strProtocalHTTP = Nothing OrElse _biz.strProtocalHTTP = "" Then
            _biz.strProtocalHTTP = "http://"
        End If
        If _biz.strSupportBidOfferSet10Spread Is Nothing Then _biz.strSupportBidOfferSet10Spread = ""
        _biz.strSupportBidOfferSet10Spread = _biz.strSupportBidOfferSet10Spread.Trim()

        If _biz.strSupportBidOfferSet10Spread <> "" Then
            If _biz.strSupportBidOfferSet10Spread.Trim().ToUpper() = "Y" Then
                _biz.bSupportBidOfferSet10Spread = True
            End If
        End If

        'Get Supported Symbol Prefix
        _biz.SetSupportSymbolPrefix()

        ' SetSupportSymbolPrefix runs just before this Try, so an exception from it is not turned
        ' into the "[Return Value] " text. Everything from the request log onward is covered by
        ' the outer Catch.
        Try
            ' The request is logged before the key is checked, so rejected calls are recorded too.
            _biz.KeepLogWhoRequestSmartWSHWithOutBlock(Key, Cmd, Param, False)
            ' Any non-empty key passes. An empty or Nothing key passes only when KeyAuth is also
            ' empty, because Visual Basic treats Nothing as "" in this comparison. Any other
            ' caller gets the literal "Key Error", with no command run, no caching and no
            ' compression.
            If Key = _biz.KeyAuth OrElse Key <> "" Then

                ' Fields are positional: arrStr(0) is the first pipe-separated value. An empty or
                ' Nothing Param becomes a one-element array holding "", so every case can read
                ' arrStr(0). Reading a higher index the caller did not send throws
                ' IndexOutOfRangeException, which the outer Catch reports.
                If Not Param = "" Then
                    arrStr = Split(Param, "|")
                Else
                    ReDim arrStr(0)
                    arrStr(0) = ""
                End If
                ' tmpKey is both the value the Select Case matches and the Context.Cache key.
                ' Stripping "#" therefore lets compressed and uncompressed requests for the same
                ' command share one cached entry. Example: Cmd "011#" dispatches and caches as
                ' "011" and is compressed afterward.
                Dim tmpKey As String = Cmd
                Dim isCompress As Boolean = False

                ' Every "#" is removed, not just a trailing one. Compression is applied only at
                ' the very end, after caching, so the cache always holds uncompressed text.
                If Cmd.IndexOf("#") <> -1 Then
                    isCompress = True
                    tmpKey = Cmd.Replace("#", "")
                End If

                ' Number of seconds until the cached result expires; set only on a cache miss in
                ' cache-enabled cases. Example: 300 stores the result until five minutes after
                ' this request.
                Dim intAddSec As Integer = 0

                ' A command containing a comma matches no case and goes to the Else that returns
                ' "", compressed if "#" was also present.
                If InStr(tmpKey, ",", CompareMethod.Text) = 0 Then
                    ' Matching is case-insensitive and ignores padding, but tmpKey keeps the
                    ' caller's casing. "html039" and "HTML039" therefore dispatch the same way yet
                    ' use different cache keys. Cases that use Return directly, such as the early
                    ' exits in "007", bypass both caching and compression.
                    Select Case tmpKey.Trim.ToUpper
                        Case "100"
                            strRes = _biz.GetLastUpdated()
                        Case "101"   'User Permission
                            ' Fields 0 to 2 are required. Fields 3 and 4 default to "", field 5 to
                            ' a fixed TypeConcurrent member, and field 6 to False. Example: four
                            ' fields "u|p|x|y" take the arrStr.Length > 3 branch with an empty
                            ' field 4.
                            If arrStr.Length > 6 Then
                                ' CType converts field 5 to the TypeConcurrent enum and field 6 to
                                ' Boolean. Boolean conversion accepts "True"/"False" in any case
                                ' or numeric text. Text that does not convert throws and reaches
                                ' the client through the outer Catch.
                                strRes = _biz.GetUserPermission(arrStr(0), arrStr(1), arrStr(2), arrStr(3), arrStr(4), CType(arrStr(5), BizDLL.TypeConcurrent), CType(arrStr(6), Boolean))
                            ElseIf arrStr.Length > 5 Then
                                strRes = _biz.GetUserPermission(arrStr(0), arrStr(1), arrStr(2), arrStr(3), arrStr(4), CType(arrStr(5), BizDLL.TypeConcurrent), False)
                            ElseIf arrStr.Length > 4 Then
                                strRes = _biz.GetUserPermission(arrStr(0), arrStr(1), arrStr(2), arrStr(3), arrStr(4), BizDLL.TypeConcurrent.tordaNoSmartPortal, False)
                            ElseIf arrStr.Length > 3 Then
                                strRes = _biz.GetUserPermission(arrStr(0), arrStr(1), arrStr(2), arrStr(3), "", BizDLL.TypeConcurrent.tordaNoSmartPortal, False)
                            Else
                                strRes = _biz.GetUserPermission(arrStr(0), arrStr(1), arrStr(2), "", "", BizDLL.TypeConcurrent.tordaNoSmartPortal, False)
                            End If

                        ' Cache reads follow one pattern throughout. Any exception from
                        ' Context.Cache is swallowed and treated as a miss, and a Nothing or empty
                        ' cached value is also a miss. An empty result is therefore fetched again
                        ' on every request, even after it was stored.
                        Case "102"  'Index SET
                            Dim strDataCache As String = ""
                            ' Appending the first field makes this cache per value. Param "ABC" is
                            ' cached under "102ABC" for 10 seconds, separately from every other
                            ' value.
                            tmpKey &= arrStr(0)
                            Try
                                strDataCache = Context.Cache(tmpKey)
                            Catch ex As Exception

                            End Try
                            If strDataCache <> "" Then
                                strRes = strDataCache
                            Else
                                strRes = _biz.GetIndexValue(arrStr(0))
                                intAddSec = 10
                            End If

                        Case "106"  'Get Quick link
                            strRes = _biz.GetGraphCommandList()

                        Case "107"  'Get Quick Link Tab
                            strRes = _biz.GetQuickLinkTab(arrStr(0))

                        Case "108"  'Get Quick Menu By Quick Id
                            strRes = _biz.GetQuickMenuByQuickId(arrStr(0), arrStr(1))

                        Case "109"  'Authen
                            ' Only the text before the first "-" decides the branch. "88-123"
                            ' selects the subscribe variant, and "88" alone does too, because
                            ' Split returns the whole string when no "-" is present. The second
                            ' field is optional and defaults to "".
                            Dim arrCheckSubScribe() As String = arrStr(0).Split("-")
                            Dim checkCondition As String = arrCheckSubScribe(0)

                            If checkCondition = "88" Then
                                If arrStr.Length > 1 Then
                                    strRes = _biz.GetAuthorizationBySubscribe(arrStr(0), arrStr(1))
                                Else
                                    'กรณี Key
                                    strRes = _biz.GetAuthorizationBySubscribe(arrStr(0), "")
                                End If
                            Else
                                If arrStr.Length > 1 Then
                                    strRes = _biz.GetAuthorization(arrStr(0), arrStr(1))
                                Else
                                    'กรณี Key
                                    strRes = _biz.GetAuthorization(arrStr(0), "")
                                End If
                            End If

                        ' The cache key is just "113" whatever Param holds, so for 60 seconds
                        ' after a miss every caller receives the same stored list.
                        Case "113"  'List Broad Tfex
                            Dim strDataCache As String = ""
                            Try
                                strDataCache = Context.Cache(tmpKey)
                            Catch ex As Exception

                            End Try
                            If strDataCache <> "" Then
                                strRes = strDataCache
                            Else
                                strRes = _biz.GetListIndexBroadTFEX()
                                intAddSec = 60
                            End If


                        Case "121"
                            strRes = _biz.GetQueryMeaning()

                        Case "122"  'Index/Listed
                            strRes = _biz.GetListedIR(arrStr(0))

                        Case "123"  'Parameter Permission
                            strRes = _biz.GetParamPermission(arrStr(0), arrStr(1))

                        Case "200"  'Date
                            strRes = _biz.GetCurrentDate()

                        Case "201"  'Datetime
                            strRes = _biz.GetCurrentDateTime()

                        Case "203"  'GetApplicationData
                            strRes = _biz.GetApplicationData(arrStr(0))

                        ' Writes and then reads back, so the response shows what
                        ' GetApplicationData now returns for that name rather than echoing the
                        ' input.
                        Case "204"  'SetApplicationData
                            _biz.SetApplicationData(arrStr(0), arrStr(1))
                            strRes = _biz.GetApplicationData(arrStr(0))

                        Case "205"  'GetContextCacheData
                            strRes = _biz.GetContextCacheData(arrStr(0))

                        ' The same write-then-read pattern, applied to the context cache data held
                        ' by the business layer.
                        Case "206"  'SetContextCacheData
                            _biz.SetContextCacheData(arrStr(0), arrStr(1))
                            strRes = _biz.GetContextCacheData(arrStr(0))

                        ' "301" has no body, so it returns "" and nothing is cached.
                        Case "301"

                        Case "302"  'Encode SQL Command
                            strRes = _biz.EncodeSQL(arrStr(0))

                        Case "303"  'Decode SQL Command
                            strRes = _biz.DecodeSQL(arrStr(0))

                        Case "500"  'NormalizeFormatDate
                            strRes = _biz.NormalizeFormatDate(arrStr(0))

                        Case "501"  'CheckTwentyNineFeb
                            strRes = _biz.CheckTwentyNineFeb(arrStr(0))

                        Case "502"  'GetComID
                            strRes = _biz.GetComID(arrStr(0))

                        ' Initial data is cached under "000" alone for 15 seconds. Within that
                        ' window every caller gets the same result whatever fields they pass. The
                        ' whole field array reaches the business layer only on a miss.
                        Case "000"  'GetInitialData
                            Dim strDataCache As String = ""
                            Try
                                strDataCache = Context.Cache(tmpKey)
                            Catch ex As Exception

                            End Try
                            If strDataCache <> "" Then
                                strRes = strDataCache
                            Else
                                strRes = _biz.GetInitialData(arrStr)
                                intAddSec = 15
                            End If

                        Case "001"
                            strRes = _biz.GetUserNewsSource(arrStr(0))
                        Case "002"
                            strRes = _biz.GetNewsOptions()

                        ' Fields 0 to 13 are required. Page size defaults to 50 and comes from
                        ' field 14 when present. Rank type comes from field 15. Page count
                        ' defaults to 3 and comes from field 16. Non-integer text at 14 or 16
                        ' throws on CType.
                        Case "003"
                            Dim intpagenation As Integer = 50
                            If arrStr.Length - 1 >= 14 Then
                                intpagenation = CType(arrStr(14), Integer)
                            End If

                            Dim strRankType As String = ""
                            If (arrStr.Length - 1) >= 15 Then
                                intpagenation = CType(arrStr(14), Integer)
                                strRankType = arrStr(15)
                            End If

                            Dim intPage As Integer = 3
                            If arrStr.Length - 1 >= 16 Then
                                intPage = CType(arrStr(16), Integer)
                            End If
                            ' The False argument is what separates this call from "003COMMA",
                            ' which uses the same field layout but passes True.
                            strRes = _biz.GetNewsSQL(arrStr(0), arrStr(1), arrStr(2), arrStr(3), arrStr(4), arrStr(5), arrStr(6), arrStr(7), arrStr(8), arrStr(9), arrStr(10), arrStr(11), arrStr(12), arrStr(13), intpagenation, strRankType, False, Key, intPage)

                        ' Uses the same layout as "003", except the default page count depends on
                        ' CustomerID: "0" gives 3 and anything else gives 12. Field 16 still
                        ' overrides either. Example: CustomerID "7" with only 16 fields sent gives
                        ' 12.
                        Case "003COMMA"
                            Dim intpagenation As Integer = 50
                            If arrStr.Length - 1 >= 14 Then
                                intpagenation = CType(arrStr(14), Integer)
                            End If

                            Dim strRankType As String = ""
                            If (arrStr.Length - 1) >= 15 Then
                                strRankType = arrStr(15)
                            End If

                            Dim intPage As Integer = 3
                            If _biz.CustomerID = "0" Then
                                intPage = 3
                            Else
                                intPage = 12
                            End If
                            If arrStr.Length - 1 >= 16 Then
                                intPage = CType(arrStr(16), Integer)
                            End If
                            strRes = _biz.GetNewsSQL(arrStr(0), arrStr(1), arrStr(2), arrStr(3), arrStr(4), arrStr(5), arrStr(6), arrStr(7), arrStr(8), arrStr(9), arrStr(10), arrStr(11), arrStr(12), arrStr(13), intpagenation, strRankType, True, Key, intPage)

                        Case "004"
                            strRes = _biz.GetPriceSET(arrStr(0))

                        ' Opens connections to the hosts named by strDB_PRS_IP and strDB_PSIMS_IP
                        ' for this call only and hands them to the business method. The nested
                        ' Using blocks dispose both even if GetBidOfferSET throws. Field 1 is an
                        ' optional Boolean that defaults to False.
                        Case "005"

                            Using mySQLSettrade As New TorneRel.Libraries.Database.MySQL(_biz.strUsername, _biz.strPassword, _biz.strDB_PRS_IP)
                                Using mySQLConnectorPSIMS As New TorneRel.Libraries.Database.MySQL(_biz.strUsername, _biz.strPassword, _biz.strDB_PSIMS_IP)

                                    If arrStr.Length >= 2 Then
                                        strRes = _biz.GetBidOfferSET(arrStr(0), mySQLSettrade, mySQLConnectorPSIMS, CType(arrStr(1), Boolean))
                                    Else
                                        strRes = _biz.GetBidOfferSET(arrStr(0), mySQLSettrade, mySQLConnectorPSIMS, False)
                                    End If
                                End Using
                            End Using

                        ' The connection belongs to this case, not to GetSETData. It is created
                        ' per request and closed by Using when the call returns.
                        Case "006"
                            Using mySQLConnector As New TorneRel.Libraries.Database.MySQL(_biz.strUsername, _biz.strPassword, _biz.strDB_PRS_IP)


                                strRes = _biz.GetSETData(mySQLConnector)

                            End Using

                        Case "007"

                            ' These early Returns leave before caching and compression. A "007#"
                            ' request with a blank or whitespace-only symbol therefore receives an
                            ' uncompressed "".
                            If arrStr(0).Trim() = "" Then
                                Return ""
                            End If
                            ' When streFinTradeRejectSymbolNameNull is "Y", the literal symbol
                            ' text NULL, in any case, is refused the same way.
                            If _biz.streFinTradeRejectSymbolNameNull = "Y" AndAlso arrStr(0).Trim().ToUpper() = "NULL" Then
                                Return ""
                            End If

                            ' Defaults for every optional field. Each one is overridden only when
                            ' the caller sends that position, so a short parameter list renders
                            ' with these values.
                            Dim strLine As String = ""
                            Dim strSubLine As String = ""
                            Dim strCategory As String = ""
                            Dim intpagenation As Integer = 0
                            Dim isShowGraph As Boolean = True
                            Dim isShowRecentSet_Recommand As Boolean = True
                            Dim isShowPriceSET As Boolean = True
                            Dim isShowAlbum As Boolean = True
                            Dim isShowCapital As Boolean = True
                            Dim isShowOptionGraph As Boolean = True
                            Dim isShowBidOffer As Boolean = True
                            Dim showReadMoreInMoreSymbols As Boolean = False
                            Dim isShowOBSET As Boolean = False
                            Dim intAmountSet As String = ""
                            Dim strFeatureCode As String = ""
                            Dim showLineAnimationResponsive As Boolean = True

                            Dim showSetMarketGraph As Boolean = False
                            Dim showFGraph As Boolean = False
                            Dim showMarketByPassTordano As Boolean = False

                            ' Fields 0 to 3 are read unconditionally further down, so they are
                            ' required. Fields 4 and 5 are optional and fill strLine and
                            ' strSubLine.
                            If arrStr.GetUpperBound(0) >= 4 Then
                                strLine = arrStr(4)
                                If arrStr.GetUpperBound(0) >= 5 Then strSubLine = arrStr(5)
                            End If

                            'Check Special Local
                            If arrStr.GetUpperBound(0) >= 6 Then
                                strCategory = arrStr(6)
                            End If


                            ' Field 7 must be integer text when it is sent, or CType throws.
                            If arrStr.GetUpperBound(0) >= 7 Then
                                intpagenation = CType(arrStr(7), Integer)
                            End If
                            ' The category must be numeric text; "abc" throws on conversion to
                            ' Double. Only values of 2 or more unlock the display flags in fields
                            ' 8 to 15 and, further down, the graph call itself. Once field 8
                            ' exists, fields 9 to 12 must exist too, or an
                            ' IndexOutOfRangeException follows.
                            If (strCategory <> "" AndAlso CType(strCategory, Double) >= 2) Then
                                If arrStr.GetUpperBound(0) >= 8 Then
                                    isShowGraph = CType(arrStr(8), Boolean)
                                    isShowRecentSet_Recommand = CType(arrStr(9), Boolean)
                                    isShowPriceSET = CType(arrStr(10), Boolean)
                                    isShowAlbum = CType(arrStr(11), Boolean)
                                    isShowCapital = CType(arrStr(12), Boolean)

                                    If arrStr.Length >= 14 Then
                                        isShowOptionGraph = CType(arrStr(13), Boolean)
                                    End If

                                    If arrStr.Length >= 15 Then
                                        isShowBidOffer = CType(arrStr(14), Boolean)
                                    End If

                                    ' The value of field 15 is ignored. Its mere presence, even as
                                    ' an empty string, turns showReadMoreInMoreSymbols on.
                                    If arrStr.Length >= 16 Then
                                        showReadMoreInMoreSymbols = True
                                    End If
                                End If

                            End If

                            ' With an empty category, or one below 2, this whole block is skipped
                            ' and "007" returns "". Example: category "1" returns "", while
                            ' category "2" reaches GetGraphNormalData_ImproveCache.
                            If strCategory <> "" AndAlso CType(strCategory, Double) >= 2 Then

                                ' From here on each position is optional, and an empty string
                                ' keeps the default. Fields 16, 20 and 21 act as presence flags:
                                ' any non-empty text means True.
                                If arrStr.Length >= 17 Then
                                    If arrStr(16) <> "" Then
                                        isShowOBSET = True
                                    End If
                                End If

                                If arrStr.Length >= 18 Then
                                    If arrStr(17) <> "" Then
                                        intAmountSet = arrStr(17)
                                    End If
                                End If

                                If arrStr.Length >= 19 Then
                                    If arrStr(18) <> "" Then
                                        strFeatureCode = arrStr(18)
                                    End If
                                End If

                                If arrStr.Length >= 20 Then
                                    If (arrStr(19) <> "") Then
                                        showLineAnimationResponsive = CType(arrStr(19), Boolean)
                                    End If
                                End If

                                Dim bCheckDefaultMINDMeetingInForeFin As Boolean = False
                                If arrStr.Length >= 21 Then
                                    If (arrStr(20) <> "") Then
                                        bCheckDefaultMINDMeetingInForeFin = True
                                    End If
                                End If

                                Dim boolNeedReindex As Boolean = False
                                If arrStr.Length >= 22 Then
                                    If (arrStr(21) <> "") Then
                                        boolNeedReindex = True
                                    End If
                                End If

                                Dim boolShowTwin As Boolean = False
                                If arrStr.Length >= 23 Then
                                    If (arrStr(22) <> "") Then
                                        boolShowTwin = CType(arrStr(22), Boolean)
                                    End If
                                End If

                                Dim show52Week As Boolean = False
                                If arrStr.Length >= 24 Then
                                    If (arrStr(23) <> "") Then
                                        show52Week = CType(arrStr(23), Boolean)
                                    End If
                                End If

                                Dim boolShowEPSGRate As Boolean = False
                                If arrStr.Length >= 25 Then
                                    If (arrStr(24) <> "") Then
                                        boolShowEPSGRate = CType(arrStr(24), Boolean)
                                    End If
                                End If

                                ' intOpt stays a String. Field 25 replaces "12" only when
                                ' IsNumeric accepts it, so "abc" keeps the default instead of
                                ' throwing.
                                Dim intOpt As String = "12"
                                If arrStr.Length >= 26 Then
                                    If (arrStr(25) <> "") AndAlso IsNumeric(arrStr(25)) = True Then
                                        intOpt = arrStr(25)
                                    End If
                                End If

                                ' Field 26 has two roles. A Boolean value sets showSetMarketGraph,
                                ' and the word "dashboard" switches on the dashboard mode checked
                                ' further down. TryParse protects the first role, so "dashboard"
                                ' does not throw here.
                                If arrStr.Length >= 27 AndAlso arrStr(26).Trim() <> "" AndAlso Boolean.TryParse(arrStr(26).Trim(), Nothing) Then
                                    showSetMarketGraph = CType(arrStr(26).Trim(), Boolean)
                                End If

                                ' Fields 27 to 29 are converted without TryParse, so any non-empty
                                ' text there that is not Boolean throws.
                                If arrStr.Length >= 28 AndAlso arrStr(27).Trim() <> "" Then
                                    showFGraph = CType(arrStr(27).Trim(), Boolean)
                                End If

                                If arrStr.Length >= 29 AndAlso arrStr(28).Trim() <> "" Then
                                    showMarketByPassTordano = CType(arrStr(28), Boolean)
                                End If

                                Dim skipswitchSymbol As Boolean = False
                                If arrStr.Length >= 30 AndAlso arrStr(29).Trim() <> "" Then
                                    skipswitchSymbol = CType(arrStr(29), Boolean)
                                End If

                                Dim isShowDefaultMINDMeetingInForeFin As Boolean = False
                                ' Sending field 30 forces skipswitchSymbol back to False, whatever
                                ' field 29 said. Field 30 itself must be Boolean text.
                                If arrStr.Length >= 31 Then
                                    skipswitchSymbol = False
                                    isShowDefaultMINDMeetingInForeFin = CType(arrStr(30), Boolean)
                                End If

                                ' showOpenInterest is never changed in this case, so it always
                                ' reaches the business call as False.
                                Dim showOpenInterest As Boolean = False
                                Dim strSymbol As String = ""
                                ' Fields 1 and 2 pass through unchanged, except in dashboard mode,
                                ' where they are rewritten below.
                                Dim strInputSymbol As String = arrStr(1)
                                Dim strInputSignSymbol As String = arrStr(2)

                                Dim boolShowAvgVol5 As Boolean = False
                                Dim boolCheckToDayIsTradingDay As Boolean = False
                                ' Dashboard mode turns on the average-volume suffix and replaces
                                ' both input fields with the last trading day whenever they differ
                                ' from it. Whatever dates the caller sends, both end up as the
                                ' last trading day. If GetLastTradingDay returns text that is not
                                ' a date, that text is substituted as is.
                                If arrStr.Length >= 27 AndAlso arrStr(26).Trim() <> "" AndAlso (arrStr(26).Trim() = "dashboard") Then
                                    boolShowAvgVol5 = True
                                    Dim sLastTradingDay As String = _biz.GetLastTradingDay()
                                    boolCheckToDayIsTradingDay = _biz.CheckToDayIsTradingDay()
                                    If sLastTradingDay <> "" AndAlso IsDate(sLastTradingDay) Then
                                        sLastTradingDay = CDate(sLastTradingDay).ToString("yyyy-MM-dd")
                                    End If

                                    ' CDate reads these fields using the server's culture, so
                                    ' non-date text throws InvalidCastException, which the outer
                                    ' Catch reports.
                                    strInputSymbol = CDate(strInputSymbol).ToString("yyyy-MM-dd")
                                    strInputSignSymbol = CDate(strInputSignSymbol).ToString("yyyy-MM-dd")

                                    If strInputSymbol <> sLastTradingDay Then
                                        strInputSymbol = sLastTradingDay
                                    End If

                                    If strInputSignSymbol <> sLastTradingDay Then
                                        strInputSignSymbol = sLastTradingDay
                                    End If
                                End If


                                ' Normalizes the symbol: uppercase, every space removed, and an
                                ' encoded "%26" turned into "&". Example: "ab c%26d" becomes
                                ' "ABC&D".
                                strSymbol = UCase(arrStr(0))
                                strSymbol = strSymbol.Trim().ToUpper().Replace(" ", "")
                                If InStr(strSymbol, "%26", CompareMethod.Text) > 0 Then
                                    strSymbol = strSymbol.Replace("%26", "&")
                                End If
                                ' Every parsed setting is passed by position. The order must match
                                ' GetGraphNormalData_ImproveCache's parameter list exactly,
                                ' because many neighbours are Booleans that would swap silently if
                                ' reordered.
                                strRes = _biz.GetGraphNormalData_ImproveCache(strSymbol, strInputSymbol, strInputSignSymbol, arrStr(3), strLine, strSubLine, strCategory, intpagenation, isShowGraph, isShowRecentSet_Recommand, isShowPriceSET, isShowAlbum, isShowCapital, isShowOptionGraph, Key, isShowBidOffer, showReadMoreInMoreSymbols, isShowOBSET, intAmountSet, strFeatureCode, showLineAnimationResponsive, bCheckDefaultMINDMeetingInForeFin, boolNeedReindex, boolShowTwin, show52Week, boolShowEPSGRate, intOpt, showOpenInterest, showSetMarketGraph, showFGraph, showMarketByPassTordano, skipswitchSymbol, isShowDefaultMINDMeetingInForeFin)
                                ' In dashboard mode, a non-empty result gets "#True" or "#False"
                                ' appended, using CStr's capitalized Boolean text. Example: "data"
                                ' becomes "data#True" on a trading day. An empty result stays
                                ' empty.
                                If boolShowAvgVol5 Then
                                    If strRes.Trim() <> "" Then
                                        strRes = strRes & "#" & CStr(boolCheckToDayIsTradingDay)
                                    End If
                                End If
                            End If

                        Case "008"  'MAI
                            Using mySQLConnector As New TorneRel.Libraries.Database.MySQL(_biz.strUsername, _biz.strPassword, _biz.strDB_PRS_IP)
                                strRes = _biz.GetMAIData(mySQLConnector)

                            End Using

                        Case "010"
                            Using mySQLConnector As New TorneRel.Libraries.Database.MySQL(_biz.strUsername, _biz.strPassword, _biz.strDB_PRS_IP)
                                strRes = _biz.GetIndustryInfo(mySQLConnector)
                            End Using

                        ' Market info is cached under "011" for only 3 seconds. Bursts of
                        ' identical requests share one fetch while the data stays close to
                        ' current.
                        Case "011"
                            Dim strDataCache As String = ""
                            Try
                                strDataCache = Context.Cache(tmpKey)
                            Catch ex As Exception

                            End Try
                            If strDataCache <> "" Then
                                strRes = strDataCache
                            Else
                                strRes = _biz.GetMarketInfo()
                                intAddSec = 3
                            End If

                        ' Fields 0 to 2 are required. Field 3 defaults to "", and field 4, a
                        ' Boolean, defaults to False. The caller's key is passed in as the fourth
                        ' argument.
                        Case "012"

                            If arrStr.Length >= 5 Then
                                strRes = _biz.GetMostActiveSET(arrStr(0), arrStr(1), arrStr(2), Key, arrStr(3), CType(arrStr(4), Boolean))
                            ElseIf arrStr.Length > 3 Then
                                strRes = _biz.GetMostActiveSET(arrStr(0), arrStr(1), arrStr(2), Key, arrStr(3), False)
                            Else
                                strRes = _biz.GetMostActiveSET(arrStr(0), arrStr(1), arrStr(2), Key, "", False)
                            End If


                        ' Sector impact shares one "013" entry for 3 seconds, regardless of
                        ' fields.
                        Case "013"
                            Dim strDataCache As String = ""
                            Try
                                strDataCache = Context.Cache(tmpKey)
                            Catch ex As Exception

                            End Try
                            If strDataCache <> "" Then
                                strRes = strDataCache
                            Else
                                strRes = _biz.GetSectorImpact()
                                intAddSec = 3
                            End If


                        Case "014"
                            Using mySQLConnector As New TorneRel.Libraries.Database.MySQL(_biz.strUsername, _biz.strPassword, _biz.strDB_PRS_IP)
                                strRes = _biz.GetSymbolImpactSET(arrStr(0), mySQLConnector)
                            End Using

                        Case "015"
                            strRes = _biz.GetImpactSET(arrStr(0))

                        Case "016"  'Compare AVG
                            strRes = _biz.GetCompareAVG(arrStr(0))

                        Case "017"
                            Using mySQLConnector As New TorneRel.Libraries.Database.MySQL(_biz.strUsername, _biz.strPassword, _biz.strDB_PRS_IP)
                                strRes = _biz.GetSectorIndex(arrStr(0), mySQLConnector)
                            End Using

                        Case "018"
                            strRes = _biz.GetIndustry()

                        Case "019"
                            strRes = _biz.GetPriceHighLow(arrStr(0))

                        ' "020", "021" and "022" each cache under the bare command code for 5
                        ' seconds.
                        Case "020"  'GetForeignIndex
                            Dim strDataCache As String = ""
                            Try
                                strDataCache = Context.Cache(tmpKey)
                            Catch ex As Exception

                            End Try
                            If strDataCache <> "" Then
                                strRes = strDataCache
                            Else
                                strRes = _biz.GetForeignIndex()
                                intAddSec = 5
                            End If


                        Case "021"  'GetForeignExchange
                            Dim strDataCache As String = ""
                            Try
                                strDataCache = Context.Cache(tmpKey)
                            Catch ex As Exception

                            End Try
                            If strDataCache <> "" Then
                                strRes = strDataCache
                            Else
                                strRes = _biz.GetForeignExchange()
                                intAddSec = 5
                            End If

                        Case "022"
                            Dim strDataCache As String = ""
                            Try
                                strDataCache = Context.Cache(tmpKey)
                            Catch ex As Exception

                            End Try
                            If strDataCache <> "" Then
                                strRes = strDataCache
                            Else
                                strRes = _biz.GetCommodities()
                                intAddSec = 5
                            End If


                        Case "023"
                            strRes = _biz.GetSectoralIndices()

                        Case "024"
                            Using mySQLConnector As New TorneRel.Libraries.Database.MySQL(_biz.strUsername, _biz.strPassword, _biz.strDB_PRS_IP)
                                strRes = _biz.GetSectorBroadcast(mySQLConnector)
                            End Using

                        Case "025"
                            Dim strDataCache As String = ""
                            Try
                                strDataCache = Context.Cache(tmpKey)
                            Catch ex As Exception

                            End Try
                            If strDataCache <> "" Then
                                strRes = strDataCache
                            Else
                                intAddSec = 300

                            End If


                        ' Shared key "026", kept for 300 seconds; the cached text goes to every
                        ' caller regardless of fields.
                        Case "026"
                            Dim strDataCache As String = ""
                            Try
                                strDataCache = Context.Cache(tmpKey)
                            Catch ex As Exception

                            End Try
                            If strDataCache <> "" Then
                                strRes = strDataCache
                            Else
                                strRes = _biz.GetLastOddLot()
                                intAddSec = 300
                            End If

                        Case "027"
                            strRes = _biz.GetSecReconcile(arrStr(0))

                        ' Shared key "028", 300 seconds, with no per-field variation.
                        Case "028"
                            Dim strDataCache As String = ""
                            Try
                                strDataCache = Context.Cache(tmpKey)
                            Catch ex As Exception

                            End Try
                            If strDataCache <> "" Then
                                strRes = strDataCache
                            Else
                                strRes = _biz.GetCompareDate()
                                intAddSec = 300
                            End If


                        Case "029"
                            strRes = _biz.GetPriceSET50SET100(arrStr(0))

                        Case "030"
                            strRes = _biz.GetBidOfferVolSET(arrStr(0))

                        Case "031"
                            strRes = _biz.GetPriceAndFundamental(arrStr(0))

                        ' Exceptions are rewrapped with the prefix "WebServices Warrant[032]" and
                        ' rethrown. The client sees "[Return Value] WebServices Warrant[032]"
                        ' followed by the original message. The original exception is not attached
                        ' as the inner exception.
                        Case "032" 'Warrant
                            Try
                                Using mySQLResearch As New TorneRel.Libraries.Database.MySQL(_biz.strUsername, _biz.strPassword, _biz.strDB_PRS_IP)
                                    Using mySQLPSIMS As New TorneRel.Libraries.Database.MySQL(_biz.strUsername, _biz.strPassword, _biz.strDB_PSIMS_IP)
                                        strRes = _biz.GetWarrant(arrStr, mySQLResearch, mySQLPSIMS)
                                    End Using
                                End Using
                            Catch ex As Exception
                                Throw New Exception("WebServices Warrant[032]" & ex.Message)
                            End Try


                        ' Only fields 0 and 1 come from the request. The fixed "0", "", "" and 0
                        ' fill the options that "081" lets the caller supply.
                        Case "033"
                            strRes = _biz.GetVolumeAtPrice(Key, arrStr(0), arrStr(1), "0", "", "", 0)

                        Case "034"
                            strRes = _biz.GetSymbolPrice(arrStr(0))

                        Case "035"
                            strRes = _biz.GetBidOfferAFET(arrStr(0))

                        Case "036"
                            strRes = _biz.GetMostActiveTFEX(arrStr(0))

                        ' Connections to the hosts named by strDB_TFEX_IP and strDB_PRS_IP live
                        ' only for this call and are disposed in reverse order of creation.
                        Case "037"
                            Using mySQLConnectorTfex As New TorneRel.Libraries.Database.MySQL(_biz.strUsername, _biz.strPassword, _biz.strDB_TFEX_IP)
                                Using mySQLConnectorPRS As New TorneRel.Libraries.Database.MySQL(_biz.strUsername, _biz.strPassword, _biz.strDB_PRS_IP)
                                    strRes = _biz.GetBidOfferTFEX(arrStr(0), mySQLConnectorTfex, mySQLConnectorPRS)

                                End Using
                            End Using

                        Case "038"
                            strRes = _biz.GetPriceTFEX(arrStr(0))


                        Case "039" 'AFET
                            strRes = _biz.GetPriceAFET(arrStr(0))


                        Case "040"
                            strRes = _biz.GetOpenInterestTFEX(arrStr(0))

                        Case "041"
                            strRes = _biz.GetMixQuoteAFET(arrStr(0))

                        Case "044"
                            strRes = _biz.Get246Data(arrStr(0), arrStr(1), arrStr(2))

                        ' Shared key "045", 300 seconds.
                        Case "045"
                            Dim strDataCache As String = ""
                            Try
                                strDataCache = Context.Cache(tmpKey)
                            Catch ex As Exception

                            End Try
                            If strDataCache <> "" Then
                                strRes = strDataCache
                            Else
                                strRes = _biz.GetSpeard()
                                intAddSec = 300
                            End If


                        Case "047"
                            strRes = _biz.GetLastPriceTFEX(arrStr(0))

                        ' Field 0 holds a semicolon-separated list of comma pairs. Each pair adds
                        ' one GetDailyPriceTFEX result followed by "*", and an empty entry adds a
                        ' bare "*". Example: "A,1;;B,2" yields result(A,1) & "*" & "*" &
                        ' result(B,2) & "*". An entry without a comma throws on strArr2(1). An
                        ' empty field 0 returns "".
                        Case "048"
                            Try
                                Dim strArr1() As String = Nothing
                                Dim strArr2() As String

                                If arrStr(0).Length > 0 Then
                                    strArr1 = arrStr(0).Split(";")

                                    For i As Integer = 0 To strArr1.Length - 1
                                        If strArr1(i).Length > 0 Then
                                            strArr2 = strArr1(i).Split(",")
                                            strRes += _biz.GetDailyPriceTFEX(strArr2(0), strArr2(1)) & "*"
                                        Else
                                            strRes &= "*"
                                        End If
                                    Next
                                    _biz.NormalizeString(strRes)
                                End If
                            Catch ex As Exception
                                Throw New Exception("WebServices PriceTFEX[048]" & ex.Message)

                            End Try

                        ' Shared key "049", 300 seconds.
                        Case "049"
                            Dim strDataCache As String = ""
                            Try
                                strDataCache = Context.Cache(tmpKey)
                            Catch ex As Exception

                            End Try
                            If strDataCache <> "" Then
                                strRes = strDataCache
                            Else
                                strRes = _biz.GetTFEXPortfolioConstants()
                                intAddSec = 300
                            End If

                        Case "050"
                            strRes = _biz.GetLastPriceAFETPortfolio(arrStr(0))

                        Case "051"
                            strRes = _biz.GetMostActiveAFET(arrStr(0))

                        ' Field 1 is an optional Boolean that defaults to False.
                        Case "052"
                            If arrStr.Length >= 2 Then
                                strRes = _biz.GetMostActivePO(arrStr(0), CType(arrStr(1), Boolean))
                            Else
                                strRes = _biz.GetMostActivePO(arrStr(0), False)
                            End If

                        Case "055"
                            strRes = _biz.GetGraphReturnAnalysis_3_3_6(arrStr(0), arrStr(1), arrStr(2), arrStr(3), arrStr(4), arrStr(5), arrStr(6))

                        Case "056"
                            strRes = _biz.GetTradeLog(arrStr(0), arrStr(1), arrStr(2))

                        Case "057"
                            strRes = _biz.GetAtoAtcTime_old()

                        ' Both fields are converted with CType to business-layer enums, so they
                        ' must be text that converts to those enum types.
                        Case "058"
                            strRes = _biz.GetTopRanking(CType(arrStr(0), BizDLL.enumTypeTopRanking), CType(arrStr(1), BizDLL.enumSort))

                        Case "059"
                            strRes = _biz.GetNetProfit(arrStr(0), arrStr(1), arrStr(2))

                        ' "062" and "063" each cache under the bare command code for 300 seconds.
                        Case "062"
                            Dim strDataCache As String = ""
                            Try
                                strDataCache = Context.Cache(tmpKey)
                            Catch ex As Exception

                            End Try
                            If strDataCache <> "" Then
                                strRes = strDataCache
                            Else
                                strRes = _biz.GetDefaultSymbol()
                                intAddSec = 300
                            End If


                        Case "063"
                            Dim strDataCache As String = ""
                            Try
                                strDataCache = Context.Cache(tmpKey)
                            Catch ex As Exception

                            End Try
                            If strDataCache <> "" Then
                                strRes = strDataCache
                            Else
                                strRes = _biz.GetSpreadPrice()
                                intAddSec = 300
                            End If

                        Case "064"
                            strRes = _biz.GetPrevSET50()

                        Case "065"
                            strRes = _biz.GetBroadcastServerIP()

                        Case "066"
                            strRes = _biz.GetBrokerMessages(arrStr(0), arrStr(1))

                        Case "067"
                            strRes = _biz.GetBrokerAdminService()

                        Case "068"
                            strRes = _biz.GetTradeLogTFEX(arrStr(0), arrStr(1), arrStr(2))

                        Case "069"
                            strRes = _biz.GetVolumeAtPriceTFEX(Key, arrStr(0), arrStr(1), "0", "", "", 0)

                        Case "070"
                            strRes = _biz.GetBidOfferVolTFEX(arrStr(0))

                        ' "071" and "072" each cache under the bare command code for 300 seconds.
                        Case "071"
                            Dim strDataCache As String = ""
                            Try
                                strDataCache = Context.Cache(tmpKey)
                            Catch ex As Exception

                            End Try
                            If strDataCache <> "" Then
                                strRes = strDataCache
                            Else
                                strRes = _biz.GetIndexBoardRefStatus()
                                intAddSec = 300
                            End If

                        Case "072"
                            Dim strDataCache As String = ""
                            Try
                                strDataCache = Context.Cache(tmpKey)
                            Catch ex As Exception

                            End Try
                            If strDataCache <> "" Then
                                strRes = strDataCache
                            Else
                                strRes = _biz.GetIndexBoardMarketStatus()
                                intAddSec = 300
                            End If


                        Case "073"
                            strRes = _biz.GetTradingHours_old()

                        Case "074"
                            strRes = _biz.GetTradeLogCount(arrStr(0), arrStr(1), arrStr(2), arrStr(3))

                        ' "075" and "077" each cache under the bare command code for 300 seconds.
                        Case "075"
                            Dim strDataCache As String = ""
                            Try
                                strDataCache = Context.Cache(tmpKey)
                            Catch ex As Exception

                            End Try
                            If strDataCache <> "" Then
                                strRes = strDataCache
                            Else
                                strRes = _biz.GetAlertSettingMemo()
                                intAddSec = 300
                            End If


                        Case "077"
                            Dim strDataCache As String = ""
                            Try
                                strDataCache = Context.Cache(tmpKey)
                            Catch ex As Exception

                            End Try
                            If strDataCache <> "" Then
                                strRes = strDataCache
                            Else
                                strRes = _biz.GetGraphMaxDescription()
                                intAddSec = 300
                            End If


                        Case "078"
                            strRes = _biz.GetDividendAnalysisNew(arrStr(0), arrStr(1), arrStr(2))

                        Case "079"
                            strRes = _biz.GetOpenForm56(arrStr(0))

                        ' Fields 0 and 2 are converted to enums; fields 1 and 3 pass through as
                        ' text.
                        Case "080"
                            strRes = _biz.GetTop30PE(CType(arrStr(0), BizDLL.enumSymbolType), arrStr(1), CType(arrStr(2), BizDLL.enumSort), arrStr(3))

                        ' Unlike "033", every option here comes from the request. Field 5 must be
                        ' integer text.
                        Case "081"
                            strRes = _biz.GetVolumeAtPrice(Key, arrStr(0), arrStr(1), arrStr(2), arrStr(3), arrStr(4), CType(arrStr(5), Integer))

                        Case "081_NEW"
                            strRes = _biz.GetVolumeAtPriceNoDateLimit(arrStr(0))

                        Case "082"
                            strRes = _biz.GetVolumeAtPriceTFEX(Key, arrStr(0), arrStr(1), arrStr(2), arrStr(3), arrStr(4), CType(arrStr(5), Integer))

                        ' The operator defaults to ">=" and comes from field 7; the start-week
                        ' flag comes from field 6. Each applies only when its field is non-empty,
                        ' so sending "" keeps the default. Fields 0 to 5 are required.
                        Case "083"
                            Dim isStartWeek As Boolean = False
                            Dim strOpt As String = ">="
                            If arrStr.Length >= 8 Then
                                If arrStr(7) <> "" Then
                                    strOpt = arrStr(7)
                                End If
                            End If
                            If arrStr.Length >= 7 Then
                                If arrStr(6) <> "" Then
                                    isStartWeek = CType(arrStr(6), Boolean)
                                End If
                            End If
                            strRes = _biz.GetCompareAvgVol5(arrStr(0), arrStr(1), arrStr(2), arrStr(3), arrStr(4), arrStr(5), isStartWeek, strOpt)

                        ' After the scan, a non-empty key that differs from KeyAuth is written to
                        ' the usage log with this case's numeric code. Calls made with KeyAuth
                        ' itself are not logged. The same pattern appears in "090", "091", "092",
                        ' "093", "1009" and "0026".
                        Case "084"
                            strRes = _biz.GetBuySellTrend(CType(arrStr(0), BizDLL.enumSymbolType), arrStr(1), arrStr(2), arrStr(3), arrStr(4), arrStr(5))
                            If Key <> "" Then
                                If _biz.KeyAuth <> Key Then
                                    _biz.UpdateSuperiorLog(Key, 304)
                                End If
                            End If

                        ' "085" and "086" each cache under the bare command code for 300 seconds.
                        Case "085"
                            Dim strDataCache As String = ""
                            Try
                                strDataCache = Context.Cache(tmpKey)
                            Catch ex As Exception

                            End Try
                            If strDataCache <> "" Then
                                strRes = strDataCache
                            Else
                                strRes = _biz.GetAtoAtcTime()
                                intAddSec = 300
                            End If


                        Case "086"
                            Dim strDataCache As String = ""
                            Try
                                strDataCache = Context.Cache(tmpKey)
                            Catch ex As Exception

                            End Try
                            If strDataCache <> "" Then
                                strRes = strDataCache
                            Else
                                strRes = _biz.GetTradingHours()
                                intAddSec = 300
                            End If


                        Case "087"
                            strRes = _biz.GetCombinationSeries(arrStr(0))

                        Case "089"
                            strRes = _biz.GetTFEXPriceOption(arrStr(0))

                        Case "090"
                            strRes = _biz.GetBetaViewBySector(arrStr(0), arrStr(1), arrStr(2))
                            'Success log superior
                            If Key <> "" Then
                                If Key <> _biz.KeyAuth Then
                                    _biz.UpdateSuperiorLog(Key, 242)
                                End If
                            End If

                        ' "091" only records usage and returns "".
                        Case "091"
                            If Key <> "" Then
                                If Key <> _biz.KeyAuth Then
                                    _biz.UpdateSuperiorLog(Key, 310)
                                End If
                            End If


                        ' The log entry is written before the price call here, so it is recorded
                        ' even if that call then throws. Field 2 is an optional Boolean that
                        ' defaults to False.
                        Case "092"
                            If Key <> "" Then
                                If Key <> _biz.KeyAuth Then
                                    _biz.UpdateSuperiorLog(Key, 312)
                                End If
                            End If
                            If arrStr.Length > 2 Then
                                strRes = _biz.GetPriceSETAdvance(arrStr(0), arrStr(1), CType(arrStr(2), Boolean))
                            Else
                                strRes = _biz.GetPriceSETAdvance(arrStr(0), arrStr(1), False)
                            End If

                        ' Exactly six fields are required. Any other count returns "", but the
                        ' usage log below is still written.
                        Case "093"
                            If arrStr.Length = 6 Then
                                strRes = _biz.GetAdvanceTechnicalScan(arrStr(0), arrStr(1), arrStr(2), arrStr(3), arrStr(4), arrStr(5))
                            End If

                            If Key <> "" Then
                                If Key <> _biz.KeyAuth Then
                                    _biz.UpdateSuperiorLog(Key, 311)
                                End If
                            End If

                        Case "094"
                            strRes = _biz.GetFundamental(arrStr(0), arrStr(1))

                        Case "095"
                            strRes = _biz.GetDetailForecast(arrStr(0), arrStr(1))

                        Case "097"
                            strRes = _biz.GetFuturesAnalysis(arrStr(0))

                        Case "099"
                            strRes = _biz.GetDictSymbol(arrStr(0))
                        Case "1000"
                            strRes = _biz.GetTestProxyAuthen()
                        ' Uses the same "88" prefix rule as "109": only the text before the first
                        ' "-" is compared.
                        Case "1001"
                            Dim arrCheckSubScribe() As String = arrStr(0).Split("-")
                            Dim checkCondition As String = arrCheckSubScribe(0)

                            If checkCondition = "88" Then
                                If arrStr.Length >= 2 Then
                                    strRes = _biz.GetGroupConfigAuthenBySubScribe(arrStr(0), arrStr(1))
                                Else
                                    'กรณี Key
                                    strRes = _biz.GetGroupConfigAuthenBySubScribe(arrStr(0), "")
                                End If
                            Else
                                If arrStr.Length >= 2 Then
                                    strRes = _biz.GetGroupConfigAuthen(arrStr(0), arrStr(1))
                                Else
                                    strRes = _biz.GetGroupConfigAuthen(arrStr(0), "")
                                End If
                            End If

                        Case "1002"
                            strRes = _biz.GetStockQuarter(arrStr(0), arrStr(1), arrStr(2), arrStr(3))

                        Case "1003"
                            strRes = _biz.GetBetaView(arrStr(0), arrStr(1), arrStr(2))

                        Case "1004"
                            strRes = _biz.GetProbabilityAnalysis(arrStr(0), arrStr(1))

                        Case "1005"
                            strRes = _biz.CheckTradingDay()

                        Case "1006"
                            strRes = _biz.SetFlagKETrade(arrStr(0))

                        ' With one field, the period defaults to 6 and the flag to False. With two
                        ' or more fields, field 1 is passed as text, and with three or more, field
                        ' 2 is too.
                        Case "1007"
                            If arrStr.Length = 1 Then
                                strRes = _biz.GetShortFinancial(arrStr(0), 6, False)
                            ElseIf arrStr.Length = 2 Then
                                strRes = _biz.GetShortFinancial(arrStr(0), arrStr(1), False)
                            Else
                                strRes = _biz.GetShortFinancial(arrStr(0), arrStr(1), arrStr(2))
                            End If
                        Case "1008"
                            strRes = _biz.CheckSSO(arrStr(0), arrStr(1))

                        ' Fields 0 to 7 are required, and field 7 must be Boolean text. Field 8
                        ' defaults to False and field 9 to "".
                        Case "1009"
                            If arrStr.Length > 9 Then
                                strRes = _biz.GetTotalScan(CType(arrStr(0), BizDLL.enumSymbolType), arrStr(1), arrStr(2), arrStr(3), arrStr(4), arrStr(5), arrStr(6), CType(arrStr(7), Boolean), CType(arrStr(8), Boolean), arrStr(9))
                            ElseIf arrStr.Length > 8 Then
                                strRes = _biz.GetTotalScan(CType(arrStr(0), BizDLL.enumSymbolType), arrStr(1), arrStr(2), arrStr(3), arrStr(4), arrStr(5), arrStr(6), CType(arrStr(7), Boolean), CType(arrStr(8), Boolean), "")
                            Else
                                strRes = _biz.GetTotalScan(CType(arrStr(0), BizDLL.enumSymbolType), arrStr(1), arrStr(2), arrStr(3), arrStr(4), arrStr(5), arrStr(6), CType(arrStr(7), Boolean), False, "")
                            End If

                            If Key <> "" Then
                                If Key <> _biz.KeyAuth Then
                                    _biz.UpdateSuperiorLog(Key, 314)
                                End If
                            End If

                        Case "1010"
                            strRes = _biz.GetBrokerList()
                        Case "1011"
                            strRes = _biz.GetProductServices()
                        Case "1012"
                            strRes = _biz.SetValueAutorun(arrStr(0), arrStr(1))
                        Case "0013"
                            strRes = _biz.GetTOP30MostActiveSET(arrStr(0), arrStr(1), arrStr(2))
                        Case "0014"
                            strRes = _biz.GetSmartAlert(arrStr(0))
                        Case "0015"
                            strRes = _biz.GetSmartAlertDetail(arrStr(0), arrStr(1), arrStr(2), arrStr(3))
                        Case "0016"
                            strRes = _biz.GetSmartAlertEmail(arrStr(0))
                        Case "0017"
                            strRes = _biz.SettingSmartAlertEmail(arrStr(0), arrStr(1))
                        Case "0018"
                            strRes = _biz.GetListInterestTFEX()
                        Case "0019"
                            strRes = _biz.GetTradelogCache(arrStr(0), arrStr(1), arrStr(2))
                        Case "0020"
                            strRes = _biz.GetTradeLogTFEXCache(arrStr(0), arrStr(1), arrStr(2))
                        ' "0021" and "0022" each cache under the bare command code for 3600
                        ' seconds, one hour.
                        Case "0021"
                            Dim strDataCache As String = ""
                            Try
                                strDataCache = Context.Cache(tmpKey)
                            Catch ex As Exception

                            End Try
                            If strDataCache <> "" Then
                                strRes = strDataCache
                            Else
                                strRes = _biz.GetNewListIndexBroadTFEX()
                                intAddSec = 3600
                            End If

                        Case "0022"
                            Dim strDataCache As String = ""
                            Try
                                strDataCache = Context.Cache(tmpKey)
                            Catch ex As Exception

                            End Try
                            If strDataCache <> "" Then
                                strRes = strDataCache
                            Else
                                strRes = _biz.GetTFEXCreateFormAllSymbol()
                                intAddSec = 3600
                            End If

                        Case "0023"
                            strRes = _biz.GetPutThroughSummary()
                        Case "0024"
                            strRes = _biz.GetBlockTradeSummary()
                        Case "0025"
                            Dim arrStrSearchType() As String = arrStr(0).Split("-")
                            Dim strSearchType As String = arrStrSearchType(0)

                            If strSearchType = "88" Then
                                strRes = _biz.GetConfigTitleBySubscribe(arrStr(0))
                            Else
                                strRes = _biz.GetConfigTitle(arrStr(0))
                            End If
                        Case "0026"
                            strRes = _biz.GetScanTopFucdamental(CType(arrStr(0), BizDLL.enumSymbolType), arrStr(1), arrStr(2))
                            If Key <> "" Then
                                If Key <> _biz.KeyAuth Then
                                    _biz.UpdateSuperiorLog(Key, 310)
                                End If
                            End If

                        Case "0027"
                            strRes = _biz.GetSupportSymbolPrefix()

                        Case "0028"
                            strRes = _biz.GetSymbolPrefixForSmartData()

                        Case "0029"
                            strRes = _biz.GetRTD(arrStr(0), arrStr(1))

                        ' Field 0 is compressed with a fixed literal in place of the caller's key,
                        ' which the "#" option would use instead.
                        Case "0030"
                            strRes = _biz.CompressData(arrStr(0), "@eft")

                        Case "0031"
                            strRes = _biz.UnCompressData(arrStr(0))
                        Case "0032"
                            strRes = _biz.GetUploadDownloadTemplate(arrStr(0), arrStr(1), arrStr(2))
                        Case "0033"
                            strRes = _biz.AddTemplate(arrStr(0))
                        Case "0034"
                            strRes = _biz.EditTemplate(arrStr(0))
                        Case "0035"
                            strRes = _biz.DeleteTemplate(arrStr(0))
                        Case "0036"
                            strRes = _biz.CheckStampLastAccess(arrStr(0))
                        Case "0037"
                            strRes = _biz.GetXDRanking(arrStr(0))
                        Case "0038"
                            strRes = _biz.GetTop30Warrant(arrStr(0), arrStr(1), arrStr(2))
                        ' Field 0 is passed as the log code. This command therefore writes a usage
                        ' entry for any key, KeyAuth included, and returns "".
                        Case "0039"
                            _biz.UpdateSuperiorLog(Key, arrStr(0))

                        Case "0040"
                            strRes = _biz.GetMarketInfo_SmartPhone(arrStr(0))

                        Case "0041"
                            strRes = _biz.GetMarketInfo_Symbols_SmartPhone()

                        Case "0042"
                            strRes = _biz.GetSourcesSymbol()
                        Case "0043"
                            strRes = _biz.CheckSessionWebID(arrStr(0), arrStr(1), arrStr(2))
                        Case "0044"
                            strRes = _biz.LogoutFormeFinSmartPortal(arrStr(0))
                        ' Shared key "0045", kept for one hour.
                        Case "0045"
                            Dim strDataCache As String = ""
                            Try
                                strDataCache = Context.Cache(tmpKey)
                            Catch ex As Exception

                            End Try
                            If strDataCache <> "" Then
                                strRes = strDataCache
                            Else
                                strRes = _biz.GetAllMarketCode()
                                intAddSec = 3600
                            End If

                        Case "0046"
                            strRes = _biz.GetIndexBoardMarketStatusByMarketType(arrStr(0))

                        ' Cached per value for 28800 seconds, eight hours: Param "X" uses key
                        ' "0047X".
                        Case "0047"

                            Dim strDataCache As String = ""
                            tmpKey &= arrStr(0)
                            Try
                                strDataCache = Context.Cache(tmpKey)
                            Catch ex As Exception

                            End Try
                            If strDataCache <> "" Then
                                strRes = strDataCache
                            Else
                                strRes = _biz.GetIndexBoardRefStatusByMarketType(arrStr(0))
                                intAddSec = 28800
                            End If

                        Case "0048"
                            strRes = _biz.ExcuteLogs()

                        Case "0049"
                            strRes = _biz.GetTimeConfigeFinSmartCloud()
                        Case "0050"
                            strRes = _biz.GeteFinLive(CType(arrStr(0), BizDLL.tordaNoLiveType))
                        Case "0051"
                            strRes = _biz.GetAlleFinLive(CType(arrStr(0), BizDLL.tordaNoLiveType), arrStr(1))
                        ' Only a single field gets the "" defaults. With two to four fields,
                        ' fields up to 4 are still read and throw when missing.
                        Case "0052"
                            If arrStr.Length > 1 Then
                                strRes = _biz.GetNewsContent(arrStr(0), arrStr(1), arrStr(2), arrStr(3), arrStr(4))
                            Else
                                strRes = _biz.GetNewsContent(arrStr(0), "", "", "", "")
                            End If

                        Case "0053"
                            strRes = _biz.GetLastestInvestorStation(arrStr(0))
                        Case "0054"
                            strRes = _biz.GetInitialMobileConfig(arrStr(0))
                        Case "0055"
                            If arrStr.Length > 3 Then
                                strRes = _biz.GetTop30ActiveFinSmartCloud(arrStr(0), arrStr(1), arrStr(2), arrStr(3))
                            Else
                                strRes = _biz.GetTop30ActiveFinSmartCloud(arrStr(0), arrStr(1), arrStr(2), False)
                            End If

                        Case "0056"
                            strRes = _biz.GeteFinSpecial(arrStr(0))
                        Case "0057"
                            strRes = _biz.GetSymbolForeFinOnMobile(arrStr(0))
                        Case "0058"
                            strRes = _biz.GetTradeReportSummary(arrStr(0))

                        Case "101SMARTCLOUD"
                            strRes = _biz.GetUserPermissionSmartCloud(arrStr(0), "")
                        ' Field 3 is optional and defaults to False. Fields 0 to 2 are required.
                        Case "0059"
                            If arrStr.Length > 3 Then
                                strRes = _biz.StampSessionLogUser(arrStr(0), arrStr(1), arrStr(2), arrStr(3))
                            Else
                                strRes = _biz.StampSessionLogUser(arrStr(0), arrStr(1), arrStr(2), False)
                            End If
                        Case "0061"
                            strRes = _biz.StampSessionLogUserSmartCloud(arrStr(0))
                        Case "0062"
                            strRes = _biz.CheckStampLastAccessSmartCloud(arrStr(0))
                        ' Fields 0 and 1 are required and converted to Integer and Boolean. Field
                        ' 2 is optional.
                        Case "0060"
                            If arrStr.Length >= 3 Then
                                strRes = _biz.GetAllVideoOnMobile(CType(arrStr(0), Integer), CType(arrStr(1), Boolean), arrStr(2))
                            Else
                                strRes = _biz.GetAllVideoOnMobile(CType(arrStr(0), Integer), CType(arrStr(1), Boolean), "")
                            End If

                        Case "0063"
                            strRes = _biz.GeteInvestorSchedule()
                        Case "0064"
                            If arrStr.Length >= 5 Then
                                strRes = _biz.VerifyeFinAppUser(arrStr(0), arrStr(1), CType(arrStr(2), Integer), arrStr(3), arrStr(4))
                            Else
                                strRes = _biz.VerifyeFinAppUser(arrStr(0), arrStr(1), CType(arrStr(2), Integer), arrStr(3), "")
                            End If

                        Case "0065"
                            strRes = _biz.LogouteFinApp(arrStr(0), CType(arrStr(1), Integer))
                        Case "0066"
                            strRes = _biz.GetLastVideoOnMobile(CType(arrStr(0), Boolean))
                        ' Cached under "0067" for 50000 seconds, just under 14 hours.
                        Case "0067"
                            Dim strDataCache As String = ""
                            Try
                                strDataCache = Context.Cache(tmpKey)
                            Catch ex As Exception

                            End Try
                            If strDataCache <> "" Then
                                strRes = strDataCache
                            Else
                                strRes = _biz.GetPlayBackCategory()
                                intAddSec = 50000
                            End If


                        Case "0068"
                            strRes = _biz.GeteFinAppRefreshNewsTime(arrStr(0))
                        Case "0069"
                            strRes = _biz.GetTradingInformation(arrStr(0))
                        Case "0070"
                            strRes = _biz.GetFundamentalInformation(arrStr(0))
                        ' English is the default. Only a second field equal to "TH", in any case,
                        ' switches it off.
                        Case "0071"
                            Dim isChangeLangeEng As Boolean = True
                            If UBound(arrStr) > 0 Then
                                If arrStr(1).ToUpper = "TH" Then isChangeLangeEng = False
                            End If
                            strRes = _biz.GetCompanyName(arrStr(0), isChangeLangeEng)
                        Case "0072"
                            Dim isChangeLangeEng As Boolean = True
                            If UBound(arrStr) > 0 Then
                                If arrStr(1).ToUpper = "TH" Then isChangeLangeEng = False
                            End If
                            strRes = _biz.GetDirectors(arrStr(0), isChangeLangeEng)
                        ' Only field 0 comes from the request; the other two arguments are always
                        ' Nothing here.
                        Case "0073"
                            strRes = _biz.GetSymbolType(arrStr(0), Nothing, Nothing)

                        Case "0074"
                            strRes = _biz.GetValueData(arrStr(0), arrStr(1))
                        Case "0075"
                            strRes = _biz.GetNetProfit_FiscalYearEnd_4_2_5_Up(arrStr(0), arrStr(1), arrStr(2))
                        Case "0076"
                            strRes = _biz.GetNetProfit_Support_FiscalYearEnd(arrStr(0), arrStr(1), arrStr(2))
                        ' Shared key "0077", 300 seconds.
                        Case "0077"
                            Dim strDataCache As String = ""
                            Try
                                strDataCache = Context.Cache(tmpKey)
                            Catch ex As Exception

                            End Try
                            If strDataCache <> "" Then
                                strRes = strDataCache
                            Else
                                strRes = _biz.GetMostActiveSETTimestamp()
                                intAddSec = 300
                            End If


                        Case "0078"
                            strRes = _biz.GetBrokerListobviNexApp(arrStr(0))
                        Case "0079"
                            strRes = _biz.GetUserAccount_i2Trade(arrStr(0))
                        ' Fewer than two fields short-circuits to "0" without calling the business
                        ' layer.
                        Case "0080"
                            If arrStr.Length >= 2 Then
                                strRes = _biz.GetAuthen_i2Trade_ForLaunch(arrStr(0), arrStr(1))
                            Else
                                strRes = "0"
                            End If

                        Case "0081"
                            strRes = _biz.GetNickNameAndFullName_i2Trade_Forlaunch(arrStr(0))
                        Case "0082"
                            strRes = _biz.GetPePbvAvgAnalysis(arrStr(0), arrStr(1), arrStr(2))
                        Case "0083"
                            strRes = _biz.GetNewsStockInsight(arrStr(0), arrStr(1), arrStr(2), arrStr(3))

                        Case "0084"
                            strRes = _biz.GetStatusMarketSetAndTfex()

                        ' Cached under "0085" for 100000 seconds, about 27.8 hours.
                        Case "0085"
                            Dim strDataCache As String = ""
                            Try
                                strDataCache = Context.Cache(tmpKey)
                            Catch ex As Exception

                            End Try

                            If strDataCache <> "" Then
                                strRes = strDataCache
                            Else
                                strRes = _biz.GetSymBolSetTfex()
                                intAddSec = 100000
                            End If
                        Case "0086"
                            strRes = _biz.GetShortFinDetail(arrStr(0), arrStr(1), arrStr(2), arrStr(3), CType(arrStr(4), Integer))
                        Case "0087"
                            strRes = _biz.GetLastVideoOnMobileNew()
                        Case "0088"
                            strRes = _biz.GetStockQuote(arrStr(0))
                        Case "0089"
                            strRes = _biz.GetRevenue(arrStr(0), arrStr(1), arrStr(2))
                        Case "0090"
                            strRes = _biz.VertifyHTML5i2Trade(arrStr(0))
                        Case "0091"
                            strRes = _biz.GetPercentNetProfitMargin(arrStr(0), arrStr(1), arrStr(2))
                        ' Cached under "0092" for 1800000 seconds, about 20.8 days. In practice
                        ' the entry lasts until the cache evicts it or the application restarts.
                        Case "0092"
                            Dim strDataCache As String = ""
                            Try
                                strDataCache = Context.Cache(tmpKey)
                            Catch ex As Exception

                            End Try

                            If strDataCache <> "" Then
                                strRes = strDataCache
                            Else
                                strRes = _biz.GetTotalScanInformations()
                                intAddSec = 1800000
                            End If

                        Case "0093"
                            strRes = _biz.GetUserAccount_i2Trade_Real(arrStr(0), arrStr(1))
                        ' Fields 0 to 6 are required. The platform is fixed as "Android" here,
                        ' while "0097" calls a separate method for the other platform.
                        Case "0094"
                            strRes = _biz.SendMessageBox(arrStr(0), arrStr(1), arrStr(2), arrStr(3), arrStr(4), arrStr(5), arrStr(6), "Android")
                        Case "0097"
                            strRes = _biz.SendMessageBoxForiOS(arrStr(0), arrStr(1), arrStr(2), arrStr(3), arrStr(4), arrStr(5), arrStr(6))
                        ' A second-level dispatch. The sub-command comes from field 0, uppercased
                        ' and with every space removed, so "avg vol5" selects "AVGVOL5". An empty
                        ' field returns "", and an unlisted sub-command also returns "".
                        Case "0098"
                            Dim strDataCache As String = ""
                            Dim sCOMMA As String = arrStr(0).ToUpper().Trim().Replace(" ", "")

                            If sCOMMA <> "" Then

                                Select Case sCOMMA
                                    Case "SMA"
                                        ' Indicator sub-commands pass the full original Cmd and
                                        ' the normalized sub-command name rather than any further
                                        ' fields.
                                        strRes = _biz.GetDataTechnicalIndicator(Cmd, sCOMMA)
                                    Case "HHV"
                                        strRes = _biz.GetDataTechnicalIndicatorHHV(Cmd, sCOMMA)
                                    Case "LLV"
                                        strRes = _biz.GetDataTechnicalIndicatorLLV(Cmd, sCOMMA)
                                    ' Cached sub-commands extend the key with their own name, for
                                    ' example "0098AVGVOL5", and each is kept for 15 seconds.
                                    ' These reads are not wrapped in Try, so a cache failure here
                                    ' reaches the outer Catch. Every hit or miss is logged as "Y"
                                    ' or "N" under KeyAuth, not under the caller's key.
                                    Case "AVGVOL5"
                                        tmpKey &= sCOMMA
                                        strDataCache = Context.Cache(tmpKey)
                                        If strDataCache Is Nothing OrElse strDataCache = "" Then
                                            strRes = _biz.GetAvgVol5AllSymbol()
                                            intAddSec = 15
                                            _biz.KeepLogGetDataefinTrade(_biz.KeyAuth, Cmd, sCOMMA, "N")
                                        Else
                                            strRes = strDataCache
                                            _biz.KeepLogGetDataefinTrade(_biz.KeyAuth, Cmd, sCOMMA, "Y")
                                        End If
                                    Case "AVGVAL5"
                                        tmpKey &= sCOMMA
                                        strDataCache = Context.Cache(tmpKey)
                                        If strDataCache Is Nothing OrElse strDataCache = "" Then
                                            strRes = _biz.GetAvgVal5AllSymbol()
                                            intAddSec = 15
                                            _biz.KeepLogGetDataefinTrade(_biz.KeyAuth, Cmd, sCOMMA, "N")
                                        Else
                                            strRes = strDataCache
                                            _biz.KeepLogGetDataefinTrade(_biz.KeyAuth, Cmd, sCOMMA, "Y")
                                        End If
                                    Case "AVGVOL20"
                                        tmpKey &= sCOMMA
                                        strDataCache = Context.Cache(tmpKey)
                                        If strDataCache Is Nothing OrElse strDataCache = "" Then
                                            strRes = _biz.GetAvgVol20AllSymbol()
                                            intAddSec = 15
                                            _biz.KeepLogGetDataefinTrade(_biz.KeyAuth, Cmd, sCOMMA, "N")
                                        Else
                                            strRes = strDataCache
                                            _biz.KeepLogGetDataefinTrade(_biz.KeyAuth, Cmd, sCOMMA, "Y")
                                        End If
                                    Case "AVGVAL20"
                                        tmpKey &= sCOMMA
                                        strDataCache = Context.Cache(tmpKey)
                                        If strDataCache Is Nothing OrElse strDataCache = "" Then
                                            strRes = _biz.GetAvgVal20AllSymbol()
                                            intAddSec = 15
                                            _biz.KeepLogGetDataefinTrade(_biz.KeyAuth, Cmd, sCOMMA, "N")
                                        Else
                                            strRes = strDataCache
                                            _biz.KeepLogGetDataefinTrade(_biz.KeyAuth, Cmd, sCOMMA, "Y")
                                        End If
                                    Case "52WEEK"
                                        tmpKey &= sCOMMA
                                        strDataCache = Context.Cache(tmpKey)
                                        If strDataCache Is Nothing OrElse strDataCache = "" Then
                                            strRes = _biz.GetHigh52WkLow52wk()
                                            intAddSec = 15
                                            _biz.KeepLogGetDataefinTrade(_biz.KeyAuth, Cmd, sCOMMA, "N")
                                        Else
                                            strRes = strDataCache
                                            _biz.KeepLogGetDataefinTrade(_biz.KeyAuth, Cmd, sCOMMA, "Y")
                                        End If
                                    Case "SIGN"
                                        strRes = _biz.GetSignForSTI(Cmd, sCOMMA)
                                    Case "WARRANT_EXP"
                                        strRes = _biz.GetWarrantExpireDate(Cmd, sCOMMA)
                                    Case "ADJUST_FACTOR"
                                        strRes = _biz.GetAdujustFactor(Cmd, sCOMMA)
                                    Case "CHANGE_NAME"
                                        strRes = _biz.GetChangeNameS(Cmd, sCOMMA)
                                    Case "CHANGE_NAME_TIMESTAMP"
                                        strRes = _biz.GetChangeNameSTimestamp(Cmd, sCOMMA)
                                    Case "CHANGE_NAME_EFFECT_DATE"
                                        strRes = _biz.GetChangeNameSEffectDate(Cmd, sCOMMA)
                                    Case "SMA_TFEX"
                                        strRes = _biz.GetDataTechnicalIndicatorTFEX(Cmd, sCOMMA)
                                    Case "HHV_TFEX"
                                        strRes = _biz.GetDataTechnicalIndicatorHHVTFEX(Cmd, sCOMMA)
                                    Case "LLV_TFEX"
                                        strRes = _biz.GetDataTechnicalIndicatorLLVTFEX(Cmd, sCOMMA)
                                    Case "FLAG"
                                        tmpKey &= sCOMMA
                                        strDataCache = Context.Cache(tmpKey)
                                        If strDataCache Is Nothing OrElse strDataCache = "" Then
                                            strRes = _biz.GetFlagOfSymbols()
                                            intAddSec = 15
                                            _biz.KeepLogGetDataefinTrade(_biz.KeyAuth, Cmd, sCOMMA, "N")
                                        Else
                                            strRes = strDataCache
                                            _biz.KeepLogGetDataefinTrade(_biz.KeyAuth, Cmd, sCOMMA, "Y")
                                        End If
                                    Case "FSCORE_GSCORE"
                                        strRes = _biz.GetFGscoreOfSymbols(Cmd, sCOMMA)
                                    Case "BETA"
                                        strRes = _biz.GetBetaOfSymbols(Cmd, sCOMMA)
                                    Case "CASH_BALANCE"
                                        strRes = _biz.GetCashBalanceOfSymbols(Cmd, sCOMMA)
                                    ' NEWS is always fetched fresh and logged as a miss.
                                    Case "NEWS"
                                        strRes = _biz.GetNewsForSTI()
                                        _biz.KeepLogGetDataefinTrade(_biz.KeyAuth, Cmd, sCOMMA, "N")
                                    ' Field 0 is the sub-command, so the news fields start at 1.
                                    ' Five fields pass fields 1 to 4 and blank the rest, and one
                                    ' field blanks everything. Any other count needs fields 1 to
                                    ' 17, which means at least 18 fields.
                                    Case "NEWSCOLUMN"
                                        If arrStr.Length = 5 Then
                                            strRes = _biz.GetNewsColumnForSTI(arrStr(1), arrStr(2), arrStr(3), arrStr(4), "", "", "", "", "", "", "", "", "", "", "", "", "")
                                        ElseIf arrStr.Length = 1 Then
                                            strRes = _biz.GetNewsColumnForSTI("", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")
                                        Else
                                            strRes = _biz.GetNewsColumnForSTI(arrStr(1), arrStr(2), arrStr(3), arrStr(4), arrStr(5), arrStr(6), arrStr(7), arrStr(8), arrStr(9), arrStr(10), arrStr(11), arrStr(12), arrStr(13), arrStr(14), arrStr(15), arrStr(16), arrStr(17))
                                        End If
                                    Case "CATEGORY"
                                        strRes = _biz.GetCategoryAll()
                                    ' These detail sub-commands read from field 1 onward for the
                                    ' same reason.
                                    Case "FSCORE_GSCORE_DETAIL"
                                        strRes = _biz.GetFGScoreDetail(arrStr(1))
                                    Case "RIGHT_AND_BENEFIT"
                                        strRes = _biz.GetRightAndBenefits(arrStr(1))
                                    Case "FUNDAMENTAL"
                                        strRes = _biz.GetQuarterFinancialMobile(arrStr(1), arrStr(2))
                                End Select

                            End If

                        Case "0099"
                            strRes = _biz.GetSectorByShare(arrStr(0))

                        Case "0100"
                            strRes = _biz.GetFeatureTypeHtml5(arrStr(0))
                        Case "0101"
                            strRes = _biz.GetNewsColimnist(arrStr(0))
                        Case "0102"
                            strRes = _biz.GetShortFinancialQuarter(arrStr(0), arrStr(1), arrStr(2))

                        Case "0103"
                            strRes = _biz.GetNewMarketInfoTfexStructure()
                        Case "0104"
                            strRes = _biz.GetNewMarketInfoTfexData()
                        Case "0105"
                            strRes = _biz.GetNewMarketInfoTfexStatus()

                        ' Fields 0 and 1 are required. Field 2 defaults to "50" and field 3 to "".
                        Case "0109"
                            If arrStr.Length >= 4 Then
                                strRes = _biz.GetAccumulateNVDRRanking(arrStr(0), arrStr(1), arrStr(2), arrStr(3))
                            ElseIf arrStr.Length >= 3 Then
                                strRes = _biz.GetAccumulateNVDRRanking(arrStr(0), arrStr(1), arrStr(2), "")
                            Else
                                strRes = _biz.GetAccumulateNVDRRanking(arrStr(0), arrStr(1), "50", "")
                            End If
                        Case "0110"
                            strRes = _biz.GetRemoteAddress()
                        Case "0111"
                            strRes = _biz.GetUserAuthenAll()
                        Case "HTML001"
                            If arrStr.Length >= 3 Then
                                strRes = _biz.SetTemplateHTML5(arrStr(0), arrStr(1), arrStr(2))
                            Else
                                strRes = _biz.SetTemplateHTML5(arrStr(0), arrStr(1), "N")
                            End If

                        Case "HTML002"
                            strRes = _biz.SetHtml5GeneralConfig(arrStr(0), arrStr(1))
                        Case "HTML003"
                            strRes = _biz.GetHtml5GeneralConfig(arrStr(0))
                        Case "HTML004"
                            strRes = _biz.GetHtml5UserTemplate(arrStr(0))
                        Case "HTML005"
                            strRes = _biz.GetHTML5SetFlow(CInt(arrStr(0)))
                        Case "HTML006"
                            strRes = _biz.SetCustomizeTemplateWindowStartUp(arrStr(0), arrStr(1), arrStr(2), arrStr(3), arrStr(4))
                        Case "HTML007"
                            strRes = _biz.GetCustomizeTemplateWindowStartUp(arrStr(0))
                        Case "HTML008"
                            strRes = _biz.DeleteCustomizeTemplateWindowStartUp(arrStr(0), arrStr(1))
                        Case "HTML009"
                            strRes = _biz.DeleteCustomizeTemplateWindow(arrStr(0), arrStr(1))
                        ' Same layout as "003COMMA", plus language (field 17, default "1"), symbol
                        ' (field 18) and total news count (field 19, default 99). IsNumeric guards
                        ' field 14 because Html5ReturnValue appends the user id as an extra field.
                        ' With exactly 14 client fields, a non-numeric id lands at position 14 and
                        ' the default of 50 is kept instead of a conversion error.
                        Case "HTML010"
                            Dim intpagenation As Integer = 50
                            If arrStr.Length - 1 >= 14 AndAlso IsNumeric(arrStr(14)) = True Then
                                intpagenation = CType(arrStr(14), Integer)
                            End If
                            Dim strRankType As String = ""
                            If (arrStr.Length - 1) >= 15 Then
                                strRankType = arrStr(15)
                            End If

                            Dim intPage As Integer = 3
                            If _biz.CustomerID = "0" Then
                                intPage = 3
                            Else
                                intPage = 12
                            End If
                            ' Field 16 has no IsNumeric guard, so non-integer text there throws.
                            If arrStr.Length - 1 >= 16 Then
                                intPage = CType(arrStr(16), Integer)
                            End If
                            Dim strLanguage As String = "1"
                            If arrStr.Length - 1 >= 17 Then
                                strLanguage = arrStr(17)
                            End If


                            Dim symbolHTML As String = ""
                            If (arrStr.Length - 1) >= 18 Then
                                symbolHTML = arrStr(18)
                            End If

                            ' Length > 19 means field 19 exists. Non-numeric text there keeps the
                            ' default of 99.
                            Dim intTotalNewsNumber As Integer = 99
                            If arrStr.Length > 19 AndAlso IsNumeric(arrStr(19)) Then
                                intTotalNewsNumber = CInt(arrStr(19))
                            End If

                            strRes = _biz.GetNewsSQLForHtml5(arrStr(0), arrStr(1), arrStr(2), arrStr(3), arrStr(4), arrStr(5), arrStr(6), arrStr(7), arrStr(8), arrStr(9), arrStr(10), arrStr(11), arrStr(12), arrStr(13), intpagenation, strRankType, True, Key, intPage, strLanguage, symbolHTML, intTotalNewsNumber)

                        Case "HTML011"
                            strRes = _biz.GetPopularVideo()

                        Case "HTML012"
                            strRes = _biz.GetHtml5StandardTemplate(arrStr(0))
                        Case "HTML013"
                            strRes = _biz.DeleteCustomizeTemplate(arrStr(0), arrStr(1))
                        ' HTML014, HTML019, HTML032, HTML124, HTML020_BUY_SELL and
                        ' HTML_NEW_DESIGN_0037 are on Html5ReturnValue's session-exempt list, so
                        ' they run there without a session row.
                        Case "HTML014"
                            strRes = _biz.SetHtml5IdentificationUserId(arrStr(0), arrStr(1))
                        Case "HTML015"
                            strRes = _biz.SetHtml5StandardTemplate(arrStr(0), arrStr(1))
                        Case "HTML016"
                            If arrStr.Length >= 7 Then
                                strRes = _biz.GetHtml5Ranking(arrStr(0), arrStr(1), arrStr(2), arrStr(3), arrStr(4), arrStr(5), arrStr(6))
                            Else
                                strRes = _biz.GetHtml5Ranking(arrStr(0), arrStr(1), arrStr(2), arrStr(3), arrStr(4), arrStr(5), "")
                            End If
                        Case "HTML017"
                            strRes = _biz.GetHTML5PriceMobile(arrStr(0))
                        ' Fewer than three fields use False, True, False. Otherwise all three
                        ' fields must be Boolean text.
                        Case "HTML018"
                            If arrStr.Length < 3 Then
                                strRes = _biz.GETHTML5MarketSectorAndIndustry(False, True, False)
                            Else
                                strRes = _biz.GETHTML5MarketSectorAndIndustry(CType(arrStr(0), Boolean), CType(arrStr(1), Boolean), CType(arrStr(2), Boolean))
                            End If
                        Case "HTML019"
                            strRes = _biz.GetHTML5InitialDataAppeFinanceH()
                        ' Fields 0 to 2 are required, and fields 3 to 5 default to "" according to
                        ' the exact length. More than six fields fall to the Else, which passes
                        ' only fields 0 to 2, because only exact counts of 4, 5 and 6 are matched.
                        Case "HTML020"
                            If arrStr.Length = 6 Then
                                strRes = _biz.GetAuthenticationAppeFinanceH_NetConnector(arrStr(0), arrStr(1), arrStr(2), arrStr(3), arrStr(4), arrStr(5))
                            ElseIf arrStr.Length = 5 Then
                                strRes = _biz.GetAuthenticationAppeFinanceH_NetConnector(arrStr(0), arrStr(1), arrStr(2), arrStr(3), arrStr(4), "")
                            ElseIf arrStr.Length = 4 Then
                                strRes = _biz.GetAuthenticationAppeFinanceH_NetConnector(arrStr(0), arrStr(1), arrStr(2), arrStr(3), "", "")
                            Else
                                strRes = _biz.GetAuthenticationAppeFinanceH_NetConnector(arrStr(0), arrStr(1), arrStr(2), "", "", "")
                            End If
                        Case "HTML020_WITHOUT_LOG"
                            If arrStr.Length = 6 Then
                                strRes = _biz.GetAuthenticationAppeFinanceH_WithOutLog(arrStr(0), arrStr(1), arrStr(2), arrStr(3), arrStr(4), arrStr(5))
                            ElseIf arrStr.Length = 5 Then
                                strRes = _biz.GetAuthenticationAppeFinanceH_WithOutLog(arrStr(0), arrStr(1), arrStr(2), arrStr(3), arrStr(4), "")
                            ElseIf arrStr.Length = 4 Then
                                strRes = _biz.GetAuthenticationAppeFinanceH_WithOutLog(arrStr(0), arrStr(1), arrStr(2), arrStr(3), "", "")
                            Else
                                strRes = _biz.GetAuthenticationAppeFinanceH_WithOutLog(arrStr(0), arrStr(1), arrStr(2), "", "", "")
                            End If

                        ' Calls the same method with the same argument rules as "HTML020". Only
                        ' "HTML020" is session-exempt in Html5ReturnValue, so through that entry
                        ' point this one needs a session.
                        Case "HTML020_NETCONNECTOR"
                            If arrStr.Length = 6 Then
                                strRes = _biz.GetAuthenticationAppeFinanceH_NetConnector(arrStr(0), arrStr(1), arrStr(2), arrStr(3), arrStr(4), arrStr(5))
                            ElseIf arrStr.Length = 5 Then
                                strRes = _biz.GetAuthenticationAppeFinanceH_NetConnector(arrStr(0), arrStr(1), arrStr(2), arrStr(3), arrStr(4), "")
                            ElseIf arrStr.Length = 4 Then
                                strRes = _biz.GetAuthenticationAppeFinanceH_NetConnector(arrStr(0), arrStr(1), arrStr(2), arrStr(3), "", "")
                            Else
                                strRes = _biz.GetAuthenticationAppeFinanceH_NetConnector(arrStr(0), arrStr(1), arrStr(2), "", "", "")
                            End If

                        Case "HTML020NEW"
                            If arrStr.Length = 6 Then
                                strRes = _biz.GetAuthenticationAppeFinanceH_New(arrStr(0), arrStr(1), arrStr(2), arrStr(3), arrStr(4), arrStr(5))
                            ElseIf arrStr.Length = 5 Then
                                strRes = _biz.GetAuthenticationAppeFinanceH_New(arrStr(0), arrStr(1), arrStr(2), arrStr(3), arrStr(4), "")
                            ElseIf arrStr.Length = 4 Then
                                strRes = _biz.GetAuthenticationAppeFinanceH_New(arrStr(0), arrStr(1), arrStr(2), arrStr(3), "", "")
                            Else
                                strRes = _biz.GetAuthenticationAppeFinanceH_New(arrStr(0), arrStr(1), arrStr(2), "", "", "")
                            End If
                        Case "HTML020_TEST"
                            strRes = _biz.GetAuthenticationAppeFinanceH_Test(arrStr(0))
                        Case "HTML021"
                            strRes = _biz.GetFeaturesAppeFinanceH(arrStr(0), arrStr(1))
                        Case "HTML022"
                            strRes = _biz.SetLogoutAppeFinanceH(arrStr(0), arrStr(1))
                        Case "HTML023"
                            strRes = _biz.GetTotalScanHtml5(arrStr(0), Key)
                        Case "HTML024"
                            strRes = _biz.GetIndustrySectorTotalScanHtml5()
                        Case "HTML025"
                            strRes = _biz.GetTotalScanHtml5StartUp(arrStr)
                        ' A single field is paired with "".
                        Case "HTML026"
                            If arrStr.Length <= 1 Then
                                strRes = _biz.SetCustomizeTemplateMobile(arrStr(0), "")
                            Else
                                strRes = _biz.SetCustomizeTemplateMobile(arrStr(0), arrStr(1))
                            End If
                        Case "HTML027"
                            strRes = _biz.GetCustomizeTemplateMobile(arrStr(0), arrStr(1))
                        Case "HTML028"
                            strRes = _biz.GetQuarterFinancialMobile(arrStr(0), arrStr(1))
                        Case "HTML030"
                            strRes = _biz.GetAuthenBySTI(arrStr(0), arrStr(1))
                        Case "HTML031"
                            strRes = _biz.GetElementForTotalScan()
                        ' Session-exempt in Html5ReturnValue; fields 0 to 4 are required.
                        Case "HTML032"
                            strRes = _biz.GetAuthenticationAppeFinanceHSingleSignOn(arrStr(0), arrStr(1), arrStr(2), arrStr(3), arrStr(4))
                        Case "HTML033"
                            strRes = _biz.VertifyMobileHDi2Trade(arrStr(0))
                        Case "HTML034"
                            strRes = _biz.CheckMobileHDAuthentication(arrStr(0), arrStr(1))
                        Case "HTML035"
                            strRes = _biz.GetIndexBoard_norlaNia(arrStr(0))

                        Case "HTML036"
                            strRes = _biz.GetFundFlowHighChart(arrStr(0))
                        Case "HTML037"
                            strRes = _biz.GetInvestorType()
                        ' More than seven fields pass fields 6 and 7. Six or seven fields pass
                        ' field 5 as a Boolean with empty 6 and 7. Five or fewer default field 5
                        ' to True, but fields 0 to 4 are still required.
                        Case "HTML038"
                            If arrStr.Length > 7 Then
                                strRes = _biz.GetNewsContentnorlaNia(arrStr(0), arrStr(1), arrStr(2), arrStr(3), arrStr(4), CType(arrStr(5), Boolean), arrStr(6), arrStr(7))
                            ElseIf arrStr.Length > 5 Then
                                strRes = _biz.GetNewsContentnorlaNia(arrStr(0), arrStr(1), arrStr(2), arrStr(3), arrStr(4), CType(arrStr(5), Boolean), "", "")
                            Else
                                strRes = _biz.GetNewsContentnorlaNia(arrStr(0), arrStr(1), arrStr(2), arrStr(3), arrStr(4), True, "", "")
                            End If

                        ' intAddSec stays 0, so this result is never stored. The read here hits
                        ' only if something else inserted an entry under the same key and casing.
                        Case "HTML039"
                            Dim strDataCache As String = ""

                            Try
                                strDataCache = Context.Cache(tmpKey)
                            Catch ex As Exception

                            End Try

                            If strDataCache <> "" Then
                                strRes = strDataCache
                            Else
                                strRes = _biz.GetLastVideoOnMobileNew()
                                intAddSec = 0
                            End If
                        Case "HTML040"
                            If arrStr.Length = 2 Then
                                strRes = _biz.GetSymbolAutoCompletnorlaNia(arrStr(0), arrStr(1))
                            Else
                                strRes = _biz.GetSymbolAutoCompletnorlaNia(arrStr(0), "")
                            End If
                        ' An empty field 0 gives False; otherwise the field must be Boolean text.
                        Case "HTML041"
                            If arrStr(0) <> "" Then
                                strRes = _biz.GetBrokerListFornorlaNia(CType(arrStr(0), Boolean))
                            Else
                                strRes = _biz.GetBrokerListFornorlaNia(False)
                            End If

                        Case "HTML042"
                            If arrStr.Length >= 2 Then
                                strRes = _biz.GetHTML5PriceInfo(arrStr(0), arrStr(1))
                            Else
                                strRes = _biz.GetHTML5PriceInfo(arrStr(0), "")
                            End If

                        Case "HTML044"
                            If arrStr.Length >= 3 Then
                                strRes = _biz.GetRankingPatternId(arrStr(0), arrStr(1), arrStr(2))
                            Else
                                strRes = _biz.GetRankingPatternId(arrStr(0), arrStr(1), "")
                            End If

                        Case "HTML045"
                            strRes = _biz.GetWebSocketIpPortFornorlaNia(arrStr(0), arrStr(1), arrStr(2))

                        ' The dashboard number defaults to 1 when field 0 is empty; otherwise the
                        ' field must be integer text.
                        Case "HTML046"
                            If arrStr.Length >= 1 AndAlso arrStr(0) <> "" Then
                                strRes = _biz.GetDashBoard(CType(arrStr(0), Integer))
                            Else
                                strRes = _biz.GetDashBoard(1)
                            End If

                        ' Field 0 is encrypted with a fixed literal as the second argument. Field
                        ' 1 is optional.
                        Case "HTML047"
                            If arrStr.Length > 1 Then
                                strRes = _biz.EncryptNewsId(arrStr(0), "obviNex", arrStr(1))
                            Else
                                strRes = _biz.EncryptNewsId(arrStr(0), "obviNex", "")
                            End If
                        Case "HTML048"
                            strRes = _biz.GetTextEndOfDay()

                        Case "HTML049"
                            strRes = _biz.GetMyListData(arrStr(0), arrStr(1))

                        Case "HTML050"
                            strRes = _biz.getNotification(arrStr(0))

                        ' A lone empty field returns "" without registering anything. With two to
                        ' four fields, fields 0 to 2 are required and 3 and 4 default to "".
                        Case "HTML051"

                            If arrStr.Length = 1 AndAlso arrStr(0).Trim() = "" Then
                                strRes = ""
                            Else
                                If arrStr.Length > 4 Then
                                    strRes = _biz.SetDeviceTokenIdForPushNotification(arrStr(0), arrStr(1), arrStr(2), arrStr(3), arrStr(4))
                                Else
                                    strRes = _biz.SetDeviceTokenIdForPushNotification(arrStr(0), arrStr(1), arrStr(2), "", "")
                                End If
                            End If
                        Case "HTML052"
                            strRes = _biz.GetDeviceTokenId(arrStr(0))


                        Case "HTML053"
                            strRes = _biz.AddAnnouceTopic(arrStr(0))
                        Case "HTML054"
                            strRes = _biz.StampLogUsernorlaNia(arrStr(0), arrStr(1))
                        Case "HTML055"
                            strRes = _biz.GetLastTradingDay()

                        Case "HTML056"
                            strRes = _biz.GetFeaturesAppnorlaNia(arrStr(0), arrStr(1))

                        Case "HTML057"
                            strRes = _biz.GetUrleFinTradeForNorlaNia()
                        Case "HTML058"
                            strRes = _biz.GetNotificationCombobox(arrStr(0))
                        Case "HTML059"
                            If arrStr.Length > 7 Then
                                strRes = _biz.SetConditionNotification(arrStr(0), arrStr(1), arrStr(2), arrStr(3), arrStr(4), arrStr(5), arrStr(6), arrStr(7))
                            Else
                                strRes = _biz.SetConditionNotification(arrStr(0), arrStr(1), arrStr(2), arrStr(3), arrStr(4), arrStr(5), arrStr(6), "")
                            End If


                        Case "HTML060"
                            strRes = _biz.DeleteConditionNotification(arrStr(0))
                        Case "HTML061"
                            strRes = _biz.GetListNotificationSymbol(arrStr(0))
                        Case "HTML062"
                            strRes = _biz.GetListNotificationType(arrStr(0))
                        Case "HTML063"
                            strRes = _biz.SetReceiveNotification(arrStr(0), arrStr(1), arrStr(2))
                        Case "HTML064"
                            strRes = _biz.GetNewsNotification(arrStr(0))
                        Case "HTML065"
                            strRes = _biz.GetVideoNotification(arrStr(0))
                        Case "HTML066"
                            strRes = _biz.GetInfomationNotification(arrStr(0))
                        Case "HTML067"
                            strRes = _biz.GetNotificationDisplay(arrStr(0))
                        ' "HTML068" has no body and returns "".
                        Case "HTML068"

                        Case "HTML069"
                            strRes = _biz.StampLogUserSTI(arrStr(0), arrStr(1), arrStr(2), arrStr(3), arrStr(4))
                        Case "HTML070"
                            strRes = _biz.getASSETROADE(arrStr(0))

                        ' Defaults fill from the right: type "CODE39", then width "300", then
                        ' "80". Example: a single field "A1" calls GetBarCodeImage("A1", "CODE39",
                        ' "300", "80").
                        Case "BARCODE"

                            If arrStr.Length >= 4 Then
                                strRes = _biz.GetBarCodeImage(arrStr(0), arrStr(1), arrStr(2), arrStr(3))
                            ElseIf arrStr.Length >= 3 Then
                                strRes = _biz.GetBarCodeImage(arrStr(0), arrStr(1), arrStr(2), "80")
                            ElseIf arrStr.Length >= 2 Then
                                strRes = _biz.GetBarCodeImage(arrStr(0), arrStr(1), "300", "80")
                            ElseIf arrStr.Length >= 1 Then
                                strRes = _biz.GetBarCodeImage(arrStr(0), "CODE39", "300", "80")
                            End If


                        Case "HTML071"
                            strRes = _biz.GetBidOffernorlaNia(arrStr(0))

                        ' The literal "(null)" in fields 4 and 5 becomes "". Field 6 becomes 0,
                        ' stored as the text "0" because the array holds Strings, when it is
                        ' "(null)" or empty. Fields 0 to 6 are therefore required.
                        Case "HTML072"
                            If arrStr(4).Trim() = "(null)" Then arrStr(4) = "" 'สำหรับ tfex
                            If arrStr(5).Trim() = "(null)" Then arrStr(5) = "" 'สำหรับ tfex

                            If arrStr(6).Trim() = "(null)" OrElse arrStr(6).Trim() = "" Then arrStr(6) = 0 'สำหรับ tfex

                            ' Only a field 7 of exactly lowercase "tf" routes to
                            ' GetVolumeAtPriceTFEX. Anything else, or no field 7, goes to
                            ' GetValueAnalysis with the same seven fields.
                            If arrStr.Length > 7 AndAlso arrStr(7) = "tf" Then
                                strRes = _biz.GetVolumeAtPriceTFEX(arrStr(0), arrStr(1), arrStr(2), arrStr(3), arrStr(4), arrStr(5), arrStr(6))
                            Else

                                strRes = _biz.GetValueAnalysis(arrStr(0), arrStr(1), arrStr(2), arrStr(3), arrStr(4), arrStr(5), arrStr(6))
                            End If
                        Case "HTML073"
                            strRes = _biz.GetValueAnalysisDay(arrStr(0))

                        ' Field 2 must be Boolean text; the last two arguments are always Nothing
                        ' here.
                        Case "HTML074"
                            strRes = _biz.GetFGScoreNew(arrStr(0), arrStr(1), CType(arrStr(2), Boolean), Nothing, Nothing)

                        Case "HTML075"
                            strRes = _biz.GetSymbolNotGetRealTime()

                        Case "HTML076"
                            strRes = _biz.CheckMobileHDAuthenticationForLineCoach(arrStr(0), arrStr(1))
                        Case "HTML077"
                            strRes = _biz.VertifyMobileHDi2TradeForLineCoach(arrStr(0))

                        Case "HTML078"
                            strRes = _biz.GetRightAndBenefits(arrStr(0))

                        Case "HTML079"
                            strRes = _biz.GetCalendarBenefits(arrStr(0), arrStr(1), arrStr(2))

                        Case "HTML080"
                            If arrStr.Length = 2 Then
                                strRes = _biz.GetTemplateGraph(arrStr(0), arrStr(1))
                            Else
                                strRes = _biz.GetTemplateGraph(arrStr(0), "1")
                            End If

                        Case "HTML081"
                            If arrStr.Length = 4 Then
                                strRes = _biz.SaveTemplateGraph(arrStr(0), arrStr(1), arrStr(2), arrStr(3))
                            Else
                                strRes = _biz.SaveTemplateGraph(arrStr(0), arrStr(1), arrStr(2), "")
                            End If
                        Case "HTML082"
                            strRes = _biz.DeleteTemplateGraph(arrStr(0), arrStr(1))

                        Case "HTML083"
                            strRes = _biz.GetDescriptionCalendarBenefits(arrStr(0), arrStr(1), arrStr(2))

                        ' A single field never calls the business layer: empty or not, the result
                        ' stays "". With two fields, field 2 is still read and throws.
                        Case "HTML084"
                            If arrStr.Length = 1 Then
                                If arrStr(0) = "" Then
                                    strRes = ""
                                End If
                            Else
                                'กรณี Old and New Dividend
                                strRes = _biz.GetDividendForTordanoTrade(arrStr(0), arrStr(1), arrStr(2))
                            End If
                        ' More than one field requires fields 0 to 9. A single field fills the
                        ' rest with "".
                        Case "HTML085"

                            If arrStr.Length > 1 Then
                                strRes = _biz.GetNewsContentReadNew(arrStr(0), arrStr(1), arrStr(2), arrStr(3), arrStr(4), arrStr(5), arrStr(6), arrStr(7), arrStr(8), arrStr(9))
                            Else
                                strRes = _biz.GetNewsContentReadNew(arrStr(0), "", "", "", "", "", "", "", "", "")
                            End If

                        ' Field 5 is an optional TypeConcurrent value. Without it, a fixed member
                        ' is used.
                        Case "HTML086"
                            If arrStr.Length >= 6 Then
                                strRes = _biz.CheckAuthenBrokerVerifyTordanoSimulate(arrStr(0), arrStr(1), arrStr(2), arrStr(3), arrStr(4), CType(arrStr(5), BizDLL.TypeConcurrent))
                            Else
                                strRes = _biz.CheckAuthenBrokerVerifyTordanoSimulate(arrStr(0), arrStr(1), arrStr(2), arrStr(3), arrStr(4), BizDLL.TypeConcurrent.obviNexApp)
                            End If
                        Case "HTML086_NEW_2023"
                            strRes = _biz.CheckAuthenBrokerVerifyTordanoSimulateNewForTradeMan(arrStr(0), arrStr(1), arrStr(2), arrStr(3), arrStr(4))

                        Case "HTML087"
                            strRes = _biz.Log_NorlaNiaUserUsage(arrStr(0))

                        Case "HTML088"
                            strRes = _biz.AcceptTermByType(arrStr(0), arrStr(1))

                        Case "HTML089"
                            strRes = _biz.CheckTermLogin(arrStr(0))

                        Case "HTML090"
                            strRes = _biz.CheckTermApp(arrStr(0))

                        Case "HTML091"
                            strRes = _biz.CreatePinCode(arrStr(0))
                        ' "HTML092" has no body and returns "".
                        Case "HTML092"

                        Case "HTML093"
                            strRes = _biz.CheckActivePinCode(arrStr(0))

                        Case "HTML094"
                            strRes = _biz.CheckPinCodeNew(arrStr(0))

                        Case "HTML095"
                            strRes = _biz.DeletePin(arrStr(0))

                        Case "HTML096"
                            strRes = _biz.KeepLogUserUsageCache(arrStr(0))

                        Case "HTML097"
                            strRes = _biz.InsertLogToCassandra()

                        Case "HTML098"
                            strRes = _biz.getAllBrokerName()

                        Case "HTML099"
                            If arrStr.Length = 4 Then
                                strRes = _biz.GetFundOverview(arrStr(0), arrStr(1), arrStr(2), arrStr(3))
                            Else
                                strRes = _biz.GetFundOverview(arrStr(0), arrStr(1), arrStr(2), "")
                            End If
                        Case "HTML100"
                            strRes = _biz.getListAssetAndFundType(arrStr(0))

                        Case "HTML101"
                            If arrStr.Length = 5 Then
                                strRes = _biz.getDailyPriceFund(arrStr(0), arrStr(1), arrStr(2), arrStr(3), arrStr(4))
                            Else
                                strRes = _biz.getDailyPriceFund(arrStr(0), arrStr(1), arrStr(2), arrStr(3), "")
                            End If

                        Case "HTML102"
                            strRes = _biz.getFundFollowing(arrStr(0))

                        ' Only counts of 2 and 5 call the business layer; any other count returns
                        ' "".
                        Case "HTML103"
                            If arrStr.Length = 2 Then
                                strRes = _biz.getDetailFund(arrStr(0), arrStr(1), "", "", "")
                            ElseIf arrStr.Length = 5 Then
                                strRes = _biz.getDetailFund(arrStr(0), arrStr(1), arrStr(2), arrStr(3), arrStr(4))
                            End If

                        Case "HTML104"
                            strRes = _biz.addFollowing(arrStr(0), arrStr(1), arrStr(2))

                        Case "HTML105"
                            strRes = _biz.unFollowing(arrStr(0), arrStr(1), arrStr(2))

                        Case "HTML106"
                            strRes = _biz.getFundTextDetail(arrStr(0))

                        Case "HTML107"
                            strRes = _biz.getFundRanking(arrStr(0), arrStr(1), arrStr(2), arrStr(3), arrStr(4))

                        Case "HTML108"
                            strRes = _biz.getSelectionRanking(arrStr(0))

                        ' The second field defaults to the text "false", not a Boolean.
                        Case "HTML109"
                            If arrStr.Length < 2 Then
                                strRes = _biz.getNotificationFund(arrStr(0), "false")
                            ElseIf arrStr.Length >= 2 Then
                                strRes = _biz.getNotificationFund(arrStr(0), arrStr(1))
                            End If

                        Case "HTML110"
                            strRes = _biz.getFundAutoComplete()
                        ' Each of these order and account commands builds a new RequestCommand
                        ' around the shared _biz. They see the request fields set at the top of
                        ' this method, and nothing is kept between calls.
                        Case "HTML111"
                            Dim solveRen As New solveRen.RequestCommand(_biz)
                            strRes = solveRen.Logout(arrStr(0))

                        Case "HTML112"
                            Dim solveRen As New solveRen.RequestCommand(_biz)
                            strRes = solveRen.SendOrder(arrStr(0))

                        Case "HTML113"
                            Dim solveRen As New solveRen.RequestCommand(_biz)
                            strRes = solveRen.CancelOrder(arrStr(0))

                        Case "HTML114"
                            Dim solveRen As New solveRen.RequestCommand(_biz)
                            strRes = solveRen.ViewOrder(arrStr(0))

                        Case "HTML115"
                            Dim solveRen As New solveRen.RequestCommand(_biz)
                            strRes = solveRen.ViewOrderInfo(arrStr(0))

                        Case "HTML116"
                            Dim solveRen As New solveRen.RequestCommand(_biz)
                            strRes = solveRen.ViewCustomerInfo(arrStr(0))

                        Case "HTML117"
                            Dim solveRen As New solveRen.RequestCommand(_biz)
                            strRes = solveRen.ViewCustomerProjectedProfitLoss(arrStr(0))
                        Case "HTML118"
                            Dim solveRen As New solveRen.RequestCommand(_biz)
                            strRes = solveRen.ViewCustomerConfirmSummary(arrStr(0))
                        Case "HTML119"
                            Dim solveRen As New solveRen.RequestCommand(_biz)
                            strRes = solveRen.GetSymbolSpreadPrice(arrStr(0))
                        Case "HTML120"
                            Dim solveRen As New solveRen.RequestCommand(_biz)
                            strRes = solveRen.RequestOTP(arrStr(0))
                        Case "HTML121"
                            Dim solveRen As New solveRen.RequestCommand(_biz)
                            strRes = solveRen.VerifyOTP(arrStr(0))

                        Case "HTML122"
                            Dim solveRen As New solveRen.RequestCommand(_biz)
                            strRes = solveRen.ViewCustomerCreditByStock(arrStr(0))
                        Case "HTML123"
                            Dim solveRen As New solveRen.RequestCommand(_biz)
                            strRes = solveRen.ViewOrderByOrderNo(arrStr(0))

                        Case "HTML124"
                            Dim solveRen As New solveRen.RequestCommand(_biz)
                            strRes = solveRen.GetDataBuySell(arrStr(0))

                        Case "HTML125"
                            Dim solveRen As New solveRen.RequestCommand(_biz)
                            strRes = solveRen.SavePushAccount(arrStr(0), "")
                        Case "HTML020_BUY_SELL"
                            strRes = _biz.GetAuthenticationAppeFinanceHBuySell(arrStr(0))
                        Case "HTML_NEW_DESIGN_0001"
                            If arrStr.Length >= 2 Then
                                strRes = _biz.GetChartDataForMarketSet(arrStr(0), arrStr(1))
                            Else
                                strRes = _biz.GetChartDataForMarketSet(arrStr(0), "true")
                            End If

                        ' With a single field, fixed defaults are used, including the number
                        ' 10000. With two or more fields, fields 0 to 7 are all required and
                        ' passed as text.
                        Case "HTML_NEW_DESIGN_0002"
                            If arrStr Is Nothing OrElse arrStr.Length <= 1 Then
                                strRes = _biz.GetMarketRanking(arrStr(0), 10000, "", "", "", "", True, ">=")
                            Else
                                strRes = _biz.GetMarketRanking(arrStr(0), arrStr(1), arrStr(2), arrStr(3), arrStr(4), arrStr(5), arrStr(6), arrStr(7))
                            End If

                        Case "HTML_NEW_DESIGN_0003"
                            strRes = _biz.GetMarketDataTfexList(arrStr(0))

                        Case "HTML_NEW_DESIGN_0004"
                            If arrStr.Length >= 2 Then
                                strRes = _biz.GetChartDataForMarketTfex(arrStr(0), arrStr(1))
                            Else
                                strRes = _biz.GetChartDataForMarketTfex(arrStr(0), "true")
                            End If
                        ' Exactly two fields get "true" and "false" for positions 2 and 3. Four or
                        ' more fields pass all four. Three fields get "false" for position 3. One
                        ' field also gets "true" for position 1.
                        Case "HTML_NEW_DESIGN_0005"
                            If arrStr.Length = 2 Then
                                strRes = _biz.GetNewQuoteSymbol(arrStr(0), arrStr(1), "true", "false")
                            ElseIf arrStr.Length > 3 Then
                                strRes = _biz.GetNewQuoteSymbol(arrStr(0), arrStr(1), arrStr(2), arrStr(3))
                            ElseIf arrStr.Length > 2 Then
                                strRes = _biz.GetNewQuoteSymbol(arrStr(0), arrStr(1), arrStr(2), "false")
                            Else
                                strRes = _biz.GetNewQuoteSymbol(arrStr(0), "true", "true", "false")
                            End If
                        ' Field 0, trimmed and lowercased, picks the variant: "new_last" and
                        ' "graph" have dedicated calls, empty uses the full list, and any other
                        ' value uses the short list. The original, untrimmed field is what gets
                        ' passed.
                        Case "HTML_NEW_DESIGN_0006"
                            Dim shortCategory As String = arrStr(0).Trim().ToLower()
                            If shortCategory = "" OrElse shortCategory = "new_last" OrElse shortCategory = "graph" Then
                                If shortCategory = "new_last" Then
                                    strRes = _biz.GetListOfSymbolForNewDashboardShortLastPrice(arrStr(0))
                                ElseIf shortCategory = "graph" Then
                                    strRes = _biz.GetOnlyListOfSymbolForDashboard()
                                Else
                                    strRes = _biz.GetListOfSymbolForNewDashboard(arrStr(0))
                                End If
                            Else
                                strRes = _biz.GetListOfSymbolForNewDashboardShort(arrStr(0))
                            End If

                        Case "HTML_NEW_DESIGN_0007"
                            If arrStr.Length >= 3 Then
                                strRes = _biz.GetMoreSettings(arrStr(0), CType(arrStr(1), Boolean), arrStr(2))
                            ElseIf arrStr.Length >= 2 Then
                                strRes = _biz.GetMoreSettings(arrStr(0), CType(arrStr(1), Boolean), "")
                            Else
                                strRes = _biz.GetMoreSettings(arrStr(0), False, "")
                            End If
                        Case "HTML_NEW_DESIGN_0008"
                            If arrStr.Length >= 3 Then
                                strRes = _biz.UpdateMoreSettings(arrStr(0), CType(arrStr(1), Boolean), arrStr(2))
                            ElseIf arrStr.Length >= 2 Then
                                strRes = _biz.UpdateMoreSettings(arrStr(0), CType(arrStr(1), Boolean), "")
                            Else
                                strRes = _biz.UpdateMoreSettings(arrStr(0), False, "")
                            End If
                        ' With fewer than two fields nothing is called and the result is "". The
                        ' language defaults to "th" and the flag to False.
                        Case "HTML_NEW_DESIGN_0009"
                            If arrStr.Length >= 4 Then
                                strRes = _biz.GetCheckMobileApplication(arrStr(0), arrStr(1), arrStr(2), CType(arrStr(3), Boolean))
                            ElseIf arrStr.Length >= 3 Then
                                strRes = _biz.GetCheckMobileApplication(arrStr(0), arrStr(1), arrStr(2), False)
                            ElseIf arrStr.Length >= 2 Then
                                strRes = _biz.GetCheckMobileApplication(arrStr(0), arrStr(1), "th", False)
                            End If
                        Case "HTML_NEW_DESIGN_0010"
                            strRes = _biz.GetRiskEstimateMasterQuestion(arrStr(0))
                        ' Each missing trailing field becomes "", except that with a single field
                        ' the second argument defaults to "1D".
                        Case "HTML_NEW_DESIGN_0011"
                            If arrStr.Length >= 9 Then
                                strRes = _biz.GetFundScreener(arrStr(0), arrStr(1), arrStr(2), arrStr(3), arrStr(4), arrStr(5), arrStr(6), arrStr(7), arrStr(8))
                            ElseIf arrStr.Length >= 8 Then
                                strRes = _biz.GetFundScreener(arrStr(0), arrStr(1), arrStr(2), arrStr(3), arrStr(4), arrStr(5), arrStr(6), arrStr(7), "")
                            ElseIf arrStr.Length >= 7 Then
                                strRes = _biz.GetFundScreener(arrStr(0), arrStr(1), arrStr(2), arrStr(3), arrStr(4), arrStr(5), arrStr(6), "", "")
                            ElseIf arrStr.Length >= 6 Then
                                strRes = _biz.GetFundScreener(arrStr(0), arrStr(1), arrStr(2), arrStr(3), arrStr(4), arrStr(5), "", "", "")
                            ElseIf arrStr.Length >= 5 Then
                                strRes = _biz.GetFundScreener(arrStr(0), arrStr(1), arrStr(2), arrStr(3), arrStr(4), "", "", "", "")
                            ElseIf arrStr.Length >= 4 Then
                                strRes = _biz.GetFundScreener(arrStr(0), arrStr(1), arrStr(2), arrStr(3), "", "", "", "", "")
                            ElseIf arrStr.Length >= 3 Then
                                strRes = _biz.GetFundScreener(arrStr(0), arrStr(1), arrStr(2), "", "", "", "", "", "")
                            ElseIf arrStr.Length >= 2 Then
                                strRes = _biz.GetFundScreener(arrStr(0), arrStr(1), "", "", "", "", "", "", "")
                            Else
                                strRes = _biz.GetFundScreener(arrStr(0), "1D", "", "", "", "", "", "", "")
                            End If

                        Case "HTML_NEW_DESIGN_0012"
                            strRes = _biz.GetFundSimulatePlanData(arrStr(0), arrStr(1))
                        Case "HTML_NEW_DESIGN_0013"
                            If arrStr.Length >= 7 Then
                                strRes = _biz.FundSimulatePlanSaveBuy(arrStr(0), arrStr(1), arrStr(2), arrStr(3), arrStr(4), arrStr(5), arrStr(6))
                            Else
                                strRes = _biz.FundSimulatePlanSaveBuy(arrStr(0), arrStr(1), arrStr(2), arrStr(3), arrStr(4), arrStr(5), "")
                            End If

                        Case "HTML_NEW_DESIGN_0014"
                            strRes = _biz.GetMyFundSimulatePlanPortfolio(arrStr(0))
                        Case "HTML_NEW_DESIGN_0015"
                            strRes = _biz.SaveRiskEstimateQuestion(arrStr(0), arrStr(1))
                        Case "HTML_NEW_DESIGN_0016"
                            strRes = _biz.GetRiskEstimateQuestionByUserId(arrStr(0))

                        Case "HTML_NEW_DESIGN_0017"
                            strRes = _biz.GetFundSimulatePlanSymbolDetail(arrStr(0), arrStr(1), arrStr(2))
                        Case "HTML_NEW_DESIGN_0018"
                            strRes = _biz.EditFundSimulatePlanSaveSymbol(arrStr(0), arrStr(1), arrStr(2), arrStr(3), arrStr(4), arrStr(5))

                        Case "HTML_NEW_DESIGN_0019"
                            strRes = _biz.DeleteFundSimulatePlanSimulateSymbol(arrStr(0), arrStr(1))

                        Case "HTML_NEW_DESIGN_0020"
                            strRes = _biz.GetFundSimulatePlanDataForEdit(arrStr(0), arrStr(1), arrStr(2))
                        Case "BACK_OFFICE_0001"
                            strRes = _biz.KeepLogFundRanking(arrStr(0))
                        Case "BACK_OFFICE_0002"
                            strRes = _biz.GetLogFundRanking()
                        ' "short" or "new", trimmed and in any case, selects the short symbol
                        ' list. Anything else, including empty, selects the full list.
                        Case "STOCK_CHART_X_0001"
                            Dim shortCategory As String = arrStr(0).Trim().ToLower()
                            If (shortCategory <> "" AndAlso shortCategory = "short") OrElse shortCategory = "new" Then
                                strRes = _biz.GetStockChartXSymbolShort(arrStr(0))
                            Else
                                strRes = _biz.GetStockChartXSymbol(arrStr(0))
                            End If

                        Case "HTML_NEW_DESIGN_0021"
                            strRes = _biz.GetSymbolsFund(arrStr(0))
                        Case "HTML_NEW_DESIGN_0022"
                            strRes = _biz.GetFundDividendHistory(arrStr(0), arrStr(1), arrStr(2))

                        Case "HTML_NEW_DESIGN_0023"
                            If arrStr.Length = 2 Then
                                strRes = _biz.GetTemplateGraphNew(arrStr(0), arrStr(1))
                            Else
                                strRes = _biz.GetTemplateGraphNew(arrStr(0), "1")
                            End If

                        Case "HTML_NEW_DESIGN_0024"
                            If arrStr.Length = 4 Then
                                strRes = _biz.SaveTemplateGraphNew(arrStr(0), arrStr(1), arrStr(2), arrStr(3))
                            Else
                                strRes = _biz.SaveTemplateGraphNew(arrStr(0), arrStr(1), arrStr(2), "")
                            End If

                        Case "HTML_NEW_DESIGN_0025"
                            strRes = _biz.DeleteTemplateGraphNew(arrStr(0), arrStr(1))
                        Case "HTML_NEW_DESIGN_0026"
                            strRes = _biz.GetBubbleGraph(arrStr(0))

                        ' Seven fields are required, and fields 2 and 6 must be Boolean text.
                        Case "HTML_NEW_DESIGN_0027"
                            strRes = _biz.GetMylistFavoriteSymbol(arrStr(0), arrStr(1), CType(arrStr(2), Boolean), arrStr(3), arrStr(4), arrStr(5), CType(arrStr(6), Boolean))

                        Case "HTML_NEW_DESIGN_0028"
                            strRes = _biz.GetMylistFavoriteName(arrStr(0))

                        ' The favourite-symbol commands share one rule. Field 1 here, or field 2
                        ' in the four-argument forms, is an optional Boolean defaulting to False.
                        ' The final argument falls back to a fixed literal when the caller omits
                        ' it.
                        Case "HTML_NEW_DESIGN_0029"
                            If arrStr.Length >= 3 Then
                                strRes = _biz.GetFavoliteSymbol(arrStr(0), CType(arrStr(1), Boolean), arrStr(2))
                            ElseIf arrStr.Length >= 2 Then
                                strRes = _biz.GetFavoliteSymbol(arrStr(0), CType(arrStr(1), Boolean), "Superior")
                            Else
                                strRes = _biz.GetFavoliteSymbol(arrStr(0), False, "Superior")
                            End If

                        Case "HTML_NEW_DESIGN_0030"
                            If arrStr.Length >= 4 Then
                                strRes = _biz.GetSearchSymbol(arrStr(0), arrStr(1), CType(arrStr(2), Boolean), arrStr(3))
                            ElseIf arrStr.Length >= 3 Then
                                strRes = _biz.GetSearchSymbol(arrStr(0), arrStr(1), CType(arrStr(2), Boolean), "Superior")
                            Else
                                strRes = _biz.GetSearchSymbol(arrStr(0), arrStr(1), False, "Superior")
                            End If

                        Case "HTML_NEW_DESIGN_0031"
                            If arrStr.Length >= 4 Then
                                strRes = _biz.InsertFavoriteSymbol(arrStr(0), arrStr(1), CType(arrStr(2), Boolean), arrStr(3))
                            ElseIf arrStr.Length >= 3 Then
                                strRes = _biz.InsertFavoriteSymbol(arrStr(0), arrStr(1), CType(arrStr(2), Boolean), "Superior")
                            Else
                                strRes = _biz.InsertFavoriteSymbol(arrStr(0), arrStr(1), False, "Superior")
                            End If

                        Case "HTML_NEW_DESIGN_0032"
                            If arrStr.Length >= 4 Then
                                strRes = _biz.DeleteFavoriteSymbol(arrStr(0), arrStr(1), CType(arrStr(2), Boolean), arrStr(3))
                            ElseIf arrStr.Length >= 3 Then
                                strRes = _biz.DeleteFavoriteSymbol(arrStr(0), arrStr(1), CType(arrStr(2), Boolean), "Superior")
                            Else
                                strRes = _biz.DeleteFavoriteSymbol(arrStr(0), arrStr(1), False, "Superior")
                            End If

                        ' A fresh RequestCommand is built on _biz for each request. The menu
                        ' call's third field is an optional Boolean that defaults to False.
                        Case "HTML_NEW_DESIGN_0033"
                            Dim totalScan As New TotalScan_norlaNia.RequestCommand(_biz)
                            If arrStr.Length >= 3 Then
                                strRes = totalScan.GetTotalScanMenu_2023(arrStr(0), arrStr(1), CType(arrStr(2), Boolean))
                            Else
                                strRes = totalScan.GetTotalScanMenu_2023(arrStr(0), arrStr(1), False)
                            End If

                        Case "HTML_NEW_DESIGN_0034"
                            Dim totalScan As New TotalScan_norlaNia.RequestCommand(_biz)
                            strRes = totalScan.GetTotalscan_2023(arrStr(0), arrStr(1))

                        Case "HTML_NEW_DESIGN_0035"
                            If arrStr.Length >= 3 Then
                                strRes = _biz.GetFavoliteSymbolStartUp(arrStr(0), CType(arrStr(1), Boolean), arrStr(2))
                            ElseIf arrStr.Length >= 2 Then
                                strRes = _biz.GetFavoliteSymbolStartUp(arrStr(0), CType(arrStr(1), Boolean), "Superior")
                            Else
                                strRes = _biz.GetFavoliteSymbolStartUp(arrStr(0), False, "Superior")
                            End If

                        ' The market request object is created per call around the shared _biz.
                        Case "HTML_NEW_DESIGN_0036"
                            Dim reqMarket As New Market.RequestCommand(_biz)
                            strRes = reqMarket.GetMarketData(arrStr(0))


                        Case "HTML_NEW_DESIGN_0037"
                            strRes = _biz.GetTradeJson(arrStr(0))

                        Case "HTML_NEW_DESIGN_0038"
                            If arrStr.Length >= 4 Then
                                strRes = _biz.InsertFavoriteSymbolList(arrStr(0), arrStr(1), CType(arrStr(2), Boolean), arrStr(3))
                            ElseIf arrStr.Length >= 3 Then
                                strRes = _biz.InsertFavoriteSymbolList(arrStr(0), arrStr(1), CType(arrStr(2), Boolean), "Superior")
                            Else
                                strRes = _biz.InsertFavoriteSymbolList(arrStr(0), arrStr(1), False, "Superior")
                            End If

                        Case "HTML_NEW_DESIGN_0039"
                            strRes = _biz.GetUserPackage(arrStr(0))

                        ' The template commands each build a new RequestCommand on _biz and pass
                        ' only field 0.
                        Case "HTML_NEW_DESIGN_0040"
                            Dim template As New Template.RequestCommand(_biz)
                            strRes = template.GetAllNewTemplate(arrStr(0))

                        Case "HTML_NEW_DESIGN_0041"
                            Dim template As New Template.RequestCommand(_biz)
                            strRes = template.InsertFavoriteTemplate(arrStr(0))

                        Case "HTML_NEW_DESIGN_0042"
                            Dim template As New Template.RequestCommand(_biz)
                            strRes = template.DeleteFavoriteTemplate(arrStr(0))

                    End Select


                Else
                    ' Reached only when Cmd contains a comma.
                    strRes = ""
                End If

                ' Insert replaces any existing entry under tmpKey with an absolute expiry of now
                ' plus intAddSec and no sliding expiry, so later reads do not extend it. Example:
                ' intAddSec 15 keeps the entry for 15 seconds from this request. Empty results are
                ' stored too but count as misses when read. Insert failures are ignored, and the
                ' result is still returned.
                If intAddSec > 0 Then
                    Try
                        Context.Cache.Insert(tmpKey, strRes, Nothing, System.DateTime.Now.AddSeconds(intAddSec), System.TimeSpan.Zero)
                    Catch exo As Exception

                    End Try
                End If

                ' Compression runs after caching, so the cache keeps uncompressed text that both
                ' plain and "#" requests can reuse. The caller's key is handed to CompressData
                ' together with the text.
                If isCompress Then
                    strRes = _biz.CompressData(strRes, Key)
                End If
                Return strRes
            Else
                strRes = ""
                ' Rejected keys get this fixed text, which is neither cached nor compressed.
                Return "Key Error"
            End If
        Catch ex As Exception
            ' Any exception inside the Try ends here: rewrapped ones from "032" and "048",
            ' conversion failures from malformed fields, and business errors. Each is logged and
            ' returned as "[Return Value] " plus the message. When the call came through
            ' Html5ReturnValue, this text is passed through as the result unless the expiry flag
            ' was set.
            _biz.DetectErrorMsg(ex, MethodBase.GetCurrentMethod.ToString & " : " & ex.Message)
            Return "[Return Value] " & ex.Message

        End Try

    End Function


End Class
