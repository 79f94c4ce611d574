Imports System.Text
Imports OnlineAsset.Libraries.Database
Imports Newtonsoft

Imports System.Web
Imports System.Web.Caching

''' <summary>
''' Serves a user's trading templates as JSON. It reads the user's package and trading rights from
''' the customer and call-center MySQL databases, then picks a per-user template database from a
''' cached connection table and reads or rewrites standard, custom, group and favorite templates
''' there. GetAllNewTemplate, InsertFavoriteTemplate and DeleteFavoriteTemplate each deserialize a
''' JSON string into a nested parameter class, run their queries, and return a serialized result
''' whose status turns True only after every step finishes. Template names pass through
''' CheckArrayFromDatabase and then ReplaceSpecialCharTemplate, so byte columns become TIS-620 text
''' and %nU tokens turn back into characters. Favorites are kept as comma-joined strings, and each
''' change rewrites the whole string.
''' </summary>
Public Class Template
    Public Class RequestCommand
        ''' <summary>
        ''' Shared by every method for connection credentials, database names and DetectErrorMsg
        ''' logging, so each query and each Catch block depends on it being non-Nothing.
        ''' </summary>
        Public _biz As BizDLL = Nothing

        Public oGlobalCulture As System.Globalization.CultureInfo

#Region "public function"

        ''' <summary>
        ''' Finds the user's package id and reports whether that package has the i2Trade option
        ''' switched on. Brokers "88", "79" and "78" resolve the package from active call-center
        ''' subscriptions; any other broker goes through customer_user group_id to
        ''' tbl_trans_customer_package. The result is computed from two flags: the package must list
        ''' feature 302, and its config row named i2Trade must hold "Y". Any exception is logged and
        ''' leaves the flags as they were, so a failure reads as no permission.
        ''' </summary>
        Public Function GetUserTradePermission(ByVal strUser As String, ByVal brokerId As String) As Integer

            Dim bIsTrade As Boolean = False
            Dim strSQL As String = ""
            Dim strGroupId As String = ""
            Dim packageId As Integer = 0
            Dim isI2Tradesubscribe As Boolean = False
            Dim isI2TradeServices As Boolean = False
            Dim isI2Trade2ndVersion As Boolean = False

            Dim dtData As DataTable
            Dim drData As DataRow
            Dim dtData2 As DataTable
            Dim dtData3 As DataTable
            Dim dtData4 As DataTable

            Try
                ' The customer-database connection is opened first and kept for the whole method,
                ' because the feature and config lookups at the end use it even when the package
                ' came from the call-center branch.
                Using db As New MySQLConnector(_biz.strUsername, _biz.strPassword, _biz.strDB_NEWCUSTOMER_IP)



                    ' These three broker ids take the subscription path; every other value,
                    ' including an empty string, takes the group path below.
                    If (brokerId = "88" OrElse brokerId = "79" OrElse brokerId = "78") Then

                        'Check subscription case 2 for Thai broker 
                        strSQL = String.Concat("select service_id as package_id from tbl_trans_subscribe where username='", EscapeSql(strUser), "' and (current_date>=start_date) and (current_date<=end_date) and status_code='A' and product_id<>'17' order by product_id asc;")

                        ' A second connection to the call-center host is opened only for this
                        ' query. The SQL keeps only rows that are active today (start_date through
                        ' end_date), have status 'A', and are not product '17', in ascending
                        ' product_id order.
                        Using dbCallCenter As New MySQLConnector(_biz.strUsername, _biz.strPassword, _biz.strDB_CALLCENTER_IP)
                            Using dtData1 As DataTable = dbCallCenter.ExecuteToDataTable(_biz.strDB_CALLCENTER_NAME, strSQL)
                                If dtData1 IsNot Nothing Then
                                    If (dtData1.Rows.Count > 0) Then
                                        ' Each row overwrites packageId, so without an early exit
                                        ' the last row in product_id order wins. For example, rows
                                        ' 120 and 130 leave packageId = 130.
                                        For Each drData In dtData1.Rows
                                            Select Case brokerId
                                                Case "79", "78"
                                                    packageId = drData("package_id")
                                                    ' For brokers "79" and "78" the loop stops as soon
                                                    ' as service 148 appears, so 148 wins over any later
                                                    ' row. Broker "88" never stops early and keeps the
                                                    ' last row. The string "148" is converted to a
                                                    ' number for the Integer comparison.
                                                    If (packageId = "148") Then
                                                        Exit For
                                                    End If
                                                Case Else
                                                    packageId = drData("package_id")
                                            End Select
                                        Next
                                    End If
                                End If
                            End Using
                        End Using
                    Else

                        ' Takes group_id from the last returned row. If no rows come back,
                        ' strGroupId stays empty and the package lookup is skipped.
                        strSQL = String.Concat("SELECT group_id FROM customer_user WHERE user_id='", EscapeSql(strUser), "'")
                        Using dtData1 As DataTable = db.ExecuteToDataTable(_biz.strDB_NEWCUSTOMER_NAME, strSQL)
                            If dtData1 IsNot Nothing Then
                                If (dtData1.Rows.Count > 0) Then
                                    strGroupId = dtData1.Rows(dtData1.Rows.Count - 1)("group_id").ToString
                                End If
                            End If
                        End Using

                        If (Not strGroupId = "") Then
                            ' strGroupId came from the database and is inserted without EscapeSql.
                            ' When several packages match, the last row's package_id is used.
                            strSQL = String.Concat("SELECT package_id FROM tbl_trans_customer_package where group_id='", strGroupId, "'")
                            Using dtData1 As DataTable = db.ExecuteToDataTable(_biz.strDB_NEWCUSTOMER_NAME, strSQL)
                                If dtData1 IsNot Nothing Then
                                    If (dtData1.Rows.Count > 0) Then
                                        packageId = dtData1.Rows(dtData1.Rows.Count - 1)("package_id")
                                    End If
                                End If
                            End Using
                        End If

                    End If

                    ' A zero packageId means no package was found, and both feature checks are
                    ' skipped, so the method returns 0.
                    If (Not packageId = 0) Then
                        strSQL = String.Concat("SELECT * FROM tbl_trans_package_feature WHERE package_id = ", packageId, " and feature_id = 302")
                        Using dtData1 As DataTable = db.ExecuteToDataTable(_biz.strDB_NEWCUSTOMER_NAME, strSQL)
                            If dtData1 IsNot Nothing Then
                                If (dtData1.Rows.Count > 0) Then
                                    isI2Tradesubscribe = True 'already subscribe trading feature
                                End If
                            End If
                        End Using
                    End If

                    If (isI2Tradesubscribe = True) Then
                        ' Runs only for packages that have feature 302; it reads the i2Trade value
                        ' from that package's config.
                        strSQL = String.Concat("SELECT value FROM tbl_trans_package_config where feature_id='302' and package_id=", packageId, " and name='i2Trade'")
                        Using dtData1 As DataTable = db.ExecuteToDataTable(_biz.strDB_NEWCUSTOMER_NAME, strSQL)
                            If dtData1 IsNot Nothing Then
                                ' Only the last config row counts, and it must be exactly "Y". An
                                ' empty value or "N" leaves isI2TradeServices False.
                                If ((dtData1.Rows.Count > 0) AndAlso (dtData1.Rows(dtData1.Rows.Count - 1)("value") <> "") AndAlso (dtData1.Rows(dtData1.Rows.Count - 1)("value") = "Y")) Then
                                    isI2TradeServices = True 'already subscribe trading feature
                                End If
                            End If
                        End Using
                    End If

                End Using
            Catch ex As Exception
                ' Errors are logged rather than rethrown, so the caller always gets a number back.
                _biz.DetectErrorMsg(ex, String.Concat(System.Reflection.MethodBase.GetCurrentMethod.ToString, " : ", ex.Message))
            End Try

            ' In Visual Basic CInt(True) is -1, so this returns -1 when trading is enabled and 0
            ' otherwise. When GetAllNewTemplate assigns the result to a Boolean, any nonzero value
            ' becomes True.
            Return CInt(isI2TradeServices)
        End Function

        ''' <summary>
        ''' Swaps a fixed set of 34 characters (a space plus Thai letters, marks and digits) for the
        ''' tokens %0U to %33U when direction is toDB, and swaps them back when direction is fromDB.
        ''' Each step is a whole-string Replace, so the two branches are each other's inverse only
        ''' for names that do not already contain such tokens.
        ''' </summary>
        Public Function ReplaceSpecialCharTemplate(ByVal TemplateName As String, ByVal ReplaceDirection As eReplaceSpecialCharTemplate) As String

            Try
                ' The space is replaced first, so "ab c" is stored as "ab%0Uc". A direction value
                ' other than toDB or fromDB returns the input unchanged.
                If ReplaceDirection = eReplaceSpecialCharTemplate.toDB Then
                    TemplateName = TemplateName.Replace(" ", "%0U")
                    TemplateName = TemplateName.Replace("ะ", "%1U")
                    TemplateName = TemplateName.Replace("ั", "%2U")
                    TemplateName = TemplateName.Replace("า", "%3U")
                    TemplateName = TemplateName.Replace("ิ", "%4U")
                    TemplateName = TemplateName.Replace("ี", "%5U")
                    TemplateName = TemplateName.Replace("ึ", "%6U")
                    TemplateName = TemplateName.Replace("ื", "%7U")
                    TemplateName = TemplateName.Replace("ุ", "%8U")
                    TemplateName = TemplateName.Replace("ู", "%9U")
                    TemplateName = TemplateName.Replace("เ", "%10U")
                    TemplateName = TemplateName.Replace("แ", "%11U")
                    TemplateName = TemplateName.Replace("ไ", "%12U")
                    TemplateName = TemplateName.Replace("ใ", "%13U")
                    TemplateName = TemplateName.Replace("โ", "%14U")
                    TemplateName = TemplateName.Replace("ฤ", "%15U")
                    TemplateName = TemplateName.Replace("ๅ", "%16U")
                    TemplateName = TemplateName.Replace("่", "%17U")
                    TemplateName = TemplateName.Replace("้", "%18U")
                    TemplateName = TemplateName.Replace("๊", "%19U")
                    TemplateName = TemplateName.Replace("๋", "%20U")
                    TemplateName = TemplateName.Replace("็", "%21U")
                    TemplateName = TemplateName.Replace("์", "%22U")
                    TemplateName = TemplateName.Replace("ํ", "%23U")
                    TemplateName = TemplateName.Replace("๐", "%24U")
                    TemplateName = TemplateName.Replace("๑", "%25U")
                    TemplateName = TemplateName.Replace("๒", "%26U")
                    TemplateName = TemplateName.Replace("๓", "%27U")
                    TemplateName = TemplateName.Replace("๔", "%28U")
                    TemplateName = TemplateName.Replace("๕", "%29U")
                    TemplateName = TemplateName.Replace("๖", "%30U")
                    TemplateName = TemplateName.Replace("๗", "%31U")
                    TemplateName = TemplateName.Replace("๘", "%32U")
                    TemplateName = TemplateName.Replace("๙", "%33U")
                ElseIf ReplaceDirection = eReplaceSpecialCharTemplate.fromDB Then
                    ' Reverse mapping. Each token ends in "U", so "%1U" never matches inside
                    ' "%10U" to "%19U" ("%1" is followed by "0" there, not "U"). That is why the
                    ' tokens can be undone in ascending order.
                    TemplateName = TemplateName.Replace("%0U", " ")
                    TemplateName = TemplateName.Replace("%1U", "ะ")
                    TemplateName = TemplateName.Replace("%2U", "ั")
                    TemplateName = TemplateName.Replace("%3U", "า")
                    TemplateName = TemplateName.Replace("%4U", "ิ")
                    TemplateName = TemplateName.Replace("%5U", "ี")
                    TemplateName = TemplateName.Replace("%6U", "ึ")
                    TemplateName = TemplateName.Replace("%7U", "ื")
                    TemplateName = TemplateName.Replace("%8U", "ุ")
                    TemplateName = TemplateName.Replace("%9U", "ู")
                    TemplateName = TemplateName.Replace("%10U", "เ")
                    TemplateName = TemplateName.Replace("%11U", "แ")
                    TemplateName = TemplateName.Replace("%12U", "ไ")
                    TemplateName = TemplateName.Replace("%13U", "ใ")
                    TemplateName = TemplateName.Replace("%14U", "โ")
                    TemplateName = TemplateName.Replace("%15U", "ฤ")
                    TemplateName = TemplateName.Replace("%16U", "ๅ")
                    TemplateName = TemplateName.Replace("%17U", "่")
                    TemplateName = TemplateName.Replace("%18U", "้")
                    TemplateName = TemplateName.Replace("%19U", "๊")
                    TemplateName = TemplateName.Replace("%20U", "๋")
                    TemplateName = TemplateName.Replace("%21U", "็")
                    TemplateName = TemplateName.Replace("%22U", "์")
                    TemplateName = TemplateName.Replace("%23U", "ํ")
                    TemplateName = TemplateName.Replace("%24U", "๐")
                    TemplateName = TemplateName.Replace("%25U", "๑")
                    TemplateName = TemplateName.Replace("%26U", "๒")
                    TemplateName = TemplateName.Replace("%27U", "๓")
                    TemplateName = TemplateName.Replace("%28U", "๔")
                    TemplateName = TemplateName.Replace("%29U", "๕")
                    TemplateName = TemplateName.Replace("%30U", "๖")
                    TemplateName = TemplateName.Replace("%31U", "๗")
                    TemplateName = TemplateName.Replace("%32U", "๘")
                    TemplateName = TemplateName.Replace("%33U", "๙")
                End If
            Catch ex As Exception
                ' A Nothing input makes Replace throw. The error is logged and Nothing is
                ' returned, because TemplateName still holds the original value.
                _biz.DetectErrorMsg(ex, String.Concat(System.Reflection.MethodBase.GetCurrentMethod.ToString, " : ", ex.Message))
            End Try
            Return TemplateName
        End Function

        ''' <summary>
        ''' Reads a column as text. Byte-array values, as MySQL returns for binary columns, are
        ''' decoded as TIS-620; any other value is converted with an implicit string conversion.
        ''' Every failure, including a missing column or DBNull, is swallowed and returns "".
        ''' </summary>
        Function CheckArrayFromDatabase(ByVal dr As DataRow, ByVal column_name As String) As String
            Dim result As String = ""
            Try
                ' Only array values take the decoding path. Ordinary string columns skip it.
                If (IsArray(dr(column_name))) Then

                    Dim encoding As System.Text.Encoding()
                    encoding = {System.Text.Encoding.GetEncoding("TIS-620")}
                    ' The encoding array holds one entry. If decoding fails, Continue For simply
                    ' ends the loop and result stays "".
                    For Each e As System.Text.Encoding In encoding
                        Try
                            result = e.GetString(dr(column_name))
                        Catch ex As Exception
                            Continue For
                        End Try
                    Next

                Else
                    ' A DBNull value fails this implicit conversion. The empty Catch below then
                    ' returns "".
                    result = dr(column_name)
                End If
            Catch ex As Exception

            End Try
            Return result
        End Function

        ''' <summary>
        ''' Builds the full template picture for one user and broker in five passes over the user's
        ''' template database. The passes are: custom hotkey overrides, standard templates (with
        ''' lock flags and trade filtering), the user's custom templates, enabled template groups,
        ''' and the favorite lists. Package level, trade permission and the database target are
        ''' resolved first, because the SQL of later passes depends on them. Any exception stops the
        ''' remaining passes and returns JSON with status False and an "ERROR : ..." message, along
        ''' with whatever data was already filled in.
        ''' </summary>
        Public Function GetAllNewTemplate(ByVal strParam As String) As String
            'Declaration 
            Dim strJSON As String = ""
            Dim objResult As New GetAllNewTemplateResult
            Dim sbSQL As New StringBuilder
            Dim strQuery As String = ""
            Dim packagelevel As Integer = 0
            Dim objParam As New GetAllNewTemplateParam
            Dim dtCustomTemplate As New DataTable
            Dim dtStandardTemplate As New DataTable
            Dim dictGroupTemplate As New Dictionary(Of String, GetAllNewTemplateResultItem_GT)
            Dim objDBT As New DataRowTemplate
            Dim dictCustomHotkeys As New Dictionary(Of String, String)
            Dim bIsTrade As Boolean = True

            Try

                ' Malformed JSON throws here and goes straight to the Catch. The result is then
                ' serialized with data still Nothing.
                objParam = Newtonsoft.Json.JsonConvert.DeserializeObject(Of GetAllNewTemplateParam)(strParam)
                'Specials Package ID part 31 - Package ID Check sub product level 
                packagelevel = GetPackageID(objParam.Package)
                'Connection Database Check
                objDBT = GetDatabaseTemplate(objParam.sUserId)
                ' Assigns an Integer to a Boolean, so the earlier -1 becomes True and 0 becomes
                ' False. A False value later hides group 6 templates.
                bIsTrade = GetUserTradePermission(objParam.sUserId, objParam.iBrokerId)
                If objResult.data Is Nothing Then
                    ' data is created up front, so the later passes can assign lists to it without
                    ' checking.
                    objResult.data = New GetAllNewTemplateResultItem
                End If

                ' Connects with the per-user credentials from GetDatabaseTemplate. If that
                ' returned Nothing, reading objDBT.sUserId throws, and the error JSON is returned.
                Using db As New MySQLConnector(objDBT.sUserId, objDBT.sPassword, objDBT.sHost)

                    'Part1 for change from ID to Name and Call Hotkeys String from Database
                    sbSQL.Length = 0
                    ' Part 1 reads the user's own hotkey settings for standard templates, joined
                    ' through iHotKeysCode to the hotkey text.
                    sbSQL.Append("SELECT cst.sName, hk.sHotkeys ")
                    sbSQL.Append("FROM tblCustomStdTemplate cst left join tblTemplateHotkey hk on(cst.iHotKeysCode = hk.iHotKeyCode) ")
                    sbSQL.Append("WHERE sUserId = '" & EscapeSql(objParam.sUserId) & "' ")

                    strQuery = sbSQL.ToString.Trim

                    Using dtCustomStdTemplate As DataTable = db.ExecuteToDataTable(objDBT.sDatabase, strQuery)
                        If dtCustomStdTemplate IsNot Nothing Then
                            If dtCustomStdTemplate.Rows.Count > 0 Then
                                For Each dww As DataRow In dtCustomStdTemplate.Rows
                                    ' Names are decoded twice in this order: bytes to TIS-620
                                    ' text, then %nU tokens back to characters. Part 2 decodes the
                                    ' same way, so the dictionary keys match the standard template
                                    ' names compared there.
                                    Dim templateName = ReplaceSpecialCharTemplate(CheckArrayFromDatabase(dww, "sName"), eReplaceSpecialCharTemplate.fromDB)
                                    If dictCustomHotkeys Is Nothing Then
                                        dictCustomHotkeys = New Dictionary(Of String, String)
                                    End If
                                    ' Add throws on a repeated name, which sends the whole call to
                                    ' the Catch. The hotkey ToString turns a missing join (DBNull)
                                    ' into "".
                                    dictCustomHotkeys.Add(templateName, dww("sHotkeys").ToString)
                                Next
                            End If
                        End If
                    End Using

                    'Part 2 for StandardTemplate case
                    sbSQL.Length = 0
                    ' Part 2 lists enabled standard templates with their privilege level, default
                    ' flag and default hotkeys.
                    sbSQL.Append("SELECT std.sName, std.sDescription, std.iPrivilagePackage, std.bIsDefault, hk.sHotkeys, ")
                    ' bIsLock is 1 when the template's privilege is at or below the caller's
                    ' package level. For example, with packagelevel 3 from "Gold", templates at
                    ' levels 1 to 3 get 1 and a level 4 template gets 0. packagelevel is an
                    ' Integer, so concatenating it into the SQL is fixed-form.
                    sbSQL.Append("(CASE WHEN iPrivilagePackage <= " & packagelevel & " THEN 1 ELSE 0 END) bIsLock ")
                    If bIsTrade = False Then
                        ' Without trade permission, the left join to tblGroupByTemplate for group
                        ' 6, together with the IS NULL filter, drops every standard template that
                        ' belongs to that group.
                        sbSQL.Append("FROM tblStandardTemplate std left join tblTemplateHotkey hk on(std.iHotKeysCode = hk.iHotKeyCode) left join tblGroupByTemplate gt on(std.sName = gt.sTemplateName and gt.iGroupId = 6) ")
                        sbSQL.Append("WHERE gt.iGroupId IS NULL and std.bEnabled = 1 ")
                    Else
                        sbSQL.Append("FROM tblStandardTemplate std left join tblTemplateHotkey hk on(std.iHotKeysCode = hk.iHotKeyCode) ")
                        sbSQL.Append("WHERE bEnabled = 1 ")
                    End If


                    strQuery = sbSQL.ToString.Trim

                    Using dtStandardTemplate1 As DataTable = db.ExecuteToDataTable(objDBT.sDatabase, strQuery)
                        If dtStandardTemplate1 IsNot Nothing Then
                            If dtStandardTemplate1.Rows.Count > 0 Then
                                For Each drx As DataRow In dtStandardTemplate1.Rows
                                    Dim sName = ReplaceSpecialCharTemplate(CheckArrayFromDatabase(drx, "sName"), eReplaceSpecialCharTemplate.fromDB)
                                    Dim item As New GetAllNewTemplateResultItem_ST
                                    With item
                                        .sName = sName
                                        If IsDBNull(drx("sDescription")) = True Then
                                            .sDescription = ""
                                        Else
                                            .sDescription = drx("sDescription")
                                        End If

                                        ' A custom hotkey saved in Part 1 under the same decoded
                                        ' name takes priority over the template's default hotkeys.
                                        If dictCustomHotkeys.ContainsKey(sName) = True Then
                                            .sHotkeys = dictCustomHotkeys.Item(sName)
                                        Else
                                            .sHotkeys = drx("sHotkeys").ToString
                                        End If

                                        ' These columns are cast by implicit conversion to the
                                        ' Integer fields. A DBNull here throws and aborts the
                                        ' whole call.
                                        .iPrivilagePackage = drx("iPrivilagePackage")
                                        .bIsDefault = drx("bIsDefault")
                                        .bIsLock = drx("bIsLock")
                                    End With
                                    ' The list is created only when the first row arrives, so with
                                    ' no rows template stays Nothing and serializes as null
                                    ' instead of [].
                                    If objResult.data.template Is Nothing Then
                                        objResult.data.template = New List(Of GetAllNewTemplateResultItem_ST)
                                    End If
                                    objResult.data.template.Add(item)
                                Next
                            End If
                        End If
                    End Using

                    'Part 3 for CustomTemplate case
                    sbSQL.Length = 0
                    ' Part 3 reads the user's custom templates for this broker. Hotkeys come
                    ' straight from the join, with no override.
                    sbSQL.Append("SELECT ct.sName, ct.sDescription, hk.sHotkeys ")
                    sbSQL.Append("FROM tblCustomTemplate ct left join tblTemplateHotkey hk on(ct.iHotKeysCode = hk.iHotKeyCode) ")
                    sbSQL.Append("WHERE sUserId = '" & EscapeSql(objParam.sUserId) & "' and iBrokerId = '" & EscapeSql(objParam.iBrokerId) & "' ")

                    strQuery = sbSQL.ToString.Trim

                    Using dtCustomTemplate1 As DataTable = db.ExecuteToDataTable(objDBT.sDatabase, strQuery)
                        If dtCustomTemplate1 IsNot Nothing Then
                            If dtCustomTemplate1.Rows.Count > 0 Then
                                For Each drx As DataRow In dtCustomTemplate1.Rows
                                    Dim Template = ReplaceSpecialCharTemplate(CheckArrayFromDatabase(drx, "sName"), eReplaceSpecialCharTemplate.fromDB)
                                    Dim item As New GetAllNewTemplateResultItem_CT
                                    With item
                                        .sName = Template
                                        If IsDBNull(drx("sDescription")) = True Then
                                            .sDescription = ""
                                        Else
                                            .sDescription = drx("sDescription")
                                        End If
                                        .sHotkeys = drx("sHotkeys").ToString
                                    End With
                                    ' As with template, customTemplate stays Nothing when the user
                                    ' has no custom templates.
                                    If objResult.data.customTemplate Is Nothing Then
                                        objResult.data.customTemplate = New List(Of GetAllNewTemplateResultItem_CT)
                                    End If
                                    objResult.data.customTemplate.Add(item)
                                Next
                            End If
                        End If
                    End Using

                    'Part 4 for GroupTemplate case
                    sbSQL.Length = 0
                    ' Part 4 pairs each enabled group with one template name per row. Without
                    ' trade permission, the self-join on group 6 removes every template name that
                    ' also belongs to group 6, from all groups.
                    If bIsTrade = False Then
                        sbSQL.Append("SELECT gt.id, gt.sName, gt.sDescription, gbt1.sTemplateName ")
                        sbSQL.Append("FROM tblGroupByTemplate gbt1 LEFT JOIN tblGroupByTemplate gbt2 ON gbt1.sTemplateName = gbt2.sTemplateName AND gbt2.iGroupId = 6 LEFT JOIN tblGroupTemplate gt on(gt.id = gbt1.iGroupId) ")
                        sbSQL.Append("WHERE gbt2.iGroupId IS NULL and gt.bEnabled = 1 ")
                    Else
                        sbSQL.Append("SELECT gt.id, gt.sName, gt.sDescription, gbt.sTemplateName ")
                        sbSQL.Append("FROM tblGroupTemplate gt join tblGroupByTemplate gbt on(gt.id = gbt.iGroupId) ")
                        sbSQL.Append("WHERE gt.bEnabled = 1 ")
                    End If


                    strQuery = sbSQL.ToString.Trim

                    Using dtGroupTemplate As DataTable = db.ExecuteToDataTable(objDBT.sDatabase, strQuery)
                        If dtGroupTemplate IsNot Nothing Then
                            If dtGroupTemplate.Rows.Count > 0 Then
                                Dim stringName As String = ""
                                Dim listStandard As List(Of String)
                                For Each drx As DataRow In dtGroupTemplate.Rows


                                    Dim itemGT As New GetAllNewTemplateResultItem_GT
                                    With itemGT
                                        ' A new group item is built for every row, but only the
                                        ' first row of each id is kept. Later rows for that id
                                        ' only add template names.
                                        .name = ReplaceSpecialCharTemplate(CheckArrayFromDatabase(drx, "sName"), eReplaceSpecialCharTemplate.fromDB)
                                        .description = drx("sDescription")
                                    End With
                                    ' Group rows are keyed by id, so several rows for one group
                                    ' merge into one entry.
                                    If Not dictGroupTemplate.ContainsKey(drx("id")) Then
                                        dictGroupTemplate.Add(drx("id"), itemGT)
                                    End If
                                    ' The templates array is copied into a list, extended and
                                    ' written back. For example, rows (id 5, "A") then (id 5, "B")
                                    ' leave group 5 with templates {"A", "B"}. The If(...) turns a
                                    ' first-time Nothing into an empty array.
                                    listStandard = New List(Of String)(If(dictGroupTemplate(drx("id")).templates, New String() {}))
                                    listStandard.Add(drx("sTemplateName"))
                                    dictGroupTemplate(drx("id")).templates = listStandard.ToArray

                                Next
                                ' Groups come out in the order the dictionary gives its values.
                                ' groupTemplate stays Nothing when no group rows are returned.
                                objResult.data.groupTemplate = New List(Of GetAllNewTemplateResultItem_GT)(dictGroupTemplate.Values).ToArray
                            End If
                        End If
                    End Using

                    'Part 5 for FavoriteTemplate case
                    sbSQL.Length = 0
                    ' Part 5 reads the stored comma-joined favorite lists for this user and
                    ' broker.
                    sbSQL.Append("SELECT sFavoriteCustomTemplateNames, sFavoriteTemplateIds ")
                    sbSQL.Append("FROM tblFavoriteTemplate ")
                    sbSQL.Append("WHERE sUserId = '" & EscapeSql(objParam.sUserId) & "' and iBrokerId = '" & EscapeSql(objParam.iBrokerId) & "' ")

                    strQuery = sbSQL.ToString.Trim

                    Using dtFavoriteTemplate As DataTable = db.ExecuteToDataTable(objDBT.sDatabase, strQuery)
                        If dtFavoriteTemplate IsNot Nothing Then
                            If dtFavoriteTemplate.Rows.Count > 0 Then
                                ' Each row overwrites the arrays, so the last row wins. An empty
                                ' column leaves its array Nothing, not empty. For example, "a,b"
                                ' becomes {"a", "b"}.
                                For Each dr As DataRow In dtFavoriteTemplate.Rows
                                    If dr("sFavoriteCustomTemplateNames").ToString <> "" Then
                                        objResult.data.favoritecustom = dr("sFavoriteCustomTemplateNames").ToString().Split(",")
                                    End If

                                    If dr("sFavoriteTemplateIds").ToString <> "" Then
                                        objResult.data.favoritestandard = dr("sFavoriteTemplateIds").ToString().Split(",")
                                    End If

                                Next
                            End If
                        End If
                    End Using

                    ' Reached only when all five passes finished without an exception.
                    objResult.msg = "Success"
                    objResult.status = True

                End Using
            Catch ex As Exception
                _biz.DetectErrorMsg(ex, String.Concat(System.Reflection.MethodBase.GetCurrentMethod.ToString, " : ", ex.Message))
                ' On failure status stays False and msg holds the method signature and exception
                ' text. Any data already gathered is still serialized.
                objResult.msg = "ERROR : " & System.Reflection.MethodBase.GetCurrentMethod.ToString & " : " & ex.Message
            End Try
            strJSON = Newtonsoft.Json.JsonConvert.SerializeObject(objResult)

            Return strJSON
        End Function

        ''' <summary>
        ''' Adds one template name to the user's standard (Type 0) or custom (any other Type)
        ''' favorite list. When a favorites row already exists, the combined count of both lists is
        ''' checked against the package limit, and the name is appended unless it is already
        ''' present. When no row exists, a new row is inserted holding just this name. Rejections
        ''' return with status False and a message.
        ''' </summary>
        Public Function InsertFavoriteTemplate(ByVal strParam As String) As String
            'Declaration 
            Dim strJSON As String = ""
            Dim objResult As New NonReturnTemplateResult
            Dim sbSQL As New StringBuilder
            Dim strQuery As String = ""
            Dim packagelevel As Integer = 0
            Dim objParam As New InsertFavoriteTemplateParam
            Dim objDBT As New DataRowTemplate
            Dim arrFavTemplateList() As String
            Dim CustomLength As Integer = 0

            Try
                objParam = Newtonsoft.Json.JsonConvert.DeserializeObject(Of InsertFavoriteTemplateParam)(strParam)
                ' The limit comes from package config, then global config, then the default 100.
                packagelevel = GetFavLimitPackage(objParam.sUserId, objParam.iBrokerId)

                'Connection Database Check
                objDBT = GetDatabaseTemplate(objParam.sUserId)


                ' All reads and writes go to the per-user template database chosen by
                ' GetDatabaseTemplate.
                Using db As New MySQLConnector(objDBT.sUserId, objDBT.sPassword, objDBT.sHost)
                    sbSQL.Length = 0
                    sbSQL.Append("SELECT sFavoriteCustomTemplateNames as custom, sFavoriteTemplateIds as standard ")
                    sbSQL.Append("FROM tblFavoriteTemplate ")
                    sbSQL.Append("WHERE sUserId = '" & EscapeSql(objParam.sUserId) & "' and iBrokerId = '" & EscapeSql(objParam.iBrokerId) & "' ")

                    strQuery = sbSQL.ToString.Trim
                    Using dtCustomTemplate As DataTable = db.ExecuteToDataTable(objDBT.sDatabase, strQuery)
                        If dtCustomTemplate IsNot Nothing AndAlso dtCustomTemplate.Rows.Count > 0 Then
                            CustomLength = 0
                            ' Only the last row is used for counting. When both lists are empty
                            ' the count stays 0.
                            If dtCustomTemplate.Rows(dtCustomTemplate.Rows.Count - 1)("custom").ToString() = "" And dtCustomTemplate.Rows(dtCustomTemplate.Rows.Count - 1)("standard").ToString() = "" Then

                            ElseIf dtCustomTemplate.Rows(dtCustomTemplate.Rows.Count - 1)("custom").ToString() <> "" And dtCustomTemplate.Rows(dtCustomTemplate.Rows.Count - 1)("standard").ToString() <> "" Then
                                ' Counting is done by splitting on commas. For example, custom
                                ' "a,b" and standard "x" give 2 + 1 = 3. The branches exist
                                ' because splitting "" gives one empty element, which would count
                                ' as 1.
                                CustomLength = dtCustomTemplate.Rows(dtCustomTemplate.Rows.Count - 1)("custom").ToString().Split(",").Length + dtCustomTemplate.Rows(dtCustomTemplate.Rows.Count - 1)("standard").ToString().Split(",").Length
                            ElseIf dtCustomTemplate.Rows(dtCustomTemplate.Rows.Count - 1)("custom").ToString() = "" And dtCustomTemplate.Rows(dtCustomTemplate.Rows.Count - 1)("standard").ToString() <> "" Then
                                CustomLength = dtCustomTemplate.Rows(dtCustomTemplate.Rows.Count - 1)("standard").ToString().Split(",").Length
                            ElseIf dtCustomTemplate.Rows(dtCustomTemplate.Rows.Count - 1)("custom").ToString() <> "" And dtCustomTemplate.Rows(dtCustomTemplate.Rows.Count - 1)("standard").ToString() = "" Then
                                CustomLength = dtCustomTemplate.Rows(dtCustomTemplate.Rows.Count - 1)("custom").ToString().Split(",").Length
                            End If

                            ' The limit covers standard and custom favorites together. For
                            ' example, with a limit of 3 and the 3 above, the insert is refused.
                            ' Because this check sits inside the existing-row branch, a first
                            ' favorite inserted below is never counted against it.
                            If CustomLength >= packagelevel Then
                                objResult.msg = "Reach Maximum Favorite Templates"
                                ' Jumps past the Catch and the status assignment, so the JSON
                                ' carries this message with status False. Leaving the Using blocks
                                ' this way still disposes the table and the connection.
                                GoTo Exit_Function
                            End If


                            For Each dwb As DataRow In dtCustomTemplate.Rows
                                sbSQL.Length = 0
                                If objParam.Type = 0 Then
                                    If dwb("standard") = "" Then
                                        sbSQL.Append("UPDATE tblFavoriteTemplate SET sFavoriteTemplateIds = '" & EscapeSql(objParam.Template) & "', tLastUpdate = now() WHERE sUserId = '" & EscapeSql(objParam.sUserId) & "' and iBrokerId = '" & EscapeSql(objParam.iBrokerId) & "' ")
                                    Else
                                        ' Wraps every item in quotes so the search below matches
                                        ' whole names. For example, "10,110" becomes "'10','110'",
                                        ' which splits into {"'10'", "'110'"}, and searching for
                                        ' "'10'" matches only the first item.
                                        Dim strFavTemplateList As String = String.Concat("'", dwb("standard").ToString.Replace(",", "','"), "'")
                                        arrFavTemplateList = strFavTemplateList.Split(",")
                                        Dim intCheckFav = Array.FindIndex(arrFavTemplateList, Function(s) s.Contains("'" & objParam.Template & "'"))

                                        If intCheckFav = -1 Then
                                            ' Appends with a comma to the stored string as it was
                                            ' read. The UPDATE targets every row for this user and
                                            ' broker.
                                            sbSQL.Append("UPDATE tblFavoriteTemplate SET sFavoriteTemplateIds = '" & EscapeSql(dwb("standard").ToString()) & "," & EscapeSql(objParam.Template) & "', tLastUpdate = now() WHERE sUserId = '" & EscapeSql(objParam.sUserId) & "' and iBrokerId = '" & EscapeSql(objParam.iBrokerId) & "' ")
                                        Else
                                            objResult.msg = "Already Favorite this Template"
                                            GoTo Exit_Function
                                        End If
                                    End If
                                Else
                                    ' The custom branch does the same as the standard branch, but
                                    ' against sFavoriteCustomTemplateNames.
                                    If dwb("custom") = "" Then
                                        sbSQL.Append("UPDATE tblFavoriteTemplate SET sFavoriteCustomTemplateNames = '" & EscapeSql(objParam.Template) & "', tLastUpdate = now() WHERE sUserId = '" & EscapeSql(objParam.sUserId) & "' and iBrokerId = '" & EscapeSql(objParam.iBrokerId) & "' ")
                                    Else
                                        Dim strCustomTemplateList As String = String.Concat("'", dwb("custom").ToString.Replace(",", "','"), "'")
                                        arrFavTemplateList = strCustomTemplateList.Split(",")
                                        Dim intCheckFav = Array.FindIndex(arrFavTemplateList, Function(s) s.Contains("'" & objParam.Template & "'"))

                                        If intCheckFav = -1 Then
                                            sbSQL.Append("UPDATE tblFavoriteTemplate SET sFavoriteCustomTemplateNames = '" & EscapeSql(dwb("custom").ToString()) & "," & EscapeSql(objParam.Template) & "', tLastUpdate = now() WHERE sUserId = '" & EscapeSql(objParam.sUserId) & "' and iBrokerId = '" & EscapeSql(objParam.iBrokerId) & "' ")
                                        Else
                                            objResult.msg = "Already Favorite this Template"
                                            GoTo Exit_Function
                                        End If
                                    End If
                                End If
                                strQuery = sbSQL.ToString.Trim
                                ' Runs once per returned row. Each UPDATE rewrites the matching
                                ' rows as a whole.
                                db.ExecuteNoQuery(objDBT.sDatabase, strQuery)
                            Next
                        Else
                            ' No favorites row yet: a new row is created with the name in the
                            ' column for its Type and "" in the other.
                            sbSQL.Length = 0
                            If objParam.Type = 0 Then
                                sbSQL.Append("INSERT INTO tblFavoriteTemplate(sUserId,iBrokerId,sFavoriteCustomTemplateNames,sFavoriteTemplateIds,tCreatedDate,tLastUpdate) VALUES ('" & EscapeSql(objParam.sUserId) & "','" & EscapeSql(objParam.iBrokerId) & "','','" & EscapeSql(objParam.Template) & "',now(),now()) ")
                            Else
                                sbSQL.Append("INSERT INTO tblFavoriteTemplate(sUserId,iBrokerId,sFavoriteCustomTemplateNames,sFavoriteTemplateIds,tCreatedDate,tLastUpdate) VALUES ('" & EscapeSql(objParam.sUserId) & "','" & EscapeSql(objParam.iBrokerId) & "','" & EscapeSql(objParam.Template) & "','',now(),now()) ")
                            End If

                            strQuery = sbSQL.ToString.Trim
                            db.ExecuteNoQuery(objDBT.sDatabase, strQuery)
                        End If
                    End Using


                    objResult.msg = "Success"
                    objResult.status = True

                End Using
            Catch ex As Exception
                _biz.DetectErrorMsg(ex, String.Concat(System.Reflection.MethodBase.GetCurrentMethod.ToString, " : ", ex.Message))
                objResult.msg = "ERROR : " & System.Reflection.MethodBase.GetCurrentMethod.ToString & " : " & ex.Message
            End Try

