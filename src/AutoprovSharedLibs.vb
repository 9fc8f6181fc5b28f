' The types that the licensing service shares with its clients.
Public Class AutoprovSharedLibs

    Public Class Helpers
        ' The key of a session's export: the SHA-256 of its ID in hex.
        Public Shared Function GenerateEncryptionKey(sessionID As String) As String
            ' Hashes the UTF-8 bytes of the ID and writes them as 64 uppercase hex characters,
            ' since BitConverter gives "AB-CD-…" and the dashes are removed; a Nothing ID is
            ' hashed as an empty string rather than failing, so client and service derive the same
            ' key from the same session ID.
            Using sha = System.Security.Cryptography.SHA256.Create()
                Return BitConverter.ToString(sha.ComputeHash(Text.Encoding.UTF8.GetBytes(If(sessionID, "")))).Replace("-", "")
            End Using
        End Function
    End Class

    Public Class Structures

        ' One row of shop_licenses, with the phone IDs registered on it where they are asked for.
        Public Class LicenseCode
            Public Property LicenseKey As String
            Public Property ShopCustomerGUID As String
            Public Property ShopInvoiceGUID As String
            Public Property ArticleGUID As String
            Public Property CustomerNumber As String
            Public Property InvoiceNumber As String
            Public Property isActive As Boolean
            Public Property ArticleGroup As String
            Public Property SchemeGUID As String
            ''' <summary>
            ''' Dates travel and are stored as plain strings, exactly as the client sent them, with
            ''' no parsing on either side.
            ''' </summary>
            Public Property LicenseDate As String
            Public Property ValidUntil As String
            ''' <summary>
            ''' Merging licenses adds the merged licenses' quantities into the kept license's
            ''' Quantity.
            ''' </summary>
            Public Property Quantity As Integer
            Public Property Firstname As String
            Public Property Lastname As String
            Public Property Company As String
            ''' <summary>
            ''' No table column has this name, so rows read straight from shop_licenses leave it
            ''' Nothing; GetAllShopLicenseCodes fills it with a second query per license.
            ''' </summary>
            Public Property LicenseCodesPhoneIDs As List(Of LicenseCodesPhoneID)
        End Class

        ' One row of shop_licenses_phoneids.
        Public Class LicenseCodesPhoneID
            ''' <summary>
            ''' The row's own key: UnregisterPhone deletes by this value, not by PhoneID.
            ''' </summary>
            Public Property GUID As String
            Public Property LicenseKey As String
            Public Property PhoneID As String
        End Class

        Public Class Licensing
            ''' <summary>
            ''' Json.NET writes an enum as its number by default, so the members' order sets the
            ''' values on the wire; inserting or reordering members changes what every client sends.
            ''' </summary>
            Public Enum RequestType
                ClearRedondantLicenseCodes
                GetCustomerLicenseKeys_All
                GetCustomerLicenseKeys
                GetCustomerLicenseKeysPhoneIDs
                GetCustomerLicenseKey
                GetCustomerLicenseKey_v2
                GetAllShopLicenseCodes
                CreateCustomerLicenseKey
                UpdateCustomerLicenseCode
                UnregisterPhone
                Page2018_UpdateLicense
                Page2018_ModifyQuantity
                Page2018_ModifyLicenseDate
                Page2018_MergeLicenses
                Page2018_SetLicenseActivation
                Page2018_RemoveLicense
            End Enum

            ''' <summary>
            ''' One shape carries every request type, and each type reads only its own fields: for
            ''' example, GetAllShopLicenseCodes takes InternCustomerGUID, and UnregisterPhone takes
            ''' PhoneIdGUID.
            ''' </summary>
            Public Class Request
                Public Property RequestType As RequestType
                Public Property ShopCustomerGUID As String
                Public Property InternCustomerGUID As String
                Public Property LicenseKey As String
                Public Property ShopInvoiceGUID As String
                Public Property invoiceGUIDs As List(Of String)
                Public Property ArticleGUID As String
                Public Property articleGUIDs As List(Of String)
                Public Property CustomerNumber As String
                Public Property InvoiceNumber As String
                Public Property isActive As Boolean
                Public Property BrandIndex As String
                Public Property SchemeGUID As String
                Public Property LicenseDate As String
                Public Property ValidUntil As String
                Public Property Quantity As Integer
                Public Property Firstname As String
                Public Property Lastname As String
                Public Property Company As String
                Public Property PhoneIdGUID As String
                ''' <summary>
                ''' Read only by the Page2018 request types.
                ''' </summary>
                Public Property v2018data As Page2018Data
            End Class

            ' What the Page2018 requests change: LicenseKeys are the keys merged into LicenseKey.
            Public Class Page2018Data
                Public Property LicenseKey As String
                Public Property LicenseKeys As List(Of String)
                Public Property Quantity As Integer
                Public Property LicenseDate As String
                Public Property ValidUntil As String
                Public Property isActive As Boolean
            End Class
        End Class

        Public Class Request
            ''' <summary>
            ''' AllShopLicenses is 0 and is the only defined value; ExportTests sends 1 to get the
            ''' "Wrong request type" answer.
            ''' </summary>
            Public Enum RequestType
                AllShopLicenses
            End Enum

            Public Class AllShopLicenses
                Public Property RequestType As RequestType
                ''' <summary>
                ''' Has to equal the key derived from the session ID, or the export answers "Salt
                ''' key does not match".
                ''' </summary>
                Public Property SaltKeyMatch As String
                ''' <summary>
                ''' 0 lists every license; a positive value caps the count, for example 1 gives a
                ''' single license.
                ''' </summary>
                Public Property Limit As Integer
                ''' <summary>
                ''' False narrows the export to licenses with certain customer numbers, and the list
                ''' can then be empty.
                ''' </summary>
                Public Property ImportAll As Boolean
            End Class
        End Class

        Public Class Response
            Public Class AllShopLicenses
                ''' <summary>
                ''' Set with a message, while LicenseCodes stays Nothing, when the request is turned
                ''' away.
                ''' </summary>
                Public Property Exception As Exception
                Public Property LicenseCodes As List(Of LicenseCode)
            End Class
        End Class

    End Class

End Class
