' Holds the request and result shapes for saving push-notification accounts, plus the quote,
' bid/offer, spread and status shapes used for buy/sell data, all nested in the partial
' RequestCommand class. SavePushAccountBuySellParam wraps a SavePushAccountParam with a web method
' name and authentication key. MobileSavePushAccountParam carries similar fields under lower-case
' names. Result types carry status, message, payload and start/end timestamp strings, from which a
' millisecond duration is computed on read. Status-code properties normalize whatever is assigned
' to trimmed upper case.
Imports System.Data.SqlClient
Imports System.Web
Imports System.Web.Services
Imports MySql.Data.MySqlClient
Imports Newtonsoft.Json
Imports OnlineAsset.Libraries.Compression
Imports RestSharp

Namespace solveRen
Partial Public Class RequestCommand   'GetDataBuySell/Result

    Public Class SavePushAccountResult
        Public status As Boolean = False
        Public msg As String = ""
        Public data As SavePushAccountResultItem = Nothing
        ''' <summary>
        ''' Both timestamps must hold date strings that CDate can parse before this is read; with
        ''' the empty defaults CDate throws. For example, a start of 10:00:00.000 and an end of
        ''' 10:00:01.250 give a TotalMilliseconds of 1250, returned as the string "1250".
        ''' </summary>
        Public ReadOnly Property duration As String        'เวลาที่ใช้ในการประมวลผลทั้งหมด 
            Get
                Dim d As TimeSpan = Nothing
                d = CDate(end_timestamp) - CDate(start_timestamp)
                Return d.TotalMilliseconds
            End Get
        End Property
        Public start_timestamp As String = ""
        Public end_timestamp As String = ""

    End Class
    Public Class SavePushAccountResultItem
        Public Results As BuySellResultMSG = Nothing
    End Class
    Public Class MobileSavePushAccountParam
        Public broker_id As String = ""
        Public user_id As String = ""
        Public user_trade As String = ""
        Public terminalid As String = ""
        ''' <summary>
        ''' Unlike the lists in GetSymbolDataBuySell, this starts as Nothing, so code must assign it
        ''' before iterating.
        ''' </summary>
        Public account As List(Of accountInfoObj) = Nothing
        Public appregis As String = ""
        Public cloudregis As String = ""
        Public authen_key As String = ""
        Public noti_token As String = ""
    End Class
    Public Class SavePushAccountParam
        Public UserId As String = ""
        Public DeviceToken As String = ""
        Public TerminalId As String = "5"
        ''' <summary>
        ''' Also starts as Nothing and must be assigned before use.
        ''' </summary>
        Public Account As List(Of accountInfoObj) = Nothing
        Public AppRegis As String = "norlania"
        Public CloudRegis As String = ""
    End Class
    Public Class SavePushAccountBuySellParam
        Public WebMethod As String = ""
        ''' <summary>
        ''' The nested payload starts as Nothing, so the wrapper is incomplete until Data is
        ''' assigned.
        ''' </summary>
        Public Data As SavePushAccountParam = Nothing
        Public AuthenKey As String = ""
    End Class
    Partial Private Class GetDataBuySellResult

        ''' <summary>
        ''' Computed the same way as SavePushAccountResult.duration, from this class's
        ''' start_timestamp and end_timestamp. Both must be parseable date strings when the property
        ''' is read.
        ''' </summary>
        Public ReadOnly Property duration As String        'เวลาที่ใช้ในการประมวลผลทั้งหมด 
            Get
                Dim d As TimeSpan = Nothing
                d = CDate(end_timestamp) - CDate(start_timestamp)
                Return d.TotalMilliseconds
            End Get
        End Property
    End Class
    Private Class GetSymbolDataBuySell
        Public symbol As String = ""
        Public secnum As Integer = 0        'CASHAFTER=35
        Public boardlot As Integer = 0
        Public status_code As String = ""
        Public status_description As String = ""
        Public prev As Decimal = 0
        Public last As Decimal = 0
        Public chg As Decimal = 0
        Public pchg As Decimal = 0
        Public ipo As Decimal = 0
        Public high As Decimal = 0
        Public low As Decimal = 0
        Public avg As Decimal = 0
        Public ceiling As Decimal = 0
        Public floor As Decimal = 0
        Public po As Decimal = 0
        Public bid_offers As GetBidOffDataBuySell = Nothing
        ''' <summary>
        ''' Starts as an empty list rather than Nothing, so items can be added or enumerated without
        ''' a null check.
        ''' </summary>
        Public display_ato_atc As List(Of GetBuySellSymbolDisplayAtoAtcItem) = New List(Of GetBuySellSymbolDisplayAtoAtcItem)
        Public spread_price As List(Of SpreadPrice) = New List(Of SpreadPrice)
    End Class
    Private Class SpreadPrice
        ''' <summary>
        ''' Declared nullable, but each value starts at 0 rather than Nothing.
        ''' </summary>
        Public start_range As Nullable(Of Decimal) = 0
        Public end_range As Nullable(Of Decimal) = 0
        Public spread As Nullable(Of Decimal) = 0
    End Class
    ''' <summary>
    ''' Five depth levels, each with a bid volume, bid price, offer price and offer volume. Level 1
    ''' comes first.
    ''' </summary>
    Private Class GetBidOffDataBuySell
        Public bidvol1 As Decimal = 0
        Public bid1 As Decimal = 0
        Public off1 As Decimal = 0
        Public offvol1 As Decimal = 0
        Public bidvol2 As Decimal = 0
        Public bid2 As Decimal = 0
        Public off2 As Decimal = 0
        Public offvol2 As Decimal = 0
        Public bidvol3 As Decimal = 0
        Public bid3 As Decimal = 0
        Public off3 As Decimal = 0
        Public offvol3 As Decimal = 0
        Public bidvol4 As Decimal = 0
        Public bid4 As Decimal = 0
        Public off4 As Decimal = 0
        Public offvol4 As Decimal = 0
        Public bidvol5 As Decimal = 0
        Public bid5 As Decimal = 0
        Public off5 As Decimal = 0
        Public offvol5 As Decimal = 0
    End Class

    Private Class GetBuySellMarketStatusItem
        ''' <summary>
        ''' The setter turns Nothing into "" and then trims and upper-cases the value, so assigning
        ''' " o " stores "O". The getter never returns Nothing.
        ''' </summary>
        Public Property status_code As String
            Get
                Return _status_code
            End Get
            Set(value As String)
                If value Is Nothing Then
                    value = ""
                End If
                value = value.Trim.ToUpper
                _status_code = value
            End Set
        End Property
        Private _status_code As String = "" 'O
        Public status_description As String = ""
    End Class
    Private Class GetBuySellSymbolDisplayAtoAtcItem
        ''' <summary>
        ''' Uses the same normalization, so assigned codes such as "ato" are stored as "ATO".
        ''' </summary>
        Public Property status_code As String
            Get
                Return _status_code
            End Get
            Set(value As String)
                If value Is Nothing Then
                    value = ""
                End If
                value = value.Trim.ToUpper
                _status_code = value
            End Set
        End Property
        Private _status_code As String = "" 'O ATO ATC O=ปกติ
        Public wording As String = ""
        Public clear_po_pc As Boolean = False
        Public display_bg_color As Boolean = False
    End Class

End Class

End Namespace
