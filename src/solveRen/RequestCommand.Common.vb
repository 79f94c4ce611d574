Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.ComponentModel
Imports System.Xml.Serialization
Imports System.Collections.Generic
Imports Newtonsoft.Json.Linq
Imports Newtonsoft.Json
Imports RestSharp
Imports OnlineAsset.Libraries.Database
Imports System.Net

Namespace solveRen

    Partial Public Class RequestCommand
        ''' <summary>
        ''' Relays mobile-client requests to a broker trading API. SavePushAccount takes a JSON
        ''' string, which is Base64 when the flag is Y, and decodes it with DecryptData, then checks
        ''' the required fields. It wraps the data in a WebMethod/Data/AuthenKey envelope and POSTs
        ''' it with RestSharp to a per-broker URL. Get_API_URL finds that URL in a MySQL table and
        ''' keeps the whole broker map in the ASP.NET cache for five minutes. The reply's encrypted
        ''' payload is decrypted into a result object with status, msg, data and timestamps, which
        ''' goes back through EncryptData. The constructor normalizes the shared encoding flag, so
        ''' requests and responses use the same encoding, and the nested classes are the JSON shapes
        ''' exchanged.
        ''' </summary>
        Dim strDB_PRS_NAME As String = System.Configuration.ConfigurationManager.AppSettings("DB_PRS_NAME")
        Dim strDB_PRS_IP As String = System.Configuration.ConfigurationManager.AppSettings("DB_PRS_IP")
        Dim strDB_NEWCUSTOMER_IP As String = System.Configuration.ConfigurationManager.AppSettings("DB_NEWCUSTOMER_IP")
        Dim strDB_NEWCUSTOMER_NAME As String = System.Configuration.ConfigurationManager.AppSettings("DB_NEWCUSTOMER_NAME")
        ''' <summary>
        ''' Host and schema that Get_API_URL connects to, together with strDB_USERNAME and
        ''' strDB_PASSWORD, to read the broker URL table.
        ''' </summary>
        Dim strDB_HTML5_IP As String = System.Configuration.ConfigurationManager.AppSettings("DB_HTML5_IP")
        Dim strDB_HTML5_NAME As String = System.Configuration.ConfigurationManager.AppSettings("DB_HTML5_NAME")
        Dim strDB_USERNAME As String = System.Configuration.ConfigurationManager.AppSettings("Username")
        Dim strDB_PASSWORD As String = System.Configuration.ConfigurationManager.AppSettings("Password")

        ''' <summary>
        ''' Switch that decides whether client traffic is Base64. The constructor turns Nothing into
        ''' "N" and trims and upper-cases the value, so only a setting that normalizes to "Y" makes
        ''' DecryptData and EncryptData apply Base64.
        ''' </summary>
        Private strEncryptionDatanorlaNia As String = System.Configuration.ConfigurationManager.AppSettings("ENCRYPTION_DATA_NORLANIA")
        Private strEncryptionDatanorlaNiaToTrade As String = System.Configuration.ConfigurationManager.AppSettings("ENCRYPTION_DATA_NORLANIA_TO_TRADE")
        Private strefinTradeAuthenKey As String = System.Configuration.ConfigurationManager.AppSettings("TORDANO_ZALRENIA_AUTHEN_KEY")
        ''' <summary>
        ''' AES key and IV for the mobile side; the literal setting names are already upper-case, so
        ''' Trim and ToUpper leave the lookup key unchanged.
        ''' </summary>
        Public MOBILE_AESKEY As String = System.Configuration.ConfigurationManager.AppSettings("NORLANIA_BUY_SELL_AES_KEY".Trim().ToUpper())
        Public MOBILE_AESIV As String = System.Configuration.ConfigurationManager.AppSettings("NORLANIA_BUY_SELL_AES_IV".Trim().ToUpper())
        Public TRADE_AESKEY As String = System.Configuration.ConfigurationManager.AppSettings("TORDANO_ZALRENIA_AES_KEY".Trim().ToUpper())
        Public TRADE_AESIV As String = System.Configuration.ConfigurationManager.AppSettings("TORDANO_ZALRENIA_AES_IV".Trim().ToUpper())
        ''' <summary>
        ''' Upper-case hexadecimal digit table where index 0 to 15 gives the matching hex character.
        ''' </summary>
        Private arrHex() As Char = "0123456789ABCDEF".Trim().ToUpper().ToCharArray()
        Private strsolveRenWebServiceUrl As String = System.Configuration.ConfigurationManager.AppSettings("TORDANO_ZALRENIA_WEB_SERVICE_URL".Trim().ToUpper())
        Private oCompression As EncryptDecryptRequestData = New EncryptDecryptRequestData()
        ''' <summary>
        ''' A fixed en-GB culture formats the yyyy-MM-dd HH:mm:ss timestamps, so their output does
        ''' not follow the server's regional settings.
        ''' </summary>
        Private oGlobalCulture As System.Globalization.CultureInfo = New System.Globalization.CultureInfo("en-GB")
        Private bSupportBidOfferSet10Spread As Boolean = False

        ''' <summary>
        ''' Registers a device's push token and its accounts with the broker API. Param is the
        ''' client JSON; a non-empty URL replaces the broker lookup. Every path, including
        ''' validation failures and exceptions, ends at lnFinal and returns the encoded result, so
        ''' the caller gets a result object with msg set instead of an exception.
        ''' </summary>
        Public Function SavePushAccount(ByVal Param As String, Optional ByVal URL As String = "") As String

            Dim strAuthenKey As String = ""
            Dim oSendData As New System.Text.StringBuilder()
            Dim strDataRespond As String = ""
            Dim strErrorText As String = ""
            Dim oResult As New SavePushAccountResult()
            Dim oSavePushAccountResultItem As New SavePushAccountResultItem()
            Dim oEncryptRespond As New EncryptRespond()
            Dim oItemObject As MobileSavePushAccountParam = Nothing
            Dim oResponse As RestSharp.RestResponse = Nothing
            Dim oRequest As New RestSharp.RestRequest(RestSharp.Method.POST)
            Dim oClient As RestSharp.RestClient = Nothing
            Dim strAPIURL As String = ""
            Dim oBuySellResultMSG As BuySellResultMSG = Nothing
            ' Read once from the business object; a value of "Y" forces TLS 1.2 before the
            ' outbound call.
            Dim strUseSecurityProtocalRequest As String = _biz.strUseSecurityProtocalRequest

            ' Stamped before any work, so the start-to-end span covers decoding, the HTTP call and
            ' the handling of the reply.
            oResult.start_timestamp = Now.ToString("yyyy-MM-dd HH:mm:ss", oGlobalCulture)
            Try

                ' Nothing is treated like blank text and is reported as "[param] is empty!".
                If Param Is Nothing Then
                    Param = ""
                End If
                Param = Param.Trim()
                If Param <> "" Then
                    Try
                        ' If Base64 decoding fails, DecryptData returns an error sentence instead
                        ' of JSON, so deserialization throws. The catch sets msg and oItemObject
                        ' stays Nothing. The msg is then overwritten below with "[param] format is
                        ' not correct!".
                        Param = DecryptData(Param)
                        oItemObject = JsonConvert.DeserializeObject(Of MobileSavePushAccountParam)(Param)
                    Catch oex As Exception
                        _biz.DetectErrorMsg(oex, System.Reflection.MethodBase.GetCurrentMethod().ToString() + " : " + oex.Message)
                        oResult.msg = "SavePushAccount json convert error: " & oex.Message
                    End Try
                    If oItemObject IsNot Nothing Then
                        ' Checks run in order and stop at the first empty field, jumping past the
                        ' HTTP call straight to lnFinal. A field that is Nothing rather than empty
                        ' makes Trim throw, which ends in the outer catch with an "ERROR : ..."
                        ' message.
                        If oItemObject.broker_id.Trim() = "" Then
                            oResult.msg = "[broker_id] is empty!"
                            GoTo lnFinal
                        ElseIf oItemObject.user_id.Trim() = "" Then
                            oResult.msg = "[user_id] is empty!"
                            GoTo lnFinal
                        ElseIf oItemObject.cloudregis.Trim() = "" Then
                            oResult.msg = "[cloudregis] is empty!"
                            GoTo lnFinal
                        ElseIf oItemObject.authen_key.Trim() = "" Then
                            oResult.msg = "[authen_key] is empty!"
                            GoTo lnFinal
                        End If
                        If strUseSecurityProtocalRequest = "Y" Then
                            ' ServicePointManager.SecurityProtocol is process-wide, so this
                            ' setting applies to later outbound connections in the whole
                            ' application, not only this request.
                            System.Net.ServicePointManager.SecurityProtocol = System.Net.SecurityProtocolType.Tls12
                        End If
                        Dim strToken As String = oItemObject.noti_token
                        ' An explicit URL wins. Otherwise the cached broker map is consulted, and
                        ' an unknown broker_id gives RestClient an empty URL.
                        If URL <> "" Then
                            strAPIURL = URL
                        Else
                            strAPIURL = Get_API_URL(oItemObject.broker_id)
                        End If
                        Dim oRequestInfoItem As New RequestInfoItem
                        oRequestInfoItem = _biz.GetRequestInfo()
                        ' Maps the client's snake_case fields to the PascalCase shape the broker
                        ' API receives; note that user_trade, not user_id, becomes UserId.
                        Dim oParam As New SavePushAccountParam With {.UserId = oItemObject.user_trade, .DeviceToken = strToken, .TerminalId = oItemObject.terminalid,
                                                                     .Account = oItemObject.account, .CloudRegis = oItemObject.cloudregis, .AppRegis = oItemObject.appregis}

                        ' Each account number is replaced in place by its AES-encrypted form
                        ' before sending. An Account list that is Nothing makes Count throw into
                        ' the outer catch.
                        For intAccountI As Integer = 0 To oParam.Account.Count - 1
                            oParam.Account(intAccountI).Account = EncryptDataToAES(oParam.Account(intAccountI).Account, True)
                        Next
                        ' The envelope names the remote operation through WebMethod and carries
                        ' the client's authen_key next to the data.
                        Dim oBuySellParam As New SavePushAccountBuySellParam With {.WebMethod = "savepushaccount", .Data = oParam, .AuthenKey = oItemObject.authen_key}
                        oClient = New RestSharp.RestClient(strAPIURL)
                        oRequest.AddJsonBody(oBuySellParam)
                        oResponse = oClient.Execute(oRequest)
                        ' A failed call reports RestSharp's ErrorMessage as msg, and status stays
                        ' False.
                        If oResponse.IsSuccessful Then
                            Try
                                oEncryptRespond = JsonConvert.DeserializeObject(Of EncryptRespond)(oResponse.Content)
                                ' Code 0 is the only success. DataResponse is decrypted with
                                ' DecryptStringFromBytes and deserialized, and the envelope's
                                ' Results is copied onto the data so the client sees both. Code -4
                                ' marks the trade session as expired; any other code passes the
                                ' broker's message through.
                                If oEncryptRespond.Results.Code = 0 Then
                                    oResult.msg = oEncryptRespond.Results.Message
                                    oSavePushAccountResultItem = JsonConvert.DeserializeObject(Of SavePushAccountResultItem)(DecryptStringFromBytes(oEncryptRespond.DataResponse, True))
                                    oResult.data = oSavePushAccountResultItem
                                    oResult.data.Results = oEncryptRespond.Results
                                    oResult.status = True
                                ElseIf oEncryptRespond.Results.Code = -4 Then
                                    ' The flag lives on the shared BizDLL instance, so other code
                                    ' holding the same business object can see that the trade
                                    ' session ended.
                                    _biz.bSessionTradeExpired = True
                                    oResult.msg = "Session has expired"
                                Else
                                    oResult.msg = oEncryptRespond.Results.Message
                                End If
                            Catch ex As Exception
                                ' When the body is not a usable EncryptRespond, it is parsed again
                                ' as a bare Code/Message object so the broker's message still
                                ' reaches msg. If this parse also throws, the outer catch handles
                                ' it.
                                oBuySellResultMSG = JsonConvert.DeserializeObject(Of BuySellResultMSG)(oResponse.Content)
                                If oBuySellResultMSG IsNot Nothing Then
                                    If oBuySellResultMSG.Message IsNot Nothing Then
                                        oResult.msg = oBuySellResultMSG.Message
                                    End If
                                End If
                            End Try
                        Else
                            oResult.msg = oResponse.ErrorMessage
                        End If
                    Else
                        oResult.msg = "[param] format is not correct!"
                    End If
                Else
                    oResult.msg = "[param] is empty!"
                End If
            Catch ex As Exception
                ' Any unexpected exception is logged and its message is returned in msg with the
                ' method signature prefixed; status stays False.
                _biz.DetectErrorMsg(ex, System.Reflection.MethodBase.GetCurrentMethod().ToString() + " : " + ex.Message)
                oResult.msg = "ERROR : " & System.Reflection.MethodBase.GetCurrentMethod().ToString() & " : " & ex.Message
            End Try
' Reached both by fall-through and by the validation GoTo jumps, so every outcome gets an end
' timestamp before the result is encoded.
lnFinal:
            oResult.end_timestamp = Now.ToString("yyyy-MM-dd HH:mm:ss", oGlobalCulture)

            ' The reply is encoded under the same flag as the request, so a client that sent
            ' Base64 receives Base64.
            SavePushAccount = EncryptData(oResult)
            Exit Function
        End Function

        ''' <summary>
        ''' Reverses EncryptData's encoding only. With the flag Y it decodes Base64 into UTF-8 text;
        ''' otherwise it returns the trimmed input unchanged. Nothing or blank input gives "".
        ''' </summary>
        Public Function DecryptData(ByVal data As String) As String
            Dim strResult As String = ""

            Try
                If data Is Nothing Then
                    data = ""
                End If
                data = data.Trim()
                If data <> "" Then
                    If strEncryptionDatanorlaNia = "Y" Then
                        Try
                            strResult = System.Text.Encoding.UTF8.GetString(Convert.FromBase64String(data))
                        Catch ex As Exception
                            _biz.DetectErrorMsg(ex, System.Reflection.MethodBase.GetCurrentMethod().ToString() + " : " + ex.Message + ", DecryptData")
                            ' Invalid Base64 yields this sentence instead of an exception, so
                            ' callers receive text that will then fail JSON parsing.
                            strResult = "DecryptData Param not correct format!"
                        End Try
                    Else
                        strResult = data
                    End If
                End If
            Catch ex As Exception
                _biz.DetectErrorMsg(ex, System.Reflection.MethodBase.GetCurrentMethod().ToString() + " : " + ex.Message)
            End Try
            Return strResult
        End Function

        ''' <summary>
        ''' Serializes any object to JSON and, when the flag is Y, Base64-encodes its UTF-8 bytes.
        ''' Nothing, or an object that serializes to blank text, returns "". A serialization error
        ''' is logged and also returns "".
        ''' </summary>
        Public Function EncryptData(ByVal oitem As Object) As String
            Dim strResult As String = ""

            Try
                If oitem IsNot Nothing Then
                    strResult = JsonConvert.SerializeObject(oitem)
                End If


                If strResult Is Nothing Then
                    strResult = ""
                End If
                strResult = strResult.Trim()
                If strResult <> "" Then
                    If strEncryptionDatanorlaNia = "Y".Trim().ToUpper() Then
                        Try
                            strResult = Convert.ToBase64String(System.Text.Encoding.UTF8.GetBytes(strResult))
                        Catch ex As Exception
                            _biz.DetectErrorMsg(ex, System.Reflection.MethodBase.GetCurrentMethod().ToString() + " : " + ex.Message + ", EncryptData")
                            strResult = "EncryptData Param not correct format!"
                        End Try
                    End If
                End If
            Catch ex As Exception
                _biz.DetectErrorMsg(ex, System.Reflection.MethodBase.GetCurrentMethod().ToString() + " : " + ex.Message)
            End Try
            Return strResult
        End Function
        ''' <summary>
        ''' Maps a broker_id to its trade API base URL. The full map comes from the group_id '2'
        ''' rows of the HTML5 database, each url_path decoded by DecodeFromAdminWebSite. It is
        ''' cached under one key with a five-minute absolute expiry. An unknown id, a query error or
        ''' an empty table all give "". An empty table caches nothing, so the next call queries
        ''' again. It needs HttpContext.Current, so it only works inside an ASP.NET request.
        ''' </summary>
        Private Function Get_API_URL(ByVal broker_id As String) As String
            Dim strResult As String = ""
            Dim strFinalResult As String = ""
            Dim oBrokerApiUrls As Dictionary(Of String, String) = Nothing
            Dim strKey As String = "Cahce_API_BUY_SELL_URL"


            Try
                Dim strSql As String = ""
                ' The cached entry holds the whole broker map; Nothing means it was never loaded
                ' or has expired.
                oBrokerApiUrls = System.Web.HttpContext.Current.Cache(strKey)
                If oBrokerApiUrls Is Nothing Then

                    Using oDB As New MySQLConnector(strDB_USERNAME, strDB_PASSWORD, strDB_HTML5_IP)
                        strSql = "select broker_id_set as broker_id, url_path from tbl_trans_efintrade_type where group_id='2' ;"
                        Using oDT As System.Data.DataTable = oDB.ExecuteToDataTable(strDB_HTML5_NAME, strSql)
                            If Not oDT Is Nothing Then
                                If oDT.Rows.Count > 0 Then
                                    For Each row As System.Data.DataRow In oDT.Rows
                                        If oBrokerApiUrls Is Nothing Then
                                            oBrokerApiUrls = New Dictionary(Of String, String)
                                        End If
                                        strFinalResult = _biz.DecodeFromAdminWebSite(row("url_path"))
                                        ' When a broker_id appears in more than one row, the first
                                        ' row read wins and later rows are ignored.
                                        If oBrokerApiUrls.ContainsKey(row("broker_id")) = False Then
                                            oBrokerApiUrls.Add(row("broker_id"), strFinalResult)
                                        End If
                                    Next
                                End If
                            End If
                        End Using

                        If oBrokerApiUrls IsNot Nothing Then
                            ' Absolute expiry with no sliding window: a URL changed in the table
                            ' takes effect at most five minutes later, however often it is read.
                            System.Web.HttpContext.Current.Cache.Insert(strKey, oBrokerApiUrls, Nothing, System.DateTime.Now.AddMinutes(5), System.TimeSpan.Zero)
                        End If
                    End Using
                End If
                If oBrokerApiUrls IsNot Nothing Then
                    If oBrokerApiUrls.ContainsKey(broker_id) Then
                        strResult = oBrokerApiUrls(broker_id)
                    End If
                End If

            Catch ex As Exception
                ' Errors are logged and the caller gets "", the same as for an unknown broker.
                _biz.DetectErrorMsg(ex, System.Reflection.MethodBase.GetCurrentMethod().ToString() + " : " + ex.Message)
            End Try
            Return strResult
        End Function
        ''' <summary>
        ''' Comparison for sorting InfoChart items with the largest value first. Ties are broken by
        ''' symbol in descending order, because y is the first item and x the second. Example:
        ''' values 5 then 3 give 3.CompareTo(5) = -1, so the 5 item sorts ahead. Any conversion or
        ''' null error returns -1, which keeps the first item ahead.
        ''' </summary>
        Private Function SortInfoChart(ByVal y As InfoChart, ByVal x As InfoChart) As Integer
            Try
                Dim decX As New Decimal(x.value) 'definition a decimal variable
                Dim decY As New Decimal(y.value) 'definition a decimal variable
                Dim result As Integer = decX.CompareTo(decY) 'The CompareTo() Method 
                If result <> 0 Then
                    Return result
                Else
                    Return x.symbol.CompareTo(y.symbol)
                End If
            Catch ex As Exception
                Return -1
            End Try

        End Function

        ''' <summary>
        ''' Parses JSON text into a DataSet with Json.NET. Blank or Nothing input, or a parse error,
        ''' returns the empty DataSet created above. The JSON literal null returns Nothing.
        ''' </summary>
        Private Function ConvertStringToDataSet(ByVal data As String) As DataSet
            Dim oResult As New DataSet()

            Try
                If data Is Nothing Then
                    data = ""
                End If
                data = data.Trim()
                If data <> "" Then
                    oResult = DirectCast(Newtonsoft.Json.JsonConvert.DeserializeObject(data, GetType(DataSet)), DataSet)
                End If
            Catch ex As Exception
                _biz.DetectErrorMsg(ex, System.Reflection.MethodBase.GetCurrentMethod().ToString() + " : " + ex.Message)
            End Try

            Return oResult
        End Function

        ''' <summary>
        ''' Counterpart of ConvertStringToDataSet that emits indented JSON; Nothing or a
        ''' serialization error gives "".
        ''' </summary>
        Private Function ConvertDataSetToString(ByVal dataSet As DataSet) As String
            Dim strResult As String = ""

            Try
                If dataSet IsNot Nothing Then
                    strResult = Newtonsoft.Json.JsonConvert.SerializeObject(dataSet, Newtonsoft.Json.Formatting.Indented)
                End If
            Catch ex As Exception
                _biz.DetectErrorMsg(ex, System.Reflection.MethodBase.GetCurrentMethod().ToString() + " : " + ex.Message)
            End Try

            Return strResult
        End Function

        ''' <summary>
        ''' Field initializers run before this body, so the configuration flag has already been
        ''' read. Normalizing it here means " y" and "Y" both turn on Base64, and a missing setting
        ''' becomes "N".
        ''' </summary>
        Public Sub New(ByVal biz As BizDLL)
            _biz = Nothing
            _biz = biz
            If strEncryptionDatanorlaNia Is Nothing Then
                strEncryptionDatanorlaNia = "N"
            End If
            strEncryptionDatanorlaNia = strEncryptionDatanorlaNia.Trim().ToUpper()
        End Sub

        ''' <summary>
        ''' The nested classes below are JSON shapes. Mobile* classes mostly use the snake_case
        ''' names the client sends, PascalCase classes are sent to or received from the broker API,
        ''' and *BuySellParam classes are the WebMethod envelopes around them.
        ''' </summary>
        Public Class GetBrokerTradeURLParam
            Public BrokerId As String = ""
            Public TerminalId As String = ""
            Public Version As String = ""
        End Class
        Public Class GetBrokerTradeURLResult
            Public Results As BuySellResultMSG = Nothing
            Public BrokerInfo As GetBrokerTradeURLResult_BrokerInfo = Nothing
        End Class
        Public Class GetBrokerTradeURLResult_BrokerInfo
            Public BrokerName As String = "" 'Name of Broker
            Public Url As String = "" 'Base URL
        End Class
        Public Class LoginResult
            Public status As Boolean = False
            Public msg As String = ""
            Public data As LoginResultItem = Nothing
            Public start_timestamp As String = ""
            Public end_timestamp As String = ""
            ''' <summary>
            ''' Elapsed milliseconds between the two timestamps, as text. Both must parse with
            ''' CDate; reading this while either is still the default "" throws. The stamps carry
            ''' whole seconds, so 10:00:01 to 10:00:03 gives "2000".
            ''' </summary>
            Public ReadOnly Property duration() As String
                Get
                    Dim strResult As String = ""
                    Dim durationvalue As TimeSpan = New TimeSpan()
                    durationvalue = CDate(end_timestamp) - CDate(start_timestamp)
                    strResult = durationvalue.TotalMilliseconds
                    duration = strResult
                End Get
            End Property
        End Class
        Public Class LoginResultItem
            Public Results As BuySellResultMSG = Nothing
            Public AuthenInfo As LoginResultAuthenInfo = Nothing
            Public BrokerControl As LoginResultBrokerControl = Nothing
        End Class

        Public Class accountInfoObj
            Public Market As String = ""
            Public FullMarket As String = ""
            Public Account As String = ""
            Public CanTrade As Boolean = False
        End Class
        ''' <summary>
        ''' Status block of broker replies. SavePushAccount treats Code 0 as success, -4 as an
        ''' expired session, and any other code as a failure described by Message.
        ''' </summary>
        Public Class BuySellResultMSG
            Public Code As Integer = 0
            Public Message As String = ""
        End Class
        Public Class LoginResultAuthenInfo
            Public User As String = ""
            Public Account As List(Of accountInfoObj) = Nothing
            Public SessionId As String = ""
            Public BrokerSessionId As String = ""
            Public BrokerKey As String = ""
            Public BrokerToken As String = ""
            Public IsResetPincode As Boolean = False
            Public ForceChangePassword As Boolean = False
            Public AcceptPDPA As Boolean = False
            Public PhoneNo As String = ""
            Public MaskPhoneNo As String = ""
            Public Require2FA As Boolean = False
            Public BrokerToken2FA As String = ""
            Public UserGrade As String = ""
            Public AuthenKey As String = ""
            Public Favorites As String = ""
            Public CurrentAccount As String = ""
            Public IsSearchFav As Boolean = False
            Public UserSeldara As String = ""
            Public Socket As String = ""
            Public WebStockApi As String = ""
            Public WebOrderApi As String = ""

            Public EServiceUrl As String = ""
            Public BubbleCond As String = ""
        End Class
        Public Class LoginResultBrokerControl
            Public System As String = ""
            Public Support2FA As Boolean = False
            Public HBInterval As Integer = 0
            Public Vat As Decimal = 0.00
            Public LoadCreditInterval As Integer = 0
            Public CanEditOrder As Boolean = False
            Public CanViewEditHistory As Boolean = False
            Public ClientAutoGetOrder As Boolean = False
            Public ClientAutoGetOrderInterval As Integer = 0
            Public TwoFactorMaxRetry As Integer = 0
            Public TwoFactorResendCooldown As Integer = 0
            Public TwoFactorResendCooldownMaxRetry As Integer = 0
            Public TwoFactorInvalidPhoneNo As String = ""
            Public CustomerRetryPincode As Integer = 0
            Public UrlTordanoChart As String = ""
            Public TwofactorDigitCode As String = ""
            Public UrlPDPA As String = ""

        End Class
        Public Class LoginParam
            Public UserId As String = ""
            Public Password As String = ""
            Public VersionCode As String = ""
            ''' <summary>
            ''' Defaults used when the caller leaves these unset: the channel name and terminal id
            ''' "5".
            ''' </summary>
            Public Channel As String = "TORDANO"
            Public TerminalId As String = "5"
            Public DeviceInfo As BuySellParamDeviceInfo = Nothing
        End Class
        Public Class BuySellParamDeviceInfo
            Public DeviceId As String = ""
            Public DeviceModel As String = ""
            Public DeviceName As String = ""
            Public LocalIp As String = ""
            Public UserAgent As String = ""
        End Class
        ''' <summary>
        ''' Unlike the logout and send-order envelopes, this one carries no AuthenKey.
        ''' </summary>
        Public Class LoginBuySellParam
            Public WebMethod As String = ""
            Public Data As LoginParam = Nothing
        End Class
        Public Class BuySellErrorMSG
            Public Message As String = ""
        End Class

        ''' <summary>
        ''' Reply envelope: Results is readable status, and DataResponse is an encrypted payload
        ''' that SavePushAccount decrypts with DecryptStringFromBytes only when Code is 0.
        ''' </summary>
        Public Class EncryptRespond
            Public Results As BuySellResultMSG = Nothing
            Public DataResponse As String = ""
        End Class
        Public Class LogoutResult
            Public status As Boolean = False
            Public msg As String = ""
            Public data As LogoutResultItem = Nothing
            Public start_timestamp As String = ""
            Public end_timestamp As String = ""
            ''' <summary>
            ''' Same computation and precondition as LoginResult.duration: both timestamps must hold
            ''' parseable dates before this is read.
            ''' </summary>
            Public ReadOnly Property duration() As String
                Get
                    Dim strResult As String = ""
                    Dim durationvalue As TimeSpan = New TimeSpan()
                    durationvalue = CDate(end_timestamp) - CDate(start_timestamp)
                    strResult = durationvalue.TotalMilliseconds
                    duration = strResult
                End Get
            End Property
        End Class
        Public Class LogoutResultItem
            Public Results As BuySellResultMSG = Nothing
        End Class
        Public Class MobileLogoutParam
            Public user_id As String = ""
            Public broker_id As String = ""
            Public broker_token As String = ""
            Public device_id As String = ""
            Public device_model As String = ""
            Public device_name As String = ""
            Public authen_key As String = ""
            Public client_version As String = ""
        End Class
        ''' <summary>
        ''' Broker-side logout body built from MobileLogoutParam's snake_case fields, with the
        ''' device details grouped into DeviceInfo.
        ''' </summary>
        Public Class LogoutParam
            Public UserId As String = ""
            Public BrokerToken As String = ""
            Public DeviceInfo As BuySellParamDeviceInfo = Nothing
        End Class
        Public Class LogoutBuySellParam
            Public WebMethod As String = ""
            Public Data As LogoutParam = Nothing
            Public AuthenKey As String = ""
        End Class
        Public Class SendOrderResult
            Public status As Boolean = False
            Public msg As String = ""
            Public data As SendOrderResultItem = Nothing
            Public start_timestamp As String = ""
            Public end_timestamp As String = ""
            ''' <summary>
            ''' Same millisecond computation as the other result classes; the default empty
            ''' timestamps make CDate throw.
            ''' </summary>
            Public ReadOnly Property duration() As String
                Get
                    Dim strResult As String = ""
                    Dim durationvalue As TimeSpan = New TimeSpan()
                    durationvalue = CDate(end_timestamp) - CDate(start_timestamp)
                    strResult = durationvalue.TotalMilliseconds
                    duration = strResult
                End Get
            End Property
        End Class
        Public Class SendOrderResultItem
            Public Results As BuySellResultMSG = Nothing
            Public NewOrderInfo As SendOrderResult_NewOrderInfo = Nothing
        End Class
        Public Class SendOrderResult_NewOrderInfo
            Public OrderNumber As String = "" 'Order number is created
            Public IsAfterClose As Boolean = False 'False: Order is sent to Trading system
        End Class
        Public Class MobileSendOrderParam
            Public broker_id As String = ""
            Public user_id As String = ""
            Public account As String = ""
            Public pincode As String = ""
            Public broker_token As String = ""
            Public broker_key As String = ""
            Public broker_session_id As String = ""
            Public stock As String = ""
            Public side As String = ""
            Public volume As String = ""
            Public price As String = ""
            Public order_type As String = ""
            ''' <summary>
            ''' Trustee id defaults to "0" when the client omits it.
            ''' </summary>
            Public trustee_id As String = "0"
            Public condition As String = "" 'condition for special new order "TP", "(S)"
            Public validity_date As String = ""
            Public total_price As String = ""


            Public local_iP As String = ""
            Public device_id As String = ""
            Public device_model As String = ""
            Public device_name As String = ""
            Public authen_key As String = ""
            Public WebOrderApi As String = ""
        End Class
        Public Class SendOrderParam
            Public UserId As String = ""
            Public Account As String = ""
            Public Pincode As String = ""

            Public BrokerToken As String = "" 'by pass order turn off
            Public BrokerKey As String = ""  'by pass order turn off
            Public BrokerSessionId As String = ""  'by pass order turn off
            Public Stock As String = "" 'stock code
            Public Side As String = "" '"Buy" or "Sell"
            Public Volume As String = "" 'volume (must bepositive and an integer)
            Public Price As String = "" 'unit price (must be positive decimal)
            Public TrusteeId As String = ""
            Public PublishVolume As String = ""
            ''' <summary>
            ''' Same default terminal id "5" as LoginParam.
            ''' </summary>
            Public TerminalId As String = "5"
            Public DeviceInfo As BuySellParamDeviceInfo = Nothing
            Public Condition As String = "" 'condition for special new order "TP", "(S)"
            Public ValidityDate As String = "" 'Validity date of order
        End Class
        Public Class SendOrderBuySellParam
            Public WebMethod As String = ""
            Public Data As SendOrderParam = Nothing
            Public AuthenKey As String = ""
        End Class

        Public Class CacheSendOrder
            Public sendorder_ios As String = ""
            Public sendorder_android As String = ""
        End Class
        Public Class CancelOrderResult
            Public status As Boolean = False
            Public msg As String = ""
            Public data As CancelOrderResultItem = Nothing
            Public start_timestamp As String = ""
            Public end_timestamp As String = ""
            ''' <summary>
            ''' Same millisecond computation as the other result classes; both timestamps must be
            ''' set first.
            ''' </summary>
            Public ReadOnly Property duration() As String
                Get
                    Dim strResult As String = ""
                    Dim durationvalue As TimeSpan = New TimeSpan()
                    durationvalue = CDate(end_timestamp) - CDate(start_timestamp)
                    strResult = durationvalue.TotalMilliseconds
                    duration = strResult
                End Get
            End Property
        End Class
        Public Class CancelOrderResultItem
            Public Results As BuySellResultMSG = Nothing
            Public CancelOrderInfo As CancelOrderResult_CancelOrderInfo = Nothing
        End Class
        Public Class CancelOrderResult_CancelOrderInfo
            Public OrderNumber As String = "" 'Order number is created
        End Class

        ''' <summary>
        ''' Client-side cancel request; order_number identifies the order, and after_close is a
        ''' plain boolean here rather than text.
        ''' </summary>
        Public Class MobileCancelOrderParam

            Public broker_id As String = ""
            Public user_id As String = ""
            Public account As String = ""
            Public pincode As String = ""
            Public broker_token As String = ""
            Public broker_key As String = ""
            Public broker_session_id As String = ""
            Public order_number As String = ""
            Public senddate As String = ""
            Public order_time As String = ""
            Public after_close As Boolean = False

            Public local_iP As String = ""
            Public device_id As String = ""
            Public device_model As String = ""
            Public device_name As String = ""
            Public authen_key As String = ""
            Public WebOrderApi As String = ""
        End Class
        Partial Public Class CancelOrderParam
            '      SendDate: optional, string, as format of OrderTime
            '1. If user tap into the item in Trading List Screen: it is get from SendDate field of GetTradingListResultItem.TradingListInfo
            '2. If user tap into the item in Search result: it is get from Executed Transaction List Screen response: GetTradingHistoryDetailResultItem.ExecutedTransactionInfo.SendDate
            '     OrderTime: Optional, string
            'Compose_time = Sendtime if contains (.) then remove.
            'If user tap into the item in Trading List Screen: SendTime field of GetTradingListResultItem.TradingListInfo
            Public DeviceInfo As BuySellParamDeviceInfo
        End Class

    End Class
End Namespace
