' Stand-in for Chilkat's Bounce (Chilkat .NET is not served here): classifies a message as a
' delivery report, bounce or auto-reply, on MimeKit. BounceType: 0 none, 1 hard, 2 soft,
' 3 general, 4 delivery delay, 6 auto-reply, 15 abuse feedback report.
Imports System.IO
Imports System.Text
Imports System.Text.RegularExpressions
Imports MimeKit

Namespace Chilkat

    Public Class Bounce
        Private Shared ReadOnly AddressPattern As New Regex("[A-Za-z0-9._%+\-']+@[A-Za-z0-9.\-]+\.[A-Za-z]{2,}", RegexOptions.Compiled)

        Public Property BounceType As Integer
        Public Property BounceAddress As String = ""

        ' No unlock code is taken; the class works without one.
        Public Function UnlockComponent(unlockCode As String) As Boolean
            Return False
        End Function

        ' True when the MIME could be read (whether or not it is a bounce).
        Public Function ExamineMime(mimeText As String) As Boolean
            BounceType = 0
            BounceAddress = ""
            Dim message As MimeMessage
            Try
                If String.IsNullOrEmpty(mimeText) Then Return False
                message = MimeMessage.Load(New MemoryStream(Encoding.UTF8.GetBytes(mimeText)))
            Catch
                Return False
            End Try
            Dim fromAddress = message.From.Mailboxes.Select(Function(m) m.Address).FirstOrDefault()
            Dim subject = If(message.Subject, "").ToLowerInvariant()

            ' Standard delivery and feedback reports (multipart/report).
            For Each part In message.BodyParts
                If part.ContentType.IsMimeType("message", "delivery-status") AndAlso TypeOf part Is MimePart Then
                    Dim fields = StatusFields(DirectCast(part, MimePart))
                    Dim recipient As String = Nothing, action As String = "", status As String = ""
                    If fields.TryGetValue("final-recipient", recipient) OrElse fields.TryGetValue("original-recipient", recipient) Then BounceAddress = AfterSemicolon(recipient)
                    fields.TryGetValue("action", action)
                    fields.TryGetValue("status", status)
                    action = If(action, "").ToLowerInvariant()
                    status = If(status, "")
                    If action = "delayed" Then
                        BounceType = 4
                    ElseIf status.StartsWith("5") Then
                        BounceType = 1
                    ElseIf status.StartsWith("4") Then
                        BounceType = 2
                    ElseIf action = "failed" Then
                        BounceType = 3
                    End If
                    If BounceType <> 0 Then Return True
                ElseIf part.ContentType.IsMimeType("message", "feedback-report") Then
                    BounceType = 15
                    BounceAddress = If(fromAddress, "")
                    Return True
                End If
            Next

            ' Auto-replies.
            Dim autoSubmitted = If(message.Headers("Auto-Submitted"), "").ToLowerInvariant()
            If autoSubmitted.Contains("auto-replied") OrElse message.Headers.Contains("X-Autoreply") OrElse message.Headers.Contains("X-Autorespond") _
                OrElse subject.StartsWith("out of office") OrElse subject.StartsWith("automatic reply") OrElse subject.StartsWith("auto:") OrElse subject.StartsWith("autoreply") Then
                BounceType = 6
                BounceAddress = If(fromAddress, "")
                Return True
            End If

            ' Reports in plain text from a mail system.
            Dim fromLower = If(fromAddress, "").ToLowerInvariant()
            If fromLower.StartsWith("mailer-daemon") OrElse fromLower.StartsWith("postmaster") OrElse subject.Contains("undeliver") OrElse subject.Contains("delivery status notification") _
                OrElse subject.Contains("returned mail") OrElse subject.Contains("failure notice") OrElse subject.Contains("delivery failure") Then
                Dim text = If(message.TextBody, If(message.HtmlBody, ""))
                For Each m As Match In AddressPattern.Matches(text)
                    If Not String.Equals(m.Value, fromAddress, StringComparison.OrdinalIgnoreCase) Then
                        BounceAddress = m.Value
                        Exit For
                    End If
                Next
                BounceType = If(Regex.IsMatch(text, "\b4\.\d\.\d\b"), 2, If(Regex.IsMatch(text, "\b5\.\d\.\d+\b|\b55\d\b"), 1, 3))
            End If
            Return True
        End Function

        ' The fields of a delivery-status part (the first occurrence of each, names in lower case;
        ' the per-recipient fields follow the per-message ones).
        Private Shared Function StatusFields(part As MimePart) As Dictionary(Of String, String)
            Dim fields As New Dictionary(Of String, String)
            Using ms As New MemoryStream()
                part.Content.DecodeTo(ms)
                For Each line In Encoding.UTF8.GetString(ms.ToArray()).Split({vbCrLf, vbLf}, StringSplitOptions.RemoveEmptyEntries)
                    Dim i = line.IndexOf(":"c)
                    If i > 0 AndAlso Not Char.IsWhiteSpace(line(0)) Then
                        Dim name = line.Substring(0, i).Trim().ToLowerInvariant()
                        If Not fields.ContainsKey(name) Then fields(name) = line.Substring(i + 1).Trim()
                    End If
                Next
            End Using
            Return fields
        End Function

        Private Shared Function AfterSemicolon(value As String) As String
            Dim i = value.IndexOf(";"c)
            Return If(i >= 0, value.Substring(i + 1), value).Trim().Trim("<"c, ">"c)
        End Function
    End Class

End Namespace
