Imports LicenseCode = AutoprovSharedLibs.Structures.LicenseCode
Imports AutoprovSharedLibs.Structures.Licensing

Public Class Page2018Tests
    ''' <summary>
    ''' xUnit creates a new instance of the class for each test, so each test gets its own new
    ''' customer GUID and only sees licenses it created itself.
    ''' </summary>
    Private ReadOnly customerGUID As String = Host.NewGUID()

    ''' <summary>
    ''' Sends one licensing request for this test's customer, carrying the given page data, and
    ''' returns the answer typed as T.
    ''' </summary>
    Private Function Change(Of T)(type As RequestType, data As Page2018Data) As T
        Return Host.Licensing(Of T)(New Request With {.RequestType = type, .ShopCustomerGUID = customerGUID, .v2018data = data}, False)
    End Function

    ''' <summary>
    ''' Joins the four license fields with spaces so that one Assert.Equal checks all of them, for
    ''' example "2027-02-01 2028-02-01 7 False".
    ''' </summary>
    Private Function Values(type As RequestType, data As Page2018Data) As String
        With Change(Of LicenseCode)(type, data)
            Return String.Join(" ", .LicenseDate, .ValidUntil, .Quantity, .isActive)
        End With
    End Function

    <Fact>
    Public Sub UpdateLicense_SetsAll_ModifyQuantityLicenseDateAndSetLicenseActivation_SetTheOneTheyName()
        Dim data As New Page2018Data With {.LicenseKey = Host.CreateLicense(customerGUID).LicenseKey, .LicenseDate = "2027-02-01", .ValidUntil = "2028-02-01", .Quantity = 7, .isActive = False}
        Assert.Equal("2027-02-01 2028-02-01 7 False", Values(RequestType.Page2018_UpdateLicense, data))
        ' Every field now differs from the stored license, so each request below shows which
        ' single field it applies. The calls run against the same license, so each result keeps
        ' the changes made by the calls before it.
        data.LicenseDate = "2030-01-01" : data.ValidUntil = "2031-01-01" : data.Quantity = 5 : data.isActive = True
        Assert.Equal("2027-02-01 2028-02-01 5 False", Values(RequestType.Page2018_ModifyQuantity, data))
        ' ValidUntil stays 2028-02-01 in this call and the next one, because neither request
        ' applies it.
        Assert.Equal("2030-01-01 2028-02-01 5 False", Values(RequestType.Page2018_ModifyLicenseDate, data))
        Assert.Equal("2030-01-01 2028-02-01 5 True", Values(RequestType.Page2018_SetLicenseActivation, data))
    End Sub

    <Fact>
    Public Sub MergeLicenses_AddsQuantitiesMovesPhonesAndRemovesTheMerged()
        ' The quantities 1, 2 and 3 add up to the 6 expected after the merge.
        Dim licenses = {Host.CreateLicense(customerGUID, quantity:=1), Host.CreateLicense(customerGUID, quantity:=2), Host.CreateLicense(customerGUID, quantity:=3)}
        Dim phoneGUIDs = licenses.Select(Function(x) Host.AddPhone(x.LicenseKey)).ToList
        Dim target = licenses(0).LicenseKey

        ' The target key is also in LicenseKeys, so the merge receives the full set, including the
        ' license being kept.
        Dim merged = Change(Of LicenseCode)(RequestType.Page2018_MergeLicenses, New Page2018Data With {.LicenseKey = target, .LicenseKeys = licenses.Select(Function(x) x.LicenseKey).ToList})

        Assert.Equal(6, merged.Quantity)
        ' Both lists are sorted before the comparison, so the order in which the phones were moved
        ' does not matter.
        Assert.Equal(phoneGUIDs.OrderBy(Function(x) x), Host.PhoneIDs(customerGUID, target).OrderBy(Function(x) x))
        ' After the merge, the customer's only license is the target.
        Assert.Equal({target}, Host.Licensing(Of List(Of LicenseCode))(New Request With {.RequestType = RequestType.GetCustomerLicenseKeys_All, .ShopCustomerGUID = customerGUID}).Select(Function(x) x.LicenseKey))
    End Sub

    <Fact>
    Public Sub RemoveLicense_RemovesItAndItsPhoneIDs()
        Dim licenseKey = Host.CreateLicense(customerGUID).LicenseKey
        Host.AddPhone(licenseKey)

        Assert.True(Change(Of Boolean)(RequestType.Page2018_RemoveLicense, New Page2018Data With {.LicenseKey = licenseKey}))
        ' DELETE returns the number of affected rows, so 0 shows that no phone IDs remain for the
        ' removed key.
        Assert.Equal(0, Host.Execute("DELETE FROM shop_licenses_phoneids WHERE LicenseKey=?", licenseKey))
        ' A second removal of the same key answers False because the license no longer exists.
        Assert.False(Change(Of Boolean)(RequestType.Page2018_RemoveLicense, New Page2018Data With {.LicenseKey = licenseKey}))
    End Sub
End Class
