Imports System.Web
Imports System.Web.Script.Serialization
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports System.Globalization
Imports System.Text
Imports OnlineAsset.Libraries.Database

Namespace solveRen
Partial Public Class RequestCommand

    ''' <summary>
    ''' Takes an encrypted JSON order from the mobile client and returns an encrypted
    ''' SendOrderResult. The steps run in a fixed order. It decrypts and parses, checks the broker's
    ''' per-platform send permission (cached), and reads the latest exchange status. It then
    ''' validates each field, applies the market-status rules, posts a "sendneworder" request to the
    ''' broker API, and confirms the new order through ViewOrderByOrderNo. Each failure sets rtn.msg
    ''' and jumps to Err, so errors come back inside the encrypted result with start and end
    ''' timestamps rather than as exceptions.
    ''' </summary>
    Public Function SendOrder(Param As String) As String

        Dim strReturn As String = ""
        Dim strWebOrderAuthen As String = ""
        Dim strKeyRequest As String = ""
        Dim rtn As New SendOrderResult
        Dim rtnItem As New SendOrderResultItem
        Dim data As New EncryptRespond
        Dim oParam As MobileSendOrderParam = Nothing
        Dim restResponse As RestSharp.RestResponse = Nothing
        Dim restRequest = New RestSharp.RestRequest(RestSharp.Method.POST)

        Dim restClient As RestSharp.RestClient = Nothing
        Dim MsgResponse As String = ""
        Dim resultErr As BuySellResultMSG = Nothing
        Dim oResultViewBy As New ViewOrderByOrderNoResult
        Dim strOrderNo As String = ""

        Dim STR_SELECT As String
        Dim sql As New StringBuilder
        Dim strSQL As String = ""
        Dim strBrokerId As String = ""
        Dim oResult As New Dictionary(Of String, String)
        Dim strCacheKey As String = ""
        Dim bSendOrderAllowed As Boolean = False

        ' Minutes the permission dictionary stays cached. The cache entry uses an absolute expiry
        ' with no sliding expiration, so a changed permission row is picked up once the entry
        ' expires, at most this long after it was loaded.
        Dim intCacheExpireTime As Int32 = 60
        Dim dicCacheSendOrder As New Dictionary(Of String, CacheSendOrder)
        Dim cacheItem As CacheSendOrder = Nothing
        ' One cache key is shared by every request in the application, so all brokers' permissions
        ' load with one query and live in one dictionary keyed by broker id.
        Dim strSendOrderCacheName As String = "Cache_SendOrder_Buy_Sell"
        Dim strSendOrderPermission As String = ""
        Dim strExchangeStatus As String = ""
        ' Read once here. When it is "Y", the method switches the process-wide ServicePointManager
        ' protocol to TLS 1.2 before calling the broker.
        Dim strSecurityProtocal As String = _biz.strUseSecurityProtocalRequest

        rtn.start_timestamp = Now.ToString("yyyy-MM-dd HH:mm:ss", oGlobalCulture)

        Try
            ' A Nothing parameter is treated as empty so Trim cannot throw. An empty one ends at
            ' Err before any database or network work.
            If Param Is Nothing Then Param = ""
            Param = Param.Trim
            If Param = "" Then
                rtn.msg = "[param] is empty!"
                GoTo Err
            End If

            Try
                ' Upper-casing order_type and condition here lets every later comparison against
                ' "ATO", "DATE", "FOK" and the like ignore the client's casing. If decryption or
                ' deserialization throws, oParam is still Nothing, so the check below replaces
                ' this message with the format error.
                Param = DecryptData(Param)
                oParam = JsonConvert.DeserializeObject(Of MobileSendOrderParam)(Param)
                oParam.order_type = oParam.order_type.ToUpper
                oParam.condition = oParam.condition.ToUpper
            Catch ex As Exception
                _biz.DetectErrorMsg(ex, System.Reflection.MethodBase.GetCurrentMethod.ToString & " : " & ex.Message)
                rtn.msg = "SendOrder json convert error: " & ex.Message
            End Try

            If oParam Is Nothing Then
                rtn.msg = "[param] format is not correct!"
                GoTo Err
            End If

            If oParam.broker_id.Trim = "" Then
                rtn.msg = "[broker_id] is empty!"
                GoTo Err
            End If

            ' The cached value is a Dictionary of broker id to per-platform flags. Nothing means
            ' it expired or was never loaded, which triggers the reload below.
            dicCacheSendOrder = HttpContext.Current.Cache(strSendOrderCacheName)

            If dicCacheSendOrder Is Nothing Then

                Using db As New OnlineAsset.Libraries.Database.MySQLConnector(strDB_USERNAME, strDB_PASSWORD, strDB_HTML5_IP)
                    With sql
                        .Length = 0
                        .Append("SELECT tordano_broker_id,send_order_ios,send_order_android ")
                        .Append("FROM norlania_buy_sell_permission ")
                    End With

                    strSQL = sql.ToString.Trim

                    ' Every row of the permission table is loaded, not only this broker's, so one
                    ' query fills the cache for all brokers.
                    Using dt As DataTable = db.ExecuteToDataTable(strDB_HTML5_NAME, strSQL)

                        If Not dt Is Nothing Then
                            If dt.Rows.Count > 0 Then
                                For Each dr As DataRow In dt.Rows

                                    cacheItem = New CacheSendOrder
                                    cacheItem.sendorder_android = dr("send_order_android").ToString.Trim
                                    cacheItem.sendorder_ios = dr("send_order_ios").ToString.Trim
                                    ' Inside this branch the dictionary starts as Nothing, so the
                                    ' first row creates it. If there are no rows, it stays
                                    ' Nothing.
                                    If dicCacheSendOrder Is Nothing Then
                                        dicCacheSendOrder = New Dictionary(Of String, CacheSendOrder)
                                    End If

                                    If Not dicCacheSendOrder.ContainsKey(dr("tordano_broker_id").ToString) Then
                                        dicCacheSendOrder.Add(dr("tordano_broker_id").ToString.Trim, cacheItem)
                                    End If

                                Next
                            End If
                        End If
                    End Using

                    ' Nothing is cached when the table returned no rows, so the next request
                    ' queries again instead of caching an empty result.
                    If dicCacheSendOrder IsNot Nothing Then
                        HttpContext.Current.Cache.Insert(strSendOrderCacheName, dicCacheSendOrder, Nothing, DateTime.Now.AddMinutes(intCacheExpireTime), System.Web.Caching.Cache.NoSlidingExpiration)
                    End If
                End Using

            End If

            ' A broker missing from the table leaves strSendOrderPermission empty, which counts as
            ' not allowed. Any device_name other than "IOS" (trimmed, any case), for example
            ' "Android" or "web", reads the Android column.
            If Not dicCacheSendOrder Is Nothing AndAlso dicCacheSendOrder.ContainsKey(oParam.broker_id) Then
                cacheItem = dicCacheSendOrder(oParam.broker_id)

                If oParam.device_name.Trim.ToUpper = "IOS" Then
                    strSendOrderPermission = cacheItem.sendorder_ios
                Else
                    strSendOrderPermission = cacheItem.sendorder_android
                End If

            End If

            ' Only "Y", after trimming and in either case, allows sending. "N", "" or any other
            ' value blocks the order at the Else below.
            If strSendOrderPermission.Trim.ToUpper = "Y" Then
                bSendOrderAllowed = True
            Else
                bSendOrderAllowed = False
            End If

            If bSendOrderAllowed Then

                ' The exchange status is the SysCtrlCode of the newest SC row by TimeStamp,
                ' upper-cased. If the table is empty, strExchangeStatus stays "" and the Select
                ' Case further down matches no branch, so no market-status rule is applied.
                Using db As New OnlineAsset.Libraries.Database.MySQLConnector(strDB_USERNAME, strDB_PASSWORD, strDB_PRS_IP)
                    With sql
                        .Length = 0
                        .Append("select SysCtrlCode as status from SC order by TimeStamp desc limit 1")
                    End With

                    strSQL = sql.ToString.Trim
                    Using dt As DataTable = db.ExecuteToDataTable(strDB_PRS_NAME, strSQL)
                        For Each dr As DataRow In dt.Rows
                            If Not dt Is Nothing Then
                                If dt.Rows.Count > 0 Then
                                    strExchangeStatus = dr("status").ToString.ToUpper
                                End If
                            End If
                        Next
                    End Using
                End Using
            Else
                rtn.msg = "Send order in not available at the moment. Please try again later"
                GoTo Err
            End If

            If oParam.user_id.Trim = "" Then
                rtn.msg = "[user_id] is empty!"
                GoTo Err
            End If

            If oParam.account.Trim = "" Then
                rtn.msg = "[account] is empty!"
                GoTo Err
            End If

            If oParam.pincode.Trim = "" Then
                rtn.msg = "[pincode] is empty!"
                GoTo Err
            End If

            If Not IsNumeric(oParam.pincode.Trim) Then
                If oParam.pincode.Trim.Length > 6 Then
                    rtn.msg = "[pincode] is not correct format!"
                    GoTo Err
                End If
            End If

            If oParam.stock.Trim = "" Then
                rtn.msg = "[stock] is empty!"
                GoTo Err
            End If

            If oParam.side.Trim = "" Then
                rtn.msg = "[side] is empty!"
                GoTo Err
            Else
                If oParam.side.Trim.ToUpper <> "B" AndAlso oParam.side.Trim.ToUpper <> "S" AndAlso oParam.side.Trim.ToUpper <> "H" AndAlso oParam.side.Trim.ToUpper <> "C" Then
                    rtn.msg = "[side] is not correct!"
                    GoTo Err
                End If

            End If

            If oParam.volume.Trim = "" Then
                rtn.msg = "[volume] is empty!"
                GoTo Err
            End If

            ' IsNumeric keeps non-numeric text away from CInt. A numeric value too large for Int32
            ' makes CInt throw, and the outer Catch reports it as an ERROR message.
            If Not IsNumeric(oParam.volume.Trim) OrElse CInt(oParam.volume.Trim) < 0 Then
                rtn.msg = "[volume] is not correct format!"
                GoTo Err
            End If

            ' Volume must be at least 100 and a multiple of 100. For example, "250" passes this
            ' check but fails the board-lot check because 250 Mod 100 = 50, while "300" passes
            ' both.
            If CInt(oParam.volume.Trim) < 100 Then
                rtn.msg = "Not support oddlot"
                GoTo Err
            End If

            If (CInt(oParam.volume.Trim) Mod 100) <> 0 Then
                rtn.msg = "Quantity is not board lot"
                GoTo Err
            End If

            If oParam.order_type.Trim = "" Then
                rtn.msg = "[order_type] is empty!"
                GoTo Err
            End If

            If oParam.condition.Trim = "" Then
                rtn.msg = "[condition] is empty!"
                GoTo Err
            Else
                ' condition was upper-cased after parsing, so "date" also requires validity_date.
                If oParam.condition = "DATE" Then
                    If oParam.validity_date.Trim = "" Then
                        rtn.msg = "[validity_date] is empty!"
                        GoTo Err
                    End If
                End If
            End If

            ' validity_date is blanked for every other condition, so a client-sent date is never
            ' forwarded with DAY, FOK and so on.
            If oParam.condition.ToUpper.Trim <> "DATE" Then
                oParam.validity_date = ""
            End If

            If oParam.trustee_id.Trim = "" Then
                rtn.msg = "[trustee_id] is empty!"
                GoTo Err
            End If

            ' Only trustee ids "0" and "2" are accepted.
            If oParam.trustee_id.Trim <> "2" AndAlso oParam.trustee_id.Trim <> "0" Then
                rtn.msg = "[trustee_id] is not correct!"
                GoTo Err
            End If

            If oParam.local_iP.Trim = "" Then
                rtn.msg = "[local_iP] is empty!"
                GoTo Err
            End If

            If oParam.device_id.Trim = "" Then
                rtn.msg = "[device_id] is empty!"
                GoTo Err
            End If

            If oParam.device_model.Trim = "" Then
                rtn.msg = "[device_model] is empty!"
                GoTo Err
            End If

            If oParam.device_name.Trim = "" Then
                rtn.msg = "[device_name] is empty!"
                GoTo Err
            End If

            If oParam.authen_key.Trim = "" Then
                rtn.msg = "[authen_key] is empty!"
                GoTo Err
            End If

            ' Each exchange status code limits which order_type and condition combinations may be
            ' sent; any code not listed, including "", passes without checks. For example, with
            ' status "O" an MO order with condition "DAY" is rejected, while an MO with "IOC" and
            ' a LIMIT with "DAY" both pass. Status "C" rejects every order.
            Select Case strExchangeStatus.Trim.ToUpper
                ' In these statuses ML, ATC and condition FOK are always rejected, and ATO or MO
                ' is rejected when paired with DAY, DATE or CANCEL.
                Case "S", "P", "T", "I"
                    If oParam.order_type.Trim.ToUpper = "ATO" Then
                        If oParam.condition.Trim.ToUpper = "DAY" OrElse oParam.condition.Trim.ToUpper = "DATE" OrElse oParam.condition.Trim.ToUpper = "CANCEL" Then
                            rtn.msg = "Market status not valid for ATO condition " & oParam.condition.ToUpper
                            GoTo Err
                        End If

                    End If

                    If oParam.order_type.Trim.ToUpper = "MO" Then
                        If oParam.condition.Trim.ToUpper = "DAY" OrElse oParam.condition.Trim.ToUpper = "DATE" OrElse oParam.condition.Trim.ToUpper = "CANCEL" Then
                            rtn.msg = "Market status not valid for MO condition " & oParam.condition.ToUpper
                            GoTo Err
                        End If
                    End If

                    If oParam.order_type.Trim.ToUpper = "ML" Then
                        rtn.msg = "Market status not valid for ML"
                        GoTo Err
                    End If

                    If oParam.order_type.Trim.ToUpper = "ATC" Then
                        rtn.msg = "Market status not valid for ATC"
                        GoTo Err
                    End If

                    If oParam.condition.Trim.ToUpper = "FOK" Then
                        rtn.msg = "Market status not valid for condition FOK"
                        GoTo Err
                    End If


                ' Status "O" rejects ATO and ATC outright, and MO only with DAY, DATE or CANCEL.
                ' ML and FOK pass in this status.
                Case "O"

                    If oParam.order_type.Trim.ToUpper = "ATO" Then
                        rtn.msg = "Market status not valid for ATO"
                        GoTo Err
                    End If

                    If oParam.order_type.Trim.ToUpper = "MO" Then
                        If oParam.condition.Trim.ToUpper = "DAY" OrElse oParam.condition.Trim.ToUpper = "DATE" OrElse oParam.condition.Trim.ToUpper = "CANCEL" Then
                            rtn.msg = "Market status not valid for MO condition " & oParam.condition.ToUpper
                            GoTo Err
                        End If
                    End If

                    If oParam.order_type.Trim.ToUpper = "ATC" Then
                        rtn.msg = "Market status not valid for ATC"
                        GoTo Err
                    End If

                ' Status "A" rejects ML, ATO and FOK outright, and ATC or MO when paired with DAY,
                ' DATE or CANCEL.
                Case "A"

                    If oParam.order_type.Trim.ToUpper = "ATC" Then
                        If oParam.condition.Trim.ToUpper = "DAY" OrElse oParam.condition.Trim.ToUpper = "DATE" OrElse oParam.condition.Trim.ToUpper = "CANCEL" Then
                            rtn.msg = "Market status not valid for ATC condition " & oParam.condition.ToUpper
                            GoTo Err
                        End If
                    End If

                    If oParam.order_type.Trim.ToUpper = "MO" Then
                        If oParam.condition.Trim.ToUpper = "DAY" OrElse oParam.condition.Trim.ToUpper = "DATE" OrElse oParam.condition.Trim.ToUpper = "CANCEL" Then
                            rtn.msg = "Market status not valid for MO condition " & oParam.condition.ToUpper
                            GoTo Err
                        End If
                    End If

                    If oParam.order_type.Trim.ToUpper = "ML" Then
                        rtn.msg = "Market status not valid for ML"
                        GoTo Err
                    End If

                    If oParam.order_type.Trim.ToUpper = "ATO" Then
                        rtn.msg = "Market status not valid for ATO"
                        GoTo Err
                    End If

                    If oParam.condition.Trim.ToUpper = "FOK" Then
                        rtn.msg = "Market status not valid for condition FOK"
                        GoTo Err
                    End If

                Case "C"
                    rtn.msg = "Market status not valid for order"
                    GoTo Err


            End Select

            ' ServicePointManager.SecurityProtocol is process-wide, so setting it here affects
            ' every later outbound connection in the application, not only this request.
            If strSecurityProtocal = "Y" Then
                System.Net.ServicePointManager.SecurityProtocol = System.Net.SecurityProtocolType.Tls12
            End If

            Dim strWebSvcURL As String = Get_API_URL(oParam.broker_id)

            Dim HeaderData As String = ""

            Dim info_req As RequestInfoItem = New RequestInfoItem
            ' The new RequestInfoItem above is replaced by the one from _biz. Its client IP, not
            ' oParam.local_iP, is what goes upstream as LocalIp; local_iP is only checked for
            ' being non-empty.
            info_req = _biz.GetRequestInfo
            Dim oSoapParam As SendOrderParam = New SendOrderParam

            With oSoapParam

                .UserId = oParam.user_id

                ' Account, pincode and the device fields are each AES-encrypted individually.
                ' Stock, side, volume and the broker tokens travel as plain values inside the JSON
                ' body.
                .Account = EncryptDataToAES(oParam.account, True)
                .Pincode = EncryptDataToAES(oParam.pincode, True)

                .BrokerToken = oParam.broker_token
                .BrokerKey = oParam.broker_key
                .BrokerSessionId = oParam.broker_session_id
                .Stock = oParam.stock
                .Side = oParam.side
                .Volume = oParam.volume
                ' For LIMIT orders the client's price is sent. For any other type the type name
                ' itself goes in Price, so order_type "ATO" sends Price "ATO" and the client's
                ' price is dropped.
                If oParam.order_type.Trim.ToUpper = "LIMIT" Then
                    .Price = oParam.price
                Else
                    .Price = oParam.order_type.Trim.ToUpper
                End If
                .TrusteeId = oParam.trustee_id
                .PublishVolume = oParam.volume

                .DeviceInfo = New BuySellParamDeviceInfo

                .Condition = oParam.condition
                .ValidityDate = oParam.validity_date

            End With

            With oSoapParam.DeviceInfo
                .DeviceId = EncryptDataToAES(oParam.device_id, True)
                .DeviceModel = EncryptDataToAES(oParam.device_model, True)
                .DeviceName = EncryptDataToAES(oParam.device_name, True)
                .LocalIp = EncryptDataToAES(info_req.http_client_ip, True)
                .UserAgent = info_req.user_agent
            End With

            Dim stringrequest As String = EncryptDataToAES(JsonConvert.SerializeObject(oSoapParam), True)

            ' RestSharp serializes this envelope (WebMethod, Data, AuthenKey) as the JSON POST
            ' body, with Data carrying the order and its field-level encryption.
            Dim objBuySellParam As New SendOrderBuySellParam
            objBuySellParam.WebMethod = "sendneworder"
            objBuySellParam.Data = oSoapParam
            objBuySellParam.AuthenKey = oParam.authen_key

            restClient = New RestSharp.RestClient(strWebSvcURL)

            restRequest.AddJsonBody(objBuySellParam)
            restResponse = restClient.Execute(restRequest)

            ' IsSuccessful reflects only the transport and HTTP status. The broker's own outcome
            ' is in Results.Code of the EncryptRespond body: 0 means success, -4 marks the trade
            ' session expired on _biz, and anything else returns the broker's message.
            If restResponse.IsSuccessful Then
                Dim record As String = restResponse.Content
                Try
                    Dim _res As String = record
                    data = JsonConvert.DeserializeObject(Of EncryptRespond)(record)

                    If data.Results.Code = 0 Then ' success

                        ' On success the payload is an encrypted DataResponse, which
                        ' DecryptStringFromBytes turns back into JSON for SendOrderResultItem,
                        ' including NewOrderInfo with the new order number.
                        rtnItem = JsonConvert.DeserializeObject(Of SendOrderResultItem)(DecryptStringFromBytes(data.DataResponse, True))

                        Dim textData As String = ""

                        ' The new order number is looked up at once through ViewOrderByOrderNo in
                        ' this class. viewParam holds the plain account because ViewOrderByOrderNo
                        ' encrypts it itself. The call goes through EncryptData and DecryptData
                        ' because that method takes and returns encrypted strings.
                        Dim viewParam As New MobileViewOrderByOrderNoParam
                        viewParam.broker_id = oParam.broker_id
                        viewParam.authen_key = oParam.authen_key
                        viewParam.account = oParam.account
                        viewParam.orderlist = New List(Of ViewOrderByOrderNoParam_orderObj)
                        viewParam.WebOrderApi = strWebSvcURL

                        Dim orderItem As New ViewOrderByOrderNoParam_orderObj
                        orderItem.OrderNumber = rtnItem.NewOrderInfo.OrderNumber
                        orderItem.IsAfterClose = rtnItem.NewOrderInfo.IsAfterClose
                        orderItem.ActionType = "N"
                        viewParam.orderlist.Add(orderItem)

                        ' For these five broker ids the request thread blocks for three seconds
                        ' before the lookup; other brokers are queried immediately.
                        If oParam.broker_id = "3" OrElse oParam.broker_id = "7" OrElse oParam.broker_id = "11" OrElse oParam.broker_id = "27" OrElse oParam.broker_id = "15" Then
                            System.Threading.Thread.Sleep(3000)
                        End If

                        oResultViewBy = JsonConvert.DeserializeObject(Of ViewOrderByOrderNoResult)(DecryptData(ViewOrderByOrderNo(EncryptData(viewParam))))

                        ' A non-empty FailsOrder list turns the reply into a failure carrying the
                        ' first entry's message, even though the send returned code 0. Otherwise
                        ' the send result and its Results are returned with status True.
                        If oResultViewBy.data.FailsOrder.Count > 0 Then
                            rtn.msg = oResultViewBy.data.FailsOrder(0).Message
                            rtn.status = False
                        Else
                            rtn.msg = data.Results.Message
                            rtn.data = rtnItem
                            rtn.data.Results = data.Results
                            rtn.status = True
                        End If

                    ElseIf data.Results.Code = -4 Then
                        _biz.bSessionTradeExpired = True
                        rtn.msg = "Session has expired"
                    Else
                        rtn.msg = data.Results.Message
                    End If

                Catch ex As Exception
                    _biz.DetectErrorMsg(ex, System.Reflection.MethodBase.GetCurrentMethod.ToString & " : " & ex.Message)
                    rtn.msg = "ERROR : " & System.Reflection.MethodBase.GetCurrentMethod.ToString & " : " & ex.Message
                    resultErr = JsonConvert.DeserializeObject(Of BuySellResultMSG)(restResponse.Content)
                    If resultErr IsNot Nothing AndAlso resultErr.Message IsNot Nothing Then
                        rtn.msg = resultErr.Message
                    End If
                End Try
            Else
                rtn.msg = restResponse.ErrorMessage
            End If

        Catch ex As Exception
            _biz.DetectErrorMsg(ex, System.Reflection.MethodBase.GetCurrentMethod.ToString & " : " & ex.Message)
            rtn.msg = "ERROR : " & System.Reflection.MethodBase.GetCurrentMethod.ToString & " : " & ex.Message

        End Try

' Reached by every GoTo Err and by normal fall-through, so validation errors, caught exceptions
' and successes all return the same encrypted SendOrderResult with an end timestamp.
Err:
        rtn.end_timestamp = Now.ToString("yyyy-MM-dd HH:mm:ss", oGlobalCulture)
        strReturn = EncryptData(rtn)

        Return strReturn

    End Function

End Class
End Namespace
