' The helper library that the services call: SQL on the shop's MariaDB database, rows to objects, the
' (encrypted) byte transport, streams, HTTP answers, lists to strings and XML.
Public Class HelpersObnorelPublic

    Public Class SQL2
        ''' <summary>
        ''' Shared by every call in SQL2, so it has to be set before the first query; the tests read
        ''' it from Web.config.
        ''' </summary>
        Public Shared Property ConnectionString As String

        Public Enum OrderBY
            ASC
            DESC
        End Enum

        ''' <summary>
        ''' One column and the value it gets, as SaveRow takes them.
        ''' </summary>
        Public Class FieldValue
            Public Property Field As String
            Public Property Value As Object

            Public Sub New(field As String, value As Object)
                Me.Field = field
                Me.Value = value
            End Sub
        End Class

        ' Runs sql, whose values stand in it as ? and follow in order.
        Public Shared Function Query(sql As String, ParamArray values() As Object) As DataTable
            ' Each call opens and closes its own connection; the whole result is loaded into the
            ' DataTable first, so the table stays usable after the connection is disposed.
            Using connection As New MySqlConnector.MySqlConnection(ConnectionString), command = NewCommand(connection, sql, values)
                Dim table As New DataTable
                table.Load(command.ExecuteReader())
                Return table
            End Using
        End Function

        ' Runs sql as Query does and returns the count of rows it changed.
        Public Shared Function Execute(sql As String, ParamArray values() As Object) As Integer
            Using connection As New MySqlConnector.MySqlConnection(ConnectionString), command = NewCommand(connection, sql, values)
                Return command.ExecuteNonQuery()
            End Using
        End Function

        ''' <summary>
        ''' Each value becomes an unnamed parameter, and MySqlConnector binds these to the ? marks
        ''' by position; the count and order of values must match the ? marks in sql.
        ''' </summary>
        Private Shared Function NewCommand(connection As MySqlConnector.MySqlConnection, sql As String, values() As Object) As MySqlConnector.MySqlCommand
            connection.Open()
            Dim command As New MySqlConnector.MySqlCommand(sql, connection)
            For Each value In values
                command.Parameters.AddWithValue("", value)
            Next
            Return command
        End Function

        ''' <summary>
        ''' A clause is added only when its text is not empty, and a Nothing string compares like
        ''' "", so it is left out too; for example, ("*", "shop_licenses", "isActive", "1 DESC", 5)
        ''' gives "SELECT * FROM shop_licenses WHERE isActive ORDER BY 1 DESC LIMIT 5".
        ''' whereStatement and orderBY go into the SQL as written, not as parameters.
        ''' </summary>
        Private Shared Function SelectSql(fields As String, tableName As String, whereStatement As String, Optional orderBY As String = "", Optional limit As Integer = 0) As String
            Dim sql = String.Format("SELECT {0} FROM {1}", fields, tableName)
            If whereStatement > "" Then sql &= " WHERE " & whereStatement
            If orderBY > "" Then sql &= " ORDER BY " & orderBY
            If limit > 0 Then sql &= " LIMIT " & limit
            Return sql
        End Function

        ' Rows ordered by their first field; a limit of 0 takes them all.
        Public Shared Function SELECT_FROM_TABLE(tableName As String, fields As String, Optional orderBY As OrderBY = OrderBY.ASC, Optional whereStatement As String = "", Optional limit As Integer = 0) As DataTable
            ' "1 ASC" makes MariaDB order by the first selected column.
            Return Query(SelectSql(fields, tableName, whereStatement, "1 " & orderBY.ToString, limit))
        End Function

        Public Shared Function SELECT_FROM_TABLE(tableName As String, whereStatement As String, orderByField As String) As DataTable
            ' Has no LIMIT; an empty orderByField leaves out ORDER BY.
            Return Query(SelectSql("*", tableName, whereStatement, orderByField))
        End Function

        ' The first row that fits, or Nothing.
        Public Shared Function SELECT_ROW_FROM_TABLE(tableName As String, whereStatement As String, limitOne As Boolean) As DataRow
            ' With limitOne False every matching row is read, but only the first is returned.
            Dim rows = Query(SelectSql("*", tableName, whereStatement, limit:=If(limitOne, 1, 0))).Rows
            Return If(rows.Count > 0, rows(0), Nothing)
        End Function

        ' The field of the first row that fits, as type, or Nothing.
        Public Shared Function SELECT_SCALAR_FROM_TABLE(tableName As String, field As String, whereStatement As String, type As Type) As Object
            Dim rows = Query(SelectSql(field, tableName, whereStatement, limit:=1)).Rows
            If rows.Count = 0 OrElse IsDBNull(rows(0)(0)) Then Return Nothing
            ' Throws where the value cannot be converted to type.
            Return Convert.ChangeType(rows(0)(0), type)
        End Function

        ' Writes the fields into the row whose keyField is keyValue; where there is none, adds it if insertIfMissing.
        ' True when a row was written.
        Public Shared Function SaveRow(tableName As String, fields As List(Of FieldValue), keyField As String, keyValue As Object, insertIfMissing As Boolean) As Boolean
            ' The values are the field values followed by keyValue, which fits both statements:
            ' for fields A=1 and B=2 with key Id=7, UPDATE t SET A=?,B=? WHERE Id=? and INSERT
            ' INTO t (A,B,Id) VALUES (?,?,?) both take (1, 2, 7).
            Dim values = fields.Select(Function(x) x.Value).Concat({keyValue}).ToArray
            If Execute(String.Format("UPDATE {0} SET {1} WHERE {2}=?", tableName, String.Join(",", fields.Select(Function(x) x.Field & "=?")), keyField), values) > 0 Then Return True
            If Not insertIfMissing Then Return False
            Return Execute(String.Format("INSERT INTO {0} ({1}{2}) VALUES ({3}?)", tableName, String.Concat(fields.Select(Function(x) x.Field & ",")), keyField, String.Concat(fields.Select(Function(x) "?,"))), values) > 0
        End Function
    End Class

    Public Class Data
        Public Shared Function DataTableToList(Of T As New)(table As DataTable) As List(Of T)
            ' One T per row, in the table's row order.
            Return table.Rows.Cast(Of DataRow).Select(Function(row) DataRowToGeneric(Of T)(row)).ToList
        End Function

        ' The row's fields in the properties of the same names; no row gives a new T.
        Public Shared Function DataRowToGeneric(Of T As New)(row As DataRow) As T
            ' GetProperty matches names case-sensitively; columns with no property of that name
            ' are skipped, and DBNull leaves a property at its default; Convert.ChangeType turns,
            ' for example, a tinyint 1 into a Boolean True.
            Dim item As New T
            If row Is Nothing Then Return item
            For Each column As DataColumn In row.Table.Columns
                Dim prop = GetType(T).GetProperty(column.ColumnName)
                If prop IsNot Nothing AndAlso Not IsDBNull(row(column)) Then prop.SetValue(item, Convert.ChangeType(row(column), prop.PropertyType))
            Next
            Return item
        End Function

        ' JSON in UTF-8, encrypted with encryptionKey when encrypt is True.
        Public Shared Function SerializeObject(obj As Object, Optional encrypt As Boolean = False, Optional encryptionKey As String = "") As Byte()
            ' Uses Json.NET's default settings, so enums go out as numbers.
            Dim bytes = Text.Encoding.UTF8.GetBytes(Newtonsoft.Json.JsonConvert.SerializeObject(obj))
            Return If(encrypt, Crypt(bytes, encryptionKey, True), bytes)
        End Function

        Public Shared Function SerializeList(list As IEnumerable, Optional encrypt As Boolean = False, Optional encryptionKey As String = "") As Byte()
            Return SerializeObject(list, encrypt, encryptionKey)
        End Function

        ' Nothing where the bytes do not decrypt or read as a T.
        Public Shared Function DeserializeObject(Of T)(bytes() As Byte, Optional encrypt As Boolean = False, Optional encryptionKey As String = "") As T
            Try
                If encrypt Then bytes = Crypt(bytes, encryptionKey, False)
                Return Newtonsoft.Json.JsonConvert.DeserializeObject(Of T)(Text.Encoding.UTF8.GetString(bytes))
            Catch ex As Exception
                Return Nothing
            End Try
        End Function

        ' AES with the SHA-256 of the key; the random IV goes before the encrypted bytes.
        Private Shared Function Crypt(bytes() As Byte, encryptionKey As String, encrypt As Boolean) As Byte()
            ' The 32-byte SHA-256 hash gives an AES-256 key; Aes.Create uses CBC with PKCS7
            ' padding by default and a new random 16-byte IV on each call.
            Using aes = System.Security.Cryptography.Aes.Create(), sha = System.Security.Cryptography.SHA256.Create()
                aes.Key = sha.ComputeHash(Text.Encoding.UTF8.GetBytes(encryptionKey))
                ' The output is the IV followed by the ciphertext, for example 16 + 32 = 48 bytes
                ' for 20 bytes of JSON.
                If encrypt Then Return aes.IV.Concat(aes.CreateEncryptor().TransformFinalBlock(bytes, 0, bytes.Length)).ToArray
                ' Decryption takes the IV back from the first 16 bytes and decrypts only the rest.
                aes.IV = bytes.Take(16).ToArray
                Return aes.CreateDecryptor().TransformFinalBlock(bytes, 16, bytes.Length - 16)
            End Using
        End Function
    End Class

    Public Class InOut
        Public Shared Function StreamToByteArray(stream As Stream, length As Long) As Byte()
            ' Reads up to length bytes and fewer if the stream ends first; the reader is not
            ' disposed, so the stream stays open for the caller, and CInt throws above
            ' Integer.MaxValue.
            Return New BinaryReader(stream).ReadBytes(CInt(length))
        End Function
    End Class

    Public Class HTTP
        Public Enum ResponseType
            Attachment
            Inline
        End Enum

        Public Shared Sub ResponseBYTE(bytes() As Byte, fileName As String, responseType As ResponseType, contentType As String, Optional endResponse As Boolean = True)
            With HttpContext.Current.Response
                ' Clears anything already buffered, so only these bytes reach the client.
                .Clear()
                .ContentType = If(contentType, "application/octet-stream")
                ' For example "attachment; filename=export.xml"; the file name is written without
                ' quotes.
                .AddHeader("Content-Disposition", String.Format("{0}; filename={1}", responseType.ToString.ToLower, fileName))
                .BinaryWrite(bytes)
                ' With endResponse False, the caller can still write to or finish the response.
                If endResponse Then .End()
            End With
        End Sub
    End Class

    Public Class Common
        Public Shared Function ArrayToString(items As ArrayList, separator As String, Optional prefix As String = "", Optional suffix As String = "") As String
            ' Each item is wrapped before joining: {1, 2} with ",", "'" and "'" gives "'1','2'".
            Return String.Join(separator, items.Cast(Of Object).Select(Function(x) prefix & x & suffix))
        End Function
    End Class

    Public Class XML
        Public Class Converts
            ' The document as indented text without a declaration; no document gives "".
            Public Shared Function IndentXML(document As System.Xml.XmlDocument) As String
                If document Is Nothing Then Return ""
                Dim text As New Text.StringBuilder
                Using writer = System.Xml.XmlWriter.Create(text, New System.Xml.XmlWriterSettings With {.Indent = True, .OmitXmlDeclaration = True})
                    document.Save(writer)
                End Using
                ' Read only after the writer's disposal has flushed it into the builder, or the
                ' text could come out incomplete.
                Return text.ToString
            End Function
        End Class
    End Class

End Class

Public Class AutoprovConsts
    ''' <summary>
    ''' Each member's name is used verbatim as a table name.
    ''' </summary>
    Public Enum dbTables
        shop_licenses
        shop_licenses_phoneids
    End Enum
End Class

Public Class HelpersAutoprov
    Public Class DB
        Public Shared Function GetTableName(table As AutoprovConsts.dbTables) As String
            ' The enum name is the SQL table name, so renaming a member changes the table that is
            ' queried.
            Return table.ToString
        End Function
    End Class
End Class
