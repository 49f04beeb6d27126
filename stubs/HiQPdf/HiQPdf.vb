' Stand-in for HiQPdf (not served here). Laying HTML out on PDF pages, rendering PDF pages to images
' and printing are a renderer's and a printer's work, so this stand-in writes with PDFsharp a PDF that
' holds the HTML's text (page size, orientation, margins, open password, header and footer text as
' set), rasterizes to blank white images of each page's size, and prints by reporting the printer a
' readable PDF was sent to. Text extraction and PDF to HTML read the PDF's text with PdfPig.
Imports System.Drawing
Imports System.IO
Imports System.Text
Imports PdfSharp.Drawing
Imports PdfSharp.Fonts

Namespace HiQPdf

    Public Enum PdfPageOrientation
        Portrait
        Landscape
    End Enum

    Public Enum PdfTextHAlign
        Left
        Center
        Right
    End Enum

    Public Enum PdfTextExtractMode
        Normal
        FitToPage
    End Enum

    Public Enum RasterImageColorSpace
        Color
        Grayscale
    End Enum

    Public Enum ProxyProtocol
        Http
        HttpTunnel
        Socks5
    End Enum

    ''' <summary>Page sizes in points (1/72 inch), portrait.</summary>
    Public Class PdfPageSize
        Public Sub New(width As Single, height As Single)
            Me.Width = width
            Me.Height = height
        End Sub
        Public ReadOnly Property Width As Single
        Public ReadOnly Property Height As Single
        Public Shared ReadOnly A0 As New PdfPageSize(2384, 3370)
        Public Shared ReadOnly A1 As New PdfPageSize(1684, 2384)
        Public Shared ReadOnly A2 As New PdfPageSize(1191, 1684)
        Public Shared ReadOnly A3 As New PdfPageSize(842, 1191)
        Public Shared ReadOnly A4 As New PdfPageSize(595, 842)
        Public Shared ReadOnly A5 As New PdfPageSize(420, 595)
        Public Shared ReadOnly A6 As New PdfPageSize(298, 420)
        Public Shared ReadOnly A7 As New PdfPageSize(210, 298)
        Public Shared ReadOnly A8 As New PdfPageSize(147, 210)
        Public Shared ReadOnly A9 As New PdfPageSize(105, 147)
        Public Shared ReadOnly A10 As New PdfPageSize(74, 105)
        Public Shared ReadOnly B0 As New PdfPageSize(2835, 4008)
        Public Shared ReadOnly B1 As New PdfPageSize(2004, 2835)
        Public Shared ReadOnly B2 As New PdfPageSize(1417, 2004)
        Public Shared ReadOnly B3 As New PdfPageSize(1001, 1417)
        Public Shared ReadOnly B4 As New PdfPageSize(709, 1001)
        Public Shared ReadOnly B5 As New PdfPageSize(499, 709)
        Public Shared ReadOnly ArchA As New PdfPageSize(648, 864)
        Public Shared ReadOnly ArchB As New PdfPageSize(864, 1296)
        Public Shared ReadOnly ArchC As New PdfPageSize(1296, 1728)
        Public Shared ReadOnly ArchD As New PdfPageSize(1728, 2592)
        Public Shared ReadOnly ArchE As New PdfPageSize(2592, 3456)
        Public Shared ReadOnly Flsa As New PdfPageSize(612, 936)
        Public Shared ReadOnly HalfLetter As New PdfPageSize(396, 612)
        Public Shared ReadOnly Ledger As New PdfPageSize(1224, 792)
        Public Shared ReadOnly Legal As New PdfPageSize(612, 1008)
        Public Shared ReadOnly Letter As New PdfPageSize(612, 792)
        Public Shared ReadOnly Letter11x17 As New PdfPageSize(792, 1224)
        Public Shared ReadOnly Note As New PdfPageSize(540, 720)
    End Class

    Public Class PdfMargins
        Public Sub New(allMargins As Single)
            Left = allMargins : Right = allMargins : Top = allMargins : Bottom = allMargins
        End Sub
        Public Property Left As Single
        Public Property Right As Single
        Public Property Top As Single
        Public Property Bottom As Single
    End Class

    Public Class PdfSecurity
        Public Property OpenPassword As String = ""
    End Class

    ''' <summary>Kept for the caller; the stand-in writes no table of contents.</summary>
    Public Class PdfTableOfContents
        Public Property TocEntriesForHeadingTags As Boolean
        Public Property TableStyle As String = ""
    End Class

    Public MustInherit Class PdfPageElement
    End Class

    ''' <summary>HTML placed in a header or footer; the stand-in draws its text.</summary>
    Public Class PdfHtml
        Inherits PdfPageElement
        Public Sub New(x As Single, y As Single, width As Single, height As Single, htmlCode As String, baseUrl As String)
            Me.X = x : Me.Y = y : Me.Width = width : Me.Height = height
            Me.HtmlCode = htmlCode
        End Sub
        Friend ReadOnly X, Y, Width, Height As Single
        Friend ReadOnly HtmlCode As String
        Public Property FitDestHeight As Boolean
    End Class

    ''' <summary>Text placed in a header or footer; {CrtPage} and {PageCount} are filled in per page.</summary>
    Public Class PdfText
        Inherits PdfPageElement
        Public Sub New(x As Single, y As Single, text As String, font As Font)
            Me.X = x : Me.Y = y
            Me.Text = text
            Me.Font = font
        End Sub
        Friend ReadOnly X, Y As Single
        Friend ReadOnly Text As String
        Friend ReadOnly Font As Font
        Public Property HorizontalAlign As PdfTextHAlign
        Public Property EmbedSystemFont As Boolean
        Public Property ForeColor As Color = Color.Black
    End Class

    Public MustInherit Class PdfPageArea
        Friend ReadOnly Elements As New List(Of PdfPageElement)
        Public Property Enabled As Boolean
        Public Property Height As Single
        Public Sub Layout(element As PdfPageElement)
            Elements.Add(element)
        End Sub
    End Class

    Public Class PdfDocumentHeader
        Inherits PdfPageArea
    End Class

    Public Class PdfDocumentFooter
        Inherits PdfPageArea
    End Class

    Public Class PdfDocumentControl
        Public Property PageSize As PdfPageSize = PdfPageSize.A4
        Public Property PageOrientation As PdfPageOrientation
        Public Property Margins As New PdfMargins(0)
        Public ReadOnly Property Security As New PdfSecurity
        Public Property FontEmbedding As Boolean
        Public ReadOnly Property TableOfContents As New PdfTableOfContents
        Public ReadOnly Property Header As New PdfDocumentHeader
        Public ReadOnly Property Footer As New PdfDocumentFooter
    End Class

    Public Class ProxyOptions
        Public Property Host As String = ""
        Public Property Port As Integer
        Public Property Username As String = ""
        Public Property Password As String = ""
        Public Property Protocol As ProxyProtocol
    End Class

    Public Class HtmlToPdf
        ''' <summary>Takes no serial number: the stand-in works the same without one.</summary>
        Public Property SerialNumber As String = ""
        Public ReadOnly Property Document As New PdfDocumentControl
        Public ReadOnly Property Proxy As New ProxyOptions

        Public Sub ConvertHtmlToFile(htmlCode As String, baseUrl As String, pdfFile As String)
            PdfWriter.Write(HtmlText.ToText(htmlCode), Document, pdfFile)
        End Sub

        Public Sub ConvertUrlToFile(url As String, pdfFile As String)
            Dim Handler As New Net.Http.HttpClientHandler
            If Not String.IsNullOrEmpty(Proxy.Host) Then
                If Proxy.Protocol = ProxyProtocol.Socks5 Then Throw New NotSupportedException("SOCKS proxies are not supported.")
                Dim WebProxy As New Net.WebProxy(Proxy.Host, Proxy.Port)
                If Not String.IsNullOrEmpty(Proxy.Username) Then WebProxy.Credentials = New Net.NetworkCredential(Proxy.Username, Proxy.Password)
                Handler.Proxy = WebProxy
                Handler.UseProxy = True
            End If
            Using Client As New Net.Http.HttpClient(Handler)
                ConvertHtmlToFile(Client.GetStringAsync(url).GetAwaiter.GetResult, url, pdfFile)
            End Using
        End Sub
    End Class

    Public Class PdfTextExtract
        Public Property SerialNumber As String = ""
        Public Property UserPassword As String = ""
        Public Property TextExtractMode As PdfTextExtractMode
        ''' <summary>Pages are separated by a form feed when set, by a line break otherwise.</summary>
        Public Property PageBreaksEnabled As Boolean

        Public Function ExtractText(pdfData As Byte()) As String
            Return ExtractText(pdfData, 1, 0)
        End Function

        ''' <summary>Pages fromPage to toPage (1-based; toPage 0 is the last page).</summary>
        Public Function ExtractText(pdfData As Byte(), fromPage As Integer, toPage As Integer) As String
            Dim Pages As New List(Of String)
            Using Pdf = PdfReader.Open(pdfData, UserPassword)
                For Number As Integer = Math.Max(fromPage, 1) To If(toPage <= 0, Pdf.NumberOfPages, Math.Min(toPage, Pdf.NumberOfPages))
                    Dim Page = Pdf.GetPage(Number)
                    If TextExtractMode = PdfTextExtractMode.FitToPage Then
                        Pages.Add(PdfReader.LayoutText(Page))
                    Else
                        Pages.Add(UglyToad.PdfPig.DocumentLayoutAnalysis.TextExtractor.ContentOrderTextExtractor.GetText(Page))
                    End If
                Next
            End Using
            Return String.Join(If(PageBreaksEnabled, ChrW(12).ToString, vbCrLf), Pages)
        End Function
    End Class

    Public Class PdfPageHtmlCode
        Friend Sub New(Code As String)
            HtmlCode = Code
        End Sub
        Public ReadOnly Property HtmlCode As String
    End Class

    Public Class PdfToHtml
        Public Property SerialNumber As String = ""
        Public Property UserPassword As String = ""

        ''' <summary>One HTML page per PDF page, fromPage to toPage (1-based; toPage 0 is the last page), holding the page's text lines.</summary>
        Public Function ConvertToHtml(pdfFile As String, fromPage As Integer, toPage As Integer) As PdfPageHtmlCode()
            Dim Result As New List(Of PdfPageHtmlCode)
            Using Pdf = PdfReader.Open(File.ReadAllBytes(pdfFile), UserPassword)
                For Number As Integer = Math.Max(fromPage, 1) To If(toPage <= 0, Pdf.NumberOfPages, Math.Min(toPage, Pdf.NumberOfPages))
                    Dim Html As New StringBuilder("<!DOCTYPE html>" & vbCrLf & "<html><head><meta charset=""utf-8""></head><body>" & vbCrLf)
                    For Each Line In PdfReader.LayoutText(Pdf.GetPage(Number)).Split({vbCrLf}, StringSplitOptions.RemoveEmptyEntries)
                        Html.Append("<p>").Append(Net.WebUtility.HtmlEncode(Line)).Append("</p>").Append(vbCrLf)
                    Next
                    Html.Append("</body></html>")
                    Result.Add(New PdfPageHtmlCode(Html.ToString))
                Next
            End Using
            Return Result.ToArray
        End Function
    End Class

    Public Class PdfPageRasterImage
        Implements IDisposable
        Friend Sub New(PageNumber As Integer, Image As Image)
            PdfPageNumber = PageNumber
            ImageObject = Image
        End Sub
        Public ReadOnly Property PdfPageNumber As Integer
        Public ReadOnly Property ImageObject As Image
        Public Sub Dispose() Implements IDisposable.Dispose
            ImageObject.Dispose()
        End Sub
    End Class

    Public Class PdfPageRasterizedParams
        Friend Sub New(Image As PdfPageRasterImage)
            PdfPageRasterImage = Image
        End Sub
        Public ReadOnly Property PdfPageRasterImage As PdfPageRasterImage
    End Class

    Public Delegate Sub PdfPageRasterizedDelegate(eventParams As PdfPageRasterizedParams)

    Public Class PdfRasterizer
        Public Property SerialNumber As String = ""
        Public Property DPI As Integer = 96
        ''' <summary>Kept for the caller; blank white pages look the same in either colour space.</summary>
        Public Property ColorSpace As RasterImageColorSpace
        Public Property UserPassword As String = ""
        Public Event PdfPageRasterizedEvent As PdfPageRasterizedDelegate

        Public Sub RaisePageRasterizedEvent(pdfFile As String)
            RaisePageRasterizedEvent(pdfFile, 1, 0)
        End Sub

        ''' <summary>Raises the event once per page, fromPage to toPage (1-based; toPage 0 is the last page), with a blank white image of the page's size at DPI.</summary>
        Public Sub RaisePageRasterizedEvent(pdfFile As String, fromPage As Integer, toPage As Integer)
            Dim Resolution As Integer = If(DPI > 0, DPI, 96)
            Using Pdf = PdfReader.Open(File.ReadAllBytes(pdfFile), UserPassword)
                For Number As Integer = Math.Max(fromPage, 1) To If(toPage <= 0, Pdf.NumberOfPages, Math.Min(toPage, Pdf.NumberOfPages))
                    Dim Page = Pdf.GetPage(Number)
                    Dim Image As New Bitmap(Math.Max(CInt(Page.Width * Resolution / 72), 1), Math.Max(CInt(Page.Height * Resolution / 72), 1))
                    Image.SetResolution(Resolution, Resolution)
                    Using Canvas = Graphics.FromImage(Image)
                        Canvas.Clear(Color.White)
                    End Using
                    RaiseEvent PdfPageRasterizedEvent(New PdfPageRasterizedParams(New PdfPageRasterImage(Number, Image)))
                Next
            End Using
        End Sub
    End Class

    Public Class PdfPrinterSettings
        Public Property PrinterName As String = ""
        ''' <summary>True when a printer of that name is installed on this machine.</summary>
        Public ReadOnly Property IsValid As Boolean
            Get
                For Each Installed As String In Printing.PrinterSettings.InstalledPrinters
                    If String.Equals(Installed, PrinterName, StringComparison.OrdinalIgnoreCase) Then Return True
                Next
                Return False
            End Get
        End Property
    End Class

    Public Class PdfPrinter
        Public Property SerialNumber As String = ""
        Public Property SilentPrinting As Boolean
        Public ReadOnly Property PageSettings As New Printing.PageSettings
        Public ReadOnly Property PrinterSettings As New PdfPrinterSettings
        Public Property UserPassword As String = ""

        ''' <summary>Opens the PDF (with UserPassword) and reports, through Trace, the printer its pages were sent to.</summary>
        Public Sub PrintPdf(pdfFile As String)
            Using Pdf = PdfReader.Open(File.ReadAllBytes(pdfFile), UserPassword)
                If Not PrinterSettings.IsValid Then Throw New InvalidOperationException($"Printer '{PrinterSettings.PrinterName}' is not available.")
                Trace.WriteLine($"Printed {Pdf.NumberOfPages} page(s) of {pdfFile} to printer {PrinterSettings.PrinterName}")
            End Using
        End Sub
    End Class

    Friend Module PdfReader
        Function Open(Data As Byte(), Password As String) As UglyToad.PdfPig.PdfDocument
            Try
                Dim Options As New UglyToad.PdfPig.ParsingOptions
                If Not String.IsNullOrEmpty(Password) Then Options.Password = Password
                Return UglyToad.PdfPig.PdfDocument.Open(Data, Options)
            Catch ex As Exception
                Throw New IOException($"Could not open PDF document: {ex.Message}", ex)
            End Try
        End Function

        ''' <summary>The page's words as lines, top to bottom and left to right.</summary>
        Function LayoutText(Page As UglyToad.PdfPig.Content.Page) As String
            Dim Lines As New List(Of List(Of UglyToad.PdfPig.Content.Word))
            For Each Word In Page.GetWords().OrderByDescending(Function(W) W.BoundingBox.Bottom)
                Dim Line = Lines.FirstOrDefault(Function(L) Math.Abs(L(0).BoundingBox.Bottom - Word.BoundingBox.Bottom) < Math.Max(Word.BoundingBox.Height, 1) / 2)
                If Line Is Nothing Then
                    Lines.Add(New List(Of UglyToad.PdfPig.Content.Word) From {Word})
                Else
                    Line.Add(Word)
                End If
            Next
            Return String.Join(vbCrLf, Lines.Select(Function(L) String.Join(" ", L.OrderBy(Function(W) W.BoundingBox.Left).Select(Function(W) W.Text))))
        End Function
    End Module

    Friend Module HtmlText
        ''' <summary>The visible text of the HTML, one line per block element, table cells split by tabs.</summary>
        Function ToText(Html As String) As String
            Dim Parsed = New AngleSharp.Html.Parser.HtmlParser().ParseDocument(If(Html, ""))
            Dim Output As New StringBuilder
            If Parsed.Body IsNot Nothing Then Walk(Parsed.Body, Output)
            Dim Lines = Output.ToString.Split(ControlChars.Lf).Select(Function(L) L.Trim)
            Return RegularExpressions.Regex.Replace(String.Join(vbCrLf, Lines), "(\r\n){3,}", vbCrLf & vbCrLf).Trim
        End Function

        Private Sub Walk(Parent As AngleSharp.Dom.INode, Output As StringBuilder)
            For Each Node In Parent.ChildNodes
                If Node.NodeType = AngleSharp.Dom.NodeType.Text Then
                    Output.Append(RegularExpressions.Regex.Replace(Node.TextContent, "\s+", " "))
                ElseIf Node.NodeType = AngleSharp.Dom.NodeType.Element Then
                    Select Case Node.NodeName.ToLowerInvariant
                        Case "script", "style", "head", "title"
                        Case "br"
                            Output.Append(vbLf)
                        Case "td", "th"
                            Walk(Node, Output)
                            Output.Append(vbTab)
                        Case "p", "div", "h1", "h2", "h3", "h4", "h5", "h6", "li", "tr", "table", "ul", "ol", "pre", "blockquote", "section", "article", "header", "footer", "hr"
                            Output.Append(vbLf)
                            Walk(Node, Output)
                            Output.Append(vbLf)
                        Case Else
                            Walk(Node, Output)
                    End Select
                End If
            Next
        End Sub
    End Module

    Friend Module PdfWriter
        Private ReadOnly FontLock As New Object

        ''' <summary>Writes the text on pages of the document's size and orientation within its margins, with header and footer text on each page.</summary>
        Sub Write(Text As String, Settings As PdfDocumentControl, PdfFile As String)
            UseSystemFonts()
            Dim PageWidth As Double = If(Settings.PageOrientation = PdfPageOrientation.Landscape, Settings.PageSize.Height, Settings.PageSize.Width)
            Dim PageHeight As Double = If(Settings.PageOrientation = PdfPageOrientation.Landscape, Settings.PageSize.Width, Settings.PageSize.Height)
            Dim HeaderHeight As Double = If(Settings.Header.Enabled, Settings.Header.Height, 0)
            Dim FooterHeight As Double = If(Settings.Footer.Enabled, Settings.Footer.Height, 0)
            Dim Left As Double = Settings.Margins.Left
            Dim Width As Double = Math.Max(PageWidth - Settings.Margins.Left - Settings.Margins.Right, 20)
            Dim Top As Double = Settings.Margins.Top + HeaderHeight
            Dim Bottom As Double = PageHeight - Settings.Margins.Bottom - FooterHeight
            Dim BodyFont As New XFont("Arial", 10)
            Using Document As New PdfSharp.Pdf.PdfDocument
                Dim Pages As New List(Of PdfSharp.Pdf.PdfPage)
                Dim Page As PdfSharp.Pdf.PdfPage = Nothing
                Dim Canvas As XGraphics = Nothing
                Dim Y As Double = Bottom
                Dim LineHeight As Double = BodyFont.GetHeight
                For Each Paragraph In If(Text, "").Replace(vbCr, "").Split(ControlChars.Lf)
                    For Each Line In WrapLine(Paragraph, BodyFont, Width)
                        If Canvas Is Nothing OrElse Y + LineHeight > Bottom Then
                            Canvas?.Dispose()
                            Page = Document.AddPage()
                            Page.Width = XUnit.FromPoint(PageWidth)
                            Page.Height = XUnit.FromPoint(PageHeight)
                            Pages.Add(Page)
                            Canvas = XGraphics.FromPdfPage(Page)
                            Y = Top
                        End If
                        Canvas.DrawString(Line, BodyFont, XBrushes.Black, New XRect(Left, Y, Width, LineHeight), XStringFormats.TopLeft)
                        Y += LineHeight
                    Next
                Next
                Canvas?.Dispose()
                For Index As Integer = 0 To Pages.Count - 1
                    Using PageCanvas = XGraphics.FromPdfPage(Pages(Index))
                        If Settings.Header.Enabled Then DrawArea(PageCanvas, Settings.Header, Left, Settings.Margins.Top, Width, Index + 1, Pages.Count)
                        If Settings.Footer.Enabled Then DrawArea(PageCanvas, Settings.Footer, Left, Bottom, Width, Index + 1, Pages.Count)
                    End Using
                Next
                If Not String.IsNullOrEmpty(Settings.Security.OpenPassword) Then Document.SecuritySettings.UserPassword = Settings.Security.OpenPassword
                Document.Save(PdfFile)
            End Using
        End Sub

        Private Sub DrawArea(Canvas As XGraphics, Area As PdfPageArea, Left As Double, Top As Double, Width As Double, PageNumber As Integer, PageCount As Integer)
            For Each Element In Area.Elements
                If TypeOf Element Is PdfHtml Then
                    Dim Html = DirectCast(Element, PdfHtml)
                    Dim AreaFont As New XFont("Arial", 8)
                    Dim Y As Double = Top + Html.Y
                    For Each Line In HtmlText.ToText(Html.HtmlCode).Split({vbCrLf}, StringSplitOptions.RemoveEmptyEntries)
                        If Y + AreaFont.GetHeight > Top + Area.Height Then Exit For
                        Canvas.DrawString(Line, AreaFont, XBrushes.Black, New XRect(Left + Html.X, Y, Width, AreaFont.GetHeight), XStringFormats.TopLeft)
                        Y += AreaFont.GetHeight
                    Next
                ElseIf TypeOf Element Is PdfText Then
                    Dim Item = DirectCast(Element, PdfText)
                    Dim Line As String = Item.Text.Replace("{CrtPage}", PageNumber.ToString).Replace("{PageCount}", PageCount.ToString)
                    Dim AreaFont As New XFont("Arial", If(Item.Font IsNot Nothing, Item.Font.SizeInPoints, 8))
                    Dim Format As XStringFormat = If(Item.HorizontalAlign = PdfTextHAlign.Right, XStringFormats.TopRight, If(Item.HorizontalAlign = PdfTextHAlign.Center, XStringFormats.TopCenter, XStringFormats.TopLeft))
                    Canvas.DrawString(Line, AreaFont, New XSolidBrush(XColor.FromArgb(Item.ForeColor.ToArgb)), New XRect(Left + Item.X, Top + Item.Y, Width - Item.X, AreaFont.GetHeight), Format)
                End If
            Next
        End Sub

        Private Function WrapLine(Paragraph As String, Font As XFont, Width As Double) As List(Of String)
            Dim Lines As New List(Of String)
            Dim Current As String = ""
            Using Measure = XGraphics.CreateMeasureContext(New XSize(Width, 1000), XGraphicsUnit.Point, XPageDirection.Downwards)
                For Each Word In Paragraph.Replace(vbTab, "    ").Split(" "c)
                    Dim Candidate As String = If(Current.Length = 0, Word, Current & " " & Word)
                    If Current.Length > 0 AndAlso Measure.MeasureString(Candidate, Font).Width > Width Then
                        Lines.Add(Current)
                        Current = Word
                    Else
                        Current = Candidate
                    End If
                Next
            End Using
            Lines.Add(Current)
            Return Lines
        End Function

        ''' <summary>PDFsharp's core build finds no fonts by itself off Windows: every face maps to a sans-serif TrueType file of this machine.</summary>
        Private Sub UseSystemFonts()
            SyncLock FontLock
                If GlobalFontSettings.FontResolver Is Nothing Then GlobalFontSettings.FontResolver = New SystemFontResolver
            End SyncLock
        End Sub

        Private Class SystemFontResolver
            Implements IFontResolver

            Private Shared ReadOnly Regular As String() = {"arial.ttf", "DejaVuSans.ttf", "LiberationSans-Regular.ttf"}
            Private Shared ReadOnly BoldFaces As String() = {"arialbd.ttf", "DejaVuSans-Bold.ttf", "LiberationSans-Bold.ttf"}

            Public Function ResolveTypeface(familyName As String, bold As Boolean, italic As Boolean) As FontResolverInfo Implements IFontResolver.ResolveTypeface
                Dim FontFile As String = Nothing
                If bold Then FontFile = FindFont(BoldFaces)
                If FontFile Is Nothing Then FontFile = FindFont(Regular)
                If FontFile Is Nothing Then Throw New FileNotFoundException("No TrueType sans-serif font (Arial, DejaVu Sans or Liberation Sans) was found on this machine.")
                Return New FontResolverInfo(FontFile)
            End Function

            Public Function GetFont(faceName As String) As Byte() Implements IFontResolver.GetFont
                Return File.ReadAllBytes(faceName)
            End Function

            Private Shared Function FindFont(Names As String()) As String
                Dim Folders As New List(Of String) From {Environment.GetFolderPath(Environment.SpecialFolder.Fonts), "/usr/share/fonts", "/usr/local/share/fonts"}
                For Each Name In Names
                    For Each Folder In Folders.Where(Function(F) Not String.IsNullOrEmpty(F) AndAlso Directory.Exists(F))
                        Dim Found = Directory.EnumerateFiles(Folder, Name, SearchOption.AllDirectories).FirstOrDefault
                        If Found IsNot Nothing Then Return Found
                    Next
                Next
                Return Nothing
            End Function
        End Class
    End Module

End Namespace
