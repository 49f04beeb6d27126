' Stand-in for Talon's Quotations (the e-mail quotation parser is not served here): ExtractFromPlain keeps the
' last reply of a plain-text message and drops what it quotes, by the rules of Talon's line marking: a
' splitter line ("On ... wrote:", "-----Original Message-----", a From:/Sent: header block, "Begin forwarded
' message:") cuts the message there, and a closing block of ">" lines with no new text after it is dropped.
Imports System.Text.RegularExpressions

Namespace Talon

    Public NotInheritable Class Quotations

        Private Shared ReadOnly SplitterLine As New Regex(
            "^\s*(-{2,}\s*(Original Message|Forwarded message|Reply message)\s*-{2,}|Begin forwarded message:|On\b.{0,300}\bwrote:)\s*$",
            RegexOptions.IgnoreCase)
        Private Shared ReadOnly FromHeader As New Regex("^\s*\*?(From|Von|De|Van)\*?:\s*\S", RegexOptions.IgnoreCase)
        Private Shared ReadOnly OtherHeader As New Regex("^\s*\*?(Sent|Date|To|Subject|Cc)\*?:", RegexOptions.IgnoreCase)
        Private Shared ReadOnly Underline As New Regex("^\s*_{20,}\s*$")

        Private Sub New()
        End Sub

        Public Shared Function ExtractFromPlain(msgBody As String) As String
            If String.IsNullOrEmpty(msgBody) Then Return ""
            Dim NewLine As String = If(msgBody.Contains(vbCrLf), vbCrLf, vbLf)
            Dim Lines As New List(Of String)(msgBody.Replace(vbCrLf, vbLf).Split(ChrW(10)))

            Dim Cut As Integer = -1
            For i As Integer = 0 To Lines.Count - 1
                If IsSplitter(Lines, i) Then
                    Cut = i
                    ' An underline just above (Outlook) belongs to the splitter.
                    If i > 0 AndAlso (Underline.IsMatch(Lines(i - 1))) Then Cut = i - 1
                    Exit For
                End If
            Next

            If Cut = -1 Then
                ' A quote block counts only when it closes the message.
                Dim Last As Integer = Lines.Count - 1
                Do While Last >= 0 AndAlso Lines(Last).Trim.Length = 0
                    Last -= 1
                Loop
                If Last >= 0 AndAlso Lines(Last).TrimStart.StartsWith(">") Then
                    Cut = Last
                    Do While Cut > 0 AndAlso (Lines(Cut - 1).TrimStart.StartsWith(">") OrElse Lines(Cut - 1).Trim.Length = 0)
                        Cut -= 1
                    Loop
                End If
            End If

            If Cut >= 0 Then Lines.RemoveRange(Cut, Lines.Count - Cut)
            Return String.Join(NewLine, Lines).TrimEnd()
        End Function

        ''' <summary>
        ''' A splitter line, or the start of one: "On ..." followed by a line ending in "wrote:", or a From:
        ''' line with Sent:/Date:/To:/Subject: among the next four lines.
        ''' </summary>
        Private Shared Function IsSplitter(Lines As List(Of String), i As Integer) As Boolean
            Dim Line As String = Lines(i)
            If SplitterLine.IsMatch(Line) Then Return True
            If i + 1 < Lines.Count AndAlso Line.TrimStart.StartsWith("On ", StringComparison.OrdinalIgnoreCase) AndAlso
                SplitterLine.IsMatch(Line.TrimEnd & " " & Lines(i + 1).Trim) Then Return True
            If FromHeader.IsMatch(Line) Then
                For j As Integer = i + 1 To Math.Min(i + 4, Lines.Count - 1)
                    If OtherHeader.IsMatch(Lines(j)) Then Return True
                Next
            End If
            Return False
        End Function

    End Class

End Namespace
