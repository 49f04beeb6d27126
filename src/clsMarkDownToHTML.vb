' Converts Markdown text to HTML with Markdig, either as a fragment or wrapped in a complete HTML
' document. Blocks between the redirect markers and `<script>` elements are lifted out into
' ScriptBlocks and replaced by numbered placeholders before conversion. After conversion the
' placeholders are swapped back, so those blocks reach the output verbatim. The list is rebuilt at
' the start of each conversion and read back at its end. Indent then re-indents the finished HTML
' one trimmed line at a time.
Imports Markdig

Public Class clsMarkDownToHTML
    ''' <summary>
    ''' Holds the lifted blocks in extraction order; a block's list index is the number in its
    ''' `%x-tascript-{i}%` placeholder.
    ''' </summary>
    Private ScriptBlocks As List(Of String)

    ''' <summary>
    ''' Fills the document template: `%style%` gets the configured email CSS when AddStyles is set
    ''' and is emptied otherwise. `%html%` gets HTMLFromMarkDown with its default options, so the
    ''' outer `&lt;p&gt;` is kept, no Bootstrap and no link targets. Any exception yields an empty
    ''' string, not partial HTML.
    ''' </summary>
    Default Public ReadOnly Property HtmlFullFromMarkDown(ByVal Text As String, ByVal Title As String, Optional AddStyles As Boolean = False) As String
        Get
            Try
                Dim strHTML As String = "<!DOCTYPE html>" & vbLf &
