Imports System.Security.Cryptography
Imports System.Text

''' <summary>
''' A console user. Password holds PasswordHash.Encode of the password.
''' </summary>
Public Class tzduser
    Public Property Id As Integer
    Public Property Username As String
    Public Property Password As String
    Public Property isAdmin As Boolean
End Class

''' <summary>
''' A login session stored in the "cookies" collection. Expirey is UTC, dd-MM-yyyy HH:mm:ss.
''' </summary>
Public Class RPCookie
    Public Property Id As Integer
    Public Property Username As String
    Public Property PasswordHash As String
    Public Property SelectorHash As String
    Public Property SessionID As String
    Public Property Expirey As String
    Public Property isExpired As Boolean
End Class

Public Class CookieUser
    Public Property cookie As RPCookie
End Class

''' <summary>
''' The request's cookies and what they allow, filled per request.
''' </summary>
Public Class ExtendedCookie
    Public Property cookie As WebSocketSharp.Net.CookieCollection
    Public Property isLoggedin As Boolean
    Public Property isAdmin As Boolean
End Class

''' <summary>
''' The response a login writes its cookie to; rpuser is set when the login succeeded.
''' </summary>
Public Class DordaTroHttpListnerResponse
    Public Property httplisenter As WebSocketSharp.Net.HttpListenerResponse
    Public Property rpuser As CookieUser
End Class

Public Class JsonWaveFormat
    Public Property length As TimeSpan
    Public Property samplerate As String
End Class

''' <summary>
''' Reversible encryption (AES with a fixed per-product key and a random IV) for stored
''' passwords: Decode gives back what Encode took, and throws for anything it cannot read.
''' </summary>
Public Class PasswordHash
    Private Shared ReadOnly Key As Byte() = SHA256.Create().ComputeHash(Encoding.UTF8.GetBytes("TimeZoneDelayService.PasswordHash"))

    Public Shared Function Encode(s As String) As String
        Using aes As Aes = Aes.Create()
            aes.Key = Key
            aes.GenerateIV()
            Dim plain As Byte() = Encoding.UTF8.GetBytes(If(s, ""))
            Dim enc As Byte() = aes.CreateEncryptor().TransformFinalBlock(plain, 0, plain.Length)
            Return Convert.ToBase64String(aes.IV.Concat(enc).ToArray())
        End Using
    End Function

    Public Shared Function Decode(s As String) As String
        Dim data As Byte() = Convert.FromBase64String(s)
        Using aes As Aes = Aes.Create()
            aes.Key = Key
            aes.IV = data.Take(16).ToArray()
            Return Encoding.UTF8.GetString(aes.CreateDecryptor().TransformFinalBlock(data, 16, data.Length - 16))
        End Using
    End Function
End Class
