Imports Microsoft.VisualBasic

''' <summary>
''' Only nested data classes are declared here. Each holds public fields with defaults and no
''' behaviour, so a new instance can be used before any value is set.
''' </summary>
Public Class Data_Chart
#Region "Class Get Chart Data Class For"

    Public Class GetChartDataForMarketSetMarketStatus
        Public status_code As String = ""
        Public status_description As String = ""
    End Class

    ''' <summary>
    ''' One point of the close series. The timestamp is kept as a string and is not parsed here.
    ''' </summary>
    Public Class GetChartDataForMarketSetRecordClose
        Public timestamp As String = ""
        ''' <summary>
        ''' The brackets make close an escaped identifier, so the field is still named close.
        ''' </summary>
        Public [close] As Double = 0
    End Class

    ''' <summary>
    ''' One point of the volume series. It uses Decimal for vol, where the close series uses Double.
    ''' </summary>
    Public Class GetChartDataForMarketSetRecordVol
        Public timestamp As String = ""
        Public vol As Decimal = 0
    End Class

    Public Class GetChartDataForMarketSetDataSymbol
        Public symbol As String = ""
        Public prev As Double = 0
        Public title As String = ""
        ''' <summary>
        ''' Both record lists start empty rather than as Nothing, so callers can Add to them at
        ''' once.
        ''' </summary>
        Public close_records As List(Of GetChartDataForMarketSetRecordClose) = New List(Of Data_Chart.GetChartDataForMarketSetRecordClose)
        Public vol_records As List(Of GetChartDataForMarketSetRecordVol) = New List(Of Data_Chart.GetChartDataForMarketSetRecordVol)
        Public high As Double = 0
        Public low As Double = 0
        Public open As Double = 0
        Public last As Double = 0
        Public no_chg_number As Integer = 0
        Public down_number As Integer = 0
        Public up_number As Integer = 0
        Public acc_vol As Decimal = 0
        Public acc_val As Decimal = 0
        Public latest_timestamp As String = ""
        Public chg As Double = 0
        Public pchg As Double = 0

        Public status_code As String = ""
        Public status_description As String = ""

        ''' <summary>
        ''' Close and volume each carry their own period, period name and break timestamps, so the
        ''' two series are described separately.
        ''' </summary>
        Public close_period As Integer = 0
        Public close_period_name As String = ""
        Public vol_period As Integer = 0
        Public vol_period_name As String = ""
        Public start_timestamp As String = ""
        Public end_timestamp As String = ""
        Public secnum As Integer = 0
        Public symbol_type As Integer = 0

        Public close_start_break_timestamp As String = ""
        Public vol_start_break_timestamp As String = ""

        Public close_end_break_timestamp As String = ""
        Public vol_end_break_timestamp As String = ""


    End Class

    ''' <summary>
    ''' Both lists default to Nothing, so code that reads them must assign or check them first.
    ''' </summary>
    Public Class GetChartDataForMarketSetData
        Public market_status As List(Of GetChartDataForMarketSetMarketStatus) = Nothing
        Public symbols As List(Of GetChartDataForMarketSetDataSymbol) = Nothing
    End Class

#End Region

End Class
