' Converts an HTML string into Markdown text through a fixed pipeline driven by Convert. ToXML
' cleans the HTML and turns it into indented XML with Chilkat, moving CDATA code into CDataBlocks
' behind numbered placeholders. BuildFromXML then hands each XML line to ProcessLine, which
' appends Markdown to MD or, inside a top-level table, into a Chilkat Csv. Many private flags
' (link, list, table, pre, blockquote, spacing) carry state from one line to the next. CleanUp,
' AddCodeBlocks and AddLineEndings then rewrite the text in that order, and each one reads
' Markdown and rebuilds MD.
Imports Chilkat

Public Class clsHTMLToMarkdown


    ''' <summary>
    ''' Intermediate XML written by ToXML and split into lines by BuildFromXML; ToXML sets it to an
    ''' empty string when any step throws.
    ''' </summary>
    Private XML As String
    ''' <summary>
    ''' Output buffer. Convert recreates it, ProcessLine fills it, and CleanUp and AddLineEndings
    ''' each replace it with a fresh builder built from Markdown.
    ''' </summary>
    Private MD As Text.StringBuilder
    ''' <summary>
    ''' List state: LiNumbers picks "1. " over "- ", LiNum counts items and restarts at every list
    ''' open and close, and LiLevel is the nesting depth that sets the indent.
    ''' </summary>
    Private LiNumbers As Boolean
    Private LiNum As Integer
    Private LiLevel As Integer
    ''' <summary>
    ''' Collects a text element whose opening and closing tags sit on different lines, until the
    ''' closing line emits it.
    ''' </summary>
    Private TextTagContent As New Text.StringBuilder
    ''' <summary>
    ''' Code taken out of CDATA sections; placeholder number N refers to index N - 1, because the
    ''' number is the list count right after the Add.
    ''' </summary>
    Private CDataBlocks As New List(Of String)

    ''' <summary>
    ''' Exists only between the outermost &lt;table&gt; and its matching &lt;/table&gt;; cells of
    ''' the top-level table collect here before being rendered as one Markdown table.
    ''' </summary>
    Private TableCSV As Csv
    Private InTable As Boolean
    Private InTableHeader As Boolean
    ''' <summary>
    ''' Table nesting depth; only level 1 rows and cells go into TableCSV, and text from deeper
    ''' tables is written straight into MD.
    ''' </summary>
    Private TableLevel As Integer
    ''' <summary>
    ''' Both counters are 1-based (incremented by &lt;tr&gt; and by &lt;td&gt;/&lt;th&gt;);
    ''' AppendTable subtracts to get Csv indexes.
    ''' </summary>
    Private TableRow As Integer
    Private TableColumn As Integer
    Private TableHasHeader As Boolean

    Private InPreTag As Boolean
    Private InUL As Boolean
    Private InLink As Boolean
    Private LinkText As New Text.StringBuilder
    Private InBlockQuote As Boolean
    Private AppendSpaceAfterInline As Boolean
    ''' <summary>
    ''' When True, AppendTextBlock adds one trailing space. ProcessLine sets it for every line
    ''' outside links and pre blocks, and inline markup tags clear it so the following text joins
    ''' the marker.
    ''' </summary>
    Private AppendSpace As Boolean
    Private LinkHref As String = ""

    Public Sub New()

    End Sub

    ''' <summary>
    ''' Prefix joined to relative hrefs in AppendLink; when empty, hrefs stay as written.
    ''' </summary>
    Public Property BaseURL As String = ""
    Public Property IncludeImages As Boolean = True
    Public Property IncludeLinks As Boolean = True
    Public Property AddTitleAsHeading As Boolean = True
    Public Property ForKnowledgeBase As Boolean = False
    ''' <summary>
    ''' Input. ToXML overwrites it with the rebuilt and tag-stripped HTML, so after Convert it no
    ''' longer holds the original text.
    ''' </summary>
    Public Property HTML As String = ""
    Public Property Markdown As String = ""

    Dim strDropClasses As String = ""
    ''' <summary>
    ''' Default tag part of DropTags. It must be kept in step with DropTagsList below, because the
    ''' setter fills both only when a new value is assigned.
    ''' </summary>
    Dim strDropTags As String = "header,nav,footer"
    Dim DropTagsList As New List(Of String) From {"header", "nav", "footer"}
    Dim DropClassNamesList As New List(Of String)
    ''' <summary>
    ''' Setter syntax is "tag,tag,[classes name,name]". Example: "Header,Nav[classes ad,promo]" is
    ''' lowercased and trimmed; Substring(idx + 8) gives " ad,promo]", because 8 is the length of
    ''' "[classes" without its space. The "]" and spaces are then trimmed off to leave "ad,promo",
    ''' and the tag part becomes "header,nav". The getter afterwards returns only the tag part.
    ''' </summary>
    Public Property DropTags As String '  'header,nav,[classes ad]
        Get
            Return strDropTags
        End Get
        Set(value As String)
            ' Compares the raw value before lowercasing, so the same text in other letter case is
            ' parsed again.
            If value = strDropTags Then Exit Property
            strDropTags = value.ToLower.Trim
            strDropClasses = ""
            Dim idx As Integer = strDropTags.IndexOf("[classes ")
            If idx <> -1 Then
                strDropClasses = strDropTags.Substring(idx + 8)
                strDropTags = strDropTags.Substring(0, idx)
                strDropClasses = strDropClasses.TrimEndIfEqualTo("]").Trim
            End If
            DropTagsList = strDropTags.SplitToList(",", False)
            DropClassNamesList = strDropClasses.SplitToList(",", False)
        End Set
    End Property

    ''' <summary>
    ''' Returns "" for empty input or any exception, and returns the input unchanged when it tests
    ''' as JSON or not as HTML. Only MD and CDataBlocks are reset here, so the other state fields
    ''' start from whatever an earlier run left. The order matters: code placeholders are restored
    ''' after CleanUp, so its replacements and blank-line removal never touch code text, and
    ''' AddLineEndings runs last so it sees the final lines.
    ''' </summary>
    Public ReadOnly Property Convert As String
        Get
            Try
                If String.IsNullOrEmpty(HTML) = False Then
                    If HTML.IsJson = False Then
                        If HTML.IsHtml Then
                            MD = New Text.StringBuilder
                            CDataBlocks = New List(Of String)

                            ToXML()

                            BuildFromXML()

                            CleanUp()

                            AddCodeBlocks()

                            AddLineEndings()

                            Return Markdown.Trim
                        Else
                            Return HTML
                        End If
                    Else : Return HTML
                    End If
                Else : Return ""
                End If
            Catch
                Return ""
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Rebuilds the head, removes scripts, styles and dropped tags as text, then converts to XML
    ''' with Chilkat. Next it strips attributes and pruned tags in the DOM and stores non-compact
    ''' XML, so ProcessLine can match one bare tag per line.
    ''' </summary>
    Private Sub ToXML()
        Try
            If String.IsNullOrEmpty(HTML) = False Then
                '-- rebuild the html header
                Dim idx As Integer = HTML.IndexOf("<body", StringComparison.OrdinalIgnoreCase)
                ' Runs only when "<body" is found after the first character. Everything up to the
                ' end of the body start tag is replaced by a minimal head that keeps only the
                ' title, which drops meta, link and other head content.
                If idx > 0 Then
                    Dim strTitle As String = HTML.ExtractTag("title").Trim
                    Dim startTags As String
                    If strTitle.Length > 0 Then
                        startTags = String.Format("<html><head><title>{0}</title></head><body>", strTitle.HTMLEncode)
                    Else
                        startTags = "<html><body>"
                    End If
                    ' Skips past the attributes of the body tag so its attributes are discarded
                    ' along with it.
                    idx = HTML.IndexOf(">", idx + 1)
                    If idx <> -1 Then
                        HTML = startTags & HTML.Substring(idx + 1)
                    End If
                End If

                idx = HTML.IndexOf("<script", StringComparison.OrdinalIgnoreCase)
                If idx > 0 Then
                    HTML = HTML.RemoveHTMLTag("script")
                End If
                idx = HTML.IndexOf("<style", StringComparison.OrdinalIgnoreCase)
                If idx > 0 Then
                    HTML = HTML.RemoveHTMLTag("style")
                End If

                ' Dropped tags are removed here in the HTML text and again below with PruneTag,
                ' which catches elements that only appear once the HTML is parsed.
                If String.IsNullOrEmpty(DropTags) = False Then
                    ' Example "header", "footer", "pre"
                    For Each tag As String In DropTagsList
                        HTML = HTML.RemoveHTMLTag(tag)
                    Next
                End If

                Dim htx As New HtmlToXml

                htx.UnlockComponent("YOUR_CHILKAT_UNLOCK_CODE")

                '-- set ouput charset
                htx.XmlCharset = "utf-8"
                htx.Nbsp = 3

                htx.Html = HTML

                ' Keeps bold, italic and similar formatting tags in the XML so ProcessLine can
                ' turn them into Markdown markers.
                htx.UndropTextFormattingTags()

                '-- the content belongs to the HTML stage so drop
                htx.DropTagType("comment")
                htx.DropTagType("font")
                htx.DropTagType("style")
                htx.DropTagType("script")
                htx.DropTagType("form")
                ' Drop any remaining images if not converting them.
                If IncludeImages = False Then htx.DropTagType("img")

                '-- do the work
                XML = htx.ToXml

                '-- placeholder for cdata as source code with crlf for lines. sometimes <br> when tidy outputs new lines as html tags even in pre or code tags
                RemoveCodeBlocks()

                Dim xml2 As New Chilkat.Xml
                Dim sbXml As New Chilkat.StringBuilder

                xml2.LoadXml2(XML, False)

                ' Trims content and attribute whitespace and lowercases tag names, so the
                ' exact-string cases in ProcessLine such as "<p>" can match.
                xml2.Scrub("ContentTrimEnds,ContentTrimInside,AttrTrimEnds,AttrTrimInside,LowercaseTag")
                xml2.PruneAttribute("style")
                xml2.PruneAttribute("width")
                xml2.PruneAttribute("height")
                xml2.PruneAttribute("border")
                xml2.PruneAttribute("cellspacing")
                xml2.PruneAttribute("cellpadding")
                xml2.PruneAttribute("align")
                xml2.PruneAttribute("valign")
                xml2.PruneAttribute("bgcolor")

                ' some tags get dropped earlier as are easier to do in the HTML. But some falsely nest other tags breaking conversion to markdown. 
                ' At this point we can safely remove large sections as the tables are readable and you can see if garbage enters an element. Also, swapping tags
                ' for <p> tags allows for categorization instead of filtering. ie. header and footer elements containing menues or search/contact us buttons.
                If String.IsNullOrEmpty(DropTags) = False AndAlso DropTagsList IsNot Nothing Then
                    For Each strTag As String In DropTagsList
                        If strTag.Trim.Length > 0 Then xml2.PruneTag(strTag.Trim.ToLower)
                    Next
                End If

                '-- get the dom ready by visiting the root node
                xml2.GetRoot2()

                '-- drop any matching element names
                If strDropClasses.Length = 0 Then
                    xml2.PruneAttribute("class")
                    xml2.PruneAttribute(":class")
                Else
                    xml2 = xml2.XMLRemoveTagsWithClassOrIdNames(DropClassNamesList)
                    xml2.PruneAttribute("class")
                    xml2.PruneAttribute(":class")
                End If

                xml2.PruneAttribute("id")
                xml2.PruneTag("script")
                xml2.PruneTag("style")
                xml2.PruneTag("form")
                xml2.RemoveAllAttributes()

                ' Cdata and EmitCompact = False make GetXml write indented output with elements on
                ' their own lines, which BuildFromXML depends on because it processes one line at
                ' a time.
                xml2.Cdata = True

                xml2.EmitCompact = False

                '-- must initialize the string builder in the next step
                sbXml = New Chilkat.StringBuilder
                ' Walks every node and removes attributes from all but a and img elements, whose
                ' href, src and alt values AppendLink and AppendImage parse from the line text.
                Do While xml2.NextInTraversal2(sbXml)


                    If xml2.Tag <> "a" And xml2.Tag <> "img" Then xml2.RemoveAllAttributes()
                Loop

                XML = xml2.GetXml()

            Else : XML = ""
            End If
        Catch
            XML = ""
        End Try
    End Sub

    ''' <summary>
    ''' Replaces each non-blank CDATA section with "%CODEBLOCK_n_%" and stores its HTML-decoded
    ''' content. Example: "a&lt;![CDATA[x=1]]&gt;b" has idx 1 and idxEnd 13, and len = 13 - 1 - 9 =
    ''' 3 gives "x=1". The XML becomes "a%CODEBLOCK_1_%b". A section with no closing marker ends the
    ''' loop.
    ''' </summary>
    Private Sub RemoveCodeBlocks()
        Try
            Dim strBefore As String
            Dim strAfter As String
            Dim strCode As String

            Dim start As String = "<![CDATA["
            Dim arrEnd As String = "]]>"
            Dim startLen As Integer = start.Length

            ' Empty CDATA sections are removed, and a section holding one space becomes that
            ' space, before the main scan.
            XML = XML.Replace(String.Format("{0}{1}", start, arrEnd), "")
            XML = XML.Replace(String.Format("{0} {1}", start, arrEnd), " ")

            Dim idx As Integer = XML.IndexOf(start)
            If idx <> -1 Then
                Dim idxEnd As Integer
                Dim len As Integer

                Do
                    strBefore = XML.Substring(0, idx)
                    idxEnd = XML.IndexOf(arrEnd, idx + startLen)
                    If idxEnd <> -1 Then
                        ' Adding 3 skips the "]]>" marker; blank sections are cut out without a
                        ' placeholder.
                        strAfter = XML.Substring(idxEnd + 3)
                        len = idxEnd - idx
                        len = len - startLen
                        strCode = XML.Substring(idx + startLen, len)
                        If strCode.Trim.Length > 0 Then
                            CDataBlocks.Add(strCode.HTMLDecode)
                            XML = String.Format("{0}%CODEBLOCK_{1}_%{2}", strBefore, CDataBlocks.Count, strAfter)

                        Else
                            XML = strBefore & strAfter
                        End If
                        idx = XML.IndexOf(start)
                    Else : idx = -1
                    End If

                Loop While idx <> -1
            End If
        Catch
            ' do nothing
        End Try
    End Sub

    ''' <summary>
    ''' Restores code into Markdown. Adding 11 moves past "%CODEBLOCK_", the number up to "_%"
    ''' selects CDataBlocks(id - 1), and Replace swaps every copy of that placeholder. Example:
    ''' "%CODEBLOCK_2_%" parses "2" and inserts CDataBlocks(1). An id beyond the list throws, and
    ''' the catch leaves the remaining placeholders in the text.
    ''' </summary>
    Private Sub AddCodeBlocks()
        Try
            Dim idx As Integer = Markdown.IndexOf("%CODEBLOCK_")
            If idx >= 0 Then
                Dim idx2 As Integer
                Dim id As Integer
                Do
                    idx += 11
                    idx2 = Markdown.IndexOf("_%", idx)
                    If idx2 <> -1 Then
                        id = Markdown.Substring(idx, idx2 - idx).IntFromString
                        If id > 0 Then Markdown = Markdown.Replace(String.Format("%CODEBLOCK_{0}_%", id), CDataBlocks(id - 1))
                        idx = Markdown.IndexOf("%CODEBLOCK_")

                    Else : idx = -1
                    End If

                Loop While idx <> -1
            End If
        Catch
            ' do nothing
        End Try
    End Sub

    ''' <summary>
    ''' Each line of the indented XML holds one tag or one text element, and ProcessLine consumes
    ''' them in document order.
    ''' </summary>
    Private Sub BuildFromXML()
        Try
            Dim LinesList As List(Of String) = XML.SplitToListCrLf(False)

            For Each strLine As String In LinesList
                ProcessLine(strLine)
            Next
        Catch
            ' do nothing
        End Try
    End Sub

    ''' <summary>
    ''' Moves MD into Markdown and tightens spaces inside emphasis (" ** " becomes "** "). It
    ''' removes doubled brackets, normalises Unicode and collapses repeated blank lines. Then it
    ''' drops lines left from empty structures, such as a lone "&gt;" from a blockquote or "-" from
    ''' an empty list item.
    ''' </summary>
    Private Sub CleanUp()
        Try
            Dim strline As String


            Markdown = MD.ToString

            Markdown = Markdown.Replace(" ** ", "** ")
            Markdown = Markdown.Replace(" * ", "* ")
            Markdown = Markdown.Replace("[[", "[")
            Markdown = Markdown.Replace("]]", "]")

            Markdown = Markdown.NormalizeUnicodeText(False)
            Markdown = Markdown.RemoveRepeatedBlankLines

            Dim lines As List(Of String) = Markdown.SplitToListCrLf(True)

            MD = New Text.StringBuilder

            Dim strTrimmed As String
            Dim blnKeepLine As Boolean
            Dim idx As Integer
            Dim cr As String

            For Each strline In lines
                strTrimmed = strline.Trim
                blnKeepLine = True

                If strTrimmed = ">" Or strTrimmed = "-" Or strTrimmed = "]>" Or strTrimmed = "[" Or strTrimmed = "]" Then
                    blnKeepLine = False
                ElseIf strline.StartsWith("#") Then
                    idx = strline.IndexOf(" ")
                    If idx <> -1 Then
                        cr = strline.Substring(idx)
                        cr = cr.TrimInside
                        cr = Me.ConvertLinksToText(cr)
                        If cr.Length = 0 Then blnKeepLine = False
                        strline = String.Format("{0} {1}", strline.Substring(0, idx), cr)
                    End If
                End If

                If blnKeepLine = True Then
                    If strline.Length > 0 Then
                        MD.AppendLine(strline)
                    Else : MD.AppendLine()
                    End If
                End If
            Next

            Me.Markdown = MD.ToString()
        Catch
            ' do nothing
        End Try
    End Sub

    Private Function ConvertLinksToText(Line As String) As String
        Try
            If Line.Contains("[") And Line.Contains("]") And Line.Contains("(") And Line.Contains(")") Then
                'extract hyperlink url placeholder from line
                Dim strLink As String
                Dim idx1 As Integer
                Dim idx2 As Integer
                Do
                    idx1 = Line.IndexOf("(")
                    If idx1 <> -1 Then
                        idx2 = Line.IndexOf(")", idx1 + 1)
                        If idx2 <> -1 Then
                            strLink = Line.Substring(idx1, idx2 - idx1 + 1)
                            ' Replace removes every copy of the same parenthesised text at once;
                            ' the loop stops once no "(" with a later ")" remains.
                            Line = Line.Replace(strLink, "")
                        Else : idx1 = -1
                        End If
                    End If
                Loop While idx1 <> -1

                If Line.Length > 0 Then
                    Line = Line.Replace("[", " ")
                    Line = Line.Replace("]", " ")
                End If
                Return Line.Trim
            Else : Return Line
            End If
        Catch
            Return Line
        End Try
    End Function

    ''' <summary>
    ''' Turns pairs of single-backtick marker lines into fenced code blocks, then ends every line
    ''' with two spaces (Markdown hard breaks), and writes blank lines as two spaces. Input with one
    ''' line or none returns early with Markdown unchanged.
    ''' </summary>
    Private Sub AddLineEndings()
        Try
            Dim lines As List(Of String) = Markdown.SplitToListCrLf(True)
            If lines.Count <= 1 Then Exit Sub

            '-- wrap code blocks with tick marks ```backslash returns```
            Dim strline As String
            Dim strTrimmed As String
            Dim inCodeblock As Boolean
            Dim idx2 As Integer
            Dim idx As Integer
            Dim lang As String = ""
            Dim ticks As String = ""
            Dim AnyTicks As Boolean

            For i As Integer = 0 To lines.Count - 1
                strline = lines(i)
                strTrimmed = strline.Trim
                ' idx2 counts the pieces of a block: the text after the opening backtick, each
                ' line in between, and the text before the closing backtick. Only blocks with two
                ' or more pieces get fences. Example: "`", "x", "`" counts 1 and stays as is,
                ' while "`", "x", "y", "`" counts 2 and is fenced.
                If LineIsCodeBlockMarker(strTrimmed) Then
                    If inCodeblock = False Then
                        lang = strline.ExtractAfter("`")
                        inCodeblock = True
                        idx = i
                        idx2 = 0
                        If lang.Length > 0 Then
                            ' Text that shared the opening marker line is put on its own line
                            ' after the fence through the "%%/n%%" placeholder, which becomes CRLF
                            ' at the end.
                            lang = String.Format("%%/n%%{0}", lang)
                            idx2 = 1

                        End If
                    Else
                        ticks = strline.ExtractTo("`")
                        inCodeblock = False
                        If ticks.Length > 0 Then
                            ticks = String.Format("{0}%%/n%%", ticks)
                            idx2 += 1
                        End If
                        If idx2 > 1 Then
                            lines(idx) = String.Format("```{0}", lang)
                            lines(i) = String.Format("{0}```", ticks)
                            AnyTicks = True
                        End If
                        idx2 = 0
                        lang = ""
                        ticks = ""
                    End If

                ElseIf inCodeblock = True Then
                    idx2 += 1
                End If
            Next
            MD = New Text.StringBuilder

            For Each strline In lines
                If strline.Length > 0 Then
                    If strline.EndsWith(" ") = False Then
                        MD.AppendLine(strline & "  ")
                    Else : MD.AppendLine(strline)
                    End If
                Else : MD.AppendLine("  ")

                End If
            Next
            Me.Markdown = MD.ToString

            ' The placeholder is replaced only when at least one block was fenced, since otherwise
            ' none was written.
            If AnyTicks Then Markdown = Markdown.Replace("%%/n%%", String.Format("{0}", vbCrLf))

        Catch

        End Try

    End Sub

    ''' <summary>
    ''' A marker line contains a backtick but no "```", and is either "`" alone or has a backtick at
    ''' exactly one end. Example: "`x" and "x`" are markers, while "`x`" starts and ends with one
    ''' and counts as inline code.
    ''' </summary>
    Private Function LineIsCodeBlockMarker(Line As String) As Boolean
        Try
            If Line.Contains("`") Then ' It is a tick mark
                If Line.Contains("```") Then ' It is a standard markdown code block already. Skip it.
                    Return False
                ElseIf Line.StartsWith("`") Or Line.EndsWith("`") Then
                    If Line = "`" Then Return True
                    If Line.StartsWith("`") And Line.EndsWith("`") = False Then Return True
                    If Line.EndsWith("`") And Line.StartsWith("`") = False Then Return True
                End If

            End If
            Return False
        Catch
            Return False
        End Try

    End Function

