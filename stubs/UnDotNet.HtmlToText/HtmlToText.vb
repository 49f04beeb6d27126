' Stand-in for UnDotNet.HtmlToText (HtmlToTextConverter and its options; the package is not served here): the
' html-to-text layout on AngleSharp's parser. Blocks (p, div, headings, lists, tables, hr, blockquote) become
' lines, links "text [href]", list items get their prefix, headings upper case, lines wrap at Wordwrap.
' Selectors are CSS selectors; the formats used are "skip" and "dataTable" beside each tag's own.
Imports System.Text
Imports AngleSharp.Dom

Namespace UnDotNet.HtmlToText

    Public Class Options
        ''' <summary>Line width; Nothing or 0 or less keeps lines whole.</summary>
        Public Property Wordwrap As Integer? = 80
    End Class

    Public Class FormatOptions
        Public Property BaseUrl As String = ""
        Public Property IgnoreHref As Boolean
        Public Property HideLinkHrefIfSameAsText As Boolean
        Public Property ItemPrefix As String = " * "
        Public Property Length As Integer = 40
    End Class

    Public Class SelectorDefinition
        Public Property Format As String = ""
        Public ReadOnly Property Options As New FormatOptions
    End Class

    Public Class HtmlToTextOptions
        Inherits Options

        Friend ReadOnly Selectors As New List(Of KeyValuePair(Of String, SelectorDefinition))

        ''' <summary>The definition for a selector, added on first use.</summary>
        Public Function Selector(name As String) As SelectorDefinition
            For Each s In Selectors
                If s.Key = name Then Return s.Value
            Next
            Dim d As New SelectorDefinition
            Selectors.Add(New KeyValuePair(Of String, SelectorDefinition)(name, d))
            Return d
        End Function

        Public ReadOnly Property A As SelectorDefinition
            Get
                Return Selector("a")
            End Get
        End Property
        Public ReadOnly Property Img As SelectorDefinition
            Get
                Return Selector("img")
            End Get
        End Property
        Public ReadOnly Property Ul As SelectorDefinition
            Get
                Return Selector("ul")
            End Get
        End Property
        Public ReadOnly Property Hr As SelectorDefinition
            Get
                Return Selector("hr")
            End Get
        End Property
        Public ReadOnly Property Table As SelectorDefinition
            Get
                Return Selector("table")
            End Get
        End Property
    End Class

    Public Class HtmlToTextConverter

        Public Function Convert(html As String, options As HtmlToTextOptions) As String
            If options Is Nothing Then options = New HtmlToTextOptions
            Dim Doc = New AngleSharp.Html.Parser.HtmlParser().ParseDocument(If(html, ""))
            Dim w As New BlockWriter(If(options.Wordwrap.HasValue AndAlso options.Wordwrap.Value > 0, options.Wordwrap.Value, 0))
            Dim Root As INode = If(CType(Doc.Body, INode), Doc.DocumentElement)
            If Root IsNot Nothing Then Walk(Root, options, w)
            Return w.Finish()
        End Function

        ''' <summary>The first selector (in the order they were set) that matches and gives a format or options.</summary>
        Private Shared Function Definition(el As IElement, options As HtmlToTextOptions) As SelectorDefinition
            Dim Found As SelectorDefinition = Nothing
            For Each s In options.Selectors
                Dim Hit As Boolean
                Try
                    Hit = el.Matches(s.Key)
                Catch
                    Hit = False
                End Try
                If Hit Then
                    If s.Value.Format = "skip" Then Return s.Value
                    If Found Is Nothing Then Found = s.Value
                End If
            Next
            Return Found
        End Function

        Private Sub Walk(node As INode, options As HtmlToTextOptions, w As BlockWriter)
            For Each child In node.ChildNodes
                If child.NodeType = NodeType.Text Then
                    w.AddInline(child.TextContent)
                ElseIf child.NodeType = NodeType.Element Then
                    WriteElement(DirectCast(child, IElement), options, w)
                End If
            Next
        End Sub

        Private Sub WriteElement(el As IElement, options As HtmlToTextOptions, w As BlockWriter)
            Dim Def = Definition(el, options)
            Dim Fmt As String = If(Def Is Nothing, "", Def.Format)
            Dim Opt As FormatOptions = If(Def Is Nothing, New FormatOptions, Def.Options)
            If Fmt = "skip" Then Return
            Dim Tag As String = el.LocalName.ToLowerInvariant
            Select Case Tag
                Case "script", "style", "head", "title", "noscript", "template"
                Case "br"
                    w.LineBreak()
                Case "p"
                    w.Block(2) : Walk(el, options, w) : w.Block(2)
                Case "h1", "h2", "h3", "h4", "h5", "h6"
                    w.Block(2) : w.Upper += 1 : Walk(el, options, w) : w.Upper -= 1 : w.Block(2)
                Case "hr"
                    w.Block(2) : w.AddRaw(New String("-"c, Math.Max(Opt.Length, 0))) : w.Block(2)
                Case "pre"
                    w.Block(2) : w.AddRaw(el.TextContent.TrimEnd()) : w.Block(2)
                Case "blockquote"
                    w.Block(2) : w.Prefix &= "> " : Walk(el, options, w) : w.Block(2)
                    w.Prefix = w.Prefix.Substring(0, w.Prefix.Length - 2)
                Case "ul", "ol"
                    w.Block(2)
                    Dim Number As Integer = 0
                    For Each li In el.Children
                        If li.LocalName.ToLowerInvariant <> "li" Then Continue For
                        Number += 1
                        w.Block(1)
                        w.AddRaw(If(Tag = "ol", $"{Number}. ", Opt.ItemPrefix), False)
                        Walk(li, options, w)
                    Next
                    w.Block(2)
                Case "a"
                    WriteLink(el, Opt, options, w)
                Case "img"
                    Dim Alt As String = If(el.GetAttribute("alt"), "").Trim
                    Dim Src As String = WithBaseUrl(If(el.GetAttribute("src"), ""), Opt.BaseUrl)
                    w.AddInline(If(Src.Length = 0, Alt, If(Alt.Length > 0, $"{Alt} [{Src}]", $"[{Src}]")))
                Case "table"
                    w.Block(2)
                    If Fmt = "dataTable" Then WriteDataTable(el, options, w) Else Walk(el, options, w)
                    w.Block(2)
                Case "tr", "td", "th", "li", "div", "section", "article", "header", "footer", "nav", "main", "aside",
                     "form", "address", "figure", "figcaption", "dl", "dt", "dd", "fieldset", "caption", "center"
                    w.Block(1) : Walk(el, options, w) : w.Block(1)
                Case Else
                    Walk(el, options, w)
            End Select
        End Sub

        Private Sub WriteLink(el As IElement, Opt As FormatOptions, options As HtmlToTextOptions, w As BlockWriter)
            Dim Inner As New BlockWriter(0)
            Walk(el, options, Inner)
            Dim Text As String = Inner.Finish()
            Dim Href As String = If(el.GetAttribute("href"), "").Trim
            w.AddInline(Text)
            If Opt.IgnoreHref OrElse Href.Length = 0 OrElse Href.StartsWith("#") Then Return
            Href = WithBaseUrl(Href, Opt.BaseUrl)
            Dim Shown As String = If(Href.StartsWith("mailto:", StringComparison.OrdinalIgnoreCase), Href.Substring(7), Href)
            If Opt.HideLinkHrefIfSameAsText AndAlso (Shown = Text OrElse Href = Text) Then Return
            w.AddInline(If(Text.Length > 0, $" [{Shown}]", $"[{Shown}]"))
        End Sub

        Private Shared Function WithBaseUrl(Url As String, BaseUrl As String) As String
            If String.IsNullOrEmpty(BaseUrl) OrElse Url.Length = 0 OrElse Url.Contains(":") Then Return Url
            Return BaseUrl.TrimEnd("/"c) & "/" & Url.TrimStart("/"c)
        End Function

        ''' <summary>Cells in aligned columns three spaces apart; header cells in upper case.</summary>
        Private Sub WriteDataTable(table As IElement, options As HtmlToTextOptions, w As BlockWriter)
            Dim Rows As New List(Of List(Of String()))
            For Each tr In table.QuerySelectorAll("tr")
                If tr.Closest("table") IsNot table Then Continue For
                Dim Cells As New List(Of String())
                For Each cell In tr.Children
                    Dim Name = cell.LocalName.ToLowerInvariant
                    If Name <> "td" AndAlso Name <> "th" Then Continue For
                    Dim cw As New BlockWriter(0)
                    If Name = "th" Then cw.Upper += 1
                    Walk(cell, options, cw)
                    Cells.Add(cw.Finish().Split(ChrW(10)))
                Next
                Rows.Add(Cells)
            Next
            Dim Widths As New List(Of Integer)
            For Each Row In Rows
                For c As Integer = 0 To Row.Count - 1
                    If Widths.Count <= c Then Widths.Add(0)
                    Widths(c) = Math.Max(Widths(c), Row(c).Max(Function(l) l.Length))
                Next
            Next
            For Each Row In Rows
                Dim Height As Integer = If(Row.Count = 0, 0, Row.Max(Function(c) c.Length))
                For l As Integer = 0 To Height - 1
                    Dim sb As New StringBuilder
                    For c As Integer = 0 To Row.Count - 1
                        Dim Part As String = If(l < Row(c).Length, Row(c)(l), "")
                        sb.Append(If(c < Row.Count - 1, Part.PadRight(Widths(c) + 3), Part))
                    Next
                    w.Block(1)
                    w.AddRaw(sb.ToString.TrimEnd())
                Next
            Next
        End Sub

        ''' <summary>Collects inline text into paragraphs and writes them wrapped, with the line breaks blocks ask for.</summary>
        Private Class BlockWriter
            Private ReadOnly Width As Integer
            Private ReadOnly Output As New StringBuilder
            Private ReadOnly Inline As New StringBuilder
            Private Pending As Integer
            Public Upper As Integer
            Public Prefix As String = ""

            Public Sub New(Wrap As Integer)
                Width = Wrap
            End Sub

            Public Sub AddInline(Text As String)
                Dim t As String = System.Text.RegularExpressions.Regex.Replace(Text, "\s+", " ")
                If Upper > 0 Then t = t.ToUpperInvariant
                Inline.Append(t)
            End Sub

            ''' <summary>Text kept as it is (spaces and line breaks); ends the paragraph unless Flush is False.</summary>
            Public Sub AddRaw(Text As String, Optional Flush As Boolean = True)
                If Flush Then
                    FlushInline()
                    WriteLines(Text.Replace(vbCr, "").Split(ChrW(10)))
                Else
                    Inline.Append(Text)
                End If
            End Sub

            Public Sub LineBreak()
                If Inline.ToString.Trim.Length > 0 Then
                    FlushInline()
                    Pending = Math.Max(Pending, 1)
                Else
                    Inline.Clear()
                    If Output.Length > 0 Then Pending += 1
                End If
            End Sub

            Public Sub Block(LineBreaks As Integer)
                FlushInline()
                If Output.Length > 0 Then Pending = Math.Max(Pending, LineBreaks)
            End Sub

            Private Sub FlushInline()
                Dim Text As String = Inline.ToString
                Inline.Clear()
                If Text.Trim.Length = 0 Then Return
                Dim Lines As New List(Of String)
                Dim Line As New StringBuilder
                For Each Word In Text.Trim.Split(" "c)
                    If Width > 0 AndAlso Line.Length > 0 AndAlso Prefix.Length + Line.Length + 1 + Word.Length > Width Then
                        Lines.Add(Line.ToString)
                        Line.Clear()
                    End If
                    If Line.Length > 0 Then Line.Append(" ")
                    Line.Append(Word)
                Next
                Lines.Add(Line.ToString)
                WriteLines(Lines)
            End Sub

            Private Sub WriteLines(Lines As IEnumerable(Of String))
                If Output.Length > 0 Then Output.Append(ChrW(10), Math.Max(Pending, 1))
                Pending = 0
                Output.Append(String.Join(vbLf, Lines.Select(Function(l) (Prefix & l).TrimEnd())))
            End Sub

            Public Function Finish() As String
                FlushInline()
                Return Output.ToString
            End Function
        End Class

    End Class

End Namespace
