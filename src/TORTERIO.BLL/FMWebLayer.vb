Imports TORTERIO.XMLStructure
Imports System.Security.Cryptography
Imports System.Text

Namespace Global.TORTERIO.BLL
    ''' <summary>
    ''' Settings of the web application (T_FM_WEB_CONFIG) and of its users (T_FM_WEB_USER_CONFIG), users, sessions,
    ''' and the shape in which tables are written as JSON.
    ''' </summary>
    Public Class FMWebLayer
        Public Shared Function GetWebConfigProperty(ds As TORTERIODataSource, name As String, Optional defaultValue As String = Nothing) As String
            Dim value = ds.GetValue("select Value from T_FM_WEB_CONFIG where Name = @name", ds.GetNewParameter("@name", name))
            Return If(value Is Nothing OrElse IsDBNull(value), defaultValue, value.ToString())
        End Function

        Public Shared Function GetWebConfigBoolean(ds As TORTERIODataSource, name As String, Optional defaultValue As Boolean = False) As Boolean
            Return ToBoolean(GetWebConfigProperty(ds, name), defaultValue)
        End Function

        Public Shared Function GetWebConfigInteger(ds As TORTERIODataSource, name As String, Optional defaultValue As Integer = 0) As Integer
            Dim result As Integer
            Return If(Integer.TryParse(GetWebConfigProperty(ds, name), result), result, defaultValue)
        End Function

        Public Shared Function GetUserConfigProperty(ds As TORTERIODataSource, userId As Integer, name As String, Optional defaultValue As String = Nothing) As String
            Dim value = ds.GetValue("select Value from T_FM_WEB_USER_CONFIG where UserId = @uid and Name = @name", ds.GetNewParameter("@uid", userId), ds.GetNewParameter("@name", name))
            Return If(value Is Nothing OrElse IsDBNull(value), defaultValue, value.ToString())
        End Function

        Public Shared Function GetUserConfigBoolean(ds As TORTERIODataSource, userId As Integer, name As String, Optional defaultValue As Boolean = False) As Boolean
            Return ToBoolean(GetUserConfigProperty(ds, userId, name), defaultValue)
        End Function

        Public Shared Sub SetUserConfigProperty(ds As TORTERIODataSource, userId As Integer, name As String, value As String)
            ds.ExcecuteNonQuery("delete from T_FM_WEB_USER_CONFIG where UserId = @uid and Name = @name", ds.GetNewParameter("@uid", userId), ds.GetNewParameter("@name", name))
            ds.ExcecuteNonQuery("insert into T_FM_WEB_USER_CONFIG (UserId, Name, Value) values (@uid, @name, @value)", ds.GetNewParameter("@uid", userId), ds.GetNewParameter("@name", name), ds.GetNewParameter("@value", value))
        End Sub

        Private Shared Function ToBoolean(value As String, defaultValue As Boolean) As Boolean
            If String.IsNullOrWhiteSpace(value) Then Return defaultValue
            Return value.Trim() = "1" OrElse value.Trim().Equals("true", StringComparison.OrdinalIgnoreCase)
        End Function

        ''' <summary>
        ''' The user an API token (the ApiKey of ixUser) belongs to, Nothing for an unknown or empty token.
        ''' </summary>
        Public Shared Function GetUserRowFromKey(ds As TORTERIODataSource, key As String) As DataRow
            If String.IsNullOrEmpty(key) Then Return Nothing
            Return ds.GetFirstRow("select * from ixUser where ApiKey = @key", ds.GetNewParameter("@key", key))
        End Function

        Public Shared Function GetUserRowFromLogonName(ds As TORTERIODataSource, logonName As String) As DataRow
            Return ds.GetFirstRow("select * from ixUser where LogonName = @name", ds.GetNewParameter("@name", logonName))
        End Function

        ''' <summary>
        ''' The user of a session that has not expired, Nothing otherwise.
        ''' </summary>
        Public Shared Function GetUserRowFromSession(ds As TORTERIODataSource, token As Guid) As DataRow
            Return ds.GetFirstRow("select u.* from T_FM_WEB_SESSION s inner join ixUser u on u.Id = s.UserId where s.SessionToken = @token and s.Expires > @now",
                                  ds.GetNewParameter("@token", token), ds.GetNewParameter("@now", DateTime.Now))
        End Function

        ''' <summary>
        ''' Moves the session's expiry to now plus the forms timeout.
        ''' </summary>
        Public Shared Sub ExtendSession(ds As TORTERIODataSource, token As Guid)
            ds.ExcecuteNonQuery("update T_FM_WEB_SESSION set Expires = @expires where SessionToken = @token",
                                ds.GetNewParameter("@expires", DateTime.Now.Add(System.Web.Security.FormsAuthentication.Timeout)), ds.GetNewParameter("@token", token))
        End Sub

        ''' <summary>
        ''' The table as it is written to JSON: an array of rows, each an object of column name and value (DBNull as null).
        ''' </summary>
        Public Shared Function PrepareDataTable(dt As DataTable) As DataTable
            Return dt
        End Function

        Public Shared Function PrepareDataRow(dr As DataRow, Optional skipProperties As IEnumerable(Of String) = Nothing) As Dictionary(Of String, Object)
            Dim result As New Dictionary(Of String, Object)
            For Each col As DataColumn In dr.Table.Columns
                If skipProperties Is Nothing OrElse Not skipProperties.Contains(col.ColumnName) Then
                    result.Add(col.ColumnName, If(IsDBNull(dr(col)), Nothing, dr(col)))
                End If
            Next
            Return result
        End Function

        ''' <summary>
        ''' The server secret the per-user keys are derived from, a row of T_FM_WEB_CONFIG made on first use.
        ''' </summary>
        Private Const TokenSecretName As String = "RKVView_TokenSecret"

        ''' <summary>
        ''' Encrypts a value so that only DecryptForUser for the same user reads it: AES-256-CBC with a random IV, then
        ''' HMAC-SHA256 over IV and cipher text, as Base64.
        ''' </summary>
        Public Shared Function EncryptForUser(ds As TORTERIODataSource, value As String, userId As Integer) As String
            Dim keys = GetUserKeys(ds, userId)
            Using aes As Aes = Aes.Create(), mac As New HMACSHA256(keys(1))
                aes.Key = keys(0)
                Dim plain = Encoding.UTF8.GetBytes(value)
                Dim cipher = aes.IV.Concat(aes.CreateEncryptor().TransformFinalBlock(plain, 0, plain.Length)).ToArray()
                Return Convert.ToBase64String(cipher.Concat(mac.ComputeHash(cipher)).ToArray())
            End Using
        End Function

        ''' <summary>
        ''' The value EncryptForUser encrypted for this user; Nothing for any other token.
        ''' </summary>
        Public Shared Function DecryptForUser(ds As TORTERIODataSource, token As String, userId As Integer) As String
            Dim data As Byte()
            Try
                data = Convert.FromBase64String(If(token, ""))
            Catch ex As FormatException
                Return Nothing
            End Try
            If data.Length < 64 Then Return Nothing ' IV, one block, MAC
            Dim keys = GetUserKeys(ds, userId)
            Dim cipher = data.Take(data.Length - 32).ToArray()
            Using aes As Aes = Aes.Create(), mac As New HMACSHA256(keys(1))
                If Not mac.ComputeHash(cipher).SequenceEqual(data.Skip(cipher.Length)) Then Return Nothing
                aes.Key = keys(0)
                aes.IV = cipher.Take(16).ToArray()
                Return Encoding.UTF8.GetString(aes.CreateDecryptor().TransformFinalBlock(cipher, 16, cipher.Length - 16))
            End Using
        End Function

        ''' <summary>
        ''' The user's AES and HMAC keys: HMAC-SHA256 with the server secret over "enc:" and "mac:" and the user id.
        ''' </summary>
        Private Shared Function GetUserKeys(ds As TORTERIODataSource, userId As Integer) As Byte()()
            Dim secret = GetWebConfigProperty(ds, TokenSecretName)
            If String.IsNullOrEmpty(secret) Then
                Dim bytes(31) As Byte
                Using rng = RandomNumberGenerator.Create()
                    rng.GetBytes(bytes)
                End Using
                secret = Convert.ToBase64String(bytes)
                ds.ExcecuteNonQuery("insert into T_FM_WEB_CONFIG (Name, Value) values (@name, @value)", ds.GetNewParameter("@name", TokenSecretName), ds.GetNewParameter("@value", secret))
            End If
            Using hmac As New HMACSHA256(Convert.FromBase64String(secret))
                Return {hmac.ComputeHash(Encoding.UTF8.GetBytes("enc:" & userId)), hmac.ComputeHash(Encoding.UTF8.GetBytes("mac:" & userId))}
            End Using
        End Function

        ''' <summary>
        ''' The German text of an i18n key (e.g. "WEB.common.Navigation$Home") from T_FM_WEB_TRANSLATION, Nothing when
        ''' the key has none.
        ''' </summary>
        Public Shared Function TranslateTextToGerman(ds As TORTERIODataSource, key As String) As String
            Return CStr(ds.GetValue("select Text from T_FM_WEB_TRANSLATION where TextKey = @key and Language = 'de'", ds.GetNewParameter("@key", key)))
        End Function

        ''' <summary>
        ''' The address the web client is served at (setting RKVView_WebURL).
        ''' </summary>
        Public Shared Function GetRKVViewWebURL(ds As TORTERIODataSource) As String
            Return GetWebConfigProperty(ds, "RKVView_WebURL", "")
        End Function
    End Class
End Namespace
