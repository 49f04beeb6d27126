' Splits a Markdown help document into a flat, document-ordered list of heading topics, links each
' topic to its parent, and answers lookups by heading, parent path and full title. Load fills
' Contents once per instance, from given text or from the help file that LoadDocument reads.
' TopicAddLine cleans each body line, and knowledge-base mode adds extra cleanup plus a root topic
' for any text before the first heading. A topic's Index is also its position in Contents, and
' Parent holds a parent's Id (Index + 10000) or 0; FindParent and ParentPath rely on both.
' Separate export routines split whole files into per-section Markdown pages and build a JSON
' catalogue of built-in actions.
Imports System.Text

Public Class clsMarkdownContents
    ''' <summary>
    ''' Set only once a document has actually been read, so Load runs its parse a single time and
    ''' TopicForHeading and ContentForAndBelowHeading can trigger it lazily; a failed read leaves it
    ''' False so a later call retries.
    ''' </summary>
    Private blnLoadedMain As Boolean
    ''' <summary>
    ''' Set in LoadDocument when the derived root title contains a fixed name; TopicAddLine then
    ''' still rewrites "(#" anchors to absolute help-page links in knowledge-base mode instead of
    ''' stripping them.
    ''' </summary>
    Private blnIsThinkAutomation As Boolean

    ''' <summary>
    ''' Running topic counter that becomes each new topic's Index, which keeps Index equal to the
    ''' topic's position in Contents (the knowledge-base root takes 0 and bumps it to 1).
    ''' </summary>
    Private intCount As Integer
    Private strHelpFile As String = ""
    Private strRootTitle As String = ""

    ''' <summary>
    ''' Optional file path
    ''' </summary>
    ''' <param name="UseFilePath"></param>
    Public Sub New(Optional UseFilePath As String = "")
        ' An empty path is resolved later in LoadDocument to the default help file under the
        ' application root.
        strHelpFile = UseFilePath
        Contents = New List(Of clsMarkdownContentsTopic)
    End Sub

    ''' <summary>
    ''' Root title if available
    ''' </summary>
    ''' <returns></returns>
    Public Property RootTitle As String
        Get
            Return strRootTitle
        End Get
        Set(value As String)
            strRootTitle = value
        End Set
    End Property

    ''' <summary>
    ''' Reads in the md file
    ''' </summary>
    ''' <returns></returns>
    Private ReadOnly Property LoadDocument As List(Of String)
        Get
            Try
                ' The root title is derived here from the file name, so it stays as set beforehand
                ' when Load is given text directly.
                If strHelpFile.Length = 0 Then strHelpFile = $"{LocalSettings.ApplicationRoot}ThinkAutomation.md"
                RootTitle = TitleFromFileName
                If RootTitle.Contains("ThinkAutomation") Then blnIsThinkAutomation = True
                Dim strFile As String = ReadFileToString(strHelpFile)
                If Not String.IsNullOrEmpty(strFile) Then
                    ' The True argument to SplitToListCrLf is passed as the extension defines it;
                    ' an empty or unreadable file yields Nothing, which Load treats as nothing to
                    ' parse.
                    Return strFile.SplitToListCrLf(True)
                Else
                    Return Nothing
                End If
            Catch ex As Exception
                SystemError("clsMarkdownContents.LoadDocument", "")
                Return Nothing
            End Try
        End Get
    End Property

    Public Sub Load(Optional MarkdownText As String = "")
        ' Split Markdown text by heading syntax
        Try
            ' Contents is never cleared, so this guard is what stops a second call from appending
            ' duplicate topics.
            If blnLoadedMain Then Exit Sub
            Dim strMarkDown As List(Of String) = Nothing
            If Not String.IsNullOrEmpty(MarkdownText) Then
                strMarkDown = MarkdownText.SplitToListCrLf(True)
            Else
                strMarkDown = LoadDocument
            End If

            If strMarkDown IsNot Nothing Then
                blnLoadedMain = True
                Dim objTopic As clsMarkdownContentsTopic = Nothing
                Dim strLineLevel As String = ""
                Dim strOnlyHeading As String = ""
                Dim intHeadingPos As Integer

                Dim blnIsCode As Boolean
                ' For knowledge base create an additional root topic with the content before the first heading
                If ForKnowledgeBase Then
                    Dim objRootCon As clsMarkdownContentsTopic = Nothing
                    For Each strLine As String In strMarkDown
                        If strLine.StartsWith("#") Then Exit For
                        If strLine.StartsWith("---") Then
                        ElseIf strLine = "[Toc]" Then

                        ElseIf strLine.StartsWith("<img ") Then

                        Else
                            If objRootCon Is Nothing Then
                                objRootCon = New clsMarkdownContentsTopic(0)
                                objRootCon.Heading = RootTitle
                                intCount += 1
                            End If
                            objRootCon.AddLine(strLine)
                        End If
                    Next
                    If objRootCon IsNot Nothing Then
                        Contents.Add(objRootCon)
                    End If
                End If

                For Each Line As String In strMarkDown
                    ' A line starting with ``` toggles code mode, so "#" lines inside fenced code
                    ' are kept as body text rather than treated as headings.
                    If Line.StartsWith("```") Then blnIsCode = Not blnIsCode
                    ' Lines of six or more "#" never start a topic and fall to the body branch
                    ' below.
                    If Line.StartsWith("#") And Not Line.StartsWith("######") And Not blnIsCode Then
                        ' The level is the text before the first space, e.g. "## Send **Email**"
                        ' gives level "##" (2) and heading "Send Email" once asterisks are
                        ' removed; "#NoSpace" has no space, so its level is empty and it is
                        ' treated as body text.
                        intHeadingPos = Line.IndexOf(" ")
                        If intHeadingPos > 0 Then
                            strLineLevel = Line.Substring(0, intHeadingPos).Trim
                            strOnlyHeading = Line.Substring(intHeadingPos + 1).Trim
                            strOnlyHeading = strOnlyHeading.Replace("*", "").Trim
                        Else
                            strLineLevel = ""
                            strOnlyHeading = ""
                        End If
                        ' A heading named Contents is dropped entirely; its line is not added to
                        ' any topic.
                        If strOnlyHeading = "Contents" Then
                            ' Ignore
                        ElseIf strLineLevel.Length > 0 And strLineLevel.Length <= AutoSplitHeadingLevel And AutoSplitHeadingLevel > 0 Then
                            objTopic = New clsMarkdownContentsTopic(intCount)
                            objTopic.Heading = strOnlyHeading
                            objTopic.Level = strLineLevel.Length
                            Contents.Add(objTopic)
                            intCount += 1
                        ElseIf objTopic IsNot Nothing Then
                            TopicAddLine(objTopic, Line)
                        End If
                    Else
                        ' Lines before the first split heading have no topic yet and are discarded
                        ' here.
                        If objTopic IsNot Nothing Then
                            TopicAddLine(objTopic, Line)
                        End If
                    End If
                Next

                ' Find parent
                For Each objContent As clsMarkdownContentsTopic In Contents
                    ' Runs after all topics exist because FindParent looks back through Contents
                    ' by index.
                    objContent.Parent = FindParent(objContent)
                Next

            End If
        Catch ex As Exception

        End Try
    End Sub

    Private Sub TopicAddLine(ThisTopic As clsMarkdownContentsTopic, Line As String)
        Try
            If ThisTopic Is Nothing Then Exit Sub
            ' Horizontal rules and [Toc] markers are dropped from topic bodies.
            If Line.StartsWith("---") Then Exit Sub
            If Line = "[Toc]" Then Exit Sub
            ' Bare anchors such as "(#send-email)" become links to the online help page, except in
            ' knowledge-base mode for other documents, where RemoveInternalLink strips them
            ' instead.
            If Not ForKnowledgeBase Or blnIsThinkAutomation Then Line = Line.Replace("(#", $"({AppHelpPage}#")
            Line = Line.Replace(vbTab, "  ")
            If ForKnowledgeBase Then
                'Cleanup for Open AI
                'Remove top level 
                If Line.StartsWith(">") Then
                    If Line.Length > 1 Then
                        Line = Line.Substring(1).Trim
                    Else
                        Line = ""
                    End If
                End If
                'Bold
                If Line.StartsWith("**") AndAlso Line.EndsWith("**") Then
                    Line = $"# {Line.Replace("*", "")}"
                ElseIf Line.StartsWith("#") Then
                    'Standardise headings
                    Line = Line.TrimStartIfEqualToRepeat("#")
                    Line = $"# {Line}"
                End If

                ' Checked after the anchor rewrite above, so for the main help document the links
                ' already point at the help page and no longer match "](#".
                If Line.Contains("](#") Then Line = RemoveInternalLink(Line)
                If Line.Contains("\") Then Line = Line.UnEscapeMarkDown
            End If

            ThisTopic.AddLine(Line)
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Replaces each same-page link with its text, e.g. "[Send Email](#send-email)" gives "Send
    ''' Email", leaving external links alone; on a regex failure the line is returned unchanged.
    ''' </summary>
    Private Function RemoveInternalLink(Line As String) As String
        Try
            ' Define the regex pattern to match the link syntax
            Dim pattern As String = "\[([^\]]*)\]\(#[^)]*\)"
            ' Define the replacement string (which uses the captured text from the original link text)
            Dim replacement As String = "$1"
            ' Use Regex.Replace to find and replace all matches in the input string
            Return Text.RegularExpressions.Regex.Replace(Line, pattern, replacement)
        Catch
            Return Line
        End Try
    End Function

    Public Sub CreateMKDocs()
        ' Runs CreateMKDocsFile over three fixed source files, each into its own subfolder.
        CreateMKDocsFile("D:\Distribution\ThinkAutomation5\Docs\ThinkAutomation.md", "Reference")
        CreateMKDocsFile("D:\Distribution\ThinkAutomation5\Docs\ThinkAutomationGettingStarted.md", "GettingStarted")
        CreateMKDocsFile("D:\Distribution\ThinkAutomation5\Docs\ThinkAutomationExamples.md", "Examples")

    End Sub

    ''' <summary>
    ''' Splits a file at level-1 "# " headings outside code into one page per section named after
    ''' the heading, rewrites same-page anchors to cross-page links, and writes a SUMMARY.md index.
    ''' </summary>
    Public Sub CreateMKDocsFile(MarkDownFile As String, SubFolder As String)
        Dim objMKSplit As List(Of String) = ReadFileToString(MarkDownFile).SplitToListCrLf(True)
        Dim strLine As String
        Dim strHeading As String = ""
        Dim objNewFile As New StringBuilder
        Dim strNewFile As String
        Dim objSummary As New StringBuilder
        Dim strStripped As String
        Dim blnNewTopic As Boolean
        Dim blnIsCode As Boolean
        Dim objDict As New Dictionary(Of String, String)
        Dim strFile As String
        Dim objDictData As New List(Of String)
        Dim strBaseFolder As String = $"C:\Projects\ThinkAutomationRepos\TA Help Wiki\docs\{SubFolder}\"
        If IO.Directory.Exists(strBaseFolder) = False Then
            IO.Directory.CreateDirectory(strBaseFolder)
        End If

        ' Every existing file except index.md is deleted, so each run fully regenerates the
        ' folder.
        If IO.Directory.Exists(strBaseFolder) Then
            Dim dirInfo As New IO.DirectoryInfo(strBaseFolder)
            For Each fili As IO.FileInfo In dirInfo.GetFiles
                If fili.Name <> "index.md" Then
                    fili.Delete()
                End If
            Next
        End If

        For Each strLine In objMKSplit
            If strLine.StartsWith("```") Then
                blnIsCode = Not blnIsCode
            End If

            If strLine.StartsWith("# ") And Not blnIsCode Then
                ' At the first heading nothing is written yet, so any text before it stays in the
                ' buffer and ends up in the first section's page.
                If blnNewTopic Then
                    strNewFile = objNewFile.ToString.Trim
                    ' If the heading or buffered text is empty, the buffer is not cleared and its
                    ' lines carry into the next section.
                    If strHeading.Length > 0 And strNewFile.Length > 0 Then
                        strFile = $"{strBaseFolder}{strHeading}.md"
                        objDictData.Add(strFile)
                        WriteTextFile(strNewFile, strFile, False)
                        objSummary.AppendLine($"* [{strHeading}]({strHeading}.md)")
                        strHeading = ""
                        objNewFile.Clear()
                    End If
                Else
                    blnNewTopic = True
                End If
                ' The heading is set before the anchor code below, so a "# X" line's own anchor
                ' already maps to X.md.
                strHeading = strLine.Substring(2).Trim
            End If
            If Not blnIsCode Then
                If strLine.StartsWith("#") Then
                    ' Builds a slug like the page anchors, e.g. "## Send Email." under "# Actions"
                    ' gives key "#send-email" with value "Actions.md#send-email"; only the first
                    ' section using a slug is kept.
                    strStripped = strLine.Replace("#", "").Trim.ToLower
                    strStripped = strStripped.Replace(".", "")
                    strStripped = strStripped.Replace(" ", "-")
                    strStripped = strStripped.Replace("&amp;", "and")
                    strStripped = $"#{strStripped}"
                    If Not objDict.ContainsKey(strStripped) Then objDict.Add(strStripped, $"{strHeading}.md{strStripped}")
                End If
            End If
            ' Three specific logo image lines are left out of the generated pages.
            If Not (strLine = "<img src=""https://helpfiles.example/help/applogo.png"" alt=""ThinkAutomation Logo""  />" Or
                    strLine = "<img src=""https://helpfiles.example/help/applogo_white.png"" alt=""ThinkAutomation Logo""  />" Or
                    strLine = "![ThinkAutomation Logo](https://helpfiles.example/help/applogo.png)") Then
                objNewFile.AppendLine(strLine)
            End If
        Next

        ' The last section has no following heading to trigger a write, so it is flushed here.
        strNewFile = objNewFile.ToString.Trim
        If strHeading.Length > 0 And strNewFile.Length > 0 Then
            strFile = $"{strBaseFolder}{strHeading}.md"
            objDictData.Add(strFile)
            WriteTextFile(strNewFile, strFile, False)
            objSummary.AppendLine($"* [{strHeading}]({strHeading}.md)")
        End If

        ' Loop through list of files and replace text, then save
        For Each strMKDFile As String In objDictData
            strNewFile = ReadFileToString(strMKDFile).Trim
            For Each kvp As KeyValuePair(Of String, String) In objDict
                ' The second pass turns "(#send-email" into "(Actions.md#send-email" in every
                ' page, matching case-insensitively.
                If strNewFile.Contains($"({kvp.Key}") Then strNewFile = strNewFile.ReplaceCaseInsensitive($"({kvp.Key}", $"({kvp.Value}")
            Next
            WriteTextFile(strNewFile, strMKDFile, False)
        Next

        ' Save Summary
        WriteTextFile(objSummary.ToString, $"{strBaseFolder}SUMMARY.md", False)

    End Sub

    Public Function CreateBuiltInActionsJson() As String
        Try
            ' If this heading is missing, CodeTopic is Nothing, the next loop throws, and the
            ' catch returns an empty string.
            Dim CodeTopic As clsMarkdownContentsTopic = TopicForHeading("Built-In Automation Actions")
            Dim CodeTopics As New List(Of clsMarkdownContentsTopic)
            For Each objTopic As clsMarkdownContentsTopic In Contents
                ' Only direct children of that heading are taken; each child's heading becomes the
                ' ClassGroup.
                If objTopic.Parent = CodeTopic.Id Then
                    CodeTopics.Add(objTopic)
                End If
            Next

            Dim jBuildIn As New Chilkat.JsonArray
            Dim objOBJ As Chilkat.JsonObject
            Dim strText As String
            Dim strHTML As String
            Dim strClassName As String
            Dim objLines As List(Of String)
            Dim strIcon As String
            Dim strLink As String
            Dim intPos As Integer
            Dim strClassGroup As String
            Dim strClassDesc As String
            Dim intColor As Integer
            Dim objToHTML As New clsMarkDownToHTML
            Dim objActionsAvail As List(Of clsActionAvailable) = (New clsSolution).AvailableActions(LocalSettings.ActionClasses)
            Dim strFile As String

            For Each objTopic As clsMarkdownContentsTopic In CodeTopics
                strClassGroup = objTopic.Heading
                objLines = objTopic.Content.ToString.SplitToListCrLf(False)

                For Each strLine As String In objLines
                    ' Each line is expected as "* [Desc](link) : markdown". Substring(2) drops the
                    ' "* " marker. Lines too short for this, or without a link before " :", are
                    ' skipped.
                    If strLine.Length < 2 Then Continue For
                    strLine = strLine.Substring(2)
                    intPos = strLine.IndexOf(" :")
                    If intPos > 0 AndAlso strLine.Substring(0, intPos).Contains("](") Then
                        strHTML = strLine.Substring(intPos + 2).Trim
                        strLine = strLine.Substring(0, intPos).Trim
                        intPos = strLine.IndexOf("]")
                        ' Trace for "[Send Email](link) : Sends **mail**": ClassDesc is "Send
                        ' Email", and the link is the text after "](" minus its closing ")", while
                        ' HTML is converted from "Sends **mail**".
                        strClassDesc = strLine.Substring(1, intPos - 1)
                        strLink = strLine.Substring(intPos + 2)
                        strLink = strLink.Substring(0, strLink.Length - 1)
                        ' Help-page links are pointed at the action-types reference page on the
                        ' support wiki instead.
                        strLink = strLink.Replace(AppHelpPage, $"{SupportWikiLink}Reference/Automation%20Action%20Types")
                        strHTML = objToHTML.HTMLFromMarkDown(strHTML, True, False, False).Trim

                        strIcon = ""
                        strClassName = ""
                        For Each objActAvail As clsActionAvailable In objActionsAvail
                            ' The first available action whose description matches
                            ' case-insensitively supplies ClassName and a lowercase hex colour,
                            ' e.g. 255 gives "ff"; with no match both stay empty.
                            If objActAvail.ClassDesc.ToLower = strClassDesc.ToLower Then
                                intColor = LocalSettings.ClassColourStyle(objActAvail.ClassName)
                                strIcon = intColor.ToString("x")
                                strClassName = objActAvail.ClassName
                                Exit For
                            End If
                        Next
                        objOBJ = New Chilkat.JsonObject
                        objOBJ.AddStringAt(-1, "ClassName", strClassName)
                        objOBJ.AddStringAt(-1, "ClassGroup", strClassGroup)
                        objOBJ.AddStringAt(-1, "ClassDesc", strClassDesc)
                        objOBJ.AddStringAt(-1, "Html", strHTML)
                        objOBJ.AddStringAt(-1, "Link", strLink)
                        objOBJ.AddStringAt(-1, "Icon", strIcon)
                        ' AddObjectCopyAt with -1 appends a copy of the object to the end of the
                        ' array.
                        jBuildIn.AddObjectCopyAt(-1, objOBJ)

                    End If
                Next
            Next


            ' Pretty-printed output; the JSON file is written to DataPath and then the wiki pages
            ' are regenerated, and the file path is returned.
            jBuildIn.EmitCompact = False
            strText = jBuildIn.Emit

            strFile = $"{LocalSettings.DataPath}BuiltInActions.json"
            WriteTextFile(strText, strFile, False)

            CreateMKDocs()

            Return strFile
        Catch
            SystemError("clsMarkdownContents.CreateBuiltInActionsJson", "")
            Return ""
        End Try
    End Function

    Private Function FindParent(ThisTopic As clsMarkdownContentsTopic) As Integer
        Try
            ' Scans backwards from the previous entry for the nearest topic with a lower Level,
            ' using Index as the list position; the first entry has nothing before it and gets 0.
            If ThisTopic.Id > 0 Then
                For intFind As Integer = ThisTopic.Index - 1 To 0 Step -1
                    If Contents(intFind).Level < ThisTopic.Level Then Return Contents(intFind).Id
                Next
            End If
            Return 0
        Catch
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' Full parent path. i.e. Declarations: Conditions
    ''' </summary>
    ''' <returns></returns>
    Default Public ReadOnly Property ParentPath(ThisTopic As clsMarkdownContentsTopic) As String
        Get
            Try
                ' Parent 0 means a top-level topic. Parent Ids are mapped back to list positions
                ' by subtracting 10000, and headings are joined upward, e.g. "Actions: Email".
                If ThisTopic.Parent = 0 Then Return ""
                Dim strPath As String = ""
                Dim objParent As clsMarkdownContentsTopic = Contents.Item(ThisTopic.Parent - 10000)
                If objParent IsNot Nothing Then
                    Do
                        If strPath.Length > 0 Then strPath = $": {strPath}"
                        strPath = objParent.Heading & strPath
                        If objParent.Parent > 0 Then
                            objParent = Contents.Item(objParent.Parent - 10000)
                        Else
                            objParent = Nothing
                        End If
                    Loop Until objParent Is Nothing
                End If
                Return strPath
            Catch
                Return ""
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Topics in document order; each topic's Index matches its position here.
    ''' </summary>
    Public Contents As List(Of clsMarkdownContentsTopic)

    Private ReadOnly AppHelpPage As String = "https://helpfiles.example/help/ThinkAutomation.html"
    Private ReadOnly SupportWikiLink As String = "https://supportwiki.example/"

    Public ReadOnly Property TitleFromFileName As String
        Get
            Try
                If Not String.IsNullOrEmpty(strHelpFile) Then
                    ' Takes the file name without extension and turns separators, hyphens and
                    ' underscores into single spaces.
                    Return strHelpFile.NameFromPath.FileNameWithoutExtension.RemoveInvalidFileNameChars(" ", False, False).ReplaceCommonSeparators(" ").TrimInside.Replace("-", " ").Replace("_", " ")
                Else
                    Return ""
                End If
            Catch
                Return ""
            End Try
        End Get
    End Property

    Public ReadOnly Property FullTitle(ThisTopic As clsMarkdownContentsTopic) As String
        Get
            Try
                Dim strTitle As String = ParentPath(ThisTopic)
                If strTitle.Length > 0 Then
                    ' The heading is not repeated when it matches the whole parent path.
                    If strTitle.ToLower.Trim = ThisTopic.Heading.ToLower.Trim Then
                        ' Ignore
                    Else
                        strTitle = $"{strTitle} : {ThisTopic.Heading}"
                    End If
                Else
                    strTitle = ThisTopic.Heading
                End If
                strTitle = strTitle.TrimBlanks
                strTitle = strTitle.RemoveInvalidFileNameChars(" ", False, True)
                ' Underscores, presumably left by the invalid-character replacement, become
                ' commas; spacing and doubled commas are collapsed and outer commas trimmed before
                ' every comma is re-spaced as ", ".
                strTitle = strTitle.Replace("_", ",")
                strTitle = strTitle.Replace(" ,", ",")
                strTitle = strTitle.Replace(", ", ",")
                strTitle = strTitle.Replace(",,", ",")
                strTitle = strTitle.TrimStartAndEndIfEqualTo(",")
                strTitle = strTitle.Replace(",", ", ")
                ' An empty result falls back to RootTitle; any error returns the bare heading.
                If strTitle.Length = 0 Then strTitle = RootTitle
                Return strTitle
            Catch
                Return ThisTopic.Heading
            End Try
        End Get
    End Property

    Public ReadOnly Property TopicForHeading(Heading As String) As clsMarkdownContentsTopic
        Get
            Try
                If blnLoadedMain = False Then Load("")
                Heading = Heading.ToLower.Trim
                For Each objTopic As clsMarkdownContentsTopic In Contents
                    ' Matches the first topic whose heading equals the trimmed input, ignoring
                    ' case; no match returns Nothing.
                    If objTopic.Heading.ToLower = Heading Then Return objTopic
                Next
                Return Nothing
            Catch
                Return Nothing
            End Try
        End Get
    End Property

    Public ReadOnly Property ContentForAndBelowHeading(Heading As String) As String
        Get
            Try
                If blnLoadedMain = False Then Load("")
                ' "For Each" is looked up under its full heading text.
                If Heading = "For Each" Then Heading = "For Each Loop.. Next Loop"
                Dim objTopic As clsMarkdownContentsTopic = TopicForHeading(Heading)
                If objTopic IsNot Nothing Then
                    Dim objContent As New StringBuilder(objTopic.Content.ToString)
                    For Each objCon As clsMarkdownContentsTopic In Contents
                        ' Later topics are appended until one at the same or a higher level (lower
                        ' or equal Level) ends the subtree; each is given a "###" heading line.
                        If objCon.Id > objTopic.Id Then
                            If objCon.Level <= objTopic.Level Then Exit For
                            objContent.AppendLine($"### {objCon.Heading}")
                            objContent.Append(objCon.Content.ToString)
                        End If
                    Next
                    Return objContent.ToString
                Else
                    Return ""
                End If
            Catch
                Return ""
            End Try
        End Get
    End Property

    Public ReadOnly Property LocalLink(Link As String) As String
        Get
            If (Link.StartsWith(AppHelpPage) Or
                Link.StartsWith(SupportWikiLink)) AndAlso
                Not Link.ContainsCaseInsensitive("/examples/") And
                Not Link.ContainsCaseInsensitive("/gettingstarted/") Then
                ' Turns help or wiki links, except example and getting-started pages, into a plain
                ' topic name, e.g. "#send-email" gives "send email" and "a---b" gives "a - b".
                Link = Link.Replace(AppHelpPage, "").Replace(SupportWikiLink, "").Replace("---", " | ").Replace("-", " ").Replace(" | ", " - ")
                If Link.StartsWith("#") OrElse Link.StartsWith("/") Then Link = Link.Substring(1)
            End If
            Return Link
        End Get
    End Property

    ''' <summary>
    ''' Headings deeper than this level are kept as body text rather than split into topics.
    ''' </summary>
    Private _AutoSplitHeadingLevel As Integer = 5
    Private _ForKnowledgeBase As Boolean

    Public Property AutoSplitHeadingLevel As Integer
        Get
            Return _AutoSplitHeadingLevel
        End Get
        Set(value As Integer)
            _AutoSplitHeadingLevel = value
        End Set
    End Property

    Public Property ForKnowledgeBase As Boolean
        Get
            Return _ForKnowledgeBase
        End Get
        Set(value As Boolean)
            _ForKnowledgeBase = value
        End Set
    End Property
End Class

Public Class clsMarkdownContentsTopic
    Private intIndex As Integer

    Public Sub New(Index As Integer)
        intIndex = Index
        ' Id is offset by 10000 from Index so that 0 is free to mean no parent in Parent.
        Id = Index + 10000
        Content = New StringBuilder
    End Sub

    Public ReadOnly Property Index As Integer
        Get
            Return intIndex
        End Get
    End Property

    Public Property Id As Integer

    Public Property Heading As String

    Public Property Parent As Integer
    Public Property Level As Integer

    Public Property Content As StringBuilder

    Public Sub AddLine(Line As String)
        ' Leading blank lines are skipped so a topic's content starts at its first real line.
        If Line.Trim.Length = 0 And Content.Length = 0 Then
            ' Ignore as no need for blank lines at beginning
        Else
            Content.AppendLine(Line)
        End If
    End Sub

    Public Overrides Function ToString() As String
        ' Shows the parent Id and heading, e.g. "10002 - Email".
        Return $"{Parent} - {Heading}"
    End Function

End Class
