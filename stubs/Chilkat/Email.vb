' Stand-in for Chilkat's Email (Chilkat .NET is not served here): a MIME message on MimeKit, seen
' the way Chilkat shows it: a plain-text and an HTML body, attachments, related items (the parts
' of a multipart/related beside the HTML body) and attached messages (message/rfc822 parts).
Imports System.IO
Imports System.IO.Compression
Imports System.Text
Imports MimeKit
Imports MimeKit.Cryptography

Namespace Chilkat

    Public Class Email
        Private msg As MimeMessage
        Private plainPart As TextPart
        Private htmlPart As TextPart
        Private ReadOnly attachments As New List(Of MimePart)
        Private ReadOnly related As New List(Of MimePart)
        Private ReadOnly attachedMessages As New List(Of MessagePart)
        ' Set when the parts changed, so GetMime renders the body anew from them.
        Private changed As Boolean = True
        Private charsetOverride As String = ""
        Private signingCert As Cert
        ' MIME is written with CRLF line ends on every machine.
        Friend Shared ReadOnly MimeFormat As New FormatOptions With {.NewLineFormat = NewLineFormat.Dos}

        Public Property OverwriteExisting As Boolean = True
        Public Property SendSigned As Boolean

        Public Sub New()
            msg = New MimeMessage()
        End Sub

        Friend Sub New(message As MimeMessage)
            Load(message)
        End Sub

        Private Sub Load(message As MimeMessage)
            msg = message
            plainPart = Nothing
            htmlPart = Nothing
            attachments.Clear()
            related.Clear()
            attachedMessages.Clear()
            charsetOverride = ""
            If msg.Body IsNot Nothing Then Walk(msg.Body)
            changed = False
        End Sub

        ' Sorts the parts of a parsed message into bodies, attachments, related items and
        ' attached messages. Signatures of signed messages are left out (the content is kept).
        Private Sub Walk(entity As MimeEntity)
            If TypeOf entity Is MultipartSigned Then
                Dim signed = DirectCast(entity, MultipartSigned)
                If signed.Count > 0 Then Walk(signed(0))
            ElseIf TypeOf entity Is Multipart Then
                Dim mp = DirectCast(entity, Multipart)
                If mp.ContentType.IsMimeType("multipart", "related") AndAlso mp.Count > 0 Then
                    Walk(mp(0))
                    For i As Integer = 1 To mp.Count - 1
                        If TypeOf mp(i) Is MimePart Then related.Add(DirectCast(mp(i), MimePart)) Else Walk(mp(i))
                    Next
                Else
                    For Each child In mp
                        Walk(child)
                    Next
                End If
            ElseIf TypeOf entity Is MessagePart Then
                attachedMessages.Add(DirectCast(entity, MessagePart))
            ElseIf TypeOf entity Is TextPart Then
                Dim tp = DirectCast(entity, TextPart)
                Dim isFile = tp.IsAttachment OrElse Not String.IsNullOrEmpty(tp.FileName)
                If Not isFile AndAlso tp.IsPlain AndAlso plainPart Is Nothing Then
                    plainPart = tp
                ElseIf Not isFile AndAlso tp.IsHtml AndAlso htmlPart Is Nothing Then
                    htmlPart = tp
                Else
                    attachments.Add(tp)
                End If
            ElseIf TypeOf entity Is MimePart Then
                Dim part = DirectCast(entity, MimePart)
                If part.ContentType.IsMimeType("application", "pkcs7-signature") OrElse part.ContentType.IsMimeType("application", "x-pkcs7-signature") OrElse part.ContentType.IsMimeType("application", "pgp-signature") Then Exit Sub
                attachments.Add(part)
            End If
        End Sub

        ' The message with its body built from the parts (when they changed).
        Friend Function ToMimeMessage() As MimeMessage
            If changed Then
                Dim body As MimeEntity
                Dim htmlEntity As MimeEntity = htmlPart
                If htmlPart IsNot Nothing AndAlso related.Count > 0 Then
                    Dim rel As New MultipartRelated()
                    rel.Add(htmlPart)
                    For Each r In related
                        rel.Add(r)
                    Next
                    htmlEntity = rel
                End If
                If plainPart IsNot Nothing AndAlso htmlEntity IsNot Nothing Then
                    Dim alt As New MultipartAlternative()
                    alt.Add(plainPart)
                    alt.Add(htmlEntity)
                    body = alt
                ElseIf htmlEntity IsNot Nothing Then
                    body = htmlEntity
                ElseIf plainPart IsNot Nothing Then
                    body = plainPart
                Else
                    body = NewText("plain", "")
                End If
                If attachments.Count > 0 OrElse attachedMessages.Count > 0 OrElse (htmlPart Is Nothing AndAlso related.Count > 0) Then
                    Dim mixed As New Multipart("mixed")
                    mixed.Add(body)
                    If htmlPart Is Nothing Then
                        For Each r In related
                            mixed.Add(r)
                        Next
                    End If
                    For Each a In attachments
                        mixed.Add(a)
                    Next
                    For Each m In attachedMessages
                        mixed.Add(m)
                    Next
                    body = mixed
                End If
                msg.Body = body
                changed = False
            End If
            Return msg
        End Function

        Private Function NewText(subtype As String, text As String) As TextPart
            Dim part As New TextPart(subtype)
            part.SetText(If(charsetOverride.Length > 0, charsetOverride, "utf-8"), If(text, ""))
            Return part
        End Function

        ' ---- MIME in and out ----

        Public Function SetFromMimeText(mimeText As String) As Boolean
            If String.IsNullOrEmpty(mimeText) Then Return False
            Return SetFromMimeBytes(Encoding.UTF8.GetBytes(mimeText))
        End Function

        Public Function SetFromMimeBytes(mimeBytes As Byte()) As Boolean
            Try
                If mimeBytes Is Nothing OrElse mimeBytes.Length = 0 Then Return False
                Using ms As New MemoryStream(mimeBytes)
                    Load(MimeMessage.Load(ms))
                End Using
                Return True
            Catch
                Return False
            End Try
        End Function

        Public Function GetMimeBinary() As Byte()
            Dim m = ToMimeMessage()
            m.Prepare(EncodingConstraint.SevenBit)
            Using ms As New MemoryStream()
                m.WriteTo(MimeFormat, ms)
                Return ms.ToArray()
            End Using
        End Function

        Public Function GetMime() As String
            Return Encoding.UTF8.GetString(GetMimeBinary())
        End Function

        Public Function SaveEml(path As String) As Boolean
            Try
                If Not OverwriteExisting AndAlso File.Exists(path) Then Return False
                File.WriteAllBytes(path, GetMimeBinary())
                Return True
            Catch
                Return False
            End Try
        End Function

        Public ReadOnly Property Size As Integer
            Get
                Return GetMimeBinary().Length
            End Get
        End Property

        ' ---- Addresses, subject, date ----

        Private Shared Function AddressText(address As InternetAddress) As String
            If TypeOf address Is MailboxAddress Then
                Dim mb = DirectCast(address, MailboxAddress)
                If String.IsNullOrEmpty(mb.Name) Then Return mb.Address
            End If
            Return address.ToString()
        End Function

        Private Shared Function ListText(list As InternetAddressList) As String
            If list.Count = 0 Then Return ""
            Return AddressText(list(0))
        End Function

        Private Shared Sub SetList(list As InternetAddressList, value As String)
            list.Clear()
            Dim parsed As InternetAddressList = Nothing
            If Not String.IsNullOrEmpty(value) AndAlso InternetAddressList.TryParse(value, parsed) Then list.AddRange(parsed)
        End Sub

        Private Shared Function Mailboxes(list As InternetAddressList) As List(Of MailboxAddress)
            Return list.Mailboxes.ToList()
        End Function

        Public Property From As String
            Get
                Return ListText(msg.From)
            End Get
            Set(value As String)
                SetList(msg.From, value)
            End Set
        End Property

        Public Property FromAddress As String
            Get
                Dim m = Mailboxes(msg.From)
                Return If(m.Count > 0, m(0).Address, "")
            End Get
            Set(value As String)
                Dim m = Mailboxes(msg.From)
                Dim name = If(m.Count > 0, m(0).Name, "")
                msg.From.Clear()
                msg.From.Add(New MailboxAddress(name, If(value, "")))
            End Set
        End Property

        Public Property FromName As String
            Get
                Dim m = Mailboxes(msg.From)
                Return If(m.Count > 0, If(m(0).Name, ""), "")
            End Get
            Set(value As String)
                Dim address = FromAddress
                msg.From.Clear()
                msg.From.Add(New MailboxAddress(value, address))
            End Set
        End Property

        Public Property ReplyTo As String
            Get
                Return ListText(msg.ReplyTo)
            End Get
            Set(value As String)
                SetList(msg.ReplyTo, value)
            End Set
        End Property

        Public ReadOnly Property Sender As String
            Get
                Return If(msg.Sender Is Nothing, "", AddressText(msg.Sender))
            End Get
        End Property

        Public ReadOnly Property NumTo As Integer
            Get
                Return Mailboxes(msg.To).Count
            End Get
        End Property
        Public ReadOnly Property NumCC As Integer
            Get
                Return Mailboxes(msg.Cc).Count
            End Get
        End Property
        Public ReadOnly Property NumBcc As Integer
            Get
                Return Mailboxes(msg.Bcc).Count
            End Get
        End Property

        Public Function GetTo(index As Integer) As String
            Return AddressText(Mailboxes(msg.To)(index))
        End Function
        Public Function GetCC(index As Integer) As String
            Return AddressText(Mailboxes(msg.Cc)(index))
        End Function
        Public Function GetBcc(index As Integer) As String
            Return AddressText(Mailboxes(msg.Bcc)(index))
        End Function

        Public Function AddTo(friendlyName As String, emailAddress As String) As Boolean
            msg.To.Add(New MailboxAddress(If(friendlyName, ""), emailAddress))
            Return True
        End Function
        Public Function AddCC(friendlyName As String, emailAddress As String) As Boolean
            msg.Cc.Add(New MailboxAddress(If(friendlyName, ""), emailAddress))
            Return True
        End Function
        Public Function AddBcc(friendlyName As String, emailAddress As String) As Boolean
            msg.Bcc.Add(New MailboxAddress(If(friendlyName, ""), emailAddress))
            Return True
        End Function
        Public Sub ClearTo()
            msg.To.Clear()
        End Sub

        Public Property Subject As String
            Get
                Return If(msg.Subject, "")
            End Get
            Set(value As String)
                msg.Subject = value
            End Set
        End Property

        ' The Date header in UTC; with no Date header the minimum date.
        Public ReadOnly Property EmailDate As DateTime
            Get
                Return msg.Date.UtcDateTime
            End Get
        End Property

        Public ReadOnly Property LocalDate As DateTime
            Get
                If msg.Date = DateTimeOffset.MinValue Then Return DateTime.MinValue
                Return msg.Date.LocalDateTime
            End Get
        End Property

        Public Property Mailer As String
            Get
                Return If(msg.Headers("X-Mailer"), "")
            End Get
            Set(value As String)
                msg.Headers("X-Mailer") = value
            End Set
        End Property

        ' ---- Header fields ----

        Public ReadOnly Property NumHeaderFields As Integer
            Get
                Return msg.Headers.Count
            End Get
        End Property

        Public Function GetHeaderFieldName(index As Integer) As String
            Return msg.Headers(index).Field
        End Function

        Public Function GetHeaderFieldValue(index As Integer) As String
            Return msg.Headers(index).Value.Trim()
        End Function

        ' The value of the first header of that name, or "" when there is none.
        Public Function GetHeaderField(fieldName As String) As String
            Dim value = msg.Headers(fieldName)
            Return If(value Is Nothing, "", value.Trim())
        End Function

        ' Replaces a header of that name, or adds it.
        Public Sub AddHeaderField(fieldName As String, fieldValue As String)
            msg.Headers(fieldName) = If(fieldValue, "")
        End Sub

        Public Sub RemoveHeaderField(fieldName As String)
            msg.Headers.RemoveAll(fieldName)
        End Sub

        ' A B-encoded word ("=?charset?B?...?=") of the text in that charset.
        Public Function BEncodeString(str As String, charset As String) As String
            Dim enc As Encoding
            Try
                enc = Encoding.GetEncoding(charset)
            Catch
                enc = Encoding.UTF8
                charset = "utf-8"
            End Try
            Return $"=?{charset}?B?{Convert.ToBase64String(enc.GetBytes(If(str, "")))}?="
        End Function

        ' ---- Charset and language ----

        Public Property Charset As String
            Get
                If charsetOverride.Length > 0 Then Return charsetOverride
                Dim body = If(htmlPart, plainPart)
                If body IsNot Nothing AndAlso Not String.IsNullOrEmpty(body.ContentType.Charset) Then Return body.ContentType.Charset.ToLowerInvariant()
                Return "utf-8"
            End Get
            Set(value As String)
                Try
                    Encoding.GetEncoding(value)
                    charsetOverride = value
                Catch
                    ' An unknown charset is not taken.
                End Try
            End Set
        End Property

        ' The language group of the message's charset.
        Public ReadOnly Property Language As String
            Get
                Dim cs = Charset.ToLowerInvariant()
                Select Case True
                    Case cs.Contains("8859-2") OrElse cs = "windows-1250" : Return "central"
                    Case cs.Contains("koi8") OrElse cs.Contains("8859-5") OrElse cs = "windows-1251" : Return "russian"
                    Case cs.Contains("8859-7") OrElse cs = "windows-1253" : Return "greek"
                    Case cs.Contains("8859-9") OrElse cs = "windows-1254" : Return "turkish"
                    Case cs.Contains("8859-8") OrElse cs = "windows-1255" : Return "hebrew"
                    Case cs.Contains("8859-6") OrElse cs = "windows-1256" : Return "arabic"
                    Case cs.Contains("874") OrElse cs.Contains("tis-620") : Return "thai"
                    Case cs = "windows-1258" : Return "vietnamese"
                    Case cs.Contains("gb") OrElse cs.Contains("big5") OrElse cs.Contains("hz") : Return "chinese"
                    Case cs.Contains("2022-jp") OrElse cs.Contains("shift") OrElse cs.Contains("euc-jp") : Return "japanese"
                    Case cs.Contains("kr") : Return "korean"
                    Case Else : Return "latin1"
                End Select
            End Get
        End Property

        ' ---- Bodies ----

        Private Function BodyText(part As TextPart) As String
            If part Is Nothing Then Return ""
            If charsetOverride.Length > 0 Then
                Try
                    Return part.GetText(charsetOverride)
                Catch
                End Try
            End If
            Return part.Text
        End Function

        Public ReadOnly Property HasPlainTextBody As Boolean
            Get
                Return plainPart IsNot Nothing
            End Get
        End Property

        Public ReadOnly Property HasHtmlBody As Boolean
            Get
                Return htmlPart IsNot Nothing
            End Get
        End Property

        Public Function GetPlainTextBody() As String
            Return BodyText(plainPart)
        End Function

        Public Function GetHtmlBody() As String
            Return BodyText(htmlPart)
        End Function

        ' The HTML body when there is one, else the plain-text body. Setting it makes a
        ' plain-text-only message.
        Public Property Body As String
            Get
                If htmlPart IsNot Nothing Then Return BodyText(htmlPart)
                Return BodyText(plainPart)
            End Get
            Set(value As String)
                plainPart = NewText("plain", value)
                htmlPart = Nothing
                changed = True
            End Set
        End Property

        Public Sub SetHtmlBody(html As String)
            htmlPart = NewText("html", html)
            changed = True
        End Sub

        Public Function AddPlainTextAlternativeBody(body As String) As Boolean
            plainPart = NewText("plain", body)
            changed = True
            Return True
        End Function

        Public Sub SetTextBody(bodyText As String, contentType As String)
            If String.Equals(contentType, "text/html", StringComparison.OrdinalIgnoreCase) Then
                SetHtmlBody(bodyText)
            Else
                plainPart = NewText("plain", bodyText)
                changed = True
            End If
        End Sub

        ' Alternatives exist when the message has both bodies (plain first, then HTML).
        Public ReadOnly Property NumAlternatives As Integer
            Get
                Return If(plainPart IsNot Nothing AndAlso htmlPart IsNot Nothing, 2, 0)
            End Get
        End Property

        Public Function GetAltHeaderField(index As Integer, fieldName As String) As String
            Dim part As TextPart = If(index = 0, plainPart, htmlPart)
            If part Is Nothing Then Return ""
            Return If(part.Headers(fieldName), "").Trim()
        End Function

        ' ---- Parts shared by attachments and related items ----

        Private Shared Function PartName(part As MimePart) As String
            Return If(part.FileName, "")
        End Function

        Private Shared Sub SetPartName(part As MimePart, name As String)
            If part.ContentDisposition Is Nothing Then part.ContentDisposition = New ContentDisposition(If(part.IsAttachment, ContentDisposition.Attachment, ContentDisposition.Inline))
            part.FileName = name
        End Sub

        Private Shared Function PartData(part As MimePart) As Byte()
            Using ms As New MemoryStream()
                If part.Content IsNot Nothing Then part.Content.DecodeTo(ms)
                Return ms.ToArray()
            End Using
        End Function

        Private Shared Function PartString(part As MimePart, charset As String) As String
            Dim enc As Encoding
            Try
                enc = Encoding.GetEncoding(If(String.IsNullOrEmpty(part.ContentType.Charset), charset, part.ContentType.Charset))
            Catch
                enc = Encoding.UTF8
            End Try
            Dim text = enc.GetString(PartData(part))
            Return text.Replace(vbCrLf, vbLf).Replace(vbCr, vbLf).Replace(vbLf, vbCrLf)
        End Function

        Private Function SavePart(part As MimePart, dirPath As String) As Boolean
            Try
                Dim name = PartName(part)
                If name.Length = 0 Then Return False
                Directory.CreateDirectory(dirPath)
                Dim target = Path.Combine(dirPath, name)
                If Not OverwriteExisting AndAlso File.Exists(target) Then
                    ' A free name is chosen and becomes the part's file name.
                    Dim stem = Path.GetFileNameWithoutExtension(name), ext = Path.GetExtension(name)
                    Dim n As Integer = 1
                    Do
                        name = $"{stem}_{n}{ext}"
                        target = Path.Combine(dirPath, name)
                        n += 1
                    Loop While File.Exists(target)
                    SetPartName(part, name)
                    changed = True
                End If
                File.WriteAllBytes(target, PartData(part))
                Return True
            Catch
                Return False
            End Try
        End Function

        Private Shared Function NewDataPart(fileName As String, data As Byte(), contentType As String) As MimePart
            If String.IsNullOrEmpty(contentType) Then contentType = MimeTypes.GetMimeType(fileName)
            Dim part As New MimePart(MimeKit.ContentType.Parse(contentType))
            part.Content = New MimeContent(New MemoryStream(If(data, New Byte() {})))
            part.ContentDisposition = New ContentDisposition(ContentDisposition.Attachment)
            part.ContentTransferEncoding = ContentEncoding.Base64
            part.FileName = Path.GetFileName(fileName)
            Return part
        End Function

        ' ---- Attachments ----

        Public ReadOnly Property NumAttachments As Integer
            Get
                Return attachments.Count
            End Get
        End Property

        Public Function GetAttachmentFilename(index As Integer) As String
            Return PartName(attachments(index))
        End Function

        Public Function SetAttachmentFilename(index As Integer, filename As String) As Boolean
            SetPartName(attachments(index), filename)
            changed = True
            Return True
        End Function

        Public Function GetAttachmentContentType(index As Integer) As String
            Return attachments(index).ContentType.MimeType
        End Function

        Public Function GetAttachmentContentID(index As Integer) As String
            Return If(attachments(index).ContentId, "")
        End Function

        Public Function GetAttachmentData(index As Integer) As Byte()
            Return PartData(attachments(index))
        End Function

        Public Function GetAttachmentSize(index As Integer) As Integer
            Return PartData(attachments(index)).Length
        End Function

        Public Function GetAttachmentStringCrLf(index As Integer, charset As String) As String
            Return PartString(attachments(index), charset)
        End Function

        Public Function GetAttachmentHeader(attachIndex As Integer, fieldName As String) As String
            Return If(attachments(attachIndex).Headers(fieldName), "").Trim()
        End Function

        Public Function AddAttachmentHeader(index As Integer, fieldName As String, fieldValue As String) As Boolean
            attachments(index).Headers(fieldName) = fieldValue
            changed = True
            Return True
        End Function

        Public Function SaveAttachedFile(index As Integer, dirPath As String) As Boolean
            Return SavePart(attachments(index), dirPath)
        End Function

        Public Function AddDataAttachment(fileName As String, content As Byte()) As Boolean
            Return AddDataAttachment2(fileName, content, "")
        End Function

        Public Function AddDataAttachment2(fileName As String, content As Byte(), contentType As String) As Boolean
            Try
                attachments.Add(NewDataPart(fileName, content, contentType))
                changed = True
                Return True
            Catch
                Return False
            End Try
        End Function

        Public Sub DropAttachments()
            attachments.Clear()
            changed = True
        End Sub

        Public Function DropSingleAttachment(index As Integer) As Boolean
            If index < 0 OrElse index >= attachments.Count Then Return False
            attachments.RemoveAt(index)
            changed = True
            Return True
        End Function

        ' Replaces each .zip attachment by the files it holds.
        Public Function UnzipAttachments() As Boolean
            Try
                For i As Integer = attachments.Count - 1 To 0 Step -1
                    If Not PartName(attachments(i)).EndsWith(".zip", StringComparison.OrdinalIgnoreCase) Then Continue For
                    Dim unpacked As New List(Of MimePart)
                    Using zip As New ZipArchive(New MemoryStream(PartData(attachments(i))), ZipArchiveMode.Read)
                        For Each entry In zip.Entries
                            If entry.Name.Length = 0 Then Continue For
                            Using es = entry.Open(), ms As New MemoryStream()
                                es.CopyTo(ms)
                                unpacked.Add(NewDataPart(entry.Name, ms.ToArray(), ""))
                            End Using
                        Next
                    End Using
                    attachments.RemoveAt(i)
                    attachments.InsertRange(i, unpacked)
                    changed = True
                Next
                Return True
            Catch
                Return False
            End Try
        End Function

        ' "FixRelated": attachments whose Content-ID the HTML body refers to (cid:) become
        ' related items of the HTML body.
        Public Function ApplyFixups(fixups As String) As Boolean
            If fixups Is Nothing OrElse fixups.IndexOf("FixRelated", StringComparison.OrdinalIgnoreCase) = -1 Then Return True
            If htmlPart Is Nothing Then Return True
            Dim html = htmlPart.Text
            For i As Integer = attachments.Count - 1 To 0 Step -1
                Dim cid = attachments(i).ContentId
                If Not String.IsNullOrEmpty(cid) AndAlso html.IndexOf("cid:" & cid, StringComparison.OrdinalIgnoreCase) <> -1 Then
                    related.Insert(0, attachments(i))
                    attachments.RemoveAt(i)
                    changed = True
                End If
            Next
            Return True
        End Function

        ' ---- Related items ----

        Public ReadOnly Property NumRelatedItems As Integer
            Get
                Return related.Count
            End Get
        End Property

        Public Function GetRelatedFilename(index As Integer) As String
            Return PartName(related(index))
        End Function

        Public Sub SetRelatedFilename(index As Integer, path As String)
            SetPartName(related(index), path)
            changed = True
        End Sub

        Public Function GetRelatedContentType(index As Integer) As String
            Return related(index).ContentType.MimeType
        End Function

        Public Function GetRelatedContentID(index As Integer) As String
            Return If(related(index).ContentId, "")
        End Function

        Public Function GetRelatedData(index As Integer) As Byte()
            Return PartData(related(index))
        End Function

        Public Function GetRelatedStringCrLf(index As Integer, charset As String) As String
            Return PartString(related(index), charset)
        End Function

        Public Function SaveRelatedItem(index As Integer, dirPath As String) As Boolean
            Return SavePart(related(index), dirPath)
        End Function

        ' ---- Attached messages ----

        Public ReadOnly Property NumAttachedMessages As Integer
            Get
                Return attachedMessages.Count
            End Get
        End Property

        Public Function GetAttachedMessage(index As Integer) As Email
            Dim inner = attachedMessages(index).Message
            If inner Is Nothing Then Return Nothing
            Using ms As New MemoryStream()
                inner.WriteTo(ms)
                ms.Position = 0
                Return New Email(MimeMessage.Load(ms))
            End Using
        End Function

        Public Function GetAttachedMessageFilename(index As Integer) As String
            Dim part = attachedMessages(index)
            Dim name = part.ContentDisposition?.FileName
            If String.IsNullOrEmpty(name) Then name = part.ContentType.Name
            Return If(name, "")
        End Function

        Public Function AttachEmail(email As Email) As Boolean
            If email Is Nothing Then Return False
            Dim part As New MessagePart("rfc822")
            part.Message = MimeMessage.Load(New MemoryStream(email.GetMimeBinary()))
            part.ContentDisposition = New ContentDisposition(ContentDisposition.Attachment)
            attachedMessages.Add(part)
            changed = True
            Return True
        End Function

        Public Sub RemoveAttachedMessages()
            attachedMessages.Clear()
            changed = True
        End Sub

        ' ---- Signing ----

        Public Function SetSigningCert(cert As Cert) As Boolean
            If cert Is Nothing OrElse Not cert.HasPrivateKey Then Return False
            signingCert = cert
            Return True
        End Function

        Friend ReadOnly Property SigningCertificate As Cert
            Get
                Return signingCert
            End Get
        End Property

    End Class

End Namespace
