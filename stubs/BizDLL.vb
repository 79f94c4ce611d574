' Stand-in for BizDLL, the maker's business library, which is not here.
' Settings come from web.config appSettings, named as the field without its "str" prefix (strDB_PRS_IP: DB_PRS_IP).
' The members that this repository's own logic needs do their work for real; every member that only
' Service.vb's Select Case calls answers, through Answer, a JSON text naming the member and the arguments it received.
Imports System.IO
Imports System.Runtime.CompilerServices
Imports MySql.Data.MySqlClient

Public Class BizDLL

    Public Enum SymbolTypes
        SymbolUnknown
        SymbolSET
        SymbolSETIndex
        SymbolSET50Index
        SymbolSET100Index
        SymbolMAIIndex
        SymbolsSETIndex
        SymbolSETWBIndex
        SymbolSETCLMVIndex
        SymbolSETHDIndex
        SymbolSETTHSIIndex
    End Enum

    Public Enum TypeConcurrent
        tordaNoSmartPortal
        obviNexApp
    End Enum

    ' Only ever cast from the numbers a client sends.
    Public Enum enumSymbolType
        Unknown
    End Enum
    Public Enum enumSort
        Unknown
    End Enum
    Public Enum enumTypeTopRanking
        Unknown
    End Enum
    Public Enum tordaNoLiveType
        Unknown
    End Enum

    Public CustomerID, KeyAuth, TradeAPICenterURL, strDB_CALLCENTER_IP, strDB_CALLCENTER_NAME, strDB_HTML5_IP, strDB_HTML5_NAME, strDB_NEWCUSTOMER_IP, strDB_NEWCUSTOMER_NAME, strDB_PRS_IP, strDB_PRS_NAME, strDB_PSIMS_IP, strDB_PSIMS_NAME, strDB_REFERENCE_IP, strDB_REFERENCE_NAME, strDB_TECHNICAL_IP, strDB_TECHNICAL_NAME, strDB_TEMPLATE_IP, strDB_TEMPLATE_NAME, strDB_TEMPLATE_PASSWORD, strDB_TEMPLATE_USERNAME, strDB_TFEX_IP, strDB_TFEX_NAME, strMarketGraphIndexPeriod, strMarketGraphVolumePeriod, strPassword, strProtocalHTTP, strRequestCmd, strRequestKeyAuth, strRequestParam, strRequestUserid, strSupportBidOfferSet10Spread, strUseSecurityProtocalRequest, strUsername, streFinTradeRejectSymbolNameNull As String
    Public bSessionTradeExpired, bSupportBidOfferSet10Spread As Boolean

    Private ReadOnly _strLogFile As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "service.log")

    Public Sub New(ByVal service As System.Web.Services.WebService)
        For Each field As Reflection.FieldInfo In Me.GetType().GetFields()
            If field.FieldType Is GetType(String) Then
                Dim strKey As String = If(field.Name.StartsWith("str"), field.Name.Substring(3), field.Name)
                field.SetValue(Me, If(System.Configuration.ConfigurationManager.AppSettings(strKey), ""))
            End If
        Next
    End Sub

    Private Function Answer(ByVal args() As Object, <CallerMemberName> Optional ByVal strMethod As String = "") As String
        Dim values = args.Select(Function(a) If(a Is Nothing OrElse TypeOf a Is String OrElse TypeOf a Is ValueType, a, a.GetType().Name))
        Dim strAnswer As String = Newtonsoft.Json.JsonConvert.SerializeObject(New With {.method = strMethod, .args = values})
        WriteLog("STANDIN " & strAnswer)
        Return strAnswer
    End Function

    Private Sub WriteLog(ByVal strText As String)
        SyncLock Me
            File.AppendAllText(_strLogFile, DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss.fff", Globalization.CultureInfo.InvariantCulture) & " " & strText & Environment.NewLine)
        End SyncLock
    End Sub

#Region "Logging"
    Public Function SQL_Log(ByVal strTime As String, ByVal strDbName As String, ByVal strSql As String) As String
        Return strTime & " [" & strDbName & "] " & strSql
    End Function

    Public Sub WriteDebugLog(ByVal strText As String, ByVal duration As Object)
        WriteLog("DEBUG (" & Convert.ToString(duration) & " ms) " & strText)
    End Sub

    Public Sub DetectErrorMsg(ByVal ex As Exception, ByVal strMsg As String)
        WriteLog("ERROR " & strMsg & Environment.NewLine & ex.ToString())
    End Sub

    Public Sub KeepLogWhoRequestSmartWSHWithOutBlock(ByVal strKey As String, ByVal strCmd As String, ByVal strParam As String, ByVal bBlock As Boolean)
        WriteLog("REQUEST " & strKey & " " & strCmd & " " & strParam)
    End Sub

    Public Sub KeepLogGetDataefinTrade(ByVal strKey As String, ByVal strCmd As String, ByVal strParam As String, ByVal strFlag As String)
        WriteLog("EFINTRADE " & strKey & " " & strCmd & " " & strParam & " " & strFlag)
    End Sub
#End Region

#Region "Members that this repository's own logic needs"
    ''' <summary>The first column of a query on a database, its values given as @p0, @p1 ...</summary>
    Private Function QueryColumn(ByVal strHost As String, ByVal strDbName As String, ByVal strSql As String, ParamArray values() As Object) As List(Of String)
        Dim column As New List(Of String)
        Using con As MySqlConnection = New TorneRel.Libraries.Database.MySQLConnector(strUsername, strPassword, strHost).Open(strDbName), cmd As New MySqlCommand(strSql, con)
            For i As Integer = 0 To values.Length - 1
                cmd.Parameters.AddWithValue("@p" & i, values(i))
            Next
            Using reader As MySqlDataReader = cmd.ExecuteReader()
                While reader.Read()
                    column.Add(Convert.ToString(reader(0)))
                End While
            End Using
        End Using
        Return column
    End Function

    Public Function CheckToDayIsTradingDay() As Boolean
        Return DateTime.Today.DayOfWeek <> DayOfWeek.Saturday AndAlso DateTime.Today.DayOfWeek <> DayOfWeek.Sunday
    End Function

    Public Function GetRequestInfo() As RequestInfoItem
        Dim item As New RequestInfoItem()
        Dim request As System.Web.HttpRequest = System.Web.HttpContext.Current.Request
        item.url = request.Url.ToString()
        item.ab_uri = request.Url.AbsoluteUri
        item.scheme = request.Url.Scheme
        item.remote_host = If(request.UserHostName, "")
        item.remote_addr = If(request.UserHostAddress, "")
        item.http_client_ip = If(request.ServerVariables("HTTP_CLIENT_IP"), item.remote_addr)
        item.local_addr = If(request.ServerVariables("LOCAL_ADDR"), "")
        item.user_agent = If(request.UserAgent, "")
        item.server_protocol = If(request.ServerVariables("SERVER_PROTOCOL"), "")
        item.is_secure_connection = request.IsSecureConnection.ToString()
        Return item
    End Function

    Public Function Decode(ByVal strText As String) As String
        Return strText
    End Function

    Public Function DecodeFromAdminWebSite(ByVal strText As String) As String
        Return strText
    End Function

    ' The trade-API centre's id of a broker: its broker_id_efintrade in tbl_trans_efintrade_type, the group 2 row's
    ' first, else the broker id itself.
    Public Function GetBrokerIdForSTI(ByVal strBrokerId As String) As String
        Return If(QueryColumn(strDB_HTML5_IP, strDB_HTML5_NAME, "select broker_id_efintrade from tbl_trans_efintrade_type where broker_id_set=@p0 and broker_id_efintrade<>'' order by group_id<>'2' limit 1", strBrokerId).FirstOrDefault(), strBrokerId)
    End Function

    Public Function GetDtDbFormat(ByVal row As DataRow, ByVal strColumn As String) As String
        If row(strColumn) Is DBNull.Value Then Return ""
        Return CDate(row(strColumn)).ToString("yyyy-MM-dd HH:mm:ss", Globalization.CultureInfo.InvariantCulture)
    End Function

    ''' <summary>The day's latest pre-open time (SysCtrlCode P in SC) as yyyy-MM-dd HH:mm:ss, or "" when there is none.</summary>
    Public Function GetMaxPreOpenTimePrsNew(ByVal conPRS As TorneRel.Libraries.Database.MySQLConnector) As String
        Using dt As DataTable = conPRS.ExecuteToDataTable(strDB_PRS_NAME, "select max(TimeStamp) as pre_open_time from SC where SysCtrlCode='P' and TimeStamp>=curdate();")
            If dt Is Nothing OrElse dt.Rows.Count = 0 OrElse IsDBNull(dt.Rows(0)("pre_open_time")) Then Return ""
            Return CDate(dt.Rows(0)("pre_open_time")).ToString("yyyy-MM-dd HH:mm:ss", Globalization.CultureInfo.InvariantCulture)
        End Using
    End Function

    ' The three GetStartSymbolFromSU_* members answer the shares they find in SU as the quoted list the scans paste
    ' into in(...): 'AAA','BBB' ('' when there is none).
    ' Listed shares, leaving out derivative warrants and their types as market.vb's excludeDW does.
    Public Function GetStartSymbolFromSU_ExDW(ByVal conPRS As TorneRel.Libraries.Database.MySQLConnector) As String
        Return "'" & String.Join("','", QueryColumn(conPRS.Host, strDB_PRS_NAME, "select share from SU where delist<>@p0 and npg=@p1 and sharetype<>@p2 and sharetype<>@p3 and sharetype<>@p4 order by share", "D", "", "V", "DWC", "DWP")) & "'"
    End Function

    ' Members of the SET50 index: SU.set50 = 1 (db/prs.sql).
    Public Function GetStartSymbolFromSU_SET50(ByVal conPRS As TorneRel.Libraries.Database.MySQLConnector) As String
        Return "'" & String.Join("','", QueryColumn(conPRS.Host, strDB_PRS_NAME, "select share from SU where set50=@p0 order by share", 1)) & "'"
    End Function

    ' Members of the SET100 index: SU.set100 = 1 (db/prs.sql).
    Public Function GetStartSymbolFromSU_SET100(ByVal conPRS As TorneRel.Libraries.Database.MySQLConnector) As String
        Return "'" & String.Join("','", QueryColumn(conPRS.Host, strDB_PRS_NAME, "select share from SU where set100=@p0 order by share", 1)) & "'"
    End Function

    Public Function GetSymbolTypeNew(ByVal strSymbol As String, ByVal conPRS As TorneRel.Libraries.Database.MySQLConnector, ByVal conTFEX As TorneRel.Libraries.Database.MySQLConnector) As SymbolTypes
        strSymbol = If(strSymbol, "").Trim()
        Select Case strSymbol.ToUpper()
            Case "SET" : Return SymbolTypes.SymbolSETIndex
            Case "SET50" : Return SymbolTypes.SymbolSET50Index
            Case "SET100" : Return SymbolTypes.SymbolSET100Index
            Case "MAI" : Return SymbolTypes.SymbolMAIIndex
            Case "SSET" : Return SymbolTypes.SymbolsSETIndex
            Case "SETWB" : Return SymbolTypes.SymbolSETWBIndex
            Case "SETCLMV" : Return SymbolTypes.SymbolSETCLMVIndex
            Case "SETHD" : Return SymbolTypes.SymbolSETHDIndex
            Case "SETTHSI" : Return SymbolTypes.SymbolSETTHSIIndex
        End Select
        If QueryColumn(conPRS.Host, strDB_PRS_NAME, "select share from SU where share=@p0 and delist<>'D' limit 1;", strSymbol).Count > 0 Then Return SymbolTypes.SymbolSET
        Return SymbolTypes.SymbolUnknown
    End Function

    Public Function GetSymbolTitle(ByVal strSymbol As String, ByVal symbolType As SymbolTypes, ByVal conPRS As TorneRel.Libraries.Database.MySQLConnector, ByVal conTFEX As TorneRel.Libraries.Database.MySQLConnector, ByVal conOther As Object, ParamArray flags() As Boolean) As String
        Return If(QueryColumn(conPRS.Host, strDB_PRS_NAME, "select sharename from SU where share=@p0 limit 1;", If(strSymbol, "").Trim()).FirstOrDefault(), "")
    End Function
#End Region

#Region "Members that only Service.vb calls"
    Public Function AcceptTermByType(ParamArray args() As Object) As String
        Return Answer(args)
    End Function
    Public Function AddAnnouceTopic(ParamArray args() As Object) As String
        Return Answer(args)
    End Function
    Public Function AddTemplate(ParamArray args() As Object) As String
        Return Answer(args)
    End Function
    Public Function CheckActivePinCode(ParamArray args() As Object) As String
        Return Answer(args)
    End Function
    Public Function CheckAuthenBrokerVerifyTordanoSimulate(ParamArray args() As Object) As String
        Return Answer(args)
    End Function
    Public Function CheckAuthenBrokerVerifyTordanoSimulateNewForTradeMan(ParamArray args() As Object) As String
        Return Answer(args)
    End Function
    Public Function CheckMobileHDAuthentication(ParamArray args() As Object) As String
        Return Answer(args)
    End Function
    Public Function CheckMobileHDAuthenticationForLineCoach(ParamArray args() As Object) As String
        Return Answer(args)
    End Function
    Public Function CheckPinCodeNew(ParamArray args() As Object) As String
        Return Answer(args)
    End Function
    Public Function CheckSSO(ParamArray args() As Object) As String
        Return Answer(args)
    End Function
    Public Function CheckSessionWebID(ParamArray args() As Object) As String
        Return Answer(args)
    End Function
    Public Function CheckStampLastAccess(ParamArray args() As Object) As String
        Return Answer(args)
    End Function
    Public Function CheckStampLastAccessSmartCloud(ParamArray args() As Object) As String
        Return Answer(args)
    End Function
    Public Function CheckTermApp(ParamArray args() As Object) As String
        Return Answer(args)
    End Function
    Public Function CheckTermLogin(ParamArray args() As Object) As String
        Return Answer(args)
    End Function
    Public Function CheckTradingDay(ParamArray args() As Object) As String
        Return Answer(args)
    End Function
    Public Function CheckTwentyNineFeb(ParamArray args() As Object) As String
        Return Answer(args)
    End Function
    Public Function CompressData(ParamArray args() As Object) As String
        Return Answer(args)
    End Function
    Public Function CreatePinCode(ParamArray args() As Object) As String
        Return Answer(args)
    End Function
    Public Function DecodeSQL(ParamArray args() As Object) As String
        Return Answer(args)
    End Function
    Public Function DeleteConditionNotification(ParamArray args() As Object) As String
        Return Answer(args)
    End Function
    Public Function DeleteCustomizeTemplate(ParamArray args() As Object) As String
        Return Answer(args)
    End Function
    Public Function DeleteCustomizeTemplateWindow(ParamArray args() As Object) As String
        Return Answer(args)
    End Function
    Public Function DeleteCustomizeTemplateWindowStartUp(ParamArray args() As Object) As String
        Return Answer(args)
    End Function
    Public Function DeleteFavoriteSymbol(ParamArray args() As Object) As String
        Return Answer(args)
    End Function
    Public Function DeleteFundSimulatePlanSimulateSymbol(ParamArray args() As Object) As String
        Return Answer(args)
    End Function
    Public Function DeletePin(ParamArray args() As Object) As String
        Return Answer(args)
    End Function
    Public Function DeleteTemplate(ParamArray args() As Object) As String
        Return Answer(args)
    End Function
    Public Function DeleteTemplateGraph(ParamArray args() As Object) As String
        Return Answer(args)
    End Function
    Public Function DeleteTemplateGraphNew(ParamArray args() As Object) As String
        Return Answer(args)
    End Function
    Public Function EditFundSimulatePlanSaveSymbol(ParamArray args() As Object) As String
        Return Answer(args)
    End Function
    Public Function EditTemplate(ParamArray args() As Object) As String
        Return Answer(args)
    End Function
    Public Function EncodeSQL(ParamArray args() As Object) As String
        Return Answer(args)
    End Function
    Public Function EncryptNewsId(ParamArray args() As Object) As String
        Return Answer(args)
    End Function
    Public Function ExcuteLogs(ParamArray args() As Object) As String
        Return Answer(args)
    End Function
    Public Function FundSimulatePlanSaveBuy(ParamArray args() As Object) As String
        Return Answer(args)
    End Function
    Public Function GETHTML5MarketSectorAndIndustry(ParamArray args() As Object) As String
        Return Answer(args)
    End Function
    Public Function Get246Data(ParamArray args() As Object) As String
        Return Answer(args)
    End Function
    Public Function GetAccumulateNVDRRanking(ParamArray args() As Object) As String
        Return Answer(args)
    End Function
    Public Function GetAdujustFactor(ParamArray args() As Object) As String
        Return Answer(args)
    End Function
    Public Function GetAdvanceTechnicalScan(ParamArray args() As Object) As String
        Return Answer(args)
    End Function
    Public Function GetAlertSettingMemo(ParamArray args() As Object) As String
        Return Answer(args)
    End Function
    Public Function GetAllMarketCode(ParamArray args() As Object) As String
        Return Answer(args)
    End Function
    Public Function GetAllVideoOnMobile(ParamArray args() As Object) As String
        Return Answer(args)
    End Function
    Public Function GetAlleFinLive(ParamArray args() As Object) As String
        Return Answer(args)
    End Function
    Public Function GetApplicationData(ParamArray args() As Object) As String
        Return Answer(args)
    End Function
    Public Function GetAtoAtcTime(ParamArray args() As Object) As String
        Return Answer(args)
    End Function
    Public Function GetAtoAtcTime_old(ParamArray args() As Object) As String
        Return Answer(args)
    End Function
    Public Function GetAuthenBySTI(ParamArray args() As Object) As String
        Return Answer(args)
    End Function
    Public Function GetAuthen_i2Trade_ForLaunch(ParamArray args() As Object) As String
        Return Answer(args)
    End Function
    Public Function GetAuthenticationAppeFinanceHBuySell(ParamArray args() As Object) As String
        Return Answer(args)
    End Function
    Public Function GetAuthenticationAppeFinanceHSingleSignOn(ParamArray args() As Object) As String
        Return Answer(args)
    End Function
    Public Function GetAuthenticationAppeFinanceH_NetConnector(ParamArray args() As Object) As String
        Return Answer(args)
    End Function
    Public Function GetAuthenticationAppeFinanceH_New(ParamArray args() As Object) As String
        Return Answer(args)
    End Function
    Public Function GetAuthenticationAppeFinanceH_Test(ParamArray args() As Object) As String
        Return Answer(args)
    End Function
    Public Function GetAuthenticationAppeFinanceH_WithOutLog(ParamArray args() As Object) As String
        Return Answer(args)
    End Function
    Public Function GetAuthorization(ParamArray args() As Object) As String
        Return Answer(args)
    End Function
    Public Function GetAuthorizationBySubscribe(ParamArray args() As Object) As String
        Return Answer(args)
    End Function
    Public Function GetAvgVal20AllSymbol(ParamArray args() As Object) As String
        Return Answer(args)
    End Function
    Public Function GetAvgVal5AllSymbol(ParamArray args() As Object) As String
        Return Answer(args)
    End Function
    Public Function GetAvgVol20AllSymbol(ParamArray args() As Object) As String
        Return Answer(args)
    End Function
    Public Function GetAvgVol5AllSymbol(ParamArray args() As Object) As String
        Return Answer(args)
    End Function
    Public Function GetBarCodeImage(ParamArray args() As Object) As String
        Return Answer(args)
    End Function
    Public Function GetBetaOfSymbols(ParamArray args() As Object) As String
        Return Answer(args)
    End Function
    Public Function GetBetaView(ParamArray args() As Object) As String
        Return Answer(args)
    End Function
    Public Function GetBetaViewBySector(ParamArray args() As Object) As String
        Return Answer(args)
    End Function
    Public Function GetBidOfferAFET(ParamArray args() As Object) As String
        Return Answer(args)
    End Function
    Public Function GetBidOfferSET(ParamArray args() As Object) As String
        Return Answer(args)
    End Function
    Public Function GetBidOfferTFEX(ParamArray args() As Object) As String
        Return Answer(args)
    End Function
    Public Function GetBidOfferVolSET(ParamArray args() As Object) As String
        Return Answer(args)
    End Function
    Public Function GetBidOfferVolTFEX(ParamArray args() As Object) As String
        Return Answer(args)
    End Function
    Public Function GetBidOffernorlaNia(ParamArray args() As Object) As String
        Return Answer(args)
    End Function
    Public Function GetBlockTradeSummary(ParamArray args() As Object) As String
        Return Answer(args)
    End Function
    Public Function GetBroadcastServerIP(ParamArray args() As Object) As String
        Return Answer(args)
    End Function
    Public Function GetBrokerAdminService(ParamArray args() As Object) As String
        Return Answer(args)
    End Function
    Public Function GetBrokerList(ParamArray args() As Object) As String
        Return Answer(args)
    End Function
    Public Function GetBrokerListFornorlaNia(ParamArray args() As Object) As String
        Return Answer(args)
    End Function
    Public Function GetBrokerListobviNexApp(ParamArray args() As Object) As String
        Return Answer(args)
    End Function
    Public Function GetBrokerMessages(ParamArray args() As Object) As String
        Return Answer(args)
    End Function
    Public Function GetBubbleGraph(ParamArray args() As Object) As String
        Return Answer(args)
    End Function
    Public Function GetBuySellTrend(ParamArray args() As Object) As String
        Return Answer(args)
    End Function
    Public Function GetCalendarBenefits(ParamArray args() As Object) As String
        Return Answer(args)
    End Function
    Public Function GetCashBalanceOfSymbols(ParamArray args() As Object) As String
        Return Answer(args)
    End Function
    Public Function GetCategoryAll(ParamArray args() As Object) As String
        Return Answer(args)
    End Function
    Public Function GetChangeNameS(ParamArray args() As Object) As String
        Return Answer(args)
    End Function
    Public Function GetChangeNameSEffectDate(ParamArray args() As Object) As String
        Return Answer(args)
    End Function
    Public Function GetChangeNameSTimestamp(ParamArray args() As Object) As String
        Return Answer(args)
    End Function
    Public Function GetChartDataForMarketSet(ParamArray args() As Object) As String
        Return Answer(args)
    End Function
    Public Function GetChartDataForMarketTfex(ParamArray args() As Object) As String
        Return Answer(args)
    End Function
    Public Function GetCheckMobileApplication(ParamArray args() As Object) As String
        Return Answer(args)
    End Function
    Public Function GetComID(ParamArray args() As Object) As String
        Return Answer(args)
    End Function
    Public Function GetCombinationSeries(ParamArray args() As Object) As String
        Return Answer(args)
    End Function
    Public Function GetCommodities(ParamArray args() As Object) As String
        Return Answer(args)
    End Function
    Public Function GetCompanyName(ParamArray args() As Object) As String
        Return Answer(args)
    End Function
    Public Function GetCompareAVG(ParamArray args() As Object) As String
        Return Answer(args)
    End Function
    Public Function GetCompareAvgVol5(ParamArray args() As Object) As String
        Return Answer(args)
    End Function
    Public Function GetCompareDate(ParamArray args() As Object) As String
        Return Answer(args)
    End Function
    Public Function GetConfigTitle(ParamArray args() As Object) As String
        Return Answer(args)
    End Function
    Public Function GetConfigTitleBySubscribe(ParamArray args() As Object) As String
        Return Answer(args)
    End Function
    Public Function GetContextCacheData(ParamArray args() As Object) As String
        Return Answer(args)
    End Function
    Public Function GetCurrentDate(ParamArray args() As Object) As String
        Return Answer(args)
    End Function
    Public Function GetCurrentDateTime(ParamArray args() As Object) As String
        Return Answer(args)
    End Function
    Public Function GetCustomizeTemplateMobile(ParamArray args() As Object) As String
        Return Answer(args)
    End Function
    Public Function GetCustomizeTemplateWindowStartUp(ParamArray args() As Object) As String
        Return Answer(args)
    End Function
    Public Function GetDailyPriceTFEX(ParamArray args() As Object) As String
        Return Answer(args)
    End Function
    Public Function GetDashBoard(ParamArray args() As Object) As String
        Return Answer(args)
    End Function
    Public Function GetDataTechnicalIndicator(ParamArray args() As Object) As String
        Return Answer(args)
    End Function
    Public Function GetDataTechnicalIndicatorHHV(ParamArray args() As Object) As String
        Return Answer(args)
    End Function
    Public Function GetDataTechnicalIndicatorHHVTFEX(ParamArray args() As Object) As String
        Return Answer(args)
    End Function
    Public Function GetDataTechnicalIndicatorLLV(ParamArray args() As Object) As String
        Return Answer(args)
    End Function
    Public Function GetDataTechnicalIndicatorLLVTFEX(ParamArray args() As Object) As String
        Return Answer(args)
    End Function
    Public Function GetDataTechnicalIndicatorTFEX(ParamArray args() As Object) As String
        Return Answer(args)
    End Function
    Public Function GetDefaultSymbol(ParamArray args() As Object) As String
        Return Answer(args)
    End Function
    Public Function GetDescriptionCalendarBenefits(ParamArray args() As Object) As String
        Return Answer(args)
    End Function
    Public Function GetDetailForecast(ParamArray args() As Object) As String
        Return Answer(args)
    End Function
    Public Function GetDeviceTokenId(ParamArray args() As Object) As String
        Return Answer(args)
    End Function
    Public Function GetDictSymbol(ParamArray args() As Object) As String
        Return Answer(args)
    End Function
    Public Function GetDirectors(ParamArray args() As Object) As String
        Return Answer(args)
    End Function
    Public Function GetDividendAnalysisNew(ParamArray args() As Object) As String
        Return Answer(args)
    End Function
    Public Function GetDividendForTordanoTrade(ParamArray args() As Object) As String
        Return Answer(args)
    End Function
    Public Function GetElementForTotalScan(ParamArray args() As Object) As String
        Return Answer(args)
    End Function
    Public Function GetFGScoreDetail(ParamArray args() As Object) As String
        Return Answer(args)
    End Function
    Public Function GetFGScoreNew(ParamArray args() As Object) As String
        Return Answer(args)
    End Function
    Public Function GetFGscoreOfSymbols(ParamArray args() As Object) As String
        Return Answer(args)
    End Function
    Public Function GetFavoliteSymbol(ParamArray args() As Object) As String
        Return Answer(args)
    End Function
    Public Function GetFavoliteSymbolStartUp(ParamArray args() As Object) As String
        Return Answer(args)
    End Function
    Public Function GetFeatureTypeHtml5(ParamArray args() As Object) As String
        Return Answer(args)
    End Function
    Public Function GetFeaturesAppeFinanceH(ParamArray args() As Object) As String
        Return Answer(args)
    End Function
    Public Function GetFeaturesAppnorlaNia(ParamArray args() As Object) As String
        Return Answer(args)
    End Function
    Public Function GetFlagOfSymbols(ParamArray args() As Object) As String
        Return Answer(args)
    End Function
    Public Function GetForeignExchange(ParamArray args() As Object) As String
        Return Answer(args)
    End Function
    Public Function GetForeignIndex(ParamArray args() As Object) As String
        Return Answer(args)
    End Function
    Public Function GetFundDividendHistory(ParamArray args() As Object) As String
        Return Answer(args)
    End Function
    Public Function GetFundFlowHighChart(ParamArray args() As Object) As String
        Return Answer(args)
    End Function
    Public Function GetFundOverview(ParamArray args() As Object) As String
        Return Answer(args)
    End Function
    Public Function GetFundScreener(ParamArray args() As Object) As String
        Return Answer(args)
    End Function
    Public Function GetFundSimulatePlanData(ParamArray args() As Object) As String
        Return Answer(args)
    End Function
    Public Function GetFundSimulatePlanDataForEdit(ParamArray args() As Object) As String
        Return Answer(args)
    End Function
    Public Function GetFundSimulatePlanSymbolDetail(ParamArray args() As Object) As String
        Return Answer(args)
    End Function
    Public Function GetFundamental(ParamArray args() As Object) As String
        Return Answer(args)
    End Function
    Public Function GetFundamentalInformation(ParamArray args() As Object) As String
        Return Answer(args)
    End Function
    Public Function GetFuturesAnalysis(ParamArray args() As Object) As String
        Return Answer(args)
    End Function
    Public Function GetGraphCommandList(ParamArray args() As Object) As String
        Return Answer(args)
    End Function
    Public Function GetGraphMaxDescription(ParamArray args() As Object) As String
        Return Answer(args)
    End Function
    Public Function GetGraphNormalData_ImproveCache(ParamArray args() As Object) As String
        Return Answer(args)
    End Function
    Public Function GetGraphReturnAnalysis_3_3_6(ParamArray args() As Object) As String
        Return Answer(args)
    End Function
    Public Function GetGroupConfigAuthen(ParamArray args() As Object) As String
        Return Answer(args)
    End Function
    Public Function GetGroupConfigAuthenBySubScribe(ParamArray args() As Object) As String
        Return Answer(args)
    End Function
    Public Function GetHTML5InitialDataAppeFinanceH(ParamArray args() As Object) As String
        Return Answer(args)
    End Function
    Public Function GetHTML5PriceInfo(ParamArray args() As Object) As String
        Return Answer(args)
    End Function
    Public Function GetHTML5PriceMobile(ParamArray args() As Object) As String
        Return Answer(args)
    End Function
    Public Function GetHTML5SetFlow(ParamArray args() As Object) As String
        Return Answer(args)
    End Function
    Public Function GetHigh52WkLow52wk(ParamArray args() As Object) As String
        Return Answer(args)
    End Function
    Public Function GetHtml5GeneralConfig(ParamArray args() As Object) As String
        Return Answer(args)
    End Function
    Public Function GetHtml5Ranking(ParamArray args() As Object) As String
        Return Answer(args)
    End Function
    Public Function GetHtml5StandardTemplate(ParamArray args() As Object) As String
        Return Answer(args)
    End Function
    Public Function GetHtml5UserTemplate(ParamArray args() As Object) As String
        Return Answer(args)
    End Function
    Public Function GetImpactSET(ParamArray args() As Object) As String
        Return Answer(args)
    End Function
    Public Function GetIndexBoardMarketStatus(ParamArray args() As Object) As String
        Return Answer(args)
    End Function
    Public Function GetIndexBoardMarketStatusByMarketType(ParamArray args() As Object) As String
        Return Answer(args)
    End Function
    Public Function GetIndexBoardRefStatus(ParamArray args() As Object) As String
        Return Answer(args)
    End Function
    Public Function GetIndexBoardRefStatusByMarketType(ParamArray args() As Object) As String
        Return Answer(args)
    End Function
    Public Function GetIndexBoard_norlaNia(ParamArray args() As Object) As String
        Return Answer(args)
    End Function
    Public Function GetIndexValue(ParamArray args() As Object) As String
        Return Answer(args)
    End Function
    Public Function GetIndustry(ParamArray args() As Object) As String
        Return Answer(args)
    End Function
    Public Function GetIndustryInfo(ParamArray args() As Object) As String
        Return Answer(args)
    End Function
    Public Function GetIndustrySectorTotalScanHtml5(ParamArray args() As Object) As String
        Return Answer(args)
    End Function
    Public Function GetInfomationNotification(ParamArray args() As Object) As String
        Return Answer(args)
    End Function
    Public Function GetInitialData(ParamArray args() As Object) As String
        Return Answer(args)
    End Function
    Public Function GetInitialMobileConfig(ParamArray args() As Object) As String
        Return Answer(args)
    End Function
    Public Function GetInvestorType(ParamArray args() As Object) As String
        Return Answer(args)
    End Function
    Public Function GetLastOddLot(ParamArray args() As Object) As String
        Return Answer(args)
    End Function
    Public Function GetLastPriceAFETPortfolio(ParamArray args() As Object) As String
        Return Answer(args)
    End Function
    Public Function GetLastPriceTFEX(ParamArray args() As Object) As String
        Return Answer(args)
    End Function
    Public Function GetLastTradingDay(ParamArray args() As Object) As String
        Return Answer(args)
    End Function
    Public Function GetLastUpdated(ParamArray args() As Object) As String
        Return Answer(args)
    End Function
    Public Function GetLastVideoOnMobile(ParamArray args() As Object) As String
        Return Answer(args)
    End Function
    Public Function GetLastVideoOnMobileNew(ParamArray args() As Object) As String
        Return Answer(args)
    End Function
    Public Function GetLastestInvestorStation(ParamArray args() As Object) As String
        Return Answer(args)
    End Function
    Public Function GetListIndexBroadTFEX(ParamArray args() As Object) As String
        Return Answer(args)
    End Function
    Public Function GetListInterestTFEX(ParamArray args() As Object) As String
        Return Answer(args)
    End Function
    Public Function GetListNotificationSymbol(ParamArray args() As Object) As String
        Return Answer(args)
    End Function
    Public Function GetListNotificationType(ParamArray args() As Object) As String
        Return Answer(args)
    End Function
    Public Function GetListOfSymbolForNewDashboard(ParamArray args() As Object) As String
        Return Answer(args)
    End Function
    Public Function GetListOfSymbolForNewDashboardShort(ParamArray args() As Object) As String
        Return Answer(args)
    End Function
    Public Function GetListOfSymbolForNewDashboardShortLastPrice(ParamArray args() As Object) As String
        Return Answer(args)
    End Function
    Public Function GetListedIR(ParamArray args() As Object) As String
        Return Answer(args)
    End Function
    Public Function GetLogFundRanking(ParamArray args() As Object) As String
        Return Answer(args)
    End Function
    Public Function GetMAIData(ParamArray args() As Object) As String
        Return Answer(args)
    End Function
    Public Function GetMarketDataTfexList(ParamArray args() As Object) As String
        Return Answer(args)
    End Function
    Public Function GetMarketInfo(ParamArray args() As Object) As String
        Return Answer(args)
    End Function
    Public Function GetMarketInfo_SmartPhone(ParamArray args() As Object) As String
        Return Answer(args)
    End Function
    Public Function GetMarketInfo_Symbols_SmartPhone(ParamArray args() As Object) As String
        Return Answer(args)
    End Function
    Public Function GetMarketRanking(ParamArray args() As Object) As String
        Return Answer(args)
    End Function
    Public Function GetMixQuoteAFET(ParamArray args() As Object) As String
        Return Answer(args)
    End Function
    Public Function GetMoreSettings(ParamArray args() As Object) As String
        Return Answer(args)
    End Function
    Public Function GetMostActiveAFET(ParamArray args() As Object) As String
        Return Answer(args)
    End Function
    Public Function GetMostActivePO(ParamArray args() As Object) As String
        Return Answer(args)
    End Function
    Public Function GetMostActiveSET(ParamArray args() As Object) As String
        Return Answer(args)
    End Function
    Public Function GetMostActiveSETTimestamp(ParamArray args() As Object) As String
        Return Answer(args)
    End Function
    Public Function GetMostActiveTFEX(ParamArray args() As Object) As String
        Return Answer(args)
    End Function
    Public Function GetMyFundSimulatePlanPortfolio(ParamArray args() As Object) As String
        Return Answer(args)
    End Function
    Public Function GetMyListData(ParamArray args() As Object) As String
        Return Answer(args)
    End Function
    Public Function GetMylistFavoriteName(ParamArray args() As Object) As String
        Return Answer(args)
    End Function
    Public Function GetMylistFavoriteSymbol(ParamArray args() As Object) As String
        Return Answer(args)
    End Function
    Public Function GetNetProfit(ParamArray args() As Object) As String
        Return Answer(args)
    End Function
    Public Function GetNetProfit_FiscalYearEnd_4_2_5_Up(ParamArray args() As Object) As String
        Return Answer(args)
    End Function
    Public Function GetNetProfit_Support_FiscalYearEnd(ParamArray args() As Object) As String
        Return Answer(args)
    End Function
    Public Function GetNewListIndexBroadTFEX(ParamArray args() As Object) As String
        Return Answer(args)
    End Function
    Public Function GetNewMarketInfoTfexData(ParamArray args() As Object) As String
        Return Answer(args)
    End Function
    Public Function GetNewMarketInfoTfexStatus(ParamArray args() As Object) As String
        Return Answer(args)
    End Function
    Public Function GetNewMarketInfoTfexStructure(ParamArray args() As Object) As String
        Return Answer(args)
    End Function
    Public Function GetNewQuoteSymbol(ParamArray args() As Object) As String
        Return Answer(args)
    End Function
    Public Function GetNewsColimnist(ParamArray args() As Object) As String
        Return Answer(args)
    End Function
    Public Function GetNewsColumnForSTI(ParamArray args() As Object) As String
        Return Answer(args)
    End Function
    Public Function GetNewsContent(ParamArray args() As Object) As String
        Return Answer(args)
    End Function
    Public Function GetNewsContentReadNew(ParamArray args() As Object) As String
        Return Answer(args)
    End Function
    Public Function GetNewsContentnorlaNia(ParamArray args() As Object) As String
        Return Answer(args)
    End Function
    Public Function GetNewsForSTI(ParamArray args() As Object) As String
        Return Answer(args)
    End Function
    Public Function GetNewsNotification(ParamArray args() As Object) As String
        Return Answer(args)
    End Function
    Public Function GetNewsOptions(ParamArray args() As Object) As String
        Return Answer(args)
    End Function
    Public Function GetNewsSQL(ParamArray args() As Object) As String
        Return Answer(args)
    End Function
    Public Function GetNewsSQLForHtml5(ParamArray args() As Object) As String
        Return Answer(args)
    End Function
    Public Function GetNewsStockInsight(ParamArray args() As Object) As String
        Return Answer(args)
    End Function
    Public Function GetNickNameAndFullName_i2Trade_Forlaunch(ParamArray args() As Object) As String
        Return Answer(args)
    End Function
    Public Function GetNotificationCombobox(ParamArray args() As Object) As String
        Return Answer(args)
    End Function
    Public Function GetNotificationDisplay(ParamArray args() As Object) As String
        Return Answer(args)
    End Function
    Public Function GetOnlyListOfSymbolForDashboard(ParamArray args() As Object) As String
        Return Answer(args)
    End Function
    Public Function GetOpenForm56(ParamArray args() As Object) As String
        Return Answer(args)
    End Function
    Public Function GetOpenInterestTFEX(ParamArray args() As Object) As String
        Return Answer(args)
    End Function
    Public Function GetParamPermission(ParamArray args() As Object) As String
        Return Answer(args)
    End Function
    Public Function GetPePbvAvgAnalysis(ParamArray args() As Object) As String
        Return Answer(args)
    End Function
    Public Function GetPercentNetProfitMargin(ParamArray args() As Object) As String
        Return Answer(args)
    End Function
    Public Function GetPlayBackCategory(ParamArray args() As Object) As String
        Return Answer(args)
    End Function
    Public Function GetPopularVideo(ParamArray args() As Object) As String
        Return Answer(args)
    End Function
    Public Function GetPrevSET50(ParamArray args() As Object) As String
        Return Answer(args)
    End Function
    Public Function GetPriceAFET(ParamArray args() As Object) As String
        Return Answer(args)
    End Function
    Public Function GetPriceAndFundamental(ParamArray args() As Object) As String
        Return Answer(args)
    End Function
    Public Function GetPriceHighLow(ParamArray args() As Object) As String
        Return Answer(args)
    End Function
    Public Function GetPriceSET(ParamArray args() As Object) As String
        Return Answer(args)
    End Function
    Public Function GetPriceSET50SET100(ParamArray args() As Object) As String
        Return Answer(args)
    End Function
    Public Function GetPriceSETAdvance(ParamArray args() As Object) As String
        Return Answer(args)
    End Function
    Public Function GetPriceTFEX(ParamArray args() As Object) As String
        Return Answer(args)
    End Function
    Public Function GetProbabilityAnalysis(ParamArray args() As Object) As String
        Return Answer(args)
    End Function
    Public Function GetProductServices(ParamArray args() As Object) As String
        Return Answer(args)
    End Function
    Public Function GetPutThroughSummary(ParamArray args() As Object) As String
        Return Answer(args)
    End Function
    Public Function GetQuarterFinancialMobile(ParamArray args() As Object) As String
        Return Answer(args)
    End Function
    Public Function GetQueryMeaning(ParamArray args() As Object) As String
        Return Answer(args)
    End Function
    Public Function GetQuickLinkTab(ParamArray args() As Object) As String
        Return Answer(args)
    End Function
    Public Function GetQuickMenuByQuickId(ParamArray args() As Object) As String
        Return Answer(args)
    End Function
    Public Function GetRTD(ParamArray args() As Object) As String
        Return Answer(args)
    End Function
    Public Function GetRankingPatternId(ParamArray args() As Object) As String
        Return Answer(args)
    End Function
    Public Function GetRemoteAddress(ParamArray args() As Object) As String
        Return Answer(args)
    End Function
    Public Function GetRevenue(ParamArray args() As Object) As String
        Return Answer(args)
    End Function
    Public Function GetRightAndBenefits(ParamArray args() As Object) As String
        Return Answer(args)
    End Function
    Public Function GetRiskEstimateMasterQuestion(ParamArray args() As Object) As String
        Return Answer(args)
    End Function
    Public Function GetRiskEstimateQuestionByUserId(ParamArray args() As Object) As String
        Return Answer(args)
    End Function
    Public Function GetSETData(ParamArray args() As Object) As String
        Return Answer(args)
    End Function
    Public Function GetScanTopFucdamental(ParamArray args() As Object) As String
        Return Answer(args)
    End Function
    Public Function GetSearchSymbol(ParamArray args() As Object) As String
        Return Answer(args)
    End Function
    Public Function GetSecReconcile(ParamArray args() As Object) As String
        Return Answer(args)
    End Function
    Public Function GetSectorBroadcast(ParamArray args() As Object) As String
        Return Answer(args)
    End Function
    Public Function GetSectorByShare(ParamArray args() As Object) As String
        Return Answer(args)
    End Function
    Public Function GetSectorImpact(ParamArray args() As Object) As String
        Return Answer(args)
    End Function
    Public Function GetSectorIndex(ParamArray args() As Object) As String
        Return Answer(args)
    End Function
    Public Function GetSectoralIndices(ParamArray args() As Object) As String
        Return Answer(args)
    End Function
    Public Function GetShortFinDetail(ParamArray args() As Object) As String
        Return Answer(args)
    End Function
    Public Function GetShortFinancial(ParamArray args() As Object) As String
        Return Answer(args)
    End Function
    Public Function GetShortFinancialQuarter(ParamArray args() As Object) As String
        Return Answer(args)
    End Function
    Public Function GetSignForSTI(ParamArray args() As Object) As String
        Return Answer(args)
    End Function
    Public Function GetSmartAlert(ParamArray args() As Object) As String
        Return Answer(args)
    End Function
    Public Function GetSmartAlertDetail(ParamArray args() As Object) As String
        Return Answer(args)
    End Function
    Public Function GetSmartAlertEmail(ParamArray args() As Object) As String
        Return Answer(args)
    End Function
    Public Function GetSourcesSymbol(ParamArray args() As Object) As String
        Return Answer(args)
    End Function
    Public Function GetSpeard(ParamArray args() As Object) As String
        Return Answer(args)
    End Function
    Public Function GetSpreadPrice(ParamArray args() As Object) As String
        Return Answer(args)
    End Function
    Public Function GetStatusMarketSetAndTfex(ParamArray args() As Object) As String
        Return Answer(args)
    End Function
    Public Function GetStockChartXSymbol(ParamArray args() As Object) As String
        Return Answer(args)
    End Function
    Public Function GetStockChartXSymbolShort(ParamArray args() As Object) As String
        Return Answer(args)
    End Function
    Public Function GetStockQuarter(ParamArray args() As Object) As String
        Return Answer(args)
    End Function
    Public Function GetStockQuote(ParamArray args() As Object) As String
        Return Answer(args)
    End Function
    Public Function GetSupportSymbolPrefix(ParamArray args() As Object) As String
        Return Answer(args)
    End Function
    Public Function GetSymBolSetTfex(ParamArray args() As Object) As String
        Return Answer(args)
    End Function
    Public Function GetSymbolAutoCompletnorlaNia(ParamArray args() As Object) As String
        Return Answer(args)
    End Function
    Public Function GetSymbolForeFinOnMobile(ParamArray args() As Object) As String
        Return Answer(args)
    End Function
    Public Function GetSymbolImpactSET(ParamArray args() As Object) As String
        Return Answer(args)
    End Function
    Public Function GetSymbolNotGetRealTime(ParamArray args() As Object) As String
        Return Answer(args)
    End Function
    Public Function GetSymbolPrefixForSmartData(ParamArray args() As Object) As String
        Return Answer(args)
    End Function
    Public Function GetSymbolPrice(ParamArray args() As Object) As String
        Return Answer(args)
    End Function
    Public Function GetSymbolType(ParamArray args() As Object) As String
        Return Answer(args)
    End Function
    Public Function GetSymbolsFund(ParamArray args() As Object) As String
        Return Answer(args)
    End Function
    Public Function GetTFEXCreateFormAllSymbol(ParamArray args() As Object) As String
        Return Answer(args)
    End Function
    Public Function GetTFEXPortfolioConstants(ParamArray args() As Object) As String
        Return Answer(args)
    End Function
    Public Function GetTFEXPriceOption(ParamArray args() As Object) As String
        Return Answer(args)
    End Function
    Public Function GetTOP30MostActiveSET(ParamArray args() As Object) As String
        Return Answer(args)
    End Function
    Public Function GetTemplateGraph(ParamArray args() As Object) As String
        Return Answer(args)
    End Function
    Public Function GetTemplateGraphNew(ParamArray args() As Object) As String
        Return Answer(args)
    End Function
    Public Function GetTestProxyAuthen(ParamArray args() As Object) As String
        Return Answer(args)
    End Function
    Public Function GetTextEndOfDay(ParamArray args() As Object) As String
        Return Answer(args)
    End Function
    Public Function GetTimeConfigeFinSmartCloud(ParamArray args() As Object) As String
        Return Answer(args)
    End Function
    Public Function GetTop30ActiveFinSmartCloud(ParamArray args() As Object) As String
        Return Answer(args)
    End Function
    Public Function GetTop30PE(ParamArray args() As Object) As String
        Return Answer(args)
    End Function
    Public Function GetTop30Warrant(ParamArray args() As Object) As String
        Return Answer(args)
    End Function
    Public Function GetTopRanking(ParamArray args() As Object) As String
        Return Answer(args)
    End Function
    Public Function GetTotalScan(ParamArray args() As Object) As String
        Return Answer(args)
    End Function
    Public Function GetTotalScanHtml5(ParamArray args() As Object) As String
        Return Answer(args)
    End Function
    Public Function GetTotalScanHtml5StartUp(ParamArray args() As Object) As String
        Return Answer(args)
    End Function
    Public Function GetTotalScanInformations(ParamArray args() As Object) As String
        Return Answer(args)
    End Function
    Public Function GetTradeJson(ParamArray args() As Object) As String
        Return Answer(args)
    End Function
    Public Function GetTradeLog(ParamArray args() As Object) As String
        Return Answer(args)
    End Function
    Public Function GetTradeLogCount(ParamArray args() As Object) As String
        Return Answer(args)
    End Function
    Public Function GetTradeLogTFEX(ParamArray args() As Object) As String
        Return Answer(args)
    End Function
    Public Function GetTradeLogTFEXCache(ParamArray args() As Object) As String
        Return Answer(args)
    End Function
    Public Function GetTradeReportSummary(ParamArray args() As Object) As String
        Return Answer(args)
    End Function
    Public Function GetTradelogCache(ParamArray args() As Object) As String
        Return Answer(args)
    End Function
    Public Function GetTradingHours(ParamArray args() As Object) As String
        Return Answer(args)
    End Function
    Public Function GetTradingHours_old(ParamArray args() As Object) As String
        Return Answer(args)
    End Function
    Public Function GetTradingInformation(ParamArray args() As Object) As String
        Return Answer(args)
    End Function
    Public Function GetUploadDownloadTemplate(ParamArray args() As Object) As String
        Return Answer(args)
    End Function
    Public Function GetUrleFinTradeForNorlaNia(ParamArray args() As Object) As String
        Return Answer(args)
    End Function
    Public Function GetUserAccount_i2Trade(ParamArray args() As Object) As String
        Return Answer(args)
    End Function
    Public Function GetUserAccount_i2Trade_Real(ParamArray args() As Object) As String
        Return Answer(args)
    End Function
    Public Function GetUserAuthenAll(ParamArray args() As Object) As String
        Return Answer(args)
    End Function
    Public Function GetUserNewsSource(ParamArray args() As Object) As String
        Return Answer(args)
    End Function
    Public Function GetUserPackage(ParamArray args() As Object) As String
        Return Answer(args)
    End Function
    Public Function GetUserPermission(ParamArray args() As Object) As String
        Return Answer(args)
    End Function
    Public Function GetUserPermissionSmartCloud(ParamArray args() As Object) As String
        Return Answer(args)
    End Function
    Public Function GetValueAnalysis(ParamArray args() As Object) As String
        Return Answer(args)
    End Function
    Public Function GetValueAnalysisDay(ParamArray args() As Object) As String
        Return Answer(args)
    End Function
    Public Function GetValueData(ParamArray args() As Object) As String
        Return Answer(args)
    End Function
    Public Function GetVideoNotification(ParamArray args() As Object) As String
        Return Answer(args)
    End Function
    Public Function GetVolumeAtPrice(ParamArray args() As Object) As String
        Return Answer(args)
    End Function
    Public Function GetVolumeAtPriceNoDateLimit(ParamArray args() As Object) As String
        Return Answer(args)
    End Function
    Public Function GetVolumeAtPriceTFEX(ParamArray args() As Object) As String
        Return Answer(args)
    End Function
    Public Function GetWarrant(ParamArray args() As Object) As String
        Return Answer(args)
    End Function
    Public Function GetWarrantExpireDate(ParamArray args() As Object) As String
        Return Answer(args)
    End Function
    Public Function GetWebSocketIpPortFornorlaNia(ParamArray args() As Object) As String
        Return Answer(args)
    End Function
    Public Function GetXDRanking(ParamArray args() As Object) As String
        Return Answer(args)
    End Function
    Public Function GeteFinAppRefreshNewsTime(ParamArray args() As Object) As String
        Return Answer(args)
    End Function
    Public Function GeteFinLive(ParamArray args() As Object) As String
        Return Answer(args)
    End Function
    Public Function GeteFinSpecial(ParamArray args() As Object) As String
        Return Answer(args)
    End Function
    Public Function GeteInvestorSchedule(ParamArray args() As Object) As String
        Return Answer(args)
    End Function
    Public Function InsertFavoriteSymbol(ParamArray args() As Object) As String
        Return Answer(args)
    End Function
    Public Function InsertFavoriteSymbolList(ParamArray args() As Object) As String
        Return Answer(args)
    End Function
    Public Function InsertLogToCassandra(ParamArray args() As Object) As String
        Return Answer(args)
    End Function
    Public Function KeepLogFundRanking(ParamArray args() As Object) As String
        Return Answer(args)
    End Function
    Public Function KeepLogUserUsageCache(ParamArray args() As Object) As String
        Return Answer(args)
    End Function
    Public Function Log_NorlaNiaUserUsage(ParamArray args() As Object) As String
        Return Answer(args)
    End Function
    Public Function LogoutFormeFinSmartPortal(ParamArray args() As Object) As String
        Return Answer(args)
    End Function
    Public Function LogouteFinApp(ParamArray args() As Object) As String
        Return Answer(args)
    End Function
    Public Function NormalizeFormatDate(ParamArray args() As Object) As String
        Return Answer(args)
    End Function
    Public Function NormalizeString(ParamArray args() As Object) As String
        Return Answer(args)
    End Function
    Public Function SaveRiskEstimateQuestion(ParamArray args() As Object) As String
        Return Answer(args)
    End Function
    Public Function SaveTemplateGraph(ParamArray args() As Object) As String
        Return Answer(args)
    End Function
    Public Function SaveTemplateGraphNew(ParamArray args() As Object) As String
        Return Answer(args)
    End Function
    Public Function SendMessageBox(ParamArray args() As Object) As String
        Return Answer(args)
    End Function
    Public Function SendMessageBoxForiOS(ParamArray args() As Object) As String
        Return Answer(args)
    End Function
    Public Function SetApplicationData(ParamArray args() As Object) As String
        Return Answer(args)
    End Function
    Public Function SetConditionNotification(ParamArray args() As Object) As String
        Return Answer(args)
    End Function
    Public Function SetContextCacheData(ParamArray args() As Object) As String
        Return Answer(args)
    End Function
    Public Function SetCustomizeTemplateMobile(ParamArray args() As Object) As String
        Return Answer(args)
    End Function
    Public Function SetCustomizeTemplateWindowStartUp(ParamArray args() As Object) As String
        Return Answer(args)
    End Function
    Public Function SetDeviceTokenIdForPushNotification(ParamArray args() As Object) As String
        Return Answer(args)
    End Function
    Public Function SetFlagKETrade(ParamArray args() As Object) As String
        Return Answer(args)
    End Function
    Public Function SetHtml5GeneralConfig(ParamArray args() As Object) As String
        Return Answer(args)
    End Function
    Public Function SetHtml5IdentificationUserId(ParamArray args() As Object) As String
        Return Answer(args)
    End Function
    Public Function SetHtml5StandardTemplate(ParamArray args() As Object) As String
        Return Answer(args)
    End Function
    Public Function SetLogoutAppeFinanceH(ParamArray args() As Object) As String
        Return Answer(args)
    End Function
    Public Function SetReceiveNotification(ParamArray args() As Object) As String
        Return Answer(args)
    End Function
    Public Function SetSupportSymbolPrefix(ParamArray args() As Object) As String
        Return Answer(args)
    End Function
    Public Function SetTemplateHTML5(ParamArray args() As Object) As String
        Return Answer(args)
    End Function
    Public Function SetValueAutorun(ParamArray args() As Object) As String
        Return Answer(args)
    End Function
    Public Function SettingSmartAlertEmail(ParamArray args() As Object) As String
        Return Answer(args)
    End Function
    Public Function StampLogUserSTI(ParamArray args() As Object) As String
        Return Answer(args)
    End Function
    Public Function StampLogUsernorlaNia(ParamArray args() As Object) As String
        Return Answer(args)
    End Function
    Public Function StampSessionLogUser(ParamArray args() As Object) As String
        Return Answer(args)
    End Function
    Public Function StampSessionLogUserSmartCloud(ParamArray args() As Object) As String
        Return Answer(args)
    End Function
    Public Function UnCompressData(ParamArray args() As Object) As String
        Return Answer(args)
    End Function
    Public Function UpdateMoreSettings(ParamArray args() As Object) As String
        Return Answer(args)
    End Function
    Public Function UpdateSuperiorLog(ParamArray args() As Object) As String
        Return Answer(args)
    End Function
    Public Function VerifyeFinAppUser(ParamArray args() As Object) As String
        Return Answer(args)
    End Function
    Public Function VertifyHTML5i2Trade(ParamArray args() As Object) As String
        Return Answer(args)
    End Function
    Public Function VertifyMobileHDi2Trade(ParamArray args() As Object) As String
        Return Answer(args)
    End Function
    Public Function VertifyMobileHDi2TradeForLineCoach(ParamArray args() As Object) As String
        Return Answer(args)
    End Function
    Public Function addFollowing(ParamArray args() As Object) As String
        Return Answer(args)
    End Function
    Public Function getASSETROADE(ParamArray args() As Object) As String
        Return Answer(args)
    End Function
    Public Function getAllBrokerName(ParamArray args() As Object) As String
        Return Answer(args)
    End Function
    Public Function getDailyPriceFund(ParamArray args() As Object) As String
        Return Answer(args)
    End Function
    Public Function getDetailFund(ParamArray args() As Object) As String
        Return Answer(args)
    End Function
    Public Function getFundAutoComplete(ParamArray args() As Object) As String
        Return Answer(args)
    End Function
    Public Function getFundFollowing(ParamArray args() As Object) As String
        Return Answer(args)
    End Function
    Public Function getFundRanking(ParamArray args() As Object) As String
        Return Answer(args)
    End Function
    Public Function getFundTextDetail(ParamArray args() As Object) As String
        Return Answer(args)
    End Function
    Public Function getListAssetAndFundType(ParamArray args() As Object) As String
        Return Answer(args)
    End Function
    Public Function getNotification(ParamArray args() As Object) As String
        Return Answer(args)
    End Function
    Public Function getNotificationFund(ParamArray args() As Object) As String
        Return Answer(args)
    End Function
    Public Function getSelectionRanking(ParamArray args() As Object) As String
        Return Answer(args)
    End Function
    Public Function unFollowing(ParamArray args() As Object) As String
        Return Answer(args)
    End Function
#End Region

End Class
