' Stand-in for Chilkat's Socket (Chilkat .NET is not served here): a TCP (optionally TLS)
' connection on TcpClient/SslStream, directly or through an HTTP or SOCKS proxy (MailKit's proxy
' clients). Rest and OAuth2 take their server and proxy from it.
Imports System.IO
Imports System.Net.Security
Imports System.Net.Sockets

Namespace Chilkat

    Public Class Socket
        Private stream As Stream

        Public Property HttpProxyHostname As String = ""
        Public Property HttpProxyPort As Integer
        Public Property HttpProxyUsername As String = ""
        Public Property HttpProxyPassword As String = ""
        Public Property SocksHostname As String = ""
        Public Property SocksPort As Integer
        Public Property SocksUsername As String = ""
        Public Property SocksPassword As String = ""
        Public Property SocksVersion As Integer = 5

        Public Property ConnectFailReason As Integer
        Public Property LastErrorText As String = ""

        Friend Property RemoteHost As String = ""
        Friend Property RemotePort As Integer
        Friend Property Tls As Boolean

        Public Function Connect(hostname As String, port As Integer, ssl As Boolean, maxWaitMs As Integer) As Boolean
            Close()
            ConnectFailReason = 0
            LastErrorText = ""
            HostMap.Map(hostname, port, ssl)
            RemoteHost = hostname
            RemotePort = port
            Tls = ssl
            Try
                If String.IsNullOrEmpty(hostname) Then Throw New ArgumentException("Empty hostname")
                Dim proxy = MakeProxyClient(HttpProxyHostname, HttpProxyPort, HttpProxyUsername, HttpProxyPassword, SocksHostname, SocksPort, SocksUsername, SocksPassword, SocksVersion)
                Dim timeout = If(maxWaitMs > 0, maxWaitMs, 30000)
                If proxy IsNot Nothing Then
                    stream = proxy.Connect(hostname, port, timeout)
                Else
                    Dim client As New TcpClient()
                    Dim pending = client.ConnectAsync(hostname, port)
                    If Not pending.Wait(timeout) Then
                        client.Close()
                        Throw New TimeoutException("Connect timed out")
                    End If
                    stream = client.GetStream()
                End If
                If ssl Then
                    Dim tlsStream As New SslStream(stream, False, AddressOf AnyServerCertificate)
                    tlsStream.AuthenticateAsClient(hostname)
                    stream = tlsStream
                End If
                Return True
            Catch ex As Exception
                ConnectFailReason = FailReason(ex, hostname)
                LastErrorText = ex.ToString()
                Close()
                Return False
            End Try
        End Function

        Friend ReadOnly Property IsConnected As Boolean
            Get
                Return stream IsNot Nothing
            End Get
        End Property

        Friend Sub Close()
            Try
                If stream IsNot Nothing Then stream.Dispose()
            Catch
            End Try
            stream = Nothing
        End Sub
    End Class

End Namespace
