''' <summary>
''' Sends an outgoing automation message through either an SMTP server or the SendGrid web API, and
''' reports the outcome in a result object holding a success flag, failure text, a retry flag and
''' the payload size. Send validates the message and picks the route from the configured option.
''' SendSMTP sorts server failures into retry or give-up, and on a permanent failure it mails an
''' HTML undeliverable notice back to the original sender through the server set in local settings.
''' The classes hold no fields, so each call builds its own mail or REST objects.
''' </summary>
Public Class clsSendOutgoingEmailResult
    Public Property Success As Boolean
    Public Property FailedReason As String = ""
    ''' <summary>
    ''' Retry defaults to False, so validation failures and exceptions are final unless a path sets
    ''' it explicitly.
    ''' </summary>
    Public Property Retry As Boolean
    ''' <summary>
    ''' Size is the character length of the SendGrid JSON or MIME text that was submitted, and stays
    ''' 0 when sending stops before that point.
    ''' </summary>
    Public Property Size As Integer
End Class

Public Class clsSendOutgoingEmail
    ''' <summary>
    ''' Checks run in a fixed order: sending enabled, then each recipient's address, then recipient
    ''' count. Only after all of them pass is the transport chosen.
    ''' </summary>
    Public Function Send(ThisMessage As clsAutomationOutgoingMessage, Optional RetryCount As Integer = 0) As clsSendOutgoingEmailResult
        Try

            Dim fnReturn As New clsSendOutgoingEmailResult

            If ThisMessage.SendVia.Enabled = False Then
                fnReturn.FailedReason = $"Failed to send to: {ThisMessage.SendTo.Data}. No email sending options configured."
                Return fnReturn
            End If

            ' The first invalid address ends the send, so no recipient gets the message when any
            ' address is bad.
            For Each Recipient As clsMessageRecipient In ThisMessage.SendTo.Items
                If Recipient.IsValidEmailAddress = False Then
                    fnReturn.FailedReason = $"Failed to send to: {Recipient.Email}. Invalid email address."
                    Return fnReturn
                End If
            Next

            ' An empty recipient list passes the loop above untouched, so it is caught here.
            If ThisMessage.SendTo.Count = 0 Then
                fnReturn.FailedReason = "Failed to send email. No recipients."
                Return fnReturn
            End If

            'SEND
            If ThisMessage.SendVia.SendViaOption = 1 Then
                Return SendSMTP(ThisMessage, RetryCount)
            Else
                Return SendGrid(ThisMessage)
            End If

        Catch
            ' An unexpected exception yields a result with Retry False, so the message is not
            ' retried.
            Return New clsSendOutgoingEmailResult With {
                .FailedReason = Err.Description
            }
        End Try
    End Function

    ''' <summary>
    ''' Opens a TLS socket to SendGrid, attaches it to the REST object, and POSTs the message's
    ''' prepared JSON to the v3 mail send endpoint with a bearer key.
    ''' </summary>
    Private Function SendGrid(ThisMessage As clsAutomationOutgoingMessage) As clsSendOutgoingEmailResult
        Dim fnReturn As New clsSendOutgoingEmailResult

        Try
            Dim RestSendGrid As New Chilkat.Rest
            Dim Socket As New Chilkat.Socket
            TGlobals.LocalSettings.ChilkatFunctions.SetSocketProxy(Socket)
            'Connect (SSL)
            Dim RestSSL As Boolean
            ' The socket goes through the configured proxy with a 5000 ms connect timeout. If
            ' either the connect or UseConnection fails, RestSSL stays False and the failure is
            ' marked retryable.
            If Socket.Connect("api.sendgrid.com", 443, True, 5000) Then
                RestSSL = RestSendGrid.UseConnection(Socket, True)
            End If
            If RestSSL = False Then
                fnReturn.FailedReason = $"Failed to send to {ThisMessage.FirstRecipientEmail}. Could not connect to SendGrid."
                fnReturn.Retry = True
                Return fnReturn
            End If

            'get json
            Dim SendGridJson As String = ThisMessage.SendGridJson
            ' A missing JSON body or API key is a configuration problem, so these returns leave
            ' Retry False.
            If SendGridJson.Length = 0 Then
                fnReturn.FailedReason = $"Failed to send to {ThisMessage.FirstRecipientEmail}. SendGrid Json could not be created."
                Return fnReturn
            End If

            'set header
            RestSendGrid.AddHeader("Content-Type", "application/json")

            'Set Authorisation Header
            Dim KeyProvided As Boolean
            If ThisMessage.SendVia IsNot Nothing Then
                If ThisMessage.SendVia.SendGridKey.Length > 0 Then
                    RestSendGrid.AddHeader("authorization", $"Bearer {ThisMessage.SendVia.SendGridKey}")
                    KeyProvided = True
                End If
            End If
            If KeyProvided = False Then
                fnReturn.FailedReason = $"Failed To send to {ThisMessage.SendTo.Data}. No SendGrid API Key."
                Return fnReturn
            End If

            fnReturn.Size = SendGridJson.Length
            Dim sbJson As New Chilkat.StringBuilder
            Call sbJson.SetString(SendGridJson)
            Dim sbResponse As New Chilkat.StringBuilder
            Dim success As Boolean = RestSendGrid.FullRequestSb("POST", "/v3/mail/send", sbJson, sbResponse)
            ' False here means the request never got a response, and the connection fail reason is
            ' reported; Retry keeps its default of False.
            If success = False Then
                'Connection failed
                fnReturn.FailedReason = $"Failed To send to {ThisMessage.SendTo.Data} ({RestSendGrid.ConnectFailReason.ChilkatConnectFailReason})"
            Else
                'Check responsecode for authorization issues
                Select Case RestSendGrid.ResponseStatusCode
                    ' Any status of 400 or above is a final failure. Codes 401, 403 and 500 get
                    ' readable text, and others show the bare code, so 429 gives "... 429". Every
                    ' status up to 399 counts as success.
                    Case > 399
                        Dim Reason As String = RestSendGrid.ResponseStatusCode.ToString
                        Select Case RestSendGrid.ResponseStatusCode
                            Case 401 : Reason = "Not Authorized. Check your SendGrid API Key"
                            Case 403 : Reason = "Forbidden."
                            Case 500 : Reason = "Failed. Check your SendGrid API Key"
                        End Select
                        fnReturn.FailedReason = $"Failed To send to {ThisMessage.SendTo.Data}. {Reason}"
                        fnReturn.Retry = False
                    Case Else
                        fnReturn.Success = True
                End Select
            End If
            RestSendGrid.Disconnect(5000)

            Return fnReturn

        Catch
            fnReturn.FailedReason = $"Failed to send: {Err.Description}"
            Return fnReturn
        End Try

    End Function

    ''' <summary>
    ''' Configures a fresh MailMan from the message's SendVia settings and submits the MIME text to
    ''' all recipients in one call. On failure it decides whether a retry is worthwhile and may send
    ''' a bounce notice to the sender.
    ''' </summary>
    Private Function SendSMTP(ThisMessage As clsAutomationOutgoingMessage, RetryCount As Integer) As clsSendOutgoingEmailResult

        Dim fnReturn As New clsSendOutgoingEmailResult

        Try

            'update mailman settings
            Dim MailMan As New Chilkat.MailMan
            TGlobals.LocalSettings.ChilkatFunctions.SetMailManProxy(MailMan)
            With MailMan
                .AutoFix = True
                .SmtpHost = ThisMessage.SendVia.SMTPServer
                .SmtpPort = ThisMessage.SendVia.SMTPPort
                .SmtpUsername = ThisMessage.SendVia.SMTPUser
                .SmtpPassword = ThisMessage.SendVia.SMTPPass
                .UncommonOptions = "EnableTls13" 'Allow TLS. This should not be necessary
                ' Option 1 forces STARTTLS, option 2 forces implicit SSL, and any other value lets
                ' the library upgrade when the server offers it.
                Select Case ThisMessage.SendVia.SMTPSSLOption
                    Case 1
                        .StartTLS = True
                        .SmtpSsl = False
                    Case 2
                        .SmtpSsl = True
                        .StartTLSifPossible = False
                        .StartTLS = False
                    Case Else
                        .StartTLSifPossible = True
                        .AutoFix = True
                        ' In automatic mode, port 587 additionally forces STARTTLS.
                        If .SmtpPort = 587 Then .StartTLS = True
                End Select

                Dim MimeText = ThisMessage.Mime
                Dim AddressFrom As String = ThisMessage.SentFromEmail
                ' When the message has no sender, the server-wide from address in local settings
                ' is used.
                If AddressFrom.Length = 0 Then
                    AddressFrom = TGlobals.LocalSettings.EmailFromAddress
                End If
                fnReturn.Size = MimeText.Length

                'attempt send
                If .SendMime(AddressFrom, ThisMessage.AllRecipientsCommaSeparated, MimeText) = False Then

                    'Check own server reason for failure
                    Dim ShowOnOutbox As Boolean = True
                    fnReturn.Retry = True
                    ' The rules run in sequence and the later ones win. For example 550 gives no
                    ' retry, 535 is first set False and then back to True, and 421 stays
                    ' retryable. Exactly 500 keeps the True from above.
                    If (.LastSmtpStatus > 500) And (.LastSmtpStatus < 1000) Then fnReturn.Retry = False
                    If (.LastSmtpStatus > 300) And (.LastSmtpStatus < 500) Then fnReturn.Retry = True
                    If .LastSmtpStatus = 535 Then fnReturn.Retry = True
                    ' Status 0 means no SMTP reply was received, so the failure is at connection
                    ' level and no bounce notice is sent.
                    If .LastSmtpStatus = 0 Then
                        'Error with connection
                        If .LastErrorText.Contains("SocketError: WSAEWOULDBLOCK") Then
                            'unable to connect send back to outbox
                            fnReturn.FailedReason = $"Could not connect to {.SmtpHost}"
                        Else
                            'server connection issue
                            fnReturn.FailedReason = .ConnectFailReason.ChilkatConnectFailReason
                            ' Among connection failures, only a DNS lookup failure stays
                            ' retryable.
                            If fnReturn.FailedReason <> "DNS lookup failed" Then
                                fnReturn.Retry = False
                            End If
                        End If
                        ShowOnOutbox = False
                    End If
                    ' After five or more retries the failure becomes final, whatever the status.
                    If RetryCount >= 5 Then fnReturn.Retry = False

                    ' For failures with an SMTP reply, the reason is built from the fail reason,
                    ' status code and server message, for example "... 550 mailbox unavailable".
                    If fnReturn.FailedReason.Length = 0 Then
                        fnReturn.FailedReason = $"{ .SmtpFailReason} { .LastSmtpStatus} { .LastSmtpStatusMsg}"
                    End If

                    ' A bounce goes out only for final failures that reached the server. It is
                    ' sent before the reason is wrapped, so the notice shows the bare reason.
                    If fnReturn.Retry = False And ShowOnOutbox = True Then
                        Call SendDeliveryFailureForOutbox(ThisMessage, fnReturn.FailedReason, .SmtpFailReason, .SmtpSessionLog, .SmtpHost, RetryCount)
                    End If
                    fnReturn.FailedReason = $"Failed to send to: {ThisMessage.SendTo.Data} ({fnReturn.FailedReason})"

                Else
                    fnReturn.Success = True
                End If

                'keep connection open?
                .CloseSmtpConnection()
            End With
            MailMan = Nothing

            Return fnReturn

        Catch
            fnReturn.FailedReason = $"Failed to send: {Err.Description}"
            Return fnReturn
        End Try

    End Function

    ''' <summary>
    ''' Builds an HTML table describing the failed delivery and mails it, with an "Undeliverable:"
    ''' subject, to the original sender through the server in local settings. Any error is ignored,
    ''' so the caller's result is unaffected.
    ''' </summary>
    Private Sub SendDeliveryFailureForOutbox(ThisMessage As clsAutomationOutgoingMessage, ErrorText As String, LastResponse As String, Transcript As String, Host As String, RetryCount As Integer)
        Try
            If ErrorText.Length = 0 Then Exit Sub 'not interested in connection issues
            If TGlobals.LocalSettings.Settings.EmailMailServer.Length = 0 Then Exit Sub
            ' The subject check is case-insensitive, so a failed notice, whose subject starts with
            ' this prefix, does not trigger another notice.
            If InStr(1, ThisMessage.Subject, "Undeliverable:", CompareMethod.Text) > 0 Then Exit Sub

            Dim ThisEmail As New Chilkat.Email
            Dim AddressTo As String = ""
            Dim AddressFrom As String = ""

            Dim html As New System.Text.StringBuilder
            AddressTo = ThisMessage.SentFromEmail
            If AddressTo.Length = 0 Then Exit Sub
            ' The value from JustEmailDomain on the sender is reused as the From domain and as the
            ' suffix of the Message-Id.
            AddressFrom = AddressTo.JustEmailDomain
            Dim UniqueId As String = $"{TGlobals.UniqueKey}@{AddressFrom}"

            html.AppendLine("<!DOCTYPE html>")
            html.AppendLine("<html>")
            html.AppendLine(" <body style='font-family:Arial;font-size:10pt;padding:10px;'>")
            html.AppendLine("  <table>")
            html.AppendLine(TableRow("ThinkAutomation Server Registered To", TGlobals.LocalSettings.RegisteredUser))
            html.AppendLine(TableRow("ThinkAutomation Server Version", TGlobals.LocalSettings.BuildNumber))
            If ThisMessage.Automation IsNot Nothing Then html.AppendLine(TableRow("Automation", ThisMessage.Automation.Name))
            html.AppendLine(TableRow(" ", " "))
            html.AppendLine(TableRow("Subject", ThisMessage.Subject))
            If LastResponse.Length > 0 Then html.AppendLine(TableRow("Delivery Failure", LastResponse))
            html.AppendLine(TableRow("Recipient", ThisMessage.SendTo.Data))
            html.AppendLine(TableRow("Sender", ThisMessage.SentFrom))
            If Host.Length > 0 Then html.AppendLine(TableRow("While talking to", Host))
            ' A non-zero retry count is appended, so a third retry shows "reason (Retry 3)".
            html.AppendLine(TableRow("Reason", $"{ErrorText}{IIf(RetryCount > 0, $" (Retry {RetryCount})", "")}"))
            html.AppendLine(TableRow(" ", " "))
            If Transcript.Length > 0 Then
                html.AppendLine(TableRow("SMTP Transcript", Transcript))
                html.AppendLine(TableRow(" ", " "))
            End If
            html.AppendLine("  </table>")
            html.AppendLine(" </body>")
            html.AppendLine("</html>")

            'Set the HTML alternative body
            ThisEmail.ClearTo()
            ThisEmail.AddTo("", AddressTo)
            ThisEmail.FromAddress = $"thinkautomation@{AddressFrom}"
            ThisEmail.Subject = $"Undeliverable: {ThisMessage.Subject}"
            ThisEmail.Mailer = $"ThinkAutomation {TGlobals.LocalSettings.ApplicationBuildNumber}"
            ThisEmail.SetHtmlBody(html.ToString)
            ThisEmail.AddHeaderField("Message-Id", UniqueId)
            ThisEmail.RemoveHeaderField("CKX-Bounce-Address")

            'update mailman settings
            Dim MailMan As New Chilkat.MailMan
            TGlobals.LocalSettings.ChilkatFunctions.SetMailManProxy(MailMan)
            With MailMan
                ' This separate MailMan uses the server-wide settings rather than the message's
                ' SendVia, with the same three SSL options and port-587 rule as SendSMTP.
                .ConnectTimeout = 10
                .AutoFix = True
                .SmtpHost = TGlobals.LocalSettings.Settings.EmailMailServer
                .SmtpPort = TGlobals.LocalSettings.Settings.EmailServerPort
                .SmtpUsername = TGlobals.LocalSettings.Settings.EmailUserName
                .SmtpPassword = TGlobals.LocalSettings.Settings.EmailPassword
                .UncommonOptions = "EnableTls13" 'Allow TLS. This should not be necessary
                Select Case TGlobals.LocalSettings.Settings.EmailSSLOption
                    Case 1
                        .StartTLS = True
                        .SmtpSsl = False
                    Case 2
                        .SmtpSsl = True
                        .StartTLSifPossible = False
                        .StartTLS = False
                    Case Else
                        .StartTLSifPossible = True
                        .AutoFix = True
                        If TGlobals.LocalSettings.Settings.EmailServerPort = 587 Then .StartTLS = True
                End Select

                ' The send result is not checked; a failed notice simply goes unsent.
                Call .SendEmail(ThisEmail)
                Call .CloseSmtpConnection()
            End With
            MailMan = Nothing

        Catch
        End Try
    End Sub

    ''' <summary>
    ''' A header of " " makes a spacer row with &amp;nbsp; in the cell; otherwise the header is
    ''' HTML-encoded and followed by ":&amp;nbsp;". IIf returns Object, which is why ToString is
    ''' applied before concatenation.
    ''' </summary>
    Private Function TableRow(Header As String, Text As String) As String
        Return "   <tr><td><b>" + IIf(Header = " ", "&nbsp;", Header.HTMLEncode() & ":&nbsp;").ToString + "</b></td><td>" & IIf(Text = " ", "&nbsp;", Text.HTMLEncode()).ToString & "</td></tr>"
    End Function

End Class
