' Stand-in for the broker's trading system and the trade-API centre, which are not here: a small HTTP server on 127.0.0.1.
' The trading system answers the envelopes that src/solveRen posts, {"WebMethod", "Data", "AuthenKey"}, with
' {"Results": {"Code", "Message"}, "DataResponse": the answer's JSON, AES-encrypted, as hex}; the trade-API centre (the
' path of TradeAPICenterURL) answers a broker's trading URL, which is this server's own.
' It keeps what it is sent: OTP requests, customers (one account each, given at their first verified OTP), sessions
' (AuthenKey), orders and push accounts. An order at a limit price is matched in full at that price when it arrives; one at
' a market or auction price (ATO, ATC, MO, ML ...) stays open, as the stand-in has no market to price it, until cancelled.
' Positions, credit, profit-loss and confirmations are computed from the matched orders. A key it did not issue, or one
' that logout has ended, gets Code -4. The OTP that a real system sends by SMS is written to its output (.run/TradeServer.log).
' Settings: App.config ServiceConfig names the service's web.config, whose TradeAPICenterURL gives the address to listen on
' and whose TORDANO_ZALRENIA_AES_KEY and _IV the key and IV, the same as the service's.
Imports System.Globalization
Imports System.IO
Imports System.Net
Imports System.Security.Cryptography
Imports System.Text
Imports System.Xml.Linq
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

Module TradeServer

    Private Class OtpRequest
        Public UserId, RefOTP, OTP, BrokerToken2FA As String
    End Class

    Private Class Customer
        Public UserId, Account As String
        Public DeviceTokens As New List(Of String)
    End Class

    Private Class Order
        Public Number, Account, Stock, Side, Price, TrusteeId, Condition, ValidityDate, SendDate, OrderTime, Status, CancelTime As String
        Public Volume, MatchedVolume As Integer
    End Class

    Private Class Position
        Public Stock As String
        Public OnHand As Integer
        Public Cost, Realized As Decimal
    End Class

    Private Const CreditLine As Decimal = 1000000D
    Private Const CommissionRate As Decimal = 0.0015D
    Private Const VatRate As Decimal = 0.07D

    Private ReadOnly OtpRequests As New Dictionary(Of String, OtpRequest)
    Private ReadOnly Customers As New Dictionary(Of String, Customer)
    Private ReadOnly Sessions As New Dictionary(Of String, Customer)
    Private ReadOnly Orders As New List(Of Order)
    Private ReadOnly Rand As New Random()
    Private AesKey, AesIV As String

    Sub Main()
        Dim settings As Dictionary(Of String, String) = XDocument.Load(System.Configuration.ConfigurationManager.AppSettings("ServiceConfig")).Descendants("add").ToDictionary(Function(e) e.Attribute("key").Value, Function(e) e.Attribute("value").Value)
        AesKey = settings("TORDANO_ZALRENIA_AES_KEY")
        AesIV = settings("TORDANO_ZALRENIA_AES_IV")
        Dim center As New Uri(settings("TradeAPICenterURL"))
        Dim baseUrl As String = center.GetLeftPart(UriPartial.Authority) & "/"

        Dim listener As New HttpListener()
        listener.Prefixes.Add(baseUrl)
        listener.Start()
        Console.WriteLine("Listening on " & baseUrl)
        While True
            Dim context As HttpListenerContext = listener.GetContext()
            Dim answer As Object
            Try
                Dim body As JObject
                Using reader As New StreamReader(context.Request.InputStream, Encoding.UTF8)
                    body = JObject.Parse(reader.ReadToEnd())
                End Using
                If context.Request.Url.AbsolutePath = center.AbsolutePath Then
                    answer = BrokerTradeUrl(body, baseUrl)
                Else
                    answer = Trade(CStr(body("WebMethod")).ToLower(), body("Data"), CStr(body("AuthenKey")))
                End If
            Catch ex As Exception
                Console.WriteLine(ex.ToString())
                answer = Result(-1, ex.Message)
            End Try
            Dim bytes() As Byte = Encoding.UTF8.GetBytes(JsonConvert.SerializeObject(answer))
            context.Response.ContentType = "application/json"
            context.Response.ContentLength64 = bytes.Length
            context.Response.OutputStream.Write(bytes, 0, bytes.Length)
            context.Response.Close()
        End While
    End Sub

    ' The trade-API centre: the trading URL of a broker.
    Private Function BrokerTradeUrl(ByVal body As JObject, ByVal baseUrl As String) As Object
        If CStr(body("BrokerId")) = "" Then Return Result(-1, "BrokerId is empty")
        Return New With {.Results = New With {.Code = 0, .Message = "Success"}, .BrokerInfo = New With {.BrokerName = "Broker " & CStr(body("BrokerId")), .Url = baseUrl}}
    End Function

    Private Function Trade(ByVal method As String, ByVal data As JToken, ByVal authenKey As String) As Object
        Select Case method
            Case "requestotp"
                Dim otp As New OtpRequest With {.UserId = CStr(data("UserId")), .RefOTP = RandomText("ABCDEFGHJKLMNPQRSTUVWXYZ", 4), .OTP = RandomText("0123456789", 6), .BrokerToken2FA = Guid.NewGuid().ToString("N")}
                Dim requestId As String = Guid.NewGuid().ToString("N")
                OtpRequests.Add(requestId, otp)
                Console.WriteLine("SMS to " & Decrypt(CStr(data("PhoneNo"))) & ": OTP " & otp.OTP & " (Ref " & otp.RefOTP & ")")
                Console.Out.Flush()
                Return Answer(New With {.OTPInfo = New With {.RefOTP = otp.RefOTP, .RequestId = requestId, .BrokerToken2FA = otp.BrokerToken2FA}})

            Case "verifyotp"
                Dim otp As OtpRequest = Nothing
                If Not OtpRequests.TryGetValue(CStr(data("RequestId")), otp) OrElse otp.UserId <> CStr(data("UserId")) OrElse otp.RefOTP <> CStr(data("RefOTP")) OrElse otp.OTP <> CStr(data("OTP")) OrElse otp.BrokerToken2FA <> CStr(data("BrokerToken2FA")) Then
                    Return Result(-1, "OTP is not correct")
                End If
                OtpRequests.Remove(CStr(data("RequestId")))
                Dim newCustomer As Customer = Nothing
                If Not Customers.TryGetValue(otp.UserId, newCustomer) Then
                    newCustomer = New Customer With {.UserId = otp.UserId, .Account = (Customers.Count + 1).ToString("0000000")}
                    Customers.Add(otp.UserId, newCustomer)
                End If
                Dim newKey As String = Guid.NewGuid().ToString("N")
                Sessions.Add(newKey, newCustomer)
                Dim accounts = {New With {.Market = "E", .FullMarket = "Equity", .Account = newCustomer.Account, .CanTrade = True}}
                Return Answer(New With {.AuthenInfo = New With {.Account = accounts, .BrokerSessionId = Guid.NewGuid().ToString("N"), .BrokerToken = Guid.NewGuid().ToString("N"), .AuthenKey = newKey}})
        End Select

        If authenKey Is Nothing OrElse Not Sessions.ContainsKey(authenKey) Then Return Result(-4, "Session has expired")
        Dim customer As Customer = Sessions(authenKey)
        Dim account As String = If(data("Account") Is Nothing OrElse data("Account").Type <> JTokenType.String, "", Decrypt(CStr(data("Account"))))

        Select Case method
            Case "logout"
                Sessions.Remove(authenKey)
                Return Answer(New JObject())

            Case "savepushaccount"
                If CStr(data("DeviceToken")) = "" Then Return Result(-1, "DeviceToken is empty")
                If Not customer.DeviceTokens.Contains(CStr(data("DeviceToken"))) Then customer.DeviceTokens.Add(CStr(data("DeviceToken")))
                Return Answer(New JObject())

            Case "sendneworder"
                Dim order As New Order With {.Number = (Orders.Count + 1).ToString(), .Account = account, .Stock = CStr(data("Stock")).ToUpper(), .Side = CStr(data("Side")).ToUpper(),
                    .Volume = CInt(data("Volume")), .Price = CStr(data("Price")), .TrusteeId = CStr(data("TrusteeId")), .Condition = CStr(data("Condition")), .ValidityDate = CStr(data("ValidityDate")),
                    .SendDate = Now.ToString("yyyyMMdd"), .OrderTime = Now.ToString("HH:mm:ss"), .Status = "O", .CancelTime = ""}
                If IsLimitPrice(order.Price) Then
                    order.Status = "M"
                    order.MatchedVolume = order.Volume
                End If
                Orders.Add(order)
                Return Answer(New With {.NewOrderInfo = New With {.OrderNumber = order.Number, .IsAfterClose = False}})

            Case "sendcancelorder"
                Dim order As Order = Orders.Find(Function(o) o.Number = CStr(data("OrderNumber")) AndAlso o.Account = account)
                If order Is Nothing Then Return Result(-1, "Order " & CStr(data("OrderNumber")) & " is not found")
                If order.Status <> "O" Then Return Result(-1, "Order " & order.Number & " cannot be cancelled")
                order.Status = "C"
                order.CancelTime = Now.ToString("HH:mm:ss")
                Return Answer(New With {.CancelOrderInfo = New With {.OrderNumber = order.Number}})

            Case "vieworder"
                Dim stock As String = CStr(data("Stock")), status As String = CStr(data("Status"))
                Return Answer(New With {.Orders = Orders.Where(Function(o) o.Account = account AndAlso (stock = "" OrElse o.Stock = stock) AndAlso (status = "" OrElse o.Status = status)).Select(AddressOf OrderItem).ToList()})

            Case "vieworderbyorderno"
                Dim found As New List(Of Object), fails As New List(Of Object)
                For Each item As JToken In data("OrderList")
                    Dim order As Order = Orders.Find(Function(o) o.Number = CStr(item("OrderNumber")) AndAlso o.Account = account)
                    If order Is Nothing Then
                        fails.Add(New With {.Message = "Order " & CStr(item("OrderNumber")) & " is not found"})
                    ElseIf CStr(item("ActionType")) = "C" AndAlso order.Status <> "C" Then
                        fails.Add(New With {.Message = "Order " & order.Number & " is not cancelled"})
                    Else
                        found.Add(OrderItem(order))
                    End If
                Next
                Return Answer(New With {.Orders = found, .FailsOrder = fails})

            Case "vieworderinfo"
                Dim order As Order = Orders.Find(Function(o) o.Number = CStr(data("OrderNumber")) AndAlso o.Account = customer.Account)
                If order Is Nothing Then Return Result(-1, "Order " & CStr(data("OrderNumber")) & " is not found")
                Dim deals As New List(Of Object)
                If order.MatchedVolume > 0 Then deals.Add(New With {.Confirm = order.Number, .Volume = order.MatchedVolume.ToString(), .Price = order.Price, .MatchedTime = order.OrderTime})
                Return Answer(New With {.OrderInfo = New With {.OrderNumber = order.Number, .Side = order.Side, .Stock = order.Stock, .Volume = order.Volume.ToString(), .MatchedVolume = order.MatchedVolume.ToString(),
                    .PublishVolume = order.Volume.ToString(), .Price = order.Price, .OriginalPrice = order.Price, .AveragePrice = If(order.MatchedVolume > 0, order.Price, ""), .OrderTime = order.OrderTime,
                    .TrusteeId = order.TrusteeId, .Condition = order.Condition, .Status = order.Status, .Account = order.Account, .CancelTime = order.CancelTime, .RejectMessage = "", .ExpireDate = order.ValidityDate},
                    .DealConfirm = deals})

            Case "viewcustomerinfo"
                Dim owner As Customer = Customers.Values.FirstOrDefault(Function(c) c.Account = account)
                If owner Is Nothing Then Return Result(-1, "Account " & account & " is not found")
                Return Answer(New With {.CustomerInfo = New With {.CustomerName = owner.UserId, .DisplayAccountType = "Cash", .CreditType = "Cash", .CanOverCredit = "N",
                    .CreditLine = Text2(CreditLine), .BuyLimit_Cash = Text2(BuyLimit(account)), .HighLimit_Cash = Text2(CreditLine)}})

            Case "viewcustomercreditbystock"
                Dim stock As String = CStr(data("Stock")).ToUpper()
                Dim position As Position = Positions(account).FirstOrDefault(Function(p) p.Stock = stock)
                Return Answer(New With {.CustomerCredit = New With {.CreditType = "Cash", .BuyCreditLimit = Text2(BuyLimit(account))},
                    .StockPosition = {New With {.StockSymbol = stock, .IsNVDR = False, .PositionType = "", .OnHand = If(position Is Nothing, 0, position.OnHand).ToString()}}})

            Case "viewcustomerprojectedprofitloss"
                Dim held As List(Of Position) = Positions(account).Where(Function(p) p.OnHand <> 0).ToList()
                Dim totalValue As Decimal = held.Sum(Function(p) p.OnHand * LastPrice(p.Stock))
                Dim projected As New List(Of Object)
                For Each p As Position In held
                    Dim value As Decimal = p.OnHand * LastPrice(p.Stock)
                    Dim sellable As Integer = p.OnHand - Orders.Where(Function(o) o.Account = account AndAlso o.Stock = p.Stock AndAlso o.Side = "S" AndAlso o.Status = "O").Sum(Function(o) o.Volume)
                    projected.Add(New With {.Stock = p.Stock, .OnHand = p.OnHand.ToString(), .PositionType = "", .TrusteeId = "", .Average = Text2(p.Cost / p.OnHand), .LastPrice = Text2(LastPrice(p.Stock)),
                        .Sellable = sellable.ToString(), .Cost = Text2(p.Cost), .CurrentValue = Text2(value), .CurrentValuePct = Text2(If(totalValue = 0, 0, value / totalValue * 100)), .Realized = Text2(p.Realized),
                        .Unrealized = Text2(value - p.Cost), .UnrealizedPct = Text2(If(p.Cost = 0, 0, (value - p.Cost) / p.Cost * 100)), .NetSettlementVal = Text2(value)})
                Next
                Dim totalCost As Decimal = held.Sum(Function(p) p.Cost)
                Return Answer(New With {.CustomerProjected = projected, .TotalProjected = New With {.TotalCost = Text2(totalCost), .TotalCurrentValue = Text2(totalValue),
                    .TotalRealized = Text2(Positions(account).Sum(Function(p) p.Realized)), .TotalUnrealized = Text2(totalValue - totalCost), .TotalUnrealizedPct = Text2(If(totalCost = 0, 0, (totalValue - totalCost) / totalCost * 100))}})

            Case "viewcustomerconfirmsummary"
                Dim deals As New List(Of Object)
                Dim totals As New Dictionary(Of String, Decimal()) From {{"B", New Decimal(3) {}}, {"S", New Decimal(3) {}}}
                For Each o As Order In Orders.Where(Function(x) x.Account = account AndAlso x.MatchedVolume > 0)
                    Dim amount As Decimal = o.MatchedVolume * Decimal.Parse(o.Price, CultureInfo.InvariantCulture)
                    Dim commission As Decimal = Math.Round(amount * CommissionRate, 2)
                    Dim vat As Decimal = Math.Round(commission * VatRate, 2)
                    Dim net As Decimal = If(o.Side = "B", amount + commission + vat, amount - commission - vat)
                    deals.Add(New With {.Type = If(o.TrusteeId = "2", "NVDR", "Normal"), .Stock = o.Stock, .Side = o.Side, .TrusteeId = o.TrusteeId, .Volume = o.MatchedVolume.ToString(), .Price = o.Price,
                        .Amount = Text2(amount), .Commission = Text2(commission), .Vat = Text2(vat), .NetAmount = Text2(net)})
                    Dim total() As Decimal = totals(If(o.Side = "B", "B", "S"))
                    total(0) += amount : total(1) += commission : total(2) += vat : total(3) += net
                Next
                Dim buy() As Decimal = totals("B"), sell() As Decimal = totals("S")
                Dim summary As New List(Of Object) From {
                    New With {.Type = "B", .Name = "Buy", .TotalAmount = Text2(buy(0)), .TotalCommission = Text2(buy(1)), .TotalVat = Text2(buy(2)), .TotalNetAmount = Text2(buy(3))},
                    New With {.Type = "S", .Name = "Sell", .TotalAmount = Text2(sell(0)), .TotalCommission = Text2(sell(1)), .TotalVat = Text2(sell(2)), .TotalNetAmount = Text2(sell(3))},
                    New With {.Type = "N", .Name = "Net", .TotalAmount = Text2(sell(0) - buy(0)), .TotalCommission = Text2(buy(1) + sell(1)), .TotalVat = Text2(buy(2) + sell(2)), .TotalNetAmount = Text2(sell(3) - buy(3))}}
                Return Answer(New With {.CustomerConfirmSummary = deals, .TotalSummary = summary})
        End Select
        Return Result(-1, "WebMethod " & method & " is not supported")
    End Function

    Private Function OrderItem(ByVal o As Order) As Object
        Return New With {.Key = o.Number, .OrderNumber = o.Number, .Side = o.Side, .Stock = o.Stock, .Volume = o.Volume.ToString(), .MatchedVolume = o.MatchedVolume.ToString(),
            .PublishVolume = o.Volume.ToString(), .Price = o.Price, .OrderTime = o.OrderTime, .TrusteeId = o.TrusteeId, .Quote = "", .SendDate = o.SendDate, .Status = o.Status, .IsAfterClose = False}
    End Function

    Private Function IsLimitPrice(ByVal price As String) As Boolean
        Dim value As Decimal
        Return Decimal.TryParse(price, NumberStyles.Number, CultureInfo.InvariantCulture, value) AndAlso value > 0
    End Function

    ' Holdings from the account's matched orders, at average cost: a sale realizes its price less the average.
    Private Function Positions(ByVal account As String) As List(Of Position)
        Dim result As New Dictionary(Of String, Position)
        For Each o As Order In Orders.Where(Function(x) x.Account = account AndAlso x.MatchedVolume > 0)
            Dim p As Position = Nothing
            If Not result.TryGetValue(o.Stock, p) Then
                p = New Position With {.Stock = o.Stock}
                result.Add(o.Stock, p)
            End If
            Dim price As Decimal = Decimal.Parse(o.Price, CultureInfo.InvariantCulture)
            If o.Side = "B" Then
                p.Cost += o.MatchedVolume * price
                p.OnHand += o.MatchedVolume
            Else
                Dim average As Decimal = If(p.OnHand = 0, 0, p.Cost / p.OnHand)
                p.Realized += o.MatchedVolume * (price - average)
                p.Cost -= o.MatchedVolume * average
                p.OnHand -= o.MatchedVolume
            End If
        Next
        Return result.Values.ToList()
    End Function

    ' The stand-in's market: the price of the last order matched in the stock, in any account.
    Private Function LastPrice(ByVal stock As String) As Decimal
        Return Decimal.Parse(Orders.Last(Function(o) o.Stock = stock AndAlso o.MatchedVolume > 0).Price, CultureInfo.InvariantCulture)
    End Function

    ' The credit line less what the account's matched buys paid, plus what its matched sales received.
    Private Function BuyLimit(ByVal account As String) As Decimal
        Return CreditLine - Orders.Where(Function(o) o.Account = account AndAlso o.MatchedVolume > 0).Sum(Function(o) If(o.Side = "B", 1, -1) * o.MatchedVolume * Decimal.Parse(o.Price, CultureInfo.InvariantCulture))
    End Function

    Private Function Text2(ByVal value As Decimal) As String
        Return value.ToString("0.00", CultureInfo.InvariantCulture)
    End Function

    Private Function RandomText(ByVal chars As String, ByVal length As Integer) As String
        Return New String(Enumerable.Range(0, length).Select(Function(i) chars(Rand.Next(chars.Length))).ToArray())
    End Function

    Private Function Result(ByVal code As Integer, ByVal message As String) As Object
        Return New With {.Results = New With {.Code = code, .Message = message}, .DataResponse = ""}
    End Function

    Private Function Answer(ByVal item As Object) As Object
        Return New With {.Results = New With {.Code = 0, .Message = "Success"}, .DataResponse = Encrypt(JsonConvert.SerializeObject(item))}
    End Function

    Private Function NewAes() As RijndaelManaged
        Return New RijndaelManaged With {.Key = Encoding.UTF8.GetBytes(AesKey), .IV = Encoding.UTF8.GetBytes(AesIV), .Mode = CipherMode.CBC, .Padding = PaddingMode.PKCS7}
    End Function

    Private Function Encrypt(ByVal text As String) As String
        Dim plain() As Byte = Encoding.UTF8.GetBytes(text)
        Using aes As RijndaelManaged = NewAes()
            Return BitConverter.ToString(aes.CreateEncryptor().TransformFinalBlock(plain, 0, plain.Length)).Replace("-", "")
        End Using
    End Function

    Private Function Decrypt(ByVal hex As String) As String
        If hex = "" Then Return ""
        Dim cipher(hex.Length \ 2 - 1) As Byte
        For i As Integer = 0 To cipher.Length - 1
            cipher(i) = Convert.ToByte(hex.Substring(i * 2, 2), 16)
        Next
        Using aes As RijndaelManaged = NewAes()
            Return Encoding.UTF8.GetString(aes.CreateDecryptor().TransformFinalBlock(cipher, 0, cipher.Length))
        End Using
    End Function

End Module
