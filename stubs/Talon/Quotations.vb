' Stand-in for Talon's Quotations (the e-mail quotation parser is not served here): ExtractFromPlain keeps the
' last reply of a plain-text message and drops what it quotes, by the rules of Talon's line marking. Each line
' is marked empty (e), quoted with ">" (m), forward (f), splitter (s: "On ... wrote:", also wrapped over up to
' three lines, "-----Original Message-----", a From:/Sent: header block) or text (t). A message whose first
' splitter is a forward is kept whole; a splitter followed by unmarked text cuts the message there; otherwise
' the quotation (from the splitter to its last ">" line, or a closing block of ">" lines) is dropped and any new
' text after it kept.
Imports System.Text.RegularExpressions

Namespace Talon

    Public NotInheritable Class Quotations

        Private Shared ReadOnly SplitterLine As New Regex(
            "^\s*(-{2,}\s*(Original Message|Reply message)\s*-{2,}|On\b.{0,300}\bwrote:)\s*$",
            RegexOptions.IgnoreCase)
        Private Shared ReadOnly ForwardLine As New Regex("^\s*(-{2,}\s*Forwarded message\s*-{2,}|Begin forwarded message:)\s*$", RegexOptions.IgnoreCase)
        Private Shared ReadOnly FromHeader As New Regex("^\s*\*?(From|Von|De|Van)\*?:\s*\S", RegexOptions.IgnoreCase)
        Private Shared ReadOnly OtherHeader As New Regex("^\s*\*?(Sent|Date|To|Subject|Cc)\*?:", RegexOptions.IgnoreCase)
        Private Shared ReadOnly Underline As New Regex("^\s*_{20,}\s*$")

        Private Sub New()
        End Sub

        Public Shared Function ExtractFromPlain(msgBody As String) As String
            If String.IsNullOrEmpty(msgBody) Then Return ""
            Dim NewLine As String = If(msgBody.Contains(vbCrLf), vbCrLf, vbLf)
            Dim Lines As New List(Of String)(msgBody.Replace(vbCrLf, vbLf).Split(ChrW(10)))

            Dim Markers As New System.Text.StringBuilder
            Dim i As Integer = 0
            Do While i < Lines.Count
                Dim Line As String = Lines(i).Trim
                Dim Span As Integer = 0
                If Line.Length = 0 Then
                    Markers.Append("e"c)
                ElseIf Line.StartsWith(">") Then
                    Markers.Append("m"c)
                ElseIf ForwardLine.IsMatch(Line) Then
                    Markers.Append("f"c)
                Else
                    Span = SplitterSpan(Lines, i)
                    If Span = 0 Then Markers.Append("t"c)
                End If
                If Span > 0 Then
                    ' An underline just above (Outlook) belongs to the splitter.
                    If i > 0 AndAlso Underline.IsMatch(Lines(i - 1)) Then Markers(i - 1) = "s"c
                    Markers.Append("s"c, Span)
                    i += Span
                Else
                    i += 1
                End If
            Loop

            Dim Marks As String = Markers.ToString
            If Not Regex.IsMatch(Marks, "^[te]*f") Then
                Dim Quote As Match = Regex.Match(Marks, "s[se]*[tf]")
                If Quote.Success Then
                    Lines.RemoveRange(Quote.Index, Lines.Count - Quote.Index)
                Else
                    Quote = Regex.Match(Marks, "s(.*m)?|m[me]*$")
                    If Quote.Success Then Lines.RemoveRange(Quote.Index, Quote.Length)
                End If
            End If
            Return String.Join(NewLine, Lines).TrimEnd()
        End Function

        ''' <summary>
        ''' The number of lines a splitter starting here takes: one for a splitter line or a From: line with
        ''' Sent:/Date:/To:/Subject: among the next four lines, up to three for a wrapped "On ... wrote:"; 0 for none.
        ''' </summary>
        Private Shared Function SplitterSpan(Lines As List(Of String), i As Integer) As Integer
            Dim Line As String = Lines(i)
            If SplitterLine.IsMatch(Line) Then Return 1
            If Line.TrimStart.StartsWith("On ", StringComparison.OrdinalIgnoreCase) Then
                Dim Joined As String = Line.TrimEnd
                For n As Integer = 1 To Math.Min(2, Lines.Count - 1 - i)
                    Joined &= " " & Lines(i + n).Trim
                    If SplitterLine.IsMatch(Joined) Then Return n + 1
                Next
            End If
            If FromHeader.IsMatch(Line) Then
                For j As Integer = i + 1 To Math.Min(i + 4, Lines.Count - 1)
                    If OtherHeader.IsMatch(Lines(j)) Then Return 1
                Next
            End If
            Return 0
        End Function

    End Class

End Namespace
