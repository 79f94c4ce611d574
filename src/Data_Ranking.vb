Imports Microsoft.VisualBasic

Public Class Data_Ranking

    ''' <summary>
    ''' nvdr_net_buy and nvdr_net_sell each hold a single symbol, while percent_cmpr holds a list.
    ''' All three start as Nothing.
    ''' </summary>
    Public Class GetMarketRankingData
        Public nvdr_net_buy As GetMarketNvdrRankingSymbol = Nothing
        Public nvdr_net_sell As GetMarketNvdrRankingSymbol = Nothing
        Public percent_cmpr As List(Of GetMarketPcmprRankingSymbol) = Nothing

    End Class


    Public Class GetMarketPcmprRankingSymbol
        Public symbol As String = ""
        Public avg_vol5 As Decimal = 0
        Public chg As Double = 0
        Public pchg As Double = 0
        Public ceiling As Double = 0
        Public floor As Double = 0
        Public prev As Double = 0
        Public last As Double = 0
        Public pcmpr As Double = 0
        ''' <summary>
        ''' boardlot starts at 1, while every other numeric field in this class starts at 0.
        ''' </summary>
        Public boardlot As Decimal = 1
    End Class

    ''' <summary>
    ''' This class shares the symbol, price and boardlot fields of GetMarketPcmprRankingSymbol. It
    ''' adds timestamp, acc_val and the ranking type text, and it has no avg_vol5 or pcmpr.
    ''' </summary>
    Public Class GetMarketNvdrRankingSymbol
        Public symbol As String = ""
        Public last As Double = 0
        Public chg As Double = 0
        Public pchg As Double = 0
        Public timestamp As String = ""
        Public ceiling As Double = 0
        Public floor As Double = 0
        Public acc_val As Decimal = 0
        Public nvdr_ranking_type As String = ""
        Public nvdr_ranking_type_desc As String = ""
        Public prev As Double = 0
        Public boardlot As Decimal = 1
    End Class


End Class
