' Models one outgoing email and converts it between forms. Mime renders it through a Chilkat Email
' object to MIME text, SetFromMimeText parses MIME text back into the same properties, and
' SendGridJson renders it as a SendGrid request body. Both outgoing renderers read the bodies
' through the footer properties, which add a footer only when RequiresFooter is true. Importance
' is stored as an integer and exchanged with the X-Priority header through XPriorityValue.
' AddRecipients and AddAttachment build the message step by step, and the rendering properties
' carry JsonIgnore so ToString does not render anything.
Imports System.Text

Public Class clsAutomationOutgoingMessage

   Property MessageStoreId As String = ""
   Property AutomationId As String = ""
   Property ActionId As String = ""

   ''' <summary>
   ''' Set to local time when the object is created, whereas SendOn defaults to UTC, so convert one
   ''' of them before comparing the two.
   ''' </summary>
   Property DateAdded As Date = Now
   Property SentFrom As String = ""
   ''' <summary>
   ''' SendTo is the only list created up front. CC, Bcc, Attachments, EmbeddedItems and
   ''' CustomHeaders start as Nothing, and the renderers check for that before using them.
   ''' </summary>
   Property SendTo As New clsMessageRecipients("")
   Property CC As clsMessageRecipients
   Property Bcc As clsMessageRecipients
   ''' <summary>
   ''' Holds 0, 1 or 2. XPriorityValue maps each value to an X-Priority string, and both renderers
   ''' add that header only when this is above 0.
   ''' </summary>
   Property Importance As Integer
   Property Sensitivity As Integer
   Property ReadReceipt As Boolean
   Property ReplyTo As String = ""
   Property SendOn As Date = Now.ToUniversalTime
   Property SendType As Integer
   Property Subject As String = ""
   Property MessagePlainText As String = ""
   Property MessageHtml As String = ""
   Property Attachments As List(Of clsAutomationOutgoingMessageAttachment)

   Property EmbeddedItems As List(Of clsAutomationOutgoingMessageAttachment)
   Property CustomHeaders As List(Of clsAutomationOutgoingMessageHeader)
   Property SendVia As clsAutomationOutgoingMessageSendVia

   Property SendSigned As Boolean

   ''' <summary>
   ''' Read by LoadCertificate, and only when SendSigned is true.
   ''' </summary>
   Property Signing As clsActionMessageSigning

   Property NDRSend As Integer
   Property NDRSendTo As String = ""
   Property NDRPassTo As Boolean
   Property NDRPassToID As String = ""

   ''' <summary>
   ''' build the MIME version of the message
   ''' </summary>
   <Newtonsoft.Json.JsonIgnore>
   ReadOnly Property Mime As String
      Get
         ' Any failure is logged and yields an empty string, so callers should treat "" as a
         ' failed render.
         Try

            Dim oResponse As String = ""
            Dim oEmail As New Chilkat.Email

            ' SendTo is used without a null check. Each recipient's name and address are passed
            ' separately.
            For Each oItem In Me.SendTo.Items
               oEmail.AddTo(oItem.Name, oItem.Email)
            Next

            If CC IsNot Nothing Then
               For Each oItem In CC.Items
                  oEmail.AddCC(oItem.Name, oItem.Email)
               Next
            End If

            If Bcc IsNot Nothing Then
               For Each oItem In Bcc.Items
                  oEmail.AddBcc(oItem.Name, oItem.Email)
               Next
            End If

            If Me.ReplyTo.Length > 0 Then oEmail.ReplyTo = Me.ReplyTo

            oEmail.From = Me.SentFrom
            oEmail.Subject = Me.Subject

            ' Importance 0 writes no X-Priority header. Importance 1 and 2 write "5" and "1"
            ' through XPriorityValue.
            If Me.Importance > 0 Then
               oEmail.AddHeaderField("X-Priority", Me.XPriorityValue)
            End If

            If Me.ReadReceipt = True Then
               ' The read receipt is requested back to the From address.
               oEmail.AddHeaderField("Disposition-Notification-To", Me.SentFrom)
            End If

            ' With an HTML body, the plain text is added only as an alternative part. Without
            ' HTML, the plain text becomes the only body. Plain text is converted to CRLF line
            ' endings, as MIME text requires.
            If String.IsNullOrEmpty(Me.MessageHtml) = False Then

               oEmail.SetHtmlBody(Me.MessageHtmlWithFooter)

               If String.IsNullOrEmpty(Me.MessagePlainText) = False Then
                  oEmail.AddPlainTextAlternativeBody(Me.MessagePlainTextWithFooter.NormalizeLineEndingsCrlf)
               End If
            Else
               oEmail.Body = Me.MessagePlainTextWithFooter.NormalizeLineEndingsCrlf
            End If

            Dim oAttachment As clsAutomationOutgoingMessageAttachment

            If Me.Attachments IsNot Nothing AndAlso Me.Attachments.Count > 0 Then
               For Each oAttachment In Me.Attachments
                  ' Attachments named .eml are attached as nested messages. If AttachedEmail
                  ' cannot parse them or AttachEmail throws, the error is swallowed and that
                  ' attachment is left out while rendering continues.
                  If oAttachment.IsEml Then
                     Try
                        oEmail.AttachEmail(oAttachment.AttachedEmail)
                     Catch

                     End Try

                  Else

                     ' ContentType comes from the filename. When it is empty, the two-argument
                     ' overload is used without a type.
                     If oAttachment.ContentType.Length > 0 Then
                        oEmail.AddDataAttachment2(oAttachment.Filename, Convert.FromBase64String(oAttachment.Base64), oAttachment.ContentType)
                     Else

                        oEmail.AddDataAttachment(oAttachment.Filename, Convert.FromBase64String(oAttachment.Base64))
                     End If

                  End If
               Next


            End If

            If Me.EmbeddedItems IsNot Nothing AndAlso Me.EmbeddedItems.Count > 0 Then

               ' do not use oEmail.AddRelatedDataAttachment
               ' add it with a content disposition instead

               For Each oAttachment In Me.EmbeddedItems
                  ' Each embedded item is added as a normal attachment and then given inline
                  ' headers. The index is that of the attachment just appended at the end. The
                  ' Content-ID lets the HTML body refer to the item as cid:ContentId, and
                  ' NameFromPath keeps folders out of the headers.
                  oEmail.AddDataAttachment2(oAttachment.Filename, Convert.FromBase64String(oAttachment.Base64), oAttachment.ContentType)
                  Dim index = oEmail.NumAttachments - 1
                  oEmail.AddAttachmentHeader(index, "Content-Type", $"{oAttachment.ContentType}; name={""""}{oAttachment.Filename.NameFromPath}{""""}")
                  oEmail.AddAttachmentHeader(index, "Content-Disposition", $"inline; filename={""""}{oAttachment.Filename.NameFromPath}{""""}")
                  oEmail.AddAttachmentHeader(index, "Content-ID", $"<{oAttachment.ContentId}>")

               Next

            End If

            If Me.CustomHeaders IsNot Nothing AndAlso Me.CustomHeaders.Count > 0 Then
               For Each oItem In Me.CustomHeaders
                  oEmail.AddHeaderField(oItem.Header, oItem.Value)
               Next
            End If

            ' Removed so that this header, which SetFromMimeText also skips, does not appear in
            ' the rendered MIME.
            oEmail.RemoveHeaderField("CKX-Bounce-Address")

            ' The X-Mailer value includes the application build number.
            oEmail.Mailer = $"ThinkAutomation {TGlobals.LocalSettings.ApplicationBuildNumber}"

            ' When no certificate is found or it cannot be set, rendering falls back to unsigned
            ' MIME, so a signing problem does not stop the message from rendering.
            If Me.SendSigned Then

               Dim oCert As Chilkat.Cert = LoadCertificate(Me.Signing)

               If oCert IsNot Nothing Then

                  oEmail.SendSigned = True

                  ' OpaqueSigning False keeps the content readable next to a detached signature.
                  ' The signed output comes from MailMan.RenderToMime rather than Email.GetMime.
                  If oEmail.SetSigningCert(oCert) = True Then

                     Dim oMailman As New Chilkat.MailMan
                     oMailman.OpaqueSigning = False
                     oMailman.UnlockComponent("YOUR-CHILKAT-UNLOCK-CODE")

                     '  Assemble the email and render to MIME
                     oResponse = oMailman.RenderToMime(oEmail)

                  Else
                     ' signing failed
                     oEmail.SendSigned = False
                     oResponse = oEmail.GetMime()

                  End If

               Else
                  ' signing could not be set up
                  oResponse = oEmail.GetMime()

               End If

            Else

               oResponse = oEmail.GetMime

            End If

            Return oResponse

         Catch ex As Exception
            TGlobals.SystemError("clsAutomationOutgoingMessage.Mime", "")

            Return ""
         End Try

      End Get
   End Property

   ''' <summary>
   ''' Check if a footer must be added to the message
   ''' </summary>
   <Newtonsoft.Json.JsonIgnore>
   ReadOnly Property RequiresFooter As Boolean
      Get
         ' If the settings cannot be read, no footer is added.
         Try
            If TGlobals.LocalSettings.RegisteredCommunityEdition = True Then

               'always include the footer in view and sent messages
               'if it's missing, it means the server automation has been altered and it gets added at sending

               Return True

            Else

               'not the community edition, so no footer is required

               Return False

            End If

         Catch
            Return False
         End Try
      End Get
   End Property

   <Newtonsoft.Json.JsonIgnore>
   ReadOnly Property MessagePlainTextWithFooter As String
      Get
         Try

            ' The footer is appended after a CRLF only when the body is non-empty, a footer is
            ' required, and the body does not already contain it (ignoring case). Calling this on
            ' a body that already has the footer returns it unchanged. Example: body "Hello" with
            ' footer F gives "Hello" + CRLF + F.
            If String.IsNullOrEmpty(Me.MessagePlainText) = False AndAlso RequiresFooter = True Then

               Dim sFooter = TGlobals.LocalSettings.ApplicationCommunityEditionEmailFooter()

               If Me.MessagePlainText.ContainsCaseInsensitive(sFooter) = False Then

                  Return $"{MessagePlainText}{vbCrLf}{sFooter}"

               End If

            End If

            Return MessagePlainText

         Catch
            ' Any error returns the body without a footer.
            Return MessagePlainText
         End Try
      End Get
   End Property
   <Newtonsoft.Json.JsonIgnore>
   ReadOnly Property MessageHtmlWithFooter As String
      Get
         Try

            If String.IsNullOrEmpty(Me.MessageHtml) = False AndAlso RequiresFooter = True Then

               Dim sFooter = TGlobals.LocalSettings.ApplicationCommunityEditionEmailFooter(True)

               ' The footer goes just before the closing body tag, or else before the closing html
               ' tag, or else after a CRLF at the end. Tag matching ignores case. Example:
               ' "<html><body>Hi</BODY></html>" becomes "<html><body>Hi" + footer +
               ' "</body></html>", because the replacement writes the tag in lower case.
               If Me.MessageHtml.ContainsCaseInsensitive(sFooter) = False Then

                  If Me.MessageHtml.ContainsCaseInsensitive("</body>") Then
                     Return Me.MessageHtml.ReplaceCaseInsensitive("</body>", $"{sFooter}</body>")

                  ElseIf Me.MessageHtml.ContainsCaseInsensitive("</html>") Then
                     Return Me.MessageHtml.ReplaceCaseInsensitive("</html>", $"{sFooter}</html>")

                  Else
                     Return $"{MessageHtml}{vbCrLf}{sFooter}"

                  End If

               End If

            End If

            Return MessageHtml

         Catch
            Return MessageHtml
         End Try
      End Get
   End Property

   ''' <summary>
   ''' Returns the signing certificate, or Nothing. A PFX file holding exactly one certificate uses
   ''' it directly. A PFX holding zero or several certificates, or the LocalMachine Windows store
   ''' named by CertStore, is searched by subject instead. Nothing is returned when the file or
   ''' store fails to open, when no subject matches, or after a logged error.
   ''' </summary>
   Private Function LoadCertificate(Settings As clsActionMessageSigning) As Chilkat.Cert

      Try

         Dim oCerts As New Chilkat.CertStore
         Dim bSearchStore As Boolean

         If String.IsNullOrEmpty(Settings.CertPFXFile) = False Then
            'take certificate from PFX file
            If oCerts.LoadPfxFile(Settings.CertPFXFile, Settings.CertPFXPassword) = True Then
               If oCerts.NumCertificates = 1 Then
                  Return oCerts.GetCertificate(0)
               Else
                  bSearchStore = True
               End If
            End If
         Else
            'search windows store
            If oCerts.OpenWindowsStore("LocalMachine", Settings.CertStore, True) = True Then
               bSearchStore = True
            End If
         End If

         If bSearchStore = True Then
            Dim oCert As Chilkat.Cert
            ' Subject values are tried in the order CN, E, O, OU, and the first match wins. O and
            ' OU are only consulted when the more specific values find nothing.
            oCert = oCerts.FindCertBySubject(Settings.CertSubjectCN)
            If oCert Is Nothing Then
               oCert = oCerts.FindCertBySubject(Settings.CertSubjectE)

               If oCert Is Nothing Then
                  oCert = oCerts.FindCertBySubject(Settings.CertSubjectO)

                  If oCert Is Nothing Then
                     oCert = oCerts.FindCertBySubject(Settings.CertSubjectOU)
                  End If
               End If
            End If

            Return oCert
         End If

         Return Nothing

      Catch ex As Exception
         TGlobals.SystemError("clsAutomationOutgoingMessage.LoadCertificate", "")

         Return Nothing

      End Try

   End Function

   ''' <summary>
   ''' Parses MIME text back into this object, roughly the reverse of Mime. If Chilkat cannot parse
   ''' the text, nothing is changed. Errors are logged.
   ''' </summary>
   Sub SetFromMimeText(MimeText As String)
      Try
         Dim oEmail As New Chilkat.Email

         If oEmail.SetFromMimeText(MimeText) Then

            Dim i As Integer
            Dim oItem As clsMessageRecipient

            'set the recipients and headers
            'omit the MIME version, disposition and encoding, they should be set separately

            Me.SendTo.Clear()

            Dim oAttachment As clsAutomationOutgoingMessageAttachment
            Dim oHeader As clsAutomationOutgoingMessageHeader

            ' Together with the Clear above, this replaces SendTo's contents. CC and Bcc are
            ' replaced by new collections or set to Nothing, so no earlier recipients survive.
            If oEmail.NumTo > 0 Then

               For i = 0 To oEmail.NumTo - 1
                  oItem = New clsMessageRecipient
                  oItem.FullAddress = oEmail.GetTo(i)
                  Me.SendTo.Add(oItem)
               Next
            End If

            If oEmail.NumCC > 0 Then

               CC = New clsMessageRecipients("")

               For i = 0 To oEmail.NumCC - 1
                  oItem = New clsMessageRecipient
                  oItem.FullAddress = oEmail.GetCC(i)
                  CC.Add(oItem)
               Next


            Else
               CC = Nothing
            End If

            If oEmail.NumBcc > 0 Then

               Bcc = New clsMessageRecipients("")

               For i = 0 To oEmail.NumBcc - 1
                  oItem = New clsMessageRecipient
                  oItem.FullAddress = oEmail.GetBcc(i)
                  Bcc.Add(oItem)
               Next


            Else
               Bcc = Nothing
            End If

            Me.ReplyTo = oEmail.ReplyTo

            Me.SentFrom = oEmail.From
            Me.Subject = oEmail.Subject

            ' Goes through the XPriorityValue setter. "1", "3" and "5" set Importance, and any
            ' other value, including a missing header, leaves Importance unchanged.
            Me.XPriorityValue = oEmail.GetHeaderField("X-Priority")

            ' Only the presence of this header matters. Its address is not kept, because Mime
            ' regenerates it from SentFrom.
            If String.IsNullOrEmpty(oEmail.GetHeaderField("Disposition-Notification-To")) = False Then
               Me.ReadReceipt = True
            Else
               Me.ReadReceipt = False
            End If

            If oEmail.HasHtmlBody = True Then
               Me.MessageHtml = oEmail.GetHtmlBody

               If oEmail.HasPlainTextBody = True Then
                  Me.MessagePlainText = oEmail.GetPlainTextBody
               End If

            Else
               Me.MessagePlainText = oEmail.Body
            End If


            ' ContentType is not stored because each attachment derives it from its file name. The
            ' Attachments list is replaced only when the parsed message has attachments.
            If oEmail.NumAttachments > 0 Then
               Me.Attachments = New List(Of clsAutomationOutgoingMessageAttachment)
               For i = 0 To oEmail.NumAttachments - 1
                  oAttachment = New clsAutomationOutgoingMessageAttachment
                  oAttachment.Filename = oEmail.GetAttachmentFilename(i)

                  oAttachment.Base64 = Convert.ToBase64String(oEmail.GetAttachmentData(i))
                  Me.Attachments.Add(oAttachment)
               Next
            End If

            ' Related parts become EmbeddedItems and keep their Content-ID, so cid references in
            ' the HTML still resolve when the message is rendered again.
            If oEmail.NumRelatedItems > 0 Then
               Me.EmbeddedItems = New List(Of clsAutomationOutgoingMessageAttachment)
               For i = 0 To oEmail.NumRelatedItems - 1
                  oAttachment = New clsAutomationOutgoingMessageAttachment
                  oAttachment.Filename = oEmail.GetRelatedFilename(i)

                  oAttachment.Base64 = Convert.ToBase64String(oEmail.GetRelatedData(i))
                  oAttachment.ContentId = oEmail.GetRelatedContentID(i)
                  Me.EmbeddedItems.Add(oAttachment)
               Next
            End If

            ' Headers that other properties represent, that belong to MIME structure or transport,
            ' or that Mime generates itself are skipped. Every other header is appended to
            ' CustomHeaders, which is created on first use and not cleared beforehand.
            For i = 0 To oEmail.NumHeaderFields - 1

               ' Names are lower-cased first, so matching ignores the header's case.
               Select Case oEmail.GetHeaderFieldName(i).ToLower
                  Case "mime-version" : Continue For
                  Case "content-type" : Continue For
                  Case "content-transfer-encoding" : Continue For

                  Case "content-id" : Continue For
                  Case "content-description" : Continue For
                  Case "content-disposition" : Continue For

                  Case "date" : Continue For
                  Case "message-id" : Continue For

                  Case "from" : Continue For
                  Case "to" : Continue For
                  Case "cc" : Continue For
                  Case "bcc" : Continue For
                  Case "subject" : Continue For

                  Case "received" : Continue For
                  Case "received-spf" : Continue For
                  Case "authentication-results" : Continue For

                  Case "x-mailer" : Continue For
                  Case "x-priority" : Continue For

                  Case "return-path" : Continue For
                  Case "disposition-notification-to" : Continue For

                  Case "ckx-bounce-address" : Continue For
               End Select

               If Me.CustomHeaders Is Nothing Then
                  Me.CustomHeaders = New List(Of clsAutomationOutgoingMessageHeader)
               End If

               oHeader = New clsAutomationOutgoingMessageHeader
               oHeader.Header = oEmail.GetHeaderFieldName(i)
               oHeader.Value = oEmail.GetHeaderFieldValue(i)
               Me.CustomHeaders.Add(oHeader)
            Next

         End If


      Catch ex As Exception
         TGlobals.SystemError("clsAutomationOutgoingMessage.SetFromMimeText", "")

      End Try

   End Sub

   <Newtonsoft.Json.JsonIgnore>
   Public Property XPriorityValue As String
      Get
         ' Maps Importance to an X-Priority string: 0 gives "3", 1 gives "5", 2 gives "1", and
         ' anything else gives an empty string. The property is kept out of JSON because it is
         ' derived from Importance.
         Select Case Me.Importance
            Case 0 : Return "3"
            Case 1 : Return "5"
            Case 2 : Return "1"
            Case Else : Return ""
         End Select
      End Get
      Set(value As String)
         ' The reverse mapping. Any value other than "1", "3" or "5", such as "2" or "", is
         ' ignored and leaves Importance as it was.
         Select Case value
            Case "3" : Me.Importance = 0
            Case "5" : Me.Importance = 1
            Case "1" : Me.Importance = 2
         End Select
      End Set
   End Property

   ''' <summary>
   ''' Return an email address string of the Sent To, CC and Bcc recipients
   ''' </summary>
   ReadOnly Property AllRecipientsCommaSeparated As String
      Get
         Try

            ' A comma is inserted only when text already precedes the next collection, so a null
            ' SendTo produces no leading comma.
            Dim oResponse As New StringBuilder

            If Me.SendTo IsNot Nothing Then oResponse.Append(Me.SendTo.EmailAddresses)
            If Me.CC IsNot Nothing Then
               If oResponse.Length > 0 Then oResponse.Append(",")
               oResponse.Append(Me.CC.EmailAddresses)
            End If

            If Me.Bcc IsNot Nothing Then
               If oResponse.Length > 0 Then oResponse.Append(",")
               oResponse.Append(Me.Bcc.EmailAddresses)
            End If

            Return oResponse.ToString

         Catch
            Return ""
         End Try
      End Get
   End Property

   ''' <summary>
   ''' Return the first send to email address
   ''' </summary>
   ReadOnly Property FirstRecipientEmail As String
      Get
         ' Returns an empty string when SendTo is Nothing. FirstAddress decides what an empty
         ' collection returns.
         If Me.SendTo IsNot Nothing Then
            Return Me.SendTo.FirstAddress
         Else
            Return ""
         End If
      End Get
   End Property

   ReadOnly Property SentFromEmail As String
      Get
         ' Splits SentFrom, which may hold a display name and an address together. SendGridJson
         ' uses the two parts for its from fields.
         Return Me.SentFrom.JustEmailAddress
      End Get
   End Property
   ReadOnly Property SentFromName As String
      Get
         Return Me.SentFrom.JustFriendlyNameFromEmailAddress
      End Get
   End Property
   ''' <summary>
   ''' Extract email addresses from a list and add them to the relevant recipient collections
   ''' </summary>
   ''' <param name="AddressList">A list of email addresses</param>
   ''' <param name="AddressType">0 = Sent, 1 = CC, 2 = Bcc recipient</param>
   ''' <returns>The new number of valid recipients for the selected addressType</returns>
   Public Function AddRecipients(AddressList As String, Optional AddressType As Integer = 0) As Integer

      Try

         ' Return codes: -1 for null or empty input, -5 when only blanks remain, -4 when splitting
         ' yields no entries, -3 for an AddressType other than 0, 1 or 2, and -2 on an exception.
         ' Otherwise the result is the total count of the chosen collection, including recipients
         ' that were already there.
         If String.IsNullOrEmpty(AddressList) Then Return -1

         AddressList = AddressList.Replace(vbLf, ",")
         AddressList = AddressList.Replace(";", ",")
         AddressList = AddressList.TrimBlanks

         If AddressList.Length = 0 Then Return -5

         Dim oList As List(Of String) = AddressList.SplitCSVToList(False, ",")

         If oList.Count = 0 Then Return -4

         Dim oEmail As clsMessageRecipient

         For Each sAddress In oList

            If sAddress.Length > 0 Then

               oEmail = New clsMessageRecipient

               oEmail.FullAddress = sAddress

               ' Entries that fail validation are skipped silently, so the count can be lower than
               ' the number of entries. The target collection is created only on the first valid
               ' address. With AddressType 3, addresses are validated but nothing is added.
               If oEmail.IsValidEmailAddress = True Then

                  Select Case AddressType
                     Case 0 'to
                        If Me.SendTo Is Nothing Then Me.SendTo = New clsMessageRecipients("")
                        Me.SendTo.Add(oEmail)

                     Case 1 'cc
                        If Me.CC Is Nothing Then Me.CC = New clsMessageRecipients("")
                        Me.CC.Add(oEmail)

                     Case 2 'bcc
                        If Me.Bcc Is Nothing Then Me.Bcc = New clsMessageRecipients("")
                        Me.Bcc.Add(oEmail)

                  End Select

               End If

            End If

         Next

         Select Case AddressType
            Case 0 'to
               Return Me.SendTo.Count

            Case 1 'cc
               ' CC and Bcc count as 0 when no valid address created them.
               Return If(Me.CC Is Nothing, 0, Me.CC.Count)

            Case 2 'bcc
               Return If(Me.Bcc Is Nothing, 0, Me.Bcc.Count)

            Case Else
               Return -3

         End Select

      Catch ex As Exception
         TGlobals.SystemError("clsAutomatonOutgoingMessage.AddRecipients", "")

         Return -2

      End Try

   End Function
   Sub AddAttachment(FileName As String)
      Try
         ' A missing file is ignored without logging. Only the file name, not its folder, is
         ' stored, and the whole contents are read into Base64. The content type is later derived
         ' from that name.
         If CheckFileExists(FileName) Then

            If Me.Attachments Is Nothing Then Me.Attachments = New List(Of clsAutomationOutgoingMessageAttachment)

            Dim oItem As New clsAutomationOutgoingMessageAttachment
            oItem.Filename = FileName.NameFromPath

            oItem.Base64 = FileName.ReadFileToBase64

            Me.Attachments.Add(oItem)

         End If

      Catch ex As Exception
         TGlobals.SystemError("clsAutomatonOutgoingMessage.AddAttachment", "")

      End Try

   End Sub

   ReadOnly Property HasAttachments As Boolean
      Get
         ' Counts Attachments only. EmbeddedItems are not included.
         If Me.Attachments IsNot Nothing AndAlso Me.Attachments.Count > 0 Then
            Return True
         Else
            Return False
         End If

      End Get
   End Property

   ''' <summary>
   ''' Return a string of all of the attachments' filenames
   ''' </summary>
   <Newtonsoft.Json.JsonIgnore>
   <LiteDB.BsonIgnore>
   ReadOnly Property AttachmentNames As String
      Get
         Try

            ' Filenames joined with commas. This is derived data, so it is kept out of both JSON
            ' and LiteDB storage.
            If Me.Attachments IsNot Nothing AndAlso Me.Attachments.Count > 0 Then

               Dim sText As New StringBuilder
               For Each item In Me.Attachments
                  If sText.Length > 0 Then sText.Append(",")
                  sText.Append(item.Filename)
               Next

               Return sText.ToString

            Else
               Return ""
            End If

         Catch
            Return ""
         End Try
      End Get

   End Property

   ''' <summary>
   ''' Save renered MIME to a disk file. This should normally be .eml extension
   ''' </summary>
   Function SaveMime(FileName As String) As Boolean

      Try
         ' Any existing file is removed before the rendered MIME is written. WriteAllText writes
         ' UTF-8 without a byte-order mark. Errors are logged and return False.
         If CheckFileExists(FileName) Then
            System.IO.File.Delete(FileName)
         End If

         System.IO.File.WriteAllText(FileName, Me.Mime)

         Return True

      Catch ex As Exception
         TGlobals.SystemError("clsAutomationOutgoingMessage.SaveMime", "")

         Return False
      End Try

   End Function
   ''' <summary>
   ''' Render the message to JSON for transmission via SendGrid
   ''' </summary>
   <Newtonsoft.Json.JsonIgnore>
   <LiteDB.BsonIgnore>
   ReadOnly Property SendGridJson As String
      Get
         ' Builds the SendGrid JSON through Chilkat path updates, which create the nested arrays
         ' and objects as indexes are written. All recipients go into the single personalization
         ' at index 0, so every recipient receives the same content. p is the array position and
         ' restarts at 0 for each recipient list.
         Try

            Dim i, p As Integer
            Dim oJSON As New Chilkat.JsonObject
            Dim oItem As clsMessageRecipient

            For Each oItem In Me.SendTo.Items
               oJSON.UpdateString($"personalizations[0].to[{p}].email", oItem.Email)
               If String.IsNullOrEmpty(oItem.Name) = False Then
                  oJSON.UpdateString($"personalizations[0].to[{p}].name", oItem.Name)
               End If
               p += 1
            Next

            If Me.CC IsNot Nothing Then
               p = 0
               For Each oItem In Me.CC.Items
                  oJSON.UpdateString($"personalizations[0].cc[{p}].email", oItem.Email)
                  If String.IsNullOrEmpty(oItem.Name) = False Then
                     oJSON.UpdateString($"personalizations[0].cc[{p}].name", oItem.Name)
                  End If
                  p += 1
               Next
            End If

            If Me.Bcc IsNot Nothing Then
               p = 0
               For Each oItem In Me.Bcc.Items
                  oJSON.UpdateString($"personalizations[0].bcc[{p}].email", oItem.Email)
                  If String.IsNullOrEmpty(oItem.Name) = False Then
                     oJSON.UpdateString($"personalizations[0].bcc[{p}].name", oItem.Name)
                  End If
                  p += 1
               Next
            End If

            oJSON.UpdateString("from.email", SentFromEmail)
            If String.IsNullOrEmpty(SentFromName) = False Then
               oJSON.UpdateString("from.name", SentFromName)
            End If

            ' ReplyTo is parsed through a recipient object so that its name and address go to
            ' separate fields.
            If String.IsNullOrEmpty(Me.ReplyTo) = False Then
               oItem = New clsMessageRecipient
               oItem.FullAddress = Me.ReplyTo

               oJSON.UpdateString("reply_to.email", oItem.Email)
               If String.IsNullOrEmpty(oItem.Name) = False Then
                  oJSON.UpdateString("reply_to.name", oItem.Name)
               End If

            End If
            oJSON.UpdateString("subject", Me.Subject)

            ' Plain text, when present, takes content[0] and advances i, so HTML lands at
            ' content[1]. Without plain text, HTML is content[0].
            If String.IsNullOrEmpty(Me.MessagePlainText) = False Then
               oJSON.UpdateString("content[0].type", "text/plain")

               oJSON.UpdateString("content[0].value", Me.MessagePlainTextWithFooter.NormalizeLineEndingsCrlf)

               i += 1
            End If

            If String.IsNullOrEmpty(Me.MessageHtml) = False Then
               oJSON.UpdateString($"content[{i}].type", "text/html")
               oJSON.UpdateString($"content[{i}].value", Me.MessageHtmlWithFooter)
            End If

            ' Attachments and embedded items share one attachments array. p is reset once here and
            ' keeps counting through both loops. Example: two attachments and one embedded image
            ' give indexes 0, 1 and 2, and the image is marked inline with its content_id.
            p = 0
            Dim oAttachment As clsAutomationOutgoingMessageAttachment
            If Me.Attachments IsNot Nothing AndAlso Me.Attachments.Count > 0 Then
               For Each oAttachment In Me.Attachments
                  oJSON.UpdateString($"attachments[{p}].content", oAttachment.Base64)
                  oJSON.UpdateString($"attachments[{p}].filename", oAttachment.Filename.NameFromPath)
                  ' The type is written only when the filename maps to one.
                  If oAttachment.ContentType.Length > 0 Then
                     oJSON.UpdateString($"attachments[{p}].type", oAttachment.ContentType)
                  End If
                  p += 1
               Next

            End If

            If Me.EmbeddedItems IsNot Nothing AndAlso Me.EmbeddedItems.Count > 0 Then
               For Each oAttachment In Me.EmbeddedItems
                  oJSON.UpdateString($"attachments[{p}].content", oAttachment.Base64)
                  oJSON.UpdateString($"attachments[{p}].filename", oAttachment.Filename.NameFromPath)
                  oJSON.UpdateString($"attachments[{p}].disposition", "inline")
                  oJSON.UpdateString($"attachments[{p}].content_id", oAttachment.ContentId)
                  oJSON.UpdateString($"attachments[{p}].type", oAttachment.ContentType)
                  p += 1
               Next
            End If

            ' The headers object is created lazily by whichever of the custom headers, X-Priority
            ' or read receipt needs it first, and then reused, so only one headers object is
            ' emitted.
            Dim oHeaders As Chilkat.JsonObject = Nothing

            If Me.CustomHeaders IsNot Nothing AndAlso Me.CustomHeaders.Count > 0 Then
               oHeaders = oJSON.AppendObject("headers")
               For Each oHeader In Me.CustomHeaders

                  ' Trace, signature, content-structure, address and subject headers, plus the two
                  ' x-sg ones, are dropped. Addresses, subject and reply-to already have their own
                  ' JSON fields.
                  Select Case oHeader.Header.ToLower
                     Case "x-sg-id" : Continue For
                     Case "x-sg-eid" : Continue For
                     Case "received" : Continue For
                     Case "dkim-signature" : Continue For
                     Case "content-type" : Continue For
                     Case "content-transfer-encoding" : Continue For
                     Case "to" : Continue For
                     Case "from" : Continue For
                     Case "subject" : Continue For
                     Case "reply-to" : Continue For
                     Case "cc" : Continue For
                     Case "bcc" : Continue For
                  End Select

                  oHeaders.AppendString(oHeader.Header, oHeader.Value)

               Next

            End If

            If Me.Importance > 0 Then
               If oHeaders Is Nothing Then oHeaders = oJSON.AppendObject("headers")
               oHeaders.AppendString("X-Priority", Me.XPriorityValue)
            End If

            If Me.ReadReceipt = True Then
               If oHeaders Is Nothing Then oHeaders = oJSON.AppendObject("headers")
               oHeaders.AppendString("Disposition-Notification-To", Me.SentFrom)
            End If

            ' Produces indented output. An exception anywhere is logged and returns an empty
            ' string.
            oJSON.EmitCompact = False

            Dim sResponse = oJSON.Emit

            Return sResponse
         Catch ex As Exception
            TGlobals.SystemError("clsAutomationOutgoingMessage.SendGridJson", "")


            Return ""
         End Try
      End Get
   End Property

   ''' <summary>
   ''' Sample Markdown email for testing purposes
   ''' </summary>
   <Newtonsoft.Json.JsonIgnore>
   ReadOnly Property TestEmailBody As String
      Get
         ' Sample markdown whose percent-delimited placeholders are filled in below.
         Dim sData As String = "## ThinkAutomation Test Email

This is a test email from **ThinkAutomation** on `%ComputerName%` registered to **%User%**.

Sample table:

| Tables   |      Are      |  Cool |
|----------|:-------------:|------:|
| col 1 is |  left-aligned | $1600 |
| col 2 is |    centered   |   $12 |
| col 3 is | right-aligned |    $1 |

### Image
![Logo](https://content.vendor.example/brand-logos/ta-svg.svg ""ThinkAutomation Logo"")
  
> Note

```
// code block
{
   ""Field"": ""Value""
}
```

1. Ordered list element one
2. Ordered list element two

- First item
- Second item
- Third item

[ThinkAutomation](https://www.product.example)

---

*Thanks*
**ThinkAutomation Team**"

         Dim oMark As New clsMarkDownToHTML

         ' The placeholders receive the node name and the registered user before conversion.
         sData = sData.Replace("%ComputerName%", NodeName)
         sData = sData.Replace("%User%", TGlobals.LocalSettings.RegisteredUser)
         ' The markdown is converted by clsMarkDownToHTML, and the result is then passed through
         ' clsHTMLCSSInline. Both are called through their default members.
         Dim sHTML = oMark(sData, "Test Email", True)

         Dim oHTML As New clsHTMLCSSInline()

         sHTML = oHTML(sHTML)

         Return sHTML

      End Get
   End Property

   Public Overrides Function ToString() As String

      ' Serializes with the shared settings. Members marked JsonIgnore, including the rendering
      ' properties and Automation, are left out, so serializing does not render MIME or JSON.
      Return Newtonsoft.Json.JsonConvert.SerializeObject(Me, TGlobals.JsonSettings)

   End Function

   ''' <summary>
   ''' The associated automation, kept out of JSON.
   ''' </summary>
   <Newtonsoft.Json.JsonIgnore>
   Property Automation As clsAutomation

End Class
