' Plain data holders for a market-data listing: a root object pairs one symbol tree with a list of
' market status entries, and each symbol item can nest child items and carry default-symbol quote
' rows. String fields start empty and list fields start as Nothing, so readers must null-check
' lists. The only behaviour is the shallow clone on the symbol item.
Imports Microsoft.VisualBasic
Imports System.Data.SqlClient
Imports Newtonsoft.Json

Public Class Data_TFEXList

    Public Class GetMarketDataTfexListData
        ''' <summary>
        ''' Holds a single root item, not a list, despite the plural name; the children live in that
        ''' item's own symbols list.
        ''' </summary>
        Public symbols As GetMarketDataTfexListSymbolItem = Nothing
        Public market_status As List(Of GetMarketDataTfexListMarketStatus) = Nothing
    End Class

    Public Class GetMarketDataTfexListMarketStatus
        Public status_code As String = ""
        Public status_description As String = ""
    End Class

    Public Class GetMarketDataTfexListDefaultSymbol
        Public symbol As String = ""
        Public prior_settle As Double = 0
        Public settle As Double = 0
        Public acc_vol As Decimal = 0
        Public last As Double = 0
        Public chg As Decimal = 0
        Public pchg As Decimal = 0
        Public ceiling As Double = 0
        Public floor As Double = 0
    End Class

    Public Class GetMarketDataTfexListSymbolItem
        Public symbol As String = ""
        Public title As String = ""
        Public instrument_class_id As String = ""
        ''' <summary>
        ''' Makes the item a recursive tree; Nothing means no children, which is distinct from an
        ''' empty list.
        ''' </summary>
        Public symbols As List(Of GetMarketDataTfexListSymbolItem) = Nothing
        Public is_special As Boolean = False
        Public ref_status_code As String = ""
        Public status_code As String = ""
        Public status_description As String = ""
        Public default_symbols As List(Of GetMarketDataTfexListDefaultSymbol) = Nothing

        ''' <summary>
        ''' vol, prev_openint and deals sit in private backing fields behind plain pass-through
        ''' properties.
        ''' </summary>
        Dim _vol As Decimal = 0
        Public Property vol() As Decimal
            Get
                Return _vol
            End Get
            Set(ByVal value As Decimal)
                _vol = value
            End Set
        End Property

        Dim _prev_openint As Decimal = 0
        Public Property prev_openint() As Decimal
            Get
                Return _prev_openint
            End Get
            Set(ByVal value As Decimal)
                _prev_openint = value
            End Set
        End Property

        Dim _deals As Decimal = 0
        Public Property deals() As Decimal
            Get
                Return _deals
            End Get
            Set(ByVal value As Decimal)
                _deals = value
            End Set
        End Property

        ''' <summary>
        ''' Returns a shallow copy: scalar values are copied, but the child lists are new lists
        ''' holding the same element objects, so editing a child through the copy also changes the
        ''' original.
        ''' </summary>
        Public Function clone() As GetMarketDataTfexListSymbolItem
            Dim copy As New GetMarketDataTfexListSymbolItem
            With copy
                .deals = deals
                .instrument_class_id = instrument_class_id
                .is_special = is_special
                .prev_openint = prev_openint
                .ref_status_code = ref_status_code
                .status_code = status_code
                .status_description = status_description
                .symbol = symbol
                ' A source list of Nothing leaves the copy's list Nothing. A fresh copy always
                ' starts with Nothing lists, so Clear finds nothing to remove.
                If symbols IsNot Nothing Then
                    If .symbols Is Nothing Then .symbols = New List(Of GetMarketDataTfexListSymbolItem)
                    .symbols.Clear()
                    .symbols.AddRange(symbols.ToArray)
                End If
                .title = title
                .vol = vol
                If default_symbols IsNot Nothing Then
                    If .default_symbols Is Nothing Then .default_symbols = New List(Of GetMarketDataTfexListDefaultSymbol)
                    .default_symbols.Clear()
                    ' For example, two default symbols in the source give a new two-entry list
                    ' that points at those same two objects.
                    .default_symbols.AddRange(default_symbols.ToArray)
                End If
            End With
            Return copy
        End Function

    End Class

End Class
