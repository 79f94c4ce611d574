Imports Newtonsoft.Json

Namespace solveRen
    Partial Public Class RequestCommand

        ''' <summary>
        ''' Verifies a user's OTP with the broker and, on success, can register the device for push
        ''' notifications, returning an encrypted VerifyOTPResult. The broker URL comes from the
        ''' trade API center when the client sends a version, otherwise from Get_API_URL. Unlike
        ''' SendOrder, the empty-parameter and bad-format cases are handled by the nested Else
        ''' branches at the end rather than by GoTo.
        ''' </summary>
        Public Function VerifyOTP(ByVal Param As String) As String
            Dim retVal As String = ""
            Dim result As New VerifyOTPResult
            Dim resultItem As New VerifyOTPResultItem
            Dim resultRespond As New EncryptRespond
            Dim pObj As MobileVerifyOTPParam = Nothing

            Dim response As RestSharp.RestResponse = Nothing
            Dim request As New RestSharp.RestRequest(RestSharp.Method.POST)
            Dim client As RestSharp.RestClient = Nothing

            Dim url_api As String = ""
            Dim sLocalIP As String
            Dim oBuySellResultMSG As BuySellResultMSG = Nothing

            Dim strUseSecurityProtocalRequest As String = _biz.strUseSecurityProtocalRequest

            result.start_timestamp = Now.ToString("yyyy-MM-dd HH:mm:ss", oGlobalCulture)

            Try

                ' Nothing is treated as empty so Trim cannot throw. An empty value falls through
                ' to the "[param] is empty!" branch at the end.
                If Param Is Nothing Then
                    Param = ""
                End If

                Param = Param.Trim
                If Param <> "" Then
                    ' If decryption or deserialization throws, pObj stays Nothing and the Else
                    ' branch below overwrites this message with the format error.
                    Try
                        Param = DecryptData(Param)
                        pObj = JsonConvert.DeserializeObject(Of MobileVerifyOTPParam)(Param)
                    Catch ex As Exception
                        _biz.DetectErrorMsg(ex, System.Reflection.MethodBase.GetCurrentMethod().ToString & " : " & ex.Message)
                        result.msg = "VerifyOTP json convert error: " & ex.Message
                    End Try

                    If pObj IsNot Nothing Then
                        ' Each required field is checked in turn, and the first empty one ends the
                        ' call. local_iP is not in this list because an empty value is replaced
                        ' further down.
                        If pObj.user_id.Trim = "" Then
                            result.msg = "[user_id] is empty!"
                            GoTo EndProcess
                        End If

                        If pObj.password.Trim = "" Then
                            result.msg = "[password] is empty!"
                            GoTo EndProcess
                        End If

                        If pObj.phonenumber.Trim = "" Then
                            result.msg = "[phonenumber] is empty!"
                            GoTo EndProcess
                        End If

                        If pObj.broker_id.Trim = "" Then
                            result.msg = "[broker_id] is empty!"
                            GoTo EndProcess
                        End If

                        If pObj.request_id.Trim = "" Then
                            result.msg = "[request_id] is empty!"
                            GoTo EndProcess
                        End If

                        If pObj.ref_otp.Trim = "" Then
                            result.msg = "[ref_otp] is empty!"
                            GoTo EndProcess
                        End If

                        If pObj.otp.Trim = "" Then
                            result.msg = "[otp] is empty!"
                            GoTo EndProcess
                        End If

                        If pObj.device_id.Trim = "" Then
                            result.msg = "[device_id] is empty!"
                            GoTo EndProcess
                        End If

                        If pObj.device_model.Trim = "" Then
                            result.msg = "[device_model] is empty!"
                            GoTo EndProcess
                        End If

                        If pObj.device_name.Trim = "" Then
                            result.msg = "[device_name] is empty!"
                            GoTo EndProcess
                        End If

                        If pObj.authen_key.Trim = "" Then
                            result.msg = "[authen_key] is empty!"
                            GoTo EndProcess
                        End If

                        ' Switches the process-wide protocol to TLS 1.2 for this and every later
                        ' outbound connection.
                        If strUseSecurityProtocalRequest = "Y" Then
                            Net.ServicePointManager.SecurityProtocol = Net.SecurityProtocolType.Tls12
                        End If

                        'request url
                        If pObj.client_version <> "" Then

                            ' Reached only when client_version is non-empty. VB string comparison
                            ' treats Nothing as "", so a missing client_version takes the
                            ' Get_API_URL branch below.
                            Dim str_BrokerId As String = _biz.GetBrokerIdForSTI(pObj.broker_id)

                            Try
                                ' The lookup posts the broker id, a terminal id and the client
                                ' version to the trade API center and uses the URL it returns.
                                If _biz.TradeAPICenterURL <> "" Then
                                    Dim oParamReq As New GetBrokerTradeURLParam
                                    Dim oResultURL As New GetBrokerTradeURLResult

                                    Dim responseURL As RestSharp.RestResponse = Nothing
                                    Dim requestURL As New RestSharp.RestRequest(RestSharp.Method.POST)
                                    Dim clientURL As RestSharp.RestClient = Nothing

                                    With oParamReq
                                        ' Broker "98" is sent as "90"; every other broker uses the
                                        ' id returned by GetBrokerIdForSTI.
                                        If pObj.broker_id = "98" Then
                                            .BrokerId = "90"
                                        Else
                                            .BrokerId = str_BrokerId
                                        End If
                                        ' TerminalId is "5" for a device_name of "IOS" (trimmed,
                                        ' any case) and "6" otherwise. It is used only for this
                                        ' lookup; VerifyOTPParam below takes terminalid from the
                                        ' client.
                                        If pObj.device_name.Trim.ToUpper = "IOS" Then
                                            .TerminalId = "5"
                                        Else
                                            .TerminalId = "6"
                                        End If
                                        .Version = pObj.client_version
                                    End With

                                    clientURL = New RestSharp.RestClient(_biz.TradeAPICenterURL)
                                    requestURL.AddJsonBody(oParamReq)
                                    responseURL = clientURL.Execute(requestURL)

                                    ' A transport failure or a non-zero Results.Code from the
                                    ' center ends the call with that message instead of falling
                                    ' back to Get_API_URL.
                                    If responseURL.IsSuccessful Then
                                        oResultURL = JsonConvert.DeserializeObject(Of GetBrokerTradeURLResult)(responseURL.Content)
                                        If oResultURL.Results.Code = 0 Then
                                            url_api = oResultURL.BrokerInfo.Url
                                        Else
                                            result.msg = oResultURL.Results.Message
                                            GoTo EndProcess
                                        End If
                                    Else
                                        result.msg = responseURL.ErrorMessage
                                        GoTo EndProcess
                                    End If

                                End If
                            Catch ex As Exception
                                ' An exception during the lookup, such as unparsable JSON or a
                                ' missing BrokerInfo, falls back to the broker URL from
                                ' Get_API_URL. The GoTo EndProcess jumps inside the Try leave it
                                ' without reaching this Catch.
                                url_api = Get_API_URL(pObj.broker_id)
                            End Try
                        Else
                            url_api = Get_API_URL(pObj.broker_id)
                        End If

                        Dim oInfo As New RequestInfoItem
                        oInfo = _biz.GetRequestInfo

                        ' The client-supplied local IP is used when present; otherwise the
                        ' caller's IP from the request info is used. SendOrder, by contrast,
                        ' always sends the request-info IP.
                        sLocalIP = ""
                        If pObj.local_iP.Trim = "" Then
                            sLocalIP = oInfo.http_client_ip
                        Else
                            sLocalIP = pObj.local_iP
                        End If

                        ' Password and phone number are AES-encrypted individually. The OTP, its
                        ' reference, the request id and the broker tokens travel as plain values
                        ' in the JSON body.
                        Dim oParam As New VerifyOTPParam
                        With oParam
                            .UserId = pObj.user_id
                            .Password = EncryptDataToAES(pObj.password, True)
                            .PhoneNo = EncryptDataToAES(pObj.phonenumber, True)
                            .BrokerToken2FA = pObj.broker_token_2fa
                            .BrokerKey = pObj.broker_key
                            .RefOTP = pObj.ref_otp
                            .OTP = pObj.otp
                            .TerminalId = pObj.terminalid
                            .RequestId = pObj.request_id
                            .DeviceInfo = New BuySellParamDeviceInfo
                        End With

                        With oParam.DeviceInfo
                            .DeviceId = EncryptDataToAES(pObj.device_id, True)
                            .DeviceModel = EncryptDataToAES(pObj.device_model, True)
                            .DeviceName = EncryptDataToAES(pObj.device_name, True)
                            .LocalIp = EncryptDataToAES(sLocalIP, True)
                            .UserAgent = oInfo.user_agent
                        End With

                        ' Same envelope shape as SendOrder, dispatched with WebMethod "verifyotp".
                        Dim oParamBuySell As New VerifyOTPBuySellParam
                        With oParamBuySell
                            .WebMethod = "verifyotp"
                            .Data = oParam
                            .AuthenKey = pObj.authen_key
                        End With

                        'RestSharp
                        client = New RestSharp.RestClient(url_api)
                        request.AddJsonBody(oParamBuySell)
                        response = client.Execute(request)

                        ' Results.Code 0 means verified, -4 flags the trade session as expired on
                        ' _biz, and anything else returns the broker's message.
                        If response.IsSuccessful Then
                            Try
                                resultRespond = JsonConvert.DeserializeObject(Of EncryptRespond)(response.Content)

                                If resultRespond.Results.Code = 0 Then
                                    'success
                                    result.msg = resultRespond.Results.Message

                                    ' The decrypted DataResponse carries AuthenInfo, whose Account
                                    ' and AuthenKey are reused for the push registration below.
                                    resultItem = JsonConvert.DeserializeObject(Of VerifyOTPResultItem)(DecryptStringFromBytes(resultRespond.DataResponse, True))

                                    result.data = resultItem
                                    result.data.Results = resultRespond.Results
                                    result.status = True

                                    'register the device for push notifications
                                    If pObj.noti_token <> "" Then
                                        ' Runs only when a noti_token was sent. It pairs the
                                        ' client's user_tordano as user_id with the trading
                                        ' user_id as user_trade. Account and authen_key come from
                                        ' the OTP response rather than from the request.
                                        Dim oPushParam As New MobileSavePushAccountParam
                                        With oPushParam
                                            .broker_id = pObj.broker_id
                                            .user_id = pObj.user_tordano
                                            .user_trade = pObj.user_id
                                            .terminalid = pObj.terminalid
                                            .account = resultItem.AuthenInfo.Account
                                            .appregis = pObj.app_regis
                                            .cloudregis = pObj.noti_type
                                            .authen_key = resultItem.AuthenInfo.AuthenKey
                                            .noti_token = pObj.noti_token
                                        End With

                                        ' SavePushAccount takes and returns encrypted strings,
                                        ' hence the EncryptData/DecryptData round trip, and it is
                                        ' given url_api, the URL resolved above. Its outcome goes
                                        ' only into savenoti and noti_msg, so status stays True
                                        ' when it reports failure.
                                        Dim oPushResult As SavePushAccountResult = JsonConvert.DeserializeObject(Of SavePushAccountResult)(DecryptData(SavePushAccount(EncryptData(oPushParam), url_api)))
                                        result.savenoti = oPushResult.status
                                        result.noti_msg = oPushResult.msg
                                    End If

                                ElseIf resultRespond.Results.Code = -4 Then
                                    _biz.bSessionTradeExpired = True
                                    result.msg = "Session has expired"
                                Else
                                    result.msg = resultRespond.Results.Message
                                End If
                            Catch ex As Exception
                                ' When the body is not an EncryptRespond, it is read as a plain
                                ' BuySellResultMSG, and its Message, if present, becomes the
                                ' result message. An exception here propagates to the outer Catch.
                                oBuySellResultMSG = JsonConvert.DeserializeObject(Of BuySellResultMSG)(response.Content)

                                If oBuySellResultMSG IsNot Nothing AndAlso oBuySellResultMSG.Message IsNot Nothing Then
                                    result.msg = oBuySellResultMSG.Message
                                End If
                            End Try
                        Else
                            ' A transport or HTTP failure returns RestSharp's ErrorMessage as the
                            ' result message.
                            result.msg = response.ErrorMessage
                        End If

                    Else
                        result.msg = "[param] format is not correct!"
                    End If
                Else
                    result.msg = "[param] is empty!"
                End If

            Catch ex As Exception
                _biz.DetectErrorMsg(ex, System.Reflection.MethodBase.GetCurrentMethod().ToString & " : " & ex.Message)
                result.msg = "ERROR : " & System.Reflection.MethodBase.GetCurrentMethod().ToString & " : " & ex.Message
            End Try

' Target of every early exit. Validation failures, caught exceptions and successes all end here
' with an end timestamp and an encrypted result.
EndProcess:

            result.end_timestamp = Now.ToString("yyyy-MM-dd HH:mm:ss", oGlobalCulture)

            retVal = EncryptData(result)
            Return retVal
        End Function

        ''' <summary>
        ''' Asks the broker for a customer's credit on one stock and returns an encrypted
        ''' ViewCustomerCreditByStockResult. It follows the same decrypt, validate, post and decode
        ''' sequence as VerifyOTP with fewer checks. Account, stock, broker_id and authen_key are
        ''' required, and the URL always comes from Get_API_URL.
        ''' </summary>
        Public Function ViewCustomerCreditByStock(ByVal Param As String) As String
            Dim retVal As String = ""
            Dim result As New ViewCustomerCreditByStockResult
            Dim resultItem As New ViewCustomerCreditByStockResultItem
            Dim resultRespond As New EncryptRespond
            Dim pObj As MobileViewCustomerCreditByStockParam = Nothing

            Dim response As RestSharp.RestResponse = Nothing
            Dim request As New RestSharp.RestRequest(RestSharp.Method.POST)
            Dim client As RestSharp.RestClient = Nothing

            Dim url_api As String = ""
            Dim oBuySellResultMSG As BuySellResultMSG = Nothing

            Dim strUseSecurityProtocalRequest As String = _biz.strUseSecurityProtocalRequest

            result.start_timestamp = Now.ToString("yyyy-MM-dd HH:mm:ss", oGlobalCulture)

            Try
                If Param Is Nothing Then
                    Param = ""
                End If

                Param = Param.Trim
                If Param <> "" Then
                    Try
                        Param = DecryptData(Param)
                        pObj = JsonConvert.DeserializeObject(Of MobileViewCustomerCreditByStockParam)(Param)
                    Catch ex As Exception
                        _biz.DetectErrorMsg(ex, System.Reflection.MethodBase.GetCurrentMethod().ToString & " : " & ex.Message)
                        result.msg = "CustomerCreditByStock json convert error: " & ex.Message
                    End Try

                    If pObj IsNot Nothing Then

                        If pObj.account.Trim = "" Then
                            result.msg = "[account] is empty!"
                            GoTo EndProcess
                        End If

                        If pObj.stock.Trim = "" Then
                            result.msg = "[stock] is empty!"
                            GoTo EndProcess
                        End If

                        If pObj.broker_id.Trim = "" Then
                            result.msg = "[broker_id] is empty!"
                            GoTo EndProcess
                        End If

                        If pObj.authen_key.Trim = "" Then
                            result.msg = "[authen_key] is empty!"
                            GoTo EndProcess
                        End If

                        If strUseSecurityProtocalRequest = "Y" Then
                            Net.ServicePointManager.SecurityProtocol = Net.SecurityProtocolType.Tls12
                        End If

                        url_api = Get_API_URL(pObj.broker_id)

                        Dim oParam As New ViewCustomerCreditByStockParam
                        With oParam
                            ' Only the account is AES-encrypted. The stock is trimmed and
                            ' upper-cased, so " abc " is sent as "ABC".
                            .Account = EncryptDataToAES(pObj.account, True)
                            .Stock = pObj.stock.Trim.ToUpper
                        End With

                        Dim oParamBuySell As New ViewCustomerCreditByStockBuySellParam
                        With oParamBuySell
                            .WebMethod = "viewcustomercreditbystock"
                            .Data = oParam
                            .AuthenKey = pObj.authen_key
                            ' WebOrderApi is copied from the client into the envelope unchanged.
                            .WebOrderApi = pObj.WebOrderApi
                        End With

                        'RestSharp
                        client = New RestSharp.RestClient(url_api)
                        request.AddJsonBody(oParamBuySell)
                        response = client.Execute(request)

                        If response.IsSuccessful Then
                            Try
                                resultRespond = JsonConvert.DeserializeObject(Of EncryptRespond)(response.Content)

                                ' Code handling matches VerifyOTP: 0 decodes DataResponse into the
                                ' result, -4 flags an expired trade session, and anything else
                                ' returns the broker's message.
                                If resultRespond.Results.Code = 0 Then
                                    'success
                                    result.msg = resultRespond.Results.Message

                                    resultItem = JsonConvert.DeserializeObject(Of ViewCustomerCreditByStockResultItem)(DecryptStringFromBytes(resultRespond.DataResponse, True))

                                    result.data = resultItem
                                    result.data.Results = resultRespond.Results
                                    result.status = True

                                ElseIf resultRespond.Results.Code = -4 Then
                                    _biz.bSessionTradeExpired = True
                                    result.msg = "Session has expired"
                                Else
                                    result.msg = resultRespond.Results.Message
                                End If
                            Catch ex As Exception
                                ' Fallback for a body that is not an EncryptRespond. A Message
                                ' from a plain BuySellResultMSG replaces the result message.
                                oBuySellResultMSG = JsonConvert.DeserializeObject(Of BuySellResultMSG)(response.Content)

                                If oBuySellResultMSG IsNot Nothing AndAlso oBuySellResultMSG.Message IsNot Nothing Then
                                    result.msg = oBuySellResultMSG.Message
                                End If
                            End Try
                        Else
                            result.msg = response.ErrorMessage
                        End If

                    Else
                        result.msg = "[param] format is not correct!"
                    End If
                Else
                    result.msg = "[param] is empty!"
                End If

            Catch ex As Exception
                _biz.DetectErrorMsg(ex, System.Reflection.MethodBase.GetCurrentMethod().ToString & " : " & ex.Message)
                result.msg = "ERROR : " & System.Reflection.MethodBase.GetCurrentMethod().ToString & " : " & ex.Message
            End Try

EndProcess:

            result.end_timestamp = Now.ToString("yyyy-MM-dd HH:mm:ss", oGlobalCulture)

            retVal = EncryptData(result)
            Return retVal
        End Function

        ''' <summary>
        ''' Looks up one or more orders by number and returns an encrypted ViewOrderByOrderNoResult.
        ''' SendOrder calls it right after a successful send, passing an encrypted
        ''' MobileViewOrderByOrderNoParam and decrypting the reply. Its validation messages and the
        ''' FailsOrder list it returns therefore decide SendOrder's final outcome.
        ''' </summary>
        Public Function ViewOrderByOrderNo(ByVal Param As String) As String
            Dim retVal As String = ""
            Dim result As New ViewOrderByOrderNoResult
            Dim resultItem As New ViewOrderByOrderNoResultItem
            Dim resultRespond As New EncryptRespond
            Dim pObj As MobileViewOrderByOrderNoParam = Nothing

            Dim response As RestSharp.RestResponse = Nothing
            Dim request As New RestSharp.RestRequest(RestSharp.Method.POST)
            Dim client As RestSharp.RestClient = Nothing

            Dim url_api As String = ""
            Dim oBuySellResultMSG As BuySellResultMSG = Nothing

            Dim strUseSecurityProtocalRequest As String = _biz.strUseSecurityProtocalRequest

            result.start_timestamp = Now.ToString("yyyy-MM-dd HH:mm:ss", oGlobalCulture)

            Try
                If Param Is Nothing Then
                    Param = ""
                End If

                Param = Param.Trim
                If Param <> "" Then
                    Try
                        Param = DecryptData(Param)
                        pObj = JsonConvert.DeserializeObject(Of MobileViewOrderByOrderNoParam)(Param)
                    Catch ex As Exception
                        _biz.DetectErrorMsg(ex, System.Reflection.MethodBase.GetCurrentMethod().ToString & " : " & ex.Message)
                        result.msg = "ViewOrderByOrderNo json convert error: " & ex.Message
                    End Try

                    If pObj IsNot Nothing Then

                        If pObj.account.Trim = "" Then
                            result.msg = "[account] is empty!"
                            GoTo EndProcess
                        End If

                        If pObj.broker_id.Trim = "" Then
                            result.msg = "[broker_id] is empty!"
                            GoTo EndProcess
                        End If

                        ' orderlist must hold at least one entry. OrElse stops at Nothing, so
                        ' Count is never read on a missing list.
                        If pObj.orderlist Is Nothing OrElse pObj.orderlist.Count = 0 Then
                            result.msg = "[orderlist] is empty!"
                            GoTo EndProcess
                        End If

                        If pObj.authen_key.Trim = "" Then
                            result.msg = "[authen_key] is empty!"
                            GoTo EndProcess
                        End If

                        If strUseSecurityProtocalRequest = "Y" Then
                            Net.ServicePointManager.SecurityProtocol = Net.SecurityProtocolType.Tls12
                        End If

                        url_api = Get_API_URL(pObj.broker_id)

                        Dim oParam As New ViewOrderByOrderNoParam
                        With oParam
                            ' The account arrives in plain text and is encrypted here, which is
                            ' why SendOrder fills viewParam.account with the unencrypted account.
                            ' The order list is forwarded as given, each entry with its
                            ' OrderNumber, IsAfterClose and ActionType.
                            .Account = EncryptDataToAES(pObj.account, True)
                            .OrderList = pObj.orderlist
                        End With

                        Dim oParamBuySell As New ViewOrderByOrderNoBuySellParam
                        With oParamBuySell
                            .WebMethod = "vieworderbyorderno"
                            .Data = oParam
                            .AuthenKey = pObj.authen_key
                        End With

                        'RestSharp
                        client = New RestSharp.RestClient(url_api)
                        request.AddJsonBody(oParamBuySell)
                        response = client.Execute(request)

                        If response.IsSuccessful Then
                            Try
                                resultRespond = JsonConvert.DeserializeObject(Of EncryptRespond)(response.Content)

                                ' On code 0 the decrypted data includes the FailsOrder list that
                                ' SendOrder inspects; -4 flags an expired trade session on _biz.
                                If resultRespond.Results.Code = 0 Then
                                    'success
                                    result.msg = resultRespond.Results.Message

                                    resultItem = JsonConvert.DeserializeObject(Of ViewOrderByOrderNoResultItem)(DecryptStringFromBytes(resultRespond.DataResponse, True))

                                    result.data = resultItem
                                    result.data.Results = resultRespond.Results
                                    result.status = True

                                ElseIf resultRespond.Results.Code = -4 Then
                                    _biz.bSessionTradeExpired = True
                                    result.msg = "Session has expired"
                                Else
                                    result.msg = resultRespond.Results.Message
                                End If
                            Catch ex As Exception
                                ' Fallback parse of a plain BuySellResultMSG body, the same as in
                                ' the other methods.
                                oBuySellResultMSG = JsonConvert.DeserializeObject(Of BuySellResultMSG)(response.Content)

                                If oBuySellResultMSG IsNot Nothing AndAlso oBuySellResultMSG.Message IsNot Nothing Then
                                    result.msg = oBuySellResultMSG.Message
                                End If
                            End Try
                        Else
                            result.msg = response.ErrorMessage
                        End If

                    Else
                        result.msg = "[param] format is not correct!"
                    End If
                Else
                    result.msg = "[param] is empty!"
                End If

            Catch ex As Exception
                _biz.DetectErrorMsg(ex, System.Reflection.MethodBase.GetCurrentMethod().ToString & " : " & ex.Message)
                result.msg = "ERROR : " & System.Reflection.MethodBase.GetCurrentMethod().ToString & " : " & ex.Message
            End Try

' Common exit: sets end_timestamp and returns the encrypted result, which SendOrder decrypts with
' DecryptData.
EndProcess:

            result.end_timestamp = Now.ToString("yyyy-MM-dd HH:mm:ss", oGlobalCulture)

            retVal = EncryptData(result)
            Return retVal
        End Function

    End Class
End Namespace