' Target of the early exits above. It only serializes whatever objResult holds at that point.
Exit_Function:

            strJSON = Newtonsoft.Json.JsonConvert.SerializeObject(objResult)

            Return strJSON
        End Function

        ''' <summary>
        ''' Removes one template name from the user's standard (Type 0) or custom favorite list and
        ''' writes the rest back as a comma-joined string. If the name is not in the list, the list
        ''' is written back unchanged and the call still reports Success. A user with no favorites
        ''' row runs no query and also reports Success.
        ''' </summary>
        Public Function DeleteFavoriteTemplate(ByVal strParam As String) As String
            'Declaration 
            Dim strJSON As String = ""
            Dim objResult As New NonReturnTemplateResult
            Dim sbSQL As New StringBuilder
            Dim strQuery As String = ""
            Dim objParam As New InsertFavoriteTemplateParam
            Dim objDBT As New DataRowTemplate
            Dim arrFavTemplateList() As String
            Dim strFavTemplateList As String
            Dim stringToinsert As String

            Try
                ' Uses InsertFavoriteTemplateParam, so the JSON may carry the same fields as an
                ' insert. Package is ignored here.
                objParam = Newtonsoft.Json.JsonConvert.DeserializeObject(Of InsertFavoriteTemplateParam)(strParam)
                'Connection Database Check
                objDBT = GetDatabaseTemplate(objParam.sUserId)

                Using db As New MySQLConnector(objDBT.sUserId, objDBT.sPassword, objDBT.sHost)
                    sbSQL.Length = 0
                    sbSQL.Append("SELECT sFavoriteCustomTemplateNames as custom, sFavoriteTemplateIds as standard ")
                    sbSQL.Append("FROM tblFavoriteTemplate ")
                    sbSQL.Append("WHERE sUserId = '" & EscapeSql(objParam.sUserId) & "' and iBrokerId = '" & EscapeSql(objParam.iBrokerId) & "' ")

                    strQuery = sbSQL.ToString.Trim
                    Using dtCustomTemplate As DataTable = db.ExecuteToDataTable(objDBT.sDatabase, strQuery)
                        If dtCustomTemplate IsNot Nothing Then
                            If dtCustomTemplate.Rows.Count > 0 Then
                                For Each dwb As DataRow In dtCustomTemplate.Rows
                                    sbSQL.Length = 0
                                    If objParam.Type = 0 Then
                                        ' An empty list has nothing to remove, so the row is
                                        ' skipped without an update.
                                        If dwb("standard") = "" Then
                                            GoTo NextLoop
                                        Else

                                            ' Items are wrapped in quotes the same way as in
                                            ' InsertFavoriteTemplate, so only a whole-name match
                                            ' is found.
                                            strFavTemplateList = String.Concat("'", dwb("standard").ToString.Replace(",", "','"), "'")
                                            arrFavTemplateList = strFavTemplateList.Split(",")
                                            Dim intCheckFav = Array.FindIndex(arrFavTemplateList, Function(s) s.Contains("'" & objParam.Template & "'"))
                                            If Not intCheckFav = -1 Then
                                                ' RemoveAt takes the array ByRef and shrinks it by
                                                ' one. When the last item is removed, the array
                                                ' becomes empty.
                                                RemoveAt(arrFavTemplateList, intCheckFav)
                                            End If

                                            ' An empty array after removal clears the column to ''
                                            ' rather than writing quotes.
                                            If arrFavTemplateList.Length = 0 Then
                                                sbSQL.Length = 0
                                                sbSQL.Append("UPDATE tblFavoriteTemplate SET sFavoriteTemplateIds = '', tLastUpdate = now() WHERE sUserId = '" & EscapeSql(objParam.sUserId) & "' and iBrokerId = '" & EscapeSql(objParam.iBrokerId) & "' ")
                                                strQuery = sbSQL.ToString.Trim
                                                db.ExecuteNoQuery(objDBT.sDatabase, strQuery)
                                            Else
                                                stringToinsert = String.Join(",", arrFavTemplateList)
                                                ' Joins the remaining items, drops the outer quotes
                                                ' and turns "','" back into commas. For example,
                                                ' {"'a'", "'c'"} gives "'a','c'", then "a','c", then
                                                ' "a,c".
                                                stringToinsert = stringToinsert.Substring(1, stringToinsert.Length - 2).Replace("','", ",")
                                                sbSQL.Length = 0
                                                sbSQL.Append("UPDATE tblFavoriteTemplate SET sFavoriteTemplateIds = '" & EscapeSql(stringToinsert) & "', tLastUpdate = now() WHERE sUserId = '" & EscapeSql(objParam.sUserId) & "' and iBrokerId = '" & EscapeSql(objParam.iBrokerId) & "' ")
                                                strQuery = sbSQL.ToString.Trim
                                                db.ExecuteNoQuery(objDBT.sDatabase, strQuery)
                                            End If

                                        End If
                                    Else
                                        ' The custom branch mirrors the standard one, but against
                                        ' sFavoriteCustomTemplateNames.
                                        If dwb("custom") = "" Then
                                            GoTo NextLoop
                                        Else
                                            strFavTemplateList = String.Concat("'", dwb("custom").ToString.Replace(",", "','"), "'")
                                            arrFavTemplateList = strFavTemplateList.Split(",")
                                            Dim intCheckFav = Array.FindIndex(arrFavTemplateList, Function(s) s.Contains("'" & objParam.Template & "'"))
                                            If Not intCheckFav = -1 Then
                                                RemoveAt(arrFavTemplateList, intCheckFav)
                                            End If
                                            If arrFavTemplateList.Length = 0 Then
                                                sbSQL.Length = 0
                                                sbSQL.Append("UPDATE tblFavoriteTemplate SET sFavoriteCustomTemplateNames = '', tLastUpdate = now() WHERE sUserId = '" & EscapeSql(objParam.sUserId) & "' and iBrokerId = '" & EscapeSql(objParam.iBrokerId) & "' ")
                                                strQuery = sbSQL.ToString.Trim
                                                db.ExecuteNoQuery(objDBT.sDatabase, strQuery)
                                            Else
                                                stringToinsert = String.Join(",", arrFavTemplateList)
                                                stringToinsert = stringToinsert.Substring(1, stringToinsert.Length - 2).Replace("','", ",")
                                                sbSQL.Length = 0
                                                sbSQL.Append("UPDATE tblFavoriteTemplate SET sFavoriteCustomTemplateNames = '" & EscapeSql(stringToinsert) & "', tLastUpdate = now() WHERE sUserId = '" & EscapeSql(objParam.sUserId) & "' and iBrokerId = '" & EscapeSql(objParam.iBrokerId) & "' ")
                                                strQuery = sbSQL.ToString.Trim
                                                db.ExecuteNoQuery(objDBT.sDatabase, strQuery)
                                            End If

                                        End If
                                    End If
