Imports System.Drawing
Imports System.IO
Imports System.IO.Compression
Imports System.Text
Imports ClosedXML.Excel
Imports DocumentFormat.OpenXml.Packaging
Imports ThinkAutomationCoreClasses
Imports ThinkAutomationCoreClasses.ThinkAutomation
Imports Xunit
Imports W = DocumentFormat.OpenXml.Wordprocessing

''' <summary>
''' The document jobs on small documents made here: text and Markdown from each format, Excel
''' look-ups and columns, merge fields, Outlook conversions, attachment text, knowledge-store
''' ingest, PDF writing, rasterizing, printing and OCR.
''' </summary>
Public Class DocumentTests

    Private ReadOnly Folder As String

    Public Sub New()
        If TGlobals.LocalSettings Is Nothing Then TGlobals.LocalSettings = New clsThinkAutomationLocalSettings(Path.Combine(Path.GetTempPath, "ta-tests-data")) With {.Settings = New clsSettings}
        Folder = Path.Combine(Path.GetTempPath, "ta-doc-" & Guid.NewGuid.ToString("N"))
        Directory.CreateDirectory(Folder)
    End Sub

#Region "Documents made for the tests"
    Private Function MakeDocx() As String
        Dim FilePath = Path.Combine(Folder, "report.docx")
        Using Word = WordprocessingDocument.Create(FilePath, DocumentFormat.OpenXml.WordprocessingDocumentType.Document)
            Word.AddMainDocumentPart().Document = New W.Document(New W.Body(
                New W.Paragraph(New W.ParagraphProperties(New W.ParagraphStyleId With {.Val = "Heading1"}), New W.Run(New W.Text("Quarterly Report"))),
                New W.Paragraph(New W.Run(New W.Text("Sales rose on page one."))),
                New W.Paragraph(New W.Run(New W.Break With {.Type = W.BreakValues.Page})),
                New W.Paragraph(New W.Run(New W.Text("Costs fell on page two."))),
                New W.Paragraph(New W.SimpleField(New W.Run(New W.Text("<<FirstName>>"))) With {.Instruction = " MERGEFIELD FirstName "}),
                New W.Paragraph(New W.Run(New W.FieldChar With {.FieldCharType = W.FieldCharValues.Begin}), New W.Run(New W.FieldCode(" MERGEFIELD  City \* MERGEFORMAT ")),
                                New W.Run(New W.FieldChar With {.FieldCharType = W.FieldCharValues.Separate}), New W.Run(New W.Text("<<City>>")),
                                New W.Run(New W.FieldChar With {.FieldCharType = W.FieldCharValues.End}))))
        End Using
        Return FilePath
    End Function

    Private Function MakeXlsx(Optional FilePath As String = "") As String
        If FilePath.Length = 0 Then FilePath = Path.Combine(Folder, "stock.xlsx")
        Using Book As New XLWorkbook
            Dim Sheet = Book.AddWorksheet("Data")
            Sheet.Cell("A1").Value = "Fruit Name"
            Sheet.Cell("B1").Value = "Qty"
            Sheet.Cell("A2").Value = "Apple"
            Sheet.Cell("B2").Value = 5
            Sheet.Cell("A3").Value = "Pear"
            Sheet.Cell("B3").Value = 7
            Book.DefinedNames.Add("Fruits", Sheet.Range("A2:A3"))
            Book.SaveAs(FilePath)
        End Using
        Return FilePath
    End Function

    Private Shared Function MakeOdt() As Byte()
        Using Buffer As New MemoryStream
            Using Zip As New ZipArchive(Buffer, ZipArchiveMode.Create, True)
                Using Writer As New StreamWriter(Zip.CreateEntry("mimetype").Open)
                    Writer.Write("application/vnd.oasis.opendocument.text")
                End Using
                Using Writer As New StreamWriter(Zip.CreateEntry("content.xml").Open)
                    Writer.Write("<office:document-content xmlns:office=""urn:oasis:names:tc:opendocument:xmlns:office:1.0"" xmlns:text=""urn:oasis:names:tc:opendocument:xmlns:text:1.0""><office:body><office:text>" &
                                 "<text:h text:outline-level=""1"">Minutes</text:h><text:p>Meeting<text:s/>held today</text:p></office:text></office:body></office:document-content>")
                End Using
            End Using
            Return Buffer.ToArray
        End Using
    End Function

    Private Const Rtf As String = "{\rtf1\ansi{\fonttbl\f0\fswiss Helvetica;}\f0\pard Hello from RTF\par}"

    Private Shared Function Mime(Optional AttachmentName As String = "notes.txt", Optional AttachmentType As String = "text/plain", Optional Attachment As Byte() = Nothing) As String
        If Attachment Is Nothing Then Attachment = Encoding.UTF8.GetBytes("Attached delivery notes")
        Return "From: Ann <ann@example.com>" & vbCrLf & "To: Bob <bob@example.com>" & vbCrLf & "Subject: Order 77" & vbCrLf & "MIME-Version: 1.0" & vbCrLf &
               "Content-Type: multipart/mixed; boundary=""XX""" & vbCrLf & vbCrLf &
               "--XX" & vbCrLf & "Content-Type: text/plain; charset=us-ascii" & vbCrLf & vbCrLf & "Please ship order 77." & vbCrLf &
               "--XX" & vbCrLf & $"Content-Type: {AttachmentType}; name={AttachmentName}" & vbCrLf & $"Content-Disposition: attachment; filename={AttachmentName}" & vbCrLf &
               "Content-Transfer-Encoding: base64" & vbCrLf & vbCrLf & Convert.ToBase64String(Attachment, Base64FormattingOptions.InsertLineBreaks) & vbCrLf & "--XX--" & vbCrLf
    End Function

    ''' <summary>A PDF written by the program's own HTML to PDF step.</summary>
    Private Function MakePdf(Html As String, Optional Password As String = "") As String
        Dim Options As New clsDocumentSaveAsPDFOptions With {.RenderHTML = True, .Html = Html, .SaveTo = Path.Combine(Folder, "made.pdf"), .Password = Password}
        Dim Writer As New clsDocumentSaveAsPDF
        Writer.Save(Options)
        Assert.True(Options.Success, Options.Result)
        Return Options.SaveTo
    End Function

    Private Shared Function ToText(FileName As String, Content As Byte(), Optional Setup As Action(Of clsDocumentToTextOptions) = Nothing) As clsDocumentToTextOptions
        Dim Options As New clsDocumentToTextOptions With {.InputDocument = FileName, .InputContent = Content}
        If Setup IsNot Nothing Then Setup(Options)
        Dim Converter As New clsDocumentToText
        Converter.GetDocumentText(Options)
        Return Options
    End Function
