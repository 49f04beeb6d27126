' Shared by the network stand-ins (Socket, MailMan, Http, Rest): Chilkat's connect-fail
' codes for framework exceptions, and the proxy client for the proxy settings.
Imports System.Net
Imports System.Net.Sockets
Imports MailKit.Net.Proxy

Namespace Chilkat

    Friend Module NetShared

        ' Chilkat's ConnectFailReason for a failed connect: 1 empty host, 2 DNS lookup failed,
        ' 6 timed out, 7 rejected, 50 proxy authentication, 100/103 TLS.
        Friend Function FailReason(ex As Exception, host As String) As Integer
            If String.IsNullOrEmpty(host) Then Return 1
            Dim e = ex
            While e IsNot Nothing
                If TypeOf e Is SocketException Then
                    Select Case DirectCast(e, SocketException).SocketErrorCode
                        Case SocketError.HostNotFound, SocketError.NoData, SocketError.TryAgain : Return 2
                        Case SocketError.TimedOut : Return 6
                        Case Else : Return 7
                    End Select
                End If
                If TypeOf e Is TimeoutException OrElse TypeOf e Is OperationCanceledException Then Return 6
                If TypeOf e Is Global.System.Security.Authentication.AuthenticationException OrElse TypeOf e Is MailKit.Security.SslHandshakeException Then Return 103
                If TypeOf e Is ProxyProtocolException AndAlso e.Message.IndexOf("auth", StringComparison.OrdinalIgnoreCase) >= 0 Then Return 50
                If TypeOf e Is WebException Then
                    Select Case DirectCast(e, WebException).Status
                        Case WebExceptionStatus.NameResolutionFailure : Return 2
                        Case WebExceptionStatus.Timeout : Return 6
                        Case WebExceptionStatus.TrustFailure, WebExceptionStatus.SecureChannelFailure : Return 103
                    End Select
                End If
                e = e.InnerException
            End While
            Return 7
        End Function

        ' A proxy client for the given HTTP (CONNECT) or SOCKS proxy, or Nothing without one.
        Friend Function MakeProxyClient(httpHost As String, httpPort As Integer, httpUser As String, httpPassword As String,
                                        socksHost As String, socksPort As Integer, socksUser As String, socksPassword As String, socksVersion As Integer) As IProxyClient
            If Not String.IsNullOrEmpty(socksHost) Then
                Dim cred = If(String.IsNullOrEmpty(socksUser), Nothing, New NetworkCredential(socksUser, socksPassword))
                Dim port = If(socksPort > 0, socksPort, 1080)
                If socksVersion = 4 Then
                    Return If(cred Is Nothing, New Socks4Client(socksHost, port), New Socks4Client(socksHost, port, cred))
                End If
                Return If(cred Is Nothing, New Socks5Client(socksHost, port), New Socks5Client(socksHost, port, cred))
            End If
            If Not String.IsNullOrEmpty(httpHost) Then
                Dim port = If(httpPort > 0, httpPort, 8080)
                If String.IsNullOrEmpty(httpUser) Then Return New HttpProxyClient(httpHost, port)
                Return New HttpProxyClient(httpHost, port, New NetworkCredential(httpUser, httpPassword))
            End If
            Return Nothing
        End Function

        ' Chilkat does not require a valid server certificate unless told to; neither do these.
        Friend Function AnyServerCertificate(sender As Object, certificate As Global.System.Security.Cryptography.X509Certificates.X509Certificate,
                                             chain As Global.System.Security.Cryptography.X509Certificates.X509Chain, errors As Global.System.Net.Security.SslPolicyErrors) As Boolean
            Return True
        End Function

    End Module

End Namespace