' Target of the empty-list skips. It moves on to the next row.
NextLoop:
                                Next
                            End If
                        End If
                    End Using


                    ' Set after all rows are processed, including when nothing was found to
                    ' delete.
                    objResult.msg = "Success"
                    objResult.status = True

                End Using
            Catch ex As Exception
                _biz.DetectErrorMsg(ex, String.Concat(System.Reflection.MethodBase.GetCurrentMethod.ToString, " : ", ex.Message))
                objResult.msg = "ERROR : " & System.Reflection.MethodBase.GetCurrentMethod.ToString & " : " & ex.Message
            End Try

Exit_Function:

            strJSON = Newtonsoft.Json.JsonConvert.SerializeObject(objResult)

            Return strJSON
        End Function

        ''' <summary>
        ''' Removes the element at index by shifting later elements left one place and then
        ''' shrinking the array. For example, {a, b, c} at index 1 becomes {a, c}. A one-element
        ''' array at index 0 becomes an empty array (ReDim to upper bound -1), which is the Length =
        ''' 0 case the delete code checks.
        ''' </summary>
        Sub RemoveAt(Of T)(ByRef a() As T, ByVal index As Integer)
            ' Copies UBound - index elements. That count is 0 when index is the last position, so
            ' nothing moves.
            Array.Copy(a, index + 1, a, index, UBound(a) - index)
            ReDim Preserve a(UBound(a) - 1)
        End Sub

