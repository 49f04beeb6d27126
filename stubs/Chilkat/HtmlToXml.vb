' Stand-in for Chilkat's HtmlToXml (Chilkat .NET is not served here): HTML parsed by AngleSharp and written
' as well-formed XML. Each run of text becomes a <text> element of its own; text inside pre, script and style
' is written as CDATA so its line breaks survive. Whitespace between inline content is kept as <text> </text>;
' whitespace beside blocks is layout and is left out. Elements and attributes whose names XML does not allow
' are left out (an element's content stays). UnlockComponent takes no code: it returns False and the class
' works without it.
Imports System.Xml
Imports AngleSharp.Dom
Imports AngleSharp.Html.Parser

Namespace Chilkat

    Public Class HtmlToXml
        Private Shared ReadOnly TextFormattingTags As String() =
            {"b", "font", "i", "u", "br", "center", "em", "strong", "big", "tt", "s", "small", "strike", "sub", "sup"}
        Private Shared ReadOnly BlockTags As New HashSet(Of String) From {
            "html", "head", "body", "title", "meta", "link", "p", "div", "h1", "h2", "h3", "h4", "h5", "h6", "ul", "ol", "li",
            "table", "thead", "tbody", "tfoot", "tr", "td", "th", "caption", "blockquote", "pre", "hr", "br", "section",
            "article", "header", "footer", "nav", "aside", "main", "form", "dl", "dt", "dd", "address", "figure",
            "figcaption", "fieldset", "legend", "noscript", "script", "style", "details", "summary", "center"}
        Private Shared ReadOnly RawTextTags As New HashSet(Of String) From {"pre", "script", "style", "textarea", "xmp", "listing", "plaintext"}

        Private ReadOnly DroppedTags As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)

        Public Property Html As String = ""
        ''' <summary>The encoding named in the XML declaration.</summary>
        Public Property XmlCharset As String = "utf-8"
        ''' <summary>Non-breaking spaces: 0 as spaces, 1 kept as the character, 2 left out, 3 as the text "&amp;nbsp;".</summary>
        Public Property Nbsp As Integer = 0

        Public Function UnlockComponent(UnlockCode As String) As Boolean
            Return False
        End Function

        ''' <summary>Tags of this type are left out; their content stays in their place. "comment" leaves out comments.</summary>
        Public Sub DropTagType(TagName As String)
            If Not String.IsNullOrEmpty(TagName) Then DroppedTags.Add(TagName.Trim)
        End Sub

        ''' <summary>Keeps the text formatting tags (b, i, u, em, strong, font...) in the output.</summary>
        Public Sub UndropTextFormattingTags()
            For Each t As String In TextFormattingTags
                DroppedTags.Remove(t)
            Next
        End Sub

        Public Function ToXml() As String
            Dim doc As IDocument = New HtmlParser().ParseDocument(If(Html, ""))
            Dim sb As New System.Text.StringBuilder
            sb.Append("<?xml version=""1.0"" encoding=""").Append(XmlCharset).Append("""?>").Append(vbCrLf)
            WriteElement(sb, doc.DocumentElement, 0, False)
            Return sb.ToString
        End Function

        Private Shared Function ValidName(Name As String) As Boolean
            Try
                XmlConvert.VerifyName(Name)
                Return True
            Catch ex As XmlException
                Return False
            End Try
        End Function

        Private Sub WriteElement(sb As System.Text.StringBuilder, e As IElement, Level As Integer, InRaw As Boolean)
            Dim name As String = e.LocalName.ToLowerInvariant
            Dim raw As Boolean = InRaw OrElse RawTextTags.Contains(name)
            If DroppedTags.Contains(name) OrElse Not ValidName(name) Then
                WriteChildren(sb, e, Level, raw)
                Return
            End If
            Dim pad As New String(" "c, Level * 4)
            sb.Append(pad).Append("<"c).Append(name)
            For Each a As IAttr In e.Attributes
                Dim attrName As String = a.Name.ToLowerInvariant
                If ValidName(attrName) Then sb.Append(" "c).Append(attrName).Append("=""").Append(Escape(a.Value, True)).Append(""""c)
            Next
            Dim inner As New System.Text.StringBuilder
            WriteChildren(inner, e, Level + 1, raw)
            If inner.Length = 0 Then
                sb.Append("/>").Append(vbCrLf)
            Else
                sb.Append(">"c).Append(vbCrLf).Append(inner).Append(pad).Append("</").Append(name).Append(">"c).Append(vbCrLf)
            End If
        End Sub

        Private Sub WriteChildren(sb As System.Text.StringBuilder, Parent As INode, Level As Integer, Raw As Boolean)
            ' A template's content is not among its child nodes.
            Dim host As INode = Parent
            Dim tpl As AngleSharp.Html.Dom.IHtmlTemplateElement = TryCast(Parent, AngleSharp.Html.Dom.IHtmlTemplateElement)
            If tpl IsNot Nothing Then host = tpl.Content
            Dim pad As New String(" "c, Level * 4)
            For Each child As INode In host.ChildNodes
                Select Case child.NodeType
                    Case NodeType.Element
                        WriteElement(sb, DirectCast(child, IElement), Level, Raw)
                    Case NodeType.Comment
                        If Not DroppedTags.Contains("comment") Then
                            sb.Append(pad).Append("<!--").Append(child.TextContent.Replace("--", "- -")).Append("-->").Append(vbCrLf)
                        End If
                    Case NodeType.Text
                        Dim text As String = NbspText(child.TextContent)
                        If Raw Then
                            If text.Length > 0 Then
                                sb.Append(pad).Append("<text><![CDATA[").Append(text.Replace("]]>", "]]]]><![CDATA[>")).Append("]]></text>").Append(vbCrLf)
                            End If
                        ElseIf text.Trim.Length > 0 Then
                            sb.Append(pad).Append("<text>").Append(Escape(text, False)).Append("</text>").Append(vbCrLf)
                        ElseIf text.Length > 0 AndAlso BetweenInline(child) Then
                            sb.Append(pad).Append("<text> </text>").Append(vbCrLf)
                        End If
                End Select
            Next
        End Sub

        ''' <summary>True when the nodes on both sides are text or inline elements (not blocks).</summary>
        Private Shared Function BetweenInline(Node As INode) As Boolean
            Dim prev As INode = Node.PreviousSibling
            Dim nxt As INode = Node.NextSibling
            If prev Is Nothing OrElse nxt Is Nothing Then Return False
            Return IsInline(prev) AndAlso IsInline(nxt)
        End Function

        Private Shared Function IsInline(Node As INode) As Boolean
            If Node.NodeType = NodeType.Text Then Return True
            If Node.NodeType <> NodeType.Element Then Return False
            Return Not BlockTags.Contains(DirectCast(Node, IElement).LocalName.ToLowerInvariant)
        End Function

        Private Function NbspText(Text As String) As String
            Select Case Nbsp
                Case 1 : Return Text
                Case 2 : Return Text.Replace(ChrW(160), "")
                Case 3 : Return Text.Replace(ChrW(160).ToString, "&nbsp;")
                Case Else : Return Text.Replace(ChrW(160), " "c)
            End Select
        End Function

        Private Shared Function Escape(Value As String, InAttribute As Boolean) As String
            Dim sb As New System.Text.StringBuilder(Value.Length)
            For Each c As Char In Value
                Select Case c
                    Case "&"c : sb.Append("&amp;")
                    Case "<"c : sb.Append("&lt;")
                    Case ">"c : sb.Append("&gt;")
                    Case """"c : sb.Append(If(InAttribute, "&quot;", """"))
                    Case Else
                        ' Characters XML 1.0 does not allow are left out.
                        If XmlConvert.IsXmlChar(c) OrElse Char.IsSurrogate(c) Then sb.Append(c)
                End Select
            Next
            Return sb.ToString
        End Function
    End Class

End Namespace
