' Stand-in for GemBox.Document (not served here): Word files are read with DocumentFormat.OpenXml,
' ODT from its content.xml, RTF through RtfPipe, MHT through MimeKit and PDF through PdfPig into a
' plain model of headings, paragraphs, list items and tables; saving writes text or simple HTML.
' Pages are split at the document's explicit page breaks (laying text out on pages is a renderer's
' work), PDF files keep their own pages.
Imports System.IO
Imports System.IO.Compression
Imports System.Text
Imports System.Xml.Linq
Imports DocumentFormat.OpenXml.Packaging
Imports W = DocumentFormat.OpenXml.Wordprocessing

Namespace GemBox.Document

    Public NotInheritable Class ComponentInfo
        ''' <summary>Takes no key: the stand-in works the same without one.</summary>
        Public Shared Sub SetLicense(serialKey As String)
        End Sub
    End Class

    Public Enum HtmlType
        Html
    End Enum

    Public MustInherit Class LoadOptions
    End Class

    Public Class DocxLoadOptions
        Inherits LoadOptions
        Public Property Password As String
        Public Property PreserveUnsupportedFeatures As Boolean
    End Class

    Public Class OdtLoadOptions
        Inherits LoadOptions
    End Class

    Public Class PdfLoadOptions
        Inherits LoadOptions
        Public Property Password As String
    End Class

    Public MustInherit Class SaveOptions
        Public Shared ReadOnly Property TxtDefault As SaveOptions
            Get
                Return New TxtSaveOptions
            End Get
        End Property
    End Class

    Friend Class TxtSaveOptions
        Inherits SaveOptions
    End Class

    Public Class HtmlSaveOptions
        Inherits SaveOptions
        Public Property EmbedImages As Boolean
        Public Property IgnoreStyles As Boolean
        Public Property KeepImageLinks As Boolean
        Public Property UseSemanticElements As Boolean
        Public Property UseContentIdHeaders As Boolean
        Public Property HtmlType As HtmlType
        Public Property Encoding As Encoding = Encoding.UTF8
    End Class

    Friend Enum BlockKind
        Paragraph
        Heading
        ListItem
        Table
    End Enum

    Friend Class Block
        Public Kind As BlockKind
        Public Level As Integer
        Public Text As String = ""
        Public Rows As New List(Of List(Of String))
    End Class

    Public Class DocumentModel
        Friend ReadOnly PageBlocks As New List(Of List(Of Block)) From {New List(Of Block)}
        Friend ReadOnly FieldInstructions As New List(Of String)

        Public Shared Function Load(path As String) As DocumentModel
            Return Load(New MemoryStream(File.ReadAllBytes(path)))
        End Function

        ''' <summary>The format is told from the content.</summary>
        Public Shared Function Load(stream As Stream) As DocumentModel
            Dim Bytes = ReadAll(stream)
            If Bytes.Length >= 4 AndAlso Bytes(0) = &H50 AndAlso Bytes(1) = &H4B Then
                Using Zip As New ZipArchive(New MemoryStream(Bytes), ZipArchiveMode.Read)
                    If Zip.GetEntry("content.xml") IsNot Nothing Then Return LoadOdt(Bytes)
                End Using
                Return LoadWord(Bytes)
            End If
            Dim Head As String = Encoding.ASCII.GetString(Bytes, 0, Math.Min(Bytes.Length, 4096))
            If Head.StartsWith("{\rtf") Then
                Return FromHtml(RtfPipe.Rtf.ToHtml(Encoding.Default.GetString(Bytes)))
            End If
            If Head.IndexOf("MIME-Version", StringComparison.OrdinalIgnoreCase) >= 0 OrElse Head.IndexOf("Content-Type", StringComparison.OrdinalIgnoreCase) >= 0 Then
                Dim Message = MimeKit.MimeMessage.Load(New MemoryStream(Bytes))
                Return FromHtml(If(Message.HtmlBody, Net.WebUtility.HtmlEncode(If(Message.TextBody, ""))))
            End If
            If Bytes.Length >= 4 AndAlso Bytes(0) = &HD0 AndAlso Bytes(1) = &HCF Then
                Throw New NotSupportedException("Word 97-2003 binary documents are not supported.")
            End If
            Throw New NotSupportedException("The document format is not recognised.")
        End Function

        Public Shared Function Load(stream As Stream, options As LoadOptions) As DocumentModel
            If TypeOf options Is PdfLoadOptions Then Return LoadPdf(ReadAll(stream), DirectCast(options, PdfLoadOptions).Password)
            If TypeOf options Is OdtLoadOptions Then Return LoadOdt(ReadAll(stream))
            Return LoadWord(ReadAll(stream))
        End Function

        Private Shared Function ReadAll(stream As Stream) As Byte()
            Using Copy As New MemoryStream
                stream.CopyTo(Copy)
                Return Copy.ToArray
            End Using
        End Function

        Private Sub Add(Item As Block)
            PageBlocks(PageBlocks.Count - 1).Add(Item)
        End Sub

        Private Sub NewPage()
            PageBlocks.Add(New List(Of Block))
        End Sub

        Private Shared Function LoadWord(Bytes As Byte()) As DocumentModel
            Dim Model As New DocumentModel
            Using Word = WordprocessingDocument.Open(New MemoryStream(Bytes), False)
                Dim Body = Word.MainDocumentPart.Document.Body
                Model.ReadWordElements(Body.ChildElements)
                ' Field codes, simple and complex, in document order.
                For Each Simple In Body.Descendants(Of W.SimpleField)()
                    Model.FieldInstructions.Add(If(Simple.Instruction?.Value, ""))
                Next
                Dim Code As StringBuilder = Nothing
                For Each Element In Body.Descendants()
                    If TypeOf Element Is W.FieldChar Then
                        Dim CharType = DirectCast(Element, W.FieldChar).FieldCharType?.Value
                        If CharType = W.FieldCharValues.Begin Then
                            Code = New StringBuilder
                        ElseIf Code IsNot Nothing Then
                            Model.FieldInstructions.Add(Code.ToString)
                            Code = Nothing
                        End If
                    ElseIf TypeOf Element Is W.FieldCode AndAlso Code IsNot Nothing Then
                        Code.Append(Element.InnerText)
                    End If
                Next
            End Using
            Return Model
        End Function

        Private Sub ReadWordElements(Elements As IEnumerable(Of DocumentFormat.OpenXml.OpenXmlElement))
            For Each Element In Elements
                If TypeOf Element Is W.Paragraph Then
                    ReadWordParagraph(DirectCast(Element, W.Paragraph))
                ElseIf TypeOf Element Is W.Table Then
                    Dim TableBlock As New Block With {.Kind = BlockKind.Table}
                    For Each Row In Element.Elements(Of W.TableRow)()
                        TableBlock.Rows.Add(Row.Elements(Of W.TableCell)().Select(Function(C) String.Join(" ", C.Elements(Of W.Paragraph)().Select(Function(P) P.InnerText))).ToList)
                    Next
                    Add(TableBlock)
                ElseIf TypeOf Element Is W.SdtBlock Then
                    Dim Content = DirectCast(Element, W.SdtBlock).SdtContentBlock
                    If Content IsNot Nothing Then ReadWordElements(Content.ChildElements)
                End If
            Next
        End Sub

        Private Sub ReadWordParagraph(Paragraph As W.Paragraph)
            Dim Properties = Paragraph.ParagraphProperties
            If Properties?.PageBreakBefore IsNot Nothing Then NewPage()
            Dim Kind As BlockKind = BlockKind.Paragraph
            Dim Level As Integer = 0
            Dim Style As String = If(Properties?.ParagraphStyleId?.Val?.Value, "")
            If Style.StartsWith("Heading", StringComparison.OrdinalIgnoreCase) AndAlso Integer.TryParse(Style.Substring(7), Level) Then
                Kind = BlockKind.Heading
            ElseIf Style.Equals("Title", StringComparison.OrdinalIgnoreCase) Then
                Kind = BlockKind.Heading
                Level = 1
            ElseIf Properties?.NumberingProperties IsNot Nothing Then
                Kind = BlockKind.ListItem
            End If
            Dim Text As New StringBuilder
            For Each Element In Paragraph.Descendants()
                If TypeOf Element Is W.Text Then
                    Text.Append(Element.InnerText)
                ElseIf TypeOf Element Is W.TabChar Then
                    Text.Append(vbTab)
                ElseIf TypeOf Element Is W.Break Then
                    If DirectCast(Element, W.Break).Type?.Value = W.BreakValues.Page Then
                        ' Text before the break stays on this page, the rest starts the next one.
                        If Text.Length > 0 Then Add(New Block With {.Kind = Kind, .Level = Level, .Text = Text.ToString})
                        Text.Clear()
                        NewPage()
                    Else
                        Text.Append(vbCrLf)
                    End If
                End If
            Next
            Add(New Block With {.Kind = Kind, .Level = Level, .Text = Text.ToString})
            If Properties?.SectionProperties IsNot Nothing Then NewPage()
        End Sub

        Private Shared Function LoadOdt(Bytes As Byte()) As DocumentModel
            Dim Model As New DocumentModel
            Using Zip As New ZipArchive(New MemoryStream(Bytes), ZipArchiveMode.Read)
                Using Content = Zip.GetEntry("content.xml").Open()
                    Dim Xml = XDocument.Load(Content)
                    Dim OfficeNs As XNamespace = "urn:oasis:names:tc:opendocument:xmlns:office:1.0"
                    Dim Body = Xml.Root.Element(OfficeNs + "body")
                    If Body IsNot Nothing Then Model.ReadOdtElements(Body.Elements, False)
                End Using
            End Using
            Return Model
        End Function

        Private Shared ReadOnly TextNs As XNamespace = "urn:oasis:names:tc:opendocument:xmlns:text:1.0"
        Private Shared ReadOnly TableNs As XNamespace = "urn:oasis:names:tc:opendocument:xmlns:table:1.0"

        Private Sub ReadOdtElements(Elements As IEnumerable(Of XElement), InList As Boolean)
            For Each Element In Elements
                If Element.Name = TextNs + "h" Then
                    Dim Level As Integer = 1
                    Integer.TryParse(CStr(Element.Attribute(TextNs + "outline-level")), Level)
                    Add(New Block With {.Kind = BlockKind.Heading, .Level = Math.Max(Level, 1), .Text = OdtText(Element)})
                ElseIf Element.Name = TextNs + "p" Then
                    Add(New Block With {.Kind = If(InList, BlockKind.ListItem, BlockKind.Paragraph), .Text = OdtText(Element)})
                ElseIf Element.Name = TextNs + "list" Then
                    ReadOdtElements(Element.Elements, True)
                ElseIf Element.Name = TableNs + "table" Then
                    Dim TableBlock As New Block With {.Kind = BlockKind.Table}
                    For Each Row In Element.Descendants(TableNs + "table-row")
                        TableBlock.Rows.Add(Row.Elements(TableNs + "table-cell").Select(Function(C) String.Join(" ", C.Elements(TextNs + "p").Select(Function(P) OdtText(P)))).ToList)
                    Next
                    Add(TableBlock)
                Else
                    ReadOdtElements(Element.Elements, InList)
                End If
            Next
        End Sub

        Private Shared Function OdtText(Element As XElement) As String
            Dim Text As New StringBuilder
            For Each Node In Element.Nodes
                If TypeOf Node Is XText Then
                    Text.Append(DirectCast(Node, XText).Value)
                Else
                    Dim Child = DirectCast(Node, XElement)
                    If Child.Name = TextNs + "s" Then
                        Dim Count As Integer = 1
                        Integer.TryParse(CStr(Child.Attribute(TextNs + "c")), Count)
                        Text.Append(" "c, Math.Max(Count, 1))
                    ElseIf Child.Name = TextNs + "tab" Then
                        Text.Append(vbTab)
                    ElseIf Child.Name = TextNs + "line-break" Then
                        Text.Append(vbCrLf)
                    ElseIf Child.Name <> TextNs + "note" Then
                        Text.Append(OdtText(Child))
                    End If
                End If
            Next
            Return Text.ToString
        End Function

        Private Shared Function LoadPdf(Bytes As Byte(), Password As String) As DocumentModel
            Dim Model As New DocumentModel
            Model.PageBlocks.Clear()
            Dim Options As New UglyToad.PdfPig.ParsingOptions
            If Not String.IsNullOrEmpty(Password) Then Options.Password = Password
            Using Pdf = UglyToad.PdfPig.PdfDocument.Open(Bytes, Options)
                For Each Page In Pdf.GetPages()
                    Dim Blocks As New List(Of Block)
                    Dim PageText = UglyToad.PdfPig.DocumentLayoutAnalysis.TextExtractor.ContentOrderTextExtractor.GetText(Page)
                    For Each Line In PageText.Replace(vbCr, "").Split(ControlChars.Lf)
                        If Line.Trim.Length > 0 Then Blocks.Add(New Block With {.Text = Line.Trim})
                    Next
                    Model.PageBlocks.Add(Blocks)
                Next
            End Using
            If Model.PageBlocks.Count = 0 Then Model.NewPage()
            Return Model
        End Function

        Private Shared Function FromHtml(Html As String) As DocumentModel
            Dim Model As New DocumentModel
            Dim Parsed = New AngleSharp.Html.Parser.HtmlParser().ParseDocument(Html)
            If Parsed.Body IsNot Nothing Then Model.ReadHtml(Parsed.Body)
            Return Model
        End Function

        Private Sub ReadHtml(Parent As AngleSharp.Dom.IElement)
            For Each Element In Parent.Children
                Dim Tag As String = Element.LocalName
                Select Case Tag
                    Case "h1", "h2", "h3", "h4", "h5", "h6"
                        Add(New Block With {.Kind = BlockKind.Heading, .Level = CInt(Tag.Substring(1)), .Text = HtmlText(Element)})
                    Case "p", "pre", "blockquote"
                        Add(New Block With {.Text = HtmlText(Element)})
                    Case "li"
                        Add(New Block With {.Kind = BlockKind.ListItem, .Text = HtmlText(Element)})
                    Case "table"
                        Dim TableBlock As New Block With {.Kind = BlockKind.Table}
                        For Each Row In Element.QuerySelectorAll("tr")
                            TableBlock.Rows.Add(Row.Children.Where(Function(C) C.LocalName = "td" OrElse C.LocalName = "th").Select(Function(C) HtmlText(C)).ToList)
                        Next
                        Add(TableBlock)
                    Case "script", "style", "head"
                    Case Else
                        If Element.Children.Any(Function(C) C.LocalName <> "br" AndAlso C.LocalName <> "span" AndAlso C.LocalName <> "b" AndAlso C.LocalName <> "i" AndAlso C.LocalName <> "a" AndAlso C.LocalName <> "strong" AndAlso C.LocalName <> "em") Then
                            ReadHtml(Element)
                        ElseIf Element.TextContent.Trim.Length > 0 Then
                            Add(New Block With {.Text = HtmlText(Element)})
                        End If
                End Select
            Next
        End Sub

        Private Shared Function HtmlText(Element As AngleSharp.Dom.IElement) As String
            Dim Text As New StringBuilder
            For Each Node In Element.ChildNodes
                If TypeOf Node Is AngleSharp.Dom.IElement AndAlso DirectCast(Node, AngleSharp.Dom.IElement).LocalName = "br" Then
                    Text.Append(vbCrLf)
                ElseIf TypeOf Node Is AngleSharp.Dom.IElement Then
                    Text.Append(HtmlText(DirectCast(Node, AngleSharp.Dom.IElement)))
                Else
                    Text.Append(RegularExpressions.Regex.Replace(Node.TextContent, "\s+", " "))
                End If
            Next
            Return Text.ToString.Trim
        End Function

        Public ReadOnly Property MailMerge As MailMerge
            Get
                Return New MailMerge(Me)
            End Get
        End Property

        Public Function GetPaginator() As DocumentModelPaginator
            Return New DocumentModelPaginator(PageBlocks.Select(Function(P) New DocumentModelPage(P)).ToList)
        End Function

        Public Sub Save(stream As Stream, options As SaveOptions)
            WriteBlocks(PageBlocks.SelectMany(Function(P) P), stream, options)
        End Sub

        Friend Shared Sub WriteBlocks(Blocks As IEnumerable(Of Block), stream As Stream, options As SaveOptions)
            Dim Output As New StringBuilder
            Dim OutEncoding As Encoding = New UTF8Encoding(False)
            If TypeOf options Is HtmlSaveOptions Then
                OutEncoding = DirectCast(options, HtmlSaveOptions).Encoding
                Output.Append("<!DOCTYPE html>").Append(vbCrLf).Append("<html><head><meta charset=""").Append(OutEncoding.WebName).Append("""></head><body>").Append(vbCrLf)
                Dim InList As Boolean = False
                For Each Item In Blocks
                    If Item.Kind = BlockKind.ListItem AndAlso Not InList Then Output.Append("<ul>").Append(vbCrLf)
                    If Item.Kind <> BlockKind.ListItem AndAlso InList Then Output.Append("</ul>").Append(vbCrLf)
                    InList = (Item.Kind = BlockKind.ListItem)
                    Select Case Item.Kind
                        Case BlockKind.Heading
                            Dim Level As Integer = Math.Min(Math.Max(Item.Level, 1), 6)
                            Output.Append($"<h{Level}>").Append(HtmlEncode(Item.Text)).Append($"</h{Level}>")
                        Case BlockKind.ListItem
                            Output.Append("<li>").Append(HtmlEncode(Item.Text)).Append("</li>")
                        Case BlockKind.Table
                            Output.Append("<table>")
                            For Each Row In Item.Rows
                                Output.Append("<tr>").Append(String.Concat(Row.Select(Function(C) "<td>" & HtmlEncode(C) & "</td>"))).Append("</tr>")
                            Next
                            Output.Append("</table>")
                        Case Else
                            Output.Append("<p>").Append(HtmlEncode(Item.Text)).Append("</p>")
                    End Select
                    Output.Append(vbCrLf)
                Next
                If InList Then Output.Append("</ul>").Append(vbCrLf)
                Output.Append("</body></html>")
            Else
                For Each Item In Blocks
                    Select Case Item.Kind
                        Case BlockKind.Table
                            For Each Row In Item.Rows
                                Output.Append(String.Join(vbTab, Row)).Append(vbCrLf)
                            Next
                        Case BlockKind.ListItem
                            Output.Append("•").Append(vbTab).Append(Item.Text).Append(vbCrLf)
                        Case Else
                            Output.Append(Item.Text).Append(vbCrLf)
                    End Select
                Next
            End If
            Dim Bytes = OutEncoding.GetBytes(Output.ToString)
            stream.Write(Bytes, 0, Bytes.Length)
        End Sub

        Private Shared Function HtmlEncode(Text As String) As String
            Return Net.WebUtility.HtmlEncode(Text).Replace(vbCrLf, "<br>")
        End Function
    End Class

    Public Class DocumentModelPaginator
        Friend Sub New(PageList As List(Of DocumentModelPage))
            Pages = PageList
        End Sub
        Public ReadOnly Property Pages As List(Of DocumentModelPage)
    End Class

    Public Class DocumentModelPage
        Private ReadOnly Blocks As List(Of Block)
        Friend Sub New(PageBlocks As List(Of Block))
            Blocks = PageBlocks
        End Sub
        Public Sub Save(stream As Stream, options As SaveOptions)
            DocumentModel.WriteBlocks(Blocks, stream, options)
        End Sub
    End Class

    Public Class MailMerge
        Private ReadOnly Model As DocumentModel
        Friend Sub New(Owner As DocumentModel)
            Model = Owner
        End Sub
        ''' <summary>The names of the document's MERGEFIELD fields, each once, in document order.</summary>
        Public Function GetMergeFieldNames() As IEnumerable(Of String)
            Dim Names As New List(Of String)
            For Each Instruction In Model.FieldInstructions
                Dim Match = RegularExpressions.Regex.Match(Instruction, "^\s*MERGEFIELD\s+(""([^""]*)""|(\S+))", RegularExpressions.RegexOptions.IgnoreCase)
                If Match.Success Then
                    Dim Name As String = If(Match.Groups(2).Success, Match.Groups(2).Value, Match.Groups(3).Value)
                    If Not Names.Contains(Name) Then Names.Add(Name)
                End If
            Next
            Return Names
        End Function
    End Class

End Namespace