#End Region

    <Fact>
    Public Sub DocumentToTextReadsEachFormat()
        Dim Cases As New List(Of Tuple(Of String, Byte(), String)) From {
            Tuple.Create("a.docx", File.ReadAllBytes(MakeDocx()), "Costs fell on page two."),
            Tuple.Create("a.xlsx", File.ReadAllBytes(MakeXlsx()), "Apple,5"),
            Tuple.Create("a.odt", MakeOdt(), "Meeting held today"),
            Tuple.Create("a.rtf", Encoding.ASCII.GetBytes(Rtf), "Hello from RTF"),
            Tuple.Create("a.csv", Encoding.UTF8.GetBytes("name,qty" & vbCrLf & "fig,3"), "fig,3"),
            Tuple.Create("a.txt", Encoding.UTF8.GetBytes("plain words"), "plain words"),
            Tuple.Create("a.md", Encoding.UTF8.GetBytes("# Title" & vbLf & vbLf & "Some **bold** words"), "bold"),
            Tuple.Create("a.eml", Encoding.ASCII.GetBytes(Mime()), "Attached delivery notes"),
            Tuple.Create("b.eml", Encoding.UTF8.GetBytes("Subject: Café" & vbCrLf & "Content-Type: text/plain; charset=utf-8" & vbCrLf & "Content-Transfer-Encoding: 8bit" & vbCrLf & vbCrLf & "Crème brûlée for two"), "Crème brûlée")}
        For Each Item In Cases
            Dim Result = ToText(Item.Item1, Item.Item2)
            Assert.True(Result.Success, $"{Item.Item1}: {Result.ErrorMessage}")
            Assert.Contains(Item.Item3, Result.OutputText)
        Next
        ' HTML gives its title as the subject; an unknown extension is refused.
        Dim Html = ToText("a.html", Encoding.UTF8.GetBytes("<html><head><title>Price List</title></head><body><p>Tea 3.50</p></body></html>"))
        Assert.Equal("Price List", Html.OutputSubject)
        Assert.Contains("Tea 3.50", Html.OutputText)
        Dim Unknown = ToText("a.xyz", {1, 2, 3})
        Assert.False(Unknown.Success)
        Assert.Equal("Input document cannot be converted.", Unknown.ErrorMessage)
    End Sub

    <Fact>
    Public Sub WordPagesGetNumberedMarkersAndMarkdownKeepsHeadings()
        Dim Bytes = File.ReadAllBytes(MakeDocx())
        Dim Marked = ToText("r.docx", Bytes, Sub(O) O.AddPageMarkers = True)
        Dim Text = Marked.OutputText
        Assert.True(Text.IndexOf("Sales rose on page one.") < Text.IndexOf("<EndPage>1</EndPage>"), Text)
        Assert.True(Text.IndexOf("<EndPage>1</EndPage>") < Text.IndexOf("Costs fell on page two."), Text)
        Assert.True(Text.IndexOf("Costs fell on page two.") < Text.IndexOf("<EndPage>2</EndPage>"), Text)
        Dim Options As New clsDocumentToTextOptions With {.InputDocument = "r.docx", .InputContent = Bytes}
        Dim Converter As New clsDocumentToText
        Converter.GetDocumentMarkdown(Options)
        Assert.True(Options.Success, Options.ErrorMessage)
        Assert.Contains("# Quarterly Report", Options.OutputText)
    End Sub

    <Fact>
    Public Sub PdfWrittenFromHtmlReadsBackThroughBothEngines()
        Dim PdfFile = MakePdf("<h1>Invoice</h1><p>Total due 42</p>")
        Dim Bytes = File.ReadAllBytes(PdfFile)
        For Each UseQuickPdf In {True, False}
            Dim Result = ToText(PdfFile, Bytes, Sub(O) O.PDFUseQPDF = UseQuickPdf)
            Assert.True(Result.Success, Result.ErrorMessage)
            Assert.Contains("Invoice", Result.OutputText)
            Assert.Contains("Total due 42", Result.OutputText)
        Next
        ' HTML to PDF writes the same way.
        Dim Other = Path.Combine(Folder, "other.pdf")
        Assert.True(New clsDocumentPDFToHTML().HTMLToPDF("<p>Second file</p>", Other))
        Assert.Contains("Second file", ToText(Other, File.ReadAllBytes(Other)).OutputText)
        ' Saving by file name alone writes that file.
        Dim ByName As New clsDocumentSaveAsPDFOptions With {.RenderHTML = True, .Html = "<p>Named</p>", .FileName = Path.Combine(Folder, "named.pdf")}
        Call New clsDocumentSaveAsPDF().Save(ByName)
        Assert.True(ByName.Success, ByName.Result)
        Assert.True(File.Exists(Path.Combine(Folder, "named.pdf")))
        ' PDF to HTML gives one page holding the text.
        Dim Pages = New clsDocumentPDFToHTML().PDFToHTML(PdfFile)
        Assert.Single(Pages)
        Assert.StartsWith("<!DOCTYPE", Pages(0))
        Assert.Contains("Total due 42", Pages(0))
        ' A page range open at its end, "3-", reads from page 3 to the last page.
        Dim LongPdf = MakePdf(String.Concat(Enumerable.Range(1, 250).Select(Function(N) $"<p>Row {N:000}</p>")))
        Dim FromThree = ToText(LongPdf, File.ReadAllBytes(LongPdf), Sub(O) O.PageRange = "3-")
        Assert.Contains("Row 250", FromThree.OutputText)
        Assert.DoesNotContain("Row 001", FromThree.OutputText)
    End Sub

    <Fact>
    Public Sub PdfFormDataListsEachNamedFieldWithItsValue()
        ' A form with a text field, a check box, a radio group, a combo box and a parent field with two children.
        Dim Objects As String() = {
            "<< /Type /Catalog /Pages 2 0 R /AcroForm << /Fields [4 0 R 5 0 R 6 0 R 7 0 R 10 0 R] >> >>",
            "<< /Type /Pages /Kids [3 0 R] /Count 1 >>",
            "<< /Type /Page /Parent 2 0 R /MediaBox [0 0 612 792] /Annots [4 0 R 5 0 R 8 0 R 9 0 R 10 0 R 11 0 R 12 0 R] >>",
            "<< /Type /Annot /Subtype /Widget /Rect [10 700 200 720] /P 3 0 R /FT /Tx /T (CustomerName) /V (Ann Lee) >>",
            "<< /Type /Annot /Subtype /Widget /Rect [10 670 30 690] /P 3 0 R /FT /Btn /T (Agree) /V /Yes /AS /Yes >>",
            "<< /FT /Btn /Ff 49152 /T (Shipping) /V /Express /Kids [8 0 R 9 0 R] >>",
            "<< /T (Address) /Kids [11 0 R 12 0 R] >>",
            "<< /Type /Annot /Subtype /Widget /Rect [10 640 30 660] /P 3 0 R /Parent 6 0 R /AS /Off /AP << /N << /Standard 13 0 R /Off 13 0 R >> >> >>",
            "<< /Type /Annot /Subtype /Widget /Rect [40 640 60 660] /P 3 0 R /Parent 6 0 R /AS /Express /AP << /N << /Express 13 0 R /Off 13 0 R >> >> >>",
            "<< /Type /Annot /Subtype /Widget /Rect [10 610 200 630] /P 3 0 R /FT /Ch /Ff 131072 /T (Country) /Opt [(UK) (US)] /V (UK) >>",
            "<< /Type /Annot /Subtype /Widget /Rect [10 580 200 600] /P 3 0 R /Parent 7 0 R /FT /Tx /T (Street) /V (1 Main St) >>",
            "<< /Type /Annot /Subtype /Widget /Rect [10 550 200 570] /P 3 0 R /Parent 7 0 R /FT /Tx /T (City) /V (Leeds) >>",
            "<< /Length 0 >>" & vbLf & "stream" & vbLf & vbLf & "endstream"}
        Dim Pdf As New StringBuilder("%PDF-1.4" & vbLf)
        Dim Offsets As New List(Of Integer)
        For i = 0 To Objects.Length - 1
            Offsets.Add(Pdf.Length)
            Pdf.Append($"{i + 1} 0 obj" & vbLf & Objects(i) & vbLf & "endobj" & vbLf)
        Next
        Dim XrefAt = Pdf.Length
        Pdf.Append($"xref" & vbLf & $"0 {Objects.Length + 1}" & vbLf & "0000000000 65535 f " & vbLf)
        For Each Offset In Offsets
            Pdf.Append(Offset.ToString("D10") & " 00000 n " & vbLf)
        Next
        Pdf.Append($"trailer << /Size {Objects.Length + 1} /Root 1 0 R >>" & vbLf & "startxref" & vbLf & XrefAt & vbLf & "%%EOF")
        Dim Bytes = Encoding.ASCII.GetBytes(Pdf.ToString)

        Dim AsText = ToText("form.pdf", Bytes, Sub(O) O.PDFFormData = True)
        Assert.True(AsText.Success, AsText.ErrorMessage)
        Dim Lines = AsText.OutputText.Split({vbCrLf}, StringSplitOptions.RemoveEmptyEntries)
        Assert.Equal({"Agree: True", "City: Leeds", "Country: UK", "CustomerName: Ann Lee", "Shipping: Express", "Street: 1 Main St"},
                     Lines.OrderBy(Function(L) L).ToArray)
        Dim AsJson = Newtonsoft.Json.Linq.JObject.Parse(ToText("form.pdf", Bytes, Sub(O)
                                                                                     O.PDFFormData = True
                                                                                     O.PDFFormAsJson = True
                                                                                 End Sub).OutputText)
        Assert.True(CBool(AsJson("Agree")))
        Assert.Equal("Express", CStr(AsJson("Shipping")))
    End Sub

    <Fact>
    Public Sub PasswordProtectedPdfNeedsItsPassword()
        Dim PdfFile = MakePdf("<p>Secret figures</p>", "pw1")
        Dim Bytes = File.ReadAllBytes(PdfFile)
        ' Both engines fail to open it, so the error of the second one is kept.
        Dim Without = ToText(PdfFile, Bytes, Sub(O) O.PDFUseQPDF = True)
        Assert.False(Without.Success)
        Assert.Contains("Could not open PDF document", Without.ErrorMessage)
        Dim WithPassword = ToText(PdfFile, Bytes, Sub(O) O.Password = "pw1")
        Assert.True(WithPassword.Success, WithPassword.ErrorMessage)
        Assert.Contains("Secret figures", WithPassword.OutputText)
    End Sub

    <Fact>
    Public Sub ExcelLookupReadsCellsRangesAndNamedRanges()
        ' The book is named by its full path, as a step's Excel-file setting names it.
        Dim Book = Path.Combine(Path.GetTempPath, $"stock-{Guid.NewGuid:N}.xlsx")
        MakeXlsx(Book)
        Dim Rows = {"Data" & vbTab & "B2" & vbTab & "%qty%", vbTab & "Fruits" & vbTab & "%fruits%", "Data" & vbTab & "A1:B{last}" & vbTab & "%all%",
                    "Data" & vbTab & "ZZ" & vbTab & "%bad%", "Nope" & vbTab & "A1" & vbTab & "%none%"}
        Dim Settings As New clsActionExcelLookup With {.ExcelFile = Book, .FieldAssignments = String.Join(ChrW(27), Rows)}
        Dim Result = New clsDocumentExcelLookup().Lookup(Settings)
        Assert.Equal("", Result.ErrorMessage)
        Assert.True(Result.Success)
        ' The unknown sheet adds no value; the bad cell name adds an empty one.
        Assert.Equal({"%qty%", "%fruits%", "%all%", "%bad%"}, Result.ReturnValues.Select(Function(V) V.Name).ToArray)
        Assert.Equal("5", Result.ReturnValues(0).Value)
        Assert.Contains("Apple", Result.ReturnValues(1).Value)
        Assert.Contains("Pear", Result.ReturnValues(1).Value)
        Assert.Contains("Pear", Result.ReturnValues(2).Value)
        Assert.Contains("Qty", Result.ReturnValues(2).Value)
        Assert.Equal("", Result.ReturnValues(3).Value)
        Assert.Contains(Result.Log, Function(L) L = "Error:Excel lookup failed. No Worksheet Nope")
        ' A missing workbook stops the lookup.
        File.Delete(Book)
        Dim Missing = New clsDocumentExcelLookup().Lookup(New clsActionExcelLookup With {.ExcelFile = "none"})
        Assert.StartsWith("Cannot lookup from Excel. File ", Missing.ErrorMessage)
    End Sub

    <Fact>
    Public Sub ExcelColumnsComeFromTheHeaderAndFirstDataRow()
        Dim Columns = New clsDocumentExcelReadColumns().ReadColumns(MakeXlsx(), "data", 1)
        Assert.Equal(2, Columns.Count)
        Assert.Equal(Tuple.Create("Fruit_Name", "String", "Apple"), Columns(0))
        Assert.Equal(Tuple.Create("Qty", "Int", "5"), Columns(1))
        Assert.Null(New clsDocumentExcelReadColumns().ReadColumns(MakeXlsx(), "Other"))
        ' Reading from cells with no names given keeps every column.
        Assert.Equal(2, New clsDocumentExcelReadColumns().ReadColumns(MakeXlsx(), "data", 1, True).Count)
        ' A heading row with no data row below it ends the search with no columns (on a task, so a hang fails).
        Dim HeadingOnly = Path.Combine(Folder, "heading.xlsx")
        Using Book As New XLWorkbook
            Book.AddWorksheet("Data").Cell("A1").Value = "Fruit Name"
            Book.SaveAs(HeadingOnly)
        End Using
        Dim Search = Threading.Tasks.Task.Run(Function() New clsDocumentExcelReadColumns().ReadColumns(HeadingOnly, "data", 1))
        Assert.True(Search.Wait(60000))
        Assert.Null(Search.Result)
    End Sub

    <Fact>
    Public Sub MergeFieldsAreListedFromWordDocuments()
        Dim Fields As New clsDocumentMergeGetFields
        Assert.Equal("FirstName" & vbTab & "City" & vbTab, Fields.GetFields(MakeDocx()))
        Assert.Equal("Error: File Not Found", Fields.GetFields(Path.Combine(Folder, "none.docx")))
        Dim TextFile = Path.Combine(Folder, "a.txt")
        File.WriteAllText(TextFile, "x")
        Assert.Equal("Error: Document not supported.", Fields.GetFields(TextFile))
    End Sub

    <Fact>
    Public Sub OutlookMessagesConvertBetweenMimeAndMsg()
        Dim Outlook As New clsDocumentOutlookToEML
        Dim MsgFile = Path.Combine(Folder, "order.msg")
        Assert.Equal(MsgFile, Outlook.SaveMessageFromMime(Mime(), MsgFile))
        Dim MsgBytes = File.ReadAllBytes(MsgFile)
        Dim FromMsg = Outlook.GetMimeBinary(MsgBytes)
        Assert.Contains("Subject: Order 77", FromMsg)
        Assert.Contains("bob@example.com", FromMsg)
        ' The .msg reads as text with its attachment's text after the body.
        Dim Result = ToText("order.msg", MsgBytes)
        Assert.True(Result.Success, Result.ErrorMessage)
        Assert.Equal("Order 77", Result.OutputSubject)
        Assert.Contains("Please ship order 77.", Result.OutputText)
        Assert.Contains("Attached delivery notes", Result.OutputText)
        ' A UTF-8 quoted-printable body reads back whole from the .msg.
        Outlook.SaveMessageFromMime(Mime().Replace("charset=us-ascii", "charset=utf-8" & vbCrLf & "Content-Transfer-Encoding: quoted-printable").Replace(
            "Please ship order 77.", "Gr=C3=BC=C3=9Fe aus Z=C3=BCrich =E2=80=93 Rechnung 5521 =C3=BCber 1.250,00 =E2=82=AC."), MsgFile)
        Dim Greeting As String = "Grüße aus Zürich – Rechnung 5521 über 1.250,00 €."
        Assert.Contains(Greeting, New clsMessage(Nothing, New clsAutomation) With {.Mime = Outlook.GetMime(MsgFile)}.BodyPlainText)
        Assert.Contains(Greeting.Replace("–", "-"), ToText("order.msg", File.ReadAllBytes(MsgFile)).OutputText)
        Dim EmlFile = Path.Combine(Folder, "order.eml")
        File.WriteAllText(EmlFile, Mime())
        Assert.Contains("Subject: Order 77", Outlook.GetMime(EmlFile))
        Assert.Equal("", Outlook.GetMime(Path.Combine(Folder, "none.eml")))
        Assert.Equal("Error: No mime text specified", Outlook.SaveMessageFromMime("", MsgFile))
    End Sub

    <Fact>
    Public Sub AttachmentTextIsAppendedToTheBody()
        Dim Append As New clsMessageAppendTextAttachments With {.AppendText = True, .ForKnowledgeBase = True, .DropAttachmentsAfter = True}
        Append.Mime = Mime("report.docx", "application/vnd.openxmlformats-officedocument.wordprocessingml.document", File.ReadAllBytes(MakeDocx()))
        Dim Body = Append.PlainTextBody
        ' Knowledge-base mode closes the body and each attachment's text as pages.
        Assert.True(Body.IndexOf("Please ship order 77.") < Body.IndexOf("<EndPage>"), Body)
        Assert.Contains("Costs fell on page two.", Body)
        Assert.EndsWith("<EndPage>", Body.Trim)
        Assert.True(Append.Changed)
        Assert.DoesNotContain("report.docx", Append.Mime)
        ' An HTML-only message keeps its body text in front of the attachment text.
        Dim Html As New clsMessageAppendTextAttachments With {.AppendText = True}
        Html.Mime = Mime().Replace("text/plain; charset=us-ascii" & vbCrLf & vbCrLf & "Please ship order 77.", "text/html; charset=us-ascii" & vbCrLf & vbCrLf & "<p>Please ship order 77.</p>")
        Assert.Contains("Please ship order 77.", Html.PlainTextBody)
        Assert.Contains("Attached delivery notes", Html.PlainTextBody)
        ' Without AppendText nothing is converted or changed.
        Dim Plain As New clsMessageAppendTextAttachments
        Plain.Mime = Mime()
        Assert.DoesNotContain("Attached delivery notes", Plain.PlainTextBody)
        Assert.False(Plain.Changed)
    End Sub

    <Fact>
    Public Sub KnowledgeStoreIngestsFilesAsMarkdown()
        Dim Store As New clsActionBuiltInKnowledgeStore
        Assert.Contains("# Quarterly Report", Store.FileContent(MakeDocx()))
        Dim HtmlFile = Path.Combine(Folder, "page.html")
        File.WriteAllText(HtmlFile, "<html><head><title>Help</title></head><body><h2>Returns</h2><p>Within 30 days.</p></body></html>")
        ' HTML and RTF files are converted, not taken as they are.
        Dim Html = Store.FileContent(HtmlFile)
        Assert.Contains("## Returns", Html)
        Assert.DoesNotContain("<h2>", Html)
        Dim RtfFile = Path.Combine(Folder, "note.rtf")
        File.WriteAllText(RtfFile, Rtf)
        Dim RtfText = Store.FileContent(RtfFile)
        Assert.Contains("Hello from RTF", RtfText)
        Assert.DoesNotContain("\rtf1", RtfText)
        Assert.Equal("", Store.FileContent(Path.Combine(Folder, "none.pdf")))
    End Sub

    <Fact>
    Public Sub PdfPagesRasterizeToOneImagePerPage()
        Dim Options As New clsDocumentSaveAsPDFOptions With {.RenderHTML = True, .Html = "<p>One</p>", .SaveTo = Path.Combine(Folder, "letter.pdf"), .PageSize = "Letter"}
        Call New clsDocumentSaveAsPDF().Save(Options)
        Dim Message As New clsMessage(Nothing, New clsAutomation)
        Dim Settings As New clsActionPDFConvert With {.ConvertTo = "png", .Resolution = "72"}
        Dim Files = New clsDocumentPDFToImage(Message).Rasterize(Settings, Options.SaveTo, Path.Combine(Folder, "out"))
        ' One image per page, named after the PDF, in the output folder.
        Dim Out = Path.Combine(Folder, "out")
        Assert.Equal({Path.Combine(Out, "letter.png")}, Files.ToArray)
        ' A width, or TIFF settings, take the other renderer, which names the file as given.
        Dim Sized As New clsActionPDFConvert With {.ConvertTo = "tiff", .Resolution = "72", .Width = 300, .TiffCompression = "Lzw"}
        Dim SizedFiles = New clsDocumentPDFToImage(Message).Rasterize(Sized, Options.SaveTo, Out, "scan.tiff")
        Assert.Equal({Path.Combine(Out, "scan.tiff")}, SizedFiles.ToArray)
        Assert.Equal({"letter.png", "scan.tiff"}, Directory.GetFiles(Out).Select(Function(F) Path.GetFileName(F)).OrderBy(Function(F) F))
        Assert.Equal(300, Drawing.Image.FromFile(SizedFiles(0)).Width)
        Assert.Empty(New clsDocumentPDFToImage(Message).Rasterize(Settings, Path.Combine(Folder, "none.pdf"), Folder))
    End Sub

    <Fact>
    Public Sub PdfPrintChecksThePrinterBeforePrinting()
        Dim PdfFile = MakePdf("<p>Print me</p>")
        Dim Printer As New clsDocumentPDFPrint
        Assert.Equal("Printer is invalid or not available", Printer.Print(PdfFile, "", "No Such Printer"))
        ' The same name again skips the check, so the print itself reports the missing printer.
        Assert.Contains("No Such Printer", Printer.Print(PdfFile, "", "No Such Printer"))
    End Sub

    <Fact>
    Public Sub OcrReadsTextFromAnImage()
        Dim Root = TGlobals.LocalSettings.ApplicationRoot & "Tesseract"
        If Not File.Exists(Path.Combine(Root, "tesseract.exe")) Then
            ' The program folder gets Debian's tesseract and its language data under the names the
            ' action starts.
            Directory.CreateDirectory(Root)
            Dim Data = Directory.GetDirectories("/usr/share/tesseract-ocr").Select(Function(D) Path.Combine(D, "tessdata")).First(Function(D) Directory.Exists(D))
            Process.Start("ln", $"-sfn /usr/bin/tesseract ""{Path.Combine(Root, "tesseract.exe")}""").WaitForExit()
            Process.Start("ln", $"-sfn ""{Data}"" ""{Path.Combine(Root, "tessdata")}""").WaitForExit()
        End If
        Dim ImageFile = Path.Combine(Folder, "scan.png")
        Using Image As New Bitmap(900, 200)
            Using Canvas = Graphics.FromImage(Image)
                Canvas.Clear(Color.White)
                Canvas.DrawString("INVOICE 4521", New Font(FontFamily.GenericSansSerif, 48), Brushes.Black, 20, 50)
            End Using
            Image.Save(ImageFile, Imaging.ImageFormat.Png)
        End Using
        Dim Ocr As New clsActionDocumentOCR With {.Psm = 6}
        Assert.True(Ocr.Execute(ImageFile), Ocr.ErrorMessage)
        Assert.Contains("INVOICE 4521", Ocr.OutputText)
        Assert.False(Ocr.Execute(Path.Combine(Folder, "none.png")))
        Assert.EndsWith("does not exist", Ocr.ErrorMessage)
    End Sub

End Class
