' Holds one stored message record: serialisable fields plus raw MIME text, which SetFromMime
' parses into the Chilkat.Email in Eml the first time any body, header or attachment member needs
' it. Derived bodies are cached in private strings, so later reads reuse the first result.
' BodyHtml can also fill the plain-text cache when a message has only HTML. The rendering members
' build browser pages: a header card whose iframe and attachment buttons point at URLs keyed by
' HashedIdForUrl, and body HTML whose cid: references are rewritten to those URLs or to files
' saved in a temp folder. Most failures are caught and turned into empty results, some also
' recording text in LastError, and members marked JsonIgnore are left out of the JSON that
' ToString writes.
Imports System.Text

Public Class clsDBMessageStoreMessage

    Public Property _id As String
    Public Property SolutionId As String
    Public Property MessageSourceId As String
    Public Property IncomingUid As String

    Public Property Subject As String

    Public Property SentFrom As String
    Public Property SentTo As String

    Public Property Importance As String
    Public Property MessageDate As Date

    ''' <summary>
    ''' Setting the number also looks up the matching flag settings object, so FlagDescription and
    ''' FlagColor stay in step with it; zero or a negative number clears the lookup. JSON
    ''' deserialisation goes through this setter too, so loaded records get their flag object
    ''' restored.
    ''' </summary>
    Public Property MessageFlags As Integer
        Set(value As Integer)
            intFlag = value
            If intFlag > 0 Then
                objFlag = TGlobals.LocalSettings.MessageFlag(intFlag)
            Else
                objFlag = Nothing
            End If
        End Set
        Get
            Return intFlag
        End Get
    End Property

    Public Property MessageSize As Integer

    Public Property AutomationId As String
    Public Property AutomationPending As Boolean
    Public Property AutomationSuccess As Boolean
    Public Property AutomationError As Boolean
    Public Property AutomationErrorValue As String
    Public Property AutomationReturnValue As String
    Public Property AutomationDate As Date
    Public Property AutomationLog As List(Of clsMessageLogLine)

    Public Property Attachments As Boolean
    Public Property AttachmentNames As String
    Public Property Mime As String
    Public Property Body As String

    ''' <summary>
    ''' Lazily filled caches: the three body strings are built once from Eml and reused, and strTAId
    ''' holds the URL id after its first computation. An empty value means "not yet computed", so an
    ''' empty result is recomputed on each read.
    ''' </summary>
    Dim strAutomationName As String = ""
    Dim strMessageSourceName As String = ""
    Dim strPlainTextBody As String = ""
    Dim strHtmlBody As String = ""
    Dim strHtmlBodyEmbedded As String = ""
    Dim strLastError As String = ""
    Dim strTAId As String = ""

    ''' <summary>
    ''' intFlag and objFlag are written only by the MessageFlags setter, which keeps the two
    ''' consistent.
    ''' </summary>
    Dim intFlag As Integer
    Dim objFlag As clsSettingsMessageStoreFlag

    ''' <summary>
    ''' Parsed form of Mime, created by SetFromMime and kept for the object's lifetime; it is not
    ''' re-parsed if Mime changes afterwards.
    ''' </summary>
    <Newtonsoft.Json.JsonIgnore>
    Public Eml As Chilkat.Email

    <Newtonsoft.Json.JsonIgnore>
    Public Property Keywords As String

    ''' <summary>
    ''' Returns an empty string when no flag is set, whereas FlagColor returns Nothing in that case.
    ''' </summary>
    <Newtonsoft.Json.JsonIgnore>
    Public ReadOnly Property FlagDescription As String
        Get
            If objFlag IsNot Nothing Then
                Return objFlag.Description
            Else
                Return ""
            End If
        End Get
    End Property

    <Newtonsoft.Json.JsonIgnore>
    Public ReadOnly Property FlagColor As String
        Get
            If objFlag IsNot Nothing Then
                Return objFlag.ColorHex
            Else
                Return Nothing
            End If
        End Get
    End Property


    <Newtonsoft.Json.JsonIgnore>
    Public ReadOnly Property EmailsForKeywords As String
        Get
            Try
                Dim strTemp As String = ""
                If Not String.IsNullOrEmpty(SentFrom) Then
                    strTemp = SentFrom
                End If
                If Not String.IsNullOrEmpty(SentTo) Then
                    If strTemp.Length > 0 Then
                        strTemp = strTemp & "," & SentTo
                    Else
                        strTemp = SentTo
                    End If
                End If

                If strTemp.Length = 0 Then Return ""

                strTemp = strTemp.Replace("<", "")
                strTemp = strTemp.Replace(">", "")
                strTemp = strTemp.Replace("(", "")
                strTemp = strTemp.Replace(")", "")
                strTemp = strTemp.Replace("""", "")
                strTemp = strTemp.Replace("'", "")
                ' Display names and addresses become separate tokens because every space is turned
                ' into a comma, so runs of spaces produce empty tokens between commas.
                strTemp = strTemp.Replace(" ", ",")

                Return strTemp.ToLower


            Catch
                Return ""
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Unlike BodyPlainText, this overwrites the shared plain-text cache each time it runs, using
    ''' Chilkat's plain-text extraction from the EML. When there is no MIME, the cache is cleared
    ''' and only the subject plus a space is returned.
    ''' </summary>
    <Newtonsoft.Json.JsonIgnore>
    Public ReadOnly Property BodyForKeywords As String
        Get
            Try
                If SetFromMime() Then
                    strPlainTextBody = Eml.PlainTextBodyFromEML
                Else
                    strPlainTextBody = ""
                End If
                Return String.Format("{0} {1}", Subject, strPlainTextBody)
            Catch
                Return ""
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Fixes Body to the HTML body, or to the plain text converted to HTML, and then drops Mime.
    ''' The body getters must run before Mime is cleared. After this call SetFromMime returns False,
    ''' so only the already cached strings remain usable.
    ''' </summary>
    Public Sub CreateBodyForPreview()
        Try
            If BodyHtml.Length > 0 Then
                Body = BodyHtml
            Else
                Body = BodyPlainText.PlainTextToHTMLComplete
            End If
            Mime = ""
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Reads the plain-text part once, removes repeated blank lines and trims it. If the message
    ''' has no plain-text part but BodyHtml has already run, this returns the text that BodyHtml
    ''' derived from the HTML.
    ''' </summary>
    <Newtonsoft.Json.JsonIgnore>
    Public ReadOnly Property BodyPlainText As String
        Get
            Try
                If strPlainTextBody.Length = 0 AndAlso SetFromMime() Then
                    If Eml.HasPlainTextBody Then
                        strPlainTextBody = Eml.GetPlainTextBody.RemoveRepeatedBlankLines.Trim()
                    End If
                End If
                Return strPlainTextBody
            Catch
                MessageError("BodyPlainText")
                Return ""
            End Try
        End Get

    End Property

    ''' <summary>
    ''' Wraps the plain-text body in a minimal HTML page with a monospace font. A Margin of 12, for
    ''' example, adds "padding:12px;" to the body style; 0 or less adds no padding.
    ''' </summary>
    <Newtonsoft.Json.JsonIgnore>
    Public ReadOnly Property BodyPlainTextAsHtml(Optional Margin As Integer = 0) As String
        Get
            Try
                Dim strStyle As String = ""
                If Margin > 0 Then
                    strStyle = String.Format("padding:{0}px;", Margin)
                End If
                Dim s As New System.Text.StringBuilder
                s.AppendLine("<html>")
                s.AppendLine("<head>")
                ' A null Subject throws here, and the catch then returns an empty page string.
                s.AppendLine(String.Format("  <title>{0}</title>", Subject.HTMLEncode))

                s.AppendLine("</head>")
                s.AppendLine(String.Format("<body style=""font-family:Consolas,'Courier New',Courier,monospace;font-size:10pt;{0}"">", strStyle))
                s.AppendLine(BodyPlainText.PlainTextToHTML(False))
                s.AppendLine("</body>")
                s.AppendLine("</html>")
                Return s.ToString
            Catch
                Return ""
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Prefers the MIME HTML part. If there is none, it uses the main body when that body looks
    ''' like HTML and not JSON. In both cases, when the message has no plain-text part and none is
    ''' cached yet, it also fills the plain-text cache from the HTML, so BodyPlainText then returns
    ''' that text.
    ''' </summary>
    <Newtonsoft.Json.JsonIgnore>
    Public ReadOnly Property BodyHtml As String
        Get
            Try
                If strHtmlBody.Length = 0 AndAlso SetFromMime() Then
                    If Eml.HasHtmlBody Then
                        strHtmlBody = Eml.GetHtmlBody
                        If Not Eml.HasPlainTextBody And strPlainTextBody.Length = 0 Then
                            strPlainTextBody = strHtmlBody.HTMLToPlainText(True, 300, "")
                        End If
                    Else
                        If Not Eml.Body.IsJson AndAlso Eml.Body.IsHtml Then
                            strHtmlBody = Eml.Body
                            If Not Eml.HasPlainTextBody And strPlainTextBody.Length = 0 Then
                                strPlainTextBody = strHtmlBody.HTMLToPlainText(True, 300, "")
                            End If
                        End If
                    End If
                End If

                Return strHtmlBody
            Catch
                Return ""
            End Try

        End Get

    End Property

    ''' <summary>
    ''' Builds a standalone Bootstrap page for viewing one message. The header card lists From, To,
    ''' CC, Date, Importance, processed-by and attachments. The body itself is not inlined: an
    ''' iframe loads it from viewmessagebody using HashedIdForUrl, so the server must answer that
    ''' route with the same id.
    ''' </summary>
    <Newtonsoft.Json.JsonIgnore>
    Public ReadOnly Property MessageViewRenderedHTML(AutomationName As String) As String
        Get
            Dim sbHtml As New System.Text.StringBuilder
            Dim strSubject As String
            If Subject.Length > 0 Then
                ' Long subjects are trimmed and cut with ellipses to 100 for the title tag, while
                ' the card heading below shows the full encoded subject.
                strSubject = Subject.TrimBlanks.TruncateLinesWithElipses(100).HTMLEncode
            Else
                strSubject = "Message"
            End If
            sbHtml.AppendLine("<!doctype html>")
            sbHtml.AppendLine("<html lang=""en"">")
            sbHtml.AppendLine("  <head>")
            sbHtml.AppendLine("    <meta charset=""utf-8"">")
            sbHtml.AppendLine("    <meta name=""viewport"" content=""width=device-width,initial-scale=1,shrink-to-fit=no"">")
            sbHtml.AppendLine("     <link href=""https://cdn.jsdelivr.net/npm/bootstrap@5.3.3/dist/css/bootstrap.min.css"" rel=""stylesheet"" integrity=""sha384-QWTKZyjpPEjISv5WaRU9OFeRpok6YctnYmDr5pNlyT2bRjXh0JMhjY6hW+ALEwIH"" crossorigin=""anonymous"">")
            sbHtml.AppendLine("    <meta name=""robots"" content=""noindex"">")
            sbHtml.AppendLine(String.Format("    <title>{0}</title>", strSubject))
            sbHtml.AppendLine("    <style>html, body {height: 97%;}</style>")
            sbHtml.AppendLine("  </head>")
            sbHtml.AppendLine("  <body>")
            sbHtml.AppendLine("    <div class=""container-fluid mt-3 h-100"">")
            sbHtml.AppendLine("      <div class=""card h-100"">")
            sbHtml.AppendLine("        <div class=""card-header"">")
            If Subject.Length > 0 Then sbHtml.AppendLine(String.Format("          <h5 class=""card-title pt-2 ps-2 text-wrap"">{0}</h5>", Subject.HTMLEncode))
            sbHtml.AppendLine("          <div id=""taHeadersContainer"" class=""table-responsive ps-1"">")
            sbHtml.AppendLine("            <table id=""taHeaders"" class=""table table-sm table-borderless table-light small"">")
            sbHtml.Append(RenderAppendHeader("From", SentFrom, True))
            sbHtml.Append(RenderAppendHeader("To", SentTo, True))
            ' Reading CC runs SetFromMime, which parses Eml before RenderAttachments runs below.
            ' RenderAttachments does not parse Eml itself, so moving this line after it could hide
            ' the attachment row.
            sbHtml.Append(RenderAppendHeader("CC", CC, True))
            ' The "R" format gives the RFC 1123 form, for example "Mon, 01 Jan 2024 10:00:00 GMT",
            ' without any conversion to UTC first.
            sbHtml.Append(RenderAppendHeader("Date", MessageDate.ToString("R")))
            ' Only the codes H and L add a row; N, an empty string and any other code add nothing,
            ' because there is no Case Else.
            Select Case Importance
                Case "N", ""
                    'none - do nothing
                Case "H"
                    sbHtml.Append(RenderAppendHeader("Importance", "High"))
                Case "L"
                    sbHtml.Append(RenderAppendHeader("Importance", "Low"))
            End Select
            sbHtml.Append(RenderAppendHeader("Processed By", AutomationName))
            sbHtml.Append(RenderAttachments)
            sbHtml.AppendLine("            </table>")
            sbHtml.AppendLine("          </div>") 'end table-responsive
            sbHtml.AppendLine("        </div>") 'end card-header
            sbHtml.AppendLine("        <div class=""card-body pt-0 ps-1 pe-0 pb-0"">")
            sbHtml.AppendLine(String.Format("          <iframe id=""iframe"" frameborder=""0"" style=""border:0;overflow:auto;width:100%;height:100%;padding:0;"" marginwidth=""0"" marginheight=""0"" scrolling=""auto"" src=""viewmessagebody?id={0}""></iframe>", HashedIdForUrl))
            sbHtml.AppendLine("        </div>") 'end card-body
            sbHtml.AppendLine("        <div class=""card-footer text-center pt-2""><a class=""small text-body text-opacity-50 text-decoration-none fw-semibold"" style=""font-size:9pt;"" href=""https://www.workflowserver.example?source=webform"" target=""_blank"" rel=""nofollow"">Processed By ThinkAutomation</a></div>")
            sbHtml.AppendLine("      </div>") 'end card
            sbHtml.AppendLine("    </div>") 'end container
            sbHtml.AppendLine("    <script src=""https://cdn.jsdelivr.net/npm/bootstrap@5.2.3/dist/js/bootstrap.bundle.min.js"" integrity=""sha384-kenU1KFdBIe4zVF0s0G1M5b4hcpxyD9F7jL+jjXkk+Q2h455rYXK/7HAuoJl+0I4"" crossorigin=""anonymous""></script>")
            sbHtml.AppendLine("  </body>")
            sbHtml.AppendLine("</html>")
            Return sbHtml.ToString
        End Get
    End Property

    ''' <summary>
    ''' Returns one table row, or an empty string when the value is empty, so missing headers simply
    ''' produce no row. With IsEmail set, the value is parsed as an address list, and each recipient
    ''' becomes a mailto link showing its full address.
    ''' </summary>
    Private Function RenderAppendHeader(Name As String, Value As String, Optional IsEmail As Boolean = False) As String
        If Value.Length > 0 Then
            Dim sbHtml As New System.Text.StringBuilder
            sbHtml.AppendLine("              <tr>")
            sbHtml.AppendLine("                <td class=""fw-bolder lh-sm"" style=""width:100px"">" & Name.HTMLEncode & ":</td>")
            sbHtml.AppendLine("                <td class=""lh-sm"">")
            If IsEmail = False Then
                sbHtml.AppendLine(String.Format("                 {0}", Value.HTMLEncode))
            Else
                'format email
                Dim objEmails As New clsMessageRecipients("")
                Dim sbEmails As New StringBuilder
                objEmails.Data = Value
                For Each objEmail In objEmails.Items
                    If sbEmails.Length > 0 Then sbEmails.Append(", ")
                    ' The address in the href goes through WebUtility.HtmlEncode, and the display
                    ' text through the HTMLEncode extension.
                    sbEmails.Append(String.Format("<a href=""mailto:{0}"" class=""text-decoration-none"">{1}</a>", System.Net.WebUtility.HtmlEncode(objEmail.Email), objEmail.FullAddress.HTMLEncode))
                Next
                sbHtml.AppendLine(String.Format("                 {0}", sbEmails.ToString))
            End If
            sbHtml.AppendLine("                </td>")
            sbHtml.AppendLine("              </tr>")
            Return sbHtml.ToString
        Else
            Return ""
        End If
    End Function

    ''' <summary>
    ''' Emits one button per attachment only when the Attachments flag is set and Eml is already
    ''' parsed. Each button's link uses the zero-based index, so "_a0" is the first attachment,
    ''' matching the cache keys written by BodyHtmlForWebPreview.
    ''' </summary>
    Private Function RenderAttachments() As String
        If Me.Attachments AndAlso Eml IsNot Nothing Then
            Dim sbHtml As New System.Text.StringBuilder
            sbHtml.AppendLine("              <tr>")
            sbHtml.AppendLine("                <td colspan=""2"">")
            sbHtml.AppendLine("                  <div class=""pt-2"">")
            sbHtml.AppendLine("                    <div class=""btn-group btn-group-sm"" role=""group"" aria-label=""attachments"">")
            For zz As Integer = 0 To Eml.NumAttachments - 1
                sbHtml.AppendLine(String.Format("                      <a class=""btn btn-outline-primary"" href=""viewmessagecontent?id={0}_a{1}"" target=""_blank"">{2}</a>", HashedIdForUrl, zz, Eml.GetAttachmentFilename(zz).HTMLEncode))
            Next
            sbHtml.AppendLine("                    </div>")
            sbHtml.AppendLine("                  </div>")
            sbHtml.AppendLine("                </td>")
            sbHtml.AppendLine("              </tr>")
            Return sbHtml.ToString
        Else
            Return ""
        End If
    End Function

    ''' <summary>
    ''' Returns body HTML ready for a browser and, as a side effect, stores each referenced part in
    ''' ThisCache so the viewmessagecontent route can serve it. It falls back to the plain-text page
    ''' when there is no HTML body, and returns the untransformed BodyHtml if anything throws.
    ''' </summary>
    <Newtonsoft.Json.JsonIgnore>
    Public ReadOnly Property BodyHtmlForWebPreview(ThisCache As Chilkat.Cache) As String
        Get
            'transform any inline images in HTML and save to cache for web access
            Try
                Dim strHtml As String = Me.BodyHtml
                If strHtml.Length = 0 Then
                    strHtml = Me.BodyPlainTextAsHtml
                End If
                'add in padding to html
                If strHtml.ContainsCaseInsensitive("<html>") Then
                    ' Three cases add the 20px padding: a bare html tag is replaced outright; an
                    ' html tag with attributes gets a style attribute appended unless the tag
                    ' already mentions padding; HTML with no html tag is wrapped in one.
                    strHtml = strHtml.ReplaceCaseInsensitive("<html>", "<html style=""padding:20px;"">")
                Else
                    Dim intS As Integer = strHtml.IndexOf("<html ", StringComparison.OrdinalIgnoreCase)
                    If intS <> -1 Then
                        ' Example: for the tag html lang="en", intS points at its start and intE
                        ' at its closing bracket. strOld is the whole tag, and strNew drops the
                        ' bracket and appends the style before closing it again.
                        Dim intE As Integer = strHtml.IndexOf(">", intS + 1)
                        If intE <> -1 Then
                            Dim strOld As String = strHtml.Substring(intS, intE - (intS) + 1)
                            If strOld.ContainsCaseInsensitive("padding") = False Then
                                'add padding style
                                Dim strNew As String = strOld.Substring(0, strOld.Length - 1) & " style=""padding:20px;"">"
                                strHtml = strHtml.Replace(strOld, strNew)
                            End If
                        End If
                    Else
                        strHtml = String.Format("<html style=""padding:20px;"">{0}{1}{2}</html>", vbCrLf, strHtml, vbCrLf)
                    End If
                End If

                Dim strId As String
                Dim strCacheValue As String
                Dim strCID As String
                Dim strLink As String
                ' Eml is not parsed here; BodyHtml above has already called SetFromMime. With no
                ' MIME, Eml is Nothing, this throws, and the catch returns BodyHtml.
                For zz As Integer = 0 To Eml.NumAttachments - 1
                    ' The cache key uses the lower-cased id while the link keeps the original
                    ' case, so the serving route must lower-case the id before looking it up.
                    strId = String.Format("id={0}_a{1}", HashedIdForUrl.ToLower, zz)
                    strCacheValue = String.Format("<FileName>{0}</FileName><ContentType>{1}</ContentType>", Eml.GetAttachmentFilename(zz), Eml.GetAttachmentContentType(zz))
                    strCID = Eml.GetAttachmentContentID(zz)
                    strLink = String.Format("viewmessagecontent?id={0}_a{1}", HashedIdForUrl, zz)
                    If Not String.IsNullOrEmpty(strCID) Then
                        'replace cid
                        strCID = strCID.TrimStartIfEqualTo("<").TrimEndIfEqualTo(">")
                        If strHtml.ContainsCaseInsensitive(String.Format("cid:{0}", strCID)) Then
                            strHtml = strHtml.ReplaceCaseInsensitive(String.Format("cid:{0}", strCID), strLink)
                        End If
                    End If
                    ' Each attachment is cached whether or not the HTML references it, because the
                    ' header buttons link to every attachment. Entries expire three hours after
                    ' now in UTC and are not rewritten while still cached.
                    If ThisCache.IsCached(strId) = False Then
                        ThisCache.SaveToCache(strId, Now.ToUniversalTime.AddHours(3), strCacheValue, Eml.GetAttachmentData(zz))
                    End If
                Next

                ' Related (inline) items use the "_r" suffix and are cached only when the HTML
                ' actually references their Content-ID; items without a Content-ID are skipped.
                For zz As Integer = 0 To Eml.NumRelatedItems - 1
                    strCID = Eml.GetRelatedContentID(zz)
                    If Not String.IsNullOrEmpty(strCID) Then
                        strId = String.Format("id={0}_r{1}", HashedIdForUrl.ToLower, zz)
                        strCacheValue = String.Format("<FileName>{0}</FileName><ContentType>{1}</ContentType>", Eml.GetRelatedFilename(zz), Eml.GetRelatedContentType(zz))
                        strCID = strCID.TrimStartIfEqualTo("<").TrimEndIfEqualTo(">")
                        strLink = String.Format("viewmessagecontent?id={0}_r{1}", HashedIdForUrl, zz)
                        If strHtml.ContainsCaseInsensitive(String.Format("cid:{0}", strCID)) Then
                            'replace cid
                            If ThisCache.IsCached(strId) = False Then
                                ThisCache.SaveToCache(strId, Now.ToUniversalTime.AddHours(3), strCacheValue, Eml.GetRelatedData(zz))
                            End If
                            strHtml = strHtml.ReplaceCaseInsensitive(String.Format("cid:{0}", strCID), strLink)
                        End If

                    End If
                Next

                Return strHtml
            Catch
                Return Me.BodyHtml
            End Try

        End Get
    End Property

    ''' <summary>
    ''' Returns the short display form of From for list views (see GetSearchedRecipient), and falls
    ''' back to the raw field if that throws.
    ''' </summary>
    <Newtonsoft.Json.JsonIgnore>
    Public ReadOnly Property FromName(SearchText As String) As String
        Get
            Try
                Return GetSearchedRecipient(SentFrom, SearchText)
            Catch
                Return SentFrom
            End Try
        End Get
    End Property

    <Newtonsoft.Json.JsonIgnore>
    Public ReadOnly Property ToName(SearchText As String) As String
        Get
            Try
                Return GetSearchedRecipient(SentTo, SearchText)
            Catch
                Return SentTo
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Picks one recipient to show and counts the rest. With one recipient it shows that one alone.
    ''' With several, it uses the one matched through the collection's default member by SearchText,
    ''' or the first recipient when that gives Nothing. For example, three recipients where the
    ''' match is named "Bob" give "Bob (+2)", and a match with no name shows its address instead.
    ''' </summary>
    Private Function GetSearchedRecipient(EmailAddresses As String, SearchText As String) As String
        Try
            'returns name if found, otherwise email
            If String.IsNullOrEmpty(EmailAddresses) Then
                Return ""
            End If

            Dim objTos As New clsMessageRecipients("")
            objTos.Data = EmailAddresses
            Dim intMore As Integer = objTos.Count 'depending on the count, find the best fit in the SearchText
            Dim objTo As clsMessageRecipient = Nothing
            Select Case intMore
                Case 0
                    ' When the text parses to no recipients, the raw field is shown unchanged.
                    Return EmailAddresses
                Case 1
                    objTo = objTos.Items(0)
                    intMore = 0
                Case Else
                    objTo = objTos(SearchText)
                    If objTo Is Nothing Then
                        objTo = objTos.Items(0)
                    End If
                    intMore -= 1
            End Select

            If objTo.Name.Length > 0 Then
                Return String.Format("{0}{1}", objTo.Name, IIf(intMore > 0, String.Format(" (+{0})", intMore), ""))
            Else
                Return String.Format("{0}{1}", objTo.Email, IIf(intMore > 0, String.Format(" (+{0})", intMore), ""))
            End If

        Catch
            Return EmailAddresses
        End Try

    End Function

    ''' <summary>
    ''' Computed once from _id through the local settings and then reused by every URL this class
    ''' builds, so the iframe, buttons, links and cache keys all share the same id.
    ''' </summary>
    <Newtonsoft.Json.JsonIgnore>
    Public ReadOnly Property HashedIdForUrl As String
        Get
            If strTAId.Length = 0 Then
                strTAId = TGlobals.LocalSettings.ViewMessageTaId(_id, "")
            End If
            Return strTAId
        End Get
    End Property


    ''' <summary>
    ''' Prepares HTML for a local viewer by saving each part whose Content-ID the HTML references
    ''' into TempPath, and rewriting those cid: references to the bare file names. If anything was
    ''' rewritten, it returns the path of an .htm file written into TempPath, not the HTML itself.
    ''' The result is cached, so a different TempPath on a later call is ignored.
    ''' </summary>
    <Newtonsoft.Json.JsonIgnore>
    Public ReadOnly Property BodyHtmlForPreview(TempPath As String) As String 'Path used to extract any attachments used as inline images in HTML
        Get
            Try
                If strHtmlBodyEmbedded.Length = 0 Then
                    Dim strCID As String
                    Dim bRewrite As Boolean
                    strHtmlBodyEmbedded = Me.BodyHtml
                    ' BodyHtml on the previous line has parsed Eml when MIME exists; otherwise Eml
                    ' is Nothing, this line throws, and the catch returns BodyHtml.
                    Eml.OverwriteExisting = True
                    For zz As Integer = 0 To Eml.NumAttachments - 1
                        strCID = Eml.GetAttachmentContentID(zz)
                        If Not String.IsNullOrEmpty(strCID) Then
                            strCID = strCID.TrimStartIfEqualTo("<").TrimEndIfEqualTo(">")
                            If strHtmlBodyEmbedded.ContainsCaseInsensitive(String.Format("cid:{0}", strCID)) Then
                                Eml.SaveAttachedFile(zz, TempPath)
                                strHtmlBodyEmbedded = strHtmlBodyEmbedded.ReplaceCaseInsensitive(String.Format("cid:{0}", strCID), Eml.GetAttachmentFilename(zz))
                                bRewrite = True
                            End If
                        End If
                    Next
                    For zz As Integer = 0 To Eml.NumRelatedItems - 1
                        strCID = Eml.GetRelatedContentID(zz)
                        If Not String.IsNullOrEmpty(strCID) Then
                            strCID = strCID.TrimStartIfEqualTo("<").TrimEndIfEqualTo(">")
                            If strHtmlBodyEmbedded.ContainsCaseInsensitive(String.Format("cid:{0}", strCID)) Then
                                Eml.SaveRelatedItem(zz, TempPath)
                                strHtmlBodyEmbedded = strHtmlBodyEmbedded.ReplaceCaseInsensitive(String.Format("cid:{0}", strCID), Eml.GetRelatedFilename(zz))
                                bRewrite = True
                            End If
                        End If
                    Next
                    If bRewrite Then
                        'save to file so that Webview2 can reach them
                        Dim strHtmlFile As String = String.Format("{0}{1}.htm", TempPath, PrepareFileName(_id, "_", False, False))
                        WriteTextFile(strHtmlBodyEmbedded, strHtmlFile, False)
                        strHtmlBodyEmbedded = strHtmlFile
                    End If
                End If
                Return strHtmlBodyEmbedded
            Catch
                Return Me.BodyHtml
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Lists every header as name, tab, value, with the character 27 ending each entry. For
    ''' example, a Subject header "Hi" becomes "Subject", a tab, "Hi", then char 27, so a consumer
    ''' splits on char 27 and then on tab.
    ''' </summary>
    <Newtonsoft.Json.JsonIgnore>
    Public ReadOnly Property HeadersGridData As String
        Get
            Try
                If SetFromMime() Then
                    Dim sb As New Text.StringBuilder
                    For zz As Integer = 0 To Eml.NumHeaderFields - 1
                        sb.Append(Eml.GetHeaderFieldName(zz))
                        sb.Append(vbTab)
                        sb.Append(Eml.GetHeaderFieldValue(zz))
                        sb.Append(ChrW(27))

                    Next
                    Return sb.ToString
                Else
                    Return ""
                End If
            Catch
                MessageError("HeadersGridData")
                Return ""
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Returns an empty string when there is no return value; otherwise it passes the value through
    ''' ExtractToEndOfLine.
    ''' </summary>
    <Newtonsoft.Json.JsonIgnore>
    Public ReadOnly Property ReturnValueTrimmed As String
        Get
            If Not String.IsNullOrEmpty(AutomationReturnValue) Then
                Return AutomationReturnValue.ExtractToEndOfLine
            Else
                Return ""
            End If
        End Get
    End Property

    <Newtonsoft.Json.JsonIgnore>
    Public ReadOnly Property CC As String
        Get
            Try
                If SetFromMime() Then
                    Dim strCC As String = ""
                    If Eml.NumCC > 0 Then
                        For zz As Integer = 0 To Eml.NumCC - 1
                            If strCC.Length > 0 Then
                                strCC = strCC & ","
                            End If
                            strCC = strCC & Eml.GetCC(zz)
                        Next
                        Return strCC
                    End If
                End If

                Return ""
            Catch
                Return ""
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Writes the raw MIME text to FileName after deleting any existing file. It returns False and
    ''' records LastError when either step throws.
    ''' </summary>
    Public Function SaveMime(FileName As String) As Boolean
        Try
            If IO.File.Exists(FileName) Then
                IO.File.Delete(FileName)
            End If
            IO.File.WriteAllText(FileName, Me.Mime)
            Return True
        Catch ex As Exception
            MessageError("Save")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Finds the first attachment whose file name matches case-insensitively and returns its size.
    ''' It returns 0 when there is no MIME or no match, and only regular attachments are searched,
    ''' not related items.
    ''' </summary>
    <Newtonsoft.Json.JsonIgnore>
    Public ReadOnly Property AttachmentSize(AttachmentName As String) As Integer
        Get
            Try
                If Me.SetFromMime Then

                    'attachments
                    For zz As Integer = 0 To Eml.NumAttachments - 1
                        If Eml.GetAttachmentFilename(zz).ToLower = AttachmentName.ToLower Then
                            Return Eml.GetAttachmentSize(zz)
                        End If
                    Next

                Else
                    Return 0
                End If
                Return 0
            Catch
                MessageError("AttachmentSize")
                Return 0
            End Try
        End Get

    End Property

    <Newtonsoft.Json.JsonIgnore>
    Public ReadOnly Property AttachmentSizeString(AttachmentName As String) As String
        Get
            Try
                If Me.SetFromMime Then
                    'attachments
                    For zz As Integer = 0 To Eml.NumAttachments - 1
                        If Eml.GetAttachmentFilename(zz).ToLower = AttachmentName.ToLower Then
                            Return Eml.GetAttachmentSize(zz).FormatFileSize()
                        End If
                    Next
                Else
                    Return ""
                End If
                Return ""
            Catch
                MessageError("AttachmentSizeString")
                Return ""
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Saves the attachment at the zero-based Index; an out-of-range index simply never matches and
    ''' returns False. The part is saved into the target directory under its own name. If the
    ''' requested name differs, the saved file is then moved to it; when a file already exists at
    ''' the target, the move throws and the catch returns False.
    ''' </summary>
    Public Function SaveAttachment(Index As Integer, PathAndFileName As String) As Boolean
        Try
            If Me.SetFromMime Then
                'attachments
                For zz As Integer = 0 To Eml.NumAttachments - 1
                    If zz = Index Then
                        Eml.OverwriteExisting = True
                        Dim strPath As String = PathAndFileName.DirectoryFromPath
                        Dim strSaveName As String = PathAndFileName.NameFromPath
                        Dim strAttachment As String = Eml.GetAttachmentFilename(zz)
                        If strSaveName = strAttachment Then
                            'attachment saves with save name
                            Return Eml.SaveAttachedFile(zz, strPath)
                        ElseIf Eml.SaveAttachedFile(zz, strPath) Then
                            'attachment saves with same name - rename after save
                            IO.File.Move(String.Format("{0}{1}", strPath, strAttachment), PathAndFileName)
                            Return True
                        End If
                    End If
                Next
            End If
            Return False
        Catch
            MessageError("SaveAttachment")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Same save-then-rename flow as SaveAttachment, but for related (inline) items. Here any
    ''' existing file at the target name is removed first, so the move can replace it.
    ''' </summary>
    Public Function SaveRelatedItem(Index As Integer, PathAndFileName As String) As Boolean
        'supports HTML inline images
        Try
            If Me.SetFromMime Then
                'attachments
                For zz As Integer = 0 To Eml.NumRelatedItems - 1
                    If zz = Index Then
                        Eml.OverwriteExisting = True
                        Dim strPath As String = PathAndFileName.DirectoryFromPath
                        Dim strSaveName As String = PathAndFileName.NameFromPath
                        Dim strAttachment As String = Eml.GetRelatedFilename(zz)
                        If strSaveName = strAttachment Then
                            'attachment saves with save name
                            Return Eml.SaveRelatedItem(zz, strPath)
                        ElseIf Eml.SaveRelatedItem(zz, strPath) Then
                            'attachment saves with same name - rename after save
                            KillFile(PathAndFileName)
                            IO.File.Move(String.Format("{0}{1}", strPath, strAttachment), PathAndFileName)
                            Return True
                        End If
                    End If
                Next
            End If
            Return False
        Catch
            MessageError("SaveRelatedItem")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Writes the embedded message at the zero-based Index as a complete EML file, overwriting any
    ''' existing file. It returns False for an out-of-range index or when there is no MIME.
    ''' </summary>
    Public Function SaveAttachedMessage(Index As Integer, PathAndFilename As String) As Boolean
        Try
            If Me.SetFromMime Then
                For zz As Integer = 0 To Eml.NumAttachedMessages - 1
                    If zz = Index Then
                        Dim objAM As Chilkat.Email = Eml.GetAttachedMessage(zz)
                        If objAM IsNot Nothing Then
                            objAM.OverwriteExisting = True
                            Return objAM.SaveEml(PathAndFilename)
                        End If
                    End If
                Next
            End If
            Return False
        Catch
            MessageError("SaveAttachedMessage")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Parses Mime into Eml on first use and then keeps reporting success without parsing again. A
    ''' failed parse resets Eml to Nothing, so a later call retries. Empty Mime always returns
    ''' False, even if Eml still holds an earlier parse.
    ''' </summary>
    Private Function SetFromMime() As Boolean
        Try

            If Not String.IsNullOrEmpty(Mime) Then
                If Eml Is Nothing Then
                    Eml = New Chilkat.Email
                    If Eml.SetFromMimeText(Me.Mime) Then
                        Return True
                    End If
                    Eml = Nothing
                    Return False
                Else
                    Return True
                End If
            Else
                Return False
            End If
        Catch
            MessageError("SetFromMime")
            Return False
        End Try
    End Function

    <Newtonsoft.Json.JsonIgnore>
    Public Property AutomationName As String
        Get
            Return strAutomationName
        End Get
        Set(Value As String)
            strAutomationName = Value
        End Set
    End Property
    <Newtonsoft.Json.JsonIgnore>
    Public ReadOnly Property SizeString As String
        Get
            Return MessageSize.FormatFileSize()
        End Get
    End Property
    ''' <summary>
    ''' Checks flags in a fixed order, so a record marked both successful and errored reports
    ''' "Success"; with no flag set it returns an empty string.
    ''' </summary>
    <Newtonsoft.Json.JsonIgnore>
    Public ReadOnly Property Status As String
        Get
            If AutomationSuccess = True Then
                Return "Success"
            ElseIf AutomationError = True Then
                Return "Error"
            ElseIf AutomationPending = True Then
                Return "Pending"
            Else
                Return ""
            End If
        End Get

    End Property
    <Newtonsoft.Json.JsonIgnore>
    Public ReadOnly Property LastError As String
        Get
            Return strLastError
        End Get
    End Property
    <Newtonsoft.Json.JsonIgnore>
    Public Property MessageSourceName As String
        Get
            Return strMessageSourceName
        End Get
        Set(Value As String)
            strMessageSourceName = Value
        End Set
    End Property

    ''' <summary>
    ''' Counts attachments, related items and attached messages together; it returns 0 when there is
    ''' no MIME or when reading the counts throws.
    ''' </summary>
    <Newtonsoft.Json.JsonIgnore>
    Public ReadOnly Property AttachmentsTotalCount As Integer
        Get
            If Me.SetFromMime Then
                Try
                    Return Eml.NumAttachments + Eml.NumRelatedItems + Eml.NumAttachedMessages
                Catch
                    Return 0
                End Try
            End If
            Return 0
        End Get
    End Property

    ''' <summary>
    ''' Looks up a part by trimmed, case-insensitive file name, searching regular attachments before
    ''' related items, and returns it with base64 data. When a matching part's data cannot be
    ''' loaded, the search moves on to later parts. Related items take their size from the loaded
    ''' byte count rather than from a size query.
    ''' </summary>
    Public ReadOnly Property Attachment(Name As String) As clsDBMessageStoreMessageAttachment
        Get
            If SetFromMime() Then
                Try
                    Name = Name.ToLower.Trim
                    'attachments
                    For zz As Integer = 0 To Eml.NumAttachments - 1
                        If Eml.GetAttachmentFilename(zz).ToLower = Name Then
                            Dim objContent As New Chilkat.BinData
                            If objContent.LoadBinary(Eml.GetAttachmentData(zz)) Then
                                Dim objNew As New clsDBMessageStoreMessageAttachment With {
                                    .MessageId = _id,
                                    .FileName = Eml.GetAttachmentFilename(zz),
                                    .ContentType = Eml.GetAttachmentContentType(zz),
                                    .ContentId = Eml.GetAttachmentContentID(zz),
                                    .Size = Eml.GetAttachmentSize(zz),
                                    .Data = objContent.GetEncoded("base64")}
                                Return objNew
                            End If
                        End If
                    Next
                    'links
                    For zz As Integer = 0 To Eml.NumRelatedItems - 1
                        If Eml.GetRelatedFilename(zz).ToLower = Name Then
                            Dim objContent As New Chilkat.BinData
                            If objContent.LoadBinary(Eml.GetRelatedData(zz)) Then
                                Dim objNew As New clsDBMessageStoreMessageAttachment With {
                                    .MessageId = _id,
                                    .FileName = Eml.GetRelatedFilename(zz),
                                    .ContentType = Eml.GetRelatedContentType(zz),
                                    .ContentId = Eml.GetRelatedContentID(zz),
                                    .Size = objContent.NumBytes,
                                    .Data = objContent.GetEncoded("base64")}
                                Return objNew
                            End If
                        End If
                    Next

                    Return Nothing
                Catch
                    Return Nothing
                End Try
            Else
                Return Nothing
            End If
        End Get
    End Property

    ''' <summary>
    ''' Err.Description holds the exception caught by the calling Catch block, so this must be
    ''' called inside that block.
    ''' </summary>
    Private Sub MessageError(FromProc As String)
        strLastError = String.Format("{0} From {1}", Err.Description, FromProc)
    End Sub

    ''' <summary>
    ''' Serialises every member not marked JsonIgnore, so the output includes the stored fields such
    ''' as Mime and Body but none of the derived bodies.
    ''' </summary>
    Public Overrides Function ToString() As String
        Return Newtonsoft.Json.JsonConvert.SerializeObject(Me, Newtonsoft.Json.Formatting.None)
    End Function

End Class
