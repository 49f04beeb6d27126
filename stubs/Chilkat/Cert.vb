' Stand-in for Chilkat's Cert (Chilkat .NET is not served here): one X.509 certificate, held as
' the framework's X509Certificate2.
Imports System.Security.Cryptography.X509Certificates

Namespace Chilkat

    Public Class Cert
        Friend ReadOnly Property X509 As X509Certificate2

        Friend Sub New(certificate As X509Certificate2)
            X509 = certificate
        End Sub

        Friend ReadOnly Property HasPrivateKey As Boolean
            Get
                Return X509 IsNot Nothing AndAlso X509.HasPrivateKey
            End Get
        End Property
    End Class

End Namespace
