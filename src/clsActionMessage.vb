' Turns a configured "Send Email" action into an outgoing message record
' (clsAutomationOutgoingMessageCreate) for one processed message, and also builds a marked-up text
' description of the action. CreateOutgoingMessage is the main path: it works out the schedule,
' SMTP override and signing, then recipients, headers and bodies (plain, HTML, HTML file or
' Markdown), then images, CSS and attachments. Field placeholders are filled in through the
' incoming clsMessage. Failures are written to the result's log instead of being thrown, and
' Result.Success is set only at the very end. The Chilkat Mht and Email classes convert HTML files
' and embed images.
Imports Newtonsoft.Json
Imports System.IO
Imports Chilkat
Imports System.Linq
Imports ThinkAutomationCoreClasses.ThinkAutomation.ExtensionMethods
Public Class clsActionMessage
    ''' <summary>
    ''' A new unique key is assigned in the constructor, so every new instance starts with its own
    ''' id. CreateOutgoingMessage copies it into ActionId.
    ''' </summary>
    Public Property _id As String
    Public Property ClassName As String
    Public Property ClassDesc As String
    ''' <summary>
    ''' Left out of both JSON and LiteDB storage, so it is set again from the constructor whenever
    ''' an instance is built.
    ''' </summary>
    <Newtonsoft.Json.JsonIgnore>
    <LiteDB.BsonIgnore>
    Public Property ClassGroup As String
    Public Property From As String  'Address
    Public Property ReplyTo As String  'Address
    Public Property SendTo As String  'Addresses
    Public Property CC As String  'Addresses
    Public Property BCC As String 'Addresses
    Public Property Importance As Integer
    Public Property Sensitivity As Integer
    Public Property Subject As String
    Public Property ReadReceipt As Boolean
    Public Property DeliveryReceipt As Boolean
    Public Property Body As String
    Public Property HTML As Boolean
    Public Property HTMLText As String
    Public Property HTMLFile As String
    Public Property HTMLEmbed As Boolean
    Public Property HTMLConvertCSSToInline As Boolean
    Public Property HTMLTemplateName As String
    'delimetted
    Public Property Attachments As String
    Public Property AttachmentsIncoming As Boolean
    Public Property AttachmentsIncomingInline As Boolean
    Public Property ScheduleSend As Boolean
    Public Property ScheduleOn As Date
    Public Property SchedulePeriod As Integer  '0 = Days, 1 = Minutes
    Public Property ScheduleInterval As Integer
    Public Property ScheduleDeDup As Boolean
    'delimetted
    Public Property SendVia As String
    Public Property NDRSend As Integer
    Public Property NDRSendTo As String
    Public Property NDRPassTo As Boolean
    Public Property NDRPassToID As String
    Public Property CustomHeaders As String
    Public Property AssignMimeTo As String
    Public Property JustAssign As Boolean
    Public Property ForcePlainText As Boolean
    Public Property SendImmediate As Boolean
    Public Property AssignStatusTo As String
    Public Property SendSigned As Boolean
    Public Property Signing As clsActionMessageSigning

    ''' <summary>
    ''' Created lazily by HtmlFromMarkDown on first use and then reused for the life of this
    ''' instance.
    ''' </summary>
    Private MarkDownHelper As clsMarkDownToHTML

    ''' <summary>
    ''' String fields start as empty strings because later code calls .Length on several of them,
    ''' for example AssignMimeTo and CustomHeaders, without a null check.
    ''' </summary>
    Sub New()
        ClassName = "Message"
        ClassDesc = "Send Email"
        ClassGroup = "Outgoing"
        From = ""
        ReplyTo = ""
        SendTo = ""
        CC = ""
        BCC = ""
        Subject = ""
        Body = ""
        HTMLText = ""
        HTMLFile = ""
        HTMLConvertCSSToInline = True 'default
        HTMLTemplateName = ""
        Attachments = ""
        ScheduleInterval = 1
        SendVia = ""
        NDRSendTo = ""
        NDRPassToID = ""
        CustomHeaders = ""
        AssignMimeTo = ""
        AssignStatusTo = ""
        _id = TGlobals.UniqueKey
        ScheduleOn = Now
    End Sub
    ''' <summary>
    ''' Builds a display string from MarkUp segments: recipient, subject, schedule, send-via,
    ''' signing and assignment notes. Each segment is added only when its setting applies.
    ''' </summary>
    <Newtonsoft.Json.JsonIgnore>
    <LiteDB.BsonIgnore>
    Public ReadOnly Property ActionDescription As String
        Get
            Dim sTemp As String = MarkUp("To", "", False) & MarkUp(SendTo, TGlobals.Theme.SyntaxColor.Param1, False)
            sTemp &= MarkUp("Subject", "", False) & MarkUp(Subject, TGlobals.Theme.SyntaxColor.Param2, False)
            If JustAssign = False Then
                If Me.ScheduleSend Then

                    If Me.ScheduleInterval > 0 Then
                        sTemp &= MarkUp($"(Scheduled For {ScheduleInterval}{IIf(SchedulePeriod = clsAutomationScheduleMultiInterval.SchedulePeriodEnum.Days, " Days", " Minutes")} Time)", TGlobals.Theme.SyntaxColor.Param3, False)
                    Else
                        sTemp &= MarkUp($"(Scheduled On {ScheduleOn.ToLocalTime():G})", TGlobals.Theme.SyntaxColor.Param3, False)
                    End If
                End If
                ' If SendVia cannot be parsed, SendViaObject returns Nothing and the .Description
                ' access throws. The empty Catch swallows that, so the send-via note is simply
                ' left out.
                If Not String.IsNullOrEmpty(SendVia) Then
                    Try
                        sTemp &= MarkUp($"({SendViaObject.Description})", TGlobals.Theme.SyntaxColor.Param3, False)
                    Catch
                    End Try
                End If
            End If

            If SigningEnabled Then
                sTemp &= MarkUp($"(Signed)", TGlobals.Theme.SyntaxColor.Param3, False)
            End If
            ' When JustAssign is set, the schedule and send-via notes above are skipped, and the
            ' "Dont Send Just Assign" note is added only if a MIME target exists.
            If AssignMimeTo.Length > 0 Then
                sTemp &= MarkUpAssignTo(AssignMimeTo, "Assign Mime To")
                If JustAssign Then
                    sTemp &= MarkUp($"(Dont Send Just Assign)", TGlobals.Theme.SyntaxColor.AssignToColor, False)
                End If
            End If
            ' A status assignment is described only for immediate sends that actually send, not
            ' for assign-only actions.
            If SendImmediate And JustAssign = False Then
                sTemp &= MarkUpAssignTo(AssignStatusTo, "Assign To")
            End If

            Return sTemp
        End Get
    End Property

    ''' <summary>
    ''' True only when all three hold: SendSigned is on, a Signing object exists and that object's
    ''' Enabled flag is set. CreateOutgoingMessage tests the same three conditions.
    ''' </summary>
    <Newtonsoft.Json.JsonIgnore>
    <LiteDB.BsonIgnore()>
    Public ReadOnly Property SigningEnabled As Boolean
        Get
            If SendSigned Then
                If Me.Signing IsNot Nothing Then
                    Return Me.Signing.Enabled
                Else Return False
                End If

            Else
                Return False
            End If
        End Get
    End Property
    ''' <summary>
    ''' Returns the send time. When ScheduleSend is off, or no case matches, it is the current UTC
    ''' time. Example: interval 3 with period 0 gives now plus 3 days; interval 3 with any other
    ''' period gives now plus 3 minutes. A negative interval falls through to the current time.
    ''' </summary>
    Public ReadOnly Property ScheduledDateUtc As Date
        Get
            Dim defDateUtc As Date = Now.ToUniversalTime
            If Me.ScheduleSend Then
                ' An interval of 0 means a fixed date: ScheduleOn is returned as stored, but only
                ' if it differs from the default Date.
                If Me.ScheduleInterval = 0 And Me.ScheduleOn <> Nothing Then
                    defDateUtc = Me.ScheduleOn
                ElseIf Me.ScheduleInterval > 0 Then
                    Select Case Me.SchedulePeriod
                        Case Is = 0
                            defDateUtc = Now.ToUniversalTime.AddDays(Me.ScheduleInterval)
                        Case Else
                            defDateUtc = Now.ToUniversalTime.AddMinutes(Me.ScheduleInterval)
                    End Select

                End If
            End If
            Return defDateUtc
        End Get
    End Property
    ''' <summary>
    ''' Exposes SendVia as an object. The getter returns Nothing for an empty string or JSON that
    ''' will not parse. The setter writes JSON back, or an empty string for Nothing.
    ''' </summary>
    <Newtonsoft.Json.JsonIgnore>
    <LiteDB.BsonIgnore>
    Public Property SendViaObject As clsAutomationOutgoingMessageSendVia
        Get
            'Take the string representation in SendVia and return a class object
            If Not String.IsNullOrEmpty(Me.SendVia) Then
                Try
                    Dim oSendVia As clsAutomationOutgoingMessageSendVia = Newtonsoft.Json.JsonConvert.DeserializeObject(Of clsAutomationOutgoingMessageSendVia)(Me.SendVia)
                    Return oSendVia
                Catch ex As Exception
                    Return Nothing
                End Try
            Else
                Return Nothing
            End If
        End Get
        Set(value As clsAutomationOutgoingMessageSendVia)
            If value IsNot Nothing Then
                Me.SendVia = Newtonsoft.Json.JsonConvert.SerializeObject(value)
            Else : Me.SendVia = ""
            End If

        End Set
    End Property
    ''' <summary>
    ''' Returns the result object in every case. Callers must check Result.Success, which is set
    ''' only when every step completes; early returns and the Catch leave it unset and put the
    ''' reason in the log.
    ''' </summary>
    Public Function CreateOutgoingMessage(EMessage As clsMessage) As clsAutomationOutgoingMessageCreate
        Dim Result As New clsAutomationOutgoingMessageCreate
        Try
            Dim Send As clsAutomationOutgoingMessage = Result.ThisSend
            If Me.ScheduleSend Then
                Send.SendOn = Me.ScheduledDateUtc
                ' A schedule whose computed time is not in the future sets SendOn but leaves
                ' Scheduled false, so it is handled like an immediate send.
                If Send.SendOn > Now.ToUniversalTime Then Result.Scheduled = True
            End If
            If Not String.IsNullOrEmpty(Me.SendVia) Then
                Dim ActionSendVia As clsAutomationOutgoingMessageSendVia = SendViaObject
                If ActionSendVia IsNot Nothing Then
                    Send.SendVia = New clsAutomationOutgoingMessageSendVia
                    Send.SendVia.SMTPServer = EMessage.ReplaceFieldNames(ActionSendVia.SMTPServer, False)
                    Send.SendVia.SMTPUser = EMessage.ReplaceFieldNames(ActionSendVia.SMTPUser, False)
                    Send.SendVia.SMTPPass = EMessage.ReplaceFieldNames(ActionSendVia.SMTPPass, False)
                    Send.SendVia.SMTPPort = ActionSendVia.SMTPPort
                    Send.SendVia.SMTPSecure = ActionSendVia.SMTPSecure
                    Send.SendVia.SMTPSSLOption = ActionSendVia.SMTPSSLOption
                    Send.SendVia.SendGridKey = EMessage.ReplaceFieldNames(ActionSendVia.SendGridKey, False)
                End If
            End If

            ' Copies the signing certificate settings into a new object, so the outgoing record
            ' does not share the action's Signing instance.
            If SendSigned AndAlso Me.Signing IsNot Nothing AndAlso Me.Signing.Enabled Then
                Send.Signing = New clsActionMessageSigning
                Send.Signing.CertPFXPassword = Me.Signing.CertPFXPassword
                Send.Signing.CertPFXFile = Me.Signing.CertPFXFile
                Send.Signing.CertStore = Me.Signing.CertStore
                Send.Signing.CertSubject = Me.Signing.CertSubject
                Send.SendSigned = True
            End If
            Send.ActionId = Me._id
            Send.MessageStoreId = EMessage.MessageStoreId
            Send.AutomationId = EMessage.AutomationId
            Send.Automation = EMessage.Automation
            Send.Subject = EMessage.ReplaceFieldNames(Me.Subject, False)
            Send.SentFrom = EMessage.ReplaceFieldNames(Me.From, False)
            Send.ReplyTo = EMessage.ReplaceFieldNames(Me.ReplyTo, False)
            ' After placeholder replacement, a non-empty Reply-To is reduced to the bare address
            ' by JustEmailAddress.
            If Send.ReplyTo.Length > 0 Then
                Send.ReplyTo = JustEmailAddress(Send.ReplyTo)
            End If
            Dim SendToLst As String = EMessage.ReplaceFieldNames(Me.SendTo, False)
            ' The second argument tells AddRecipients which list to fill: 0 for SendTo here, and 1
            ' and 2 for CC and BCC below. Only the SendTo count is checked. If it is zero or less,
            ' the method stops before CC, bodies or attachments are added.
            Dim tmpint As Integer = Send.AddRecipients(SendToLst, 0)
            If tmpint <= 0 Then
                If Result.Scheduled = False Then
                    Result.AddLog($"Could not send email - {tmpint} recipients", True)
                Else Result.AddLog($"Could not add scheduled email - {tmpint} recipients", True)
                End If
                Return Result
            End If
            Send.AddRecipients(EMessage.ReplaceFieldNames(Me.CC, False), 1)
            Send.AddRecipients(EMessage.ReplaceFieldNames(Me.BCC, False), 2)
            Send.ReadReceipt = Me.ReadReceipt
            Send.Importance = Me.Importance
            Send.Sensitivity = Me.Sensitivity

            ' CustomHeaders is a table string read through clsTableData with two columns, Header
            ' and Value. Placeholders in each cell are replaced.
            If Me.CustomHeaders.Length > 0 Then
                Send.CustomHeaders = New List(Of clsAutomationOutgoingMessageHeader)
                Dim TableHelper As New clsTableData("", "")
                TableHelper.FormatString = "Header|Value"
                TableHelper.TableString = Me.CustomHeaders
                For i As Integer = 0 To TableHelper.RowCount - 1
                    Dim CustomHeader As New clsAutomationOutgoingMessageHeader

                    CustomHeader.Header = EMessage.ReplaceFieldNames(TableHelper.RowColString(i, 0), False)
                    CustomHeader.Value = EMessage.ReplaceFieldNames(TableHelper.RowColString(i, 1), False)
                    ' A row is kept only when both header and value are non-empty after
                    ' replacement.
                    If CustomHeader.Header.Length > 0 And CustomHeader.Value.Length > 0 Then
                        Send.CustomHeaders.Add(CustomHeader)
                    End If
                Next
            End If
            Dim tHtml As String = Me.HTMLText
            Dim Md As String = EMessage.ReplaceFieldNames(Me.Body, False)
            Dim tFilePath As String = EMessage.ReplaceFieldNames(Me.HTMLFile, False)
            ' With no HTML text configured, a Body containing both html and body tags is used as
            ' the HTML source and the plain-text part is cleared. Otherwise the replaced Body
            ' becomes the plain text.
            If tHtml.Length = 0 Then
                If Md.ContainsTag("html") And Md.ContainsTag("body") Then
                    tHtml = Me.Body : Md = ""
                Else : Send.MessagePlainText = Md
                End If
            Else : Send.MessagePlainText = Md
            End If

            ' An HTML file takes priority over tHtml. Chilkat first tries to turn it into MIME and
            ' keep just its HTML body. If that fails but the file exists, the raw file contents
            ' are used. A missing file ends the method with a logged error.
            If tFilePath.Length > 0 Then
                Dim mht As New Mht
                mht.UnlockComponent("YOUR_CHILKAT_UNLOCK_CODE")
                Dim TempMime As String = mht.GetEML(tFilePath)
                If mht.LastMethodSuccess Then
                    Dim emailObject As New Email
                    If emailObject.SetFromMimeText(TempMime) Then
                        Send.MessageHtml = EMessage.ReplaceFieldNamesHtmlEncode(emailObject.GetHtmlBody, False)
                    End If
                ElseIf tFilePath.CheckFileExists Then
                    Send.MessageHtml = EMessage.ReplaceFieldNamesHtmlEncode(tFilePath.ReadFileToString, False)
                Else
                    Result.AddLog("Could not add external file for HTML for email send. File does not exist,", True)
                    Return Result
                End If
            End If


            ' tHtml is used only when no HTML came from a file. HTML-encoding replacement is used
            ' when it looks like real HTML, and plain replacement otherwise.
            If Send.MessageHtml.Length = 0 Then
                If tHtml.IsHtml Then
                    Send.MessageHtml = EMessage.ReplaceFieldNamesHtmlEncode(tHtml, False)
                Else : Send.MessageHtml = EMessage.ReplaceFieldNames(tHtml, False)
                End If
            End If
            ' When HTML exists but no plain text, the plain text is derived from the HTML. With no
            ' HTML at all, Markdown in the plain text can be promoted to HTML unless
            ' ForcePlainText is set.
            If Send.MessageHtml.Length > 0 Then
                If Send.MessagePlainText.Length = 0 Then
                    Send.MessagePlainText = Send.MessageHtml.HTMLToPlainText(True, 300, "")
                End If
            Else
                'Check for Markdown
                If ForcePlainText = False AndAlso Send.MessagePlainText.ContainsMarkDown Then
                    ' Me(...) calls the default property HtmlFromMarkDown, with the subject as the
                    ' title. The plain text is then regenerated from that HTML, so both parts
                    ' match.
                    Send.MessageHtml = Me(Send.MessagePlainText, Send.Subject)
                    Send.MessagePlainText = Send.MessageHtml.HTMLToPlainText(True, 300, "")
                End If
            End If
            If Send.MessageHtml.Length > 0 Then
                ' Embedding runs before CSS inlining, and before incoming inline items are
                ' appended further down. EmbedImages replaces EmbeddedItems with a new list, which
                ' would discard any items added earlier.
                If Me.HTMLEmbed Then EmbedImages(Result)
                If HTMLConvertCSSToInline Then
                    'Check to see if we need to convert CSS to inline styles
                    If Send.MessageHtml.ContainsCaseInsensitive("</style>") Then
                        Dim CSSInliner As New clsHTMLCSSInline
                        ' Inlining runs only if a closing style tag is present. The HTML file path
                        ' is passed along, and is empty when no file was configured.
                        Send.MessageHtml = CSSInliner(Send.MessageHtml, tFilePath)
                    End If
                End If
            End If

            ' An attachment failure returns the result unsuccessful, unless AddAttachments cleared
            ' the failure under an Ignore error option.
            If AddAttachments(Result, EMessage) = False Then Return Result
            If Me.AttachmentsIncoming Then
                For Each msgAttach As clsMessageAttachment In EMessage.Attachments.Items
                    Dim SendAttach As New clsAutomationOutgoingMessageAttachment
                    SendAttach.Filename = msgAttach.Name
                    SendAttach.Base64 = msgAttach.Base64Data
                    ' The attachment list is created on first use, so it stays Nothing when there
                    ' are no incoming attachments to copy.
                    If Send.Attachments Is Nothing Then Send.Attachments = New List(Of clsAutomationOutgoingMessageAttachment)
                    Send.Attachments.Add(SendAttach)
                Next
            End If
            ' Related (inline) parts of the incoming message keep their content IDs, so cid
            ' references in copied HTML can still resolve.
            If Me.AttachmentsIncomingInline Then
                For Each msgAttach As clsMessageAttachment In EMessage.RelatedItems.Items
                    Dim SendAttach As New clsAutomationOutgoingMessageAttachment
                    SendAttach.Filename = msgAttach.Name
                    SendAttach.Base64 = msgAttach.Base64Data
                    SendAttach.ContentId = msgAttach.RelatedContentID
                    If Send.EmbeddedItems Is Nothing Then Send.EmbeddedItems = New List(Of clsAutomationOutgoingMessageAttachment)
                    Send.EmbeddedItems.Add(SendAttach)
                Next
            End If
            Send.NDRSend = Me.NDRSend
            Send.NDRSendTo = EMessage.ReplaceFieldNames(Me.NDRSendTo, False)
            Send.NDRPassTo = Me.NDRPassTo
            Send.NDRPassToID = NDRPassToID
            Result.Success = True
            Return Result
        Catch
            EmailCreateError(Result, "CreateFromAction", "")
            Return Result
        End Try

    End Function
    ''' <summary>
    ''' A default property, so Me(md, title) on an instance calls it. Any error during conversion
    ''' yields an empty string rather than an exception.
    ''' </summary>
    Public Default ReadOnly Property HtmlFromMarkDown(Md As String, Title As String) As String
        Get
            Dim Result As String
            Try
                ' The converter is created once and cached in MarkDownHelper for later calls.
                If MarkDownHelper Is Nothing Then MarkDownHelper = New clsMarkDownToHTML
                Result = MarkDownHelper(Md, Title, True)
            Catch
                Result = String.Empty
            End Try
            Return Result
        End Get
    End Property
    ''' <summary>
    ''' Chilkat converts the current HTML into MIME with content IDs, then the HTML body is taken
    ''' back out of that MIME. Each related part becomes an embedded item carrying its filename,
    ''' Base64 data and content ID. On failure an error is logged but Success is not touched, so
    ''' CreateOutgoingMessage carries on with the HTML unchanged.
    ''' </summary>
    Private Sub EmbedImages(Result As clsAutomationOutgoingMessageCreate)
        Try
            Dim mht As New Mht
            Dim objEml As New Email
            mht.UnlockComponent("YOUR_CHILKAT_UNLOCK_CODE")
            ' With UseCids on, image references are rewritten to cid: links that match the related
            ' parts read below.
            mht.UseCids = True
            Dim EmlText As String = mht.HtmlToEML(Result.ThisSend.MessageHtml)
            If Not mht.LastMethodSuccess OrElse Not objEml.SetFromMimeText(EmlText) Then
                EmailCreateError(Result, "EmbedImages", "Could not embed images")
                Exit Sub
            End If
            ' The HTML is swapped for the MIME version only after conversion succeeded, so a
            ' failure leaves the original HTML in place.
            Result.ThisSend.MessageHtml = objEml.GetHtmlBody
            If objEml.NumRelatedItems > 0 Then
                Result.ThisSend.EmbeddedItems = New List(Of clsAutomationOutgoingMessageAttachment)
                For i = 0 To objEml.NumRelatedItems - 1
                    Dim SendAttach As New clsAutomationOutgoingMessageAttachment
                    SendAttach.Filename = objEml.GetRelatedFilename(i)
                    SendAttach.Base64 = Convert.ToBase64String(objEml.GetRelatedData(i))
                    SendAttach.ContentId = objEml.GetRelatedContentID(i)
                    Result.ThisSend.EmbeddedItems.Add(SendAttach)
                Next
            End If
        Catch
            EmailCreateError(Result, "EmbedImages", "")
            Exit Sub
        End Try

    End Sub
    ''' <summary>
    ''' Returns True when there is nothing to attach or every file was added. Placeholders can
    ''' expand Attachments into several paths. Files that are missing or too large are logged and
    ''' skipped, not thrown.
    ''' </summary>
    Private Function AddAttachments(Result As clsAutomationOutgoingMessageCreate, EMessage As clsMessage) As Boolean
        Try
            Dim SkippedFiles As Boolean
            If String.IsNullOrEmpty(Me.Attachments) Then Return True
            Dim FilesToAttach As List(Of String) = EMessage.ReplaceFilePathsToList(Me.Attachments)
            Dim TotalSize As Long
            For Each AttchFilePath As String In FilesToAttach
                If AttchFilePath.CheckFileExists Then
                    TotalSize += AttchFilePath.GetFileLen
                End If
            Next
            ' The combined size of the existing files is checked before any file is added.
            ' Example: three files of 10,000,000 bytes total 30,000,000, which is over 25,000,000,
            ' so none are attached and False is returned at once.
            If TotalSize > 25000000 Then Result.AddLog("Could not add attachments. Total attachments size limited to 25mb", True) : Return False
            For Each AttchFilePath As String In FilesToAttach
                If AttchFilePath.CheckFileExists = False Then
                    Result.AddLog($"Could not add attachment {AttchFilePath} - file does not exist or access denied.", True)
                    SkippedFiles = True
                ElseIf AttchFilePath.GetFileLen < 25000000 Then
                    Result.ThisSend.AddAttachment(AttchFilePath)
                Else
                    Result.AddLog($"Could not add attachment {AttchFilePath}. File is too large. Attachments are limited to 25mb.", True)
                    SkippedFiles = True
                End If
            Next
            ' Under an Ignore error option, skipped files do not count as failure: the message's
            ' error state is cleared and True is returned. Files that were added stay attached.
            If SkippedFiles AndAlso EMessage.OnError IsNot Nothing Then
                If EMessage.OnError.ErrorOption = clsActionOnError.ErrorOptionType.Ignore Then
                    EMessage.LastError = ""
                    EMessage.ErrorCount = 0
                    SkippedFiles = False
                End If
            End If


            ' Returns True only if nothing was skipped, or the skips were cleared above.
            Return SkippedFiles = False

        Catch
            EmailCreateError(Result, "AddAttachments", "")
            Return False
        End Try
    End Function
    ''' <summary>
    ''' With no description given, the text of the VB Err object from the enclosing Catch is logged,
    ''' tagged with the procedure name.
    ''' </summary>
    Private Sub EmailCreateError(Result As clsAutomationOutgoingMessageCreate, FromProc As String, Optional Description As String = "")
        If Description.Length = 0 Then Description = Err.Description
        Result.AddLog($"{Description} From {FromProc}", True)
    End Sub
    ''' <summary>
    ''' Properties marked JsonIgnore, such as ClassGroup, ActionDescription and SendViaObject, are
    ''' left out of this JSON.
    ''' </summary>
    Public Overrides Function ToString() As String
        Return JsonConvert.SerializeObject(Me, TGlobals.JsonSettings)

    End Function


End Class
