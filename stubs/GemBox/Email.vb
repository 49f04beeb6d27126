' Stand-in for GemBox.Email (not served here): messages are held as MimeKit messages; Outlook .msg
' files are read with MsgReader and written with MsgKit.
Imports System.IO
Imports MimeKit

Namespace GemBox.Email

    Public NotInheritable Class ComponentInfo
        ''' <summary>Takes no key: the stand-in works the same without one.</summary>
        Public Shared Sub SetLicense(serialKey As String)
        End Sub
    End Class

    Public Enum MailMessageFormat
        Eml
        Msg
    End Enum

    Public Class MailMessage
        Private ReadOnly Mime As MimeMessage

        Private Sub New(Message As MimeMessage)
            Mime = Message
        End Sub

        ''' <summary>The format is taken from the extension: .msg is Outlook, anything else MIME.</summary>
        Public Shared Function Load(path As String) As MailMessage
            Using Stream As New FileStream(path, FileMode.Open, FileAccess.Read, FileShare.Read)
                Return Load(Stream, If(System.IO.Path.GetExtension(path).Equals(".msg", StringComparison.OrdinalIgnoreCase), MailMessageFormat.Msg, MailMessageFormat.Eml))
            End Using
        End Function

        Public Shared Function Load(stream As Stream, format As MailMessageFormat) As MailMessage
            If format = MailMessageFormat.Eml Then Return New MailMessage(MimeMessage.Load(stream))
            Using Outlook As New MsgReader.Outlook.Storage.Message(stream, FileAccess.Read, False)
                Dim Message As New MimeMessage
                If Outlook.Sender IsNot Nothing AndAlso Not String.IsNullOrEmpty(Outlook.Sender.Email) Then
                    Message.From.Add(New MailboxAddress(If(Outlook.Sender.DisplayName, ""), Outlook.Sender.Email))
                End If
                For Each Recipient In Outlook.Recipients
                    If String.IsNullOrEmpty(Recipient.Email) Then Continue For
                    Dim Address As New MailboxAddress(If(Recipient.DisplayName, ""), Recipient.Email)
                    Select Case Recipient.Type
                        Case MsgReader.Outlook.RecipientType.Cc
                            Message.Cc.Add(Address)
                        Case MsgReader.Outlook.RecipientType.Bcc
                            Message.Bcc.Add(Address)
                        Case Else
                            Message.To.Add(Address)
                    End Select
                Next
                Message.Subject = If(Outlook.Subject, "")
                If Outlook.SentOn.HasValue Then Message.Date = Outlook.SentOn.Value
                Dim Builder As New BodyBuilder With {.TextBody = Outlook.BodyText, .HtmlBody = Outlook.BodyHtml}
                For Each Item In Outlook.Attachments
                    Dim Attachment = TryCast(Item, MsgReader.Outlook.Storage.Attachment)
                    If Attachment Is Nothing OrElse Attachment.Data Is Nothing Then Continue For
                    Dim Part As MimeEntity
                    If Attachment.IsInline AndAlso Not String.IsNullOrEmpty(Attachment.ContentId) Then
                        Part = Builder.LinkedResources.Add(Attachment.FileName, Attachment.Data)
                        Part.ContentId = Attachment.ContentId
                    Else
                        Builder.Attachments.Add(Attachment.FileName, Attachment.Data)
                    End If
                Next
                Message.Body = Builder.ToMessageBody()
                Return New MailMessage(Message)
            End Using
        End Function

        Public Sub Save(path As String, format As MailMessageFormat)
            Using Stream As New FileStream(path, FileMode.Create, FileAccess.Write)
                Save(Stream, format)
            End Using
        End Sub

        Public Sub Save(stream As Stream, format As MailMessageFormat)
            ' 7-bit MIME: a body rebuilt from a .msg is encoded, so callers can read the MIME as ASCII.
            Mime.Prepare(EncodingConstraint.SevenBit)
            If format = MailMessageFormat.Eml Then
                Mime.WriteTo(stream)
                Return
            End If
            Using MimeStream As New MemoryStream
                Mime.WriteTo(MimeStream)
                MimeStream.Position = 0
                MsgKit.Converter.ConvertEmlToMsg(MimeStream, stream)
            End Using
        End Sub
    End Class

End Namespace
