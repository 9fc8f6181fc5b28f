Imports LicenseCode = AutoprovSharedLibs.Structures.LicenseCode
Imports AutoprovSharedLibs.Structures.Licensing

Public Class LicensingTests
    ''' <summary>
    ''' xUnit builds a new instance for each test, so each test works with its own customer and sees
    ''' only its own licenses.
    ''' </summary>
    Private ReadOnly customerGUID As String = Host.NewGUID()

    Private Function Ask(Of T)(type As RequestType, request As Request) As T
        request.RequestType = type
        ' Falls back to this test's customer unless the request names one.
        request.ShopCustomerGUID = If(request.ShopCustomerGUID, customerGUID)
        Return Host.Licensing(Of T)(request)
    End Function

    Private Function Keys(type As RequestType) As List(Of String)
        ' Sorted, so the comparisons do not depend on the order of rows.
        Return Ask(Of List(Of LicenseCode))(type, New Request).Select(Function(x) x.LicenseKey).OrderBy(Function(x) x).ToList
    End Function

    Private Function AllShopLicenseCode(licenseKey As String) As LicenseCode
        ' GetAllShopLicenseCodes reads InternCustomerGUID, not ShopCustomerGUID.
        Return Ask(Of List(Of LicenseCode))(RequestType.GetAllShopLicenseCodes, New Request With {.InternCustomerGUID = customerGUID}).Single(Function(x) x.LicenseKey = licenseKey)
    End Function

    <Fact>
    Public Sub Create_ThenReadUpdateAndUnregisterPhone()
        Dim active = Host.CreateLicense(customerGUID, quantity:=2)
        Dim inactive = Host.CreateLicense(customerGUID, isActive:=False)
        ' Created with BrandIndex "2", the license is expected back with ArticleGroup "2".
        Assert.Equal("2 2 True", String.Join(" ", active.Quantity, active.ArticleGroup, active.isActive))
        Dim phoneGUID = Host.AddPhone(active.LicenseKey)

        Assert.Equal({active.LicenseKey, inactive.LicenseKey}.OrderBy(Function(x) x), Keys(RequestType.GetCustomerLicenseKeys_All))
        ' The inactive license is left out here but appears in the _All list above.
        Assert.Equal({active.LicenseKey}, Keys(RequestType.GetCustomerLicenseKeys))
        Assert.Equal({phoneGUID}, Host.PhoneIDs(customerGUID, active.LicenseKey))
        ' A different customer gets no phone IDs for this license.
        Assert.Empty(Host.PhoneIDs(Host.NewGUID(), active.LicenseKey))
        Assert.Equal(phoneGUID, Assert.Single(AllShopLicenseCode(active.LicenseKey).LicenseCodesPhoneIDs).GUID)

        ' Finds the row by customer, invoice and article, not by key.
        Ask(Of Object)(RequestType.UpdateCustomerLicenseCode, New Request With {.ShopInvoiceGUID = active.ShopInvoiceGUID, .ArticleGUID = active.ArticleGUID, .LicenseDate = "2027-01-01", .ValidUntil = "2028-01-01", .Quantity = 9})
        Ask(Of Object)(RequestType.UnregisterPhone, New Request With {.PhoneIdGUID = phoneGUID})
        Dim updated = AllShopLicenseCode(active.LicenseKey)
        ' The last number is the phone count, 0 after unregistering.
        Assert.Equal("2027-01-01 2028-01-01 9 0", String.Join(" ", updated.LicenseDate, updated.ValidUntil, updated.Quantity, updated.LicenseCodesPhoneIDs.Count))
    End Sub

    <Fact>
    Public Sub GetCustomerLicenseKey_FindsTheLicenseOnOneOfTheInvoicesOrCreatesIt()
        Dim license = Host.CreateLicense(customerGUID)
        ' Found through invoiceGUIDs, even though ShopInvoiceGUID is new.
        Dim found = Ask(Of LicenseCode)(RequestType.GetCustomerLicenseKey, New Request With {.ShopInvoiceGUID = Host.NewGUID(), .invoiceGUIDs = New List(Of String) From {license.ShopInvoiceGUID}, .ArticleGUID = license.ArticleGUID})
        ' With a new invoice and no invoiceGUIDs, nothing matches, so a license is created.
        Dim created = Ask(Of LicenseCode)(RequestType.GetCustomerLicenseKey, New Request With {.ShopInvoiceGUID = Host.NewGUID(), .ArticleGUID = license.ArticleGUID, .LicenseDate = "2026-05-01"})

        Assert.Equal(license.LicenseKey, found.LicenseKey)
        Assert.NotEqual(license.LicenseKey, created.LicenseKey)
        Assert.Equal("2026-05-01 True", created.LicenseDate & " " & created.isActive)
    End Sub

    <Fact>
    Public Sub GetCustomerLicenseKey_v2_FindsTheLicenseForOneOfTheArticlesOrCreatesItOnTheFirsts()
        Dim license = Host.CreateLicense(customerGUID)
        Dim invoiceGUIDs As New List(Of String) From {Host.NewGUID(), license.ShopInvoiceGUID}
        ' Matches the second invoice and the second article.
        Dim found = Ask(Of LicenseCode)(RequestType.GetCustomerLicenseKey_v2, New Request With {.invoiceGUIDs = invoiceGUIDs, .articleGUIDs = New List(Of String) From {Host.NewGUID(), license.ArticleGUID}})
        Dim created = Ask(Of LicenseCode)(RequestType.GetCustomerLicenseKey_v2, New Request With {.invoiceGUIDs = invoiceGUIDs, .articleGUIDs = New List(Of String) From {Host.NewGUID()}, .Quantity = 4})

        Assert.Equal(license.LicenseKey, found.LicenseKey)
        Assert.NotEqual(license.LicenseKey, created.LicenseKey)
        ' The created license takes the first invoice GUID in the list.
        Assert.Equal(invoiceGUIDs(0) & " 4 True", String.Join(" ", created.ShopInvoiceGUID, created.Quantity, created.isActive))
    End Sub

    <Fact>
    Public Sub ClearRedondantLicenseCodes_KeepsTheCodesWithPhonesOrElseOne()
        Dim invoiceGUID = Host.NewGUID(), articleGUID = Host.NewGUID(), otherArticleGUID = Host.NewGUID()
        ' Three codes share one invoice and article, and only the second gets a phone.
        Host.CreateLicense(customerGUID, invoiceGUID, articleGUID)
        Dim withPhone = Host.CreateLicense(customerGUID, invoiceGUID, articleGUID)
        Host.AddPhone(withPhone.LicenseKey)
        Host.CreateLicense(customerGUID, invoiceGUID, articleGUID)
        ' Two codes on another article, neither with a phone, so only one of them should remain.
        Dim repeated = {Host.CreateLicense(customerGUID, invoiceGUID, otherArticleGUID), Host.CreateLicense(customerGUID, invoiceGUID, otherArticleGUID)}

        Ask(Of Object)(RequestType.ClearRedondantLicenseCodes, New Request)

        Dim kept = Keys(RequestType.GetCustomerLicenseKeys_All)
        ' One code remains from each group.
        Assert.Equal(2, kept.Count)
        Assert.Contains(withPhone.LicenseKey, kept)
        Assert.Single(repeated, Function(x) kept.Contains(x.LicenseKey))
    End Sub

    <Fact>
    Public Sub EmptyUndecryptableOrCustomerlessRequests_GetAnEmptyAnswer()
        ' An empty body, bytes that do not decrypt, and a request without a customer all get an
        ' empty answer.
        Assert.Empty(Host.Post("/licensing", {}))
        Assert.Empty(Host.Post("/licensing", Text.Encoding.UTF8.GetBytes("not encrypted at all, and long enough")))
        Assert.Empty(Host.Post("/licensing", HelpersObnorelPublic.Data.SerializeObject(New Request With {.RequestType = RequestType.GetCustomerLicenseKeys_All}, True, Host.LicensingKey)))
    End Sub
End Class
