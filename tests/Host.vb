Imports LicenseCode = AutoprovSharedLibs.Structures.LicenseCode
Imports LicenseCodesPhoneID = AutoprovSharedLibs.Structures.LicenseCodesPhoneID
Imports AutoprovSharedLibs.Structures.Licensing

' The running service (./start) and its database, where the tests write their own data.
Public Class Host
    ''' <summary>
    ''' The service has to be running at this address before the tests start.
    ''' </summary>
    Public Const Url As String = "http://127.0.0.1:8080"
    ''' <summary>
    ''' Both sides hold this key for /licensing: requests are encrypted with it and answers
    ''' decrypted with it.
    ''' </summary>
    Public Const LicensingKey As String = "ENCRYPTION_KEY_PLACEHOLDER"

    Shared Sub New()
        ' Uses the connection string of the first "add" element, so the tests read and write the
        ' same database as the service.
        HelpersObnorelPublic.SQL2.ConnectionString = XDocument.Load("Web.config").Descendants("add").First.Attribute("connectionString").Value
    End Sub

    Public Shared Function NewGUID() As String
        Return Guid.NewGuid.ToString
    End Function

    Public Shared Function Execute(sql As String, ParamArray values() As Object) As Integer
        Return HelpersObnorelPublic.SQL2.Execute(sql, values)
    End Function

    Public Shared Function GetText(pathAndQuery As String) As String
        Using client As New Net.WebClient With {.Encoding = Text.Encoding.UTF8}
            ' Decodes the answer as UTF-8.
            Return client.DownloadString(Url & pathAndQuery)
        End Using
    End Function

    Public Shared Function Post(pathAndQuery As String, body() As Byte) As Byte()
        Using client As New Net.WebClient
            ' Sends the body as POST; an error status from the service throws a WebException here.
            Return client.UploadData(Url & pathAndQuery, body)
        End Using
    End Function

    ' A licensing request as a shop client sends it; the answer read as a T (the Page2018 answers come unencrypted).
    Public Shared Function Licensing(Of T)(request As Request, Optional encrypted As Boolean = True) As T
        ' The request is always encrypted; the encrypted flag applies only to reading the answer.
        Dim answer = Post("/licensing", HelpersObnorelPublic.Data.SerializeObject(request, True, LicensingKey))
        Return HelpersObnorelPublic.Data.DeserializeObject(Of T)(answer, encrypted, LicensingKey)
    End Function

    ' A license created through the service, on a new invoice and article where none is given.
    Public Shared Function CreateLicense(customerGUID As String, Optional invoiceGUID As String = Nothing, Optional articleGUID As String = Nothing, Optional customerNumber As String = "1", Optional quantity As Integer = 1, Optional isActive As Boolean = True) As LicenseCode
        ' Each call gives a new invoice and article unless these are passed, so licenses from
        ' different calls do not match one another.
        Return Licensing(Of LicenseCode)(New Request With {.RequestType = RequestType.CreateCustomerLicenseKey, .ShopCustomerGUID = customerGUID, .ShopInvoiceGUID = If(invoiceGUID, NewGUID()),
            .ArticleGUID = If(articleGUID, NewGUID()), .CustomerNumber = customerNumber, .isActive = isActive, .Quantity = quantity, .LicenseDate = "2026-01-01", .BrandIndex = "2"})
    End Function

    Public Shared Function PhoneIDs(customerGUID As String, licenseKey As String) As IEnumerable(Of String)
        Return Licensing(Of List(Of LicenseCodesPhoneID))(New Request With {.RequestType = RequestType.GetCustomerLicenseKeysPhoneIDs, .ShopCustomerGUID = customerGUID, .LicenseKey = licenseKey}).Select(Function(x) x.GUID)
    End Function

    Public Shared Function AddPhone(licenseKey As String) As String
        Dim phoneGUID = NewGUID()
        ' Written directly to the table, bypassing the service; the PhoneID is made from the GUID,
        ' so it is unique.
        Execute("INSERT INTO shop_licenses_phoneids (GUID, LicenseKey, PhoneID) VALUES (?,?,?)", phoneGUID, licenseKey, "phone-" & phoneGUID)
        Return phoneGUID
    End Function
End Class
