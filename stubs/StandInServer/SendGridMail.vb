' Stand-in for SendGrid's v3/mail/send: a message from a key of directory.json "sendGridKeys"
' (Authorization: Bearer) with a recipient, a sender and content is accepted (202) and written to the
' server's mail folder as <id>.json; an unknown key gets 401, an incomplete message 400.
Imports System.IO
Imports Newtonsoft.Json.Linq

Namespace StandIn

    Friend Class SendGridMail
        Inherits Service

        Private ReadOnly server As StandInServer

        Friend Sub New(server As StandInServer)
            Me.server = server
        End Sub

        Friend Overrides Function Handle(x As Exchange) As Boolean
            If x.Method <> "POST" OrElse x.Path <> "/v3/mail/send" Then Return False
            Dim keys = TryCast(server.ReadData("directory.json"), JObject)?("sendGridKeys")
            If x.Bearer.Length = 0 OrElse keys Is Nothing OrElse Not keys.Any(Function(k) CStr(k) = x.Bearer) Then
                Fail(x, 401, "The provided authorization grant is invalid, expired, or revoked", Nothing)
                Return True
            End If
            Dim mail = TryCast(x.Json, JObject)
            If mail Is Nothing OrElse String.IsNullOrEmpty(CStr(mail.SelectToken("personalizations[0].to[0].email"))) Then
                Fail(x, 400, "The personalizations field is required and must have at least one personalization.", "personalizations")
            ElseIf String.IsNullOrEmpty(CStr(mail.SelectToken("from.email"))) Then
                Fail(x, 400, "The from object must be provided for every email send.", "from")
            ElseIf mail("content") Is Nothing AndAlso mail("template_id") Is Nothing Then
                Fail(x, 400, "Either content or template_id must be provided.", "content")
            Else
                Dim id = Guid.NewGuid().ToString("N")
                Directory.CreateDirectory(server.MailFolder)
                File.WriteAllText(Path.Combine(server.MailFolder, id & ".json"), mail.ToString())
                x.Reply(202, "", "text/plain", New Dictionary(Of String, String) From {{"X-Message-Id", id}})
            End If
            Return True
        End Function

        Private Shared Sub Fail(x As Exchange, status As Integer, message As String, field As String)
            x.Reply(status, New JObject From {{"errors", New JArray(New JObject From {{"message", message}, {"field", field}, {"help", Nothing}})}})
        End Sub
    End Class

End Namespace
