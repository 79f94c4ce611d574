Imports Microsoft.VisualBasic
Imports System.Collections.Generic
Imports System.Linq
Imports System.Web
Imports System.Data
Imports TorneRel.Libraries.EncryptCharacter
Imports TorneRel.Libraries.Database

Imports RestSharp
Imports Newtonsoft.Json

Namespace solveRen
    Partial Public Class RequestCommand

#Region "Declare"

#End Region


#Region "CancelOrder"

        ''' <summary>
        ''' Cancels one broker order and returns the outcome as an encrypted string. Param is
        ''' decrypted and read as JSON, the broker's cancel permission is checked against a cached
        ''' table, the required fields are validated, and the cancel is posted to the broker API. A
        ''' successful reply is then checked with a follow-up order lookup. Each failure path only
        ''' sets msg, and every path ends by encrypting jsCancelOrder, so callers always get an
        ''' encrypted payload and never an exception.
        ''' </summary>
        Public Function CancelOrder(ByVal Param As String) As String
            Dim retGenerateResponse As String = ""
            Dim strSecretKey As String
            Dim strResult As String = ""
            Dim jsCancelOrder As New CancelOrderResult
            Dim itemCancelOrder As New CancelOrderResultItem
            Dim itemEncrypRespond As New EncryptRespond
            Dim objMobileCancelOrderParam As MobileCancelOrderParam = Nothing
            Dim response As RestSharp.IRestResponse = Nothing
            Dim request As RestSharp.IRestRequest = New RestSharp.RestRequest(RestSharp.Method.POST)
            Dim client As RestSharp.RestClient = Nothing
            Dim strAPI As String = ""

            Dim oEMSG As BuySellResultMSG = Nothing

            Dim objViewOrderByOrderNoResult As New ViewOrderByOrderNoResult
            Dim strOut As String
            Dim bSendOrderAllowed As Boolean = False
            Dim strQueryCache As New System.Text.StringBuilder
            Dim strSQLCommand As String = ""
            Dim cacheItem As CacheSendOrder = Nothing
            Dim dicStockUsed As New Dictionary(Of String, String)
            Dim dicCacheSendOrder As New Dictionary(Of String, CacheSendOrder)
            Dim strCacheName As String = "Cache_SendOrder_Buy_Sell"
            Dim strCache_SendOrder As String = ""
            Dim dbCacheTime As Integer = 60

            Dim UseSecurityProtocalResp As String

            UseSecurityProtocalResp = _biz.strUseSecurityProtocalRequest

            ' Set before any validation, so even a rejected request carries both a start and an
            ' end timestamp.
            jsCancelOrder.start_timestamp = Now.ToString("yyyy-MM-dd HH:mm:ss", oGlobalCulture)

            Try
                ' A null Param becomes an empty string so that Trim below cannot throw, and it
                ' then gets the "[param] is empty!" message.
                If Param Is Nothing Then
                    Param = ""
                End If
                Param = Param.Trim()
                If Param <> "" Then
                    ' Decryption and JSON errors are caught here so they leave
                    ' objMobileCancelOrderParam as Nothing. The Else branch further down then
                    ' replaces this message with "[param] format is not correct!", so the detail
                    ' survives only in the error log.
                    Try
                        Param = DecryptData(Param)
                        objMobileCancelOrderParam = JsonConvert.DeserializeObject(Of MobileCancelOrderParam)(Param)
                    Catch ex As Exception
                        _biz.DetectErrorMsg(ex, System.Reflection.MethodInfo.GetCurrentMethod.ToString & " : " & ex.Message)
                        jsCancelOrder.msg = "CancelOrder json convert error: " & ex.Message
                    End Try
                    If objMobileCancelOrderParam IsNot Nothing Then
                        ' broker_id is checked first because it is the key for the permission
                        ' lookup below. Exit Try jumps past the outer End Try, so the timestamp
                        ' and encryption still run.
                        If objMobileCancelOrderParam.broker_id.Trim = "" Then
                            jsCancelOrder.msg = "[broker_id] is empty!"
                            Exit Try
                        End If

                        ' The permission table is shared across requests through the ASP.NET
                        ' cache. It maps each broker id to its iOS and Android send flags, and the
                        ' database is read only when the entry is missing or expired.
                        dicCacheSendOrder = HttpContext.Current.Cache(strCacheName)
                        If dicCacheSendOrder Is Nothing Then
                            Using dbMySql As New MySQLConnector(strDB_USERNAME, strDB_PASSWORD, strDB_HTML5_IP)
                                strQueryCache.Length = 0
                                strQueryCache.Append("SELECT tordano_broker_id,send_order_ios,send_order_android ")
                                strQueryCache.Append("FROM norlania_buy_sell_permission ")
                                strSQLCommand = strQueryCache.ToString.Trim()
                                Using dt As DataTable = dbMySql.ExecuteToDataTable(strDB_HTML5_NAME, strSQLCommand)
                                    ' If the table returns no rows, the dictionary stays Nothing
                                    ' and nothing is cached, so every later request queries the
                                    ' database again.
                                    If dt IsNot Nothing AndAlso dt.Rows.Count > 0 Then
                                        For Each dr As DataRow In dt.Rows
                                            cacheItem = New CacheSendOrder
                                            cacheItem.sendorder_android = dr("send_order_android").ToString.Trim
                                            cacheItem.sendorder_ios = dr("send_order_ios").ToString.Trim
                                            If dicCacheSendOrder Is Nothing Then
                                                dicCacheSendOrder = New Dictionary(Of String, CacheSendOrder)
                                            End If
                                            ' The first row seen for a broker id wins, and later
                                            ' rows with the same id are ignored.
                                            If Not dicCacheSendOrder.ContainsKey(dr("tordano_broker_id").ToString) Then
                                                dicCacheSendOrder.Add(dr("tordano_broker_id").ToString.Trim, cacheItem)
                                            End If
                                        Next
                                    End If
                                End Using
                                If dicCacheSendOrder IsNot Nothing Then
                                    ' The expiry is absolute at 60 minutes with no sliding window,
                                    ' so a change to the permission table can take up to an hour
                                    ' to reach this code.
                                    HttpContext.Current.Cache.Insert(strCacheName, dicCacheSendOrder, Nothing, DateTime.Now.AddMinutes(dbCacheTime), TimeSpan.Zero)
                                End If
                            End Using
                        End If
                        ' The lookup uses broker_id exactly as sent, matched against the trimmed
                        ' keys. A broker that is not in the table leaves strCache_SendOrder empty,
                        ' which counts as not allowed.
                        If dicCacheSendOrder IsNot Nothing AndAlso dicCacheSendOrder.ContainsKey(objMobileCancelOrderParam.broker_id) Then
                            cacheItem = dicCacheSendOrder.Item(objMobileCancelOrderParam.broker_id)
                            ' Only a device name of "IOS", in any case, uses the iOS flag. Every
                            ' other value falls back to the Android flag.
                            If objMobileCancelOrderParam.device_name.Trim.ToUpper = "IOS" Then
                                strCache_SendOrder = cacheItem.sendorder_ios
                            Else
                                strCache_SendOrder = cacheItem.sendorder_android
                            End If
                        End If
                        ' Only the flag "Y", in any case, permits the cancel. "N", an empty value
                        ' or anything else sends the request to the "not available" message.
                        If strCache_SendOrder.Trim.ToUpper = "Y" Then
                            bSendOrderAllowed = True
                        Else
                            bSendOrderAllowed = False
                        End If


                        If bSendOrderAllowed = True Then
                            ' The checks run in a fixed order and stop at the first failure, so
                            ' the client only ever learns of one missing field per call.
                            If objMobileCancelOrderParam.user_id.Trim = "" Then
                                jsCancelOrder.msg = "[user_id] is empty!"
                                Exit Try
                            End If
                            If objMobileCancelOrderParam.account.Trim = "" Then
                                jsCancelOrder.msg = "[account] is empty!"
                                Exit Try
                            End If
                            ' A pincode is rejected only when it is both non-numeric and longer
                            ' than six characters. A short non-numeric pincode or a long numeric
                            ' one passes this check.
                            If objMobileCancelOrderParam.pincode.Trim = "" Then
                                jsCancelOrder.msg = "[pincode] is empty!"
                                Exit Try
                            ElseIf IsNumeric(objMobileCancelOrderParam.pincode.Trim) = False AndAlso objMobileCancelOrderParam.pincode.Trim.Length > 6 Then
                                jsCancelOrder.msg = "[pincode] is not correct format!"
                                Exit Try
                            End If
                            If objMobileCancelOrderParam.order_number.Trim = "" Then
                                jsCancelOrder.msg = "[order_number] is empty!"
                                Exit Try
                            End If
                            If objMobileCancelOrderParam.senddate.Trim = "" Then
                                jsCancelOrder.msg = "[senddate] is empty!"
                                Exit Try
                            End If
                            ' order_time is required only for orders placed after the close. For
                            ' other orders it is sent as given.
                            If objMobileCancelOrderParam.after_close = True Then
                                If objMobileCancelOrderParam.order_time.Trim = "" Then
                                    jsCancelOrder.msg = "[order_time] is empty!"
                                    Exit Try
                                End If
                            End If
                            If objMobileCancelOrderParam.local_iP.Trim = "" Then
                                jsCancelOrder.msg = "[local_iP] is empty!"
                                Exit Try
                            End If
                            If objMobileCancelOrderParam.device_id.Trim = "" Then
                                jsCancelOrder.msg = "[device_id] is empty!"
                                Exit Try
                            End If
                            If objMobileCancelOrderParam.device_model.Trim = "" Then
                                jsCancelOrder.msg = "[device_model] is empty!"
                                Exit Try
                            End If
                            If objMobileCancelOrderParam.device_name.Trim = "" Then
                                jsCancelOrder.msg = "[device_name] is empty!"
                                Exit Try
                            End If
                            If objMobileCancelOrderParam.authen_key.Trim = "" Then
                                jsCancelOrder.msg = "[authen_key] is empty!"
                                Exit Try
                            End If
                            ' ServicePointManager.SecurityProtocol is process-wide, so turning on
                            ' TLS 1.2 here affects every outgoing connection in the application,
                            ' not just this request.
                            If UseSecurityProtocalResp = "Y" Then
                                System.Net.ServicePointManager.SecurityProtocol = System.Net.SecurityProtocolType.Tls12
                            End If
                            ' The broker id picks the endpoint that receives the cancel, and the
                            ' same URL is reused for the follow-up lookup.
                            strAPI = Get_API_URL(objMobileCancelOrderParam.broker_id)
                            Dim RequestInfo As New RequestInfoItem
                            RequestInfo = _biz.GetRequestInfo()
                            Dim objCancelOrderParam As New CancelOrderParam
                            With objCancelOrderParam
                                .UserId = objMobileCancelOrderParam.user_id
                                ' Account, pincode and the device fields are AES-encrypted before
                                ' sending. User id, broker token, key, session id, order number
                                ' and dates go in plain form.
                                .Account = EncryptDataToAES(objMobileCancelOrderParam.account, True)
                                .Pincode = EncryptDataToAES(objMobileCancelOrderParam.pincode, True)
                                .BrokerToken = objMobileCancelOrderParam.broker_token
                                .BrokerKey = objMobileCancelOrderParam.broker_key
                                .BrokerSessionId = objMobileCancelOrderParam.broker_session_id
                                .OrderNumber = objMobileCancelOrderParam.order_number
                                .SendDate = objMobileCancelOrderParam.senddate
                                .OrderTime = objMobileCancelOrderParam.order_time
                                .IsAfterClose = objMobileCancelOrderParam.after_close
                                .DeviceInfo = New BuySellParamDeviceInfo
                                With .DeviceInfo
                                    .DeviceId = EncryptDataToAES(objMobileCancelOrderParam.device_id, True)
                                    .DeviceModel = EncryptDataToAES(objMobileCancelOrderParam.device_model, True)
                                    .DeviceName = EncryptDataToAES(objMobileCancelOrderParam.device_name, True)

                                    ' LocalIp is taken from the server-side request info, not from
                                    ' the local_iP field validated above. That field is only
                                    ' required to be non-empty.
                                    .LocalIp = EncryptDataToAES(RequestInfo.http_client_ip, True)
                                    .UserAgent = RequestInfo.user_agent
                                End With
                            End With
                            Dim objCancelOrderBuySellParam As New CancelOrderBuySellParam
                            With objCancelOrderBuySellParam
                                ' WebMethod names the broker-side operation, and the same envelope
                                ' shape is used with "vieworder" in ViewOrder.
                                .WebMethod = "sendcancelorder"
                                .Data = objCancelOrderParam
                                .AuthenKey = objMobileCancelOrderParam.authen_key
                            End With
                            client = New RestSharp.RestClient(strAPI)
                            request.AddJsonBody(objCancelOrderBuySellParam)
                            ' RestSharp reports HTTP and transport failures through the response
                            ' rather than by throwing, so IsSuccessful decides which branch runs.
                            response = client.Execute(request)

                            If response.IsSuccessful = True Then
                                Try
                                    itemEncrypRespond = JsonConvert.DeserializeObject(Of EncryptRespond)(response.Content)
                                    ' Code 0 means the broker accepted the request, and its
                                    ' payload is in DataResponse as an encrypted string that must
                                    ' be decrypted before it can be deserialized.
                                    If itemEncrypRespond.Results.Code = 0 Then
                                        itemCancelOrder = JsonConvert.DeserializeObject(Of CancelOrderResultItem)(DecryptStringFromBytes(itemEncrypRespond.DataResponse, True))
                                        ' Accepting the request does not confirm the cancel, so a
                                        ' by-order-number lookup with ActionType "C" is built to
                                        ' check what the broker actually recorded.
                                        Dim objMobileViewOrderByOrderNoParam As New MobileViewOrderByOrderNoParam
                                        With objMobileViewOrderByOrderNoParam
                                            .broker_id = objMobileCancelOrderParam.broker_id
                                            .authen_key = objMobileCancelOrderParam.authen_key
                                            .account = objMobileCancelOrderParam.account
                                            .orderlist = New List(Of ViewOrderByOrderNoParam_orderObj)
                                            .WebOrderApi = strAPI
                                            Dim objview1 As New ViewOrderByOrderNoParam_orderObj
                                            With objview1
                                                .OrderNumber = objMobileCancelOrderParam.order_number
                                                .IsAfterClose = objMobileCancelOrderParam.after_close
                                                .ActionType = "C"
                                            End With
                                            .orderlist.Add(objview1)
                                        End With
                                        ' These broker ids wait three seconds before the lookup,
                                        ' and all other brokers are queried at once. The two
                                        ' branches currently behave the same.
                                        Select Case objMobileCancelOrderParam.broker_id
                                            Case "3", "7", "11", "27"
                                                System.Threading.Thread.Sleep(3000)
                                            Case "15"
                                                System.Threading.Thread.Sleep(3000)
                                        End Select
                                        ' The lookup goes through ViewOrderByOrderNo's public
                                        ' encrypted contract: the parameter object is encrypted,
                                        ' passed in, and the encrypted reply is decrypted and
                                        ' deserialized here.
                                        objViewOrderByOrderNoResult = JsonConvert.DeserializeObject(Of ViewOrderByOrderNoResult)(DecryptData(ViewOrderByOrderNo(EncryptData(objMobileViewOrderByOrderNoParam))))
                                        ' Any entry in FailsOrder turns the result into a failure
                                        ' carrying the first failure's message, even though the
                                        ' cancel call itself returned code 0.
                                        If objViewOrderByOrderNoResult.data.FailsOrder.Count > 0 Then
                                            jsCancelOrder.msg = objViewOrderByOrderNoResult.data.FailsOrder(0).Message
                                            jsCancelOrder.status = False
                                        Else
                                            jsCancelOrder.msg = itemEncrypRespond.Results.Message
                                            jsCancelOrder.data = itemCancelOrder
                                            jsCancelOrder.data.Results = itemEncrypRespond.Results
                                            jsCancelOrder.status = True
                                        End If
                                    Else
                                        ' Code -4 also sets bSessionTradeExpired on _biz in
                                        ' addition to the fixed message. Any other nonzero code
                                        ' passes the broker's own message through.
                                        If itemEncrypRespond.Results.Code = -4 Then
                                            _biz.bSessionTradeExpired = True
                                            jsCancelOrder.msg = "Session has expired"
                                        Else
                                            jsCancelOrder.msg = itemEncrypRespond.Results.Message
                                        End If
                                    End If
                                Catch ex As Exception
                                    _biz.DetectErrorMsg(ex, System.Reflection.MethodBase.GetCurrentMethod.ToString & " : " & ex.Message)
                                    jsCancelOrder.msg = "ERROR : " & System.Reflection.MethodBase.GetCurrentMethod.ToString & " : " & ex.Message
                                    ' When the body is not the expected encrypted envelope, it is
                                    ' read as a plain message object instead. If that parse also
                                    ' throws, the outer Catch replaces msg again.
                                    oEMSG = JsonConvert.DeserializeObject(Of BuySellResultMSG)(response.Content)
                                    If oEMSG IsNot Nothing AndAlso oEMSG.Message IsNot Nothing Then
                                        jsCancelOrder.msg = oEMSG.Message
                                    End If
                                End Try
                            Else
                                jsCancelOrder.msg = response.ErrorMessage
                            End If
                        Else
                            jsCancelOrder.msg = "Cancel Order in not available at the moment. Please try again later"
                            Exit Try
                        End If
                    Else
                        jsCancelOrder.msg = "[param] format is not correct!"
                    End If
                Else
                    jsCancelOrder.msg = "[param] is empty!"
                End If
            Catch ex As Exception
                _biz.DetectErrorMsg(ex, System.Reflection.MethodInfo.GetCurrentMethod.ToString & " : " & ex.Message)
                jsCancelOrder.msg = "ERROR : " & System.Reflection.MethodInfo.GetCurrentMethod.ToString & " : " & ex.Message
            End Try

            jsCancelOrder.end_timestamp = Now.ToString("yyyy-MM-dd HH:mm:ss", oGlobalCulture)
            ' jsCancelOrder is encrypted on every path, including validation failures and caught
            ' exceptions, so the return value is never empty.
            retGenerateResponse = EncryptData(jsCancelOrder)
            Return retGenerateResponse
        End Function

