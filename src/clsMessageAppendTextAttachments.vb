' Loads a MIME message with Chilkat, extracts readable text from its attachments and inline
' related items, and appends that text to the message's plain-text body. The flag properties must
' be set before Mime is assigned, because the Mime setter does all of the work at once. After
' that, Changed reports whether the message was altered and the Mime getter returns the updated
' MIME. Every member works on the shared EML object.
Imports System.Text
Imports Chilkat

Public Class clsMessageAppendTextAttachments
    ''' <summary>
    ''' Replaced with a new object on each Mime assignment and cleared by CleanUp. The Mime getter
    ''' has no error handling and needs this object to be set.
    ''' </summary>
    Private EML As Chilkat.Email
    ''' <summary>
    ''' Once true it stays true for the instance, including across later Mime assignments.
    ''' </summary>
    Private blnChanged As Boolean

    Public Property DropAttachmentsAfter As Boolean
    Public Property PDFFormData As Boolean
    Public Property ForKnowledgeBase As Boolean
    Public Property AppendText As Boolean

    Public Property Mime As String
        Set(ByVal value As String)
            Try
                EML = New Chilkat.Email
                If EML.SetFromMimeText(value) Then
                    ' Messages that fail to parse, or that have no attachments and no related
                    ' items, are left as loaded.
                    If EML.NumAttachments > 0 Or EML.NumRelatedItems > 0 Then
                        AppendAttachmentTextToBody()
                        ' Dropping comes after extraction because extraction reads the attachment
                        ' data.
                        If DropAttachmentsAfter Then
                            EML.DropAttachments()
                            blnChanged = True
                        End If
                    End If
                End If
            Catch
                ' Errors are logged and not rethrown, so the caller sees only an unchanged or
                ' partly changed message.
                TGlobals.SystemError("clsMessageAppendTextAttachments.Mime", "")
            End Try
        End Set
        Get
            Return EML.GetMime
        End Get
    End Property

    ''' <summary>
    ''' Uses the plain-text part when it has non-blank content. Otherwise it converts the HTML part
    ''' to text. If both parts are empty, EML.Body is used as the HTML source. For example, a
    ''' message with only the HTML body `&lt;p&gt;Hi&lt;/p&gt;` yields the text from
    ''' HTMLToPlainText. Any exception gives an empty string.
    ''' </summary>
    Public ReadOnly Property PlainTextBody As String
        Get
            Try
                Dim strPlainText As String = ""
                Dim strHTML As String = ""
                If EML.HasPlainTextBody Then
                    strPlainText = EML.GetPlainTextBody
                End If
                If EML.HasHtmlBody Then
                    strHTML = EML.GetHtmlBody
                End If
                If String.IsNullOrEmpty(strPlainText) Then
                    strPlainText = ""
                End If
                If String.IsNullOrEmpty(strHTML) Then
                    strHTML = ""
                End If
                If strPlainText.Length = 0 And strHTML.Length = 0 Then
                    strHTML = EML.Body
                    If String.IsNullOrEmpty(strHTML) Then
                        strHTML = ""
                    End If
                End If
                If strPlainText.ContainsNoneBlank = False Then
                    If strHTML.Length > 0 Then
                        strPlainText = strHTML.HTMLToPlainText
                    End If
                End If
                Return strPlainText
            Catch
                Return ""
            End Try
        End Get
    End Property

    Public ReadOnly Property Subject As String
        Get
            Try
                Return EML.Subject
            Catch
                Return ""
            End Try
        End Get
    End Property

    Public Sub CleanUp()
        EML = Nothing
    End Sub

    Public ReadOnly Property Changed As Boolean
        Get
            Return blnChanged
        End Get
    End Property

    ''' <summary>
    ''' Gathers text from attachments first and then from related items. Each non-empty text is
    ''' separated from earlier content by a line break, and in knowledge-base mode each is followed
    ''' by an `&lt;EndPage&gt;` marker. The result is the existing plain text, a CRLF and the
    ''' gathered text, with whitespace normalised. It is added as a plain-text alternative when an
    ''' HTML body exists and replaces the text body otherwise.
    ''' </summary>
    Private Sub AppendAttachmentTextToBody()
        Try
            Dim intC As Integer
            Dim strAttName As String
            Dim strContentType As String
            Dim strAttachText As String
            Dim sb As New Text.StringBuilder
            strAttachText = ""
            If ForKnowledgeBase = True Then
                ' A leading `<EndPage>` closes the existing body as its own page, but only when
                ' the body has text.
                If PlainTextBody.Length > 0 Then
                    sb.AppendLine($"<EndPage>")
                End If
            End If
            '===========================================
            '--->> Any Attachments
            For intC = 0 To EML.NumAttachments - 1
                strAttName = EML.GetAttachmentFilename(intC).BlankStringIfNull
                strContentType = EML.GetAttachmentContentType(intC).BlankStringIfNull
                ' Markdown attachments are read directly as UTF-8 text here because
                ' GetAttachmentText refuses the "md" extension in knowledge-base mode.
                If ForKnowledgeBase = True And strAttName.FileNameExtension = "md" Then
                    strAttachText = EML.GetAttachmentStringCrLf(intC, "utf-8")
                Else
                    strAttachText = GetAttachmentText(strAttName, strContentType, EML.GetAttachmentData(intC))
                End If
                If Not String.IsNullOrEmpty(strAttachText) Then
                    If sb.Length > 0 Then
                        sb.AppendLine()
                    End If
                    ' `<EndPage>` follows the text directly, so it starts on its own line only if
                    ' the text ends with a line break.
                    sb.Append(strAttachText)
                    If ForKnowledgeBase = True Then
                        sb.AppendLine($"<EndPage>")
                    End If
                End If
            Next
            '===========================================
            '--->> Any embedded Attachments
            For intC = 0 To EML.NumRelatedItems - 1
                strAttName = EML.GetRelatedFilename(intC).BlankStringIfNull
                strContentType = EML.GetRelatedContentType(intC).BlankStringIfNull
                If ForKnowledgeBase = True And strAttName.FileNameExtension = "md" Then
                    strAttachText = EML.GetRelatedStringCrLf(intC, "utf-8")
                Else
                    strAttachText = GetAttachmentText(strAttName, strContentType, EML.GetRelatedData(intC))
                End If
                If Not String.IsNullOrEmpty(strAttachText) Then
                    If sb.Length > 0 Then
                        sb.AppendLine()
                    End If
                    sb.Append(strAttachText)
                    If ForKnowledgeBase = True Then
                        sb.AppendLine($"<EndPage>")
                    End If
                End If
            Next
            ' Only when some attachment text was gathered is the body rewritten and Changed set.
            If sb.Length > 0 Then
                Dim strBody As String = PlainTextBody.NormalizeLineEndingsCrlf
                If String.IsNullOrEmpty(strBody) = True Then
                    strBody = ""
                ElseIf strBody.Length > 0 Then
                    strBody = $"{strBody}{vbCrLf}"
                End If
                strBody = $"{strBody}{sb.ToString}"
                strBody = strBody.NormalizeWhiteSpace
                If EML.HasHtmlBody Then
                    EML.AddPlainTextAlternativeBody(strBody)
                Else
                    EML.SetTextBody(strBody, "text/plain")
                End If
                blnChanged = True
            End If
        Catch
            TGlobals.SystemError("clsMessageAppendTextAttachments.AppendAttachmentTextToBody", "")
        End Try
    End Sub

    ''' <summary>
    ''' Returns text only when AppendText or PDFFormData is set, so with both off the only
    ''' attachment text comes from the Markdown path above. In knowledge-base mode the extension
    ''' list can enable conversion, and "md" disables it even if the content-type checks passed.
    ''' Conversion failure or any exception gives an empty string.
    ''' </summary>
    Private Function GetAttachmentText(ByVal FileName As String, ByVal ContentType As String, ByVal Content() As Byte) As String
        Dim blnCanConvert As Boolean
        Try
            If ContentType.ContentTypePDF(FileName) = True Or ContentType.ContentTypeWord(FileName) = True Or ContentType.ContentTypeRichText(FileName) = True Or ContentType.ContentTypeText(FileName) = True Then
                blnCanConvert = True
            End If
            If ForKnowledgeBase = True Then
                Select Case FileName.FileNameExtension
                    Case "pdf", "docx", "doc", "odt", "html", "htm", "rtf", "xlsx", "eml", "msg"
                        blnCanConvert = True
                    Case "md"
                        blnCanConvert = False
                End Select
            End If
            If AppendText = True Or PDFFormData = True Then
                If blnCanConvert Then
                    Dim objOptions As New clsDocumentToTextOptions
                    Dim objConvert As New clsDocumentToText
                    objOptions.InputDocument = FileName
                    objOptions.InputContent = Content
                    objOptions.PDFFormData = PDFFormData
                    objOptions.PDFUseQPDF = True
                    objOptions.PDFImageOnlyOCR = True
                    ' Knowledge-base mode adds page markers, trimming, blank-line removal and
                    ' HTML-to-Markdown on top of the QPDF and image-only OCR settings used for
                    ' every conversion.
                    If ForKnowledgeBase = True Then
                        objOptions.PDFUseQPDFTrim = True
                        objOptions.AddPageMarkers = True
                        objOptions.RemoveRepeatedBlankLines = True
                        objOptions.HTMLToMarkdown = True
                    End If
                    objConvert.GetDocumentText(objOptions)
                    If objOptions.Success Then
                        Return objOptions.OutputText
                    End If
                End If
            End If
            Return ""
        Catch
            Return ""
        End Try
    End Function

End Class
