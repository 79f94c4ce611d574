Imports System.Globalization
Imports System.Text
Imports System.Xml.Serialization

Imports PSIMSDLL
Imports SCANDLL

Imports System.Reflection
Imports OnlineAsset.Libraries.Warrant
Imports System.Web.Script.Serialization
Imports Newtonsoft.Json


Namespace solveRen
    Partial Public Class RequestCommand


        ''' <summary>
        ''' Fetches a customer's confirm summary from the broker's trade API and returns it to the
        ''' mobile caller as an encrypted result. The incoming Param is an encrypted JSON string.
        ''' After decryption and validation, the account is AES-encrypted, wrapped with the web
        ''' method name and authen key, and posted to the URL resolved for the broker. Every path,
        ''' including the early validation exits through EndProcess, ends with end_timestamp set and
        ''' the result object encrypted. Status becomes True only after a zero result code.
        ''' </summary>
        Public Function ViewCustomerConfirmSummary(ByVal Param As String) As String
            Dim retVal As String = ""
            Dim sMessage As String = ""
            Dim result As New ReportConfirmSummaryResult
            Dim resultItem As New ViewCustomerConfirmSummaryResultItem
            Dim resultRespond As New EncryptRespond
            Dim pObj As MobileViewCustomerConfirmSummaryParam = Nothing

            Dim response As RestSharp.RestResponse = Nothing
            Dim request As New RestSharp.RestRequest(RestSharp.Method.POST)
            Dim client As RestSharp.RestClient = Nothing

            Dim url_api As String = ""
            Dim oBuySellResultMSG As BuySellResultMSG = Nothing

            ' The setting is read once here. When it equals "Y", the process-wide protocol is
            ' forced to TLS 1.2 before the broker call.
            Dim strUseSecurityProtocalRequest As String = _biz.strUseSecurityProtocalRequest

            ' Start and end timestamps use the same fixed pattern and oGlobalCulture, so both are
            ' formatted the same way whatever the thread culture is.
            result.start_timestamp = Now.ToString("yyyy-MM-dd HH:mm:ss", oGlobalCulture)

            Try
                ' A Nothing Param becomes an empty string so that Trim cannot throw, and the
                ' request falls to the "[param] is empty!" branch.
                If Param Is Nothing Then
                    Param = ""
                End If

                Param = Param.Trim
                If Param <> "" Then
                    Try
                        ' Decryption and parsing share one handler. If either fails, the error is
                        ' logged and pObj stays Nothing, so this message is later replaced by
                        ' "[param] format is not correct!"; only the logged entry keeps the
                        ' detail.
                        Param = DecryptData(Param)
                        pObj = JsonConvert.DeserializeObject(Of MobileViewCustomerConfirmSummaryParam)(Param)
                    Catch ex As Exception
                        _biz.DetectErrorMsg(ex, System.Reflection.MethodBase.GetCurrentMethod().ToString & " : " & ex.Message)
                        result.msg = "DairyConfirm json convert error: " & ex.Message
                    End Try

                    If pObj IsNot Nothing Then

                        ' Each required field is checked in turn, and the first blank one ends the
                        ' request through EndProcess. That skips the remote call but still
                        ' timestamps and encrypts the result. A field missing from the JSON is
                        ' Nothing, so its Trim throws and the outer handler reports the error
                        ' instead.
                        If pObj.account.Trim = "" Then
                            result.msg = "[account] is empty!"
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

                        ' ServicePointManager is shared by the whole process, so this setting also
                        ' applies to every later connection the process makes, not only to this
                        ' request.
                        If strUseSecurityProtocalRequest = "Y" Then
                            Net.ServicePointManager.SecurityProtocol = Net.SecurityProtocolType.Tls12
                        End If

                        ' The endpoint here comes from the broker id alone; this method does not
                        ' use the client-version lookup that RequestOTP performs.
                        url_api = Get_API_URL(pObj.broker_id)


                        Dim oInfo As New RequestInfoItem
                        oInfo = _biz.GetRequestInfo

                        Dim oParam As New ViewCustomerConfirmSummaryParam
                        With oParam
                            ' Only the account travels inside Data, and it is AES-encrypted. The
                            ' authen key sits at the wrapper level, unencrypted, next to the web
                            ' method name.
                            .Account = EncryptDataToAES(pObj.account, True)
                        End With

                        Dim oParamBuySell As New ViewCustomerConfirmSummaryBuySellParam
                        With oParamBuySell
                            .WebMethod = "viewcustomerconfirmsummary"
                            .Data = oParam
                            .AuthenKey = pObj.authen_key
                        End With

                        'RestSharp
                        client = New RestSharp.RestClient(url_api)
                        ' The whole wrapper becomes the JSON body of the POST request built at the
                        ' top of the method. A new client is created on each call for the resolved
                        ' URL.
                        request.AddJsonBody(oParamBuySell)
                        response = client.Execute(request)

                        ' When IsSuccessful is false, the reply message is RestSharp's
                        ' ErrorMessage and status stays False.
                        If response.IsSuccessful Then
                            Try
                                ' The reply envelope carries a Results code and message plus an
                                ' encrypted DataResponse. A zero code is success, -4 is handled as
                                ' an expired trading session, and any other code passes the remote
                                ' message through.
                                resultRespond = JsonConvert.DeserializeObject(Of EncryptRespond)(response.Content)

                                If resultRespond.Results.Code = 0 Then
                                    'success
                                    result.msg = resultRespond.Results.Message

                                    ' DataResponse is decrypted with DecryptStringFromBytes before
                                    ' being parsed into the summary item. A payload that fails to
                                    ' decrypt or parse drops into the catch below even though the
                                    ' code was zero, leaving status False.
                                    resultItem = JsonConvert.DeserializeObject(Of ViewCustomerConfirmSummaryResultItem)(DecryptStringFromBytes(resultRespond.DataResponse, True))

                                    ' NetPaid_Recieved is taken from the summary row of type "N".
                                    ' If several rows have that type the last one wins, and if
                                    ' none does the field keeps the deserialized value. A Nothing
                                    ' TotalSummary makes Count throw, which the catch below
                                    ' handles.
                                    If resultItem.TotalSummary.Count <> 0 Then
                                        For Each m As ViewCustomerConfirmSummaryResult_TotalSummary In resultItem.TotalSummary
                                            If m.Type = "N" Then
                                                resultItem.NetPaid_Recieved = m.TotalNetAmount
                                            End If
                                        Next
                                    End If

                                    result.data = resultItem
                                    ' The remote Results are attached to the data so the caller
                                    ' sees the remote code and message alongside the summary.
                                    result.data.Results = resultRespond.Results
                                    result.status = True

                                ElseIf resultRespond.Results.Code = -4 Then
                                    ' The expiry is recorded on _biz for other code that reads the
                                    ' flag; status remains False.
                                    _biz.bSessionTradeExpired = True
                                    result.msg = "Session has expired"
                                Else
                                    result.msg = resultRespond.Results.Message
                                End If
                            Catch ex As Exception
                                ' When the body is not the expected envelope, it is parsed again
                                ' as a plain message object, and its Message, if present, becomes
                                ' the reply. If this second parse also throws, the outer handler
                                ' reports it.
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
                ' Any unexpected exception is logged, and its text is returned with the method
                ' signature as a prefix. The label below still runs, so the result is encrypted as
                ' usual.
                _biz.DetectErrorMsg(ex, System.Reflection.MethodBase.GetCurrentMethod().ToString & " : " & ex.Message)
                result.msg = "ERROR : " & System.Reflection.MethodBase.GetCurrentMethod().ToString & " : " & ex.Message
            End Try

