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
    ''' through SHA-256 first. An empty salt is replaced by a new random one, given back through
    ''' Salt, so the caller can store it beside the hash. An empty password gives "".
    ''' </summary>
    Public Function HashPassword(Password As String, ByRef Salt As String) As String
        If String.IsNullOrEmpty(Password) Then Return ""
        If String.IsNullOrEmpty(Salt) Then
            Dim NewSalt(15) As Byte
            Using rng As RandomNumberGenerator = RandomNumberGenerator.Create()
                rng.GetBytes(NewSalt)
            End Using
            Salt = Convert.ToBase64String(NewSalt)
        End If
        Dim SaltBytes As Byte()
        Using sha As SHA256 = SHA256.Create()
            SaltBytes = sha.ComputeHash(Encoding.UTF8.GetBytes(Salt))
        End Using
        Using kdf As New Rfc2898DeriveBytes(Encoding.UTF8.GetBytes(Password), SaltBytes, Iterations, HashAlgorithmName.SHA256)
            Return Convert.ToBase64String(kdf.GetBytes(HashBytes))
        End Using
    End Function

End Class
