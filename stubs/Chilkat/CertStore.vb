' Stand-in for Chilkat's CertStore (Chilkat .NET is not served here): certificates from a PFX file
' or a system store, on the framework's X509 classes (under Mono its own store folders).
Imports System.Security.Cryptography.X509Certificates

Namespace Chilkat

    Public Class CertStore
        Private ReadOnly certs As New X509Certificate2Collection()

        Public Function LoadPfxFile(pfxFilename As String, password As String) As Boolean
            Try
                Dim loaded As New X509Certificate2Collection()
                loaded.Import(pfxFilename, password, X509KeyStorageFlags.Exportable Or X509KeyStorageFlags.PersistKeySet)
                certs.Clear()
                certs.AddRange(loaded)
                Return True
            Catch
                Return False
            End Try
        End Function

        ' storeLocation is "CurrentUser" or "LocalMachine"; storeName e.g. "My".
        Public Function OpenWindowsStore(locationName As String, storeName As String, openReadOnly As Boolean) As Boolean
            Try
                Dim location = If(String.Equals(locationName, "CurrentUser", StringComparison.OrdinalIgnoreCase), StoreLocation.CurrentUser, StoreLocation.LocalMachine)
                Dim store As New X509Store(If(String.IsNullOrEmpty(storeName), "My", storeName), location)
                store.Open(If(openReadOnly, OpenFlags.ReadOnly, OpenFlags.ReadWrite) Or OpenFlags.OpenExistingOnly)
                certs.Clear()
                certs.AddRange(store.Certificates)
                store.Close()
                Return True
            Catch
                Return False
            End Try
        End Function

        Public ReadOnly Property NumCertificates As Integer
            Get
                Return certs.Count
            End Get
        End Property

        Public Function GetCertificate(index As Integer) As Cert
            If index < 0 OrElse index >= certs.Count Then Return Nothing
            Return New Cert(certs(index))
        End Function

        ' The first certificate one of whose subject parts (CN, E, O, OU, ...) equals the text,
        ' ignoring case; Nothing when none does.
        Public Function FindCertBySubject(subject As String) As Cert
            If String.IsNullOrEmpty(subject) Then Return Nothing
            For Each c As X509Certificate2 In certs
                For Each rdn In c.SubjectName.Format(True).Split({vbLf, vbCr}, StringSplitOptions.RemoveEmptyEntries)
                    Dim i = rdn.IndexOf("="c)
                    If i > 0 AndAlso String.Equals(rdn.Substring(i + 1).Trim(), subject.Trim(), StringComparison.OrdinalIgnoreCase) Then Return New Cert(c)
                Next
            Next
            Return Nothing
        End Function
    End Class

End Namespace
