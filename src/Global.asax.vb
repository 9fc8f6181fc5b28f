Imports System.Web.SessionState
Imports System.Web
Imports System.Net.Mail
Imports System.Data
Imports System.Web.Configuration
Imports System.IO

''' <summary>
''' Container for the two licensing endpoints that Global_asax sends "/licensing" and
''' "/licensing/all" to; it holds no state of its own.
''' </summary>
Public Class Global_services_licensing

    ''' <summary>
    ''' Each shared method here reads the body of the current HTTP request, deserializes it with a
    ''' key and writes its answer back as a binary "data.bin" attachment through
    ''' HelpersObnorelPublic.HTTP.ResponseBYTE.
    ''' </summary>
    Public Class Response
        ''' <summary>
        ''' Wraps the current exception as the InnerException of a new one carrying the message, so
        ''' repeated calls build a chain whose outermost message is the latest problem; starting
        ''' from Nothing, the first call yields an exception with no inner one. Because the
        ''' parameter is ByRef, passing a property such as responseData.Exception copies the new
        ''' value back into that property after the call.
        ''' </summary>
        Private Shared Sub AddException(ByRef rootException As Exception, newExceptionMessage As String)
            rootException = New Exception(newExceptionMessage, rootException)
        End Sub
        ''' <summary>
        ''' Decodes a Licensing.Request from the body, picks a Queries2.ShopLicenses call by
        ''' RequestType, serializes that call's result with the same flag and key, and writes it
        ''' out. An empty body, a request that deserializes to Nothing, an empty ShopCustomerGUID,
        ''' an unlisted request type or an action-only request type all end without writing any
        ''' body.
        ''' </summary>
        Public Shared Sub ResponseCustomerLicenseKeys()
            ' The same value both reads the request and writes every response serialized in this
            ' method, so changing it changes both directions at once.
            Dim encryptionKey = "ENCRYPTION_KEY_PLACEHOLDER"
            ' Reads ContentLength bytes from the request stream; an empty result skips everything
            ' below.
            Dim inputBytes() As Byte = HelpersObnorelPublic.InOut.StreamToByteArray(HttpContext.Current.Request.InputStream, HttpContext.Current.Request.ContentLength)
            If inputBytes IsNot Nothing AndAlso inputBytes.Length > 0 Then
                Dim requestData As AutoprovSharedLibs.Structures.Licensing.Request
                requestData = HelpersObnorelPublic.Data.DeserializeObject(Of AutoprovSharedLibs.Structures.Licensing.Request)(inputBytes, True, encryptionKey)

                ' Leaves without writing a body, so the caller's CompleteRequest ends the request
                ' with an empty response.
                If requestData Is Nothing Then Exit Sub

                Dim shopCustomerGUID As String = requestData.ShopCustomerGUID
                ' A VB string comparison treats Nothing as "", so both Nothing and "" fail this
                ' test and any non-empty GUID passes.
                If shopCustomerGUID > "" Then

                    ' Stays Nothing for the action-only cases and for unlisted request types,
                    ' which makes the check after the Select skip writing.
                    Dim outputBytes() As Byte = Nothing

                    ' There is no Case Else, so an unknown RequestType performs no query and
                    ' returns no data.
                    Select Case requestData.RequestType
                        ' Performs the action only; no bytes are produced for the client.
                        Case AutoprovSharedLibs.Structures.Licensing.RequestType.ClearRedondantLicenseCodes
                            Queries2.ShopLicenses.ClearRedondantLicenseCodes(shopCustomerGUID)

                        ' The _All and plain variants both return lists, so both go through
                        ' SerializeList rather than SerializeObject.
                        Case AutoprovSharedLibs.Structures.Licensing.RequestType.GetCustomerLicenseKeys_All
                            Dim licenses = Queries2.ShopLicenses.GetCustomerLicenseKeys_All(shopCustomerGUID)
                            outputBytes = HelpersObnorelPublic.Data.SerializeList(licenses, True, encryptionKey)

                        Case AutoprovSharedLibs.Structures.Licensing.RequestType.GetCustomerLicenseKeys
                            Dim licenses = Queries2.ShopLicenses.GetCustomerLicenseKeys(shopCustomerGUID)
                            outputBytes = HelpersObnorelPublic.Data.SerializeList(licenses, True, encryptionKey)

                        ' Besides the customer GUID, this case also needs requestData.LicenseKey
                        ' to choose the license whose phone IDs are listed.
                        Case AutoprovSharedLibs.Structures.Licensing.RequestType.GetCustomerLicenseKeysPhoneIDs
                            Dim licenseKey = requestData.LicenseKey
                            Dim phoneIDs = Queries2.ShopLicenses.GetCustomerLicenseKeysPhoneIDs(shopCustomerGUID, licenseKey)
                            outputBytes = HelpersObnorelPublic.Data.SerializeList(phoneIDs, True, encryptionKey)

                        ' Returns a single license object, hence SerializeObject; invoiceGUIDs is
                        ' passed along with the single ShopInvoiceGUID.
                        Case AutoprovSharedLibs.Structures.Licensing.RequestType.GetCustomerLicenseKey
                            Dim shopInvoiceGUID As String = requestData.ShopInvoiceGUID
                            Dim articleGUID As String = requestData.ArticleGUID
                            Dim licenseDate As String = requestData.LicenseDate
                            Dim invoiceGUIDs As List(Of String) = requestData.invoiceGUIDs

                            Dim license = Queries2.ShopLicenses.GetCustomerLicenseKey(shopCustomerGUID, shopInvoiceGUID, articleGUID, licenseDate, invoiceGUIDs)
                            outputBytes = HelpersObnorelPublic.Data.SerializeObject(license, True, encryptionKey)

                        ' Identifies the license by the invoiceGUIDs and articleGUIDs lists
                        ' together with customer and invoice numbers, instead of a single invoice
                        ' and article GUID.
                        Case AutoprovSharedLibs.Structures.Licensing.RequestType.GetCustomerLicenseKey_v2
                            Dim customerNumber As String
                            Dim invoiceNumber As String
                            Dim quantity As Integer
                            Dim articleGroup As String
                            Dim schemeGUID As String
                            Dim licenseDate As String
                            Dim validUntil As String

                            Dim firstname As String
                            Dim lastname As String
                            Dim company As String

                            customerNumber = requestData.CustomerNumber
                            invoiceNumber = requestData.InvoiceNumber
                            ' BrandIndex from the request is what is passed as the articleGroup
                            ' argument.
                            articleGroup = requestData.BrandIndex
                            schemeGUID = requestData.SchemeGUID
                            licenseDate = requestData.LicenseDate
                            validUntil = requestData.ValidUntil
                            quantity = requestData.Quantity

                            firstname = requestData.Firstname
                            lastname = requestData.Lastname
                            company = requestData.Company


                            ' Argument order differs from CreateCustomerLicenseKey: here the dates
                            ' come before customerNumber, and quantity follows schemeGUID, just
                            ' ahead of the name fields.
                            Dim license = Queries2.ShopLicenses.GetCustomerLicenseKey_v2(shopCustomerGUID, requestData.invoiceGUIDs, requestData.articleGUIDs, licenseDate, validUntil, customerNumber, invoiceNumber, articleGroup, schemeGUID, quantity, firstname, lastname, company)
                            outputBytes = HelpersObnorelPublic.Data.SerializeObject(license, True, encryptionKey)

                        ' Looks up by InternCustomerGUID rather than shopCustomerGUID, although a
                        ' non-empty shopCustomerGUID is still required to reach this case.
                        Case AutoprovSharedLibs.Structures.Licensing.RequestType.GetAllShopLicenseCodes
                            Dim internCustomerGUID = requestData.InternCustomerGUID
                            Dim licenses = Queries2.ShopLicenses.GetAllShopLicenseCodes(internCustomerGUID)
                            outputBytes = HelpersObnorelPublic.Data.SerializeObject(licenses, True, encryptionKey)


                        Case AutoprovSharedLibs.Structures.Licensing.RequestType.CreateCustomerLicenseKey
                            Dim shopInvoiceGUID As String
                            Dim articleGUID As String
                            Dim customerNumber As String
                            Dim invoiceNumber As String
                            Dim isActive As Boolean
                            Dim quantity As Integer
                            Dim articleGroup As String
                            Dim schemeGUID As String
                            Dim licenseDate As String
                            Dim validUntil As String

                            Dim firstname As String
                            Dim lastname As String
                            Dim company As String

                            shopInvoiceGUID = requestData.ShopInvoiceGUID
                            articleGUID = requestData.ArticleGUID
                            customerNumber = requestData.CustomerNumber
                            invoiceNumber = requestData.InvoiceNumber
                            isActive = requestData.isActive
                            articleGroup = requestData.BrandIndex
                            schemeGUID = requestData.SchemeGUID
                            licenseDate = requestData.LicenseDate
                            validUntil = requestData.ValidUntil
                            quantity = requestData.Quantity

                            firstname = requestData.Firstname
                            lastname = requestData.Lastname
                            company = requestData.Company

                            ' Order here is invoice and article GUIDs, numbers, isActive,
                            ' articleGroup, schemeGUID, both dates, quantity, then names; keep it
                            ' aligned with the Queries2 signature when adding fields.
                            Dim license = Queries2.ShopLicenses.CreateCustomerLicenseKey(shopCustomerGUID, shopInvoiceGUID, articleGUID, customerNumber, invoiceNumber, isActive, articleGroup, schemeGUID, licenseDate, validUntil, quantity, firstname, lastname, company)
                            outputBytes = HelpersObnorelPublic.Data.SerializeObject(license, True, encryptionKey)

                        ' Updates dates and quantity for one invoice and article of the customer;
                        ' like the clear case, it produces no response bytes.
                        Case AutoprovSharedLibs.Structures.Licensing.RequestType.UpdateCustomerLicenseCode
                            Dim shopInvoiceGUID As String = requestData.ShopInvoiceGUID
                            Dim articleGUID As String = requestData.ArticleGUID
                            Dim licenseDate As String = requestData.LicenseDate
                            Dim validUntil As String = requestData.ValidUntil
                            Dim quantity As Integer = requestData.Quantity

                            Queries2.ShopLicenses.UpdateCustomerLicenseCode(shopCustomerGUID, shopInvoiceGUID, articleGUID, licenseDate, validUntil, quantity)

                        ' Only PhoneIdGUID is passed on; the customer GUID gates entry but is not
                        ' used by the call.
                        Case AutoprovSharedLibs.Structures.Licensing.RequestType.UnregisterPhone
                            Dim phoneIdGUID As String = requestData.PhoneIdGUID
                            Queries2.ShopLicenses.UnregisterPhone(phoneIdGUID)

                        ' All Page2018 cases hand over v2018data whole and write the bytes the
                        ' query method returns directly, so the encoding of these answers is
                        ' decided by Queries2, not by encryptionKey here.
                        Case AutoprovSharedLibs.Structures.Licensing.RequestType.Page2018_UpdateLicense
                            Dim v2018data = requestData.v2018data
                            outputBytes = Queries2.ShopLicenses.v2018_UpdateLicense(v2018data)

                        Case AutoprovSharedLibs.Structures.Licensing.RequestType.Page2018_ModifyQuantity
                            Dim v2018data = requestData.v2018data
                            outputBytes = Queries2.ShopLicenses.v2018_ModifyQuantity(v2018data)

                        Case AutoprovSharedLibs.Structures.Licensing.RequestType.Page2018_ModifyLicenseDate
                            Dim v2018data = requestData.v2018data
                            outputBytes = Queries2.ShopLicenses.v2018_ModifyLicenseDate(v2018data)

                        Case AutoprovSharedLibs.Structures.Licensing.RequestType.Page2018_MergeLicenses
                            Dim v2018data = requestData.v2018data
                            outputBytes = Queries2.ShopLicenses.v2018_MergeLicenses(v2018data)

                        Case AutoprovSharedLibs.Structures.Licensing.RequestType.Page2018_SetLicenseActivation
                            Dim v2018data = requestData.v2018data
                            outputBytes = Queries2.ShopLicenses.v2018_SetLicenseActivation(v2018data)

                        Case AutoprovSharedLibs.Structures.Licensing.RequestType.Page2018_RemoveLicense
                            Dim v2018data = requestData.v2018data
                            outputBytes = Queries2.ShopLicenses.v2018_RemoveLicense(v2018data)
                    End Select

                    ' Nothing or a zero-length result means no body is written.
                    If outputBytes IsNot Nothing AndAlso outputBytes.Length > 0 Then
                        HelpersObnorelPublic.HTTP.ResponseBYTE(outputBytes, "data.bin", HelpersObnorelPublic.HTTP.ResponseType.Attachment, Nothing, False)
                    End If

                End If
            End If
        End Sub

        ''' <summary>
        ''' Unlike the endpoint above, this one always writes a response: each problem is recorded
        ''' in responseData.Exception, and the client receives that chain instead of an empty body.
        ''' </summary>
        Public Class DevTemp
            Public Shared Sub ResponseAllShopLicenses()
                Dim responseData As New AutoprovSharedLibs.Structures.Response.AllShopLicenses
                ' An empty sessionid is recorded as an error, but processing continues, and a key
                ' is still derived from the empty value so the error response can be serialized.
                Dim sessionID = HttpContext.Current.Request.QueryString("sessionid")
                If sessionID = "" Then AddException(responseData.Exception, "Empty Session ID")
                ' One derived key serves three purposes: decoding the request, comparing against
                ' SaltKeyMatch and encoding the response.
                Dim encryptionKey = AutoprovSharedLibs.Helpers.GenerateEncryptionKey(sessionID)
                Dim inputStream = HttpContext.Current.Request.InputStream
                ' Errors accumulate rather than stop the method, so several messages can end up
                ' chained on one response.
                If inputStream Is Nothing OrElse inputStream.Length = 0 Then AddException(responseData.Exception, "Empty request data http input stream")
                ' These defaults are used only when the request cannot be read, and in that case
                ' an exception is recorded and the query below is skipped.
                Dim limit = 0
                Dim importAll = False
                Dim inputBytes() As Byte = Nothing
                ' The outer Try covers turning the stream into bytes and the inner one covers
                ' deserialization, so each failure adds its own message.
                Try
                    inputBytes = HelpersObnorelPublic.InOut.StreamToByteArray(inputStream, inputStream.Length)
                    If inputBytes Is Nothing OrElse inputBytes.Length = 0 Then
                        AddException(responseData.Exception, "Empty request data bytes")
                    Else
                        Try
                            Dim requestData = HelpersObnorelPublic.Data.DeserializeObject(Of AutoprovSharedLibs.Structures.Request.AllShopLicenses)(inputBytes, True, encryptionKey)
                            ' A request whose SaltKeyMatch differs from the key derived from
                            ' sessionid is rejected here, even when it deserialized successfully.
                            If requestData.SaltKeyMatch <> encryptionKey Then AddException(responseData.Exception, "Salt key does not match")
                            If requestData.RequestType <> AutoprovSharedLibs.Structures.Request.RequestType.AllShopLicenses Then AddException(responseData.Exception, "Wrong request type")
                            ' Limit and ImportAll are still copied after a failed check, but the
                            ' recorded exception stops them from being used.
                            limit = requestData.Limit
                            importAll = requestData.ImportAll
                        Catch ex As Exception
                            AddException(responseData.Exception, "Could not deserialize request data")
                        End Try
                    End If
                Catch ex As Exception
                    AddException(responseData.Exception, "Empty request data (Unable to convert input stream to bytes)")
                End Try
                ' The database is queried only if no error was recorded; otherwise only the
                ' exception chain goes back.
                If responseData.Exception Is Nothing Then
                    Dim licensesTableName = HelpersAutoprov.DB.GetTableName(AutoprovConsts.dbTables.shop_licenses)
                    ' The base filter keeps only licenses with a non-empty ShopInvoiceGUID.
                    Dim licensesWhereStatement = "LENGTH(ShopInvoiceGUID)>0"
                    ' Without ImportAll, the result is further limited to the fixed set of
                    ' CustomerNumber values listed below.
                    If Not importAll Then
                        licensesWhereStatement &= " AND LENGTH(ShopInvoiceGUID)>0 AND CustomerNumber IN (4060000, 4330871, 4163872, 4162784, 4339609, 4162217)"
                    End If
                    Dim dtLicenses = HelpersObnorelPublic.SQL2.SELECT_FROM_TABLE(licensesTableName, "*", orderBY:=HelpersObnorelPublic.SQL2.OrderBY.ASC, whereStatement:=licensesWhereStatement, limit:=limit)
                    Dim licenses = HelpersObnorelPublic.Data.DataTableToList(Of AutoprovSharedLibs.Structures.LicenseCode)(dtLicenses)
                    ' Collects the license keys so that the phone IDs for all of them can be
                    ' fetched in a single second query.
                    Dim licenseKeys As New ArrayList(licenses.Select(Function(x) x.LicenseKey).ToArray)
                    ' With no licenses the clause is "FALSE", which returns no rows instead of
                    ' building an empty "IN ()" list; with keys A and B and the given separator
                    ' and quote arguments, it reads LicenseKey IN ('A','B').
                    Dim whereLicensePhoneIDs = If(licenseKeys.Count = 0, "FALSE", String.Format("LicenseKey IN ({0})", HelpersObnorelPublic.Common.ArrayToString(licenseKeys, ",", "'", "'")))
                    Dim dtLicensePhoneIDs = HelpersObnorelPublic.SQL2.SELECT_FROM_TABLE(HelpersAutoprov.DB.GetTableName(AutoprovConsts.dbTables.shop_licenses_phoneids), whereLicensePhoneIDs, "")
                    Dim licensePhoneIDs = HelpersObnorelPublic.Data.DataTableToList(Of AutoprovSharedLibs.Structures.LicenseCodesPhoneID)(dtLicensePhoneIDs)
                    ' Attaches the phone IDs to their licenses in memory: each license gets every
                    ' row with an equal LicenseKey, or an empty list when none match, at the cost
                    ' of one scan of licensePhoneIDs per license.
                    For Each x In licenses
                        x.LicenseCodesPhoneIDs = licensePhoneIDs.FindAll(Function(y) y.LicenseKey = x.LicenseKey)
                    Next
                    responseData.LicenseCodes = licenses
                End If
                ' Runs on both the success and the error path, so the client always gets a
                ' serialized AllShopLicenses object.
                Dim outputBytes() As Byte = HelpersObnorelPublic.Data.SerializeObject(responseData, True, encryptionKey)
                HelpersObnorelPublic.HTTP.ResponseBYTE(outputBytes, "data.bin", HelpersObnorelPublic.HTTP.ResponseType.Attachment, Nothing)
            End Sub
        End Class

    End Class

End Class

''' <summary>
''' Serves the web phone client: Handler reads query-string parameters, queries the tables named in
''' DB_Tables through the SQL2 helpers, and answers through the JSON or JSONP writers with the
''' shapes declared in Structures.
''' </summary>
Public Class Global_WebPhoneAPI

    ''' <summary>
    ''' The match is anchored with \A and \z, so the whole string must fit: it must start with a
    ''' letter, a letter number, "_" or "$", and may go on with letters, marks, digits and connector
    ''' punctuation. Nothing yields False; "cb_1" passes, while "1cb" and "a.b" fail.
    ''' </summary>
    Private Shared Function IsJavaScriptIdentifier(name As String) As Boolean
        Return name IsNot Nothing AndAlso System.Text.RegularExpressions.Regex.IsMatch(name, "\A[\p{L}\p{Nl}_$][\p{L}\p{Nl}\p{Mn}\p{Mc}\p{Nd}\p{Pc}_$]*\z")
    End Function

    ''' <summary>
    ''' Builds a script that assigns the JSON to a variable; for the name "res" and a SaveSettings
    ''' with saved True, it writes var res = {"saved":true};. An invalid or missing name throws
    ''' before anything is written.
    ''' </summary>
    Public Shared Sub ResponseJSONPObject(obj As Object, returnObjectName As String)
        If Not IsJavaScriptIdentifier(returnObjectName) Then
            Throw New ArgumentException("Invalid return object name", "returnObjectName")
        End If
        Dim json As String = String.Format("var {0} = {1};", returnObjectName, Newtonsoft.Json.JsonConvert.SerializeObject(obj, Newtonsoft.Json.Formatting.None))

        ' Clear drops any buffered output, and End stops the request, so code after the call in
        ' the caller does not run.
        With HttpContext.Current.Response
            .Clear()
            .Charset = "utf-8"
            .ContentType = "text/javascript"
            .Write(json)
            .End()
        End With
    End Sub

    ''' <summary>
    ''' Same writer as above, but it sends bare JSON with no variable assignment, still labelled
    ''' text/javascript.
    ''' </summary>
    Public Shared Sub ResponseJSONObject(obj As Object)
        Dim json As String = Newtonsoft.Json.JsonConvert.SerializeObject(obj, Newtonsoft.Json.Formatting.None)

        With HttpContext.Current.Response
            .Clear()
            .Charset = "utf-8"
            .ContentType = "text/javascript"
            .Write(json)
            .End()
        End With
    End Sub

    ''' <summary>
    ''' The DB classes take the shape of table rows read through DataRowToGeneric and
    ''' DataTableToList, and the Response classes are what gets serialized back to the client.
    ''' </summary>
    Public Class Structures
        Public Class DB
            ''' <summary>
            ''' Settings holds the XML string that save_settings_audio merges into and get_settings
            ''' returns.
            ''' </summary>
            Public Class WebPhoneAPI_User
                Public Property GUID As String
                Public Property isActive As Boolean
                Public Property firstname As String
                Public Property lastname As String
                Public Property email As String
                Public Property username As String
                Public Property password As String
                Public Property settings As String
            End Class

            Public Class WebPhoneAPI_UserBuddies
                Public Property GUID As String
                Public Property UserGUID As String
                Public Property Enabled As Boolean
                Public Property UniqueIDOfAccount As String
                Public Property BuddyIdentifier As String
                Public Property Description As String
                Public Property PresenceType As Int32
                Public Property BLFRegisterTimer As Int32
                Public Property PresenceRegisterTimer As Int32
                ''' <summary>
                ''' Not read from a stored value in get_settings: it is overwritten there with the
                ''' two timers packed into one number.
                ''' </summary>
                Public Property RegisterTimer As Int32
            End Class

            Public Class WebPhoneAPI_UserLog
                Public Property GUID As String
                Public Property UserGUID As String
                Public Property LoginDate As Date
            End Class

        End Class

        Public Class Response

            ''' <summary>
            ''' When isActive is False, get_settings sends settings as "", and buddies holds only
            ''' rows with Enabled=1.
            ''' </summary>
            Public Class User
                Public Property GUID As String
                Public Property isActive As Boolean
                Public Property settings As String
                Public Property buddies As List(Of DB.WebPhoneAPI_UserBuddies)
            End Class

            Public Class SaveSettings
                Public Property saved As Boolean
            End Class

        End Class

    End Class

    ''' <summary>
    ''' These names are passed to the SQL2 helpers exactly as written, unlike the licensing tables,
    ''' which go through HelpersAutoprov.DB.GetTableName.
    ''' </summary>
    Public Class DB_Tables

        Public Const web_phone_api_users As String = "web_phone_api_users"
        Public Const web_phone_api_users_buddies As String = "web_phone_api_users_buddies"
        Public Const web_phone_api_user_logs As String = "web_phone_api_user_logs"

    End Class

    Public Class Handler
        ''' <summary>
        ''' Returns True for Nothing and for any string with no single quote and no backslash, so
        ''' "O'Brien" fails. Callers format the accepted values straight into quoted WHERE literals.
        ''' </summary>
        Private Shared Function IsSqlSafe(value As String) As Boolean
            Return value Is Nothing OrElse (value.IndexOf("'"c) < 0 AndAlso value.IndexOf("\"c) < 0)
        End Function

        ''' <summary>
        ''' All input comes from the query string. "save_settings_audio" merges audio settings into
        ''' the user's stored XML and answers with JSONP, "get_settings" looks a user up by username
        ''' and password and answers with JSON, and any other type writes nothing.
        ''' </summary>
        Public Shared Sub HandleRequest()

            Dim context As HttpContext = HttpContext.Current

            Dim Type = context.Request.QueryString("type")
            Dim Username = context.Request.QueryString("u")
            Dim Password = context.Request.QueryString("p")
            Dim GUID = context.Request.QueryString("guid")
            Dim Xsettings = context.Request.QueryString("settings")
            Dim ReturnObject = context.Request.QueryString("retObj") ' Name of the javascript object that JSONP should return

            If Type = "save_settings_audio" Then

                ' A missing guid is Nothing, which passes this check and gives the condition
                ' GUID=''.
                If Not IsSqlSafe(GUID) Then Exit Sub

                Dim DBSettingsXML As Xml.XmlDocument = Nothing
                Dim RequestSettingsXML As Xml.XmlDocument = Nothing
                Dim DBSettingsXMLString As String = HelpersObnorelPublic.SQL2.SELECT_SCALAR_FROM_TABLE(Global_WebPhoneAPI.DB_Tables.web_phone_api_users, "settings", String.Format("GUID='{0}'", GUID), GetType(String))
                ' Stored settings that are empty or fail to parse leave DBSettingsXML as Nothing,
                ' which later makes the save report False.
                If DBSettingsXMLString > "" Then
                    Try
                        DBSettingsXML = New Xml.XmlDocument
                        ' With no resolver set, LoadXml fetches no external DTDs or entities.
                        DBSettingsXML.XmlResolver = Nothing
                        DBSettingsXML.LoadXml(DBSettingsXMLString)
                    Catch ex As Exception
                        DBSettingsXML = Nothing
                    End Try
                End If
                ' Request settings that do not parse are treated like absent ones, so no merge
                ' takes place.
                If Xsettings > "" Then
                    RequestSettingsXML = New Xml.XmlDocument
                    RequestSettingsXML.XmlResolver = Nothing
                    Try
                        RequestSettingsXML.LoadXml(Xsettings)
                    Catch ex As Exception
                        RequestSettingsXML = Nothing
                    End Try
                End If

                ' Merging happens only when both documents parsed; the non-short-circuit And is
                ' harmless here because both operands are plain Nothing checks.
                If (DBSettingsXML IsNot Nothing) And (RequestSettingsXML IsNot Nothing) Then

                    ' Appending a missing element requires the stored XML to contain
                    ' root/sip/System; when it lacks that node, the AppendChild call on it throws.
                    Dim DBSystem As Xml.XmlNode = DBSettingsXML.SelectSingleNode("root/sip/System")
                    Dim DBInputAudioDeviceName As Xml.XmlNode = DBSettingsXML.SelectSingleNode("root/sip/System/InputAudioDeviceName")
                    Dim DBOutputAudioDeviceName As Xml.XmlNode = DBSettingsXML.SelectSingleNode("root/sip/System/OutputAudioDeviceName")
                    Dim DBAuxOutputAudioDeviceName As Xml.XmlNode = DBSettingsXML.SelectSingleNode("root/sip/System/AuxOutputAudioDeviceName")
                    Dim DBRingtoneAudioDeviceName As Xml.XmlNode = DBSettingsXML.SelectSingleNode("root/sip/System/RingtoneAudioDeviceName")
                    Dim DBTargetVolumeSettings As Xml.XmlNode = DBSettingsXML.SelectSingleNode("root/sip/System/TargetVolumeSettings")
                    Dim ReqInputAudioDeviceName As Xml.XmlNode = RequestSettingsXML.SelectSingleNode("root/sip/System/InputAudioDeviceName")
                    Dim ReqOutputAudioDeviceName As Xml.XmlNode = RequestSettingsXML.SelectSingleNode("root/sip/System/OutputAudioDeviceName")
                    Dim ReqAuxOutputAudioDeviceName As Xml.XmlNode = RequestSettingsXML.SelectSingleNode("root/sip/System/AuxOutputAudioDeviceName")
                    Dim ReqRingtoneAudioDeviceName As Xml.XmlNode = RequestSettingsXML.SelectSingleNode("root/sip/System/RingtoneAudioDeviceName")
                    Dim ReqTargetVolumeSettings As Xml.XmlNode = RequestSettingsXML.SelectSingleNode("root/sip/System/TargetVolumeSettings")

                    ' The same rule covers all five audio elements: the request value replaces the
                    ' stored InnerXml, an element missing from storage is created under System,
                    ' and elements the request leaves out keep their stored content.
                    If ReqInputAudioDeviceName IsNot Nothing Then
                        If DBInputAudioDeviceName IsNot Nothing Then
                            DBInputAudioDeviceName.InnerXml = ReqInputAudioDeviceName.InnerXml
                        Else
                            Dim newNode = DBSettingsXML.CreateElement("InputAudioDeviceName")
                            newNode.InnerXml = ReqInputAudioDeviceName.InnerXml
                            DBSystem.AppendChild(newNode)
                        End If
                    End If

                    If ReqOutputAudioDeviceName IsNot Nothing Then
                        If DBOutputAudioDeviceName IsNot Nothing Then
                            DBOutputAudioDeviceName.InnerXml = ReqOutputAudioDeviceName.InnerXml
                        Else
                            Dim newNode = DBSettingsXML.CreateElement("OutputAudioDeviceName")
                            newNode.InnerXml = ReqOutputAudioDeviceName.InnerXml
                            DBSystem.AppendChild(newNode)
                        End If
                    End If

                    If ReqAuxOutputAudioDeviceName IsNot Nothing Then
                        If DBAuxOutputAudioDeviceName IsNot Nothing Then
                            DBAuxOutputAudioDeviceName.InnerXml = ReqAuxOutputAudioDeviceName.InnerXml
                        Else
                            Dim newNode = DBSettingsXML.CreateElement("AuxOutputAudioDeviceName")
                            newNode.InnerXml = ReqAuxOutputAudioDeviceName.InnerXml
                            DBSystem.AppendChild(newNode)
                        End If
                    End If

                    If ReqRingtoneAudioDeviceName IsNot Nothing Then
                        If DBRingtoneAudioDeviceName IsNot Nothing Then
                            DBRingtoneAudioDeviceName.InnerXml = ReqRingtoneAudioDeviceName.InnerXml
                        Else
                            Dim newNode = DBSettingsXML.CreateElement("RingtoneAudioDeviceName")
                            newNode.InnerXml = ReqRingtoneAudioDeviceName.InnerXml
                            DBSystem.AppendChild(newNode)
                        End If
                    End If

                    If ReqTargetVolumeSettings IsNot Nothing Then
                        If DBTargetVolumeSettings IsNot Nothing Then
                            DBTargetVolumeSettings.InnerXml = ReqTargetVolumeSettings.InnerXml
                        Else
                            Dim newNode = DBSettingsXML.CreateElement("TargetVolumeSettings")
                            newNode.InnerXml = ReqTargetVolumeSettings.InnerXml
                            DBSystem.AppendChild(newNode)
                        End If
                    End If
                End If

                ' Xsettings now holds the merged stored document rather than the request text, and
                ' this is the value that gets saved.
                Xsettings = HelpersObnorelPublic.XML.Converts.IndentXML(DBSettingsXML)
                Dim fv As New List(Of HelpersObnorelPublic.SQL2.FieldValue)
                fv.Add(New HelpersObnorelPublic.SQL2.FieldValue("settings", Xsettings))
                ' AndAlso means SaveRow runs only when the stored XML parsed; otherwise result is
                ' False and nothing is written. The row is matched on its GUID column.
                Dim result = DBSettingsXML IsNot Nothing AndAlso HelpersObnorelPublic.SQL2.SaveRow(Global_WebPhoneAPI.DB_Tables.web_phone_api_users, fv, "GUID", GUID, False)

                Dim returnResult As New Global_WebPhoneAPI.Structures.Response.SaveSettings
                returnResult.saved = result
                ' retObj must be a valid JavaScript identifier, or ResponseJSONPObject throws
                ' instead of answering.
                ResponseJSONPObject(returnResult, ReturnObject)

            ElseIf Type = "get_settings" Then

                ' And and AndAlso share one precedence level and group left to right, so both
                ' credentials must be non-empty and both must pass IsSqlSafe; otherwise nothing is
                ' written.
                If (Username > "") And (Password > "") AndAlso IsSqlSafe(Username) AndAlso IsSqlSafe(Password) Then

                    Dim whereClause As New ArrayList
                    whereClause.Add(String.Format("username='{0}'", Username))
                    whereClause.Add(String.Format("password='{0}'", Password))
                    Dim strWhereClause As String = HelpersObnorelPublic.Common.ArrayToString(whereClause, " AND ")
                    Dim dtUser As DataRow = HelpersObnorelPublic.SQL2.SELECT_ROW_FROM_TABLE(Global_WebPhoneAPI.DB_Tables.web_phone_api_users, strWhereClause, True)
                    ' A failed login is recognized below by an empty GUID on the returned object.
                    Dim dbUser As Structures.DB.WebPhoneAPI_User = HelpersObnorelPublic.Data.DataRowToGeneric(Of Structures.DB.WebPhoneAPI_User)(dtUser)

                    Dim dbUserBuddies As New List(Of Structures.DB.WebPhoneAPI_UserBuddies)

                    ' Buddies are loaded only for a matched user; otherwise an empty list is
                    ' returned.
                    If Not String.IsNullOrEmpty(dbUser.GUID) Then
                        strWhereClause = String.Format("UserGUID='{0}' AND Enabled=1", dbUser.GUID)
                        Dim dtUserBuddies As DataTable = HelpersObnorelPublic.SQL2.SELECT_FROM_TABLE(Global_WebPhoneAPI.DB_Tables.web_phone_api_users_buddies, strWhereClause, "")
                        dbUserBuddies = HelpersObnorelPublic.Data.DataTableToList(Of Structures.DB.WebPhoneAPI_UserBuddies)(dtUserBuddies)

                        ' Packs two timers into one Int32: BLF in the low 15 bits and presence
                        ' shifted left by 15. For BLF 30 and presence 60, that gives 30 + 60*32768
                        ' = 1966110, and value And 32767 gives back 30 while value >> 15 gives
                        ' back 60. This unpacks correctly only while BLF stays below 32768.
                        dbUserBuddies.ForEach(Sub(x) x.RegisterTimer = (x.BLFRegisterTimer) + (x.PresenceRegisterTimer << 15))

                    End If

                    Dim returnResult As New Structures.Response.User
                    returnResult.GUID = dbUser.GUID
                    returnResult.isActive = dbUser.isActive
                    ' IIf evaluates both arguments and returns Object, which becomes a String
                    ' here; an inactive user still receives GUID, isActive and buddies.
                    returnResult.settings = IIf(dbUser.isActive, dbUser.settings, "")
                    returnResult.buddies = dbUserBuddies

                    ' Plain JSON, so retObj is not used in this branch.
                    ResponseJSONObject(returnResult)

                End If

            End If

        End Sub
    End Class

End Class

' The application that Global.asax names: hands the connection string to the data helpers and sends each request, by path, to its handler.
Public Class Global_asax
    Inherits HttpApplication

    ''' <summary>
    ''' Runs once per application; every handler above relies on the shared SQL2 connection string
    ''' set here from the "shop" entry.
    ''' </summary>
    Sub Application_Start()
        HelpersObnorelPublic.SQL2.ConnectionString = WebConfigurationManager.ConnectionStrings("shop").ConnectionString
    End Sub

    Sub Application_BeginRequest()
        ' Lower-casing makes route matching ignore case, but the match is otherwise exact, so a
        ' trailing slash or any other path falls through to the normal pipeline.
        Select Case Request.Path.ToLower
            Case "/licensing" : Global_services_licensing.Response.ResponseCustomerLicenseKeys()
            Case "/licensing/all" : Global_services_licensing.Response.DevTemp.ResponseAllShopLicenses()
            Case "/webphoneapi" : Global_WebPhoneAPI.Handler.HandleRequest()
            Case Else : Return
        End Select
        ' Skips the rest of the pipeline for the three handled paths; handlers that end the
        ' response with Response.End have already stopped the request before this line.
        CompleteRequest()
    End Sub
End Class
