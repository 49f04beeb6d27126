Imports System.Security.Cryptography
Imports System.Text

''' <summary>Hashes that go into URLs, so that an id in a link cannot be guessed from another.</summary>
Public Class clsPasswordHasher

    ''' <summary>HMAC-SHA256 of Text keyed with Salt, as lower-case hex (safe in a URL).</summary>
    Public Function HashPasswordForUrl(Text As String, Salt As String) As String
        Using hmac As New HMACSHA256(Encoding.UTF8.GetBytes(Salt))
            Dim bytHash As Byte() = hmac.ComputeHash(Encoding.UTF8.GetBytes(Text))
            Return BitConverter.ToString(bytHash).Replace("-", "").ToLower
        End Using
    End Function

End Class
