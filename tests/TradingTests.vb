Imports System.IO
Imports System.Text.RegularExpressions
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports Xunit

' Broker trading (HTML111 to HTML123, HTML125) through the stand-in trading system stubs/TradeServer, which the start and
' test commands point broker 99 at. Each test logs in a user of its own, so the stand-in's orders of other tests do not count.
Public Class TradingTests

    ''' <summary>
    ''' Every request names this broker, which ties it to the permission row added below.
    ''' </summary>
    Private Const Broker As String = "99"

    ''' <summary>
    ''' Runs before each test. It allows orders from iOS but not Android for this broker, which is
    ''' why the Android order is refused, and it opens the market with status "O".
    ''' </summary>
    Public Sub New()
        Sql("html5", "DELETE FROM norlania_buy_sell_permission")
        Sql("html5", "INSERT INTO norlania_buy_sell_permission (tordano_broker_id, send_order_ios, send_order_android) VALUES (@p0, 'Y', 'N')", Broker)
        SetMarketStatus("O")
    End Sub

    ''' <summary>
    ''' SC is emptied first so that it holds exactly one status row, stamped now.
    ''' </summary>
    Private Shared Sub SetMarketStatus(ByVal status As String)
        Sql("prs", "DELETE FROM SC")
        Sql("prs", "INSERT INTO SC (SysCtrlCode, TimeStamp) VALUES (@p0, NOW())", status)
    End Sub

    Private Shared Function Send(ByVal cmd As String, ByVal param As Object) As JObject
        Return JObject.Parse(ReturnValue(cmd, JsonConvert.SerializeObject(param)))
    End Function

    ' RequestOTP, then VerifyOTP with the OTP that the stand-in "sends by SMS" to its log.
    Private Shared Function Verify(ByVal user As String, ByVal notiToken As String, ByVal otpOf As Func(Of String, String)) As JObject
        Dim otp As JObject = Send("HTML120", New With {.user_id = user, .password = "pw", .phonenumber = "0812345678", .broker_id = Broker, .device_id = "d1", .device_model = "iPhone", .device_name = "iOS", .authen_key = "pre"})
        Assert.True(CBool(otp("status")), CStr(otp("msg")))
        Dim info As JToken = otp("data")("OTPInfo")
        Return Send("HTML121", New With {.user_id = user, .password = "pw", .phonenumber = "0812345678", .broker_id = Broker, .broker_token_2fa = CStr(info("BrokerToken2FA")),
            .request_id = CStr(info("RequestId")), .ref_otp = CStr(info("RefOTP")), .otp = otpOf(CStr(info("RefOTP"))), .device_id = "d1", .device_model = "iPhone", .device_name = "iOS",
            .authen_key = "pre", .user_tordano = user, .noti_type = "FCM", .noti_token = notiToken, .client_version = "1.0"})
    End Function

    ''' <summary>
    ''' Finds the log the same way as the service tests and takes the last "OTP &lt;digits&gt; (Ref
    ''' …)" line for this RefOTP. If nothing matches, the index -1 throws.
    ''' </summary>
    Private Shared Function SentOtp(ByVal refOtp As String) As String
        Dim dir As New DirectoryInfo(AppDomain.CurrentDomain.BaseDirectory)
        While Not File.Exists(Path.Combine(dir.FullName, "service.sh"))
            dir = dir.Parent
        End While
        Dim matches As MatchCollection = Regex.Matches(File.ReadAllText(Path.Combine(dir.FullName, ".run", "TradeServer.log")), "OTP (\d+) \(Ref " & refOtp & "\)")
        Return matches(matches.Count - 1).Groups(1).Value
    End Function

    ' The AuthenInfo of a new user's session: AuthenKey, BrokerToken and the Account list.
    Private Shared Function SignIn() As JToken
        ' A fresh id made of "u" and ten hex characters. The empty noti token keeps this login
        ' from registering a device.
        Dim answer As JObject = Verify("u" & Guid.NewGuid().ToString("N").Substring(0, 10), "", AddressOf SentOtp)
        Assert.True(CBool(answer("status")), CStr(answer("msg")))
        Return answer("data")("AuthenInfo")
    End Function

    ''' <summary>
    ''' Always a buy (side "B") from user "trader" with PIN 1234, placed as a LIMIT DAY order from
    ''' iOS unless the optional arguments change that.
    ''' </summary>
    Private Shared Function Order(ByVal key As String, ByVal account As String, ByVal stock As String, ByVal volume As String, ByVal price As String,
                                  Optional ByVal orderType As String = "LIMIT", Optional ByVal condition As String = "DAY", Optional ByVal deviceName As String = "iOS") As JObject
        Return Send("HTML112", New With {.broker_id = Broker, .user_id = "trader", .account = account, .pincode = "1234", .stock = stock, .side = "B", .volume = volume, .price = price,
            .order_type = orderType, .condition = condition, .trustee_id = "0", .local_iP = "10.0.0.1", .device_id = "d1", .device_model = "iPhone", .device_name = deviceName, .authen_key = key})
    End Function

    ''' <summary>
    ''' Uses the first account of the login and passes stock only when a command filters by it.
    ''' </summary>
    Private Shared Function Account(ByVal cmd As String, ByVal login As JToken, Optional ByVal stock As String = "") As JObject
        Return Send(cmd, New With {.broker_id = Broker, .account = CStr(login("Account")(0)("Account")), .stock = stock, .authen_key = CStr(login("AuthenKey"))})
    End Function

    <Fact>
    Public Sub OtpLoginGivesAKeyAndRegistersTheDeviceForPush()
        Dim answer As JObject = Verify("u" & Guid.NewGuid().ToString("N").Substring(0, 10), "device-token", AddressOf SentOtp)
        Assert.True(CBool(answer("status")), CStr(answer("msg")))
        Assert.NotEqual("", CStr(answer("data")("AuthenInfo")("AuthenKey")))
        Assert.NotEqual("", CStr(answer("data")("AuthenInfo")("BrokerToken")))
        ' The device is saved for push only when the login succeeds and a token is given. The
        ' wrong-OTP login below reports savenoti False.
        Assert.True(CBool(answer("savenoti")), CStr(answer("noti_msg")))

        Dim wrong As JObject = Verify("u" & Guid.NewGuid().ToString("N").Substring(0, 10), "device-token", Function(refOtp) "000000x")
        Assert.False(CBool(wrong("status")))
        Assert.Equal("OTP is not correct", CStr(wrong("msg")))
        Assert.False(CBool(wrong("savenoti")))
    End Sub

    <Fact>
    Public Sub GoodOrderIsAcceptedAndConfirmed()
        Dim login As JToken = SignIn()
        Dim answer As JObject = Order(CStr(login("AuthenKey")), CStr(login("Account")(0)("Account")), "PTT", "100", "30.00")
        Assert.True(CBool(answer("status")), CStr(answer("msg")))
        Dim number As String = CStr(answer("data")("NewOrderInfo")("OrderNumber"))

        Dim confirm As JObject = Send("HTML123", New With {.broker_id = Broker, .account = CStr(login("Account")(0)("Account")), .authen_key = CStr(login("AuthenKey")),
            .orderlist = {New With {.OrderNumber = number, .IsAfterClose = False, .ActionType = "N"}}})
        Assert.True(CBool(confirm("status")), CStr(confirm("msg")))
        Assert.Equal("M", CStr(confirm("data")("Orders")(0)("Status")))
        Assert.Empty(confirm("data")("FailsOrder"))
    End Sub

    <Fact>
    Public Sub OrdersBreakingARuleAreRefusedWithTheirMessage()
        ' These checks run before the key is used, so the dummy key "k" suffices. 150 is refused
        ' as not a board lot while 100 passes, and condition "date" needs a validity date. ATO is
        ' refused while the market is "O", the Android order meets the 'N' permission, and status
        ' "C" refuses every order.
        Assert.Equal("Quantity is not board lot", CStr(Order("k", "0000001", "PTT", "150", "30")("msg")))
        Assert.Equal("[validity_date] is empty!", CStr(Order("k", "0000001", "PTT", "100", "30", condition:="date")("msg")))
        Assert.Equal("Market status not valid for ATO", CStr(Order("k", "0000001", "PTT", "100", "", orderType:="ato")("msg")))
        Assert.Equal("Send order in not available at the moment. Please try again later", CStr(Order("k", "0000001", "PTT", "100", "30", deviceName:="Android")("msg")))
        SetMarketStatus("C")
        Assert.Equal("Market status not valid for order", CStr(Order("k", "0000001", "PTT", "100", "30")("msg")))
    End Sub

    <Fact>
    Public Sub OrdersAreShownAndAnOpenOneIsCancelled()
        Dim login As JToken = SignIn()
        Dim key As String = CStr(login("AuthenKey")), acc As String = CStr(login("Account")(0)("Account"))
        ' An ML order with no price is still open, with status "O", when listed.
        Dim number As String = CStr(Order(key, acc, "PTT", "200", "", orderType:="ML")("data")("NewOrderInfo")("OrderNumber"))

        ' The lower-case stock filter still finds the order.
        Dim orders As JObject = Send("HTML114", New With {.broker_id = Broker, .account = acc, .stock = "ptt", .authen_key = key})
        Assert.True(CBool(orders("status")), CStr(orders("msg")))
        Dim shown As JToken = orders("data")("Orders").Single()
        Assert.Equal(number, CStr(shown("OrderNumber")))
        Assert.Equal("O", CStr(shown("Status")))
        Assert.Equal(Date.Today.ToString("yyyy-MM-dd"), CStr(shown("SendDate")))
        Assert.Equal("", CStr(shown("PublishVolume")))

        Dim info As JObject = Send("HTML115", New With {.broker_id = Broker, .order_number = number, .senddate = CStr(shown("SendDate")), .authen_key = key})
        Assert.Equal("200", CStr(info("data")("OrderInfo")("Volume")))

        Dim cancel As JObject = Send("HTML113", New With {.broker_id = Broker, .user_id = "trader", .account = acc, .pincode = "1234", .order_number = number, .senddate = CStr(shown("SendDate")),
            .local_iP = "10.0.0.1", .device_id = "d1", .device_model = "iPhone", .device_name = "iOS", .authen_key = key})
        Assert.True(CBool(cancel("status")), CStr(cancel("msg")))
        ' Filtering by status "C" lists the order just cancelled.
        Dim cancelled As JObject = Send("HTML114", New With {.broker_id = Broker, .account = acc, .status = "C", .authen_key = key})
        Assert.Equal(number, CStr(cancelled("data")("Orders").Single()("OrderNumber")))
    End Sub

    <Fact>
    Public Sub AccountInfoCreditAndConfirmationsComeFromTheMatchedOrders()
        Dim login As JToken = SignIn()
        Dim key As String = CStr(login("AuthenKey")), acc As String = CStr(login("Account")(0)("Account"))
        Order(key, acc, "PTT", "100", "30")
        Order(key, acc, "PTT", "100", "32")

        Dim info As JObject = Account("HTML116", login)
        Assert.True(CBool(info("status")), CStr(info("msg")))
        ' 993800.00 is 6,200 below 1,000,000, where 6,200 = 100 × 30 + 100 × 32.
        Assert.Equal("993800.00", CStr(info("data")("CustomerInfo")("BuyLimit_Cash")))
        ' Without a stock, inport is empty. With PTT it shows the 200 shares bought by the two
        ' orders.
        Assert.Empty(info("inport"))
        Dim withStock As JObject = Account("HTML116", login, "PTT")
        Assert.Equal("PTT", CStr(withStock("inport")(0)("symbol")))
        Assert.Equal(200, CInt(withStock("inport")(0)("inport")))

        Dim credit As JObject = Account("HTML122", login, "ptt")
        Assert.True(CBool(credit("status")), CStr(credit("msg")))
        Assert.Equal("200", CStr(credit("data")("StockPosition")(0)("OnHand")))

        Dim confirm As JObject = Account("HTML118", login)
        Assert.True(CBool(confirm("status")), CStr(confirm("msg")))
        Assert.Equal(2, confirm("data")("CustomerConfirmSummary").Count())
        ' The two confirmations total 6,200. Net paid is negative, meaning money paid out, and
        ' exceeds that total by 9.96.
        Assert.Equal("-6209.96", CStr(confirm("data")("NetPaid_Recieved")))

        ' The broker's own address is used, whatever address the request names.
        Dim elsewhere As JObject = Send("HTML118", New With {.broker_id = Broker, .account = CStr(login("Account")(0)("Account")), .authen_key = key, .WebOrderApi = "http://127.0.0.1:9/"})
        Assert.True(CBool(elsewhere("status")), CStr(elsewhere("msg")))
    End Sub

    <Fact>
    Public Sub ProjectedProfitLossChartsTheFiveLargestAndTheRestAsOther()
        Dim login As JToken = SignIn()
        Dim key As String = CStr(login("AuthenKey")), acc As String = CStr(login("Account")(0)("Account"))
        Order(key, acc, "PTT", "100", "30")
        Order(key, acc, "PTT", "100", "32")
        ' AAA to EEE cost 1,000, 2,000, 4,000, 5,000 and 500.
        For Each stockPrice As String() In {New String() {"AAA", "10"}, New String() {"BBB", "20"}, New String() {"CCC", "40"}, New String() {"DDD", "50"}, New String() {"EEE", "5"}}
            Order(key, acc, stockPrice(0), "100", stockPrice(1))
        Next

        Dim answer As JObject = Account("HTML117", login)
        Assert.True(CBool(answer("status")), CStr(answer("msg")))
        ' InvariantCulture keeps the decimal point as '.' whatever the machine's culture.
        Dim pie = answer("data")("PieChart").Select(Function(c) CStr(c("symbol")) & "=" & CDbl(c("value")).ToString(Globalization.CultureInfo.InvariantCulture))
        ' PTT is valued at 200 × 32 = 6,400, making a total of 18,900, so PTT = 6,400 / 18,900 =
        ' 33.86%. The five largest are kept, and EEE's 500 becomes Other at 2.65%.
        Assert.Equal(New String() {"PTT=33.86", "DDD=26.46", "CCC=21.16", "BBB=10.58", "AAA=5.29", "Other=2.65"}, pie.ToArray())
        Assert.Equal("PTT", CStr(answer("data")("BarChart")(0)("symbol")))
        ' PTT's gain is 6,400 − 6,200 = 200, which is 200 / 6,200 = 3.23% of its cost.
        Assert.Equal(3.23, CDbl(answer("data")("BarChart")(0)("value")))
    End Sub

    <Fact>
    Public Sub SavePushAccountRegistersADeviceToken()
        Dim login As JToken = SignIn()
        ' The whole Account list from the login is sent as the account field.
        Dim answer As JObject = Send("HTML125", New With {.broker_id = Broker, .user_id = "app-user", .user_trade = "trader", .terminalid = "5", .account = login("Account"),
            .appregis = "norlania", .cloudregis = "FCM", .authen_key = CStr(login("AuthenKey")), .noti_token = "device-token"})
        Assert.True(CBool(answer("status")), CStr(answer("msg")))
    End Sub

    <Fact>
    Public Sub LogoutEndsTheKey()
        Dim login As JToken = SignIn()
        ' This web session belongs to "trader", the user the orders are sent as. It answers before
        ' logout and is refused after it.
        Sql("html5", "INSERT IGNORE INTO tbl_trans_authentication (user_id, session_web_id) VALUES (@p0, @p1)", "trader", "web-session")
        Dim param As String = JsonConvert.SerializeObject(New With {.broker_id = Broker, .account = CStr(login("Account")(0)("Account")), .authen_key = CStr(login("AuthenKey"))})
        Assert.True(CBool(JObject.Parse(Html5ReturnValue("trader", "web-session", "HTML114", param))("status")))

        Dim answer As JObject = Send("HTML111", New With {.user_id = "trader", .broker_id = Broker, .broker_token = CStr(login("BrokerToken")), .device_id = "d1", .device_model = "iPhone",
            .device_name = "iOS", .authen_key = CStr(login("AuthenKey")), .client_version = "1.0"})
        Assert.True(CBool(answer("status")), CStr(answer("msg")))
        Assert.Equal("Session has expired", CStr(Account("HTML114", login)("msg")))
        Assert.Equal("ERROR_AUTHENTICATION_EXPIRED", Html5ReturnValue("trader", "web-session", "HTML114", param))
    End Sub

    <Fact>
    Public Sub NewMethodsNameTheMissingField()
        ' Each command names the first required field it finds missing; the OTP verify command
        ' lacks only otp here.
        Assert.Equal("[otp] is empty!", CStr(Send("HTML121", New With {.user_id = "u", .password = "p", .phonenumber = "1", .broker_id = Broker, .request_id = "r", .ref_otp = "x"})("msg")))
        Assert.Equal("[stock] is empty!", CStr(Send("HTML122", New With {.broker_id = Broker, .account = "1", .authen_key = "k"})("msg")))
        Assert.Equal("[orderlist] is empty!", CStr(Send("HTML123", New With {.broker_id = Broker, .account = "1", .authen_key = "k"})("msg")))
    End Sub

End Class
