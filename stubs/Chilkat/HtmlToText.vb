' Stand-in for Chilkat's HtmlToText (Chilkat .NET is not served here): HTML parsed by AngleSharp and written
' as plain text. Block elements start new lines (paragraphs and headings with a blank line around them), list
' items start with "- ", table cells are separated by tabs, a horizontal rule is a line of RightMargin dashes,
' links are followed by their address in angle brackets unless SuppressLinks is set or the text is the
' address. Lines are wrapped at RightMargin (0: no wrapping); preformatted text is kept as it is.
' UnlockComponent takes no code: it returns False and the class works without it.
Imports AngleSharp.Dom
Imports AngleSharp.Html.Parser

Namespace Chilkat

    Public Class HtmlToText
        Private Shared ReadOnly Skipped As New HashSet(Of String) From {"head", "script", "style", "noscript", "template", "title"}
        Private Shared ReadOnly Paragraphs As New HashSet(Of String) From {"p", "h1", "h2", "h3", "h4", "h5", "h6", "blockquote", "pre", "table", "ul", "ol", "dl", "hr"}
        Private Shared ReadOnly Lines As New HashSet(Of String) From {
            "div", "li", "tr", "dt", "dd", "section", "article", "header", "footer", "nav", "aside", "main", "form",
            "address", "figure", "figcaption", "fieldset", "legend", "details", "summary", "center", "caption", "tbody", "thead", "tfoot"}

        Public Property RightMargin As Integer = 80
        Public Property SuppressLinks As Boolean = False

        Public Function UnlockComponent(UnlockCode As String) As Boolean
            Return False
        End Function

        ' Output under construction: finished text, plus the line breaks owed before the next text.
        Private Out As System.Text.StringBuilder
        Private PendingBreaks As Integer
        Private PendingSpace As Boolean
        Private PreDepth As Integer
        ' Characters marking preformatted lines, so wrapping leaves them alone.
        Private Const PreMark As Char = ChrW(&HE000)

        Public Function ToText(Html As String) As String
            Out = New System.Text.StringBuilder
            PendingBreaks = 0
            PendingSpace = False
            PreDepth = 0
            Dim doc As IDocument = New HtmlParser().ParseDocument(If(Html, ""))
            Dim root As INode = If(CType(doc.Body, INode), doc.DocumentElement)
            If root IsNot Nothing Then WalkChildren(root)
            Return Wrap(Out.ToString)
        End Function

        Private Sub Break(Count As Integer)
            If Out.Length = 0 Then Return
            If Count > PendingBreaks Then PendingBreaks = Count
            PendingSpace = False
        End Sub

        Private Sub Emit(Text As String)
            If Text.Length = 0 Then Return
            If PendingBreaks > 0 Then
                For i As Integer = 1 To PendingBreaks
                    Out.Append(vbCrLf)
                Next
                PendingBreaks = 0
            ElseIf PendingSpace AndAlso Out.Length > 0 Then
                Out.Append(" "c)
            End If
            PendingSpace = False
            Out.Append(Text)
        End Sub

        Private Sub WalkChildren(Parent As INode)
            For Each child As INode In Parent.ChildNodes
                Walk(child)
            Next
        End Sub

        Private Sub Walk(Node As INode)
            Select Case Node.NodeType
                Case NodeType.Text
                    Dim text As String = Node.TextContent.Replace(ChrW(160), " "c)
                    If PreDepth > 0 Then
                        Dim preLines As String() = text.Replace(vbCrLf, vbLf).Split(ControlChars.Lf)
                        For i As Integer = 0 To preLines.Length - 1
                            If i > 0 Then Break(1)
                            Emit(PreMark & preLines(i))
                        Next
                    Else
                        Dim words As String() = text.Split({" "c, ControlChars.Tab, ControlChars.Cr, ControlChars.Lf}, StringSplitOptions.RemoveEmptyEntries)
                        If words.Length = 0 Then
                            If text.Length > 0 Then PendingSpace = True
                            Return
                        End If
                        If Char.IsWhiteSpace(text(0)) Then PendingSpace = True
                        Emit(String.Join(" ", words))
                        If Char.IsWhiteSpace(text(text.Length - 1)) Then PendingSpace = True
                    End If
                Case NodeType.Element
                    WalkElement(DirectCast(Node, IElement))
            End Select
        End Sub

        Private Sub WalkElement(e As IElement)
            Dim name As String = e.LocalName.ToLowerInvariant
            If Skipped.Contains(name) Then Return
            Select Case name
                Case "br"
                    ' Each break owes one more line end, so two in a row give an empty line.
                    If Out.Length > 0 Then PendingBreaks += 1
                    PendingSpace = False
                    Return
                Case "hr"
                    Break(2)
                    Emit(New String("-"c, Math.Max(RightMargin, 1)))
                    Break(2)
                    Return
                Case "img"
                    Return
                Case "td", "th"
                    If e.PreviousElementSibling IsNot Nothing Then Emit(vbTab)
                    WalkChildren(e)
                    Return
                Case "a"
                    WalkChildren(e)
                    Dim href As String = e.GetAttribute("href")
                    If Not SuppressLinks AndAlso Not String.IsNullOrEmpty(href) AndAlso Not href.StartsWith("#") AndAlso
                        Not String.Equals(href.Trim, e.TextContent.Trim, StringComparison.OrdinalIgnoreCase) Then
                        PendingSpace = True
                        Emit("<" & href.Trim & ">")
                    End If
                    Return
            End Select
            Dim breaks As Integer = If(Paragraphs.Contains(name), 2, If(Lines.Contains(name), 1, 0))
            If breaks > 0 Then Break(breaks)
            If name = "li" Then Emit("- ") : PendingSpace = False
            If name = "pre" Then PreDepth += 1
            WalkChildren(e)
            If name = "pre" Then PreDepth -= 1
            If breaks > 0 Then Break(breaks)
        End Sub

        ''' <summary>Wraps each line longer than RightMargin at the last space before it.</summary>
        Private Function Wrap(Text As String) As String
            Dim result As New System.Text.StringBuilder
            Dim first As Boolean = True
            For Each line As String In Text.Split({vbCrLf}, StringSplitOptions.None)
                If Not first Then result.Append(vbCrLf)
                first = False
                If line.StartsWith(PreMark) Then
                    result.Append(line.Replace(PreMark, ""))
                    Continue For
                End If
                line = line.Replace(PreMark, "")
                Do While RightMargin > 0 AndAlso line.Length > RightMargin
                    Dim cut As Integer = line.LastIndexOf(" "c, RightMargin)
                    If cut <= 0 Then Exit Do
                    result.Append(line.Substring(0, cut).TrimEnd).Append(vbCrLf)
                    line = line.Substring(cut + 1).TrimStart
                Loop
                result.Append(line)
            Next
            Return result.ToString
        End Function
    End Class

End Namespace
