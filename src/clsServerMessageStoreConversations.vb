Imports LiteDB
Imports Newtonsoft.Json

''' <summary>
''' Carries the criteria for one conversation lookup, plus the messages found (Items) and a success
''' flag. The indexed default property then renders those messages as JSON, CSV, HTML or Markdown,
''' depending on the requested return type.
''' </summary>
Public Class clsServerMessageStoreConversationQuery
    Public Property ForConversationId As String = ""
    Public Property SolutionId As String = ""
    Public Property Subject As String = ""
    Public Property FromAddress As String = ""
    Public Property ToAddress As String = ""
    Public Property MaxMessages As Integer = 1000
    Public Property MaxAgeDays As Integer = 30
    Public Property IsDelete As Boolean
    Public Property IsDeleteCurrentMessageId As String = ""
    Public Property IncludeLink As Boolean
    Public Property IncludeLinkLocal As Boolean
    ''' <summary>
    ''' When Success is False, ConversationData returns ErrorMessage in place of rendered output. It
    ''' does this before resetting the message count.
    ''' </summary>
    Public Property Success As Boolean = True
    Public Property ErrorMessage As String = ""
    Public Property Items As List(Of clsServerMessageStoreConversationItem)

    <JsonIgnore>
    Public ReadOnly Property ConversationId As String
        Get
            ' An explicit ForConversationId always wins. Otherwise the id comes from both address
            ' fields together with the solution id and subject. Any exception during that step
            ' yields an empty string.
            Try
                If Not String.IsNullOrEmpty(ForConversationId) Then
                    Return ForConversationId
                End If
                ' The From and To addresses are reduced to bare email lists and joined into one
                ' comma-separated string. The recipient set therefore covers both sides of the
                ' exchange.
                Dim recips As New clsMessageRecipients(String.Format("{0},{1}", ExtractEmailAddressesToCsv(Me.FromAddress, True), ExtractEmailAddressesToCsv(Me.ToAddress, True)))
                Return recips.ConversationId(Me.SolutionId, Me.Subject)
            Catch
                Return ""
            End Try
        End Get
    End Property

    <JsonIgnore>
    Public ReadOnly Property ConversationFromEmail As String
        Get
            ' FromAddress is parsed as a recipient to pull out just the email part. If no email is
            ' parsed, or parsing throws, the raw FromAddress is returned unchanged.
            Try
                Dim mr As New clsMessageRecipient
                mr.FullAddress = FromAddress
                If mr.Email.Length > 0 Then
                    Return mr.Email
                End If
                Return FromAddress
            Catch
                Return FromAddress
            End Try
        End Get
    End Property

    <JsonIgnore>
    Public ReadOnly Property ConversationToEmail As String
        Get
            Try
                Dim mr As New clsMessageRecipient
                mr.FullAddress = ToAddress
                If mr.Email.Length > 0 Then
                    Return mr.Email
                End If
                Return ToAddress
            Catch
                Return ToAddress
            End Try
        End Get
    End Property

    <JsonIgnore>
    Public ReadOnly Property ConversationFromName As String
        Get
            ' Falls back to the parsed email, not the raw address, when no display name is
            ' present; that email may itself be empty. The raw FromAddress is returned only when
            ' parsing throws.
            Try
                Dim mr As New clsMessageRecipient
                mr.FullAddress = FromAddress
                If mr.Name.Length > 0 Then
                    Return mr.Name
                End If
                Return mr.Email
            Catch
                Return FromAddress
            End Try
        End Get
    End Property

    <JsonIgnore>
    Public ReadOnly Property ConversationToName As String
        Get
            Try
                Dim mr As New clsMessageRecipient
                mr.FullAddress = ToAddress
                If mr.Name.Length > 0 Then
                    Return mr.Name
                End If
                Return mr.Email
            Catch
                Return ToAddress
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Counts the messages actually written by the last ConversationData call. ItemsCount is only
    ''' meaningful after such a call, and skipped bodies are not counted.
    ''' </summary>
    Private intCount As Integer
    <JsonIgnore>
    Public ReadOnly Property ItemsCount As Integer
        Get
            Return intCount
        End Get
    End Property

    ''' <summary>
    ''' Walks Items in order and builds a header, one fragment per message, and a footer for the
    ''' chosen format. JSON goes through AppendJson; every other format goes through AppendMessage.
    ''' </summary>
    <JsonIgnore>
    Default Public ReadOnly Property ConversationData(ReturnAs As Enums.enumConversationDataReturnType, IsWebChat As Boolean, Optional BotName As String = "Bot") As String
        Get
            Try
                If Not Success Then
                    Return ErrorMessage
                End If
                ' The count is reset before the empty checks, so a null or empty Items list leaves
                ' ItemsCount at 0 and returns an empty string.
                intCount = 0
                If Me.Items Is Nothing Then Return ""
                If Me.Items.Count = 0 Then Return ""

                Dim m As clsServerMessageStoreConversationItem
                Dim ocon As Chilkat.JsonObject = Nothing
                Dim arrcon As Chilkat.JsonArray = Nothing

                Dim sbData As New Text.StringBuilder

                ' Only JSON, CSV and HTML get a header here. Markdown starts directly with its
                ' first message block. Any other type gets no header, and AppendMessage returns
                ' nothing for it.
                Select Case ReturnAs
                    Case Enums.enumConversationDataReturnType.Json
                        ocon = New Chilkat.JsonObject()
                        ocon.AddArrayAt(-1, "Conversation")
                        arrcon = ocon.ArrayOf("Conversation")

                    Case Enums.enumConversationDataReturnType.csv
                        sbData.AppendLine("Id,FromName,ToName,Dated,Message,Attachments,Url")

                    Case Enums.enumConversationDataReturnType.HTML
                        sbData.AppendLine("<div style=""display:flex;flex-direction:column;"">")

                End Select

                Dim lastfrom As String = ConversationFromEmail
                Dim lastfromname As String = ConversationFromName
                Dim lastto As String = ConversationToName
                Dim lasttomail As String = ConversationToEmail

                If IsWebChat And lastto.Length = 0 Then
                    If BotName.Contains("<") Then
                        lastto = JustFriendlyNameFromEmailAddress(BotName)
                    Else
                        lastto = BotName
                    End If

                End If
                For Each m In Items

                    Dim torec As String = m.ToName
                    ' In web chat, messages with no recipient name are shown as addressed to
                    ' BotName.
                    If torec.Length = 0 And IsWebChat Then
                        torec = BotName
                    End If
                    Dim fromrec As String = m.FromName

                    ' A message counts as a reply when its recipient email differs from the
                    ' conversation's To email. For example, if ToAddress parses to ann@x, an item
                    ' sent to bob@x is a reply and HTML aligns it to the right.
                    Dim isreply As Boolean = If(lasttomail <> m.ToEmail, True, False)
                    If ReturnAs = Enums.enumConversationDataReturnType.Json Then
                        AppendJson(arrcon, fromrec, torec, m)
                        ' An automation result is emitted as a separate message from BotName back
                        ' to the sender. It comes immediately after the message that produced it,
                        ' and in HTML it is always drawn as a reply.
                        If IsWebChat AndAlso Not String.IsNullOrEmpty(m.AutomationReturnValue) Then
                            AppendJson(arrcon, BotName, fromrec, m, m.AutomationReturnValue)
                        End If

                    Else
                        sbData.Append(AppendMessage(ReturnAs, fromrec, torec, m, isreply))
                        If IsWebChat AndAlso Not String.IsNullOrEmpty(m.AutomationReturnValue) Then
                            sbData.Append(AppendMessage(ReturnAs, BotName, fromrec, m, True, m.AutomationReturnValue))
                        End If

                    End If

                Next

                ' JSON is emitted pretty-printed, and only if at least one object survived
                ' AppendJson's filters; otherwise the result is empty. CSV needs no footer, so its
                ' case is empty. HTML closes the outer flex container.
                Select Case ReturnAs
                    Case Enums.enumConversationDataReturnType.Json
                        If arrcon.Size > 0 Then
                            ocon.EmitCompact = False
                            Return ocon.Emit
                        End If
                        Return ""
                    Case Enums.enumConversationDataReturnType.csv
                    Case Enums.enumConversationDataReturnType.HTML
                        sbData.AppendLine("</div>")
                End Select


                Return sbData.ToString()
            Catch
                Return ""
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Adds one message object to the conversation array. Body, when supplied, replaces Item.Body;
    ''' this is how automation results are injected. Any exception silently drops the message
    ''' without counting it.
    ''' </summary>
    Private Sub AppendJson(ByVal A As Chilkat.JsonArray, FromName As String, ToName As String, Item As clsServerMessageStoreConversationItem, Optional Body As String = Nothing)
        Try
            Dim ogeneric As New Chilkat.JsonObject()

            ' A null Body falls back to Item.Body. If both are null, Trim throws and the message
            ' is skipped by the Catch.
            Dim strBody As String = If(Body, Item.Body).Trim()
            If strBody = "[webchatstart]" Then Return
            ' Skips the web chat start marker, and also any body that itself holds a serialized
            ' conversation, so an earlier transcript is not nested inside this one.
            If strBody.Contains("""Conversation"": [") Then Return
            ' Markdown bodies are converted to HTML before storage, so JSON consumers receive
            ' ready-to-display markup.
            If ContainsMarkDown(strBody) Then
                Dim conv As New clsMarkDownToHTML
                strBody = conv.HTMLFromMarkDown(strBody, False, False, False)
            End If
            ogeneric.AddStringAt(-1, "Id", Item._id)
            ogeneric.AddStringAt(-1, "FromName", FromName)
            ogeneric.AddStringAt(-1, "ToName", ToName)
            ogeneric.AddStringAt(-1, "Dated", DateAndTimeStringJsonFormat(Item.MessageDate))
            ogeneric.AddStringAt(-1, "Message", strBody)
            ogeneric.AddStringAt(-1, "Attachments", Item.AttachmentNames)
            ogeneric.AddStringAt(-1, "Url", Item.ViewUrl)
            A.AddObjectCopyAt(-1, ogeneric)
            ' The count rises only after the object has been added, so filtered or failed messages
            ' are excluded from ItemsCount.
            intCount += 1
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Returns one formatted fragment per message for Markdown, CSV or HTML, applying the same body
    ''' filters as AppendJson. Any exception yields an empty fragment.
    ''' </summary>
    Private Function AppendMessage(ReturnAs As Enums.enumConversationDataReturnType, FromName As String, ToName As String, Item As clsServerMessageStoreConversationItem, Optional IsReply As Boolean = False, Optional Body As String = Nothing) As String
        Try
            Dim strBody As String = If(Body, Item.Body).Trim()
            If strBody = "[webchatstart]" Then Return ""
            If strBody.Contains("""Conversation"": [") Then Return ""
            ' The count rises once the filters pass, before the format is chosen.
            intCount += 1

            Select Case ReturnAs

                Case Enums.enumConversationDataReturnType.MarkDown
                    Dim sbMD As New Text.StringBuilder
                    ' Each Markdown block lists sender, recipient and date, with labels padded to
                    ' line up. The block ends with a horizontal rule that separates it from the
                    ' next message.
                    sbMD.AppendLine(String.Format("From:        **{0}**", FromName))
                    sbMD.AppendLine(String.Format("To:          **{0}**", ToName))
                    ' The "g" format gives the current culture's short date and time.
                    sbMD.AppendLine(String.Format("Dated:       **{0:g}**", Item.MessageDate))
                    If Not String.IsNullOrEmpty(Item.AttachmentNames) Then
                        sbMD.AppendLine(String.Format("Attachments: **{0}**", Item.AttachmentNames))
                    End If
                    If IncludeLink Then
                        sbMD.AppendLine(String.Format("Detail:     [View](#{0})", Item.ViewUrl))
                    End If
                    sbMD.AppendLine()
                    sbMD.AppendLine(strBody)
                    sbMD.AppendLine()
                    sbMD.AppendLine("---")
                    Return sbMD.ToString()

                Case Enums.enumConversationDataReturnType.Csv
                    ' Each message becomes a one-row Csv object saved to a string, and the library
                    ' handles the cell formatting. Column names are off, so the header written
                    ' once by ConversationData is not repeated.
                    Dim csvline As New Chilkat.Csv()
                    csvline.HasColumnNames = False
                    csvline.SetCell(0, 0, Item._id)
                    csvline.SetCell(0, 1, FromName)
                    csvline.SetCell(0, 2, ToName)
                    ' CSV dates use the SQL format helper, while JSON uses the JSON date helper.
                    csvline.SetCell(0, 3, DateAndTimeStringSQLFormat(Item.MessageDate))
                    csvline.SetCell(0, 4, strBody)
                    csvline.SetCell(0, 5, Item.AttachmentNames)
                    csvline.SetCell(0, 6, Item.ViewUrl)
                    Return csvline.SaveToString()

                Case Enums.enumConversationDataReturnType.HTML
                    Dim sbhtml As New Text.StringBuilder
                    Dim sbHyperlink As String = ""
                    If IncludeLink Then
                        ' The URL is HTML-encoded before going into the href attribute.
                        sbHyperlink = String.Format("&nbsp;<a href=""{0}"" target=""_blank"">View</a>", HTMLEncode(Item.ViewUrl))
                    End If
                    ' Replies are pushed to the right with flex-end; other messages sit on the
                    ' left with flex-start.
                    sbhtml.AppendLine(String.Format("  <div style=""display:flex;justify-content:flex-{0};margin-bottom:5px;"">", IIf(IsReply, "end", "start")))
                    sbhtml.AppendLine("    <div style=""border:1px solid #dee2e6;border-radius:6px;max-width:70%;padding:5px;"">")
                    sbhtml.AppendLine(String.Format("      <p style=""margin-top:0;margin-bottom:3px;font-size:11px;color:#595c5f;"">{0} @ {1}{2}</p>", HTMLEncode(FromName), HTMLEncode(Item.MessageDate.ToString("g")), sbHyperlink))
                    ' HTML bodies are inserted raw, Markdown is converted, and plain text is
                    ' encoded. Testing HTML first keeps markup that also matches Markdown patterns
                    ' from being converted again.
                    If IsHtml(strBody) Then
                        sbhtml.AppendLine(strBody)
                    ElseIf ContainsMarkDown(strBody) Then
                        Dim conv As New clsMarkDownToHTML

                        sbhtml.AppendLine(conv.HTMLFromMarkDown(strBody, False, False, False))
                    Else
                        sbhtml.AppendLine(HTMLEncode(strBody))
                    End If
                    sbhtml.AppendLine("    </div>")
                    sbhtml.AppendLine("  </div>")
                    Return sbhtml.ToString()

                Case Else
                    Return ""
            End Select

        Catch
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Serializes with the shared global settings. Members marked JsonIgnore, such as the derived
    ''' conversation fields, the count and the rendered data, are left out.
    ''' </summary>
    Public Function ToStringAsciiEncoded() As String
        Return JsonConvert.SerializeObject(Me, TGlobals.JsonSettingsCompresssedEncoded)
    End Function

End Class

''' <summary>
''' One row of a message search result. The sender and recipient names shown depend on the text
''' being searched for.
''' </summary>
Public Class clsServerMessageStoreSearchItem
    Public Property _id As String
    Public Property Subject As String
    Public Property SentFrom As String

    ''' <summary>
    ''' Parses an address list and returns a single display label. With no parsed recipients it
    ''' returns the raw text; with one it returns that recipient; with several it returns the one
    ''' matching SearchText, or the first if none match. For example, three recipients whose match
    ''' is "Bob Smith" give "Bob Smith (+2)".
    ''' </summary>
    Private Function GetSearchedRecipient(EmailAddresses As String, SearchText As String) As String
        Try
            If String.IsNullOrEmpty(EmailAddresses) Then Return ""
            Dim mrec As New clsMessageRecipients("")
            Dim mr As clsMessageRecipient = Nothing
            mrec.Data = EmailAddresses
            Dim I As Integer = mrec.Count
            Select Case I
                Case 0
                    Return EmailAddresses
                Case 1
                    mr = mrec.Items(0)
                    I -= 1
                Case Else
                    mr = mrec.Search(SearchText)
                    If mr Is Nothing Then

                        mr = mrec.Items(0)
                    End If
                    I -= 1
            End Select

            ' The display name is preferred, and the email is used only when the name is empty.
            If mr.Name.Length > 0 Then
                Return String.Format("{0}{1}", mr.Name, IIf(I > 0, String.Format(" (+{0})", I), ""))
            Else
                Return String.Format("{0}{1}", mr.Email, IIf(I > 0, String.Format(" (+{0})", I), ""))
            End If
        Catch
            Return EmailAddresses
        End Try
    End Function

    <JsonIgnore>
    Default Public ReadOnly Property FromName(SearchText As String) As String
        Get
            Try
                Return GetSearchedRecipient(SentFrom, SearchText)
            Catch
                Return SentFrom
            End Try
        End Get
    End Property

    Public ReadOnly Property ToName(SearchText As String) As String
        Get
            Try
                Return GetSearchedRecipient(SentTo, SearchText)
            Catch
                Return SentTo
            End Try
        End Get
    End Property

    Public Property SentTo As String
    Public Property Importance As String
    Public Property MessageDate As Date
    Public Property MessageSize As Integer
    Public Property AutomationReturnValue As String

    <JsonIgnore>
    Public ReadOnly Property ImportanceCharacter As String
        Get
            ' Maps the stored importance code to an HTML entity icon. Only "H" and "L" produce
            ' one; normal, empty and unknown codes produce nothing.
            Select Case Importance
                Case "", "N"
                    Return ""
                Case "H"
                    Return "&#x2757;"
                Case "L"
                    Return "&#x2193;"
                Case Else
                    Return ""
            End Select
        End Get
    End Property
    Public Property Attachments As Boolean
    Public Property AttachmentNames As String
    Public Property Digest As String

    ''' <summary>
    ''' The key is built once on first read and then cached, so later changes to the source
    ''' properties do not alter it. SentFrom, SentTo and Subject must be non-null at that point.
    ''' </summary>
    Private strDistinctKey As String = ""
    <JsonIgnore>
    Public ReadOnly Property DistinctKey As String
        Get
            If strDistinctKey.Length = 0 Then
                ' Lowercased parts are joined without separators, so copies that differ only in
                ' letter case compare equal. For example, "A@x", "b@y", "Hi" and 120 give
                ' "a@xb@yhi120".
                strDistinctKey = String.Format("{0}{1}{2}{3}", SentFrom.ToLower, SentTo.ToLower, Subject.ToLower, MessageSize)
            End If
            Return strDistinctKey
        End Get
    End Property


End Class
