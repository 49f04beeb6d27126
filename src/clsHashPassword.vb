Imports System.Security.Cryptography
Imports System.Text

''' <summary>
''' One-way password hash for stored user passwords: PBKDF2 with HMAC-SHA256.
''' </summary>
Public Class clsHashPassword

    Private Const Iterations As Integer = 10000
    Private Const HashBytes As Integer = 32

    ''' <summary>
    ''' The Base64 PBKDF2-SHA256 hash of the password with the given salt. The salt text is taken
    ''' through SHA-256 first, so any salt (an empty one too) gives the same hash again for the same
    ''' password. An empty password gives "".
    ''' </summary>
    Public Function HashPassword(Password As String, Salt As String) As String
        If String.IsNullOrEmpty(Password) Then Return ""
        Dim SaltBytes As Byte()
        Using sha As SHA256 = SHA256.Create()
            SaltBytes = sha.ComputeHash(Encoding.UTF8.GetBytes(If(Salt, "")))
        End Using
        Using kdf As New Rfc2898DeriveBytes(Encoding.UTF8.GetBytes(Password), SaltBytes, Iterations, HashAlgorithmName.SHA256)
            Return Convert.ToBase64String(kdf.GetBytes(HashBytes))
        End Using
    End Function

End Class
