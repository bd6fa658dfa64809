Namespace Cylaza.Mediware.CAS.Core
    Public Class GenFunction

        'Enciphers text under the key; the token is hexadecimal, so it travels in a query string as it is.
        Public Function GetEncriptData(ByVal strText As String, ByVal strKey As String) As String
            ' Nothing enciphers as ""; UTF-8 lets non-ASCII text such as "pässwörd" round-trip
            ' through GetDecriptData.
            Dim data() As Byte = Encoding.UTF8.GetBytes(If(strText, ""))
            Using cipher As SymmetricAlgorithm = CreateCipher(strKey)
                data = cipher.CreateEncryptor().TransformFinalBlock(data, 0, data.Length)
            End Using
            ' BitConverter gives "0A-1B"; dropping the dashes leaves upper-case hex digits, two
            ' per byte, which need no escaping.
            Return BitConverter.ToString(data).Replace("-", "")
        End Function

        'AES whose key and IV are derived from the string key.
        Friend Shared Function CreateCipher(ByVal strKey As String) As SymmetricAlgorithm
            Dim cipher As SymmetricAlgorithm = Aes.Create()
            Dim keyBytes() As Byte = Encoding.UTF8.GetBytes(strKey)
            ' SHA-256 yields the 32 bytes of an AES-256 key and MD5 the 16 bytes of the IV, so one
            ' key string always gives one key and IV, and equal text gives equal tokens.
            cipher.Key = SHA256.Create().ComputeHash(keyBytes)
            cipher.IV = MD5.Create().ComputeHash(keyBytes)
            Return cipher
        End Function

        Public Sub AddToLogFile(ByVal strMessage As String, ByVal ex As Exception, ByVal strSource As String, ByVal strDetail As String)
            Dim strEntry As String = DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss") & " " & strMessage & vbCrLf
            If ex IsNot Nothing Then strEntry &= ex.ToString() & vbCrLf
            If strSource <> "" Then strEntry &= strSource & vbCrLf
            If strDetail <> "" Then strEntry &= strDetail & vbCrLf
            ' The LogFile setting is taken relative to the application's base folder, and
            ' CreateDirectory makes any missing folders first.
            Dim strPath As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, ConfigurationManager.AppSettings("LogFile"))
            Directory.CreateDirectory(Path.GetDirectoryName(strPath))
            File.AppendAllText(strPath, strEntry)
        End Sub

    End Class
End Namespace
