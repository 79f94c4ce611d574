Imports System.Text
Imports System.Net
Imports System.Data
Imports TorneRel.Libraries.Database
Imports solveRen.WebReference
Imports TorneRel.Libraries.Compression
Imports System.IO
Imports System.Security.Cryptography
Imports TorneRel.Libraries.EncryptCharacter
Imports solveRen.HTML5Authen
Imports RestSharp
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports MongoDB.Driver
Imports solveRen.TORDANO_SCAN

Namespace solveRen
Partial Public Class RequestCommand

    '----------------------------------------------
    Private _returnValue As String
    ''' <summary>
    ''' Backing field for the ReturnValue overload keyed on ViewCustomerProjectedProfitLossResult;
    ''' the CancelOrderResult overload uses _returnValue, so the two never share a value.
    ''' </summary>
    Private _returnValue1 As String
    ''' <summary>
    ''' Helper object used for error logging (DetectErrorMsg), debug and SQL timing logs,
    ''' configuration flags and URLs, broker-id mapping and request info. Login and Logout
    ''' dereference it from their first lines, so it must be set before they run.
    ''' </summary>
    Dim _biz As BizDLL

    ''' <summary>
    ''' Overloaded by parameter type only: the oRet argument is never read and just selects which
    ''' backing field is used, here _returnValue.
    ''' </summary>
    Private Property ReturnValue(ByVal oRet As CancelOrderResult) As String
        Get
            Return _returnValue
        End Get
        Set(ByVal value As String)
            _returnValue = value
        End Set
    End Property

    ''' <summary>
    ''' Same pattern as the overload above, but reads and writes _returnValue1; an argument typed as
    ''' ViewCustomerProjectedProfitLossResult picks this one.
    ''' </summary>
    Private Property ReturnValue(ByVal oRet As ViewCustomerProjectedProfitLossResult) As String
        Get
            Return _returnValue1
        End Get
        Set(ByVal value As String)
            _returnValue1 = value
        End Set
    End Property

#Region "EncryptSection"

    ''' <summary>
    ''' Encrypts trimmed text with AES/CBC and returns it as hex. to_trade chooses the TRADE key
    ''' pair, otherwise the MOBILE pair. Empty or Nothing input gives "", and any exception is
    ''' swallowed so the result is "" too.
    ''' </summary>
    Public Function EncryptDataToAES(ByVal data As String, ByVal to_trade As Boolean) As String
        Dim strData As String = ""
        Try
            If (data Is Nothing) Then
                data = ""
            End If
            data = data.Trim
            If (data <> "") Then
                If (to_trade = True) Then
                    ' With to_trade set, encryption happens only when this setting is "Y"; any
                    ' other value leaves strData as "", so callers receive an empty string rather
                    ' than the plain text.
                    If strEncryptionDatanorlaNiaToTrade = "Y" Then
                        strData = BytesToHex(EncryptStringToBytes(data, Me.TRADE_AESKEY, Me.TRADE_AESIV))
                    End If
                Else
                    strData = BytesToHex(EncryptStringToBytes(data, Me.MOBILE_AESKEY, Me.MOBILE_AESIV))
                End If
            End If
        Catch ex As Exception

        End Try
        Return strData
    End Function

    ''' <summary>
    ''' Returns Nothing instead of throwing when data, key or IV is blank after trimming or when the
    ''' cipher rejects them; BytesToHex then turns that Nothing into "".
    ''' </summary>
    Private Function EncryptStringToBytes(ByVal data As String, ByVal key As String, ByVal iv As String) As Byte()
        Dim encrypted() As Byte = Nothing
        Try
            If (data Is Nothing) Then
                data = ""
            End If
            data = data.Trim
            If (key Is Nothing) Then
                key = ""
            End If
            key = key.Trim
            If (iv Is Nothing) Then
                iv = ""
            End If
            iv = iv.Trim
            'Check arguments.
            If (data <> "" _
                    AndAlso key <> "" _
                    AndAlso iv <> "") Then
                ' Create an RijndaelManaged object
                ' with the specified key and IV.
                Using rjm As New System.Security.Cryptography.RijndaelManaged
                    With rjm
                        ' Key and IV are the raw UTF-8 bytes of the configured strings, so their
                        ' byte lengths must be ones AES accepts (16, 24 or 32 for the key, 16 for
                        ' the IV); otherwise this assignment throws and the Catch leaves encrypted
                        ' as Nothing.
                        .Key = System.Text.Encoding.UTF8.GetBytes(key)
                        .IV = System.Text.Encoding.UTF8.GetBytes(iv)
                        ' CBC with PKCS7 must match the settings in DecryptStringFromBytes, which
                        ' mirrors this setup for the reverse direction.
                        .Mode = CipherMode.CBC
                        .Padding = PaddingMode.PKCS7
                    End With

                    ' Create the streams used for encryption.
                    Dim encryptor As ICryptoTransform = rjm.CreateEncryptor(rjm.Key, rjm.IV)
                    Using msEncrypt As New MemoryStream
                        Using csEncrypt As New CryptoStream(msEncrypt, encryptor, CryptoStreamMode.Write)
                            Using swEncrypt As New StreamWriter(csEncrypt)
                                'Write all data to the stream.
                                swEncrypt.Write(data)
                            End Using
                            ' Read only after the StreamWriter's Using has closed, which also
                            ' closes the CryptoStream and writes the final padded block; reading
                            ' inside the writer block would miss that block. ToArray still works
                            ' on the closed MemoryStream.
                            encrypted = msEncrypt.ToArray
                        End Using
                    End Using
                End Using


            End If
        Catch ex As Exception

        End Try
        Return encrypted
    End Function
    ''' <summary>
    ''' Reverse of EncryptDataToAES: takes a hex string, picks the same TRADE or MOBILE key pair and
    ''' returns the UTF-8 plaintext. Blank input, key or IV gives "". Unlike the encrypt path,
    ''' failures such as bad hex, a wrong key or bad padding are reported through
    ''' _biz.DetectErrorMsg before "" is returned.
    ''' </summary>
    Public Function DecryptStringFromBytes(ByVal data As String, ByVal to_trade As Boolean) As String
        Dim strData As String = ""
        Dim encryptedBytes As Byte() = Nothing
        Dim KEY As String = ""
        Dim IV As String = ""
        Try
            If (to_trade = True) Then
                KEY = Me.TRADE_AESKEY
                IV = Me.TRADE_AESIV
            Else
                KEY = Me.MOBILE_AESKEY
                IV = Me.MOBILE_AESIV
            End If

            If (data Is Nothing) Then
                data = ""
            End If
            data = data.Trim
            If (KEY Is Nothing) Then
                KEY = ""
            End If
            KEY = KEY.Trim
            If (IV Is Nothing) Then
                IV = ""
            End If
            IV = IV.Trim
            'Check arguments.
            If (data <> "" _
                    AndAlso KEY <> "" _
                    AndAlso IV <> "") Then
                ' Hex text such as "1F2A" becomes the two bytes 31 and 42 before being fed to the
                ' decryptor.
                encryptedBytes = HexStringToByteArray(data)
                ' Create an RijndaelManaged object
                ' with the specified key and IV.
                Using rjm As New System.Security.Cryptography.RijndaelManaged
                    With rjm
                        .Key = System.Text.Encoding.UTF8.GetBytes(KEY)
                        .IV = System.Text.Encoding.UTF8.GetBytes(IV)
                        .Mode = CipherMode.CBC
                        .Padding = PaddingMode.PKCS7
                    End With

                    ' Create a decrytor to perform the stream transform.
                    Dim decryptor As System.Security.Cryptography.ICryptoTransform = rjm.CreateDecryptor(rjm.Key, rjm.IV)
                    ' Create the streams used for decryption.
                    Using msDecrypt As New MemoryStream(encryptedBytes)
                        ' Decryption happens as the StreamReader pulls bytes, so a padding
                        ' mismatch surfaces as an exception from ReadToEnd and lands in the Catch
                        ' below.
                        Using csDecrypt As New CryptoStream(msDecrypt, decryptor, CryptoStreamMode.Read)
                            Using srDecrypt As New StreamReader(csDecrypt)
                                ' Read the decrypted bytes from the decrypting stream and place them in a string.
                                strData = srDecrypt.ReadToEnd
                            End Using
                        End Using
                    End Using
                End Using
            End If
        Catch ex As Exception
            ' Logs with the method signature and message; strData stays "" for the caller.
            Me._biz.DetectErrorMsg(ex, System.Reflection.MethodBase.GetCurrentMethod.ToString & " : " & ex.Message)
        End Try

        Return strData
    End Function

    ''' <summary>
    ''' Converts pairs of hex digits to bytes, high digit first. Blank input returns Nothing. A
    ''' character that is not a hex digit makes Convert.ToInt32 throw; the exception is swallowed
    ''' and the array filled so far is returned.
    ''' </summary>
    Private Function HexStringToByteArray(ByVal data As String) As Byte()
        Dim strHigh As String = ""
        Dim highNibble As Integer = 0
        Dim strLow As String = ""
        Dim lowNibble As Integer = 0
        Dim bytes() As Byte = Nothing
        Try
            If (data Is Nothing) Then
                data = ""
            End If
            data = data.Trim
            If (data <> "") Then
                Dim length As Integer = data.Length
                ' Two characters per byte: a length of 4 gives upper bound 1, i.e. two bytes.
                ReDim bytes(length / 2 - 1)
                For i As Integer = 0 To length - 1 Step 2
                    strHigh = data.Substring(i, 1)
                    highNibble = Convert.ToInt32(strHigh, 16)
                    strLow = data.Substring(i + 1, 1)
                    lowNibble = Convert.ToInt32(strLow, 16)
                    ' Example: "1F" gives highNibble 1 and lowNibble 15, so (1 << 4) + 15 = 31. i
                    ' is always even here, so i / 2 is a whole index.
                    bytes(i / 2) = (highNibble << 4) + lowNibble
                Next
            End If
        Catch ex As Exception

        End Try
        Return bytes
    End Function
    ''' <summary>
    ''' Builds two characters per byte by indexing arrHex with each nibble value (0 to 15). Nothing
    ''' or an empty array yields "".
    ''' </summary>
    Private Function BytesToHex(ByVal data As Byte()) As String
        Dim sdata As String = ""

        Dim ach() As Char = Nothing
        Dim itmp As Integer = 0
        Try
            If Not (data Is Nothing) AndAlso data.Length > 0 Then

                ReDim ach(data.Length * 2 - 1)
                For i As Integer = 0 To UBound(data)
                    ' The mask only widens the byte to Integer; the value stays in 0 to 255.
                    itmp = (data(i) And 255)
                    ' Example: byte 31 gives 31 >> 4 = 1 and 31 And 15 = 15, so the pair is
                    ' arrHex(1) followed by arrHex(15).
                    ach(i * 2) = arrHex(itmp >> 4)
                    ach(i * 2 + 1) = arrHex(itmp And 15)
                Next i
                sdata = New String(ach)
            End If
        Catch ex As Exception

        End Try

        Return sdata
    End Function
#End Region

    ''' <summary>
    ''' Decrypts and validates a LoginParam, forwards it as a "USERAUTHEN" call to URL, decrypts the
    ''' response payload and returns the LoginResult through EncryptData. BrokerID is not read.
    ''' Every outcome, validation failures included, ends at the end timestamp and encryption, and
    ''' status is set True only on the full success path.
    ''' </summary>
    Public Function Login(ByVal Param As String, ByVal BrokerID As String, ByVal URL As String) As String
        Dim _returnBro As String = ""
        Dim _respStr As String = ""
        Dim objRespMSG As BuySellResultMSG = Nothing
        Dim client As RestClient = Nothing
        Dim request As New RestSharp.RestRequest(RestSharp.Method.POST)
        Dim requestParam As LoginParam = Nothing
        Dim oResp As RestResponse = Nothing
        Dim oRet As New LoginResult
        Dim oEncryptRespond As New EncryptRespond
        Dim oData As New LoginResultItem

        Dim oAccountMarketType As New Dictionary(Of String, accountInfoObj)
        Dim bSetCurrentAccountChannel As Boolean = False
        Dim str_useSecurityProtocalRequest As String
        str_useSecurityProtocalRequest = Me._biz.strUseSecurityProtocalRequest

        ' start_timestamp and end_timestamp bracket the whole call, formatted with oGlobalCulture.
        oRet.start_timestamp = Now.ToString("yyyy-MM-dd HH:mm:ss", oGlobalCulture)

        Try
            If (Param Is Nothing) Then
                Param = ""
            End If
            Param = Param.Trim
            If (Param <> "") Then


                Try
                    ' If DecryptData or the JSON parse throws, requestParam stays Nothing and the
                    ' message set in the Catch is later replaced by "Param format is not
                    ' correct!".
                    Param = Me.DecryptData(Param)
                    requestParam = JsonConvert.DeserializeObject(Of LoginParam)(Param)
                Catch exJSON As Exception
                    Me._biz.DetectErrorMsg(exJSON, System.Reflection.MethodBase.GetCurrentMethod.ToString & " : " & exJSON.Message)
                    oRet.msg = "Login json convert error: " & exJSON.Message
                End Try
                If Not (requestParam Is Nothing) Then
                    ' Exit Try jumps past the remote call straight to the end timestamp and
                    ' encryption. A field that is Nothing rather than empty throws on .Trim and is
                    ' reported by the outer Catch as an "ERROR :" message.
                    If requestParam.UserId.Trim = "" Then
                        oRet.msg = "[UserId] is empty!"
                        Exit Try
                    End If
                    If requestParam.Password.Trim = "" Then
                        oRet.msg = "[Password] is empty!"
                        Exit Try
                    End If
                    If requestParam.VersionCode.Trim = "" Then
                        oRet.msg = "[VersionCode] is empty!"
                        Exit Try
                    End If
                    If requestParam.Channel.Trim = "" Then
                        oRet.msg = "[Channel] is empty!"
                        Exit Try
                    End If
                    If requestParam.TerminalId.Trim = "" Then
                        oRet.msg = "[TerminalId] is empty!"
                        Exit Try
                    End If

                    If (str_useSecurityProtocalRequest = "Y") Then
                        ' ServicePointManager.SecurityProtocol is process-wide, so this switch to
                        ' TLS 1.2 also applies to later requests made by the process, not only
                        ' this one.
                        System.Net.ServicePointManager.SecurityProtocol = System.Net.SecurityProtocolType.Tls12
                    End If


                    Dim objReq As New LoginBuySellParam
                    With objReq
                        .WebMethod = "USERAUTHEN"
                        .Data = requestParam
                    End With



                    client = New RestSharp.RestClient(URL)
                    request.AddJsonBody(objReq)
                    ' RestSharp's Execute reports transport failures through the response rather
                    ' than throwing, so both outcomes are handled by the IsSuccessful branches
                    ' below.
                    oResp = client.Execute(request)
                    If oResp.IsSuccessful Then
                        Try
                            oEncryptRespond = JsonConvert.DeserializeObject(Of EncryptRespond)(oResp.Content)
                            ' Code 0 means success; DataResponse is hex text decrypted with the
                            ' TRADE key pair before being parsed into LoginResultItem.
                            If oEncryptRespond.Results.Code = 0 Then
                                oRet.msg = oEncryptRespond.Results.Message
                                oData = JsonConvert.DeserializeObject(Of LoginResultItem)(DecryptStringFromBytes(oEncryptRespond.DataResponse, True))
                                oRet.data = oData
                                oRet.data.Results = oEncryptRespond.Results


                                ' Walks backwards because RemoveAt shifts later items down.
                                ' Example: markets [E, T, E]: i=2 labels "Equity", i=1 removes the
                                ' T account, i=0 labels "Equity", leaving two accounts. Markets
                                ' other than E, T and F are kept with FullMarket untouched.
                                For i As Integer = oRet.data.AuthenInfo.Account.Count - 1 To 0 Step -1
                                    'check current account market
                                    If oRet.data.AuthenInfo.CurrentAccount = oRet.data.AuthenInfo.Account(i).Account Then
                                        If oRet.data.AuthenInfo.Account(i).Market = "T" OrElse oRet.data.AuthenInfo.Account(i).Market = "F" Then
                                            bSetCurrentAccountChannel = True
                                        End If
                                    End If
                                    If oRet.data.AuthenInfo.Account(i).Market = "E" Then
                                        oRet.data.AuthenInfo.Account(i).FullMarket = "Equity"
                                    ElseIf oRet.data.AuthenInfo.Account(i).Market = "T" OrElse oRet.data.AuthenInfo.Account(i).Market = "F" Then
                                        oRet.data.AuthenInfo.Account.RemoveAt(i)
                                    End If
                                Next
                                ' Only when the current account was a T or F account, now removed,
                                ' is it replaced by the first account left; if none are left,
                                ' CurrentAccount keeps the removed account's number.
                                If bSetCurrentAccountChannel = True AndAlso oRet.data.AuthenInfo.Account.Count > 0 Then
                                    oRet.data.AuthenInfo.CurrentAccount = oRet.data.AuthenInfo.Account(0).Account
                                End If
                                oRet.status = True
                            Else
                                oRet.msg = oEncryptRespond.Results.Message
                            End If
                        Catch ex As Exception
                            ' Reached when the body is not an EncryptRespond, the decrypted data
                            ' cannot be parsed or a member is Nothing; the body is then read as a
                            ' plain message. If that parse also throws, the exception goes to the
                            ' outer Catch.
                            objRespMSG = JsonConvert.DeserializeObject(Of BuySellResultMSG)(oResp.Content)
                            If Not (objRespMSG Is Nothing) AndAlso Not (objRespMSG.Message Is Nothing) Then
                                oRet.msg = objRespMSG.Message
                            End If
                        End Try
                    Else
                        ' In VB comparing Nothing to "" is True, so a missing ErrorMessage also
                        ' falls through to parsing the body for a server message.
                        If Not (oResp.ErrorMessage = "") Then
                            oRet.msg = oResp.ErrorMessage
                        Else
                            objRespMSG = JsonConvert.DeserializeObject(Of BuySellResultMSG)(oResp.Content)
                            If Not (objRespMSG Is Nothing) AndAlso Not (objRespMSG.Message Is Nothing) Then
                                oRet.msg = objRespMSG.Message
                            End If
                        End If
                    End If
                Else
                    oRet.msg = "Param format is not correct!"
                End If

            Else
                oRet.msg = "Param is empty!"
            End If


        Catch ex As Exception
            Me._biz.DetectErrorMsg(ex, System.Reflection.MethodBase.GetCurrentMethod.ToString & " : " & ex.Message)
            oRet.msg = "ERROR : " & System.Reflection.MethodBase.GetCurrentMethod.ToString & " : " & ex.Message
        End Try

        oRet.end_timestamp = Now.ToString("yyyy-MM-dd HH:mm:ss", oGlobalCulture)

        ' The result object is handed to EncryptData whatever the outcome, so failures come back
        ' in the same form as successes.
        _returnBro = EncryptData(oRet)


        Return _returnBro
    End Function

    ''' <summary>
    ''' Same decrypt, validate and forward pattern as Login, for a logout: resolves the trade API
    ''' URL for the broker, encrypts the device fields, posts a "logout" call and returns the
    ''' LogoutResult through EncryptData. Timings are collected in sb_DurationsLogging and written
    ''' with WriteDebugLog at the end, on every path including the GoTo exits.
    ''' </summary>
    Public Function Logout(ByVal Param As String) As String
        Dim _returnBro As String = ""
        Dim _respStr As String = ""
        Dim objRespMSG As BuySellResultMSG = Nothing
        Dim client As RestSharp.RestClient = Nothing
        Dim request As New RestSharp.RestRequest(RestSharp.Method.POST)
        Dim requestParam As MobileLogoutParam = Nothing
        Dim oResp As RestResponse = Nothing
        Dim oRet As New LogoutResult
        Dim oEncryptRespond As New EncryptRespond
        Dim oData As New LogoutResultItem
        Dim url As String = ""
        Dim str_useSecurityProtocalRequest As String
        str_useSecurityProtocalRequest = Me._biz.strUseSecurityProtocalRequest

        oRet.start_timestamp = Now.ToString("yyyy-MM-dd HH:mm:ss", oGlobalCulture)
        Dim sqlStartTime As String = ""
        Dim currDateTime As String = ""
        Dim sb_DurationsLogging As New StringBuilder
        ' Millisecond-precision start time kept as text; it is converted back to a Date at the end
        ' to compute the total duration.
        currDateTime = Now.ToString("yyyy-MM-dd HH:mm:ss.fff", oGlobalCulture)
        sb_DurationsLogging.Append("Method: " & System.Reflection.MethodBase.GetCurrentMethod.Name)
        sb_DurationsLogging.AppendLine()
        sb_DurationsLogging.Append("Screen: Logout")
        sb_DurationsLogging.AppendLine()

        Try
            If (Param Is Nothing) Then
                Param = ""
            End If
            Param = Param.Trim
            If (Param <> "") Then
                Try
                    ' A failed decrypt or parse leaves requestParam Nothing, so the message set
                    ' here is replaced by "[param] format is not correct!".
                    Param = DecryptData(Param)
                    requestParam = JsonConvert.DeserializeObject(Of MobileLogoutParam)(Param)
                Catch exJSON As Exception
                    Me._biz.DetectErrorMsg(exJSON, System.Reflection.MethodBase.GetCurrentMethod.ToString & " : " & exJSON.Message)
                    oRet.msg = "Logout json convert error: " & exJSON.Message
                End Try

                If Not (requestParam Is Nothing) Then

                    ' Each check leaves via Exit Try, which skips the URL lookup and remote call
                    ' but still reaches Label_Return. broker_token and client_version are not
                    ' checked; a Nothing field here throws on .Trim into the outer Catch.
                    If requestParam.user_id.Trim = "" Then
                        oRet.msg = "[user_id] is empty!"
                        Exit Try
                    End If
                    If requestParam.broker_id.Trim = "" Then
                        oRet.msg = "[broker_id] is empty!"
                        Exit Try
                    End If
                    If requestParam.device_id.Trim = "" Then
                        oRet.msg = "[device_id] is empty!"
                        Exit Try
                    End If
                    If requestParam.device_model.Trim = "" Then
                        oRet.msg = "[device_model] is empty!"
                        Exit Try
                    End If
                    If requestParam.device_name.Trim = "" Then
                        oRet.msg = "[device_name] is empty!"
                        Exit Try
                    End If
                    If requestParam.authen_key.Trim = "" Then
                        oRet.msg = "[authen_key] is empty!"
                        Exit Try
                    End If

                    If (str_useSecurityProtocalRequest = "Y") Then
                        System.Net.ServicePointManager.SecurityProtocol = System.Net.SecurityProtocolType.Tls12
                    End If

                    ' Only clients that report a version go through the broker mapping and trade
                    ' URL lookup; otherwise Get_API_URL picks the URL from broker_id alone. A
                    ' Nothing client_version compares equal to "" in VB and takes the Else branch.
                    If (requestParam.client_version <> "") Then
                        Dim strBrokerId As String = ""
                        Dim strSQL As String = ""
                        Dim hasResult As Boolean = False
                        ' broker_id is placed inside the quoted SQL literal after doubling
                        ' backslashes and single quotes so those characters stay within the
                        ' literal.
                        strSQL = "select broker_id_efintrade, url_path from tbl_trans_efintrade_type where group_id='2' and broker_id_set='" & requestParam.broker_id.Replace("\", "\\").Replace("'", "''") & "';"
                        sqlStartTime = ""
                        ' Captured just before the query so SQL_Log below can report how long it
                        ' took.
                        sqlStartTime = Now.ToString("yyyy-MM-dd HH:mm:ss.fff", oGlobalCulture)
                        Using oDB As New MySQLConnector(Me.strDB_USERNAME, Me.strDB_PASSWORD, Me.strDB_HTML5_IP)
                            Using poTable As DataTable = oDB.ExecuteToDataTable(Me.strDB_HTML5_NAME, strSQL)
                                If Not (poTable Is Nothing) AndAlso poTable.Rows.Count > 0 Then
                                    ' Only the first matching row is used; url_path is selected
                                    ' but not read.
                                    For Each poRow As DataRow In poTable.Rows
                                        hasResult = True
                                        strBrokerId = poRow("broker_id_efintrade").ToString
                                        Exit For
                                    Next
                                End If
                            End Using
                        End Using
                        sb_DurationsLogging.Append(Me._biz.SQL_Log(sqlStartTime, Me.strDB_HTML5_NAME, strSQL))
                        sb_DurationsLogging.AppendLine()
                        If hasResult = False Then
                            ' Without a matching row the broker id comes from GetBrokerIdForSTI
                            ' instead.
                            strBrokerId = Me._biz.GetBrokerIdForSTI(requestParam.broker_id)
                        End If


                        Try
                            ' An empty TradeAPICenterURL skips the central lookup. Any exception
                            ' during the lookup also falls back to Get_API_URL through the Catch
                            ' below.
                            If (Me._biz.TradeAPICenterURL <> "") Then
                                Dim objGetBrokerTradeURLParam As New GetBrokerTradeURLParam
                                Dim objGetBrokerTradeURLResult As New GetBrokerTradeURLResult
                                Dim oRespGetBrokerTradeURLResult As RestResponse = Nothing
                                Dim oRequestGetBrokerTradeURLResult As New RestSharp.RestRequest(RestSharp.Method.POST)
                                Dim ClientGetBrokerTradeURLResult As RestSharp.RestClient = Nothing
                                With objGetBrokerTradeURLParam
                                    ' Broker "98" is always sent to the lookup as "90", whatever
                                    ' the database mapping returned.
                                    If requestParam.broker_id = "98" Then
                                        .BrokerId = "90"
                                    Else
                                        .BrokerId = strBrokerId
                                    End If
                                    ' "IOS" in any letter case gives TerminalId "5"; every other
                                    ' device name gives "6".
                                    If requestParam.device_name.Trim.ToUpper = "IOS" Then
                                        .TerminalId = "5"
                                    Else
                                        .TerminalId = "6"
                                    End If
                                    .Version = requestParam.client_version
                                End With
                                ClientGetBrokerTradeURLResult = New RestClient(Me._biz.TradeAPICenterURL)
                                oRequestGetBrokerTradeURLResult.AddJsonBody(objGetBrokerTradeURLParam)
                                oRespGetBrokerTradeURLResult = ClientGetBrokerTradeURLResult.Execute(oRequestGetBrokerTradeURLResult)
                                If oRespGetBrokerTradeURLResult.IsSuccessful Then
                                    objGetBrokerTradeURLResult = JsonConvert.DeserializeObject(Of GetBrokerTradeURLResult)(oRespGetBrokerTradeURLResult.Content)
                                    ' A non-zero code or a failed HTTP call aborts the logout:
                                    ' GoTo Label_Return skips the remote logout but still
                                    ' timestamps, encrypts and logs the duration.
                                    If (objGetBrokerTradeURLResult.Results.Code = 0) Then
                                        url = objGetBrokerTradeURLResult.BrokerInfo.Url
                                    Else
                                        oRet.msg = objGetBrokerTradeURLResult.Results.Message
                                        GoTo Label_Return
                                    End If
                                Else
                                    oRet.msg = oRespGetBrokerTradeURLResult.ErrorMessage
                                    GoTo Label_Return
                                End If
                            Else
                                url = Me.Get_API_URL(requestParam.broker_id)
                            End If
                        Catch ex As Exception
                            url = Me.Get_API_URL(requestParam.broker_id)
                        End Try

                    Else
                        url = Me.Get_API_URL(requestParam.broker_id)
                    End If

                    Dim requestInfo As RequestInfoItem = New RequestInfoItem()
                    ' Supplies the client IP and user agent recorded in DeviceInfo below; it
                    ' replaces the freshly constructed item on the line above.
                    requestInfo = _biz.GetRequestInfo()

                    Dim oParam As New LogoutParam
                    With oParam
                        .UserId = requestParam.user_id
                        .BrokerToken = requestParam.broker_token
                        .DeviceInfo = New BuySellParamDeviceInfo
                        With .DeviceInfo
                            ' Device fields go out AES-encrypted with the TRADE key pair only if
                            ' encryption to trade is enabled; otherwise EncryptDataToAES returns
                            ' "" for each. UserAgent is sent unencrypted.
                            .DeviceId = Me.EncryptDataToAES(requestParam.device_id, True)
                            .DeviceModel = Me.EncryptDataToAES(requestParam.device_model, True)
                            .DeviceName = Me.EncryptDataToAES(requestParam.device_name, True)
                            .LocalIp = Me.EncryptDataToAES(requestInfo.http_client_ip, True)
                            .UserAgent = requestInfo.user_agent
                        End With
                    End With

                    Dim objReq As New LogoutBuySellParam
                    With objReq
                        .WebMethod = "logout"
                        .Data = oParam
                        ' authen_key is carried on the outer request rather than inside Data.
                        .AuthenKey = requestParam.authen_key
                    End With

                    client = New RestSharp.RestClient(url)
                    request.AddJsonBody(objReq)
                    oResp = client.Execute(request)
                    If oResp.IsSuccessful Then
                        Try
                            oEncryptRespond = JsonConvert.DeserializeObject(Of EncryptRespond)(oResp.Content)
                            If oEncryptRespond.Results.Code = 0 Then
                                oRet.msg = oEncryptRespond.Results.Message
                                oData = JsonConvert.DeserializeObject(Of LogoutResultItem)(DecryptStringFromBytes(oEncryptRespond.DataResponse, True))
                                oRet.data = oData
                                oRet.data.Results = oEncryptRespond.Results
                                oRet.status = True
                            ElseIf oEncryptRespond.Results.Code = -4 Then

                                Me._biz.bSessionTradeExpired = True
                                oRet.msg = "Session has expired"
                            Else
                                oRet.msg = oEncryptRespond.Results.Message
                            End If
                        Catch ex As Exception
                            ' Same fallback as in Login: the body is read as a plain message, and
                            ' a failure here propagates to the outer Catch.
                            objRespMSG = JsonConvert.DeserializeObject(Of BuySellResultMSG)(oResp.Content)
                            If Not (objRespMSG Is Nothing) AndAlso Not (objRespMSG.Message Is Nothing) Then
                                oRet.msg = objRespMSG.Message
                            End If

                        End Try
                    Else
                        ' Unlike Login, an unsuccessful HTTP response only reports ErrorMessage;
                        ' the body is not parsed here.
                        oRet.msg = oResp.ErrorMessage
                    End If
                Else
                    oRet.msg = "[param] format is not correct!"
                End If
            Else
                oRet.msg = "[param] is empty!"
            End If


        Catch ex As Exception
            Me._biz.DetectErrorMsg(ex, System.Reflection.MethodBase.GetCurrentMethod.ToString & " : " & ex.Message)
            oRet.msg = "ERROR : " & System.Reflection.MethodBase.GetCurrentMethod.ToString & " : " & ex.Message

        End Try
' Every path reaches this label, either by leaving the Try normally or through the GoTo exits
' above.
Label_Return:

        oRet.end_timestamp = Now.ToString("yyyy-MM-dd HH:mm:ss", oGlobalCulture)
        _returnBro = EncryptData(oRet)


        ' End time minus the start text from currDateTime, both at millisecond precision; e.g. a
        ' start of 12:00:00.100 and an end of 12:00:01.350 give 1250 ms. The figure also goes to
        ' WriteDebugLog as its own argument.
        Dim methodDurations As Double = (CType(Now.ToString("yyyy-MM-dd HH:mm:ss.fff", oGlobalCulture), Date) - CType(currDateTime, Date)).TotalMilliseconds
        sb_DurationsLogging.Append("FullMethodDurations: " & methodDurations & "ms")
        sb_DurationsLogging.AppendLine()
        Me._biz.WriteDebugLog(sb_DurationsLogging.ToString.Trim, methodDurations)

        Return _returnBro
    End Function

End Class
End Namespace
