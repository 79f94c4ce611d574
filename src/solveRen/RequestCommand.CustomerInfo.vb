Imports System.Net
Imports System.Web
Imports System.Security.Cryptography
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports solveRen.RequestCommand


Namespace solveRen
Partial Public Class RequestCommand

    ''' <summary>
    ''' Takes an encrypted request string and always returns an encrypted result string, even on
    ''' failure. It decrypts the input with DecryptData and parses it as a MobileViewOrderInfoParam,
    ''' then posts a "vieworderinfo" envelope to the broker's web API and decrypts the returned
    ''' DataResponse into the order details. result.status becomes True only on the success path.
    ''' </summary>
    Public Function ViewOrderInfo(Param As String) As String
        Dim result_str As String = ""
        Dim rtn As String = ""

        ' Collects msg, timestamps, data and status; the success, error and exception paths all
        ' write into this one object, which is encrypted at the end.
        Dim result As New ViewOrderInfoResult
        Dim result_item As New ViewOrderInfoResultItem
        Dim results As New EncryptRespond
        Dim cus_param As MobileViewOrderInfoParam = Nothing
        Dim response As RestSharp.RestResponse = Nothing
        Dim request As New RestSharp.RestRequest(RestSharp.Method.POST)
        Dim client As RestSharp.RestClient = Nothing
        Dim web_api As String = ""

        Dim errorResult As BuySellResultMSG = Nothing

        ' Read once per call; only the value "Y" forces TLS 1.2 before the outbound call.
        Dim strSecurityProtocalRequest As String = _biz.strUseSecurityProtocalRequest

        ' Stamped before any validation, so even a rejected request returns both a start and an
        ' end timestamp.
        result.start_timestamp = Now.ToString("yyyy-MM-dd HH:mm:ss", oGlobalCulture)

        Try

            ' Nothing is turned into "" so that Trim cannot throw; input made only of whitespace
            ' also ends up in the "[param] is empty!" branch.
            If Param Is Nothing Then Param = ""
            Param = Param.Trim

            If Param <> "" Then

                ' A decryption or JSON failure is logged here and leaves cus_param as Nothing. The
                ' branch below then replaces this msg with "[param] format is not correct!". The
                ' same happens when the decrypted text is the JSON literal null.
                Try
                    Param = DecryptData(Param)

                    cus_param = JsonConvert.DeserializeObject(Of MobileViewOrderInfoParam)(Param)
                Catch ex As Exception
                    _biz.DetectErrorMsg(ex, System.Reflection.MethodBase.GetCurrentMethod.ToString & " : " & ex.Message)
                    result.msg = "ViewOrderInfo json convert error: " & ex.Message
                End Try

                If cus_param IsNot Nothing Then

                    ' Checks run in this order and the first empty field decides the message. A
                    ' field that is Nothing makes Trim throw, which the outer Catch turns into an
                    ' "ERROR : ..." message.
                    If cus_param.broker_id.Trim = "" Then
                        result.msg = "[broker_id] is empty!"
                    ElseIf cus_param.order_number.Trim = "" Then
                        result.msg = "[order_number] is empty!"
                    ElseIf cus_param.senddate.Trim = "" Then
                        result.msg = "[senddate] is empty!"
                    ElseIf cus_param.authen_key.Trim = "" Then
                        result.msg = "[authen_key] is empty!"
                    Else

                        ' ServicePointManager.SecurityProtocol is process-wide, so this affects
                        ' every later connection in the process, not only this request; any value
                        ' other than "Y" leaves the current setting untouched.
                        If strSecurityProtocalRequest = "Y" Then
                            'force TLS 1.2
                            System.Net.ServicePointManager.SecurityProtocol = System.Net.SecurityProtocolType.Tls12
                        End If

                        'Web API
                        web_api = Get_API_URL(cus_param.broker_id)

                        Dim _request_info As New RequestInfoItem

                        _request_info = _biz.GetRequestInfo


                        ' Order number, send date and after-close flag are copied as received.
                        ' Unlike the account in the other two methods, nothing here is encrypted
                        ' before sending.
                        Dim buy_sell_data As New ViewOrderInfoParam
                        With buy_sell_data
                            .OrderNumber = cus_param.order_number
                            .SendDate = cus_param.senddate
                            .IsAfterClose = cus_param.after_close
                        End With

                        ' Outer envelope: WebMethod names the remote operation, and the caller's
                        ' authen_key is forwarded unchanged.
                        Dim main_data As New ViewOrderInfoBuySellParam
                        With main_data
                            .WebMethod = "vieworderinfo"
                            .Data = buy_sell_data
                            .AuthenKey = cus_param.authen_key
                        End With

                        'BUY SELL REQUEST
                        client = New RestSharp.RestClient(web_api)

                        ' The RestRequest was created as a POST at the top of the method;
                        ' RestSharp serializes the envelope as the JSON body.
                        request.AddJsonBody(main_data)
                        response = client.Execute(request)

                        ' IsSuccessful is false for transport failures and non-success HTTP
                        ' statuses; in that case RestSharp's ErrorMessage is returned as msg.
                        If response.IsSuccessful Then

                            Try
                                ' The reply is an EncryptRespond: Results carries Code and
                                ' Message, and DataResponse carries the encrypted payload that is
                                ' decoded only when Code is 0.
                                results = JsonConvert.DeserializeObject(Of EncryptRespond)(response.Content)


                                ' Code 0 means success, -4 marks an expired trading session, and
                                ' any other code just passes the server's message through.
                                If results.Results.Code = 0 Then
                                    ' DataResponse is decrypted with DecryptStringFromBytes(…,
                                    ' True), and the resulting JSON is parsed into the order
                                    ' details.
                                    result_item = JsonConvert.DeserializeObject(Of ViewOrderInfoResultItem)(DecryptStringFromBytes(results.DataResponse, True))

                                    'SET REJECT
                                    'Sample Replace: "Reject Code : DS,Reject Desc : ไม่พบ Order Number นี้ กรุณาตรวจสอบ"
                                    result_item.OrderInfo.RejectMessage = If(result_item.OrderInfo.RejectMessage, "").Replace(vbLf, "")
                                    ' Worked trace: "Reject Code : AB" & vbLf & "Reject Desc :
                                    ' text" loses the line feed, then the code label, then the
                                    ' desc label becomes a comma, giving "AB,text". The If(…, "")
                                    ' above turns a missing message into "".
                                    result_item.OrderInfo.RejectMessage = result_item.OrderInfo.RejectMessage.Replace("Reject Code : ", "")
                                    result_item.OrderInfo.RejectMessage = result_item.OrderInfo.RejectMessage.Replace("Reject Desc : ", ",")

                                    'Just remove publish vol if equal volume (cannot use same price)
                                    If result_item.OrderInfo.Volume <> "" Then
                                        If result_item.OrderInfo.PublishVolume <> "" Then
                                            If CInt(result_item.OrderInfo.Volume) = CInt(result_item.OrderInfo.PublishVolume) Then
                                                result_item.OrderInfo.PublishVolume = ""
                                            End If
                                        End If
                                    End If

                                    ' On success msg carries the server's message rather than a
                                    ' fixed text.
                                    result.msg = results.Results.Message
                                    result.data = result_item
                                    ' Results is copied into data as well, so the code and message
                                    ' are also visible alongside the order details.
                                    result.data.Results = results.Results
                                    result.status = True

                                ElseIf results.Results.Code = -4 Then
                                    ' The session-expired flag is set on the shared _biz object,
                                    ' so it persists beyond this call; this method only ever sets
                                    ' it and never clears it.
                                    _biz.bSessionTradeExpired = True
                                    result.msg = "Session has expired"
                                Else
                                    result.msg = results.Results.Message
                                End If

                            Catch ex As Exception
                                ' Reached by any failure inside the success branch, such as a bad
                                ' envelope, a decryption error, a missing OrderInfo or a CInt
                                ' failure. The raw body is re-read as a BuySellResultMSG, and its
                                ' Message is used only if present. If this parse itself throws,
                                ' the outer Catch handles it.
                                errorResult = JsonConvert.DeserializeObject(Of BuySellResultMSG)(response.Content)

                                If errorResult IsNot Nothing Then
                                    If errorResult.Message IsNot Nothing Then
                                        result.msg = errorResult.Message
                                    End If
                                End If
                            End Try
                        Else
                            result.msg = response.ErrorMessage
                        End If
                    End If
                Else
                    result.msg = "[param] format is not correct!"
                End If
            Else
                result.msg = "[param] is empty!"
            End If
        Catch ex As Exception
            ' Last-resort handler: logs through _biz.DetectErrorMsg and prefixes msg with the
            ' method signature, so errors can be traced to their entry point.
            _biz.DetectErrorMsg(ex, System.Reflection.MethodBase.GetCurrentMethod.ToString & " : " & ex.Message)
            result.msg = "ERROR : " & System.Reflection.MethodBase.GetCurrentMethod.ToString & " : " & ex.Message
        End Try


        ' Stamped after all branches, so the gap from start_timestamp covers decryption,
        ' validation and the remote call.
        result.end_timestamp = Now.ToString("yyyy-MM-dd HH:mm:ss", oGlobalCulture)

        ' The whole result object goes to EncryptData. ViewCustomerInfo feeds such output back
        ' through DecryptData and JSON parsing, which shows that callers get encrypted JSON.
        result_str = EncryptData(result)

        Return result_str
    End Function

    ''' <summary>
    ''' Uses the same decrypt, validate, post and decrypt pipeline as ViewOrderInfo, with the
    ''' "viewcustomerinfo" method and an AES-encrypted account. When the request also names a stock,
    ''' a successful reply is extended with that stock's on-hand quantity by calling
    ''' ViewCustomerCreditByStock in-process.
    ''' </summary>
    Public Function ViewCustomerInfo(Param As String) As String
        Dim result_str As String = ""
        Dim rtn As String = ""

        Dim result As New ViewCustomerInfoResult
        Dim result_item As New ViewCustomerInfoResultItem
        Dim results As New EncryptRespond
        Dim cus_param As MobileViewCustomerInfoParam = Nothing
        Dim response As RestSharp.RestResponse = Nothing
        Dim request As New RestSharp.RestRequest(RestSharp.Method.POST)
        Dim client As RestSharp.RestClient = Nothing
        Dim web_api As String = ""

        Dim errorResult As BuySellResultMSG = Nothing

        Dim strSecurityProtocalRequest As String = _biz.strUseSecurityProtocalRequest

        result.start_timestamp = Now.ToString("yyyy-MM-dd HH:mm:ss", oGlobalCulture)

        Try

            If Param Is Nothing Then Param = ""
            Param = Param.Trim

            If Param <> "" Then

                Try
                    Param = DecryptData(Param)

                    ' Failure here is logged and, as in ViewOrderInfo, ends with the "[param]
                    ' format is not correct!" message.
                    cus_param = JsonConvert.DeserializeObject(Of MobileViewCustomerInfoParam)(Param)
                Catch ex As Exception
                    _biz.DetectErrorMsg(ex, System.Reflection.MethodBase.GetCurrentMethod.ToString & " : " & ex.Message)
                    result.msg = "CustomerInfo json convert error: " & ex.Message
                End Try

                If Not cus_param Is Nothing Then


                    ' Account, broker_id and authen_key are required, in that order; stock is
                    ' optional and is not checked here.
                    If cus_param.account.Trim = "" Then
                        result.msg = "[account] is empty!"
                    ElseIf cus_param.broker_id.Trim = "" Then
                        result.msg = "[broker_id] is empty!"
                    ElseIf cus_param.authen_key.Trim = "" Then
                        result.msg = "[authen_key] is empty!"
                    Else

                        If strSecurityProtocalRequest = "Y" Then
                            'force TLS 1.2
                            System.Net.ServicePointManager.SecurityProtocol = System.Net.SecurityProtocolType.Tls12
                        End If

                        'Web API
                        web_api = Get_API_URL(cus_param.broker_id)

                        Dim _request_info As New RequestInfoItem

                        _request_info = _biz.GetRequestInfo


                        Dim buy_sell_data As New ViewCustomerInfoParam

                        With buy_sell_data
                            ' The account is encrypted with EncryptDataToAES(…, True) before it
                            ' leaves the process; the remote side receives only the encrypted
                            ' value.
                            .Account = EncryptDataToAES(cus_param.account, True)
                        End With

                        Dim main_data As New ViewCustomerInfoBuySellParam
                        With main_data
                            .WebMethod = "viewcustomerinfo"
                            .Data = buy_sell_data
                            .AuthenKey = cus_param.authen_key
                        End With

                        'BUY SELL REQUEST
                        client = New RestSharp.RestClient(web_api)

                        request.AddJsonBody(main_data)
                        response = client.Execute(request)

                        If response.IsSuccessful Then

                            Try
                                results = JsonConvert.DeserializeObject(Of EncryptRespond)(response.Content)


                                If results.Results.Code = 0 Then
                                    ' msg is set before the payload is decrypted; if decryption
                                    ' then fails, the Catch may overwrite it, and status is never
                                    ' set to True.
                                    result.msg = results.Results.Message

                                    result_item = JsonConvert.DeserializeObject(Of ViewCustomerInfoResultItem)(DecryptStringFromBytes(results.DataResponse, True))

                                    result.data = result_item
                                    result.data.Results = results.Results
                                    result.status = True

                                    ' Created only on the success path and filled with at most one
                                    ' entry, for the requested stock.
                                    result.inport = New List(Of inport_data)

                                    ' In VB a Nothing string compares equal to "", so a missing
                                    ' stock field skips the lookup just as an empty one does.
                                    If cus_param.stock <> "" Then

                                        ' Builds the same parameter object a mobile client would
                                        ' send, so the nested call goes through
                                        ' ViewCustomerCreditByStock's own validation and remote
                                        ' request.
                                        Dim oMobileViewCustomerCreditByStockParam As New MobileViewCustomerCreditByStockParam
                                        With oMobileViewCustomerCreditByStockParam
                                            .broker_id = cus_param.broker_id
                                            .account = cus_param.account
                                            .authen_key = cus_param.authen_key
                                            .stock = cus_param.stock
                                            .WebOrderApi = cus_param.WebOrderApi
                                        End With

                                        ' Round trip through the public entry point: the parameter
                                        ' object is encrypted with EncryptData, handed to
                                        ' ViewCustomerCreditByStock, its encrypted reply is
                                        ' decrypted with DecryptData, and the result is parsed as
                                        ' JSON.
                                        Dim oViewCustomerCreditByStockResult As ViewCustomerCreditByStockResult = JsonConvert.DeserializeObject(Of ViewCustomerCreditByStockResult)(DecryptData(ViewCustomerCreditByStock(EncryptData(oMobileViewCustomerCreditByStockParam))))
                                        Dim inport As New inport_data

                                        ' Only the first StockPosition is used. An empty list
                                        ' makes the index throw, which lands in the Catch below
                                        ' after status and data have already been set.
                                        If Not oViewCustomerCreditByStockResult Is Nothing AndAlso Not oViewCustomerCreditByStockResult.data Is Nothing Then

                                            With inport
                                                .symbol = oViewCustomerCreditByStockResult.data.StockPosition(0).StockSymbol
                                                ' OnHand arrives as text and is converted with CInt;
                                                ' for example "1500" becomes 1500.
                                                .inport = CInt(oViewCustomerCreditByStockResult.data.StockPosition(0).OnHand)
                                            End With

                                        Else

                                            ' When the lookup yields no data, the requested symbol
                                            ' is still reported, with zero on hand.
                                            With inport
                                                .symbol = cus_param.stock
                                                .inport = 0
                                            End With

                                        End If

                                        result.inport.Add(inport)

                                    End If

                                ElseIf results.Results.Code = -4 Then
                                    _biz.bSessionTradeExpired = True
                                    result.msg = "Session has expired"
                                Else
                                    result.msg = results.Results.Message
                                End If

                            Catch ex As Exception
                                ' Same fallback as in ViewOrderInfo: the raw body is re-read as a
                                ' BuySellResultMSG, and its Message replaces msg only if it is not
                                ' Nothing.
                                errorResult = JsonConvert.DeserializeObject(Of BuySellResultMSG)(response.Content)

                                If errorResult IsNot Nothing Then
                                    If errorResult.Message IsNot Nothing Then
                                        result.msg = errorResult.Message
                                    End If
                                End If
                            End Try
                        Else
                            ' A failed HTTP call returns RestSharp's error text as msg, and no
                            ' data is set.
                            result.msg = response.ErrorMessage
                        End If
                    End If


                Else
                    result.msg = "[param] format is not correct!"
                End If
            Else
                result.msg = "[param] is empty!"
            End If
        Catch ex As Exception
            _biz.DetectErrorMsg(ex, System.Reflection.MethodBase.GetCurrentMethod.ToString & " : " & ex.Message)
            result.msg = "ERROR : " & System.Reflection.MethodBase.GetCurrentMethod.ToString & " : " & ex.Message
        End Try


        result.end_timestamp = Now.ToString("yyyy-MM-dd HH:mm:ss", oGlobalCulture)

        result_str = EncryptData(result)


        Return result_str
    End Function

    ''' <summary>
    ''' Uses the same pipeline with the "viewcustomerprojectedprofitloss" method and an
    ''' AES-encrypted account. After decrypting the positions, it builds two derived series: a pie
    ''' chart of each position's share of total current value, and a bar chart of each position's
    ''' percent gain over its average cost. Both are attached to data.
    ''' </summary>
    Public Function ViewCustomerProjectedProfitLoss(Param As String) As String
        Dim rtn As String = ""
        Dim result_str As String = ""

        Dim result As New ViewCustomerProjectedProfitLossResult
        Dim result_item As New ViewCustomerProjectedProfitLossResultItem
        Dim results As New EncryptRespond
        Dim cus_param As MobileViewCustomerProjectedProfitLossParam = Nothing
        Dim response As RestSharp.RestResponse = Nothing
        Dim request As New RestSharp.RestRequest(RestSharp.Method.POST)
        Dim client As RestSharp.RestClient = Nothing
        Dim web_api As String = ""

        Dim errorResult As BuySellResultMSG = Nothing
        Dim result_code As String = ""
        Dim result_msg As String = ""

        Dim strSecurityProtocalRequest As String = _biz.strUseSecurityProtocalRequest

        result.start_timestamp = Now.ToString("yyyy-MM-dd HH:mm:ss", oGlobalCulture)

        Try

            If Param Is Nothing Then Param = ""
            Param = Param.Trim

            If Param <> "" Then

                Try
                    Param = DecryptData(Param)

                    ' A failure here is logged under the "Portfolio" label and ends, like the
                    ' other methods, with the format message.
                    cus_param = JsonConvert.DeserializeObject(Of MobileViewCustomerProjectedProfitLossParam)(Param)
                Catch ex As Exception
                    _biz.DetectErrorMsg(ex, System.Reflection.MethodBase.GetCurrentMethod.ToString & " : " & ex.Message)
                    result.msg = "Portfolio json convert error: " & ex.Message
                End Try

                If cus_param IsNot Nothing Then


                    If cus_param.account.Trim = "" Then
                        result.msg = "[account] is empty!"
                    ElseIf cus_param.broker_id.Trim = "" Then
                        result.msg = "[broker_id] is empty!"
                    ElseIf cus_param.authen_key.Trim = "" Then
                        result.msg = "[authen_key] is empty!"
                    Else

                        If strSecurityProtocalRequest = "Y" Then
                            'force TLS 1.2
                            System.Net.ServicePointManager.SecurityProtocol = System.Net.SecurityProtocolType.Tls12
                        End If

                        'Web API
                        web_api = Get_API_URL(cus_param.broker_id.ToUpper)

                        Dim _request_info As New RequestInfoItem

                        _request_info = _biz.GetRequestInfo


                        Dim buy_sell_data As New ViewCustomerProjectedProfitLossParam

                        With buy_sell_data
                            ' As in ViewCustomerInfo, the account is AES-encrypted before it is
                            ' sent.
                            .Account = EncryptDataToAES(cus_param.account, True)
                        End With

                        Dim main_data As New ViewCustomerProjectedProfitLossBuySellParam
                        With main_data
                            .WebMethod = "viewcustomerprojectedprofitloss"
                            .Data = buy_sell_data
                            .AuthenKey = cus_param.authen_key
                        End With

                        'BUY SELL REQUEST
                        client = New RestSharp.RestClient(web_api)

                        request.AddJsonBody(main_data)
                        response = client.Execute(request)

                        If response.IsSuccessful Then

                            Try
                                results = JsonConvert.DeserializeObject(Of EncryptRespond)(response.Content)


                                If results.Results.Code = 0 Then
                                    result.msg = results.Results.Message

                                    ' Decrypted positions feed both charts; CustomerProjected is
                                    ' iterated directly, so a missing list throws into the Catch
                                    ' below.
                                    result_item = JsonConvert.DeserializeObject(Of ViewCustomerProjectedProfitLossResultItem)(DecryptStringFromBytes(results.DataResponse, True))

                                    Dim oPieChart As New List(Of InfoChart)
                                    Dim OBarChart As New List(Of InfoChart)

                                    For Each d In result_item.CustomerProjected

                                        Dim symbol As String = ""

                                        ' Builds the chart label, and PositionType wins over
                                        ' TrusteeId. Example: Stock "ABC" with PositionType "L"
                                        ' gives "ABC(L)"; with PositionType empty and TrusteeId
                                        ' "7" it gives "ABC(7)"; with both empty it is just "ABC".
                                        If d.PositionType <> "" Then
                                            symbol = d.Stock & "(" & d.PositionType & ")"
                                        ElseIf d.TrusteeId <> "" Then
                                            symbol = d.Stock & "(" & d.TrusteeId & ")"
                                        Else
                                            symbol = d.Stock
                                        End If

                                        ' Slice value is the percentage share, rounded to 2 places
                                        ' away from zero. Example: 2500 of 10000 gives 25.00, and
                                        ' 1 of 3 gives 33.33. Zero values are skipped, which also
                                        ' prevents dividing by zero. CDec throws on non-numeric
                                        ' text.
                                        If CDec(d.CurrentValue) <> 0 AndAlso CDec(result_item.TotalProjected.TotalCurrentValue) <> 0 Then
                                            Dim oPie As New InfoChart
                                            With oPie
                                                .symbol = symbol
                                                .value = Convert.ToDouble(Math.Round(CDec(d.CurrentValue) / CDec(result_item.TotalProjected.TotalCurrentValue) * 100, 2, MidpointRounding.AwayFromZero))
                                            End With
                                            oPieChart.Add(oPie)
                                        End If

                                        ' Bar value is the percent change from average cost to
                                        ' last price. Example: last 12 over average 10 gives
                                        ' 20.00, and 9 over 10 gives -10.00. A zero average is
                                        ' skipped, so there is no division by zero.
                                        If CDec(d.LastPrice) <> 0 AndAlso CDec(d.Average) <> 0 Then
                                            Dim oBar As New InfoChart
                                            With oBar
                                                .symbol = symbol
                                                .value = Convert.ToDouble(Math.Round((CDec(d.LastPrice) - CDec(d.Average)) / CDec(d.Average) * 100, 2, MidpointRounding.AwayFromZero))
                                            End With
                                            OBarChart.Add(oBar)
                                        End If

                                    Next

                                    ' The pie list is sorted with SortInfoChart before it is
                                    ' trimmed, so which five slices survive depends entirely on
                                    ' that comparer's order.
                                    oPieChart.Sort(AddressOf SortInfoChart)
                                    ' With more than five slices, the first five are kept and the
                                    ' rest are summed into one "Other" slice. Example: eight
                                    ' slices sum indexes 5 to 7, remove them, and append "Other",
                                    ' leaving six entries.
                                    If oPieChart.Count > 5 Then
                                        Dim total_others As Decimal = 0
                                        Dim oPie As New InfoChart
                                        For i As Integer = 5 To oPieChart.Count - 1
                                            total_others += oPieChart(i).value
                                        Next
                                        oPieChart.RemoveRange(5, oPieChart.Count - 5)
                                        With oPie
                                            .symbol = "Other"
                                            .value = total_others
                                        End With
                                        oPieChart.Add(oPie)
                                    End If

                                    ' The bar chart is sorted the same way but never trimmed, so
                                    ' it keeps one entry per position that has a nonzero price and
                                    ' average.
                                    OBarChart.Sort(AddressOf SortInfoChart)

                                    ' Charts and Results are attached to the decrypted item, and
                                    ' status becomes True only after both charts have been built
                                    ' without error.
                                    result.data = result_item
                                    result.data.PieChart = oPieChart
                                    result.data.BarChart = OBarChart
                                    result.data.Results = results.Results
                                    result.status = True

                                ElseIf results.Results.Code = -4 Then
                                    ' The same shared session-expired flag as in the other methods
                                    ' is raised when the server answers -4.
                                    _biz.bSessionTradeExpired = True
                                    result.msg = "Session has expired"
                                Else
                                    result.msg = results.Results.Message
                                End If

                            Catch ex As Exception
                                ' Any failure while building the charts also lands here, so a
                                ' single bad numeric field replaces the whole result with the
                                ' fallback message.
                                errorResult = JsonConvert.DeserializeObject(Of BuySellResultMSG)(response.Content)

                                If errorResult IsNot Nothing Then
                                    If errorResult.Message IsNot Nothing Then
                                        result.msg = errorResult.Message
                                    End If
                                End If
                            End Try
                        Else
                            result.msg = response.ErrorMessage
                        End If
                    End If


                Else
                    result.msg = "[param] format is not correct!"
                End If
            Else
                result.msg = "[param] is empty!"
            End If
        Catch ex As Exception
            ' Outer handler, identical to the other methods: log, then report the method signature
            ' and exception text.
            _biz.DetectErrorMsg(ex, System.Reflection.MethodBase.GetCurrentMethod.ToString & " : " & ex.Message)
            result.msg = "ERROR : " & System.Reflection.MethodBase.GetCurrentMethod.ToString & " : " & ex.Message
        End Try


        result.end_timestamp = Now.ToString("yyyy-MM-dd HH:mm:ss", oGlobalCulture)

        ' The result is encrypted the same way as in the other methods, so callers decrypt every
        ' response with one routine.
        result_str = EncryptData(result)

        Return result_str
    End Function

End Class
End Namespace
