Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports ThinkAutomationCoreClasses
Imports ThinkAutomationCoreClasses.ThinkAutomation
Imports Xunit

''' <summary>
''' The jobs that run on the Chilkat stand-in's mail, MIME and network classes, through the library's
''' own callers: parsing a message, the queue intake, outgoing MIME, SMTP sending to a responder on
''' 127.0.0.1, bounce detection, the REST and HTTP clients against a local listener, and the local
''' secret store.
''' </summary>
Public Class ChilkatMailAndNetworkTests

    Private Shared ReadOnly Folder As String = Path.Combine(Path.GetTempPath(), "ChilkatMailAndNetworkTests")

    Shared Sub New()
        Directory.CreateDirectory(Folder)
        If TGlobals.LocalSettings Is Nothing Then
            TGlobals.LocalSettings = New clsThinkAutomationLocalSettings(Folder) With {.Settings = New clsSettings}
        End If
        ' Another test class may have set local settings without server settings; Markdown mail reads its CSS there.
        If TGlobals.LocalSettings.Settings Is Nothing Then TGlobals.LocalSettings.Settings = New clsSettings
    End Sub

    Private Shared Function Mime(ParamArray Lines As String()) As String
        Return String.Join(vbCrLf, Lines) & vbCrLf
    End Function

    ' Plain and HTML bodies, a PDF attachment and an inline image the HTML refers to.
    Private Shared ReadOnly IncomingMime As String = Mime(
        "From: Pat Jones <pat@example.org>", "To: Sales <sales@contoso.example>, help@contoso.example",
        "Cc: lee@example.org", "Subject: Order 1234", "Date: Tue, 01 Dec 2026 10:00:00 +0000",
        "Message-ID: <m1@example.org>", "X-Priority: 1 (Highest)", "MIME-Version: 1.0",
        "Content-Type: multipart/mixed; boundary=""mix""", "",
        "--mix", "Content-Type: multipart/alternative; boundary=""alt""", "",
        "--alt", "Content-Type: text/plain; charset=utf-8", "", "Please ship order 1234.",
        "--alt", "Content-Type: multipart/related; boundary=""rel""", "",
        "--rel", "Content-Type: text/html; charset=utf-8", "", "<p>Please ship <b>order 1234</b>.</p><img src=""cid:logo1"">",
        "--rel", "Content-Type: image/png; name=""logo.png""", "Content-ID: <logo1>", "Content-Transfer-Encoding: base64", "", "AQIDBA==",
        "--rel--", "--alt--",
        "--mix", "Content-Type: application/pdf; name=""order.pdf""", "Content-Disposition: attachment; filename=""order.pdf""",
        "Content-Transfer-Encoding: base64", "", Convert.ToBase64String(Encoding.ASCII.GetBytes("%PDF-1.4 order")),
        "--mix--")

    <Fact>
    Public Sub IncomingMimeFillsTheMessageAndSavesItsAttachments()
        Dim Message As New clsMessage(Nothing, New clsAutomation)
        Message.Mime = IncomingMime
        Assert.Equal("pat@example.org", Message.From.FirstAddress)
        Assert.Equal("Order 1234", Message.Subject)
        Assert.Equal(2, Message.ToAddress.Count)
        Assert.Equal("lee@example.org", Message.CC.FirstAddress)
        Assert.Contains("Please ship order 1234.", Message.BodyPlainText)
        Assert.Contains("<b>order 1234</b>", Message.BodyHTML)
        Assert.Equal("HIGH", Message.Importance)
        Assert.Equal(New Date(2026, 12, 1, 10, 0, 0, DateTimeKind.Utc).ToLocalTime, Message.Dated)
        ' The attachment and the related image are saved to the task's temp folder.
        Dim Pdf = Message.Attachments.Items.Single
        Assert.Equal("order.pdf", Pdf.Name)
        Assert.Equal("%PDF-1.4 order", File.ReadAllText(Pdf.Location))
        Dim Logo = Message.RelatedItems.Items.Single
        Assert.Equal("logo1", Logo.RelatedContentID)
        Assert.Equal(New Byte() {1, 2, 3, 4}, File.ReadAllBytes(Logo.Location))
        ' Not a delivery report.
        Assert.Equal("", Message.BounceType)

        ' A static source's MIME has CRLF line ends, so %Msg_Text% is the text after the headers.
        Message.Mime = New clsMessageSourceTypeStatic With {.AutoRunFrom = "ops@acme.test", .AutoRunTo = "bot@acme.test",
            .AutoRunSubject = "Stock", .AutoRunBody = "Run the stock report" & vbCrLf & "for store 12"}.Mime
        Assert.Equal("Run the stock report" & vbCrLf & "for store 12", Message.MessageText.TrimEnd)
    End Sub

    <Fact>
    Public Sub DeliveryReportIsAHardBounceForTheFailedRecipient()
        Dim Message As New clsMessage(Nothing, New clsAutomation) With {.DontSaveAttachments = True}
        Message.Mime = Mime("From: Mail Delivery System <MAILER-DAEMON@mx.example.org>", "To: sales@contoso.example",
            "Subject: Undelivered Mail Returned to Sender", "MIME-Version: 1.0",
            "Content-Type: multipart/report; report-type=delivery-status; boundary=""r""", "",
            "--r", "Content-Type: text/plain", "", "Your message could not be delivered.",
            "--r", "Content-Type: message/delivery-status", "", "Reporting-MTA: dns; mx.example.org", "",
            "Final-Recipient: rfc822; nobody@example.org", "Action: failed", "Status: 5.1.1", "",
            "--r--")
        Assert.Equal("Hard Bounce", Message.BounceType)
        Assert.Equal("nobody@example.org", Message.BounceAddress)
    End Sub

    <Fact>
    Public Sub QueueIntakeNamesDuplicateAttachmentsApart()
        Dim Queued As New clsQueuedMessageNew With {.Mime = Mime(
            "From: pat@example.org", "To: sales@contoso.example", "Subject: Two reports", "MIME-Version: 1.0",
            "Content-Type: multipart/mixed; boundary=""m""", "",
            "--m", "Content-Type: text/plain", "", "See attached.",
            "--m", "Content-Type: text/csv; name=""report.csv""", "Content-Disposition: attachment; filename=""report.csv""", "", "a,b",
            "--m", "Content-Type: text/csv; name=""report.csv""", "Content-Disposition: attachment; filename=""report.csv""", "", "c,d",
            "--m--")}
        Dim Detail = Queued.MessageDetail
        Assert.Equal("Two reports", Detail.Subject)
        Assert.Equal("pat@example.org", Detail.SentFrom)
        ' The second copy gets its index before the extension and the stored MIME is rewritten.
        Dim Eml As New Chilkat.Email
        Assert.True(Eml.SetFromMimeText(Queued.Mime))
        Assert.Equal({"report.csv", "report1.csv"}, {Eml.GetAttachmentFilename(0), Eml.GetAttachmentFilename(1)})
        Assert.Equal("c,d", Encoding.ASCII.GetString(Eml.GetAttachmentData(1)))
    End Sub

    <Fact>
    Public Sub QueueIntakeDropsOrUnzipsAttachmentsAsTheSourceSays()
        Dim Zip As New MemoryStream
        Using Archive As New IO.Compression.ZipArchive(Zip, IO.Compression.ZipArchiveMode.Create, True)
            For Each Pair In {("a.txt", "alpha"), ("b.txt", "beta")}
                Using Writer As New StreamWriter(Archive.CreateEntry(Pair.Item1).Open())
                    Writer.Write(Pair.Item2)
                End Using
            Next
        End Using
        Dim Text = Mime("From: pat@example.org", "To: sales@contoso.example", "Subject: Files", "MIME-Version: 1.0",
            "Content-Type: multipart/mixed; boundary=""m""", "", "--m", "Content-Type: text/plain", "", "Zipped.",
            "--m", "Content-Type: application/zip; name=""files.zip""", "Content-Disposition: attachment; filename=""files.zip""",
            "Content-Transfer-Encoding: base64", "", Convert.ToBase64String(Zip.ToArray), "--m--")
        Dim Dropped As New clsQueuedMessageNew With {.Mime = Text}
        Dim Detail = Dropped.MessageDetail(New clsMessageSource With {.DropAttachments = True})
        Assert.False(Detail.Attachments)
        Dim Eml As New Chilkat.Email
        Assert.True(Eml.SetFromMimeText(Dropped.Mime))
        Assert.Equal(0, Eml.NumAttachments)
        Assert.Contains("Zipped.", Eml.GetPlainTextBody)
        ' Unzipped: the zip's two files take its place, in the detail and in the stored MIME.
        Dim Unzipped As New clsQueuedMessageNew With {.Mime = Text}
        Assert.Equal("a.txt,b.txt", Unzipped.MessageDetail(New clsMessageSource With {.UnzipAttachments = True}).AttachmentNames)
        Assert.True(Eml.SetFromMimeText(Unzipped.Mime))
        Assert.Equal(2, Eml.NumAttachments)
        Assert.Equal("beta", Encoding.ASCII.GetString(Eml.GetAttachmentData(1)))
    End Sub

    Private Shared Function Outgoing() As clsAutomationOutgoingMessage
        Return New clsAutomationOutgoingMessage With {
            .SentFrom = "Sales <sales@contoso.example>", .SendTo = New clsMessageRecipients("pat@example.org"),
            .CC = New clsMessageRecipients("lee@example.org"), .Bcc = New clsMessageRecipients(""),
            .Subject = "Your order", .MessagePlainText = "It has shipped.", .MessageHtml = "<p>It has <b>shipped</b>.</p>",
            .Attachments = New List(Of clsAutomationOutgoingMessageAttachment) From {
                New clsAutomationOutgoingMessageAttachment With {.Filename = "invoice.txt", .Base64 = Convert.ToBase64String(Encoding.ASCII.GetBytes("Total 10"))}},
            .SendVia = New clsAutomationOutgoingMessageSendVia With {.SMTPServer = "127.0.0.1"}}
    End Function

    <Fact>
    Public Sub OutgoingMessageMimeReadsBackIntoAMessage()
        Dim Text = Outgoing().Mime
        Dim Back As New clsAutomationOutgoingMessage
        Back.SetFromMimeText(Text)
        Assert.Equal("Your order", Back.Subject)
        Assert.Equal("pat@example.org", Back.SendTo.FirstAddress)
        Assert.Equal("lee@example.org", Back.CC.FirstAddress)
        Assert.Contains("<b>shipped</b>", Back.MessageHtml)
        Assert.Contains("It has shipped.", Back.MessagePlainText)
        Dim Invoice = Back.Attachments.Single
        Assert.Equal("invoice.txt", Invoice.Filename)
        Assert.Equal("Total 10", Encoding.ASCII.GetString(Invoice.Binary))
    End Sub

    <Fact>
    Public Sub OutgoingMessageSaveMimeReplacesTheFile()
        Dim Target = Path.Combine(Folder, "outgoing.eml")
        File.WriteAllText(Target, "old content")
        Assert.True(Outgoing().SaveMime(Target))
        Dim Back As New clsAutomationOutgoingMessage
        Back.SetFromMimeText(File.ReadAllText(Target))
        Assert.Equal("Your order", Back.Subject)
        Assert.Equal("invoice.txt", Back.Attachments.Single.Filename)
        ' A folder that does not exist fails without throwing.
        Assert.False(Outgoing().SaveMime(Path.Combine(Folder, "no-such-folder", "x.eml")))
    End Sub

    <Fact>
    Public Sub OutgoingMessageSendGridJsonCarriesRecipientsBodiesAttachmentsAndPriority()
        Dim Message = Outgoing()
        Message.Importance = 2
        Dim Json = Newtonsoft.Json.Linq.JObject.Parse(Message.SendGridJson)
        Dim Personal = Json("personalizations")(0)
        Assert.Equal("pat@example.org", CStr(Personal("to")(0)("email")))
        Assert.Equal("lee@example.org", CStr(Personal("cc")(0)("email")))
        Assert.Null(Personal("bcc"))
        Assert.Equal("sales@contoso.example", CStr(Json("from")("email")))
        Assert.Equal("Sales", CStr(Json("from")("name")))
        Assert.Equal("Your order", CStr(Json("subject")))
        ' Plain text first, HTML second.
        Assert.Equal("text/plain", CStr(Json("content")(0)("type")))
        Assert.Contains("It has shipped.", CStr(Json("content")(0)("value")))
        Assert.Equal("text/html", CStr(Json("content")(1)("type")))
        Assert.Equal("invoice.txt", CStr(Json("attachments")(0)("filename")))
        Assert.Equal("Total 10", Encoding.ASCII.GetString(Convert.FromBase64String(CStr(Json("attachments")(0)("content")))))
        ' High importance goes out as X-Priority 1.
        Assert.Equal("1", CStr(Json("headers")("X-Priority")))
        ' A sender with no display name has no name.
        Message.SentFrom = "orders@acme.test"
        Json = Newtonsoft.Json.Linq.JObject.Parse(Message.SendGridJson)
        Assert.Equal("orders@acme.test", CStr(Json("from")("email")))
        Assert.Null(Json("from")("name"))
    End Sub

    <Fact>
    Public Sub SendMessageStepFillsFieldsTurnsMarkdownIntoHtmlAndAttachesFiles()
        Dim Incoming As New clsMessage(Nothing, New clsAutomation) With {.Subject = "Tom & Jerry", .From = New clsMessageRecipients("Pat <pat@example.org>")}
        Dim Files = {Path.Combine(Folder, "note.txt"), Path.Combine(Folder, "data.csv")}
        File.WriteAllText(Files(0), "Total 10") : File.WriteAllText(Files(1), "a,b")
        Dim SendStep As New clsActionMessage With {.From = "sales@contoso.example", .SendTo = "%Msg_FromEmail%", .Subject = "RE: %Msg_Subject%",
            .Body = "Thanks for **%Msg_Subject%**.", .Attachments = String.Join(",", Files)}
        Dim Result = SendStep.CreateOutgoingMessage(Incoming)
        Assert.True(Result.Success)
        Dim Send = Result.ThisSend
        Assert.Equal("RE: Tom & Jerry", Send.Subject)
        Assert.Equal("pat@example.org", Send.SendTo.FirstAddress)
        ' Markdown becomes a whole HTML page titled by the subject; the plain text is made from that page.
        Assert.Contains("<title>RE: Tom &amp; Jerry</title>", Send.MessageHtml)
        Assert.Contains("<p>Thanks for <strong>Tom &amp; Jerry</strong>.</p>", Send.MessageHtml)
        Assert.Equal("Thanks for Tom & Jerry.", Send.MessagePlainText.Trim)
        Assert.Equal({"note.txt", "data.csv"}, Send.Attachments.Select(Function(A) A.Filename))
        Assert.Equal("a,b", Encoding.ASCII.GetString(Send.Attachments(1).Binary))
        ' The HTML file form: fields in the file are HTML-encoded and the plain text comes from it.
        SendStep.Body = ""
        SendStep.HTMLFile = Path.Combine(Folder, "reply.htm")
        File.WriteAllText(SendStep.HTMLFile, "<html><body><p>About %Msg_Subject%</p></body></html>")
        Send = SendStep.CreateOutgoingMessage(Incoming).ThisSend
        Assert.Contains("<p>About Tom &amp; Jerry</p>", Send.MessageHtml)
        Assert.Equal("About Tom & Jerry", Send.MessagePlainText.Trim)
    End Sub

    ' The stored copy of IncomingMime as the message store query hands it to the web view.
    Private Shared Function StoredMessage() As clsDBMessageStoreMessage
        Dim Stored As New clsDBMessage(Nothing) With {._id = "msg1", .Subject = "Order 1234", .SentFrom = "Pat Jones <pat@example.org>",
            .SentTo = "sales@contoso.example", .Importance = "H", .MessageDate = New Date(2026, 12, 1, 10, 0, 0),
            .Attachments = True, .AttachmentNames = "order.pdf", .Mime = IncomingMime}
        Dim Query As New clsDBMessageStoreMessage
        Stored.AssignToQueryMessage(Query)
        Return Query
    End Function

    <Fact>
    Public Sub StoredMessageViewPageShowsHeadersAndAttachmentLinks()
        Dim Stored = StoredMessage()
        Dim Page = Stored.MessageViewRenderedHTML("Orders")
        Assert.Contains("<title>Order 1234</title>", Page)
        Assert.Contains("<a href=""mailto:pat@example.org""", Page)
        Assert.Contains("<a href=""mailto:lee@example.org""", Page)
        Assert.Contains("High", Page)
        Assert.Contains("Orders", Page)
        ' Only the regular attachment gets a button, linked through the hashed id.
        Assert.Contains($"viewmessagecontent?id={Stored.HashedIdForUrl}_a0"" target=""_blank"">order.pdf</a>", Page)
        Assert.DoesNotContain("_a1", Page)
        Assert.Contains($"viewmessagebody?id={Stored.HashedIdForUrl}", Page)
    End Sub

    <Fact>
    Public Sub StoredMessageAttachmentsAreFoundByNameAndSaved()
        Dim Stored = StoredMessage()
        Assert.Equal(2, Stored.AttachmentsTotalCount)
        Dim Pdf = Stored.Attachment(" ORDER.PDF")
        Assert.Equal("order.pdf", Pdf.FileName)
        Assert.Equal("application/pdf", Pdf.ContentType)
        Assert.Equal("%PDF-1.4 order", Encoding.ASCII.GetString(Convert.FromBase64String(Pdf.Data)))
        ' Related items are searched after the attachments.
        Dim Logo = Stored.Attachment("logo.png")
        Assert.Equal("logo1", Logo.ContentId)
        Assert.Equal(New Byte() {1, 2, 3, 4}, Convert.FromBase64String(Logo.Data))
        Assert.Null(Stored.Attachment("missing.txt"))
        ' Saved under another name: written under its own name, then moved.
        Dim Target = Path.Combine(Folder, "saved-" & Guid.NewGuid.ToString("N") & ".pdf")
        Assert.True(Stored.SaveAttachment(0, Target))
        Assert.Equal("%PDF-1.4 order", File.ReadAllText(Target))
        Assert.False(Stored.SaveAttachment(1, Target))
    End Sub

    ' A minimal SMTP responder on 127.0.0.1 that refuses recipients starting with "bad".
    Private Shared Function SmtpResponder(Received As Text.StringBuilder) As Integer
        Dim Listener As New TcpListener(IPAddress.Loopback, 0)
        Listener.Start()
        Threading.Tasks.Task.Run(
            Sub()
                Using Client = Listener.AcceptTcpClient(), Stream = Client.GetStream(), Reader As New StreamReader(Stream), Writer As New StreamWriter(Stream) With {.AutoFlush = True, .NewLine = vbCrLf}
                    Writer.WriteLine("220 localhost ready")
                    Dim InData = False
                    Do
                        Dim Line = Reader.ReadLine()
                        If Line Is Nothing Then Exit Do
                        If InData Then
                            If Line = "." Then InData = False : Writer.WriteLine("250 queued") Else Received.AppendLine(Line)
                            Continue Do
                        End If
                        Received.AppendLine(Line)
                        Dim Command = Line.ToUpperInvariant()
                        If Command.StartsWith("EHLO") Then
                            Writer.WriteLine("250 localhost")
                        ElseIf Command.StartsWith("RCPT TO:<BAD") Then
                            Writer.WriteLine("550 5.1.1 no such user")
                        ElseIf Command.StartsWith("DATA") Then
                            Writer.WriteLine("354 go ahead") : InData = True
                        ElseIf Command.StartsWith("QUIT") Then
                            Writer.WriteLine("221 bye") : Exit Do
                        Else
                            Writer.WriteLine("250 ok")
                        End If
                    Loop
                End Using
                Listener.Stop()
            End Sub)
        Return CType(Listener.LocalEndpoint, IPEndPoint).Port
    End Function

    <Fact>
    Public Sub SmtpSendDeliversTheMimeToEveryRecipient()
        Dim Received As New Text.StringBuilder
        Dim Message = Outgoing()
        Message.SendVia.SMTPPort = SmtpResponder(Received)
        Dim Result = New clsSendOutgoingEmail().Send(Message)
        Assert.True(Result.Success, Result.FailedReason)
        Dim Session = Received.ToString
        Assert.Contains("MAIL FROM:<sales@contoso.example>", Session)
        Assert.Contains("RCPT TO:<pat@example.org>", Session)
        Assert.Contains("RCPT TO:<lee@example.org>", Session)
        Assert.Contains("Subject: Your order", Session)
    End Sub

    <Fact>
    Public Sub SmtpRejectionAndRefusedConnectionAreNotRetried()
        Dim Message = Outgoing()
        Message.SendTo = New clsMessageRecipients("bad@example.org")
        Message.CC = New clsMessageRecipients("")
        Message.SendVia.SMTPPort = SmtpResponder(New Text.StringBuilder)
        Dim Rejected = New clsSendOutgoingEmail().Send(Message)
        Assert.False(Rejected.Success)
        Assert.False(Rejected.Retry)
        Assert.Contains("550", Rejected.FailedReason)
        ' Nothing listens on the port any more: a connection-level failure, not retried.
        Dim Refused = New clsSendOutgoingEmail().Send(Message)
        Assert.False(Refused.Success)
        Assert.False(Refused.Retry)
        Assert.Contains("Connect rejected", Refused.FailedReason)
    End Sub

    ' A local HTTP responder answering each request with its method, path, query, body and one
    ' header. Plain TcpListener: Mono's HttpListener stops parsing requests once a code-page
    ' encoding provider is registered in the process.
    Private Shared Function HttpResponder(Count As Integer) As String
        Dim Listener As New TcpListener(IPAddress.Loopback, 0)
        Listener.Start()
        Dim Worker As New Threading.Thread(
            Sub()
                Dim i As Integer = 0
                While i < Count
                    Using Client = Listener.AcceptTcpClient(), Stream = Client.GetStream()
                        Dim Reader As New StreamReader(Stream, Encoding.ASCII)
                        Dim First = Reader.ReadLine()
                        ' A connection that closes without a request (a reachability check) is not counted.
                        If First Is Nothing Then Continue While
                        i += 1
                        Dim Parts = First.Split(" "c)
                        Dim Length As Integer = 0, Auth As String = ""
                        Dim Line = Reader.ReadLine()
                        While Not String.IsNullOrEmpty(Line)
                            Dim Colon = Line.IndexOf(":"c)
                            Dim Name = Line.Substring(0, Colon).Trim.ToLower
                            If Name = "content-length" Then Length = CInt(Line.Substring(Colon + 1))
                            If Name = "authorization" Then Auth = Line.Substring(Colon + 1).Trim
                            Line = Reader.ReadLine()
                        End While
                        Dim Chars(Length - 1) As Char
                        If Length > 0 Then Reader.ReadBlock(Chars, 0, Length)
                        Dim Target As New Uri("http://127.0.0.1" & Parts(1))
                        Dim Answer As New Newtonsoft.Json.Linq.JObject From {
                            {"method", Parts(0)}, {"path", Target.AbsolutePath}, {"query", Target.Query}, {"body", New String(Chars)}, {"auth", Auth}}
                        Dim Body = Encoding.UTF8.GetBytes(Answer.ToString())
                        Dim Status = If(Target.AbsolutePath = "/missing", "404 Not Found", "200 OK")
                        Dim Head = Encoding.ASCII.GetBytes($"HTTP/1.1 {Status}{vbCrLf}Content-Type: application/json{vbCrLf}X-Request-Id: r{i}{vbCrLf}Content-Length: {Body.Length}{vbCrLf}Connection: close{vbCrLf}{vbCrLf}")
                        Stream.Write(Head, 0, Head.Length)
                        Stream.Write(Body, 0, Body.Length)
                    End Using
                End While
                Listener.Stop()
            End Sub) With {.IsBackground = True}
        Worker.Start()
        Return $"http://127.0.0.1:{CType(Listener.LocalEndpoint, IPEndPoint).Port}/"
    End Function

    <Fact>
    Public Sub RestClientSendsBodyQueryAndTokenAndReadsStatus()
        Dim Url = HttpResponder(2)
        Dim Rest As New clsHttpRest With {.AuthorizationToken = "Bearer abc", .Verb = "POST", .URL = Url & "orders", .ContentType = "application/json", .PostBody = "{""id"":1}"}
        Rest.AddQueryStringParameter("page", "2")
        Dim Answer = Newtonsoft.Json.Linq.JObject.Parse(Rest.SendRequest)
        Assert.Equal(200, Rest.LastStatus)
        Assert.Equal("POST", CStr(Answer("method")))
        Assert.Equal("?page=2", CStr(Answer("query")))
        Assert.Equal("{""id"":1}", CStr(Answer("body")))
        Assert.Equal("Bearer abc", CStr(Answer("auth")))
        Assert.Equal("r1", Rest.ResponseHeader("X-Request-Id"))
        ' An error status is reported with its text.
        Rest.Verb = "GET"
        Rest.URL = Url & "missing"
        Rest.SendRequest()
        Assert.Equal(404, Rest.LastStatus)
        Assert.False(Rest.LastStatusSuccess)
    End Sub

    <Fact>
    Public Sub ScriptHttpHelperSendsTheRequestItWasGiven()
        Dim Url = HttpResponder(1)
        Dim Http As New Scripting.helpersHttp With {.URL = Url & "items", .Verb = "PUT", .AuthorizationToken = "Bearer xyz", .ContentType = "application/json", .PostBody = "{""n"":2}"}
        Http.AddQueryStringParameter("q", "a")
        Dim Answer = Newtonsoft.Json.Linq.JObject.Parse(Http.SendRequest)
        Assert.Equal(200, Http.LastStatus)
        Assert.Equal("PUT", CStr(Answer("method")))
        Assert.Equal("/items", CStr(Answer("path")))
        Assert.Equal("?q=a", CStr(Answer("query")))
        Assert.Equal("{""n"":2}", CStr(Answer("body")))
        Assert.Equal("Bearer xyz", CStr(Answer("auth")))
    End Sub

    <Fact>
    Public Sub HttpRequestSendsAndDownloads()
        Dim Url = HttpResponder(2)
        Dim Request As New clsHttpRequest(Nothing, Nothing)
        Request.AddQueryStringParameter("q", "a b", False)
        Dim Response = Request.SendRequest("GET", Url & "search")
        Assert.True(Response.Success, Response.ErrorText)
        Assert.Equal("application/json", Response.ContentType)
        Assert.Equal("?q=a%20b", CStr(Newtonsoft.Json.Linq.JObject.Parse(Response.Response)("query")))
        Assert.Contains("X-Request-Id: r1", Response.LastHeaders, StringComparison.OrdinalIgnoreCase)
        Dim Target = Path.Combine(Folder, "download.json")
        Assert.True(New clsHttpRequest(Nothing, Nothing).Download(Url & "file", Target))
        Assert.Equal("/file", CStr(Newtonsoft.Json.Linq.JObject.Parse(File.ReadAllText(Target))("path")))
        ' Nothing listens any more: the request fails with the connect-fail reason.
        Dim Failed = New clsHttpRequest(Nothing, Nothing).SendRequest("GET", Url & "again")
        Assert.False(Failed.Success)
        Assert.NotEqual("", Failed.ErrorText)
    End Sub

    <Fact>
    Public Sub LocalSecretIsStoredReadAndDeleted()
        ' The local settings point the store at their data folder.
        Dim Data As New clsThinkAutomationLocalSettings(Path.Combine(Folder, "secrets"))
        Dim Secret As New clsSettingsSecret With {.Service = "crm", .UserName = "api"}
        Secret.SecretServerSide = "s3cret"
        Assert.Equal("", Secret.LastError)
        ' A new object reads it from the store, which keeps no plain text.
        Assert.Equal("s3cret", New clsSettingsSecret With {.Service = "crm", .UserName = "api"}.SecretServerSide)
        Assert.DoesNotContain("s3cret", File.ReadAllText(Path.Combine(Data.DataPath, "secrets.json")))
        ' Setting the values by name ignores case and keeps the secret.
        Dim Secrets As New clsSettingsSecrets
        Secrets.Add(New clsSettingsSecret With {.Name = "CrmKey", .Service = "crm", .UserName = "api"})
        Secrets.ValuesListJson = "[{""Name"":""crmkey"",""Value"":""n3w""}]"
        Assert.Equal(1, Secrets.Count)
        Assert.Equal("n3w", New clsSettingsSecret With {.Service = "crm", .UserName = "api"}.SecretServerSide)
        Secret.Delete()
        ' The deleted secret is no longer returned from the object's cache.
        Assert.Equal("", Secret.SecretServerSide)
        Dim Gone As New clsSettingsSecret With {.Service = "crm", .UserName = "api"}
        Assert.Equal("", Gone.SecretServerSide)
        Assert.NotEqual("", Gone.LastError)
    End Sub

End Class