' Reached both by falling through and by the GoTo jumps, so everything from here on runs for every
' outcome.
EndProcess:

            result.end_timestamp = Now.ToString("yyyy-MM-dd HH:mm:ss", oGlobalCulture)

            retVal = EncryptData(result)
            Return retVal
        End Function

        ''' <summary>
        ''' Looks up price data for one symbol in the price database and returns it together with a
        ''' fixed table of price tiers and their spread steps, marking the tier that contains the
        ''' last price. The symbol is trimmed, upper-cased and escaped, then queried from SU
        ''' left-joined to LE, and only the first row is read. Change and percent change are
        ''' measured against the previous close, or against the IPO price when there is no previous
        ''' close. The result is timestamped and encrypted like the other methods.
        ''' </summary>
        Public Function GetSymbolSpreadPrice(ByVal Param As String) As String
            Dim retVal As String = ""
            Dim result As New SymbolSpreadPriceResult
            Dim resultPrice As SymbolSpreadPriceResultPriceItem = Nothing

            ' The buffer holds the SQL text; setting Length to 0 clears it before the query is
            ' built.
            Dim StrAsk As New System.Text.StringBuilder

            Dim sSQL As String = ""
            ' All price values start at zero, so a symbol with no matching row, or with null prev
            ' or last columns, is reported with zeros rather than failing.
            Dim nCeiling As Double = 0
            Dim nFloor As Double = 0
            Dim nIpo As Double = 0
            Dim nPrev As Double = 0
            Dim nLast As Double = 0
            Dim nChg As Double = 0
            Dim nPChg As Double = 0
            Dim nSecNum As Integer = 0
            Dim sFullName As String = ""

            Dim oP As SymbolSpreadPriceParam = Nothing
            result.start_timestamp = Now.ToString("yyyy-MM-dd HH:mm:ss", oGlobalCulture)

            Try

                If Param Is Nothing Then
                    Param = ""
                End If

                Param = Param.Trim
                If Param <> "" Then
                    Try
                        Param = DecryptData(Param)
                        oP = JsonConvert.DeserializeObject(Of SymbolSpreadPriceParam)(Param)
                    Catch ex As Exception
                        ' A decryption or parse failure leaves oP Nothing, so this message is then
                        ' replaced by the format message below.
                        result.msg = ex.Message
                    End Try

                    If oP IsNot Nothing Then
                        ' The trimmed upper-case form is used both in the query and in the echoed
                        ' symbol. A Nothing symbol throws here and is reported by the outer
                        ' handler.
                        oP.symbol = oP.symbol.Trim.ToUpper

                        If oP.symbol <> "" Then

                            ' An empty symbol skips the database entirely. It still produces data
                            ' with the tier table and status True, and because nLast stays 0 the
                            ' first tier is marked active.
                            StrAsk.Length = 0
                            StrAsk.Append("select s.ipoprice as ipo, l.priorcloseprice as prev, l.excprice as last, s.secnum, s.ceiling, s.floor, s.sharename as fullname ")
                            ' The left join keeps the SU row even when LE has no match on share
                            ' and secnum. That is why prev and last are checked for DBNull while
                            ' the SU columns are converted directly. A null in ipo, ceiling, floor
                            ' or secnum throws and goes to the outer handler.
                            StrAsk.Append("from SU s left join LE l on(s.share=l.share and s.secnum=l.secnum) ")
                            ' Backslashes and single quotes in the symbol are escaped because the
                            ' symbol is placed inside a quoted MySQL string literal.
                            StrAsk.Append("where s.share='" & oP.symbol.Replace("\", "\\").Replace("'", "''") & "';")
                            sSQL = StrAsk.ToString.Trim

                            ' Both the connection and the table are disposed by the Using blocks,
                            ' even when a conversion inside them throws.
                            Using MysqlConn As New OnlineAsset.Libraries.Database.MySQLConnector(Me.strDB_USERNAME, Me.strDB_PASSWORD, Me.strDB_PRS_IP)
                                Using dt As DataTable = MysqlConn.ExecuteToDataTable(Me.strDB_PRS_NAME, sSQL)
                                    If (dt IsNot Nothing AndAlso dt.Rows.Count > 0) Then
                                        For Each dr As DataRow In dt.Rows
                                            nSecNum = CInt(dr("secnum"))
                                            nIpo = CDbl(dr("ipo"))
                                            nCeiling = CDbl(dr("ceiling"))
                                            nFloor = CDbl(dr("floor"))
                                            If Not IsDBNull(dr("prev")) Then nPrev = CDbl(dr("prev"))
                                            If Not IsDBNull(dr("last")) Then nLast = CDbl(dr("last"))
                                            sFullName = dr("fullname").ToString

                                            ' With no previous close but a nonzero IPO price,
                                            ' change is measured against the IPO: ipo 10.00 and
                                            ' last 11.00 give chg 1.00 and pchg 10.00. Otherwise
                                            ' prev is the base: prev 11.40 and last 10.80 give chg
                                            ' -0.60 and pchg -5.26. With both prev and ipo at
                                            ' zero, chg equals last and pchg stays 0, avoiding a
                                            ' division by zero.
                                            If nPrev = 0 AndAlso nIpo <> 0 Then
                                                nChg = nLast - nIpo
                                                nPChg = (nChg * 100) / nIpo
                                            Else
                                                nChg = nLast - nPrev
                                                If nPrev <> 0 Then
                                                    nPChg = (nChg * 100) / nPrev
                                                End If
                                            End If
                                            ' Only the first returned row is used.
                                            Exit For
                                        Next
                                    End If
                                End Using
                            End Using
                        End If

                        ' Data is created whenever oP parsed, even when the symbol is empty or no
                        ' row was found, so the tier table is present on every successful result.
                        result.data = New SymbolSpreadPriceResultItem

                        '"symbol":"DELTA"
                        '"floor":"9.9"
                        '"ceiling":"13.1"
                        '"chg":"-0.68"
                        '"fullname":"-"
                        '"ipo":"11.40"
                        '"last":"10.80"
                        '"pchg":"-5.92"
                        '"prev":"11.40"
                        '"secnum":"46"
                        With result.data
                            ' Prices use "#,##0.00" under the current culture, so for example
                            ' 1234.5 becomes "1,234.50", while secnum stays an integer. Since oP
                            ' is already known to be set, this check only filters out an empty
                            ' symbol.
                            If oP IsNot Nothing AndAlso oP.symbol <> "" Then
                                .symbol = oP.symbol
                                .floor = nFloor.ToString("#,##0.00")
                                .ceiling = nCeiling.ToString("#,##0.00")
                                .chg = nChg.ToString("#,##0.00")
                                .fullname = sFullName
                                .ipo = nIpo.ToString("#,##0.00")
                                .last = nLast.ToString("#,##0.00")
                                .pchg = nPChg.ToString("#,##0.00")
                                .prev = nPrev.ToString("#,##0.00")
                                .secnum = nSecNum
                            End If
                        End With

                        ' Eight fixed tiers are appended in ascending order, each holding min, max
                        ' and spread as strings. Adjacent tiers leave small gaps between them,
                        ' such as from 1.99 to 2.00.
                        resultPrice = New SymbolSpreadPriceResultPriceItem
                        With resultPrice
                            .min = "0.00"
                            .max = "1.99"
                            .spread = "0.01"
                        End With
                        result.data.range.Add(resultPrice)

                        resultPrice = New SymbolSpreadPriceResultPriceItem
                        With resultPrice
                            .min = "2.00"
                            .max = "4.99"
                            .spread = "0.02"
                        End With
                        result.data.range.Add(resultPrice)

                        resultPrice = New SymbolSpreadPriceResultPriceItem
                        With resultPrice
                            .min = "5.00"
                            .max = "9.99"
                            .spread = "0.05"
                        End With
                        result.data.range.Add(resultPrice)

                        resultPrice = New SymbolSpreadPriceResultPriceItem
                        With resultPrice
                            .min = "10.00"
                            .max = "24.99"
                            .spread = "0.10"
                        End With
                        result.data.range.Add(resultPrice)

                        resultPrice = New SymbolSpreadPriceResultPriceItem
                        With resultPrice
                            .min = "25.00"
                            .max = "99.99"
                            .spread = "0.25"
                        End With
                        result.data.range.Add(resultPrice)

                        resultPrice = New SymbolSpreadPriceResultPriceItem
                        With resultPrice
                            .min = "100.00"
                            .max = "199.99"
                            .spread = "0.50"
                        End With
                        result.data.range.Add(resultPrice)

                        resultPrice = New SymbolSpreadPriceResultPriceItem
                        With resultPrice
                            .min = "200.00"
                            .max = "399.99"
                            .spread = "1.00"
                        End With
                        result.data.range.Add(resultPrice)

                        resultPrice = New SymbolSpreadPriceResultPriceItem
                        With resultPrice
                            .min = "400.00"
                            .max = "1000000.00"
                            .spread = "2.00"
                        End With
                        result.data.range.Add(resultPrice)

                        ' Each tier is tested against nLast, inclusive at both ends, after
                        ' converting min and max with CDbl. A last price of 10.80 falls in
                        ' 10.00–24.99, so that tier is marked active and becomes current with
                        ' spread 0.10. A price inside a gap, such as 1.995, or above 1000000.00
                        ' matches no tier, so this loop marks none active and sets no current
                        ' tier.
                        For Each pr As SymbolSpreadPriceResultPriceItem In result.data.range
                            With pr
                                If nLast >= CDbl(.min) AndAlso nLast <= CDbl(.max) Then
                                    .active = True
                                    result.data.current = pr
                                End If
                            End With
                        Next

                        ' Status is True for any request that parsed, including an empty symbol or
                        ' one with no database row.
                        result.status = True
                    Else
                        result.msg = "[param] format is not correct!"
                    End If
                Else
                    result.msg = "[param] is empty!"
                End If
            Catch ex As Exception
                ' Database and conversion exceptions land here. The message is returned with the
                ' method signature as a prefix, and the request still ends with timestamps and
                ' encryption.
                result.msg = System.Reflection.MethodBase.GetCurrentMethod().ToString & " : " & ex.Message
                _biz.DetectErrorMsg(ex, System.Reflection.MethodBase.GetCurrentMethod().ToString & " : " & ex.Message)
            End Try

            result.end_timestamp = Now.ToString("yyyy-MM-dd HH:mm:ss", oGlobalCulture)

            retVal = EncryptData(result)
            Return retVal
        End Function

#Region "Others"

        ''' <summary>
        ''' Asks the broker's trade API to send a one-time password for a user's phone, after
        ''' resolving which endpoint to call. Credentials and device details are validated first.
        ''' When the client reports a version, the broker id is mapped through a database table or a
        ''' fallback and sent to a central trade API, which returns the broker's trade URL.
        ''' Otherwise, or when that lookup throws, the URL comes from Get_API_URL. Every path ends
        ''' by encrypting the result and writing a debug log with SQL timing and total duration.
        ''' </summary>
        Public Function RequestOTP(ByVal Param As String) As String
            Dim retVal As String = ""
            Dim sMessage As String = ""
            Dim result As New RequestOTPResult
            Dim resultItem As New RequestOTPResultItem
            Dim resultRespond As New EncryptRespond
            Dim pObj As MobileRequestOTPParam = Nothing

            Dim response As RestSharp.RestResponse = Nothing
            Dim request As New RestSharp.RestRequest(RestSharp.Method.POST)
            Dim client As RestSharp.RestClient = Nothing

            Dim url_api As String = ""
            Dim sLocalIP As String
            Dim oBuySellResultMSG As BuySellResultMSG = Nothing

            Dim strUseSecurityProtocalRequest As String = _biz.strUseSecurityProtocalRequest

            result.start_timestamp = Now.ToString("yyyy-MM-dd HH:mm:ss", oGlobalCulture)

            Dim sqlStartTime As String = ""
            Dim DtFull As String = ""

            Dim logDesc As New StringBuilder()
            ' DtFull keeps the start time with milliseconds; it is parsed back at the end to
            ' compute the duration written to the debug log.
            DtFull = Now.ToString("yyyy-MM-dd HH:mm:ss.fff", oGlobalCulture)

            ' logDesc collects the method name, screen and SQL timing as the method runs. It is
            ' written once at the end, so nothing is logged until the method finishes.
            logDesc.Append("Method: " & System.Reflection.MethodInfo.GetCurrentMethod.Name)
            logDesc.AppendLine()

            logDesc.Append("Screen: Request OTP")
            logDesc.AppendLine()

            Dim durations As Double

            Try

                If Param Is Nothing Then
                    Param = ""
                End If

                Param = Param.Trim
                If Param <> "" Then
                    Try
                        Param = DecryptData(Param)
                        pObj = JsonConvert.DeserializeObject(Of MobileRequestOTPParam)(Param)
                    Catch ex As Exception
                        _biz.DetectErrorMsg(ex, System.Reflection.MethodBase.GetCurrentMethod().ToString & " : " & ex.Message)
                        result.msg = "RequestOTP json convert error: " & ex.Message
                    End Try

                    If pObj IsNot Nothing Then
                        ' The first blank field among user id, password, phone number, broker,
                        ' device id, model, name and authen key ends the request. client_version,
                        ' local_iP, broker_token_2fa and broker_key are not checked here.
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

                        If strUseSecurityProtocalRequest = "Y" Then
                            Net.ServicePointManager.SecurityProtocol = Net.SecurityProtocolType.Tls12
                        End If

                        'request url
                        If pObj.client_version <> "" Then

                            Dim str_BrokerId As String = ""
                            Dim sSQL As String = ""
                            Dim isFoundMap As Boolean = False
                            ' The caller's broker id is looked up in group "2" of the mapping
                            ' table, escaped because it sits inside a quoted literal.
                            sSQL = "select broker_id_efintrade, url_path from tbl_trans_efintrade_type where group_id='2' and broker_id_set='" & pObj.broker_id.Replace("\", "\\").Replace("'", "''") & "';"

                            sqlStartTime = ""
                            ' A millisecond timestamp is taken just before the query so that
                            ' SQL_Log can record when it started.
                            sqlStartTime = Now.ToString("yyyy-MM-dd HH:mm:ss.fff", oGlobalCulture)

                            'Ask Old TSS
                            Using MySQLConn2 As New OnlineAsset.Libraries.Database.MySQLConnector(Me.strDB_USERNAME, Me.strDB_PASSWORD, Me.strDB_HTML5_IP)
                                Using dt2 As DataTable = MySQLConn2.ExecuteToDataTable(Me.strDB_HTML5_NAME, sSQL)
                                    If (dt2 IsNot Nothing AndAlso dt2.Rows.Count > 0) Then
                                        ' Only the first mapping row counts. Finding one sets
                                        ' isFoundMap, so the fallback below is skipped.
                                        For Each dr2 As DataRow In dt2.Rows
                                            isFoundMap = True
                                            str_BrokerId = dr2("broker_id_efintrade").ToString
                                            Exit For
                                        Next
                                    End If
                                End Using
                            End Using

                            logDesc.Append(_biz.SQL_Log(sqlStartTime, Me.strDB_HTML5_NAME, sSQL))
                            logDesc.AppendLine()

                            ' Without a mapping row, GetBrokerIdForSTI supplies the broker id sent
                            ' to the central API.
                            If isFoundMap = False Then
                                str_BrokerId = _biz.GetBrokerIdForSTI(pObj.broker_id)
                            End If

                            ' Any exception in the central lookup, such as an unparseable reply,
                            ' falls back to Get_API_URL. An explicit failure reply instead ends
                            ' the request through EndProcess with the returned message.
                            Try
                                'Call New API For Get URL
                                If _biz.TradeAPICenterURL <> "" Then
                                    'Open PARAM Request AuthenKey
                                    Dim oParamReq As New GetBrokerTradeURLParam
                                    Dim oResultURL As New GetBrokerTradeURLResult

                                    Dim responseURL As RestSharp.RestResponse = Nothing
                                    Dim requestURL As New RestSharp.RestRequest(RestSharp.Method.POST)
                                    Dim clientURL As RestSharp.RestClient = Nothing

                                    With oParamReq
                                        ' Broker id "98" is always sent as "90", whatever the
                                        ' mapping returned; other ids use the mapped or fallback
                                        ' value.
                                        If pObj.broker_id = "98" Then
                                            .BrokerId = "90"
                                        Else
                                            .BrokerId = str_BrokerId
                                        End If
                                        ' The terminal id is "5" when device_name, trimmed and in
                                        ' any letter case, is "IOS", and "6" for any other name.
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

                                    If responseURL.IsSuccessful Then
                                        oResultURL = JsonConvert.DeserializeObject(Of GetBrokerTradeURLResult)(responseURL.Content)
                                        ' Only a zero code yields a URL. A nonzero code or a
                                        ' failed HTTP call stops before the OTP request is sent
                                        ' and returns that message.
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
                                Else
                                    url_api = Get_API_URL(pObj.broker_id)
                                End If
                            Catch ex As Exception
                                url_api = Get_API_URL(pObj.broker_id)
                            End Try

                        Else
                            url_api = Get_API_URL(pObj.broker_id)
                        End If

                        ' The request info supplies the client IP fallback and the user agent for
                        ' the device block.
                        Dim oInfo As New RequestInfoItem
                        oInfo = _biz.GetRequestInfo

                        sLocalIP = ""
                        ' A blank local_iP from the caller is replaced with the client IP seen on
                        ' the incoming request.
                        If pObj.local_iP.Trim = "" Then
                            sLocalIP = oInfo.http_client_ip
                        Else
                            sLocalIP = pObj.local_iP
                        End If

                        ' Password, phone number and all device fields are AES-encrypted; the user
                        ' id, 2FA token, broker key and user agent are sent unchanged.
                        Dim oParam As New RequestOTPParam
                        With oParam
                            .UserId = pObj.user_id
                            .Password = EncryptDataToAES(pObj.password, True)
                            .PhoneNo = EncryptDataToAES(pObj.phonenumber, True)
                            .BrokerToken2FA = pObj.broker_token_2fa
                            .BrokerKey = pObj.broker_key
                            .DeviceInfo = New BuySellParamDeviceInfo
                        End With

                        With oParam.DeviceInfo
                            .DeviceId = EncryptDataToAES(pObj.device_id, True)
                            .DeviceModel = EncryptDataToAES(pObj.device_model, True)
                            .DeviceName = EncryptDataToAES(pObj.device_name, True)
                            .LocalIp = EncryptDataToAES(sLocalIP, True)
                            .UserAgent = oInfo.user_agent
                        End With

                        Dim oParamBuySell As New RequestOTPBuySellParam
                        With oParamBuySell
                            .WebMethod = "requestotp"
                            .Data = oParam
                            .AuthenKey = pObj.authen_key
                        End With

                        'RestSharp
                        client = New RestSharp.RestClient(url_api)
                        ' The post-and-parse flow matches the confirm summary: code 0 decrypts
                        ' DataResponse into the OTP item, -4 flags an expired session, other codes
                        ' return the remote message, and a body that is not the envelope is parsed
                        ' again as a plain message.
                        request.AddJsonBody(oParamBuySell)
                        response = client.Execute(request)

                        If response.IsSuccessful Then
                            Try
                                resultRespond = JsonConvert.DeserializeObject(Of EncryptRespond)(response.Content)

                                If resultRespond.Results.Code = 0 Then
                                    'success
                                    result.msg = resultRespond.Results.Message

                                    ' A payload that fails to decrypt or parse goes to the catch,
                                    ' so status stays False even when the code was zero.
                                    resultItem = JsonConvert.DeserializeObject(Of RequestOTPResultItem)(DecryptStringFromBytes(resultRespond.DataResponse, True))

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

' Every path reaches this label, including the GoTo exits from validation and from the central URL
' lookup, so encryption and logging always happen.
EndProcess:

            result.end_timestamp = Now.ToString("yyyy-MM-dd HH:mm:ss", oGlobalCulture)

            retVal = EncryptData(result)

            ' The end time is formatted and parsed back the same way as the start, so both keep
            ' millisecond precision. For example, a start of 10:00:00.250 and an end of
            ' 10:00:01.100 give 850 ms, and the span includes the encryption above.
            durations = (CDate(Now.ToString("yyyy-MM-dd HH:mm:ss.fff", oGlobalCulture)) - CDate(DtFull)).TotalMilliseconds
            logDesc.Append("FullMethodDurations: " & durations & "ms")
            logDesc.AppendLine()

            ' The duration is passed as its own argument as well as being part of the logged text.
            _biz.WriteDebugLog(logDesc.ToString.Trim, durations)

            Return retVal
        End Function

#End Region

    End Class

End Namespace