" <html>" & vbLf &
" <head>" & vbLf &
"   <meta name=""viewport"" content=""width=device-width"" />" & vbLf &
"   <meta http-equiv=""Content-Type"" content=""text/html; charset=UTF-8"" />" & vbLf &
"   <title>%title%</title>" & vbLf &
"   %style%" & vbLf &
"  </head>" & vbLf &
"  <body>" & vbLf &
"   %html%" & vbLf &
"  </body>" & vbLf &
"</html>"
                If AddStyles Then
                    strHTML = strHTML.Replace("%style%", $"{TGlobals.LocalSettings.Settings.EmailDefaultCSS}")
                Else
                    strHTML = strHTML.Replace("%style%", "")
                End If
                strHTML = strHTML.Replace("%html%", HTMLFromMarkDown(Text))
                strHTML = strHTML.Replace("%title%", Title.HTMLEncode)
                Return strHTML
            Catch
                Return ""
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Two passes share the counter i, so numbering carries on from the redirect blocks into the
    ''' script blocks; for example, one redirect block and two scripts become placeholders 0, 1 and
    ''' 2. Each loop stops when extraction returns an empty string. It depends on Replace removing
    ''' the found block so that the next extraction reaches a later one. Replace swaps every
    ''' identical copy of a block at once, so duplicates share one placeholder and one list entry.
    ''' On an exception the partly substituted text is returned.
    ''' </summary>
    Private Function RemoveScriptBlocks(ByVal Text As String) As String
        Try
            ' A fresh list each call discards blocks left from an earlier conversion on this
            ' instance.
            ScriptBlocks = New List(Of String)
            Dim i As Integer
            Dim strBlock As String = ""
            Do
                strBlock = Text.ExtractFromTo("<!-- ThinkAutomation Redirect Start -->", "<!-- ThinkAutomation Redirect End -->")
                If strBlock.Length > 0 Then
                    ScriptBlocks.Add(strBlock)
                    Text = Text.Replace(strBlock, $"%x-tascript-{i}%")
                    i += 1
                End If
            Loop Until strBlock.Length = 0
            Do
                strBlock = Text.ExtractTagIncludingTag("script")
                If strBlock.Length > 0 Then
                    ScriptBlocks.Add(strBlock)
                    Text = Text.Replace(strBlock, $"%x-tascript-{i}%")
                    i += 1
                End If
            Loop Until strBlock.Length = 0
            Return Text
        Catch
            Return Text
        End Try
    End Function

    ''' <summary>
    ''' Returns an empty string for null or empty input. Script blocks are lifted out before
    ''' PlainTextToHTML and restored after it, so their markup is not encoded. This works only if
    ''' the placeholder text comes through PlainTextToHTML unchanged.
    ''' </summary>
    Public ReadOnly Property HTMLEncode(ByVal Text As String) As String
        Get
            Try
                If String.IsNullOrEmpty(Text) Then
                    Return ""
                End If
                Text = RemoveScriptBlocks(Text)
                Text = Text.PlainTextToHTML
                If ScriptBlocks IsNot Nothing Then
                    Dim i As Integer
                    For Each strBlock As String In ScriptBlocks
                        Text = Text.Replace($"%x-tascript-{i}%", strBlock)
                        i += 1
                    Next
                End If
                Return Text
            Catch
                Return Text
            End Try
        End Get
    End Property

    ''' <summary>
    ''' On an exception the partly processed Text is returned rather than HTML, and it may still
    ''' contain script placeholders.
    ''' </summary>
    Public ReadOnly Property HTMLFromMarkDown(ByVal Text As String, Optional RemoveOuterP As Boolean = False, Optional ForBootStrap As Boolean = False, Optional AddTargetBlankToLinks As Boolean = False) As String
        Get
            Try
                If String.IsNullOrEmpty(Text) Then
                    Return ""
                End If

                Text = RemoveScriptBlocks(Text)

                ' Only input whose trimmed form both starts with `<` and ends with `>` is tested
                ' as HTML. Markdown that merely contains tags goes to Markdig as it is.
                If Text.Trim.StartsWith("<") And Text.Trim.EndsWith(">") Then
                    If Text.IsHtml Then
                        ' Two spaces plus a line break is a Markdown hard break, so each `<br>`
                        ' survives the HTML-to-plain-text step as a line break.
                        Dim LineBreakTag$ = $"  {vbCrLf}"
                        Text = Text.ReplaceCaseInsensitive("<br>", LineBreakTag)
                        Text = Text.ReplaceCaseInsensitive("<br />", LineBreakTag)
                        Text = Text.ReplaceCaseInsensitive("<br/>", LineBreakTag)
                        ' IsHtml is checked again because, once the `<br>` tags are gone, the text
                        ' may no longer count as HTML and is then kept as it is.
                        If Text.IsHtml Then
                            Text = Text.HTMLToPlainText
                        End If
                    End If
                End If

                Dim objList As List(Of String) = Text.StringLinesToList
                Dim sbMD As New System.Text.StringBuilder
                For Each strLine As String In objList
                    ' Encoded quote markers at the very start of a line become real '>' so
                    ' that Markdig builds blockquotes. For example, "&gt;&gt; hi" becomes ">>
                    ' hi". At most 5 markers are converted. A line with leading spaces is left
                    ' unchanged, because the test runs before Trim.
                    If strLine.StartsWith("&gt;") Then
                        strLine = strLine.Trim
                        ' Kill &Gt
                        Dim intCount As Integer = 1
                        Do
                            strLine = Replace(strLine, "&gt;", ">", 1, 1, CompareMethod.Text)
                            intCount += 1
                        Loop Until strLine.StartsWith("&gt;") = False Or intCount >= strLine.Length Or intCount > 5
                    End If
                    ' Two trailing spaces make every source line end in a hard break, so single
                    ' newlines in the input stay line breaks in the HTML instead of being joined
                    ' into one paragraph line.
                    If strLine.EndsWith("  ") = False Then
                        strLine = $"{strLine}  "
                    End If
                    sbMD.AppendLine(strLine)
                Next
                Text = sbMD.ToString
                Dim strHTML As String
                If ForBootStrap Then
                    strHTML = Markdown.ToHtml(Text, TGlobals.MarkdownToHTMLPipeLineBootstrap)
                    ' Only the exact attribute text `class="table"` is rewritten, which adds
                    ' Bootstrap's bordered style to tables.
                    strHTML = strHTML.Replace("class=""table""", "class=""table table-bordered""")
                Else
                    strHTML = Markdown.ToHtml(Text, TGlobals.MarkdownToHTMLPipeLine)
                End If
                If AddTargetBlankToLinks Then
                    ' The Contains test is case-sensitive while the replacement is not, so text
                    ' with only `<A HREF=` is left alone. Only anchors whose first attribute is
                    ' href get the target.
                    If strHTML.Contains("<a href=") Then
                        strHTML = strHTML.ReplaceCaseInsensitive("<a href=", "<a target=""_blank"" href=")
                    End If
                End If
                ' Only one trailing LF is removed.
                If strHTML.EndsWith(vbLf) Then
                    strHTML = strHTML.Substring(0, strHTML.Length - 1)
                End If
                ' Placeholders are restored after Markdig, so the blocks reach the output
                ' unparsed. This relies on Markdig emitting the placeholder text literally.
                If ScriptBlocks IsNot Nothing Then
                    Dim i As Integer
                    For Each strBlock As String In ScriptBlocks
                        strHTML = strHTML.Replace($"%x-tascript-{i}%", strBlock)
                        i += 1
                    Next
                End If
                If RemoveOuterP = False Then
                    Return Indent(strHTML)
                End If
                ' Only the first `<p>` and the last `</p>` are stripped, so `<p>a</p>` followed by
                ' `<p>b</p>` becomes `a</p>` followed by `<p>b`. Output that does not start with
                ' `<p>` is untouched.
                If strHTML.StartsWith("<p>") Then
                    strHTML = strHTML.TrimStartIfEqualTo("<p>")
                    strHTML = strHTML.Trim.TrimEndIfEqualTo("</p>")
                End If
                Return Indent(strHTML)
            Catch
                Return Text
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Splits the HTML into lines, trims them and drops blank ones, then prefixes two spaces per
    ''' nesting level. Closing tags lower the level before their line is written and opening tags
    ''' raise it afterwards, so a closer lines up with its opener. For example, level 2 gives "--",
    ''' which becomes four spaces. A level below zero writes no indent. Any exception returns the
    ''' input unindented.
    ''' </summary>
    Private Function Indent(ByVal HTML As String) As String
        Try
            Dim objList As List(Of String) = HTML.SplitToListCrLf
            Dim sb As New System.Text.StringBuilder
            Dim sLine As String
            Dim sLineCheck As String
            Dim i As Integer
            Dim sIndent As String = ""
            Dim blnIsPreformat As Boolean
            For Each sLineCheck In objList
                sLine = sLineCheck.Trim
                If sLine.Length > 0 Then
                    ' Removing a level of indent
                    If sLine = "</head>" Then
                        i -= 1
                    End If
                    If sLine = "</body>" Then
                        i -= 1
                    End If
                    If sLine = "</tbody>" Then
                        i -= 1
                    End If
                    If sLine = "</thead>" Then
                        i -= 1
                    End If
                    If sLine = "</tr>" Then
                        i -= 1
                    End If
                    If sLine = "</td>" Then
                        i -= 1
                    End If
                    If sLine = "</table>" Then
                        i -= 1
                    End If
                    If sLine = "</style>" Then
                        i -= 1
                    End If
                    If sLine = "</div>" Then
                        i -= 1
                    End If
                    ' Pairs with the raise below for a `<p>` line that does not close itself:
                    ' `<p>first<br />` raises the level, and a later `last</p>` lowers it.
                    If sLine.EndsWith("</p>") And sLine.StartsWith("<p>") = False Then
                        i -= 1
                    End If
                    ' The line containing `</pre>` ends preformatted mode before it is written, so
                    ' that line is trimmed and indented like normal lines.
                    If blnIsPreformat = True Then
                        If sLine.Contains("</pre>") Then
                            blnIsPreformat = False
                        End If
                    End If
                    If blnIsPreformat = False Then
                        If i > 0 Then
                            sIndent = New String("-"c, i)
                            sIndent = sIndent.Replace("-", "  ")
                        Else
                            sIndent = ""
                        End If
                        sb.AppendLine($"{sIndent}{sLine}")
                    Else
                        ' Inside `<pre>` the original untrimmed line is written so that
                        ' preformatted whitespace is kept.
                        sb.AppendLine(sLineCheck)
                    End If
                    If sLine = "<head>" Then
                        i += 1
                    End If
                    If sLine = "<style>" Then
                        i += 1
                    End If
                    If sLine = "<tr>" Then
                        i += 1
                    End If
                    If sLine = "<td>" Then
                        i += 1
                    End If
                    If sLine.StartsWith("<p>") = True And sLine.EndsWith("</p>") = False Then
                        i += 1
                    End If
                    If sLine.StartsWith("<div") = True And sLine.EndsWith("</div>") = False Then
                        i += 1
                    End If
                    If sLine.StartsWith("<body") Then
                        i += 1
                    End If
                    If sLine.StartsWith("<tbody") Then
                        i += 1
                    End If
                    If sLine.StartsWith("<thead") Then
                        i += 1
                    End If
                    If sLine.StartsWith("<table") Then
                        i += 1
                    End If
                    ' Preformatted mode starts after the `<pre>` line is written, and it does so
                    ' even when that same line also holds `</pre>`.
                    If sLine.StartsWith("<pre>") Then
                        blnIsPreformat = True
                    End If
                End If
            Next
            Return sb.ToString
        Catch
            Return HTML
        End Try
    End Function

End Class