#End Region

#Region "ViewOrder"

        ''' <summary>
        ''' Lists a user's orders from a broker and returns them as an encrypted string. The flow
        ''' mirrors CancelOrder: decrypt and parse Param, validate, post a "vieworder" request,
        ''' decrypt the reply, then reformat dates and volumes before encrypting the result. Unlike
        ''' CancelOrder, it does not check the broker permission cache.
        ''' </summary>
        Public Function ViewOrder(ByVal Param As String) As String
            Dim retGenerateResponse As String = ""
            Dim strSecretKey As String
            Dim strResult As String = ""

            Dim jsMobileViewOrderResult As New ViewOrderResult
            Dim itemViewOrder As New ViewOrderResultItem
            Dim itemEncrypRespond As New EncryptRespond
            Dim objMobileViewOrderParam As MobileViewOrderParam = Nothing

            Dim response As RestSharp.IRestResponse = Nothing
            Dim request As RestSharp.IRestRequest = New RestSharp.RestRequest(RestSharp.Method.POST)
            Dim client As RestSharp.RestClient = Nothing
            Dim strAPI As String = ""
            Dim oEMSG As BuySellResultMSG = Nothing

            Dim UseSecurityProtocalResp As String

            UseSecurityProtocalResp = _biz.strUseSecurityProtocalRequest
            ' Stamped before validation, so every response, rejected or not, has both timestamps.
            jsMobileViewOrderResult.start_timestamp = Now.ToString("yyyy-MM-dd HH:mm:ss", oGlobalCulture)
            Try
                ' A null Param becomes an empty string so that Trim cannot throw.
                If Param Is Nothing Then
                    Param = ""
                End If
                Param = Param.Trim()
                If Param <> "" Then
                    ' A decryption or JSON failure leaves the parameter object as Nothing. The
                    ' Else branch below then overwrites this message with the format error.
                    Try
                        Param = DecryptData(Param)
                        objMobileViewOrderParam = JsonConvert.DeserializeObject(Of MobileViewOrderParam)(Param)
                    Catch ex As Exception
                        _biz.DetectErrorMsg(ex, System.Reflection.MethodInfo.GetCurrentMethod.ToString & " : " & ex.Message)
                        jsMobileViewOrderResult.msg = "ViewOrder json convert error: " & ex.Message
                    End Try
                    If objMobileViewOrderParam IsNot Nothing Then
                        If objMobileViewOrderParam.account.Trim = "" Then
                            jsMobileViewOrderResult.msg = "[account] is empty!"
                            Exit Try
                        End If
                        ' An empty status is allowed and sent as empty. Otherwise it must be one
                        ' of the eight listed codes, compared case-sensitively after trimming, so
                        ' "o" is rejected.
                        If objMobileViewOrderParam.status.Trim = "" Then
                        ElseIf objMobileViewOrderParam.status.Trim <> "O" And _
                               objMobileViewOrderParam.status.Trim <> "PO" And _
                               objMobileViewOrderParam.status.Trim <> "M" And _
                               objMobileViewOrderParam.status.Trim <> "C" And _
                               objMobileViewOrderParam.status.Trim <> "R" And _
                               objMobileViewOrderParam.status.Trim <> "X" And _
                               objMobileViewOrderParam.status.Trim <> "PX" And _
                               objMobileViewOrderParam.status.Trim <> "A" Then
                            jsMobileViewOrderResult.msg = "[status] format is not correct!!"
                            Exit Try
                        End If
                        ' The stock filter is upper-cased only when it is not blank, so a blank
                        ' value is sent unchanged.
                        If objMobileViewOrderParam.stock.Trim <> "" Then
                            objMobileViewOrderParam.stock = objMobileViewOrderParam.stock.Trim.ToUpper
                        End If
                        If objMobileViewOrderParam.broker_id.Trim = "" Then
                            jsMobileViewOrderResult.msg = "[broker_id] is empty!"
                            Exit Try
                        End If
                        If objMobileViewOrderParam.authen_key.Trim = "" Then
                            jsMobileViewOrderResult.msg = "[authen_key] is empty!"
                            Exit Try
                        End If

                        ' This setting is process-wide, as in CancelOrder, and affects all later
                        ' outgoing connections.
                        If UseSecurityProtocalResp = "Y" Then
                            System.Net.ServicePointManager.SecurityProtocol = System.Net.SecurityProtocolType.Tls12
                        End If
                        strAPI = Get_API_URL(objMobileViewOrderParam.broker_id)

                        Dim RequestInfo As New RequestInfoItem
                        RequestInfo = _biz.GetRequestInfo()
                        Dim objViewOrderParam As New ViewOrderParam
                        With objViewOrderParam
                            ' Only the account is AES-encrypted. Stock and status travel in plain
                            ' form.
                            .Account = EncryptDataToAES(objMobileViewOrderParam.account, True)
                            .Stock = objMobileViewOrderParam.stock
                            .Status = objMobileViewOrderParam.status
                        End With
                        Dim objViewOrderBuySellParam As New ViewOrderBuySellParam
                        With objViewOrderBuySellParam
                            .WebMethod = "vieworder"
                            .Data = objViewOrderParam
                            .AuthenKey = objMobileViewOrderParam.authen_key
                        End With

                        client = New RestSharp.RestClient(strAPI)
                        request.AddJsonBody(objViewOrderBuySellParam)
                        response = client.Execute(request)

                        If response.IsSuccessful = True Then
                            Try
                                itemEncrypRespond = JsonConvert.DeserializeObject(Of EncryptRespond)(response.Content)
                                ' On code 0 the orders are decrypted from DataResponse and
                                ' reshaped for the client before being returned.
                                If itemEncrypRespond.Results.Code = 0 Then
                                    itemViewOrder = JsonConvert.DeserializeObject(Of ViewOrderResultItem)(DecryptStringFromBytes(itemEncrypRespond.DataResponse, True))
                                    If itemViewOrder.Orders.Count <> 0 Then
                                        For i As Integer = 0 To itemViewOrder.Orders.Count - 1
                                            Dim dt As DateTime
                                            Dim strsenddate As String
                                            ' A SendDate in yyyyMMdd form is rewritten with dashes
                                            ' as yyyy-MM-dd, and a value that does not parse is
                                            ' left as the broker sent it.
                                            If DateTime.TryParseExact(itemViewOrder.Orders(i).SendDate, "yyyyMMdd", Nothing, System.Globalization.DateTimeStyles.None, dt) Then
                                                strsenddate = dt.ToString("yyyy-MM-dd")
                                                itemViewOrder.Orders(i).SendDate = strsenddate
                                            End If
                                            ' When the visible volume equals the total volume,
                                            ' PublishVolume is blanked. For example, Volume "1000"
                                            ' and PublishVolume "1000" give PublishVolume "",
                                            ' while "1000" and "200" are kept. A null value
                                            ' compares equal to "" in VB, so null volumes skip
                                            ' this step. A non-numeric volume makes CInt throw
                                            ' into the Catch below.
                                            If itemViewOrder.Orders(i).Volume <> "" AndAlso itemViewOrder.Orders(i).PublishVolume <> "" Then
                                                If CInt(itemViewOrder.Orders(i).Volume) = CInt(itemViewOrder.Orders(i).PublishVolume) Then
                                                    itemViewOrder.Orders(i).PublishVolume = ""
                                                End If
                                            End If
                                        Next
                                    End If

                                    ' The broker's message and result codes are copied onto the
                                    ' returned data, so the client sees them next to the orders.
                                    jsMobileViewOrderResult.msg = itemEncrypRespond.Results.Message
                                    jsMobileViewOrderResult.data = itemViewOrder
                                    jsMobileViewOrderResult.data.Results = itemEncrypRespond.Results
                                    jsMobileViewOrderResult.status = True
                                Else
                                    ' Code -4 flags the expired trade session on _biz and replaces
                                    ' the broker's message with a fixed text.
                                    If itemEncrypRespond.Results.Code = -4 Then
                                        _biz.bSessionTradeExpired = True
                                        jsMobileViewOrderResult.msg = "Session has expired"
                                    Else
                                        jsMobileViewOrderResult.msg = itemEncrypRespond.Results.Message
                                    End If
                                End If
                            Catch ex As Exception
                                ' Any failure while parsing or reshaping the reply falls back to
                                ' reading the body as a plain message. If that also fails, msg
                                ' keeps whatever was set before.
                                oEMSG = JsonConvert.DeserializeObject(Of BuySellResultMSG)(response.Content)
                                If oEMSG IsNot Nothing AndAlso oEMSG.Message IsNot Nothing Then
                                    jsMobileViewOrderResult.msg = oEMSG.Message
                                End If
                            End Try
                        Else
                            jsMobileViewOrderResult.msg = response.ErrorMessage
                        End If
                    Else
                        jsMobileViewOrderResult.msg = "[param] format is not correct!"
                    End If
                Else
                    jsMobileViewOrderResult.msg = "[param] is empty!"
                End If
            Catch ex As Exception
                _biz.DetectErrorMsg(ex, System.Reflection.MethodInfo.GetCurrentMethod.ToString & " : " & ex.Message)
                jsMobileViewOrderResult.msg = "ERROR : " & System.Reflection.MethodInfo.GetCurrentMethod.ToString & " : " & ex.Message
            End Try
            jsMobileViewOrderResult.end_timestamp = Now.ToString("yyyy-MM-dd HH:mm:ss", oGlobalCulture)

            ' The result is encrypted on every path, including validation errors and caught
            ' exceptions.
            retGenerateResponse = EncryptData(jsMobileViewOrderResult)
            Return retGenerateResponse
        End Function

        ''' <summary>
        ''' Turns a compact date string into a dashed one by fixed positions: for example "12345678"
        ''' gives "1234-56-78". Characters after the eighth are dropped. A trimmed input shorter
        ''' than eight characters is returned as it is, and null becomes "".
        ''' </summary>
        Private Function ConvertOrderDatetoDate(ByVal strRet As String) As String
            Dim strDate As String = ""
            Dim strMonth As String = ""
            Dim strYear As String = ""
            Dim retGenerateResponse As String = ""
            Try
                If strRet Is Nothing Then
                    strRet = ""
                End If
                strRet = strRet.Trim
                If strRet <> "" Then
                    ' The length check ensures all three Substring calls are in range, so the
                    ' empty Catch does not handle out-of-range slices.
                    If strRet.Length >= 8 Then
                        strYear = strRet.Substring(0, 4)
                        strMonth = strRet.Substring(4, 2)
                        strDate = strRet.Substring(6, 2)

                        strRet = strYear & "-" & strMonth & "-" & strDate
                    End If
                End If
            Catch ex As Exception

            End Try
            Return strRet
        End Function

        ''' <summary>
        ''' Turns a compact time string into a colon-separated one by fixed positions: "123456"
        ''' gives "12:34:56". Characters after the sixth are dropped. Shorter trimmed input is
        ''' returned unchanged, and null becomes "".
        ''' </summary>
        Private Function ConvertOrderTimetoTimestamp(ByVal strRet As String) As String
            Dim strHour As String = ""
            Dim strMin As String = ""
            Dim strSec As String = ""
            Dim retGenerateResponse As String = ""
            Try
                If strRet Is Nothing Then
                    strRet = ""
                End If
                strRet = strRet.Trim
                If strRet <> "" Then
                    ' Six characters are needed because the last slice starts at index 4 and takes
                    ' two characters.
                    If strRet.Length >= 6 Then
                        strHour = strRet.Substring(0, 2)
                        strMin = strRet.Substring(2, 2)
                        strSec = strRet.Substring(4, 2)

                        strRet = strHour & ":" & strMin & ":" & strSec
                    End If
                End If
            Catch ex As Exception

            End Try
            Return strRet
        End Function

#End Region


    End Class

End Namespace
