Imports AutoprovSharedLibs.Structures
Imports AutoprovSharedLibs.Structures.Licensing

' The licensing service's queries; values go in as parameters.
Public Class Queries2

    Public Class ShopLicenses
        ''' <summary>
        ''' Both names are resolved once, when the class is first used.
        ''' </summary>
        Private Shared ReadOnly LicensesTable As String = HelpersAutoprov.DB.GetTableName(AutoprovConsts.dbTables.shop_licenses)
        Private Shared ReadOnly PhoneIDsTable As String = HelpersAutoprov.DB.GetTableName(AutoprovConsts.dbTables.shop_licenses_phoneids)

        ' In sql, {0} stands for the licenses' table and {1} for the phone IDs' table.
        Private Shared Function Query(Of T As New)(sql As String, ParamArray values() As Object) As List(Of T)
            ' String.Format first puts the table names in place of {0} and {1}, so any other
            ' literal brace in sql must be doubled; the values are then bound to the ? marks.
            Return HelpersObnorelPublic.Data.DataTableToList(Of T)(HelpersObnorelPublic.SQL2.Query(String.Format(sql, LicensesTable, PhoneIDsTable), values))
        End Function

        Private Shared Function Execute(sql As String, ParamArray values() As Object) As Integer
            Return HelpersObnorelPublic.SQL2.Execute(String.Format(sql, LicensesTable, PhoneIDsTable), values)
        End Function

        Private Shared Function Placeholders(values As IEnumerable(Of String)) As String
            ' One ? per value: three GUIDs give "?,?,?".
            Return String.Join(",", values.Select(Function(x) "?"))
        End Function

        Private Shared Function GetLicense(licenseKey As String) As LicenseCode
            ' Nothing when no license has that key.
            Return Query(Of LicenseCode)("SELECT * FROM {0} WHERE LicenseKey=?", licenseKey).FirstOrDefault
        End Function

        Private Shared Function GetPhoneIDs(licenseKey As String) As List(Of LicenseCodesPhoneID)
            Return Query(Of LicenseCodesPhoneID)("SELECT * FROM {1} WHERE LicenseKey=?", licenseKey)
        End Function

        Private Shared Function RemoveLicense(licenseKey As String) As Integer
            ' The phone IDs go first, so that none are left pointing at a removed license.
            Execute("DELETE FROM {1} WHERE LicenseKey=?", licenseKey)
            ' The result counts only removed license rows: 1, or 0 when there was no such key.
            Return Execute("DELETE FROM {0} WHERE LicenseKey=?", licenseKey)
        End Function

        ' The customer's license on one of the invoices for one of the articles, or Nothing.
        Private Shared Function FindLicense(shopCustomerGUID As String, invoiceGUIDs As IEnumerable(Of String), articleGUIDs As IEnumerable(Of String)) As LicenseCode
            Dim values = {shopCustomerGUID}.Concat(invoiceGUIDs).Concat(articleGUIDs).ToArray
            Dim sql = String.Format("SELECT * FROM {{0}} WHERE ShopCustomerGUID=? AND ShopInvoiceGUID IN ({0}) AND ArticleGUID IN ({1}) LIMIT 1", Placeholders(invoiceGUIDs), Placeholders(articleGUIDs))
            Return Query(Of LicenseCode)(sql, values).FirstOrDefault
        End Function

        Public Shared Function CreateCustomerLicenseKey(shopCustomerGUID As String, shopInvoiceGUID As String, articleGUID As String, customerNumber As String, invoiceNumber As String, isActive As Boolean, articleGroup As String, schemeGUID As String, licenseDate As String, validUntil As String, quantity As Integer, firstname As String, lastname As String, company As String) As LicenseCode
            ' 32 uppercase hex characters without dashes.
            Dim licenseKey = Guid.NewGuid.ToString("N").ToUpper
            Execute("INSERT INTO {0} (LicenseKey, ShopCustomerGUID, ShopInvoiceGUID, ArticleGUID, CustomerNumber, InvoiceNumber, isActive, ArticleGroup, SchemeGUID, LicenseDate, ValidUntil, Quantity, Firstname, Lastname, Company) VALUES (?,?,?,?,?,?,?,?,?,?,?,?,?,?,?)",
                    licenseKey, shopCustomerGUID, shopInvoiceGUID, articleGUID, customerNumber, invoiceNumber, isActive, articleGroup, schemeGUID, licenseDate, validUntil, quantity, firstname, lastname, company)
            ' The license is read back, so the caller gets the values as the database stored them.
            Return GetLicense(licenseKey)
        End Function

        Public Shared Function GetCustomerLicenseKeys_All(shopCustomerGUID As String) As List(Of LicenseCode)
            Return Query(Of LicenseCode)("SELECT * FROM {0} WHERE ShopCustomerGUID=?", shopCustomerGUID)
        End Function

        Public Shared Function GetCustomerLicenseKeys(shopCustomerGUID As String) As List(Of LicenseCode)
            ' isActive on its own is a condition that holds for any nonzero value.
            Return Query(Of LicenseCode)("SELECT * FROM {0} WHERE ShopCustomerGUID=? AND isActive", shopCustomerGUID)
        End Function

        Public Shared Function GetCustomerLicenseKeysPhoneIDs(shopCustomerGUID As String, licenseKey As String) As List(Of LicenseCodesPhoneID)
            ' The join limits the result to a license owned by this customer, so another
            ' customer's GUID gets an empty list.
            Return Query(Of LicenseCodesPhoneID)("SELECT p.* FROM {1} p JOIN {0} l ON l.LicenseKey=p.LicenseKey WHERE l.ShopCustomerGUID=? AND p.LicenseKey=?", shopCustomerGUID, licenseKey)
        End Function

        ' The customer's license for the article on the invoice or one of invoiceGUIDs; created where there is none.
        Public Shared Function GetCustomerLicenseKey(shopCustomerGUID As String, shopInvoiceGUID As String, articleGUID As String, licenseDate As String, invoiceGUIDs As List(Of String)) As LicenseCode
            ' shopInvoiceGUID is searched first, then the optional invoiceGUIDs.
            Dim invoices As New List(Of String) From {shopInvoiceGUID}
            If invoiceGUIDs IsNot Nothing Then invoices.AddRange(invoiceGUIDs)
            ' A created license is active, has quantity 1 and licenseDate, and has empty strings
            ' in the other text fields.
            Return If(FindLicense(shopCustomerGUID, invoices, {articleGUID}),
                      CreateCustomerLicenseKey(shopCustomerGUID, shopInvoiceGUID, articleGUID, "", "", True, "", "", licenseDate, "", 1, "", "", ""))
        End Function

        ' The customer's license on one of the invoices for one of the articles; created on the first of each where there is none.
        Public Shared Function GetCustomerLicenseKey_v2(shopCustomerGUID As String, invoiceGUIDs As List(Of String), articleGUIDs As List(Of String), licenseDate As String, validUntil As String, customerNumber As String, invoiceNumber As String, articleGroup As String, schemeGUID As String, quantity As Integer, firstname As String, lastname As String, company As String) As LicenseCode
            ' Both lists need at least one item; a new license takes the first invoice and the
            ' first article.
            Return If(FindLicense(shopCustomerGUID, invoiceGUIDs, articleGUIDs),
                      CreateCustomerLicenseKey(shopCustomerGUID, invoiceGUIDs(0), articleGUIDs(0), customerNumber, invoiceNumber, True, articleGroup, schemeGUID, licenseDate, validUntil, quantity, firstname, lastname, company))
        End Function

        Public Shared Function GetAllShopLicenseCodes(internCustomerGUID As String) As List(Of LicenseCode)
            Dim licenses = GetCustomerLicenseKeys_All(internCustomerGUID)
            ' One more query per license, to fill its phone IDs.
            licenses.ForEach(Sub(x) x.LicenseCodesPhoneIDs = GetPhoneIDs(x.LicenseKey))
            Return licenses
        End Function

        Public Shared Sub UpdateCustomerLicenseCode(shopCustomerGUID As String, shopInvoiceGUID As String, articleGUID As String, licenseDate As String, validUntil As String, quantity As Integer)
            ' Every row with this customer, invoice and article gets the new values, duplicates
            ' included.
            Execute("UPDATE {0} SET LicenseDate=?, ValidUntil=?, Quantity=? WHERE ShopCustomerGUID=? AND ShopInvoiceGUID=? AND ArticleGUID=?", licenseDate, validUntil, quantity, shopCustomerGUID, shopInvoiceGUID, articleGUID)
        End Sub

        Public Shared Sub UnregisterPhone(phoneIdGUID As String)
            Execute("DELETE FROM {1} WHERE GUID=?", phoneIdGUID)
        End Sub

        ' Of the customer's codes on the same invoice and article, those with phones stay, or else the first.
        Public Shared Sub ClearRedondantLicenseCodes(shopCustomerGUID As String)
            ' The anonymous type's Key fields make groups compare by value, so codes with the same
            ' invoice and article fall into one group.
            For Each codes In GetCustomerLicenseKeys_All(shopCustomerGUID).GroupBy(Function(x) New With {Key x.ShopInvoiceGUID, Key x.ArticleGUID})
                ' Each code's phones are looked up with one query per code. In a group of three
                ' with one phone, that one code stays; in a group of two with no phones, the first
                ' stays.
                Dim kept = codes.Where(Function(x) GetPhoneIDs(x.LicenseKey).Count > 0).DefaultIfEmpty(codes.First).ToList
                ' Except compares LicenseCode objects by reference, which works because kept holds
                ' the same instances as codes.
                For Each code In codes.Except(kept)
                    RemoveLicense(code.LicenseKey)
                Next
            Next
        End Sub

        ' Sets the assignments' values on the license and returns it as it stands then.
        Private Shared Function SetLicense(licenseKey As String, assignments As String, ParamArray values() As Object) As Byte()
            ' The values come before the key, matching the ? marks in assignments followed by the
            ' one in WHERE.
            Execute("UPDATE {0} SET " & assignments & " WHERE LicenseKey=?", values.Concat({licenseKey}).ToArray)
            ' The answer is unencrypted JSON of the license, or null when the key matches no
            ' license.
            Return HelpersObnorelPublic.Data.SerializeObject(GetLicense(licenseKey))
        End Function

        Public Shared Function v2018_UpdateLicense(data As Page2018Data) As Byte()
            Return SetLicense(data.LicenseKey, "LicenseDate=?, ValidUntil=?, Quantity=?, isActive=?", data.LicenseDate, data.ValidUntil, data.Quantity, data.isActive)
        End Function

        Public Shared Function v2018_ModifyQuantity(data As Page2018Data) As Byte()
            Return SetLicense(data.LicenseKey, "Quantity=?", data.Quantity)
        End Function

        Public Shared Function v2018_ModifyLicenseDate(data As Page2018Data) As Byte()
            Return SetLicense(data.LicenseKey, "LicenseDate=?", data.LicenseDate)
        End Function

        Public Shared Function v2018_SetLicenseActivation(data As Page2018Data) As Byte()
            Return SetLicense(data.LicenseKey, "isActive=?", data.isActive)
        End Function

        ' Adds the quantities of LicenseKeys to LicenseKey, moves their phone IDs onto it and removes them.
        Public Shared Function v2018_MergeLicenses(data As Page2018Data) As Byte()
            ' The target itself is skipped, so it is never added to itself or removed.
            For Each licenseKey In data.LicenseKeys.Where(Function(x) x <> data.LicenseKey)
                ' Adds this license's quantity to the target's: a target of 2 merged with 3 and 1
                ' ends with 6; a key with no license matches nothing and adds nothing.
                Execute("UPDATE {0} t JOIN {0} s ON s.LicenseKey=? SET t.Quantity=t.Quantity+s.Quantity WHERE t.LicenseKey=?", licenseKey, data.LicenseKey)
                ' The phone IDs move before RemoveLicense runs, which would otherwise delete them
                ' along with the merged license.
                Execute("UPDATE {1} SET LicenseKey=? WHERE LicenseKey=?", data.LicenseKey, licenseKey)
                RemoveLicense(licenseKey)
            Next
            Return HelpersObnorelPublic.Data.SerializeObject(GetLicense(data.LicenseKey))
        End Function

        ' Whether a license was removed.
        Public Shared Function v2018_RemoveLicense(data As Page2018Data) As Byte()
            ' Serialized as JSON true or false.
            Return HelpersObnorelPublic.Data.SerializeObject(RemoveLicense(data.LicenseKey) > 0)
        End Function
    End Class

End Class
