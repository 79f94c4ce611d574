' Declares, as types nested in RequestCommand, the plain data holders for order cancellation,
' order and customer views, projected profit and loss, confirm summaries, symbol spread prices and
' the two-step OTP login. Most operations have up to three request shapes: a Mobile*Param with
' mostly snake_case fields, an inner *Param with PascalCase fields, and a *BuySellParam that wraps
' that inner object as Data beside a WebMethod string and an AuthenKey. Most responses follow one
' pattern: a *Result with status, msg and a data item, plus start and end timestamps from which a
' duration getter computes milliseconds on read. Most data items pair a BuySellResultMSG with
' their payload objects or lists. Newtonsoft.Json is imported, and its default member names are
' the field names, so renaming a field here changes the JSON member it reads or writes.
Imports Microsoft.VisualBasic
Imports System.Web
Imports System.Security.Cryptography
Imports System.Security.Cryptography.X509Certificates
Imports Newtonsoft.Json
Imports Newtonsoft.Json.JsonConvert
Imports enums
Imports MongoDB.Bson


Namespace solveRen
Partial Public Class RequestCommand

    Partial Public Class CancelOrderParam

        ''' <summary>
        ''' These caller, session and order identifiers are plain strings that default to "" instead
        ''' of Nothing. A request deserialised without one of them therefore keeps an empty value,
        ''' because the initializer runs before any JSON members are applied.
        ''' </summary>
        Public UserId As String = ""
        Public Account As String = ""
        Public Pincode As String = ""
        Public BrokerToken As String = ""
        Public BrokerKey As String = ""

        ''' <summary>
        ''' BrokerSessionId and BrokerToken have the same names as the session values returned in
        ''' VerifyOTPResult_OTPInfo.
        ''' </summary>
        Public BrokerSessionId As String = ""
        Public OrderNumber As String = ""
        Public SendDate As String = ""
        Public OrderTime As String = ""
        ''' <summary>
        ''' IsAfterClose is a Boolean here, in ViewOrderInfoParam and in
        ''' ViewOrderByOrderNoParam_orderObj. In ViewOrderResult_Orders it is a String, so a value
        ''' copied between those types needs converting.
        ''' </summary>
        Public IsAfterClose As Boolean = False
        ''' <summary>
        ''' TerminalId starts as "5". RequestOTPParam, VerifyOTPParam and MobileVerifyOTPParam (as
        ''' terminalid) use the same default, so a caller that never sets it sends that value.
        ''' </summary>
        Public TerminalId As String = "5"
    End Class
    'end param send request buy-sell


    Partial Public Class CancelOrderBuySellParam

        ''' <summary>
        ''' Every *BuySellParam has this envelope: a WebMethod string and an AuthenKey sit beside
        ''' the typed Data object, not inside it.
        ''' </summary>
        Public WebMethod As String = ""
        ''' <summary>
        ''' Data starts as Nothing and must be assigned before anything reads its members.
        ''' </summary>
        Public Data As CancelOrderParam = Nothing
        Public AuthenKey As String = ""

    End Class

    '/response ViewOrderBuySell
    Partial Public Class ViewOrderResult
        ''' <summary>
        ''' status and msg carry the outcome. data stays Nothing until it is assigned, so code that
        ''' reads data.Results or data.Orders has to check it first.
        ''' </summary>
        Public status As Boolean = False
        Public msg As String = ""
        Public data As ViewOrderResultItem = Nothing


        ''' <summary>
        ''' The timestamps are stored as text and are parsed only when duration is read.
        ''' </summary>
        Public start_timestamp As String = ""
        Public end_timestamp As String = ""
        ''' <summary>
        ''' Parses both timestamps with CType under the current culture's date rules and subtracts
        ''' start from end. Implicit conversion then turns the Double TotalMilliseconds into a
        ''' String. For example, "10:00:00.000" and "10:00:01.250" give 1.25 seconds, so the getter
        ''' returns "1250". If end is earlier than start, the result is negative. Both fields
        ''' default to "", which cannot convert to Date, so the getter throws until both are set.
        ''' </summary>
        Public ReadOnly Property duration As String
            Get
                Dim re As String
                Dim dur As New TimeSpan
                ' Newtonsoft.Json serializes public read-only properties by default. Serializing
                ' this object before both timestamps hold parsable text therefore fails inside
                ' this getter.
                dur = CType(end_timestamp, Date) - CType(start_timestamp, Date)
                re = dur.TotalMilliseconds
                Return re
            End Get
        End Property
    End Class
    Partial Public Class ViewOrderResultItem
        ''' <summary>
        ''' Results is the shared BuySellResultMSG block. Orders is Nothing, not an empty list, when
        ''' it was never assigned.
        ''' </summary>
        Public Results As BuySellResultMSG = Nothing
        Public Orders As List(Of ViewOrderResult_Orders) = Nothing
    End Class
    Partial Public Class ViewOrderResult_Orders
        ''' <summary>
        ''' Every order column is text, including volumes and prices, so arithmetic on them needs
        ''' parsing first. An empty string means the value was not set.
        ''' </summary>
        Public Key As String = ""
        Public OrderNumber As String = ""
        Public Side As String = ""
        Public Stock As String = ""
        Public Volume As String = ""
        Public MatchedVolume As String = ""
        Public PublishVolume As String = ""
        Public Price As String = ""
        Public OrderTime As String = ""
        Public TrusteeId As String = ""
        Public Quote As String = ""
        Public SendDate As String = ""
        Public Status As String = ""
        ''' <summary>
        ''' IsAfterClose here is a String, while the matching field in
        ''' ViewOrderByOrderNoResult_Orders is a Boolean.
        ''' </summary>
        Public IsAfterClose As String = ""
    End Class
    Partial Public Class MobileViewOrderParam

        ''' <summary>
        ''' The mobile shape carries authen_key and WebOrderApi inside the same object, whereas the
        ''' BuySellParam envelope keeps AuthenKey outside Data.
        ''' </summary>
        Public broker_id As String = ""
        Public account As String = ""
        Public stock As String = ""
        Public status As String = ""

        Public authen_key As String = ""
        Public WebOrderApi As String = ""

    End Class
    'sub class request param send request ViewOrderBuySell
    Partial Public Class ViewOrderParam

        ''' <summary>
        ''' This is the inner Data for ViewOrderBuySellParam and holds only the account, stock and
        ''' status filters. The broker_id and WebOrderApi of the mobile shape have no counterpart
        ''' here.
        ''' </summary>
        Public Account As String = ""
        Public Stock As String = ""
        Public Status As String = ""
    End Class
    'end param send request buy-sell


    Partial Public Class ViewOrderBuySellParam

        Public WebMethod As String = ""
        Public Data As ViewOrderParam = Nothing
        Public AuthenKey As String = ""

    End Class

    '/response ViewOrderInfoBuySell
    Partial Public Class ViewOrderInfoResult
        ''' <summary>
        ''' Same result layout as ViewOrderResult, except that data holds a single order's detail.
        ''' </summary>
        Public status As Boolean = False
        Public msg As String = ""
        Public data As ViewOrderInfoResultItem = Nothing

        Public start_timestamp As String = ""
        Public end_timestamp As String = ""
        ''' <summary>
        ''' Computes end minus start in milliseconds and returns it as text, exactly like the other
        ''' duration getters. It throws while either timestamp is still "".
        ''' </summary>
        Public ReadOnly Property duration As String
            Get
                Dim re As String
                Dim dur As New TimeSpan
                dur = CType(end_timestamp, Date) - CType(start_timestamp, Date)
                re = dur.TotalMilliseconds
                Return re
            End Get
        End Property
    End Class
    Partial Public Class ViewOrderInfoResultItem
        Public Results As BuySellResultMSG = Nothing
        ''' <summary>
        ''' OrderInfo is a single record, while DealConfirm is a list with one volume, price and
        ''' matched time per entry. Both start as Nothing.
        ''' </summary>
        Public OrderInfo As ViewOrderInfoResult_OrderInfo = Nothing
        Public DealConfirm As List(Of ViewOrderInfoResult_DealConfirm) = Nothing
    End Class
    Partial Public Class ViewOrderInfoResult_DealConfirm
        Public Confirm As String = ""
        Public Volume As String = ""
        Public Price As String = ""
        Public MatchedTime As String = ""
    End Class
    Partial Public Class ViewOrderInfoResult_OrderInfo
        ''' <summary>
        ''' OriginalPrice and AveragePrice sit next to Price, and all three are kept as the received
        ''' text.
        ''' </summary>
        Public OrderNumber As String = ""
        Public Side As String = ""
        Public Stock As String = ""
        Public Volume As String = ""
        Public MatchedVolume As String = ""
        Public PublishVolume As String = ""
        Public Price As String = ""
        Public OriginalPrice As String = ""
        Public AveragePrice As String = ""
        Public OrderTime As String = ""
        Public TrusteeId As String = ""
        Public Quote As String = ""
        Public QuoteTime As String = ""
        Public Condition As String = ""
        Public Status As String = ""
        Public Type As String = ""
        Public Terminal As String = ""
        Public Account As String = ""
        Public EntryId As String = ""
        Public CancelEntry As String = ""
        Public CancelTime As String = ""
        Public RejectMessage As String = ""
        Public ExpireDate As String = ""
    End Class
    Partial Public Class MobileViewOrderInfoParam

        Public broker_id As String = ""
        Public order_number As String = ""
        Public senddate As String = ""
        ''' <summary>
        ''' after_close, order_number and senddate match, by meaning of name, the IsAfterClose,
        ''' OrderNumber and SendDate fields of ViewOrderInfoParam. Only after_close is typed as a
        ''' Boolean.
        ''' </summary>
        Public after_close As Boolean = False
        Public authen_key As String = ""
        Public WebOrderApi As String = ""

    End Class
    'sub class request param send request ViewOrderInfoBuySell
    Partial Public Class ViewOrderInfoParam

        Public OrderNumber As String = ""
        Public SendDate As String = ""
        Public IsAfterClose As Boolean = False
    End Class
    'end param send request buy-sell


    Partial Public Class ViewOrderInfoBuySellParam

        Public WebMethod As String = ""
        Public Data As ViewOrderInfoParam = Nothing
        Public AuthenKey As String = ""

    End Class

    '/response ViewCustomerInfoBuySell
    Partial Public Class ViewCustomerInfoResult
        ''' <summary>
        ''' Customer info result. Besides the usual members it carries the inport list declared
        ''' below.
        ''' </summary>
        Public status As Boolean = False
        Public msg As String = ""
        Public data As ViewCustomerInfoResultItem = Nothing
        Public start_timestamp As String = ""
        Public end_timestamp As String = ""
        ''' <summary>
        ''' Parses the two timestamps and returns their difference in milliseconds as a string.
        ''' Reading it with an empty timestamp throws.
        ''' </summary>
        Public ReadOnly Property duration As String
            Get
                Dim re As String
                Dim dur As New TimeSpan
                dur = CType(end_timestamp, Date) - CType(start_timestamp, Date)
                re = dur.TotalMilliseconds
                Return re
            End Get
        End Property

        ''' <summary>
        ''' inport appears only on this result type. Each entry pairs a symbol with an Integer field
        ''' also named inport, and the list is Nothing until assigned.
        ''' </summary>
        Public inport As List(Of inport_data) = Nothing


    End Class
    Partial Public Class ViewCustomerInfoResultItem
        Public Results As BuySellResultMSG = Nothing
        Public CustomerInfo As ViewCustomerInfoResult_CustomerInfo = Nothing
    End Class
    Partial Public Class ViewCustomerInfoResult_CustomerInfo
        ''' <summary>
        ''' IsAccCreditBalance is the only Boolean field in this class. The rest are text, grouped
        ''' by the _Cash and _Credit suffixes on the later fields.
        ''' </summary>
        Public CustomerName As String = ""
        Public IsAccCreditBalance As Boolean = False
        Public DisplayAccountType As String = ""
        Public TraderId As String = ""
        Public TraderName As String = ""
        Public CustomerType As String = ""
        Public CreditType As String = ""
        ''' <summary>
        ''' CanOverCredit is stored as a String, not a Boolean, so tests on it must compare text.
        ''' </summary>
        Public CanOverCredit As String = ""
        Public CreditLine As String = ""

        Public Equity As String = ""
        Public BuyLimit_Cash As String = ""
        Public HighLimit_Cash As String = ""


        Public ExcessEquity_Credit As String = ""
        Public PP_Credit As String = ""
        Public MMPct_Credit As String = ""
        Public CashBalance_Credit As String = ""
        Public MarginRequired_Credit As String = ""
        Public Liabilities_Credit As String = ""
    End Class
    Partial Public Class inport_data
        Public symbol As String = ""
        ''' <summary>
        ''' inport defaults to 0, so an entry deserialised without this member reads as zero.
        ''' </summary>
        Public inport As Integer = 0

    End Class
    Partial Public Class MobileViewCustomerInfoParam

        Public broker_id As String = ""
        Public account As String = ""
        Public authen_key As String = ""
        Public WebOrderApi As String = ""
        ''' <summary>
        ''' stock exists in the mobile shape, but ViewCustomerInfoParam carries only Account.
        ''' </summary>
        Public stock As String = ""
    End Class
    'sub class request param send request ViewCustomerInfoBuySell
    Partial Public Class ViewCustomerInfoParam

        ''' <summary>
        ''' Only the account goes inside Data for a customer info request.
        ''' </summary>
        Public Account As String = ""
    End Class
    'end param send request buy-sell


    Partial Public Class ViewCustomerInfoBuySellParam

        Public WebMethod As String = ""
        Public Data As ViewCustomerInfoParam = Nothing
        Public AuthenKey As String = ""

    End Class

    '/response ViewCustomerProjectedProfitLossBuySell
    Partial Public Class ViewCustomerProjectedProfitLossResult
        Public status As Boolean = False
        Public msg As String = ""
        Public data As ViewCustomerProjectedProfitLossResultItem = Nothing

        Public start_timestamp As String = ""
        Public end_timestamp As String = ""
        ''' <summary>
        ''' Same millisecond duration as the other results: end minus start, returned as a string,
        ''' and throwing on "".
        ''' </summary>
        Public ReadOnly Property duration As String
            Get
                Dim re As String
                Dim dur As New TimeSpan
                dur = CType(end_timestamp, Date) - CType(start_timestamp, Date)
                re = dur.TotalMilliseconds
                Return re
            End Get
        End Property
    End Class
    Partial Public Class ViewCustomerProjectedProfitLossResultItem
        Public Results As BuySellResultMSG = Nothing
        ''' <summary>
        ''' CustomerProjected holds the per-stock rows and TotalProjected holds the aggregate.
        ''' PieChart and BarChart both use the InfoChart symbol-value type. Every one of these
        ''' starts as Nothing.
        ''' </summary>
        Public CustomerProjected As List(Of ViewCustomerProjectedProfitLoss_CustomerProjected) = Nothing

        Public TotalProjected As ViewCustomerProjectedProfitLoss_TotalProjected = Nothing
        Public PieChart As List(Of InfoChart) = Nothing
        Public BarChart As List(Of InfoChart) = Nothing
    End Class
    Partial Public Class InfoChart
        Public symbol As String = ""
        ''' <summary>
        ''' value is a Double that defaults to 0, unlike the string amounts in the projected rows,
        ''' so chart entries can be used as numbers directly.
        ''' </summary>
        Public value As Double = 0
    End Class

    Partial Public Class ViewCustomerProjectedProfitLoss_CustomerProjected
        ''' <summary>
        ''' All projected position figures, including the percentage columns, are kept as text.
        ''' </summary>
        Public Stock As String = ""
        Public OnHand As String = ""
        Public PositionType As String = ""
        Public TrusteeId As String = ""
        Public Average As String = ""
        Public LastPrice As String = ""
        Public Sellable As String = ""
        Public Cost As String = ""
        Public CurrentValue As String = ""
        Public CurrentValuePct As String = ""
        Public Realized As String = ""
        Public Unrealized As String = ""
        Public UnrealizedPct As String = ""
        Public NetSettlementVal As String = ""
    End Class
    Partial Public Class ViewCustomerProjectedProfitLoss_TotalProjected
        ''' <summary>
        ''' Totals are text like the rows they summarise. Nothing here recomputes them from
        ''' CustomerProjected.
        ''' </summary>
        Public TotalCost As String = ""
        Public TotalCurrentValue As String = ""
        Public TotalRealized As String = ""
        Public TotalUnrealized As String = ""
        Public TotalUnrealizedPct As String = ""

    End Class
    Partial Public Class MobileViewCustomerProjectedProfitLossParam

        Public broker_id As String = ""
        Public account As String = ""
        Public authen_key As String = ""
        Public WebOrderApi As String = ""

    End Class
    'sub class request param send request ViewCustomerProjectedProfitLossBuySell
    Partial Public Class ViewCustomerProjectedProfitLossParam

        Public Account As String = ""
    End Class
    'end param send request buy-sell


    Partial Public Class ViewCustomerProjectedProfitLossBuySellParam

        Public WebMethod As String = ""
        Public Data As ViewCustomerProjectedProfitLossParam = Nothing
        Public AuthenKey As String = ""

    End Class

    '/response ReportConfirmSummaryBuySell
    Partial Public Class ReportConfirmSummaryResult
        ''' <summary>
        ''' The report result wraps the ViewCustomerConfirmSummaryResultItem type, so the report and
        ''' view names share one data type.
        ''' </summary>
        Public status As Boolean = False
        Public msg As String = ""
        Public data As ViewCustomerConfirmSummaryResultItem = Nothing

        Public start_timestamp As String = ""
        Public end_timestamp As String = ""
        ''' <summary>
        ''' Duration in milliseconds from the two stored timestamps, returned as a string. It fails
        ''' if either timestamp is unset.
        ''' </summary>
        Public ReadOnly Property duration As String
            Get
                Dim re As String
                Dim dur As New TimeSpan
                dur = CType(end_timestamp, Date) - CType(start_timestamp, Date)
                re = dur.TotalMilliseconds
                Return re
            End Get
        End Property
    End Class

    Partial Public Class ViewCustomerConfirmSummaryResultItem
        Public Results As BuySellResultMSG = Nothing
        Public CustomerConfirmSummary As List(Of ViewCustomerConfirmSummaryResult_CustomerConfirmSummary) = Nothing
        ''' <summary>
        ''' TotalSummary is a list with one entry per Type and Name pair, while NetPaid_Recieved is
        ''' a single string for the whole summary.
        ''' </summary>
        Public TotalSummary As List(Of ViewCustomerConfirmSummaryResult_TotalSummary) = Nothing
        ''' <summary>
        ''' NetPaid_Recieved keeps this spelling, and it is also the JSON member name, so correcting
        ''' it would stop matching payloads that use it.
        ''' </summary>
        Public NetPaid_Recieved As String = ""
    End Class
    Partial Public Class ViewCustomerConfirmSummaryResult_CustomerConfirmSummary
        Public Type As String = ""
        Public Stock As String = ""
        Public Side As String = ""
        Public TrusteeId As String = ""
        Public Volume As String = ""
        Public Price As String = ""
        Public Amount As String = ""
        Public Commission As String = ""
        Public Vat As String = ""
        Public NetAmount As String = ""
    End Class
    Partial Public Class ViewCustomerConfirmSummaryResult_TotalSummary
        Public Type As String = ""
        Public Name As String = ""
        Public TotalAmount As String = ""
        Public TotalCommission As String = ""
        Public TotalVat As String = ""
        Public TotalNetAmount As String = ""

    End Class
    Partial Public Class MobileViewCustomerConfirmSummaryParam

        Public broker_id As String = ""
        Public account As String = ""
        Public authen_key As String = ""
        Public WebOrderApi As String = ""

    End Class
    'sub class request param send request ReportConfirmSummaryBuySell
    Partial Public Class ViewCustomerConfirmSummaryParam

        Public Account As String = ""
    End Class
    'end param send request buy-sell


    Partial Public Class ViewCustomerConfirmSummaryBuySellParam

        Public WebMethod As String = ""
        Public Data As ViewCustomerConfirmSummaryParam = Nothing
        Public AuthenKey As String = ""

    End Class


    ''' <summary>
    ''' Declared Private, so only code inside RequestCommand can use it. Unlike the other results,
    ''' data is created up front and is never Nothing after construction unless it is replaced.
    ''' </summary>
    Private Class SymbolSpreadPriceResult
        Public status As Boolean = False
        Public msg As String = ""
        Public data As New SymbolSpreadPriceResultItem
        Public start_timestamp As String = ""
        Public end_timestamp As String = ""
        ''' <summary>
        ''' Same timestamp-based duration as the public results, with the same failure on empty
        ''' timestamps.
        ''' </summary>
        Public ReadOnly Property duration As String
            Get
                Dim re As String
                Dim dur As New TimeSpan
                dur = CType(end_timestamp, Date) - CType(start_timestamp, Date)
                re = dur.TotalMilliseconds
                Return re
            End Get
        End Property

    End Class
    ''' <summary>
    ''' The price fields default to "0.00" rather than "", so an unfilled item still reads as zero
    ''' prices. current starts as Nothing, while range starts as an empty list that callers can add
    ''' to directly.
    ''' </summary>
    Private Class SymbolSpreadPriceResultItem
        Public symbol As String = ""
        Public secnum As String = ""
        Public fullname As String = ""
        Public ceiling As String = "0.00"
        Public floor As String = "0.00"
        Public last As String = "0.00"
        Public ipo As String = "0.00"
        Public prev As String = "0.00"
        Public chg As String = "0.00"
        Public pchg As String = "0.00"
        Public current As SymbolSpreadPriceResultPriceItem = Nothing
        Public range As New List(Of SymbolSpreadPriceResultPriceItem)

    End Class
    ''' <summary>
    ''' One entry of range or the current entry. min, max and spread are text, and active defaults
    ''' to False.
    ''' </summary>
    Private Class SymbolSpreadPriceResultPriceItem
        Public min As String = ""
        Public max As String = ""
        Public spread As String = ""
        Public active As Boolean = False
    End Class
    ''' <summary>
    ''' Request shape for the spread lookup. It has no envelope and no AuthenKey, unlike the order
    ''' requests.
    ''' </summary>
    Private Class SymbolSpreadPriceParam
        Public user_id As String = ""
        Public symbol As String = ""
    End Class

    '/response RequestOTPBuySell
    Partial Public Class RequestOTPResult
        Public status As Boolean = False
        Public msg As String = ""
        ''' <summary>
        ''' data stays Nothing until a response fills it, as in the other OTP and order results.
        ''' </summary>
        Public data As RequestOTPResultItem = Nothing

        Public start_timestamp As String = ""
        Public end_timestamp As String = ""
        ''' <summary>
        ''' Returns end minus start in milliseconds as text and throws while either timestamp is
        ''' empty.
        ''' </summary>
        Public ReadOnly Property duration As String
            Get
                Dim re As String
                Dim dur As New TimeSpan
                dur = CType(end_timestamp, Date) - CType(start_timestamp, Date)
                re = dur.TotalMilliseconds
                Return re
            End Get
        End Property
    End Class
    Partial Public Class RequestOTPResultItem
        Public Results As BuySellResultMSG = Nothing
        Public OTPInfo As RequestOTPResult_OTPInfo = Nothing
    End Class
    Partial Public Class RequestOTPResult_OTPInfo
        ''' <summary>
        ''' RefOTP, RequestId and BrokerToken2FA come back here. The same names appear in
        ''' VerifyOTPParam, and as ref_otp, request_id and broker_token_2fa in MobileVerifyOTPParam.
        ''' </summary>
        Public RefOTP As String = ""
        Public RequestId As String = ""
        Public BrokerToken2FA As String = ""

    End Class
    Partial Public Class MobileRequestOTPParam

        ''' <summary>
        ''' The mobile OTP request carries credentials, device details and authen_key in one flat
        ''' object.
        ''' </summary>
        Public user_id As String = ""
        Public password As String = ""
        Public phonenumber As String = ""
        Public broker_id As String = ""
        Public broker_token_2fa As String = ""
        Public broker_key As String = ""
        Public local_iP As String = ""
        Public device_id As String = ""
        Public device_model As String = ""
        Public device_name As String = ""
        Public authen_key As String = ""
        Public client_version As String = ""
    End Class
    'sub class request param send request RequestOTPBuySell
    Partial Public Class RequestOTPParam
        Public UserId As String = ""
        Public Password As String = ""
        Public PhoneNo As String = ""
        Public BrokerToken2FA As String = ""
        Public BrokerKey As String = ""

        ''' <summary>
        ''' TerminalId defaults to "5", and DeviceInfo is Nothing until a BuySellParamDeviceInfo is
        ''' assigned.
        ''' </summary>
        Public TerminalId As String = "5"
        Public DeviceInfo As BuySellParamDeviceInfo = Nothing
    End Class
    'end param send request buy-sell


    Partial Public Class RequestOTPBuySellParam

        Public WebMethod As String = ""
        Public Data As RequestOTPParam = Nothing
        Public AuthenKey As String = ""

    End Class

    '/response VerifyOTPBuySell
    Partial Public Class VerifyOTPResult
        Public status As Boolean = False
        Public msg As String = ""
        Public data As VerifyOTPResultItem = Nothing
        ''' <summary>
        ''' savenoti and noti_msg appear only on this result type, next to the usual status and msg.
        ''' </summary>
        Public savenoti As Boolean = False
        Public noti_msg As String = ""
        Public start_timestamp As String = ""
        Public end_timestamp As String = ""
        ''' <summary>
        ''' Same duration computation as the other results, and it fails in the same way on unset
        ''' timestamps.
        ''' </summary>
        Public ReadOnly Property duration As String
            Get
                Dim re As String
                Dim dur As New TimeSpan
                dur = CType(end_timestamp, Date) - CType(start_timestamp, Date)
                re = dur.TotalMilliseconds
                Return re
            End Get
        End Property
    End Class
    Partial Public Class VerifyOTPResultItem
        Public Results As BuySellResultMSG = Nothing
        Public AuthenInfo As VerifyOTPResult_OTPInfo = Nothing
    End Class
    Partial Public Class VerifyOTPResult_OTPInfo
        ''' <summary>
        ''' Account is a list of accountInfoObj entries. The session id, broker token and authen key
        ''' come back as plain strings.
        ''' </summary>
        Public Account As List(Of accountInfoObj) = Nothing
        Public BrokerSessionId As String = ""
        Public BrokerToken As String = ""
        Public AuthenKey As String = ""

    End Class
    Partial Public Class MobileVerifyOTPParam

        Public user_id As String = ""
        Public password As String = ""
        Public phonenumber As String = ""
        Public broker_id As String = ""
        Public broker_token_2fa As String = ""
        Public broker_key As String = ""
        Public request_id As String = ""
        Public ref_otp As String = ""
        Public otp As String = ""

        Public local_iP As String = ""
        Public device_id As String = ""
        Public device_model As String = ""
        Public device_name As String = ""
        Public authen_key As String = ""
        Public user_tordano As String = ""
        Public noti_type As String = ""
        ''' <summary>
        ''' app_regis and terminalid start with fixed values, so a request built or deserialised
        ''' without them still carries those defaults.
        ''' </summary>
        Public app_regis As String = "norlania"
        Public terminalid As String = "5"
        Public account As String = ""
        Public noti_token As String = ""
        Public client_version As String = ""
    End Class
    'sub class request param send request VerifyOTPBuySell
    Partial Public Class VerifyOTPParam
        Public UserId As String = ""
        Public Password As String = ""
        Public PhoneNo As String = ""
        Public BrokerToken2FA As String = ""
        Public BrokerKey As String = ""
        Public RefOTP As String = ""
        Public OTP As String = ""

        ''' <summary>
        ''' Besides the RequestOTPParam fields, this adds RefOTP, OTP and RequestId, which are given
        ''' at the end.
        ''' </summary>
        Public TerminalId As String = "5"
        Public DeviceInfo As BuySellParamDeviceInfo = Nothing
        Public RequestId As String = ""
    End Class
    'end param send request buy-sell


    Partial Public Class VerifyOTPBuySellParam

        Public WebMethod As String = ""
        Public Data As VerifyOTPParam = Nothing
        Public AuthenKey As String = ""

    End Class

    '/response ViewCustomerCreditByStockBuySell
    Partial Public Class ViewCustomerCreditByStockResult
        Public status As Boolean = False
        Public msg As String = ""
        Public data As ViewCustomerCreditByStockResultItem = Nothing
        Public start_timestamp As String = ""
        Public end_timestamp As String = ""
        ''' <summary>
        ''' Reads end minus start as milliseconds in text form and throws if a timestamp is still
        ''' "".
        ''' </summary>
        Public ReadOnly Property duration As String
            Get
                Dim re As String
                Dim dur As New TimeSpan
                dur = CType(end_timestamp, Date) - CType(start_timestamp, Date)
                re = dur.TotalMilliseconds
                Return re
            End Get
        End Property
    End Class
    Partial Public Class ViewCustomerCreditByStockResultItem
        Public Results As BuySellResultMSG = Nothing
        Public CustomerCredit As ViewCustomerCreditByStock_CustomerCredit = Nothing
        ''' <summary>
        ''' CustomerCredit is one object and StockPosition is a list. Both start as Nothing.
        ''' </summary>
        Public StockPosition As List(Of ViewCustomerCreditByStock_StockPosition) = Nothing
    End Class
    Partial Public Class ViewCustomerCreditByStock_CustomerCredit
        Public CreditType As String = ""
        Public BuyCreditLimit As String = ""
    End Class
    Partial Public Class ViewCustomerCreditByStock_StockPosition
        Public StockSymbol As String = ""
        ''' <summary>
        ''' IsNVDR is the only Boolean in a position row. OnHand and PositionType are text.
        ''' </summary>
        Public IsNVDR As Boolean = False
        Public PositionType As String = ""
        Public OnHand As String = ""
    End Class
    ''' <summary>
    ''' Declared Private, unlike the other Mobile*Param types, so it can be used only from inside
    ''' RequestCommand.
    ''' </summary>
    Private Class MobileViewCustomerCreditByStockParam

        Public broker_id As String = ""
        Public account As String = ""
        Public stock As String = ""
        Public authen_key As String = ""
        Public WebOrderApi As String = ""

    End Class
    'sub class request param send request ViewCustomerCreditByStockBuySell
    Partial Public Class ViewCustomerCreditByStockParam

        Public Account As String = ""
        Public Stock As String = ""
    End Class
    'end param send request buy-sell


    Partial Public Class ViewCustomerCreditByStockBuySellParam

        Public WebMethod As String = ""
        Public Data As ViewCustomerCreditByStockParam = Nothing
        Public AuthenKey As String = ""
        ''' <summary>
        ''' Only this envelope also carries WebOrderApi beside WebMethod, Data and AuthenKey.
        ''' </summary>
        Public WebOrderApi As String = ""


    End Class
    '/response ViewOrderByOrderNoBuySell
    Partial Public Class ViewOrderByOrderNoResult
        Public status As Boolean = False
        Public msg As String = ""
        Public data As ViewOrderByOrderNoResultItem = Nothing

        Public start_timestamp As String = ""
        Public end_timestamp As String = ""
        ''' <summary>
        ''' Millisecond duration from the stored timestamps, returned as a string. It throws on
        ''' empty input.
        ''' </summary>
        Public ReadOnly Property duration As String
            Get
                Dim re As String
                Dim dur As New TimeSpan
                dur = CType(end_timestamp, Date) - CType(start_timestamp, Date)
                re = dur.TotalMilliseconds
                Return re
            End Get
        End Property
    End Class
    Partial Public Class ViewOrderByOrderNoResultItem
        Public Results As BuySellResultMSG = Nothing
        Public Orders As List(Of ViewOrderByOrderNoResult_Orders) = Nothing
        ''' <summary>
        ''' FailsOrder holds message entries next to Orders, so one response can carry both lists.
        ''' Either may be Nothing.
        ''' </summary>
        Public FailsOrder As List(Of ViewOrderByOrderNoResult_FailsOrder) = Nothing
    End Class
    Partial Public Class ViewOrderByOrderNoResult_Orders
        Public Key As String = ""
        Public OrderNumber As String = ""
        Public Side As String = ""
        Public Stock As String = ""
        Public Volume As String = ""
        Public MatchedVolume As String = ""
        Public PublishVolume As String = ""
        Public Price As String = ""
        Public OrderTime As String = ""
        Public TrusteeId As String = ""
        Public Quote As String = ""
        Public SendDate As String = ""
        Public Status As String = ""
        ''' <summary>
        ''' IsAfterClose is a Boolean in these rows but a String in ViewOrderResult_Orders.
        ''' </summary>
        Public IsAfterClose As Boolean = False

    End Class
    Partial Public Class ViewOrderByOrderNoResult_FailsOrder
        Public Message As String = ""
    End Class
    Partial Public Class MobileViewOrderByOrderNoParam

        Public broker_id As String = ""
        Public account As String = ""
        ''' <summary>
        ''' orderlist here and OrderList in ViewOrderByOrderNoParam share the
        ''' ViewOrderByOrderNoParam_orderObj element type, so entries can be moved between them
        ''' without conversion.
        ''' </summary>
        Public orderlist As List(Of ViewOrderByOrderNoParam_orderObj) = Nothing

        Public authen_key As String = ""
        Public WebOrderApi As String = ""

    End Class
    'sub class request param send request ViewOrderByOrderNoBuySell
    Partial Public Class ViewOrderByOrderNoParam

        Public Account As String = ""
        Public OrderList As List(Of ViewOrderByOrderNoParam_orderObj) = Nothing
    End Class
    Partial Public Class ViewOrderByOrderNoParam_orderObj

        ''' <summary>
        ''' Each entry names one order by number, with its after-close flag and an ActionType string
        ''' that defaults to "".
        ''' </summary>
        Public OrderNumber As String = ""
        Public IsAfterClose As Boolean = False
        Public ActionType As String = ""

    End Class
    'end param send request buy-sell


    Partial Public Class ViewOrderByOrderNoBuySellParam

        Public WebMethod As String = ""
        Public Data As ViewOrderByOrderNoParam = Nothing
        Public AuthenKey As String = ""

    End Class

    Partial Private Class GetDataBuySellResult
        ''' <summary>
        ''' This Private result holds a GetSymbolDataBuySell in data, which starts as Nothing. It
        ''' keeps start and end timestamps but has no duration property.
        ''' </summary>
        Public data As GetSymbolDataBuySell = Nothing
        Public msg As String = ""
        Public status As Boolean = False

        Public start_timestamp As String = ""
        Public end_timestamp As String = ""

    End Class
    'end class

End Class
End Namespace
'end class
