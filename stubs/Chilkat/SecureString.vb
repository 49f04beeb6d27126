' Stand-in for Chilkat's SecureString (Chilkat .NET is not served here): text kept in the framework's
' System.Security.SecureString and read back on Access.
Imports System.Runtime.InteropServices

Namespace Chilkat

    Public Class SecureString
        Private ReadOnly Secret As New System.Security.SecureString

        Public Function Append(Str As String) As Boolean
            If Str Is Nothing Then Return False
            For Each c As Char In Str
                Secret.AppendChar(c)
            Next
            Return True
        End Function

        ''' <summary>The text held.</summary>
        Public Function Access() As String
            Dim ptr As IntPtr = Marshal.SecureStringToBSTR(Secret)
            Try
                Return Marshal.PtrToStringBSTR(ptr)
            Finally
                Marshal.ZeroFreeBSTR(ptr)
            End Try
        End Function
    End Class

End Namespace
