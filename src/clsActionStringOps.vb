' Holds the settings for one text operation step and describes them as marked-up text, with the
' integer OperationType choosing which operation applies. OperationDesc maps each operation number
' from 0 to 32 to a label. ActionDescription puts that label first, then adds only the parameters
' the chosen case uses, then the AssignTo markup. RegexMatches and RegexReplace share one cached
' Regex, which is rebuilt only when the pattern or the ignore-case flag differs from the last
' call. Summarize runs text through the summarizer library and joins the sentences it returns.
Imports System.Text
Imports System.Text.RegularExpressions
Public Class clsActionStringOps
    Public Property _id As String = ThinkAutomationCoreClasses.TGlobals.UniqueKey
    Public Property ClassName As String = "StringOps"
    Public Property ClassDesc As String = "Text Operation"
    <Newtonsoft.Json.JsonIgnore()> <LiteDB.BsonIgnore()> Public Property ClassGroup As String = "General"
    ''' <summary>
    ''' Defaults to 4, which OperationDesc labels as converting to lower case; valid values run from
    ''' 0 to OperationTypesMax.
    ''' </summary>
    Public Property OperationType As Integer = 4
    Public Property Data As String = ""
    ''' <summary>
    ''' StartPos and Len are kept as strings, and ActionDescription shows them exactly as entered.
    ''' </summary>
    Public Property StartPos As String = ""
    Public Property Len As String = ""
    Public Property Format As String = ""
    ''' <summary>
    ''' ActionDescription also shows this value as the searched-for text for operation 6 (index of).
    ''' </summary>
    Public Property LookFor As String = "" 'Regex Pattern or JSON Path
    Public Property RegexAll As Boolean 'Find all matches
    Public Property RegexIgnoreCase As Boolean 'ignore case
    Public Property RegexReplace As String = "" 'replace with this marked up text
    ''' <summary>
    ''' Comma-separated tag names; ActionDescription shows them, with HTMLDropClassNames and the
    ''' suppress flags, only for the HTML conversions 15, 16, 21, 29 and 31.
    ''' </summary>
    Public Property HTMLDropTags As String = "header,nav,footer,form"
    Public Property HTMLDropClassNames As String = ""
    Public Property HTMLSupressLinks As Boolean = True
    Public Property HTMLSupressImages As Boolean
    ''' <summary>
    ''' SummaryPercent and SummarySentences are shown for operation 32. Their defaults of 25 differ
    ''' from Summarize's own optional defaults of 10 and 5.
    ''' </summary>
    Public Property SummaryPercent As Integer = 25
    Public Property SummarySentences As Integer = 25
    Public Property SummaryLang As String = "en"
    Public Property AssignTo As String = ""
    <Newtonsoft.Json.JsonIgnore()> <LiteDB.BsonIgnore()> Public ReadOnly Property ActionDescription As String
        Get
            ' The label comes from the default indexer, so an OperationType outside 0 to 32 gives
            ' an empty label, and the data value still follows it.
            Dim strRet As String = ThinkAutomationCoreClasses.TGlobals.MarkUpUnQuoted(Me.OperationDesc(Me.OperationType)) & ThinkAutomationCoreClasses.TGlobals.MarkUp(Data, ThinkAutomationCoreClasses.TGlobals.Theme.SyntaxColor.Param1)
            Select Case OperationType
                ' Right, Left and the three trims show only Len. For example, Left with Len "5"
                ' renders as the label, the data, then "(5)".
                Case 0, 1, 8, 9, 10
                    'StartLen(x)
                    strRet &= ThinkAutomationCoreClasses.TGlobals.MarkUp("(") & ThinkAutomationCoreClasses.TGlobals.MarkUp(Len, ThinkAutomationCoreClasses.TGlobals.Theme.SyntaxColor.Param2) & ThinkAutomationCoreClasses.TGlobals.MarkUp(")")
                Case 2, 20
                    'MID
                    strRet &= ThinkAutomationCoreClasses.TGlobals.MarkUp("(") & ThinkAutomationCoreClasses.TGlobals.MarkUp(StartPos, ThinkAutomationCoreClasses.TGlobals.Theme.SyntaxColor.Param2)
                    ' Len is optional for sub string and mask inside. StartPos "3" with an empty
                    ' Len renders "(3)", and with Len "4" it renders "(3,4)".
                    If Len.Length > 0 Then
                        strRet &= ThinkAutomationCoreClasses.TGlobals.MarkUp($",{Len}", ThinkAutomationCoreClasses.TGlobals.Theme.SyntaxColor.Param2)
                    End If
                    strRet &= ThinkAutomationCoreClasses.TGlobals.MarkUp(")")
                Case 6
                    'indexof
                    strRet &= ThinkAutomationCoreClasses.TGlobals.MarkUp("(") & ThinkAutomationCoreClasses.TGlobals.MarkUp(LookFor, ThinkAutomationCoreClasses.TGlobals.Theme.SyntaxColor.Param2) & ThinkAutomationCoreClasses.TGlobals.MarkUp(")")
                Case 27
                    'regex
                    strRet &= ThinkAutomationCoreClasses.TGlobals.MarkUp(LookFor, ThinkAutomationCoreClasses.TGlobals.Theme.SyntaxColor.Param2)
                    ' The "(All)" marker appears only when every match is wanted rather than just
                    ' the first.
                    If RegexAll Then strRet &= ThinkAutomationCoreClasses.TGlobals.MarkUp("(All)", ThinkAutomationCoreClasses.TGlobals.Theme.SyntaxColor.Param3)
                Case 28
                    'regex replace
                    strRet &= ThinkAutomationCoreClasses.TGlobals.MarkUp(LookFor, ThinkAutomationCoreClasses.TGlobals.Theme.SyntaxColor.Param2) & ThinkAutomationCoreClasses.TGlobals.MarkUp("With") & ThinkAutomationCoreClasses.TGlobals.MarkUp(RegexReplace, ThinkAutomationCoreClasses.TGlobals.Theme.SyntaxColor.Param2)
                    If RegexAll Then strRet &= ThinkAutomationCoreClasses.TGlobals.MarkUp("(All)", ThinkAutomationCoreClasses.TGlobals.Theme.SyntaxColor.Param3)
                Case 30
                    'json path
                    strRet &= ThinkAutomationCoreClasses.TGlobals.MarkUpUnQuoted("Path") & ThinkAutomationCoreClasses.TGlobals.MarkUp(LookFor, ThinkAutomationCoreClasses.TGlobals.Theme.SyntaxColor.Param2)
                Case 32
                    'Summarize
                    strRet &= ThinkAutomationCoreClasses.TGlobals.MarkUp($"{SummaryPercent}%", ThinkAutomationCoreClasses.TGlobals.Theme.SyntaxColor.Param2) & ThinkAutomationCoreClasses.TGlobals.MarkUp("Max Sentences") & ThinkAutomationCoreClasses.TGlobals.MarkUp(SummarySentences.ToString, ThinkAutomationCoreClasses.TGlobals.Theme.SyntaxColor.Param3)
                Case 7
                    'format
                    strRet &= ThinkAutomationCoreClasses.TGlobals.MarkUp("(") & ThinkAutomationCoreClasses.TGlobals.MarkUp(Format, ThinkAutomationCoreClasses.TGlobals.Theme.SyntaxColor.Param2) & ThinkAutomationCoreClasses.TGlobals.MarkUp(")")
                Case 15, 16, 21, 29, 31
                    'html to plain/xml/json/markdown
                    If String.IsNullOrEmpty(HTMLDropTags) = False Then strRet &= ThinkAutomationCoreClasses.TGlobals.MarkUp("Drop Tags") & ThinkAutomationCoreClasses.TGlobals.MarkUp(HTMLDropTags, ThinkAutomationCoreClasses.TGlobals.Theme.SyntaxColor.Param3)
                    If String.IsNullOrEmpty(HTMLDropClassNames) = False Then strRet &= ThinkAutomationCoreClasses.TGlobals.MarkUp("Drop Classes") & ThinkAutomationCoreClasses.TGlobals.MarkUp(HTMLDropClassNames, ThinkAutomationCoreClasses.TGlobals.Theme.SyntaxColor.Param3)
                    If HTMLSupressLinks Then strRet &= ThinkAutomationCoreClasses.TGlobals.MarkUp("(Suppress Links)", ThinkAutomationCoreClasses.TGlobals.Theme.SyntaxColor.Param3)
                    If HTMLSupressImages Then strRet &= ThinkAutomationCoreClasses.TGlobals.MarkUp("(Suppress Images)", ThinkAutomationCoreClasses.TGlobals.Theme.SyntaxColor.Param3)
            End Select
            strRet &= ThinkAutomationCoreClasses.TGlobals.MarkUpAssignTo(AssignTo)

            Return strRet
        End Get
    End Property

    ''' <summary>
    ''' Must equal the highest case in OperationDesc, so adding an operation means updating both.
    ''' </summary>
    <Newtonsoft.Json.JsonIgnore()> <LiteDB.BsonIgnore()> Public ReadOnly Property OperationTypesMax As Integer
        Get
            Return 32
        End Get
    End Property
    ''' <summary>
    ''' As the default property, an instance indexed by a number, for example obj(27), yields
    ''' "Extract: Regex".
    ''' </summary>
    <Newtonsoft.Json.JsonIgnore()> <LiteDB.BsonIgnore()> Default Public ReadOnly Property OperationDesc(OperationNumber As Integer) As String
        Get
            Select Case OperationNumber
                Case 0 : Return "Get: Right"
                Case 1 : Return "Get: Left"
                Case 2 : Return "Get: Sub String"
                Case 3 : Return "Convert: To Upper Case"
                Case 4 : Return "Convert: To Lower Case"
                Case 5 : Return "Get: Length"
                Case 6 : Return "Get: Index Of"
                Case 7 : Return "Set: Format"
                Case 8 : Return "Trim: Start"
                Case 9 : Return "Trim: End"
                Case 10 : Return "Trim: Start & End"
                Case 11 : Return "Trim: All Whitespace"
                Case 12 : Return "Trim: Blanks"
                Case 13 : Return "Convert: To Word Capitalized"
                Case 14 : Return "Convert: CamelCase To Words"
                Case 15 : Return "Convert: HTML To PlainText"
                Case 16 : Return "Convert: HTML To XML"
                Case 17 : Return "Convert: Markdown To HTML"
                Case 18 : Return "Mask: Mask Profanities"
                Case 19 : Return "Mask: Mask Credit Card Numbers"
                Case 20 : Return "Mask: Inside"
                Case 21 : Return "Convert: HTML To JSON"
                Case 22 : Return "Convert: CSV To HTML Table"
                Case 23 : Return "Convert: CSV To JSON Array"
                Case 24 : Return "Convert: JSON To CSV"
                Case 25 : Return "Convert: CSV To Markdown Table"
                Case 26 : Return "Convert: XML To JSON"
                Case 27 : Return "Extract: Regex"
                Case 28 : Return "Replace: Regex"
                Case 29 : Return "Convert: HTML To Markdown"
                Case 30 : Return "Extract: JSON Path"
                Case 31 : Return "Convert: HTML To PlainText (With Tables)"
                Case 32 : Return "Extract: Summarized Text"
            End Select
            Return ""
        End Get
    End Property
    ''' <summary>
    ''' Cache shared by RegexMatches and RegexReplace, so a run of calls with the same pattern and
    ''' case setting reuses one compiled Regex.
    ''' </summary>
    Private ThisRegex As Regex
    Private ThisRegexPattern As String = ""
    Private ThisRegexIgnoreCase As Boolean
    Public ReadOnly Property RegexMatches(Pattern As String, Data As String, IgnoreCase As Boolean, All As Boolean) As String
        Get
            Try
                ' An empty pattern or empty data skips all matching and falls through to return an
                ' empty string.
                If String.IsNullOrEmpty(Pattern) = False And String.IsNullOrEmpty(Data) = False Then
                    ' The Regex is rebuilt when none exists yet, the pattern changed, or the
                    ' ignore-case flag changed. An invalid pattern throws here and ends up as an
                    ' empty result through the Catch.
                    If ThisRegex Is Nothing Or ThisRegexPattern <> Pattern Or ThisRegexIgnoreCase <> IgnoreCase Then
                        ThisRegexPattern = Pattern
                        ThisRegexIgnoreCase = IgnoreCase
                        If IgnoreCase Then
                            ThisRegex = New Regex(Pattern, RegexOptions.IgnoreCase)
                        Else
                            ThisRegex = New Regex(Pattern)
                        End If
                    End If
                    ' With All, each match goes on its own line, and the final Trim removes the
                    ' trailing line break. For example, pattern \d+ on "a1b22" gives "1" and "22"
                    ' on two lines; without All it gives just "1".
                    If All Then
                        Dim Matches As MatchCollection = ThisRegex.Matches(Data)
                        If Matches IsNot Nothing Then
                            Dim sb As New StringBuilder
                            For Each Match As Match In Matches
                                sb.AppendLine(Match.Value)
                            Next
                            Return sb.ToString.Trim
                        Else
                            Return ""
                        End If
                    Else
                        Dim Match As Match = ThisRegex.Match(Data)
                        ' A failed match returns an empty string, not the input.
                        If Match IsNot Nothing AndAlso Match.Success Then
                            Return Match.Value
                        Else
                            Return ""
                        End If
                    End If
                End If
                Return ""
            Catch ex As Exception
                Return ""
            End Try
        End Get
    End Property
    Public ReadOnly Property RegexReplace(Pattern As String, Data As String, ReplaceWith As String, IgnoreCase As Boolean, All As Boolean) As String
        Get
            Try
                If String.IsNullOrEmpty(Pattern) = False And String.IsNullOrEmpty(Data) = False Then
                    ' The replacement text passes through ReplaceParserMarkers before use, so the
                    ' regex sees the converted form.
                    ReplaceWith = ReplaceWith.ReplaceParserMarkers()
                    If ThisRegex Is Nothing Or ThisRegexPattern <> Pattern Or ThisRegexIgnoreCase <> IgnoreCase Then
                        ThisRegexPattern = Pattern
                        ThisRegexIgnoreCase = IgnoreCase
                        If IgnoreCase Then
                            ThisRegex = New Regex(Pattern, RegexOptions.IgnoreCase)
                        Else
                            ThisRegex = New Regex(Pattern)
                        End If
                    End If
                    ' A count of 1 replaces only the first match. For example, pattern "a" with
                    ' "o" on "banana" gives "bonono" with All and "bonana" without it. Group
                    ' references in the replacement follow .NET substitution rules.
                    If All Then
                        Return ThisRegex.Replace(Data, ReplaceWith)
                    Else
                        Return ThisRegex.Replace(Data, ReplaceWith, 1)
                    End If
                End If
                ' An empty pattern or empty data returns an empty string, not the unchanged input.
                Return ""
            Catch ex As Exception
                ' Unlike RegexMatches, a failure here returns the input data unchanged.
                Return Data
            End Try
        End Get
    End Property
    Public ReadOnly Property Summarize(Text As String, Optional Percent As Integer = 10, Optional Sentences As Integer = 5, Optional Lang As String = "en") As String
        Get
            Try
                If String.IsNullOrEmpty(Text) = False Then
                    Text = Text.NormalizeUnicodeText
                    ' The summarizer receives the normalized text after TrimInside, and the
                    ' percent, sentence limit and language are passed through as its arguments.
                    Dim objSummary As ThinkAutomationTextSummarizer.SummarizedDocument = ThinkAutomationTextSummarizer.Summarizer.Summarize(New ThinkAutomationTextSummarizer.DirectTextContentProvider(Text.TrimInside), New ThinkAutomationTextSummarizer.SummarizerArguments() With {.MaxSummarySizeInPercent = Percent, .MaxSummarySentences = Sentences, .Language = Lang})
                    If objSummary IsNot Nothing Then
                        Dim sb As New System.Text.StringBuilder
                        For Each strSentence As String In objSummary.Sentences
                            ' Sentences of zero or one character are dropped, and a space goes
                            ' before every kept sentence except the first.
                            If strSentence.Length > 1 Then
                                If sb.Length > 0 Then sb.Append(" ")
                                strSentence = strSentence.Trim
                                Dim strEnd As String = strSentence.Substring(strSentence.Length - 1, 1)
                                ' A sentence not ending in . ! ? or a comma gets a period added,
                                ' so "Done" becomes "Done." and "Really?" stays as it is.
                                If strEnd <> "." AndAlso strEnd <> "!" AndAlso strEnd <> "?" AndAlso strEnd <> "," Then
                                    strSentence &= "." 'example: allowing "Please refresh the page. Simple refershing the page can help."
                                End If
                                sb.Append(strSentence.Trim)
                            End If
                        Next
                        Return sb.ToString
                    Else
                        Return ""
                    End If
                End If
                Return ""
            Catch ex As Exception
                ' On failure the text is returned, already unicode-normalized if that step
                ' completed.
                Return Text
            End Try
        End Get
    End Property
    Public Overrides Function ToString() As String
        ' Serializes with the shared JSON settings; the properties marked JsonIgnore are left out.
        Return Newtonsoft.Json.JsonConvert.SerializeObject(Me, ThinkAutomationCoreClasses.TGlobals.JsonSettings)
    End Function
End Class
