Imports System.Security.Cryptography
Imports System.Text
Imports TORTERIO.XMLStructure

Namespace Global.TORTERIO.BLL
    Partial Public Class FMWebLayer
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
    End Class
End Namespace
