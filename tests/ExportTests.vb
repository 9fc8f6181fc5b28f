Imports AutoprovSharedLibs.Structures

Public Class ExportTests

    ''' <summary>
    ''' The session ID sets the key that both encrypts the request and decrypts the answer;
    ''' SaltKeyMatch defaults to that same key, so a request passes unless the test gives another
    ''' value; the answer is Nothing if it does not decrypt.
    ''' </summary>
    Private Shared Function Export(sessionID As String, Optional importAll As Boolean = True, Optional limit As Integer = 0, Optional saltKeyMatch As String = Nothing, Optional type As Request.RequestType = Request.RequestType.AllShopLicenses) As Response.AllShopLicenses
        Dim key = AutoprovSharedLibs.Helpers.GenerateEncryptionKey(sessionID)
        Dim request As New Request.AllShopLicenses With {.RequestType = type, .SaltKeyMatch = If(saltKeyMatch, key), .Limit = limit, .ImportAll = importAll}
        Dim answer = Host.Post("/licensing/all?sessionid=" & sessionID, HelpersObnorelPublic.Data.SerializeObject(request, True, key))
        Return HelpersObnorelPublic.Data.DeserializeObject(Of Response.AllShopLicenses)(answer, True, key)
    End Function

    <Fact>
    Public Sub ImportAll_ListsTheShopLicensesWithTheirPhoneIDs_LimitCapsTheCount()
        Dim license = Host.CreateLicense(Host.NewGUID())
        Dim phoneGUID = Host.AddPhone(license.LicenseKey)

        ' A fresh session ID works with the key derived from it.
        Dim all = Export(Host.NewGUID())

        Assert.Null(all.Exception)
        Assert.Equal(phoneGUID, Assert.Single(all.LicenseCodes.Single(Function(x) x.LicenseKey = license.LicenseKey).LicenseCodesPhoneIDs).GUID)
        ' A limit of 1 yields exactly one license.
        Assert.Single(Export(Host.NewGUID(), limit:=1).LicenseCodes)
    End Sub

    <Fact>
    Public Sub WithoutImportAll_OnlyTheNamedCustomerNumbers_NoneGivesAnEmptyList()
        ' Removes earlier licenses with these customer numbers, so that the export below starts
        ' with none of them.
        Host.Execute("DELETE FROM shop_licenses WHERE CustomerNumber IN (4060000, 4330871, 4163872, 4162784, 4339609, 4162217)")
        Assert.Empty(Export(Host.NewGUID(), importAll:=False).LicenseCodes)

        ' A number from the list, which the export should include; 4060001, just below, is not in
        ' the list.
        Dim named = Host.CreateLicense(Host.NewGUID(), customerNumber:="4060000")
        Dim other = Host.CreateLicense(Host.NewGUID(), customerNumber:="4060001")

        Dim keys = Export(Host.NewGUID(), importAll:=False).LicenseCodes.Select(Function(x) x.LicenseKey).ToList

        Assert.Contains(named.LicenseKey, keys)
        Assert.DoesNotContain(other.LicenseKey, keys)
    End Sub

    <Fact>
    Public Sub EmptySessionIDOtherSaltKeyOrRequestType_AnswerTheirMessageAndNoLicenses()
        ' An empty session ID, a mismatched salt key, and type 1, which is not a defined member,
        ' are each turned away with their own message.
        Dim answers = {Export(""), Export(Host.NewGUID(), saltKeyMatch:="other"), Export(Host.NewGUID(), type:=CType(1, Request.RequestType))}
        Assert.Equal({"Empty Session ID", "Salt key does not match", "Wrong request type"}, answers.Select(Function(x) x.Exception.Message))
        Assert.All(answers, Sub(x) Assert.Null(x.LicenseCodes))
    End Sub
End Class