#End Region


#Region "private function"

        ''' <summary>
        ''' Maps a package name to a level by case-insensitive substring tests, in a fixed order:
        ''' "gold" gives 3, "silver" gives 2, "platinum" or "all" gives 4, and anything else gives
        ''' 1. The first match wins, so a name containing both "gold" and "platinum" gets 3. A
        ''' Nothing name throws, and the caller's Catch handles it.
        ''' </summary>
        Function GetPackageID(ByVal Package As String) As Integer
            Dim packagelevel As Integer = 1
            If InStr(Package.ToLower, "gold", CompareMethod.Text) > 0 Then
                packagelevel = 3
            ElseIf InStr(Package.ToLower, "silver", CompareMethod.Text) > 0 Then
                packagelevel = 2
            ElseIf InStr(Package.ToLower, "platinum", CompareMethod.Text) > 0 OrElse InStr(Package.ToLower, "all", CompareMethod.Text) > 0 Then
                packagelevel = 4
            Else
                packagelevel = 1
            End If

            Return packagelevel
        End Function

        ''' <summary>
        ''' Returns the maximum number of favorite templates the user may hold. The package is
        ''' resolved the same way as in GetUserTradePermission; then the package's
        ''' LIMIT_FAVORITE_TEMPLATE_NUMBER under feature 84 is read, with the feature-wide value as
        ''' a fallback. brokerId defaults to "", which takes the group path.
        ''' </summary>
        Function GetFavLimitPackage(ByVal strUser As String, Optional ByVal brokerId As String = "") As Integer
            Dim bln As Boolean = False

            ' The default limit of 100 holds when neither config table has a row, and also when an
            ' exception stops the lookups early.
            Dim limitnumber As Integer = 100
            Dim strSQL As String = ""
            Dim strGroupId As String = ""

            Dim packageId As Integer = 0

            Dim drData As DataRow

            Try
                Using db As New MySQLConnector(_biz.strUsername, _biz.strPassword, _biz.strDB_NEWCUSTOMER_IP)

                    ' The subscription path is the same as in GetUserTradePermission, including
                    ' the stop at service 148 for brokers "79" and "78".
                    If (brokerId = "88" OrElse brokerId = "79" OrElse brokerId = "78") Then

                        'Check subscription case 2 for Thai broker 
                        strSQL = String.Concat("select service_id as package_id from tbl_trans_subscribe where username='", EscapeSql(strUser), "' and (current_date>=start_date) and (current_date<=end_date) and status_code='A' and product_id<>'17' order by product_id asc;")

                        Using dbCallCenter As New MySQLConnector(_biz.strUsername, _biz.strPassword, _biz.strDB_CALLCENTER_IP)
                            Using dtData1 As DataTable = dbCallCenter.ExecuteToDataTable(_biz.strDB_CALLCENTER_NAME, strSQL)
                                If dtData1 IsNot Nothing Then
                                    If (dtData1.Rows.Count > 0) Then
                                        For Each drData In dtData1.Rows
                                            Select Case brokerId
                                                Case "79", "78"
                                                    packageId = drData("package_id")
                                                    If (packageId = "148") Then
                                                        Exit For
                                                    End If
                                                Case Else
                                                    packageId = drData("package_id")
                                            End Select
                                        Next
                                    End If
                                End If
                            End Using
                        End Using
                    Else


                        strSQL = String.Concat("SELECT group_id FROM customer_user WHERE user_id='", EscapeSql(strUser), "'")
                        Using dtData1 As DataTable = db.ExecuteToDataTable(_biz.strDB_NEWCUSTOMER_NAME, strSQL)
                            If dtData1 IsNot Nothing Then
                                If (dtData1.Rows.Count > 0) Then
                                    strGroupId = dtData1.Rows(dtData1.Rows.Count - 1)("group_id").ToString
                                End If
                            End If
                        End Using

                        If (Not strGroupId = "") Then
                            strSQL = String.Concat("SELECT package_id FROM tbl_trans_customer_package where group_id='", strGroupId, "'")
                            Using dtData1 As DataTable = db.ExecuteToDataTable(_biz.strDB_NEWCUSTOMER_NAME, strSQL)
                                If dtData1 IsNot Nothing Then
                                    If (dtData1.Rows.Count > 0) Then
                                        packageId = dtData1.Rows(dtData1.Rows.Count - 1)("package_id")
                                    End If
                                End If
                            End Using
                        End If

                    End If

                    If (Not packageId = 0) Then
                        ' Only the last matching row is read. Its value is implicitly converted to
                        ' Integer, and a non-numeric value throws into the Catch.
                        strSQL = String.Concat("SELECT value FROM tbl_trans_package_config where feature_id='84' and package_id=", packageId, " and name='LIMIT_FAVORITE_TEMPLATE_NUMBER'")
                        Using dtData1 As DataTable = db.ExecuteToDataTable(_biz.strDB_NEWCUSTOMER_NAME, strSQL)
                            If dtData1 IsNot Nothing Then
                                If (dtData1.Rows.Count > 0) Then
                                    bln = True
                                    limitnumber = dtData1.Rows(dtData1.Rows.Count - 1)("value")
                                End If
                            End If
                        End Using
                    End If


                    ' bln is True only when the package-level row was found, so the global setting
                    ' is used just when the package has none.
                    If bln = False Then
                        strSQL = String.Concat("SELECT value FROM tbl_trans_feature_config where feature_id='84' and name='LIMIT_FAVORITE_TEMPLATE_NUMBER'")
                        Using dtData1 As DataTable = db.ExecuteToDataTable(_biz.strDB_NEWCUSTOMER_NAME, strSQL)
                            If dtData1 IsNot Nothing Then
                                If (dtData1.Rows.Count > 0) Then
                                    bln = True
                                    limitnumber = dtData1.Rows(dtData1.Rows.Count - 1)("value")
                                End If
                            End If
                        End Using
                    End If

                End Using
            Catch ex As Exception
                _biz.DetectErrorMsg(ex, String.Concat(System.Reflection.MethodBase.GetCurrentMethod.ToString, " : ", ex.Message))
            End Try

            ' limitnumber is already an Integer, so CInt returns it unchanged.
            Return CInt(limitnumber)

        End Function

        ''' <summary>
        ''' Chooses the template database for a user. The prefix of sUserId before the first "-" is
        ''' looked up in tblDatabaseConnection, whose rows are cached by sId. Unknown prefixes fall
        ''' back to entry "98". Returns Nothing for an empty user id or on any error; the callers
        ''' then fail when they read its fields and return their error JSON.
        ''' </summary>
        Function GetDatabaseTemplate(ByVal sUserId As String) As DataRowTemplate

            'Declaration
            Dim dboId As String = ""
            Dim sDB As String = ""
            Dim sbSQL As New StringBuilder
            Dim strSQL As String = ""
            Dim rtnDBT As DataRowTemplate = Nothing
            Dim dict As New Dictionary(Of String, DataRowTemplate)
            ' The cache key is the lower-cased method signature, so all users share one cached
            ' dictionary.
            Dim sKEY As String = System.Reflection.MethodBase.GetCurrentMethod.ToString.Trim.ToLower
            Dim cache_time As Double = 10800
            Try

                If Not sUserId = "" Then
                    ' For example, "12-ABC" gives dboId "12". A user id without "-" uses the whole
                    ' string.
                    dboId = sUserId.Split("-")(0)
                    ' Reads from the ASP.NET cache, so the method only works inside a request with
                    ' HttpContext.Current set. A missed or expired entry yields Nothing and
                    ' triggers a reload.
                    dict = HttpContext.Current.Cache(sKEY)
                    If (dict Is Nothing) Then
                        ' Reload uses the fixed template-master credentials from _biz. The table's
                        ' own credentials are used only for the per-user connections.
                        Using dbmaster As New MySQLConnector(_biz.strDB_TEMPLATE_USERNAME, _biz.strDB_TEMPLATE_PASSWORD, _biz.strDB_TEMPLATE_IP)
                            'Check status also 
                            sbSQL.Length = 0
                            sbSQL.Append("SELECT * ")
                            sbSQL.Append("FROM tblDatabaseConnection ")
                            strSQL = sbSQL.ToString.Trim
                            Using dtmData As DataTable = dbmaster.ExecuteToDataTable(_biz.strDB_TEMPLATE_NAME, strSQL)
                                If dtmData IsNot Nothing AndAlso dtmData.Rows.Count > 0 Then
                                    For Each drr As DataRow In dtmData.Rows
                                        Dim objDBT As New DataRowTemplate
                                        With objDBT
                                            .sHost = drr("sHost")
                                            .iPort = drr("iPort")
                                            .sDatabase = drr("sDatabase")
                                            .sUserId = drr("sUserId")
                                            .sPassword = drr("sPassword")
                                        End With
                                        If dict Is Nothing Then
                                            dict = New Dictionary(Of String, DataRowTemplate)
                                        End If
                                        ' If sId repeats, the first row is kept and later ones are
                                        ' ignored.
                                        If dict.ContainsKey(drr("sId").ToString) = False Then
                                            dict.Add(drr("sId").ToString, objDBT)
                                        End If
                                    Next
                                Else
                                    ' An empty or failed connection table returns the master
                                    ' template database itself. dict stays Nothing in that case,
                                    ' so nothing is cached and the next call queries again.
                                    If rtnDBT Is Nothing Then
                                        rtnDBT = New DataRowTemplate
                                        rtnDBT.sUserId = _biz.strDB_TEMPLATE_USERNAME
                                        rtnDBT.sPassword = _biz.strDB_TEMPLATE_PASSWORD
                                        rtnDBT.sHost = _biz.strDB_TEMPLATE_IP
                                        rtnDBT.sDatabase = _biz.strDB_TEMPLATE_NAME
                                    End If
                                End If
                            End Using
                        End Using
                        If dict Is Nothing = False Then
                            ' Absolute expiry five seconds from now, with no sliding renewal, so
                            ' the table is reloaded at most about every five seconds.
                            HttpContext.Current.Cache.Insert(sKEY, dict, Nothing, DateTime.Now.AddSeconds(5), System.Web.Caching.Cache.NoSlidingExpiration)
                        End If
                    End If
                    If dict Is Nothing = False Then
                        If dict.ContainsKey(dboId) = True Then
                            rtnDBT = dict.Item(dboId)
                        Else
                            ' Item throws KeyNotFoundException if "98" is also absent. The Catch
                            ' then logs it and Nothing is returned.
                            rtnDBT = dict.Item("98")
                        End If
                    End If
                End If
            Catch ex As Exception
                _biz.DetectErrorMsg(ex, String.Concat(System.Reflection.MethodBase.GetCurrentMethod.ToString, " : ", ex.Message))
            End Try

            Return rtnDBT
        End Function

        ''' <summary>
        ''' Makes a value fit inside single-quoted MySQL literals by doubling backslashes and single
        ''' quotes. For example, O'Ne\x becomes O''Ne\\x. Nothing becomes "", so a missing id
        ''' filters on an empty string rather than failing.
        ''' </summary>
        Private Function EscapeSql(ByVal value As String) As String
            If value Is Nothing Then
                Return ""
            End If
            Return value.Replace("\", "\\").Replace("'", "''")
        End Function


#End Region

#Region " Enumeration "

        ''' <summary>
        ''' Picks which way ReplaceSpecialCharTemplate converts: toDB encodes characters into %nU
        ''' tokens, and fromDB decodes them.
        ''' </summary>
        Enum eReplaceSpecialCharTemplate
            toDB = 0
            fromDB = 1
        End Enum

#End Region

        ''' <summary>
        ''' JSON envelope returned by GetAllNewTemplate. status stays False unless every pass
        ''' finished.
        ''' </summary>
        Class GetAllNewTemplateResult
            Public status As Boolean = False
            Public msg As String = ""
            Public data As GetAllNewTemplateResultItem = Nothing
        End Class

        ''' <summary>
        ''' Each member is left Nothing and serializes as null when its pass returned no rows.
        ''' </summary>
        Class GetAllNewTemplateResultItem
            Public template As List(Of GetAllNewTemplateResultItem_ST)
            Public groupTemplate() As GetAllNewTemplateResultItem_GT = Nothing
            Public customTemplate As List(Of GetAllNewTemplateResultItem_CT)
            Public favoritestandard() As String
            Public favoritecustom() As String
        End Class

        ''' <summary>
        ''' One standard template. bIsLock holds the 0/1 computed in SQL from the caller's package
        ''' level.
        ''' </summary>
        Class GetAllNewTemplateResultItem_ST
            Public sName As String = ""
            Public sDescription As String = ""
            Public iPrivilagePackage As Integer = 0
            Public bIsDefault As Integer = 0
            Public sHotkeys As String = ""
            Public bIsLock As Integer = 0
        End Class

        ''' <summary>
        ''' One custom template owned by the user for a given broker.
        ''' </summary>
        Class GetAllNewTemplateResultItem_CT
            Public sName As String = ""
            Public sDescription As String = ""
            Public sHotkeys As String = ""
        End Class

        ''' <summary>
        ''' One template group. templates grows by one name per joined row in GetAllNewTemplate.
        ''' </summary>
        Class GetAllNewTemplateResultItem_GT
            Public name As String = ""
            Public description As String = ""
            Public templates() As String
        End Class

        ''' <summary>
        ''' Request shape for GetAllNewTemplate. Package is only read by GetPackageID, to compute
        ''' the lock level.
        ''' </summary>
        Class GetAllNewTemplateParam
            Public sUserId As String = "" 'DBO + '-' + Clientid that already login
            Public iBrokerId As String = ""
            Public Package As String = ""
        End Class

        ''' <summary>
        ''' Envelope for the favorite insert and delete calls. msg carries Success, a rejection
        ''' reason or an error text.
        ''' </summary>
        Class NonReturnTemplateResult
            Public status As Boolean = False
            Public msg As String = ""
        End Class

        ''' <summary>
        ''' Request shape for both favorite calls. Type 0 selects the standard list and any other
        ''' value selects the custom list.
        ''' </summary>
        Class InsertFavoriteTemplateParam
            Public sUserId As String = "" 'DBO + '-' + Clientid that already login
            Public iBrokerId As String = ""
            Public Package As String = ""
            Public Template As String = ""
            Public Type As Integer = 0 '1 = Custom 0 = Standard
        End Class

        Class DeleteFavoriteTemplateParam
            Public sUserId As String = "" 'DBO + '-' + Clientid that already login
            Public iBrokerId As String = ""
            Public Template As String = ""
            Public Type As Integer = 0 '1 = Custom 0 = Standard
        End Class

        ''' <summary>
        ''' Connection details for one template database, filled from tblDatabaseConnection or from
        ''' the master settings. iPort is copied from the table but not passed to the connector
        ''' here.
        ''' </summary>
        Class DataRowTemplate
            Public sHost As String = ""
            Public iPort As String = ""
            Public sDatabase As String = ""
            Public sUserId As String = ""
            Public sPassword As String = ""
        End Class


#Region "Constructor"
        ''' <summary>
        ''' _biz is always Nothing on a new instance, so the check always passes and biz is stored.
        ''' Passing Nothing makes every later query and error log fail.
        ''' </summary>
        Public Sub New(ByVal biz As BizDLL)
            If _biz Is Nothing Then
                _biz = biz
            End If
        End Sub

#End Region

    End Class

End Class
