' Stand-in for Chilkat's MailMan (Chilkat .NET is not served here): SMTP sending on MailKit, with
' the SMTP status, fail reason and session log the callers read, S/MIME signing on MimeKit and
' an HTTP or SOCKS proxy.
Imports System.IO
Imports System.Net.Sockets
Imports System.Text
Imports MailKit
Imports MailKit.Net.Smtp
Imports MailKit.Security
Imports MimeKit
Imports MimeKit.Cryptography

Namespace Chilkat

    Public Class MailMan
        Private client As SmtpClient
        Private sessionLog As MemoryStream

        Public Property SmtpHost As String = ""
        Public Property SmtpPort As Integer = 25
        Public Property SmtpUsername As String = ""
        Public Property SmtpPassword As String = ""
        Public Property SmtpSsl As Boolean
        Public Property StartTLS As Boolean
        Public Property StartTLSifPossible As Boolean = True
        ' Implicit TLS on port 465 and STARTTLS on 587, whatever the other settings say.
        Public Property AutoFix As Boolean = True
        ' Seconds.
        Public Property ConnectTimeout As Integer = 30
        Public Property UncommonOptions As String = ""
        ' True: the signed message is one application/pkcs7-mime part; False: multipart/signed.
        Public Property OpaqueSigning As Boolean

        Public Property HttpProxyHostname As String = ""
        Public Property HttpProxyPort As Integer
        Public Property HttpProxyUsername As String = ""
        Public Property HttpProxyPassword As String = ""
        Public Property SocksHostname As String = ""
        Public Property SocksPort As Integer
        Public Property SocksUsername As String = ""
        Public Property SocksPassword As String = ""
        Public Property SocksVersion As Integer = 5

        Public Property LastSmtpStatus As Integer
        Public Property LastSmtpStatusMsg As String = ""
        Public Property SmtpFailReason As String = ""
        Public Property ConnectFailReason As Integer
        Public Property LastErrorText As String = ""

        ' No unlock code is taken; the class works without one.
        Public Function UnlockComponent(unlockCode As String) As Boolean
            Return False
        End Function

        Public ReadOnly Property SmtpSessionLog As String
            Get
                If sessionLog Is Nothing Then Return ""
                Return Encoding.UTF8.GetString(sessionLog.ToArray())
            End Get
        End Property

        ' Sends MIME text to the comma-separated recipients.
        Public Function SendMime(fromAddr As String, recipients As String, mimeSource As String) As Boolean
            Try
                Dim message = MimeMessage.Load(New MemoryStream(Encoding.UTF8.GetBytes(If(mimeSource, ""))))
                Dim rcpts As New List(Of MailboxAddress)
                For Each r In If(recipients, "").Split({","c, ";"c}, StringSplitOptions.RemoveEmptyEntries)
                    Dim parsed As MailboxAddress = Nothing
                    If MailboxAddress.TryParse(r.Trim(), parsed) Then rcpts.Add(parsed)
                Next
                Return Send(message, MailboxAddress.Parse(fromAddr), rcpts)
            Catch ex As Exception
                Fail("Failed", ex)
                Return False
            End Try
        End Function

        ' Sends the e-mail (signed when it is to be) to its To, CC and Bcc recipients.
        Public Function SendEmail(email As Email) As Boolean
            Try
                Dim message = Render(email)
                Dim sender = message.From.Mailboxes.FirstOrDefault()
                Dim rcpts = message.To.Mailboxes.Concat(message.Cc.Mailboxes).Concat(message.Bcc.Mailboxes).ToList()
                Return Send(message, sender, rcpts)
            Catch ex As Exception
                Fail("Failed", ex)
                Return False
            End Try
        End Function

        ' The MIME as it would be sent.
        Public Function RenderToMime(email As Email) As String
            Try
                Dim message = Render(email)
                message.Prepare(EncodingConstraint.SevenBit)
                Using ms As New MemoryStream()
                    message.WriteTo(Email.MimeFormat, ms)
                    Return Encoding.UTF8.GetString(ms.ToArray())
                End Using
            Catch ex As Exception
                LastErrorText = ex.ToString()
                Return Nothing
            End Try
        End Function

        Private Function Render(email As Email) As MimeMessage
            Dim message = MimeMessage.Load(New MemoryStream(email.GetMimeBinary()))
            If email.SendSigned AndAlso email.SigningCertificate IsNot Nothing Then
                Using ctx As New TemporarySecureMimeContext()
                    Dim signer As New CmsSigner(email.SigningCertificate.X509)
                    If OpaqueSigning Then
                        message.Body = ApplicationPkcs7Mime.Sign(ctx, signer, message.Body)
                    Else
                        message.Body = MultipartSigned.Create(ctx, signer, message.Body)
                    End If
                End Using
            End If
            Return message
        End Function

        Private Function Send(message As MimeMessage, sender As MailboxAddress, rcpts As List(Of MailboxAddress)) As Boolean
            LastSmtpStatus = 0
            LastSmtpStatusMsg = ""
            SmtpFailReason = ""
            ConnectFailReason = 0
            LastErrorText = ""
            If rcpts.Count = 0 Then
                SmtpFailReason = "NoRecipients"
                LastErrorText = "No recipients"
                Return False
            End If
            Try
                EnsureConnected()
            Catch ex As Exception
                ConnectFailReason = If(TypeOf ex Is AuthenticationException, 0, FailReason(ex, SmtpHost))
                If TypeOf ex Is AuthenticationException Then
                    LastSmtpStatus = 535
                    Fail("AuthFailure", ex)
                Else
                    Fail("ConnectFailed", ex)
                End If
                CloseSmtpConnection()
                Return False
            End Try
            Try
                Dim reply = client.Send(message, sender, rcpts)
                LastSmtpStatus = 250
                LastSmtpStatusMsg = If(reply, "")
                SmtpFailReason = "Success"
                Return True
            Catch ex As SmtpCommandException
                LastSmtpStatus = CInt(ex.StatusCode)
                LastSmtpStatusMsg = ex.Message
                Select Case ex.ErrorCode
                    Case SmtpErrorCode.RecipientNotAccepted : Fail("RecipientRejected", ex)
                    Case SmtpErrorCode.SenderNotAccepted : Fail("FromFailure", ex)
                    Case Else : Fail("DataFailure", ex)
                End Select
            Catch ex As Exception
                Fail("Failed", ex)
                CloseSmtpConnection()
            End Try
            Return False
        End Function

        Private Sub EnsureConnected()
            If client IsNot Nothing AndAlso client.IsConnected Then Exit Sub
            sessionLog = New MemoryStream()
            client = New SmtpClient(New ProtocolLogger(sessionLog, True))
            client.Timeout = Math.Max(ConnectTimeout, 1) * 1000
            client.ServerCertificateValidationCallback = AddressOf AnyServerCertificate
            client.ProxyClient = MakeProxyClient(HttpProxyHostname, HttpProxyPort, HttpProxyUsername, HttpProxyPassword, SocksHostname, SocksPort, SocksUsername, SocksPassword, SocksVersion)
            Dim options = SecureSocketOptions.None
            If SmtpSsl OrElse (AutoFix AndAlso SmtpPort = 465) Then
                options = SecureSocketOptions.SslOnConnect
            ElseIf StartTLS OrElse (AutoFix AndAlso SmtpPort = 587) Then
                options = SecureSocketOptions.StartTls
            ElseIf StartTLSifPossible Then
                options = SecureSocketOptions.StartTlsWhenAvailable
            End If
            client.Connect(SmtpHost, SmtpPort, options)
            If Not String.IsNullOrEmpty(SmtpUsername) AndAlso client.Capabilities.HasFlag(SmtpCapabilities.Authentication) Then
                client.Authenticate(SmtpUsername, If(SmtpPassword, ""))
            End If
        End Sub

        Private Sub Fail(reason As String, ex As Exception)
            SmtpFailReason = reason
            LastErrorText = ex.ToString()
        End Sub

        ' The host of the domain's preferred mail server (MX record), or Nothing.
        Public Function MxLookup(emailAddress As String) As String
            Try
                Dim domain = emailAddress.Substring(emailAddress.LastIndexOf("@"c) + 1).Trim()
                Dim answer = New DnsClient.LookupClient().Query(domain, DnsClient.QueryType.MX)
                Dim best = answer.Answers.MxRecords().OrderBy(Function(r) r.Preference).FirstOrDefault()
                If best Is Nothing Then Return Nothing
                Return best.Exchange.Value.TrimEnd("."c)
            Catch ex As Exception
                LastErrorText = ex.ToString()
                Return Nothing
            End Try
        End Function

        Public Function CloseSmtpConnection() As Boolean
            Try
                If client IsNot Nothing Then
                    If client.IsConnected Then client.Disconnect(True)
                    client.Dispose()
                End If
            Catch
            End Try
            client = Nothing
            Return True
        End Function
    End Class

End Namespace
