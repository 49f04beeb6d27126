' Turns a document held as a file path or a byte array into plain text, CSV, JSON or Markdown, and
' writes the result, subject, success flag and error message back onto the same
' clsDocumentToTextOptions object. GetDocumentText is the main entry point: it loads the bytes,
' picks a converter from the file-name extension, and then normalizes line endings, Unicode and
' blank lines. For the knowledge-base case, Word-style and spreadsheet inputs are passed to
' GetDocumentMarkdown instead, which renders them to HTML and then converts that HTML to Markdown.
' PDF text comes from one of two extraction engines, with the other as a fallback, and OCR can be
' forced when no text is found. The only state kept between calls is the lazily created
' HTML-to-Markdown converter.
Imports System.IO
Imports System.Text
Imports System.Web
Imports GemBox.Document
Imports GemBox.Pdf
Imports GemBox.Pdf.Content
Imports GemBox.Pdf.Forms
Imports GemBox.Spreadsheet
Imports HiQPdf
Imports Newtonsoft.Json

Public Class clsDocumentToText

#Region "Variables and objects"
    ''' <summary>
    ''' Created on first use by GetDocumentMarkdown or HTMLToMarkdown and then reused. Each caller
    ''' sets HTML, IncludeImages, BaseUrl and ForKnowledgeBase before calling Convert, so a value
    ''' left over from an earlier call never carries into the next one.
    ''' </summary>
    Dim HTMLToMarkdownConvert As clsHTMLToMarkdown
#End Region

#Region "Constructor"
    ''' <summary>
    ''' Registers the GemBox PDF, Spreadsheet and Document licenses for each new instance, before
    ''' any GemBox load or save in the methods below.
    ''' </summary>
    Public Sub New()
        GemBox.Pdf.ComponentInfo.SetLicense("YOUR-GEMBOX-PDF-LICENSE-KEY")
        SpreadsheetInfo.SetLicense("YOUR-GEMBOX-SPREADSHEET-LICENSE-KEY")
        GemBox.Document.ComponentInfo.SetLicense("YOUR-GEMBOX-DOCUMENT-LICENSE-KEY")
    End Sub
#End Region

#Region "Public subs"
    Public Sub GetDocumentText(Settings As clsDocumentToTextOptions)
        ' A Nothing settings object has nowhere to report an error, so the method just returns.
        If Settings Is Nothing Then Exit Sub
        Try
            ' This exit happens before ErrorMessage and Success are reset, so Success keeps
            ' whatever value the caller left in it.
            If String.IsNullOrEmpty(Settings.InputDocument) Then
                Settings.ErrorMessage = "No input document"
                Exit Sub
            End If
            Settings.ErrorMessage = ""
            Settings.Success = False
            ' Bytes the caller has already supplied are used as they are; the path is read from
            ' disk only when no content is given. Either way the path's extension still decides
            ' the format.
            If Settings.InputContent Is Nothing Then
                If Not CheckFileExists(Settings.InputDocument) Then
                    Settings.ErrorMessage = "Input document does not exist or access denied."
                    Exit Sub
                End If
                Settings.InputContent = ReadFileToByteArray(Settings.InputDocument)
            End If
            ' The format comes only from the file name, never from the content; a PDF saved as
            ' "x.txt" is returned as decoded UTF-8 text.
            Dim Extension As String = FileNameExtension(Settings.InputDocument).ToLower
            ' The PDF-only flags are switched off on the caller's object, so after a non-PDF call
            ' they read False even if they were set.
            If Extension <> "pdf" Then
                Settings.PDFFormData = False
                Settings.PDFFormAsJson = False
                Settings.PDFImageOnlyOCR = False
            End If
            ' For knowledge-base output, Word, ODT, MHT, RTF and Excel inputs go entirely through
            ' GetDocumentMarkdown, which sets Success and clears InputContent itself. PDF, HTML,
            ' mail and text types fall through to the normal conversion below.
            If Settings.ForKnowledgeBase Then
                Select Case Extension
                    Case "doc", "docx", "docm", "dotm", "dotx", "dot", "mht", "mhtml", "rtf", "rtx", "odt", "xls", "xlsx"
                        GetDocumentMarkdown(Settings)
                        Exit Sub
                End Select
            End If
            Select Case Extension
                Case "pdf"
                    ' Form mode replaces normal text extraction completely; with PDFFormData set,
                    ' no page text is produced.
                    If Not Settings.PDFFormData Then
                        PDFToText(Settings)
                        ' OCR is a last resort. It runs only when extraction gave empty text
                        ' without any error and PDFImageOnlyOCR is set, for example on a scanned
                        ' PDF that has no text layer.
                        If String.IsNullOrEmpty(Settings.OutputText) And String.IsNullOrEmpty(Settings.ErrorMessage) And Settings.PDFImageOnlyOCR Then PDFToTextOCR(Settings) ' Force OCR
                    Else
                        PDFFormToText(Settings)
                    End If
                Case "html", "htm"
                    ' The bytes are always decoded as UTF-8, whatever charset the HTML declares.
                    Dim HTML As String = Encoding.UTF8.GetString(Settings.InputContent)
                    If Settings.HTMLToMarkdown Then
                        Settings.OutputText = HTMLToMarkdown(HTML, Settings.HTMLBaseUrl)
                    Else
                        Settings.OutputText = HTMLToPlainText(HTML, True)
                    End If
                    ' The subject is taken from the title element for both the Markdown and the
                    ' plain-text output.
                    Settings.OutputSubject = ExtractTag(HTML, "title")
                Case "md"
                    ' Markdown is rendered to HTML and then flattened to plain text, so its markup
                    ' does not appear in the output.
                    Dim HTML As String = New clsMarkDownToHTML().HTMLFromMarkDown(Encoding.UTF8.GetString(Settings.InputContent))
                    Settings.OutputText = HTMLToPlainText(HTML, True)
                Case "txt", "xml", "csv", "json", "ini", "log", "bat", "vcf", "ics", "vcard"
                    Settings.OutputText = Encoding.UTF8.GetString(Settings.InputContent)
                Case "xlsx"
                    ' The password only matters for protected workbooks. The whole workbook is
                    ' re-saved as CSV with the default CSV options, and those CSV bytes are
                    ' decoded as UTF-8 to form the text.
                    Dim LoadOptions = New XlsxLoadOptions() With {
                        .Password = Settings.Password
                    }
                    Dim OutWB As ExcelFile = ExcelFile.Load(ByteArrayToMemoryStream(Settings.InputContent), LoadOptions)
                    Dim OutStream As New MemoryStream()
                    OutWB.Save(OutStream, GemBox.Spreadsheet.SaveOptions.CsvDefault)
                    Settings.OutputText = Encoding.UTF8.GetString(OutStream.ToArray)
                Case "xls"
                    Dim LoadOptions = New XlsLoadOptions() With {
                        .Password = Settings.Password
                    }
                    Dim OutWB As ExcelFile = ExcelFile.Load(ByteArrayToMemoryStream(Settings.InputContent), LoadOptions)
                    Dim OutStream As New MemoryStream()
                    OutWB.Save(OutStream, GemBox.Spreadsheet.SaveOptions.CsvDefault)
                    Settings.OutputText = Encoding.UTF8.GetString(OutStream.ToArray)
                ' Only the DOCX branch passes the caller's password. The other Word-family formats
                ' below are loaded with default options.
                Case "docx"
                    Dim LoadOptions As New DocxLoadOptions() With {
                        .Password = Settings.Password
                    }
                    Dim Document As DocumentModel = DocumentModel.Load(ByteArrayToMemoryStream(Settings.InputContent), LoadOptions)
                    ' DocumentText writes to ErrorMessage on failure and returns an empty string,
                    ' so a failed conversion still ends with Success False.
                    Settings.OutputText = DocumentText(Document, Settings)
                Case "docm", "dotm", "dotx", "doc", "dot", "mht", "mhtml", "rtf", "rtx"
                    Dim Document As DocumentModel = DocumentModel.Load(ByteArrayToMemoryStream(Settings.InputContent))
                    Settings.OutputText = DocumentText(Document, Settings)
                Case "odt"
                    Dim LoadOptions As New OdtLoadOptions()
                    Dim Document As DocumentModel = DocumentModel.Load(ByteArrayToMemoryStream(Settings.InputContent), LoadOptions)
                    Settings.OutputText = DocumentText(Document, Settings)
                Case "eml"
                    ' The MIME text is handed to the helper, and its plain body and subject become
                    ' the output. DropAttachmentsAfter is False and AppendText is True, and
                    ' CleanUp runs only after both values have been read.
                    Dim MessageAppend As New clsMessageAppendTextAttachments()
                    MessageAppend.AppendText = True
                    MessageAppend.DropAttachmentsAfter = False
                    MessageAppend.ForKnowledgeBase = Settings.ForKnowledgeBase
                    MessageAppend.Mime = Encoding.UTF8.GetString(Settings.InputContent)
                    Settings.OutputText = MessageAppend.PlainTextBody
                    Settings.OutputSubject = MessageAppend.Subject
                    MessageAppend.CleanUp()
                Case "msg"
                    ' The .msg bytes are converted into an email object whose MIME then goes
                    ' through the same helper path as an .eml file.
                    Dim Email As Chilkat.Email = New clsDocumentOutlookToEML().GetEMLBinary(Settings.InputContent)
                    ' A .msg that cannot be converted leaves the Select with an error set and
                    ' empty output.
                    If Email Is Nothing Then
                        Settings.ErrorMessage = "Input document cannot be converted."
                        Settings.OutputText = ""
                        Exit Select
                    End If
                    Dim MessageAppend As New clsMessageAppendTextAttachments()
                    MessageAppend.AppendText = True
                    MessageAppend.DropAttachmentsAfter = False
                    MessageAppend.ForKnowledgeBase = Settings.ForKnowledgeBase
                    MessageAppend.Mime = Email.GetMime()
                    Settings.OutputText = MessageAppend.PlainTextBody
                    Settings.OutputSubject = MessageAppend.Subject
                    MessageAppend.CleanUp()
                ' Extensions with no branch here end with an error and empty output. The
                ' normalization below still runs on the empty string.
                Case Else
                    Settings.ErrorMessage = "Input document cannot be converted."
                    Settings.OutputText = ""
            End Select
            ' Line endings are unified before the blank-line pass, so runs of blank lines are
            ' detected the same way whatever line breaks the source used.
            Settings.OutputText = NormalizeLineEndingsCrlf(Settings.OutputText)
            Settings.OutputText = NormalizeUnicodeText(Settings.OutputText)
            If Settings.RemoveRepeatedBlankLines Then Settings.OutputText = RemoveRepeatedBlankLines(Settings.OutputText)
            ' Success depends only on ErrorMessage being empty. Any step that records an error,
            ' including PDF fallbacks that leave the second engine's error in place, keeps it
            ' False.
            If Settings.ErrorMessage.Length = 0 Then Settings.Success = True
            ' The bytes are released only on this path; an exception jumps to the Catch and leaves
            ' InputContent set.
            Settings.InputContent = Nothing
        Catch
            ' Unhandled failures are reported through the settings object rather than thrown, and
            ' Success stays False from the earlier reset.
            Settings.ErrorMessage = Err.Description
        End Try
    End Sub
#End Region

#Region "Private subs"
    ''' <summary>
    ''' Returns the document as UTF-8 plain text, optionally split into pages. Any failure outside
    ''' the per-page loop records the error on Settings and returns an empty string.
    ''' </summary>
    Private Function DocumentText(Document As DocumentModel, Settings As clsDocumentToTextOptions) As String
        Try
            If Document Is Nothing Then Return ""
            Dim Result As MemoryStream
            If Settings.AddPageMarkers Then
                Dim PartText As New System.Text.StringBuilder
                Dim Paginator As DocumentModelPaginator = Document.GetPaginator()
                ' The page count is read first because the end-of-page markers are written only
                ' for documents with more than one page.
                Dim PageCount As Integer = Paginator.Pages.Count
                Dim Index As Integer
                For Each Page As DocumentModelPage In Paginator.Pages
                    Index += 1
                    Try
                        Result = New MemoryStream()
                        Page.Save(Result, GemBox.Document.SaveOptions.TxtDefault)
                        PartText.AppendLine(Encoding.UTF8.GetString(Result.ToArray))
                        ' For a three-page document the output is page 1 text, then
                        ' <EndPage>1</EndPage>, and so on through <EndPage>3</EndPage>, each on
                        ' its own line. A single-page document gets no marker.
                        If PageCount > 1 Then PartText.AppendLine($"<EndPage>{Index}</EndPage>")
                    Catch
                        Result = New MemoryStream()
                        Document.Save(Result, GemBox.Document.SaveOptions.TxtDefault)
                        Return Encoding.UTF8.GetString(Result.ToArray)
                    End Try
                Next
                Return PartText.ToString
            Else
                Result = New MemoryStream()
                Document.Save(Result, GemBox.Document.SaveOptions.TxtDefault)
                Return Encoding.UTF8.GetString(Result.ToArray)
            End If
        Catch
            Settings.ErrorMessage = Err.Description
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Produces Markdown by saving the document as simplified HTML (no styles, no embedded images,
    ''' semantic elements) and passing that HTML through the shared converter. Unlike
    ''' GetDocumentText, it applies no Unicode normalization and no blank-line removal.
    ''' </summary>
    Public Sub GetDocumentMarkdown(Settings As clsDocumentToTextOptions)
        If Settings Is Nothing Then Exit Sub
        Try
            If String.IsNullOrEmpty(Settings.InputDocument) Then
                Settings.ErrorMessage = "No input document"
                Exit Sub
            End If
            Settings.ErrorMessage = ""
            Settings.Success = False
            If Settings.InputContent Is Nothing Then
                If Not CheckFileExists(Settings.InputDocument) Then
                    Settings.ErrorMessage = "Input document does not exist or access denied."
                    Exit Sub
                End If
                Settings.InputContent = ReadFileToByteArray(Settings.InputDocument)
            End If
            Dim Extension As String = FileNameExtension(Settings.InputDocument).ToLower
            ' These HTML options are shared by the PDF and Word-family branches. Spreadsheets use
            ' their own GemBox.Spreadsheet options, which leave out cell addresses.
            Dim Options = New GemBox.Document.HtmlSaveOptions() With {
                .EmbedImages = False,
                .IgnoreStyles = True,
                .KeepImageLinks = False,
                .UseSemanticElements = True,
                .UseContentIdHeaders = False,
                .HtmlType = GemBox.Document.HtmlType.Html,
                .Encoding = Encoding.UTF8
            }
            Select Case Extension
                Case "pdf"
                    ' PDFs are opened with GemBox.Document's PDF loader here, not with either of
                    ' the text-extraction engines used by PDFToText.
                    Dim LoadOptions = New GemBox.Document.PdfLoadOptions() With {
                        .Password = Settings.Password
                    }
                    Dim Document As DocumentModel = DocumentModel.Load(ByteArrayToMemoryStream(Settings.InputContent), LoadOptions)
                    Dim Result As New MemoryStream()
                    Document.Save(Result, Options)
                    Settings.OutputText = Encoding.UTF8.GetString(Result.ToArray)
                    ' If OCR replaces empty output here, the OCR text then goes through the same
                    ' HTML-to-Markdown conversion below.
                    If String.IsNullOrEmpty(Settings.OutputText) And String.IsNullOrEmpty(Settings.ErrorMessage) And Settings.PDFImageOnlyOCR Then PDFToTextOCR(Settings) ' Force OCR
                Case "docx"
                    Dim LoadOptions As New DocxLoadOptions() With {
                        .Password = Settings.Password,
                        .PreserveUnsupportedFeatures = True
                    }
                    Dim Document As DocumentModel = DocumentModel.Load(ByteArrayToMemoryStream(Settings.InputContent), LoadOptions)
                    Dim Result As New MemoryStream()
                    Document.Save(Result, Options)
                    Settings.OutputText = Encoding.UTF8.GetString(Result.ToArray)
                Case "docm", "dotm", "dotx", "doc", "dot", "mht", "mhtml", "rtf", "rtx"
                    Dim Document As DocumentModel = DocumentModel.Load(ByteArrayToMemoryStream(Settings.InputContent))
                    Dim Result As New MemoryStream()
                    Document.Save(Result, Options)
                    Settings.OutputText = Encoding.UTF8.GetString(Result.ToArray)
                Case "odt"
                    Dim LoadOptions As New OdtLoadOptions()
                    Dim Document As DocumentModel = DocumentModel.Load(ByteArrayToMemoryStream(Settings.InputContent), LoadOptions)
                    Dim Result As New MemoryStream()
                    Document.Save(Result, Options)
                    Settings.OutputText = Encoding.UTF8.GetString(Result.ToArray)
                Case "xlsx"
                    Dim Options2 = New GemBox.Spreadsheet.HtmlSaveOptions() With {
                        .EmbedImages = False,
                        .WriteCellAddress = False,
                        .Encoding = Encoding.UTF8
                    }
                    Dim LoadOptions = New XlsxLoadOptions() With {
                        .Password = Settings.Password
                    }
                    Dim Workbook As ExcelFile = ExcelFile.Load(ByteArrayToMemoryStream(Settings.InputContent), LoadOptions)
                    Dim Result As New MemoryStream()
                    Workbook.Save(Result, Options2)
                    Settings.OutputText = Encoding.UTF8.GetString(Result.ToArray)
                Case "xls"
                    Dim Options2 = New GemBox.Spreadsheet.HtmlSaveOptions() With {
                        .EmbedImages = False,
                        .WriteCellAddress = False,
                        .Encoding = Encoding.UTF8
                    }
                    Dim LoadOptions = New XlsLoadOptions() With {
                        .Password = Settings.Password
                    }
                    Dim Workbook As ExcelFile = ExcelFile.Load(ByteArrayToMemoryStream(Settings.InputContent), LoadOptions)
                    Dim Result As New MemoryStream()
                    Workbook.Save(Result, Options2)
                    Settings.OutputText = Encoding.UTF8.GetString(Result.ToArray)
                Case Else
                    Settings.ErrorMessage = "Input document cannot be converted."
                    Settings.OutputText = ""
            End Select
            ' This step runs for every branch, including the unsupported case, so an unknown
            ' extension gives an empty Markdown result along with the error.
            Settings.OutputText = NormalizeLineEndingsCrlf(Settings.OutputText)
            If HTMLToMarkdownConvert Is Nothing Then HTMLToMarkdownConvert = New clsHTMLToMarkdown
            HTMLToMarkdownConvert.HTML = Settings.OutputText
            HTMLToMarkdownConvert.IncludeImages = False
            HTMLToMarkdownConvert.BaseUrl = Settings.HTMLBaseURL
            ' The caller's knowledge-base flag is passed through here, whereas HTMLToMarkdown
            ' always sets it to False.
            HTMLToMarkdownConvert.ForKnowledgeBase = Settings.ForKnowledgeBase
            Settings.OutputText = HTMLToMarkdownConvert.Convert
            ' The rule for Success and the release of InputContent are the same as in
            ' GetDocumentText.
            If Settings.ErrorMessage.Length = 0 Then Settings.Success = True
            Settings.InputContent = Nothing
        Catch
            Settings.ErrorMessage = Err.Description
        End Try
    End Sub

    ''' <summary>
    ''' Converts HTML to Markdown with the shared converter. If the converter throws, the error is
    ''' swallowed and plain text from HTMLToPlainText is returned instead, so the caller never sees
    ''' a Markdown failure.
    ''' </summary>
    Private Function HTMLToMarkdown(HTML As String, BaseURL As String) As String
        Try
            If HTMLToMarkdownConvert Is Nothing Then HTMLToMarkdownConvert = New clsHTMLToMarkdown
            HTMLToMarkdownConvert.HTML = HTML
            HTMLToMarkdownConvert.IncludeImages = False
            HTMLToMarkdownConvert.BaseUrl = BaseURL
            HTMLToMarkdownConvert.ForKnowledgeBase = False
            Return HTMLToMarkdownConvert.Convert
        Catch
            Return HTMLToPlainText(HTML, True, 300, "")
        End Try
    End Function

    Private Sub PDFToText(Settings As clsDocumentToTextOptions)
        Try
            ' CSV mode takes priority over the choice of engine. When PDFCSV is set, neither text
            ' engine runs and there is no fallback.
            If Settings.PDFCSV Then
                GemboxPDFToCSV(Settings)
            ElseIf Settings.PDFUseQPDF Then
                Dim Success As Boolean = QuickPDFToText(Settings)
                ' The first engine's error is cleared before the fallback runs, so only the
                ' fallback's own error, if any, can decide Success. The fallback's return value is
                ' not checked.
                If Not Success Then
                    Settings.ErrorMessage = ""
                    HiQPDFToText(Settings)
                End If
            Else
                Dim Success As Boolean = HiQPDFToText(Settings)
                If Not Success Then
                    Settings.ErrorMessage = ""
                    QuickPDFToText(Settings)
                End If
            End If
        Catch
            Settings.ErrorMessage = Err.Description
        End Try
    End Sub

    ''' <summary>
    ''' Returns False only when the error message contains "could not open pdf document", which is
    ''' the one case that triggers the QuickPDF fallback. Every other failure returns True and
    ''' leaves its error in ErrorMessage.
    ''' </summary>
    Private Function HiQPDFToText(Settings As clsDocumentToTextOptions) As Boolean
        Try
            Dim PDFToText As New PdfTextExtract() With {
                .SerialNumber = "YOUR-HIQPDF-SERIAL-NUMBER"
            }
            ' The password is applied only when it is non-empty, which requires Password to be a
            ' string rather than Nothing.
            If Settings.Password.Length > 0 Then PDFToText.UserPassword = Settings.Password
            ' The reading-order option selects the FitToPage extraction mode; otherwise Normal
            ' mode is used.
            If Settings.PDFReadingOrder Then
                PDFToText.TextExtractMode = PdfTextExtractMode.FitToPage
            Else
                PDFToText.TextExtractMode = PdfTextExtractMode.Normal
            End If
            ' With page breaks on, pages are separated by a form-feed character, and the Replace
            ' below turns each one into either a marker or a plain line break.
            PDFToText.PageBreaksEnabled = True
            If Settings.UsesPages Then
                Settings.OutputText = PDFToText.ExtractText(Settings.InputContent, Settings.FromPage, Settings.ToPage)
            Else
                Settings.OutputText = PDFToText.ExtractText(Settings.InputContent)
            End If
            If String.IsNullOrEmpty(Settings.OutputText) Then Settings.OutputText = ""
            Dim NewPageString As String
            If Settings.AddPageMarkers Then
                NewPageString = $"<EndPage>{vbCrLf}{vbCrLf}"
            Else
                NewPageString = $"{vbCrLf}"
            End If
            ' For example, "A" + form feed + "B" becomes "A<EndPage>" plus two CRLFs plus "B" when
            ' markers are on, or "A" CRLF "B" when they are off. The final Trim removes whitespace
            ' left after the last page.
            Settings.OutputText = Settings.OutputText.Replace(Convert.ToChar(&HC), NewPageString).Trim
            PDFToText = Nothing
            Return True
        Catch
            Settings.ErrorMessage = Err.Description
            If Settings.ErrorMessage.ContainsCaseInsensitive("could not open pdf document") Then
                Return False
            Else
                Return True
            End If
        End Try
    End Function

    Private Function QuickPDFToText(Settings As clsDocumentToTextOptions) As Boolean
        Try
            ' If the component does not report Initialized, none of the settings are applied and
            ' the result comes straight from LastOperationSuccess.
            Dim QPDFApp As New ThinkAutomationQPDF.clsQuickPDF(LocalSettings.ApplicationRoot)
            If QPDFApp.Initialized Then
                QPDFApp.PDFData = Settings.InputContent
                QPDFApp.Password = Settings.Password
                QPDFApp.TrimTextBlocks = True
                QPDFApp.AddPageMarkers = Settings.AddPageMarkers
                If Settings.PDFUseQPDFUnformatted Then
                    QPDFApp.ExtractOptions = ThinkAutomationQPDF.clsQuickPDF.TextExtractOption.UnformattedText
                Else
                    QPDFApp.ExtractOptions = ThinkAutomationQPDF.clsQuickPDF.TextExtractOption.FormattedText
                End If
                If Settings.UsesPages Then
                    QPDFApp.FromPage = Settings.FromPage
                    QPDFApp.ToPage = Settings.ToPage
                End If
                Settings.OutputText = QPDFApp.GetTextFromBinary
                If String.IsNullOrEmpty(Settings.OutputText) Then
                    Settings.OutputText = ""
                Else
                    Settings.OutputText = Settings.OutputText.Trim
                End If
                ' The component's error is copied only on failure, so a successful run leaves
                ' ErrorMessage as PDFToText cleared it.
                If Not QPDFApp.LastOperationSuccess Then Settings.ErrorMessage = QPDFApp.LastError
            End If
            Dim Result As Boolean = QPDFApp.LastOperationSuccess
            QPDFApp = Nothing
            Return Result
        Catch
            Settings.ErrorMessage = Err.Description
            Return False
        End Try
    End Function

    Private Sub GemboxPDFToCSV(Settings As clsDocumentToTextOptions)
        Try
            Dim PDFLoadOptions = New GemBox.Pdf.PdfLoadOptions() With {
                .Password = Settings.Password
            }
            Dim InPDF As GemBox.Pdf.PdfDocument = GemBox.Pdf.PdfDocument.Load(ByteArrayToMemoryStream(Settings.InputContent), PDFLoadOptions)
            Dim OCSV As New Chilkat.Csv
            ' With HasColumnNames set, the first line of the CSV output is the header row,
            ' followed by one row for each text element.
            OCSV.HasColumnNames = True
            OCSV.SetColumnName(0, "Page")
            OCSV.SetColumnName(1, "Bounds")
            OCSV.SetColumnName(2, "Text")
            OCSV.SetColumnName(3, "Font")
            OCSV.SetColumnName(4, "Size")
            OCSV.SetColumnName(5, "Weight")
            OCSV.SetColumnName(6, "RGB")
            Dim PageIndex As Integer
            Dim RowIndex As Integer
            Dim R, G, B As Double
            Dim TextFont As GemBox.Pdf.Content.PdfFont
            Dim FillColor As GemBox.Pdf.Content.PdfColor
            Dim PageBounds As GemBox.Pdf.Content.PdfQuad
            Dim TextContent As GemBox.Pdf.Content.PdfTextContent
            For Each Page In InPDF.Pages
                PageIndex += 1
                ' Pages are numbered from 1. A ToPage of 0 means no upper limit: FromPage 2 with
                ' ToPage 0 includes page 2 and every page after it, and FromPage 0 or 1 starts at
                ' the first page. This filter does not check UsesPages.
                If PageIndex >= Settings.FromPage AndAlso (PageIndex <= Settings.ToPage Or Settings.ToPage = 0) Then
                    ' All walks nested content, starting from the page transform, so text inside
                    ' nested groups or forms is included as well.
                    Dim Contents = Page.Content.Elements.All(Page.Transform).GetEnumerator()
                    While Contents.MoveNext()
                        If Contents.Current.ElementType = GemBox.Pdf.Content.PdfContentElementType.Text Then
                            TextContent = CType(Contents.Current, GemBox.Pdf.Content.PdfTextContent)
                            TextFont = TextContent.Format.Text.Font
                            FillColor = TextContent.Format.Fill.Color
                            PageBounds = TextContent.Bounds
                            ' The bounds are mapped through the enumerator's current transform, so
                            ' every row's coordinates are in the same page space.
                            Contents.Transform.Transform(PageBounds)
                            OCSV.SetCell(RowIndex, 0, PageIndex.ToString)
                            ' Bounds are written as Left,Top,Right,Bottom, each rounded to two
                            ' decimals, for example "72.5,700.12,140,712.3".
                            OCSV.SetCell(RowIndex, 1, $"{Math.Round(PageBounds.Left, 2)},{Math.Round(PageBounds.Top, 2)},{Math.Round(PageBounds.Right, 2)},{Math.Round(PageBounds.Bottom, 2)}")
                            OCSV.SetCell(RowIndex, 2, TextContent.ToString)
                            OCSV.SetCell(RowIndex, 3, TextFont.Face.Family.Name)
                            OCSV.SetCell(RowIndex, 4, TextFont.Size.ToString)
                            OCSV.SetCell(RowIndex, 5, TextFont.Face.Weight.ToString)
                            ' The RGB cell is left empty for colors that cannot be expressed as
                            ' RGB components.
                            If FillColor.TryGetRgb(R, G, B) Then
                                OCSV.SetCell(RowIndex, 6, $"{R},{G},{B}")
                            Else
                                OCSV.SetCell(RowIndex, 6, "")
                            End If
                            ' RowIndex keeps counting across pages, so the rows from all selected
                            ' pages form one continuous table.
                            RowIndex += 1
                        End If
                    End While
                End If
            Next
            Settings.OutputText = OCSV.SaveToString.Trim
            InPDF = Nothing
            OCSV = Nothing
        Catch
            Settings.ErrorMessage = Err.Description
        End Try
    End Sub

    Private Sub PDFFormToText(Settings As clsDocumentToTextOptions)
        Try
            Dim OutputText As New System.Text.StringBuilder
            Dim FieldName, FieldValue As String
            Dim OJSon As Chilkat.JsonObject = Nothing
            Dim PDFLoadOptions = New GemBox.Pdf.PdfLoadOptions() With {
                .Password = Settings.Password
            }
            ' The PDF is opened read-only because values are only read, never changed.
            PDFLoadOptions.ReadOnly = True
            If Settings.PDFFormAsJson Then
                OJSon = New Chilkat.JsonObject
                OJSon.EmitCompact = False
            End If
            Using PDF As GemBox.Pdf.PdfDocument = GemBox.Pdf.PdfDocument.Load(ByteArrayToMemoryStream(Settings.InputContent), PDFLoadOptions)
                ' Fields are grouped by name, and only the first field in each group is used, so
                ' widgets that share a name produce one entry.
                For Each Fields In PDF.Form.Fields.GroupBy(Function([field]) [field].Name)
                    Dim Field = Fields.First()
                    FieldName = Field.Name
                    If Field.Value IsNot Nothing Then FieldValue = BlankStringIfNull(Field.Value.ToString) Else FieldValue = ""
                    ' A field with no current value falls back to its default value. When both are
                    ' missing, the entry gets an empty string.
                    If FieldValue.Length = 0 AndAlso Field.DefaultValue IsNot Nothing Then FieldValue = BlankStringIfNull(Field.DefaultValue.ToString)
                    If Not Settings.PDFFormAsJson Then
                        ' Text mode writes one "Name: Value" line for each distinct field name.
                        OutputText.AppendLine($"{FieldName}: {FieldValue}")
                    Else
                        Select Case Field.FieldType
                            Case GemBox.Pdf.Forms.PdfFieldType.CheckBox
                                ' In JSON mode, checkboxes become booleans through BoolFromString
                                ' and every other field type stays a string. Index -1 appends each
                                ' member at the end, so field order is kept.
                                OJSon.AddBoolAt(-1, FieldName, BoolFromString(FieldValue))
                            Case Else
                                OJSon.AddStringAt(-1, FieldName, FieldValue)
                        End Select
                    End If
                Next
            End Using
            If Settings.PDFFormAsJson Then
                Settings.OutputText = OJSon.Emit
            Else
                Settings.OutputText = OutputText.ToString
            End If
        Catch
            Settings.ErrorMessage = Err.Description
        End Try
    End Sub

    ''' <summary>
    ''' OCR runs only when a Tesseract root is configured; otherwise the method does nothing and the
    ''' output stays empty. It reads the file at InputDocument, not the bytes in InputContent.
    ''' </summary>
    Private Sub PDFToTextOCR(Settings As clsDocumentToTextOptions)
        Try
            If LocalSettings.TesseractRoot.Length > 0 Then
                Dim OCRAction As New clsActionDocumentOCR()
                OCRAction.PreserveLayout = True
                OCRAction.AddPageMarkers = Settings.AddPageMarkers
                OCRAction.AutoRotate = True
                ' On success the OCR text replaces OutputText; on failure only the error is
                ' recorded.
                If OCRAction.Execute(Settings.InputDocument) Then
                    Settings.OutputText = OCRAction.OutputText
                Else
                    Settings.ErrorMessage = OCRAction.ErrorMessage
                End If
            End If
        Catch
            Settings.ErrorMessage = Err.Description
        End Try
    End Sub
#End Region

End Class