#Region "Html src code to markdown text"


    ''' <summary>
    ''' Sends text into the current table cell while a table is open, otherwise straight to MD.
    ''' </summary>
    Private Sub Append(Text As String)
        Try
            If Me.InTable Then
                AppendTable(Text)
            Else : MD.Append(Text)
            End If
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Decodes entities first, then adds the pending space. Inside a link, brackets and parentheses
    ''' become spaces so the link text cannot break the "[text](href)" syntax built at "&lt;/a&gt;".
    ''' </summary>
    Private Sub AppendTextBlock(Text As String)
        Try
            Text = Me.TextDecoded(Text)
            If Me.AppendSpace Then Text &= " " ' AppendSpace is for <text>hello</text>nothing here</text>here = markdown "hello** Nothing here**Here" bad 

            If InLink Then
                Text = Text.Replace("[", " ")
                Text = Text.Replace("]", " ")
                Text = Text.Replace(")", " ")
                Text = Text.Replace("(", " ")
                Me.LinkText.Append(Text.TrimBlanks)
            ElseIf Me.InTable Then
                AppendTable(Text)
            Else : MD.Append(Text)
            End If
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Inside a table, header text never gets line breaks because it becomes column names. Outside
    ''' tables a newline is written only at root, so within lists, links and blockquotes this call
    ''' does nothing.
    ''' </summary>
    Private Sub AppendLine()
        Try

            If Me.InTable Then

                If InTableHeader = False Then
                    AppendTable(vbCrLf)
                End If
            ElseIf Me.InRoot Then
                MD.AppendLine()
            End If

        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Writes into the top-level table once a cell has started (TableColumn &gt; 0). Header text is
    ''' appended to the current column name, except lone "*" or "**" markers. Body text is appended
    ''' to the current cell. Example: with column names, the header row is TableRow 1, so the first
    ''' body row is TableRow 2 and idxRow 0. Other text goes to MD, and an exception appends a
    ''' newline to MD.
    ''' </summary>
    Private Sub AppendTable(Text As String)
        Try


            If Me.TableLevel = 1 Then
                If Me.TableCSV IsNot Nothing And TableColumn > 0 Then
                    Dim strPreviousCellValue As String
                    If InTableHeader Then
                        If Text <> "*" And Text <> "**" Then
                            TableCSV.HasColumnNames = True
                            strPreviousCellValue = TableCSV.GetColumnName(TableColumn - 1)
                            If String.IsNullOrEmpty(strPreviousCellValue) = False Then Text = strPreviousCellValue & Text
                            TableCSV.SetColumnName(TableColumn - 1, Text)
                        End If
                    ElseIf TableRow > 0 Then
                        Dim idxRow As Integer
                        If TableCSV.HasColumnNames Then
                            idxRow = TableRow - 2
                        Else : idxRow = TableRow - 1
                        End If

                        If idxRow >= 0 Then
                            strPreviousCellValue = TableCSV.GetCell(idxRow, TableColumn - 1)
                            If String.IsNullOrEmpty(strPreviousCellValue) = False Then Text = strPreviousCellValue & Text
                            TableCSV.SetCell(idxRow, TableColumn - 1, Text)
                        Else : MD.Append(Text)
                        End If

                    Else : MD.Append(Text)
                    End If
                Else : MD.Append(Text)
                End If
            Else : MD.Append(Text)
            End If
        Catch
            MD.AppendLine()
        End Try
    End Sub

    ''' <summary>
    ''' Strips a CDATA wrapper only when it encloses the whole trimmed text. It turns the nbsp forms
    ''' into spaces and tabs into two spaces, then HTML-decodes the rest.
    ''' </summary>
    Private Function TextDecoded(Text As String) As String
        Try
            If Text.Trim.StartsWith("<![CDATA[") And Text.Trim.EndsWith("]]>") Then
                Text = Text.TrimStartIfEqualTo("<![CDATA[")
                Text = Text.TrimEndIfEqualTo("]]>")
            End If
            Text = Text.Replace("&nbsp;", " ")
            ' The order handles double-encoded spaces. "&amp;nbsp;" becomes "&nbsp;", then a
            ' space.
            Text = Text.Replace("&amp;nbsp;", "&nbsp;")
            Text = Text.Replace(";nbsp", "nbsp")
            Text = Text.Replace("&nbsp;", " ")
            Text = Text.Replace("&#160;", " ")
            Text = Text.Replace("&amp;nbsp;", " ")
            Text = Text.Replace(vbTab, "  ")
            Text = Text.HTMLDecode
            Return Text
        Catch
            Return Text
        End Try
    End Function

    ''' <summary>
    ''' Handles the text elements in the XML. "&lt;text/&gt;" becomes a space except inside pre. A
    ''' one-line element is extracted whole. A multi-line element is buffered from its opening line
    ''' (Substring(6) skips "&lt;text&gt;") until a line ending in "&lt;/text&gt;". Returning True
    ''' tells ProcessLine the line is consumed.
    ''' </summary>
    Private Function AppendText(Line As String) As Boolean
        Try
            If Line.Trim = "<text/>" Then
                If Me.InPreTag = False Then Append(" ")
                Return True
            ElseIf Line.Contains("<text>") And Line.Contains("</text>") Then
                Dim txt As String = Line.ExtractTag("text")
                Me.AppendTextBlock(txt)
                Return True

            ElseIf Line.TrimStart.StartsWith("<text>") Then
                TextTagContent.Clear()
                Dim Content As String = Line.TrimStart.Substring(6)
                Me.TextTagContent.AppendLine(Content)
                Return True
            ElseIf Line.TrimEnd.EndsWith("</text>") Then
                Dim Content As String = Line.TrimEndIfEqualTo("</text>")
                Me.TextTagContent.AppendLine(Content)
                Me.AppendTextBlock(TextTagContent.ToString)
                TextTagContent.Clear()
                Return True
            Else : Return False
            End If

        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Starts link capture. Example: for `&lt;a href="x"&gt;`, idx is 3 and Substring(9) skips
    ''' `href="` to give `x"&gt;`, which is cut at the quote to leave "x". A single-quoted href
    ''' makes Substring throw, and the line then falls through to the tag switch. Relative hrefs get
    ''' BaseURL prefixed after their leading "/" is removed.
    ''' </summary>
    Private Function AppendLink(Line As String) As Boolean
        Try
            ' the href could be invalid in a changing webpage but linktext still valid 
            ' IncludeLinks refers to all links or no links. AddTilteAsH1 is mostly what it is for
            If Line.Trim.StartsWith("<a ") Then
                Line = Line.Trim
                Dim idx As Integer = Line.IndexOf("href=")
                If idx > 0 Then
                    LinkHref = Line.Substring(idx + 6)
                    Dim idxEnd As Integer = LinkHref.IndexOf(""""c)
                    LinkHref = LinkHref.Substring(0, idxEnd)
                    If String.IsNullOrEmpty(BaseURL) = False AndAlso LinkHref.StartsWith("http://") = False And LinkHref.StartsWith("https://") = False And LinkHref.StartsWith("www.") = False And LinkHref.StartsWith("mailto:") = False And LinkHref.StartsWith("#") = False Then
                        LinkHref = LinkHref.TrimStartIfEqualTo("/")
                        LinkHref = BaseURL.AppendForwardSlashIfMissing & LinkHref
                    End If
                    ' InLink makes InRoot False until "</a>", so the text inside goes to LinkText
                    ' instead of MD.
                    AppendSpace = False
                    Me.InLink = True
                    LinkText.Clear()
                End If
                Return True
            Else : Return False
            End If
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Writes "![alt](src)" on its own line; images inside links are swallowed without output.
    ''' Example: `&lt;img src="p.png" alt="Logo"/&gt;` loses "&lt;img " and the alt attribute, then
    ''' `src="`, "&gt;", "/" and spaces, leaving `p.png"` before the enclosing quote is trimmed. Any
    ''' other attribute left on the tag stays in the target text.
    ''' </summary>
    Private Function AppendImage(Line As String) As Boolean
        Try
            If Line.Trim.StartsWith("<img ") Then
                If InLink = False Then
                    Line = Line.Trim
                    Line = Line.Substring(5)
                    Dim strAlt As String = ""
                    Dim idxEnd As Integer
                    Dim idx As Integer = Line.IndexOf("alt=")
                    If idx >= 0 Then
                        strAlt = Line.Substring(idx + 5)
                        idxEnd = strAlt.IndexOf(""""c)
                        strAlt = strAlt.Substring(0, idxEnd)
                        Line = Line.Replace(String.Format("alt=""{0}""", strAlt), "")

                    End If
                    Line = Line.Replace("src=""", "")
                    Line = Line.TrimEndIfEqualTo(">")
                    Line = Line.TrimEndIfEqualTo("/")
                    Line = Line.Trim
                    Line = Line.TrimEnclosingChars("""")
                    MD.AppendLine(String.Format("![{0}]({1})", strAlt, Line))
                End If
                AppendSpace = False
                Return True
            Else : Return False
            End If
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Guarantees a blank line: one newline when the output already ends with one, two otherwise.
    ''' Like AppendLine it writes only at root or in a table body.
    ''' </summary>
    Private Sub NewPara()
        Dim lineEnded As Boolean = EndIsNewLine()
        AppendLine()
        If lineEnded = False Then AppendLine()
    End Sub

    Private Sub EndPara()
        If EndIsNewLine() = False Then AppendLine()
    End Sub

    ''' <summary>
    ''' Text, links and images are tried first. With links or images turned off, "&lt;a ...&gt;" and
    ''' "&lt;img ...&gt;" lines match no case below and vanish while their text still flows. The
    ''' Select matches whole trimmed lines, which works because attributes were removed from every
    ''' other element.
    ''' </summary>
    Private Sub ProcessLine(Line As String)
        Try
            If AppendText(Line) Then Exit Sub
            If Me.IncludeLinks Then If AppendLink(Line) Then Exit Sub
            If Me.IncludeImages Then If AppendImage(Line) Then Exit Sub

            Line = Line.Trim
            If Me.InLink = False And Me.InPreTag = False Then AppendSpace = True

            Select Case Line

                Case "<p>", "<p/>"
                    NewPara()

                Case "</p>", "</div>"
                    If InRoot Or Me.InTable Then
                        If Me.InUL = False Then EndPara()
                    End If

                ' Writes directly to MD, so the title heading appears even if the title element
                ' sits in a context where Append would route elsewhere.
                Case "<title>"
                    If InRoot Then
                        If Me.AddTitleAsHeading Then
                            MD.AppendLine()
                            MD.Append("# ")
                            AppendSpace = False
                        End If
                    End If

                ' Heading prefixes are written only at root; inside lists, links, tables or
                ' blockquotes the heading text appears without "#".
                Case "<h1>" ' #
                    If InRoot Then
                        NewPara()
                        Append("# ")
                    End If
                    AppendSpace = False
                Case "<h2>" ' ##
                    If InRoot Then
                        NewPara()
                        Append("## ")
                    End If
                    AppendSpace = False
                Case "<h3>" ' ###
                    If InRoot Then
                        NewPara()
                        Append("### ")
                    End If
                    AppendSpace = False
                Case "<h4>" ' ####
                    If InRoot Then
                        NewPara()
                        Append("#### ")
                    End If
                    AppendSpace = False
                Case "<h5>" ' #####
                    If InRoot Then
                        NewPara()
                        Append("##### ")
                    End If
                    AppendSpace = False
                Case "<h6>" ' ######
                    If InRoot Then
                        NewPara()
                        Append("###### ")
                    End If
                    AppendSpace = False
                ' EndPara ends the heading line and the extra AppendLine leaves a blank line after
                ' it.
                Case "</h1>", "</h2>", "</h3>", "</h4>", "</h5>", "</h6>", "</title>"
                    If InRoot Then
                        EndPara()
                        AppendLine()
                    End If
                    AppendSpace = False

                Case "<span>" ' span do not evaluate for spacing
                    EndsWithSpace()

                Case "</span>"
                    AddInlineSpace()

                ' AddInlineSpace separates the marker from a preceding word; the " ** " to "** "
                ' replacement in CleanUp then pulls stray inner spaces back.
                Case "<b>", "<strong>"
                    AddInlineSpace()
                    If InRoot Or Me.InTable Then Append("**")

                    AppendSpace = False

                Case "</b>", "</strong>"
                    If InRoot Or Me.InTable Then Append("**")
                    AddInlineSpace()
                    AppendSpace = False

                Case "<i>", "<em>"
                    AddInlineSpace()
                    If InRoot Or Me.InTable Then Append("*")
                    AppendSpace = False

                Case "</i>", "</em>"
                    If InRoot Or Me.InTable Then Append("*")
                    AddInlineSpace()
                    AppendSpace = False

                Case "<var>"
                    If InRoot Or Me.InTable Then Append(" *")
                    AppendSpace = False
                Case "</var>"
                    If InRoot Or Me.InTable Then Append("* ")
                    AppendSpace = False

                Case "<s>", "<strike>"
                    EndsWithSpace()
                    If InRoot Or Me.InTable Then Append("~~")
                    AppendSpace = False

                Case "</s>", "</strike>"
                    If InRoot Or Me.InTable Then Append("~~")
                    AddInlineSpace()
                    AppendSpace = False

                Case "<mark>"
                    EndsWithSpace()
                    If InRoot Then Append("==")
                    AppendSpace = False

                Case "</mark>"
                    If InRoot Then Append("==")
                    AddInlineSpace()
                    AppendSpace = False

                ' LiLevel counts nesting depth; only the outermost list adds a line before it,
                ' since nested ones start on an item line.
                Case "<ul>"
                    If LiLevel = 0 Then AppendLine()
                    LiNumbers = False
                    LiNum = 0
                    LiLevel += 1
                    InUL = True

                Case "<ol>"
                    If LiLevel = 0 Then AppendLine()
                    LiNumbers = True
                    LiNum = 0
                    LiLevel += 1
                    InUL = True

                Case "</ul>", "</ol>"
                    AppendLine()
                    AppendLine()
                    LiNumbers = False
                    LiNum = 0
                    InUL = False
                    LiLevel -= 1
                    If LiLevel < 0 Then LiLevel = 0

                ' Indents 4 spaces per level beyond the first (level 3 gives 8). Outside tables
                ' the newline goes straight to MD, because AppendLine is a no-op while InUL is
                ' set. Example: the second item of an ordered list writes "2. " plus the pending
                ' space when AppendSpace is True.
                Case "<li>"

                    Dim strTabs As String = ""
                    If LiLevel > 1 Then strTabs = New String(" "c, (LiLevel - 1) * 4)
                    If Me.InTable = False Then MD.AppendLine() Else AppendLine()
                    If LiNumbers Then
                        LiNum += 1
                        AppendTextBlock(String.Format("{0}{1}. ", strTabs, LiNum))
                    Else : AppendTextBlock(String.Format("{0}- ", strTabs))

                    End If

                Case "<pre>" ' pre formatted text
                    ' The colon joins both statements to the If, so InPreTag changes only when
                    ' InRoot is True.
                    If InRoot Then NewPara() : InPreTag = True
                    AppendSpace = False
                Case "</pre>"
                    If InRoot Then NewPara() : InPreTag = False


                ' Inside pre, code opens a fenced block; elsewhere it becomes inline backticks
                ' with no space before the code text.
                Case "<code>"
                    If InRoot Then
                        If InPreTag Then
                            AppendTextBlock("```")
                            AppendLine()

                        Else
                            AppendSpace = False
                            AppendTextBlock("`")
                        End If

                    End If

                Case "</code>" ' inline code
                    If InRoot Then
                        If InPreTag Then
                            AppendLine()
                            AppendTextBlock("```")
                        Else
                            AppendTextBlock("`")
                            AppendSpace = True
                        End If

                    End If

                Case "<kbd>", "<samp>"
                    EndsWithSpace()
                    If InRoot Or Me.InTable Then Append("`")
                    AppendSpace = False

                Case "</kbd>", "</samp>"
                    If InRoot Or Me.InTable Then Append("`")
                    AddInlineSpace()
                Case "<blockquote>"
                    ' InBlockQuote is set even when not at root, and it makes InRoot False until
                    ' "</blockquote>", so nested content skips the root-only formatting.
                    If InRoot Then NewPara() : Append("> ")
                    InBlockQuote = True
                Case "</blockquote>"
                    If InRoot Then EndPara()
                    InBlockQuote = False

                ' In table body cells the break becomes CRLF inside the cell; in header cells,
                ' lists, links and blockquotes it becomes a space.
                Case "<br/>", "<br>"
                    If InRoot Or (Me.InTable And InTableHeader = False) Then
                        AppendLine()
                    Else : Append(" ")
                    End If


                Case "<hr/>"
                    If InRoot Then NewPara() : Append("---") : AppendLine()
                Case "<dl>"
                    If InRoot Then NewPara()
                Case "</dl>"
                    If InRoot Then NewPara()
                Case "<dt>"
                    If InRoot Then AppendLine()

                Case "<dd>"
                    If InRoot Then AppendLine() : Append(": ")

                ' Only the outermost table creates the Csv and resets the counters; nested tables
                ' only raise TableLevel. AutoTrim is off so spaces between text pieces of a cell
                ' survive concatenation.
                Case "<table>"
                    If InTable = False And Me.TableLevel = 0 Then
                        InTable = True
                        InTableHeader = False
                        TableHasHeader = False
                        TableColumn = 0
                        TableRow = 0
                        TableCSV = New Chilkat.Csv
                        TableCSV.AutoTrim = False
                    End If

                    TableLevel += 1

                ' When the outermost table closes, the Csv is serialised, its emphasis spacing is
                ' tightened, and it is passed to MarkdownFromCSV with Not TableHasHeader. Any
                ' non-empty result is appended, and all table state is cleared for the next table.
                Case "</table>"
                    If InTable Then
                        TableLevel -= 1
                        If TableLevel = 0 Then
                            MD.AppendLine()
                            Dim jtoh As New clsJsonToHTML
                            Dim strConvertCsv As String = TableCSV.SaveToString

                            strConvertCsv = strConvertCsv.Replace(" ** ", "** ")
                            strConvertCsv = strConvertCsv.Replace(" * ", "* ")

                            Dim str As String = jtoh.MarkdownFromCSV(strConvertCsv, Not TableHasHeader)
                            If str.Length > 0 Then
                                MD.AppendLine()
                                MD.AppendLine(str)
                            End If
                            InTable = False
                            InTableHeader = False
                            TableHasHeader = False
                            TableRow = 0
                            TableColumn = 0
                            TableCSV = Nothing

                        End If
                    End If

                Case "<tr>"
                    If TableLevel = 1 Then
                        TableColumn = 0
                        TableRow += 1
                    End If
                ' Resetting TableRow lets the first <tr> inside thead count as row 1, so body rows
                ' start at index 0 in AppendTable.
                Case "<thead>"
                    If TableLevel = 1 Then
                        TableRow = 0
                        TableColumn = 0
                        InTableHeader = True
                        TableHasHeader = True

                    End If

                Case "</thead>"
                    If TableLevel = 1 Then
                        InTableHeader = False

                    End If
                ' Sets InTableHeader so this cell's text becomes a column name; "</th>" clears it
                ' again.
                Case "<th>"
                    If TableLevel = 1 Then
                        TableColumn += 1
                        InTableHeader = True
                        TableHasHeader = True

                    End If

                Case "</th>"
                    If TableLevel = 1 Then
                        InTableHeader = False
                    End If

                Case "<td>", "<td/>"
                    If TableLevel = 1 Then
                        TableColumn += 1
                    End If

                ' Emits the collected link. When the link text equals the href after the same
                ' trim, lowercase and trailing-slash treatment, only the href is written. A link
                ' with no text writes its href. With IncludeLinks off, LinkHref is still empty, so
                ' at most a trailing space is written.
                Case "</a>" ' Hyperlink text
                    InLink = False

                    If IncludeLinks Then
                        ' does the linktext match the hyperlink
                        Dim strText As String = Me.LinkText.ToString.Trim.ToLower.AppendForwardSlashIfMissing
                        Dim strHref As String = Me.LinkHref.Trim.ToLower.AppendForwardSlashIfMissing
                        If strText = strHref Then LinkText.Clear()
                        If LinkText.Length > 0 Then
                            If LinkHref.Length > 0 Then
                                AppendTextBlock(String.Format("[{0}]({1}) ", LinkText, LinkHref.Trim))
                            Else : AppendTextBlock(LinkText.ToString) ' no href. already added with space
                            End If
                        Else : AppendTextBlock(LinkHref) ' href
                        End If

                    Else
                        AppendTextBlock(LinkHref)

                    End If
                    LinkHref = ""
                    LinkText.Clear()

            End Select
        Catch

        End Try

    End Sub

    ''' <summary>
    ''' True only outside tables, links, lists and blockquotes; most block-level formatting in
    ''' ProcessLine is written only in this state.
    ''' </summary>
    Private ReadOnly Property InRoot As Boolean
        Get
            If InTable = False And InLink = False And InUL = False And InBlockQuote = False Then
                Return True
            Else : Return False
            End If

        End Get
    End Property

    Private Sub EndsWithSpace()
        AppendSpaceAfterInline = Me.EndIsWhiteSpace()
    End Sub

    ''' <summary>
    ''' Outside tables, looks at the last character of MD, and empty output counts as whitespace.
    ''' Inside a table, looks at the last cell of the Csv (last row, last column), not the current
    ''' cell. An empty cell counts as whitespace and a Csv with no rows or columns does not.
    ''' </summary>
    Private Function EndIsWhiteSpace() As Boolean
        Try
            Dim strEnd As String
            If InTable = False Then
                If MD.Length > 0 Then
                    strEnd = MD.ToString.Substring(MD.Length - 1, 1)
                    If strEnd = " " Or strEnd = Chr(10) Then Return True Else Return False
                Else : Return True
                End If
            Else
                If TableCSV IsNot Nothing Then
                    Dim row As Integer = TableCSV.NumRows - 1
                    Dim col As Integer = TableCSV.NumColumns - 1
                    If row >= 0 And col >= 0 Then
                        Dim strData As String = TableCSV.GetCell(row, col)
                        If String.IsNullOrEmpty(strData) = False Then
                            strEnd = strData.Substring(strData.Length - 1, 1)
                            If strEnd = " " Or strEnd = Chr(10) Then Return True Else Return False
                        Else : Return True
                        End If

                    End If
                End If


            End If
            Return False
        Catch
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Same lookup as EndIsWhiteSpace but true only for a trailing line feed. An empty MD counts as
    ''' a new line, while an empty table cell does not.
    ''' </summary>
    Private Function EndIsNewLine() As Boolean
        Try
            If InTable = False Then
                If MD.Length > 0 Then

                    Dim strEnd As String = MD.ToString.Substring(MD.Length - 1, 1)
                    If strEnd = Chr(10) Then Return True
                Else : Return True

                End If
            Else
                If TableCSV IsNot Nothing Then
                    Dim row As Integer = TableCSV.NumRows - 1
                    Dim col As Integer = TableCSV.NumColumns - 1
                    If row >= 0 And col >= 0 Then
                        Dim strData As String = TableCSV.GetCell(row, col)
                        If String.IsNullOrEmpty(strData) = False AndAlso strData.Substring(strData.Length - 1, 1) = Chr(10) Then Return True
                    End If
                End If


            End If
            Return False
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Adds a single space only when the output does not already end in a space or newline; outside
    ''' tables it writes only at root.
    ''' </summary>
    Private Sub AddInlineSpace()
        Try
            If EndIsWhiteSpace() = False Then
                If Me.InTable Then
                    AppendTable(" ")
                ElseIf Me.InRoot Then
                    MD.Append(" ")
                End If
            End If
        Catch

        End Try
    End Sub

#End Region

End Class
