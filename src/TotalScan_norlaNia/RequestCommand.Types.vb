Imports System.ComponentModel
Imports System.Reflection
Imports Newtonsoft.Json

Namespace TotalScan_norlaNia

    Partial Public Class RequestCommand

        ''' <summary>
        ''' Envelope for the menu response. data holds the scan list, while msg, status and the two
        ''' timestamps describe the call. status starts False and data stays Nothing until the
        ''' caller assigns them.
        ''' </summary>
        Private Class NewTotalScanMenuResult
            Public data As newtotalscan_list
            Public msg As String = ""
            Public status As Boolean = False
            Public start_timestamp As String = ""
            Public end_timestamp As String = ""

            ''' <summary>
            ''' Reads both timestamps through CDate, so both must hold date or time text the current
            ''' culture can parse; the empty defaults fail the conversion. For start "10:00:00.000"
            ''' and end "10:00:01.250" the TimeSpan is 1.25 seconds and the result is "1250". An end
            ''' earlier than the start gives a negative number.
            ''' </summary>
            Public ReadOnly Property duration As String
                Get
                    Dim elapsed As New TimeSpan
                    elapsed = CDate(end_timestamp) - CDate(start_timestamp)
                    Return CStr(elapsed.TotalMilliseconds)
                End Get
            End Property
        End Class

        ''' <summary>
        ''' scan_lists is not created here, so it stays Nothing until a list is assigned.
        ''' </summary>
        Public Class newtotalscan_list
            Public scan_lists As List(Of newtotalscan_menu)
        End Class

        ''' <summary>
        ''' One menu entry per scan criterion. Only scan_id and icon_url are stored; the labels,
        ''' descriptions and colour are computed on each read from scan_id. Changing scan_id
        ''' therefore changes every derived property at once, and Json.NET writes these read-only
        ''' properties alongside the two fields.
        ''' </summary>
        Public Class newtotalscan_menu
            Public scan_id As criteria = criteria.unknown
            Public icon_url As String = ""

            ''' <summary>
            ''' The English label comes from the Description attribute on the criteria member, so
            ''' top_dca_take_profit gives "Top DCA Take Profit". criteria.unknown has no attribute
            ''' and falls back to its member name, "unknown".
            ''' </summary>
            Public ReadOnly Property scan_name_en As String
                Get
                    Return EnumToName(scan_id)
                End Get
            End Property

            ''' <summary>
            ''' The Thai label comes from the Select in GetCriteriaNameTH; unknown and any value
            ''' without a Case give "".
            ''' </summary>
            Public ReadOnly Property scan_name_th As String
                Get
                    Return GetCriteriaNameTH(scan_id)
                End Get
            End Property

            ''' <summary>
            ''' The short Thai text comes from GetCriteriaShortDescription, with the same "" result
            ''' for unknown.
            ''' </summary>
            Public ReadOnly Property short_descriptions As String
                Get
                    Return GetCriteriaShortDescription(scan_id)
                End Get
            End Property

            ''' <summary>
            ''' Hex colour text for the title. Each of the nine named criteria has its own code, and
            ''' unknown or any unlisted value falls through the Select and returns "".
            ''' </summary>
            Public ReadOnly Property title_fore_color As String
                Get
                    Dim color As String = ""
                    Select Case scan_id
                        Case criteria.top_dca_dollar_cost_average
                            color = "#016DE2"
                        Case criteria.safest_dividend_stock
                            color = "#5DCD41"
                        Case criteria.high_risk_high_return
                            color = "#EE2052"
                        Case criteria.top_turnaround_stock
                            color = "#CB6820"
                        Case criteria.top_nvdr_trading_by_stock
                            color = "#DE5496"
                        Case criteria.top_strong_financial_stock
                            color = "#54DEBD"
                        Case criteria.top_dca_take_profit
                            color = "#65C6E4"
                        Case criteria.top_stock_sell_signals
                            color = "#D5E423"
                        Case criteria.top_stock_sell_signals_speculate
                            color = "#CA3535"
                    End Select
                    Return color
                End Get
            End Property

            ''' <summary>
            ''' Turns an enum value into display text by reflection. It finds the field named by
            ''' ToString(), reads its DescriptionAttribute, and otherwise returns the member name.
            ''' The value must be a named member: an undefined number makes ToString return digits,
            ''' GetField finds no field, and the next line throws. condition_item carries an
            ''' identical copy, so a change to the lookup rule must be made in both.
            ''' </summary>
            Public Shared Function EnumToName(ByVal EnumConstant As System.Enum) As String
                Dim attributes As DescriptionAttribute()
                Dim result As String
                Dim field As FieldInfo = EnumConstant.GetType().GetField(EnumConstant.ToString())
                attributes = DirectCast(field.GetCustomAttributes(GetType(DescriptionAttribute), False), DescriptionAttribute())
                ' An attribute with empty text still wins over the fallback. condtitions.unknown
                ' has Description(""), so it yields "" rather than "unknown".
                If attributes.Length > 0 Then
                    result = attributes(0).Description
                Else
                    result = EnumConstant.ToString()
                End If
                Return result
            End Function

            ''' <summary>
            ''' Selects on the instance field Me.scan_id, not on the parameter, so the argument
            ''' passed has no effect on the result. Values without a Case return "".
            ''' </summary>
            Private Function GetCriteriaNameTH(ByVal scan_id As criteria) As String
                Dim name As String = ""
                Select Case Me.scan_id
                    Case criteria.top_dca_dollar_cost_average
                        name = "สายออม ไม่รีบร้อน"
                    Case criteria.safest_dividend_stock
                        name = "สายปลอดภัย กำไรติดมือ"
                    Case criteria.high_risk_high_return
                        name = "สายเสี่ยง ไม่เกี่ยงงบ"
                    Case criteria.top_turnaround_stock
                        name = "สายเล่นรอบ ชอบทำกำไร"
                    Case criteria.top_nvdr_trading_by_stock
                        name = "สายต่างชาติ งบการเงินดี"
                    Case criteria.top_strong_financial_stock
                        name = "สายมั่นคง เน้นหุ้นกลับตัว"
                    Case criteria.top_dca_take_profit
                        name = "ขายทำกำไร เท่าไหร่ก็เอา"
                    Case criteria.top_stock_sell_signals
                        name = "ขายก่อนดอย ไม่คอยขาดทุน"
                    Case criteria.top_stock_sell_signals_speculate
                        name = "ขายเสี่ยง ไม่เกี่ยงขาดทุน"
                End Select
                Return name
            End Function

            ''' <summary>
            ''' Follows the same pattern as GetCriteriaNameTH: it switches on Me.scan_id, does not
            ''' read its parameter, and returns "" for unmatched values.
            ''' </summary>
            Private Function GetCriteriaShortDescription(ByVal scan_id As criteria) As String
                Dim description As String = ""
                Select Case Me.scan_id
                    Case criteria.top_dca_dollar_cost_average
                        description = "ออมเงินระยะยาว หุ้นมั่นคง ได้ปันผลทุกปี"
                    Case criteria.safest_dividend_stock
                        description = "เก็งกำไร คัดหุ้นปลอดภัย มีปันผลให้ปลอบใจ"
                    Case criteria.high_risk_high_return
                        description = "กล้าได้ กล้าเสีย พร้อมตัดขาดทุน ไม่สนใจงบการเงิน"
                    Case criteria.top_turnaround_stock
                        description = "เล่นรอบยาวๆ คาดหวัง กำไรเต็ม"
                    Case criteria.top_nvdr_trading_by_stock
                        description = "เก็งกำไร กราฟสวย เน้นหุ้น ต่างชาติสะสม งบการเงินดี"
                    Case criteria.top_strong_financial_stock
                        description = "เก็งกำไร เน้นหุ้นที่เพิ่งกลับตัว"
                    Case criteria.top_dca_take_profit
                        description = "เน้นหุ้นที่ได้จังหวะขาย ทำกำไรได้ ถ้าราคาขายสูงกว่าทุน"
                    Case criteria.top_stock_sell_signals
                        description = "เน้นหุ้นที่มีสัญญาณขาย สำหรับคนไม่กล้า Cut Loss"
                    Case criteria.top_stock_sell_signals_speculate
                        description = "เน้นหุ้นเก็งกำไร กล้า Cut Loss เมื่อถึงสัญญาณขาย"
                End Select
                Return description
            End Function
        End Class

        ''' <summary>
        ''' Detail view of one scan. It inherits the derived labels and colour from
        ''' newtotalscan_menu and adds the condition list, the symbol list and the long description.
        ''' </summary>
        Public Class newtotalscan_item
            Inherits newtotalscan_menu

            ''' <summary>
            ''' Both lists are typed Object, so they can hold condition_item objects and any
            ''' symbol_item subclass side by side. They are created at construction, so a new item
            ''' never has a Nothing list.
            ''' </summary>
            Public conditions As New List(Of Object)
            Public symbols As New List(Of Object)

            ''' <summary>
            ''' The long Thai text comes from GetCriteriaDescription. Like the menu helpers, it
            ''' switches on Me.scan_id and returns "" for unknown.
            ''' </summary>
            Public ReadOnly Property full_description As String
                Get
                    Return GetCriteriaDescription(scan_id)
                End Get
            End Property

            Private Function GetCriteriaDescription(ByVal scan_id As criteria) As String
                Dim description As String = ""
                Select Case Me.scan_id
                    Case criteria.top_dca_dollar_cost_average
                        description = "คนที่ต้องการออมเงินระยะยาว DCA ได้ทุกเดือน ขอหุ้นมั่นคง ได้ปันผลทุกปี เติบโตเรื่อยๆ ความพิเศษ คือ เพิ่มจังหวะซื้อขายให้ ไม่ใช่หุ้นทุกตัวจะอยู่ในช่วงที่ซื้อได้"
                    Case criteria.safest_dividend_stock
                        description = "คนที่ต้องการหาหุ้นเก็งกำไร แต่ไม่กล้าขายตัดขาดทุน ต้องคัดหุ้นปลอดภัย มีปันผลให้ปลอบใจ"
                    Case criteria.high_risk_high_return
                        description = "คนที่กล้าได้ กล้าเสีย พร้อมตัดขาดทุน เน้น กราฟ กับ volume ไม่สนใจงบการเงิน"
                    Case criteria.top_turnaround_stock
                        description = "หุ้นที่ต้องการหุ้น Turn around เล่นรอบยาวๆ คาดหวัง กำไรเต็มๆ"
                    Case criteria.top_nvdr_trading_by_stock
                        description = "คนที่ต้องการเก็งกำไร กราฟสวย ต่างชาติสะสม งบการเงินดี"
                    Case criteria.top_strong_financial_stock
                        description = "คนที่ต้องการเก็งกำไร สาย กลับตัว งบการเงินดี เน้นหุ้นที่ ราคาลงมาเยอะๆ เพิ่งเริ่มกลับตัว งบการเงินดี"
                    Case criteria.top_dca_take_profit
                        description = "ค้นหาหุ้น DCA ได้จังหวะขาย ทำกำไรไปก่อน ถ้าราคาขายสูงกว่าทุนที่ซื้อมา"
                    Case criteria.top_stock_sell_signals
                        description = "ค้นหาหุ้นมีสัญญาณขาย ของหุ้น เก็งกำไร สำหรับ คนไม่กล้า Cut loss"
                    Case criteria.top_stock_sell_signals_speculate
                        description = "ค้นหาหุ้นเก็งไร กล้า cut loss ถึงสัญญาณขาย"
                End Select
                Return description
            End Function
        End Class

        ''' <summary>
        ''' One screening condition attached to a scan item. It stores an id, a free-text value and
        ''' an active flag; name and description are derived from the id on each read.
        ''' </summary>
        Public Class condition_item
            Private _conditions_id As condtitions
            Private _value As String
            Private _active As Boolean

            ''' <summary>
            ''' Defaults are the unknown id, an empty value and active True, so a newly built
            ''' condition counts as active until it is switched off.
            ''' </summary>
            Public Sub New()
                Me.conditions_id = condtitions.unknown
                Me.value = ""
                Me.active = True
            End Sub

            ''' <summary>
            ''' JsonIgnore keeps the numeric id out of Json.NET output, so clients see only the
            ''' derived name and description plus value and active. Because the id is ignored,
            ''' deserializing such JSON leaves it at unknown, and name and description then come
            ''' back as "".
            ''' </summary>
            <JsonIgnore>
            Public Property conditions_id As condtitions
                Get
                    Return _conditions_id
                End Get
                Set(ByVal value As condtitions)
                    _conditions_id = value
                End Set
            End Property

            ''' <summary>
            ''' Uses condition_item's own EnumToName. unknown carries Description(""), so a default
            ''' condition has an empty name.
            ''' </summary>
            Public ReadOnly Property name As String
                Get
                    Return EnumToName(conditions_id)
                End Get
            End Property

            ''' <summary>
            ''' The Thai text comes from GetCondtitionsDescription; ids without a Case, including
            ''' unknown, give "".
            ''' </summary>
            Public ReadOnly Property description As String
                Get
                    Return GetCondtitionsDescription(conditions_id)
                End Get
            End Property

            ''' <summary>
            ''' value is kept as plain text with no parsing or checking here, so any numeric or
            ''' range meaning is left to whoever reads it.
            ''' </summary>
            Public Property value As String
                Get
                    Return _value
                End Get
                Set(ByVal value As String)
                    _value = value
                End Set
            End Property

            Public Property active As Boolean
                Get
                    Return _active
                End Get
                Set(ByVal value As Boolean)
                    _active = value
                End Set
            End Property

            ''' <summary>
            ''' Uses the same reflection lookup as newtotalscan_menu.EnumToName: the Description
            ''' text if present, otherwise the member name. A number that is not a named member
            ''' throws at the attribute read.
            ''' </summary>
            Public Shared Function EnumToName(ByVal EnumConstant As System.Enum) As String
                Dim attributes As DescriptionAttribute()
                Dim result As String
                Dim field As FieldInfo = EnumConstant.GetType().GetField(EnumConstant.ToString())
                attributes = DirectCast(field.GetCustomAttributes(GetType(DescriptionAttribute), False), DescriptionAttribute())
                If attributes.Length > 0 Then
                    result = attributes(0).Description
                Else
                    result = EnumConstant.ToString()
                End If
                Return result
            End Function

            ''' <summary>
            ''' Switches on Me.conditions_id rather than on the parameter. Every condtitions member
            ''' except unknown has a Case, and any other value returns "".
            ''' </summary>
            Private Function GetCondtitionsDescription(ByVal conditions_id As condtitions) As String
                Dim description As String = ""
                Select Case Me.conditions_id
                    Case condtitions.dividend_continue_4_y
                        description = "จ่ายเงินปันผลต่อเนื่องเป็นระยะเวลา 4 ปี"
                    Case condtitions.cfo_4_q
                        description = "กระแสเงินสดจากกิจกรรมดำเนินงานแบบเต็มปีมากกว่า 0"
                    Case condtitions.equity_growth_continue_3_y
                        description = "สินทรัพย์ส่วนของเจ้าของ เพิ่มขึ้น ต่อเนื่อง 3 ปี"
                    Case condtitions.netprofit_growth_percent_qoqy__1_q
                        description = "กำไรสุทธิเพิ่มขึ้น 1 ไตรมาส (เปรียบเทียบกับไตรมาสเดียวกันในปีก่อนหน้า)"
                    Case condtitions.smav
                        description = "เส้นค่าเฉลี่ย Simple Moving Average คำนวณจากราคาปิดในแต่ละช่วงเวลา"
                    Case condtitions.div_percent
                        description = "เปอร์เซ็นต์(%) เงินปันผล"
                    Case condtitions.net_buy_vol_percent
                        description = "ปริมาณการซื้อสุทธิ (%) 1 วัน"
                    Case condtitions.net_buy_vol_percent_1_w
                        description = "ปริมาณการซื้อสุทธิ (%)"
                    Case condtitions.net_sell_vol_percent
                        description = "ปริมาณการขายสุทธิ (%) ในรอบ 1 วัน"
                    Case condtitions.net_sell_vol_percent_1_w
                        description = "ปริมาณการขายสุทธิ (%) ในรอบ 1 สัปดาห์"
                    Case condtitions.accval
                        description = "มูลค่าซื้อขายสะสม หน่วยเป็น(พันบาท)"
                    Case condtitions.avgval5
                        description = "มูลค่าซื้อขายเฉลี่ย 5 วัน หน่วยเป็น(พันบาท)"
                    Case condtitions.percent_chg
                        description = "เปอร์เซ็นต์(%) การเปลี่ยนแปลงของราคาหุ้น เทียบกับราคาปิดวันก่อนหน้า"
                    Case condtitions.at_up_qoqy__4_q
                        description = "อัตราส่วนหมุนเวียนทรัพย์สินเพิ่มขึ้น"
                    Case condtitions.pe
                        description = "อัตราส่วนกำไรต่อหุ้น"
                    Case condtitions.de_decrease_qoqy
                        description = "หนี้สินต่อทุนที่ลดลงในไตรมาสล่าสุดเทียบกับปีก่อนหน้า"
                    Case condtitions.nvdr_accumulate_growth_percent_wow_2_w
                        description = "หุ้นที่มีปริมาณการซื้อขายสะสม ของ NVDR มากที่สุดในรอบ 2 สัปดาห์"
                    Case condtitions.nvdr_accumulate_growth_percent_dod_3_d
                        description = "หุ้นที่มีปริมาณการซื้อขายสะสม ของ NVDR มากที่สุดในรอบ 3 วัน"
                    Case condtitions.percent_price_down_in_240_d
                        description = "ราคาหุ้นที่ปรับตัวลดลงกี่เปอร์เซ็นต์"
                End Select
                Return description
            End Function
        End Class

        ''' <summary>
        ''' Common quote fields for one symbol row in a scan result; each subclass adds the
        ''' indicator columns for one kind of scan. All numbers default to 0, so an unset value and
        ''' a real zero look the same.
        ''' </summary>
        Public Class symbol_item
            Public symbol As String = ""
            Public last As Double = 0
            Public chg As Double = 0
            Public pchg As Double = 0
            Public prev As Double = 0
            Public ceiling As Double = 0
            Public floor As Double = 0
            Public ipo As Double = 0
            Public cfo_4_quarter As Double = 0
            Public favorite As Boolean = False
        End Class

        ''' <summary>
        ''' Adds three moving averages (5, 10, 30). top_nvdr and top_dca_take_profit carry exactly
        ''' the same three fields.
        ''' </summary>
        Public Class top_dca
            Inherits symbol_item

            Public sma5 As Double = 0
            Public sma10 As Double = 0
            Public sma30 As Double = 0
        End Class

        ''' <summary>
        ''' Adds four moving averages and dividend_yield. top_stock_ss has exactly the same field
        ''' set.
        ''' </summary>
        Public Class safe_div
            Inherits symbol_item

            Public sma5 As Double = 0
            Public sma10 As Double = 0
            Public sma20 As Double = 0
            Public sma50 As Double = 0
            Public dividend_yield As Double = 0
        End Class

        ''' <summary>
        ''' Adds a buy-volume percentage and two traded-value columns instead of moving averages.
        ''' </summary>
        Public Class hrhr
            Inherits symbol_item

            Public p_buyvol As Double = 0
            Public accvalue As Double = 0
            Public avgval5 As Double = 0
        End Class

        ''' <summary>
        ''' Pairs two moving averages with a P/E column.
        ''' </summary>
        Public Class top_turn
            Inherits symbol_item

            Public sma10 As Double = 0
            Public sma20 As Double = 0
            Public pe As Double = 0
        End Class

        Public Class top_nvdr
            Inherits symbol_item

            Public sma5 As Double = 0
            Public sma10 As Double = 0
            Public sma30 As Double = 0
        End Class

        ''' <summary>
        ''' Mixes two moving averages with price-drop percentage, net-buy percentage and a five-day
        ''' average value.
        ''' </summary>
        Public Class top_strong
            Inherits symbol_item

            Public sma5 As Double = 0
            Public sma10 As Double = 0
            Public percent_price_down As Double = 0
            Public percent_net_buy As Double = 0
            Public avgval5 As Double = 0
        End Class

        Public Class top_dca_take_profit
            Inherits symbol_item

            Public sma5 As Double = 0
            Public sma10 As Double = 0
            Public sma30 As Double = 0
        End Class

        Public Class top_stock_ss
            Inherits symbol_item

            Public sma5 As Double = 0
            Public sma10 As Double = 0
            Public sma20 As Double = 0
            Public sma50 As Double = 0
            Public dividend_yield As Double = 0
        End Class

        ''' <summary>
        ''' Sell-side counterpart of hrhr. It swaps the buy-volume field for a sell-volume
        ''' percentage and a one-week net-sell percentage, and keeps avgval5.
        ''' </summary>
        Public Class top_stock_sss
            Inherits symbol_item

            Public p_sellvol As Double = 0
            Public net_sell_vol_percent_1w As Double = 0
            Public avgval5 As Double = 0
        End Class

        ''' <summary>
        ''' Same envelope shape as NewTotalScanMenuResult, but data carries a single
        ''' newtotalscan_item. duration follows the same parse rule and fails while a timestamp is
        ''' still "".
        ''' </summary>
        Private Class NewTotalscanResult
            Public data As newtotalscan_item
            Public msg As String = ""
            Public status As Boolean = False
            Public start_timestamp As String = ""
            Public end_timestamp As String = ""

            Public ReadOnly Property duration As String
                Get
                    Dim elapsed As New TimeSpan
                    elapsed = CDate(end_timestamp) - CDate(start_timestamp)
                    Return CStr(elapsed.TotalMilliseconds)
                End Get
            End Property
        End Class

        ''' <summary>
        ''' Its numbers do not line up with condtitions. smav5 is 5 here while smav is 4 there, and
        ''' 4 here is the net-profit-growth id, so a value must not be cast from one enum to the
        ''' other.
        ''' </summary>
        Public Enum condition_id As Integer
            unknown = 0
            dividend_continue_4_years = 1
            cfo_4_quarter = 2
            equity_growth_continue_3_years = 3
            percent_netprofit_growth_qoqy_1_quarter = 4
            smav5 = 5
            smav10 = 6
            smav30 = 7
        End Enum

        ''' <summary>
        ''' The Description texts are the English names shown through condition_item.name, while the
        ''' Thai texts live in GetCondtitionsDescription. A new member needs both an attribute and a
        ''' Case to get both texts.
        ''' </summary>
        Public Enum condtitions As Integer
            <Description("")>
            unknown = 0
            <Description("Dividend Continue 4 Years")>
            dividend_continue_4_y = 1
            <Description("CFO 4 Quarter")>
            cfo_4_q = 2
            <Description("Equity Growth Continue 3 Years")>
            equity_growth_continue_3_y = 3
            <Description("SMAV : Simple Moving Average")>
            smav = 4
            <Description("Netprofit Growth(%QoQY) 1 Quarter")>
            netprofit_growth_percent_qoqy__1_q = 5
            <Description("Dividend(%)")>
            div_percent = 6
            <Description("Net Buy Vol(%)")>
            net_buy_vol_percent = 7
            <Description("Net Buy Vol(%) 1 Week")>
            net_buy_vol_percent_1_w = 8
            <Description("Net Sell Vol(%)")>
            net_sell_vol_percent = 9
            <Description("Net Sell Vol(%) 1 Week")>
            net_sell_vol_percent_1_w = 10
            <Description("AccVal(K฿)")>
            accval = 11
            <Description("AvgVal5(K฿)")>
            avgval5 = 12
            <Description("%Chg")>
            percent_chg = 13
            <Description("AT Up(QoQY) 4 Quarter")>
            at_up_qoqy__4_q = 14
            <Description("P/E")>
            pe = 15
            <Description("D/E Decrease(QoQY)")>
            de_decrease_qoqy = 16
            <Description("NVDR Accumulate Growth(%WoW) 2 Week")>
            nvdr_accumulate_growth_percent_wow_2_w = 17
            <Description("NVDR Accumulate Growth(%DoD) 3 Day")>
            nvdr_accumulate_growth_percent_dod_3_d = 18
            <Description("%Price Down In 240 Days")>
            percent_price_down_in_240_d = 19
        End Enum

        ''' <summary>
        ''' The members are matched by Case in the three Selects of newtotalscan_menu and in
        ''' newtotalscan_item.GetCriteriaDescription. A new member needs a Case in each, or its
        ''' colour and Thai texts come back as "". It also needs a Description attribute, or its
        ''' English label falls back to the member name, as unknown does.
        ''' </summary>
        Public Enum criteria As Integer
            unknown = 0
            <Description("Top DCA (Dollar-Cost Averaging)")>
            top_dca_dollar_cost_average = 1
            <Description("Safest Dividend Stocks")>
            safest_dividend_stock = 2
            <Description("High Risk High Return")>
            high_risk_high_return = 3
            <Description("Top Turnaround Stocks")>
            top_turnaround_stock = 4
            <Description("Top NVDR Trading by Stock")>
            top_nvdr_trading_by_stock = 5
            <Description("Top Strong Financials Stock")>
            top_strong_financial_stock = 6
            <Description("Top DCA Take Profit")>
            top_dca_take_profit = 7
            <Description("Top Stock Sell Signals")>
            top_stock_sell_signals = 8
            <Description("Top Stock Sell Signals Speculate")>
            top_stock_sell_signals_speculate = 9
        End Enum

        ''' <summary>
        ''' The Description texts hold the operator symbol, so
        ''' EnumToName(operators.greater_than_or_equal) returns "&gt;=". between and not_between
        ''' return words rather than symbols, and unknown returns "".
        ''' </summary>
        Public Enum operators As Integer
            <Description("")>
            unknown = 0
            <Description(">")>
            greater_than = 1
            <Description(">=")>
            greater_than_or_equal = 2
            <Description("<")>
            less_than = 3
            <Description("<=")>
            less_than_or_equal = 4
            <Description("=")>
            equal = 5
            <Description("<>")>
            not_equal = 6
            <Description("Between")>
            between = 7
            <Description("Not Between")>
            not_between = 8
        End Enum

    End Class

End Namespace
