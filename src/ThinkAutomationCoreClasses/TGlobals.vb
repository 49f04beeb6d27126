Imports System.IO
Imports System.IO.Compression
Imports System.Runtime.CompilerServices
Imports System.Text
Imports System.Text.RegularExpressions
Imports Markdig
Imports Newtonsoft.Json
Imports ThinkAutomationCoreClasses.ThinkAutomation

Namespace Global.ThinkAutomationCoreClasses

    ''' <summary>
    ''' Shared state and helpers of the library: the step markup, JSON settings, ids, the local
    ''' settings of the host, the placeholder names and the plain functions the classes call bare.
    ''' </summary>
    Public Module TGlobals

#Region "State"
        ''' <summary>The local settings of the host. The host sets this before it uses the library.</summary>
        Public Property LocalSettings As clsThinkAutomationLocalSettings

        ''' <summary>Colours of the step markup.</summary>
        Public Property Theme As New clsTheme

        ''' <summary>Word lists of the signature parser, built on first use by clsMessage.</summary>
        Public Property SignatureParserWords As clsMessageSignatureParserText

        ''' <summary>The user that creates solutions, automations and steps; the host may set it.</summary>
        Public Property CurrentUserName As String = Environment.UserName

        ''' <summary>Name of this server node, written to log lines and the %ComputerName% field.</summary>
        Public ReadOnly Property NodeName As String
            Get
                Return Environment.MachineName
            End Get
        End Property

        ''' <summary>A new database key (a LiteDB ObjectId as 24 hex characters).</summary>
        Public ReadOnly Property UniqueKey As String
            Get
                Return LiteDB.ObjectId.NewObjectId.ToString
            End Get
        End Property

        Public Function GetGUID() As String
            Return Guid.NewGuid.ToString
        End Function

        ''' <summary>
        ''' Logs the exception that is being handled (called inside Catch blocks) with the place it
        ''' happened and an optional message.
        ''' </summary>
        Public Sub SystemError(Where As String, Optional Message As String = "")
            Try
                Dim ex As Exception = Err.GetException
                Dim sb As New StringBuilder(Where)
                If Not String.IsNullOrEmpty(Message) Then sb.Append($": {Message}")
                If ex IsNot Nothing Then sb.Append($": {ex.Message}")
                Trace.TraceError(sb.ToString)
            Catch
            End Try
        End Sub
#End Region

#Region "JSON"
        Public ReadOnly JsonSettings As New JsonSerializerSettings With {
            .Formatting = Formatting.Indented,
            .ReferenceLoopHandling = ReferenceLoopHandling.Ignore}

        Public ReadOnly JsonSettingsCompressed As New JsonSerializerSettings With {
            .Formatting = Formatting.None,
            .ReferenceLoopHandling = ReferenceLoopHandling.Ignore}

        ''' <summary>Compact, and HTML characters escaped so that the text can sit inside a page.</summary>
        Public ReadOnly JsonSettingsCompresssedEncoded As New JsonSerializerSettings With {
            .Formatting = Formatting.None,
            .ReferenceLoopHandling = ReferenceLoopHandling.Ignore,
            .StringEscapeHandling = StringEscapeHandling.EscapeHtml}
#End Region

#Region "Markdown"
        Public ReadOnly MarkdownToHTMLPipeLine As MarkdownPipeline = New MarkdownPipelineBuilder().UseAdvancedExtensions().Build()
        Public ReadOnly MarkdownToHTMLPipeLineBootstrap As MarkdownPipeline = New MarkdownPipelineBuilder().UseAdvancedExtensions().UseBootstrap().Build()
#End Region

#Region "Placeholders"
        Public Const ReplaceEncloseStart As String = "%"
        Public Const ReplaceEncloseEnd As String = "%"

        ' Class names of the steps that templates create.
        Public Const strAction_Set As String = "Set"
        Public Const strAction_OpenAI As String = "OpenAI"
        Public Const strAction_ExtractField As String = "ExtractField"
        Public Const strAction_Replace As String = "Replace"
        Public Const strAction_Message As String = "Message"

        ''' <summary>Message fields, answered by clsMessage.BuiltInFieldValue.</summary>
        Public ReadOnly BuiltInFields As String() = {
            "Msg_Body", "Msg_Subject", "Msg_Html", "Msg_Text", "Msg_To", "Msg_ToWithNames", "Msg_From", "Msg_FromEmail",
            "Msg_FromName", "Msg_FromIP", "Msg_CC", "Msg_CCWithNames", "Msg_Date", "Msg_DateSent", "Msg_BCC", "Msg_BCCWithNames",
            "Msg_Digest", "Msg_MessageId", "Msg_MessageStoreId", "Msg_ConversationId", "Msg_ReplyTo", "Msg_InReplyTo",
            "Msg_Importance", "Msg_Sensitivity", "Msg_LastReplyBody", "Msg_References", "Msg_ReturnPath", "Msg_Headers",
            "Msg_Charset", "Msg_Mime", "Msg_Json", "Msg_Attachments", "Msg_AttachmentsInline", "Msg_AttachmentsSavedTo",
            "Msg_AttachmentsInlineSavedTo", "Msg_AttachmentCount", "Msg_AttachmentInlineCount", "Msg_AttachmentListWithSizes",
            "Msg_Size", "Msg_WordCount", "Msg_WordIndex", "Msg_WordIndexSorted", "Msg_WordIndexWithCount",
            "Msg_WordIndexWithCountSorted", "Msg_ValidationUrl", "Msg_WebCallbackUrl", "Msg_ResultsUrl", "Msg_ViewUrl",
            "Msg_ViewUrlLocal", "Msg_ExtractedFieldsJson", "Msg_BounceType", "Msg_BounceAddress", "Msg_SignatureJson"}

        Public ReadOnly BuiltInFieldsEnclosed As String() = BuiltInFields.Select(Function(s) $"{ReplaceEncloseStart}{s}{ReplaceEncloseEnd}").ToArray

        ''' <summary>Fixed values (dates, characters, system and run values), answered by clsFieldReplacements.</summary>
        Public ReadOnly FixedFieldReplacements As String() = {
            "Date", "DateYesterday", "SQLDate", "SQLDateYesterday", "Time", "DateTime", "Now", "DateTimeUtc", "NowUtc", "Timer",
            "Hour", "Year", "Minute", "DayNumber", "SQLDateTime", "SQLDateTimeUtc", "UnixTimestamp", "UnixTimestampUtc",
            "DayOfWeek", "WeekdayNumber", "MonthNumber", "MonthName", "CRLF", "CR", "LF", "Tab", "Esc", "Space", "DB_Null",
            "FreeDiskSpace", "BuildNumber", "Root", "ComputerName", "LastErrorNumber", "LastErrorText", "LastActionExecutionMs",
            "AutomationLog", "MessageSourceName", "MessageSourceType", "MessageSourceId", "AutomationName", "AutomationId",
            "SolutionName", "SolutionId", "SolutionEmail", "SolutionContact"}

        Public ReadOnly FixedFieldReplacementsEnclosed As String() = FixedFieldReplacements.Select(Function(s) $"{ReplaceEncloseStart}{s}{ReplaceEncloseEnd}").ToArray
#End Region

#Region "Step markup"
        ' A step reads as one row of XAML: Theme.StartPanel, a TextBlock per part styled with a
        ' clsThemeSyntax colour, Theme.EndPanel. clsAction, clsAutomation.Html and PlainText rely on
        ' these exact forms.

        ''' <summary>One part of a step row. An empty theme colour is the description colour.</summary>
        Public Function MarkUp(code As String, Optional Theme As String = "", Optional Bold As Boolean = False) As String
            If String.IsNullOrEmpty(code) Then Return ""
            If String.IsNullOrEmpty(Theme) Then Theme = TGlobals.Theme.SyntaxColor.Description
            Dim strWeight As String = If(Bold, " FontWeight=""{DynamicResource ThemeSyntaxBold}""", "")
            Return $"<TextBlock Style=""{Theme}""{strWeight}>{XmlText(code)}</TextBlock>"
        End Function

        ''' <summary>A part shown in double quotes, unless it is a single variable.</summary>
        Public Function MarkUpQuoted(code As String, Optional Theme As String = "", Optional Bold As Boolean = False) As String
            If String.IsNullOrEmpty(code) Then Return ""
            Return MarkUp(code.EncloseInQuotesIfNotVar, Theme, Bold)
        End Function

        ''' <summary>A part shown without the double quotes it may be stored with.</summary>
        Public Function MarkUpUnQuoted(code As String, Optional Theme As String = "", Optional Bold As Boolean = False) As String
            If String.IsNullOrEmpty(code) Then Return ""
            Dim strText As String = code.Trim
            If strText.Length > 1 AndAlso strText.StartsWith("""") AndAlso strText.EndsWith("""") Then strText = strText.Substring(1, strText.Length - 2)
            Return MarkUp(strText, Theme, Bold)
        End Function

        ''' <summary>
        ''' The "[Label: variable]" part that clsAction moves to the front of the row. Nothing when
        ''' no variable is given.
        ''' </summary>
        Public Function MarkUpAssignTo(AssignTo As String, Optional Label As String = "Assign To") As String
            If String.IsNullOrWhiteSpace(AssignTo) Then Return ""
            Return $"<TextBlock Style=""{Theme.SyntaxColor.AssignToColor}"">[{XmlText(Label)}: {XmlText(AssignTo.Trim)}]</TextBlock>"
        End Function

        ''' <summary>Opens a step row: the condition of the step, if any, then its class description.</summary>
        Public Function MarkupClassDesc(ClassDesc As String, Conditions As clsConditionLines) As String
            Dim sb As New StringBuilder(Theme.StartPanel)
            If Conditions IsNot Nothing AndAlso Conditions.Lines.Count > 0 Then sb.Append(Conditions.ConditionMarkUp)
            sb.Append(MarkUp(ClassDesc, Theme.SyntaxColor.Description))
            Return sb.ToString
        End Function

        ''' <summary>Closes a step row.</summary>
        Public Function MarkUpEnd() As String
            Return Theme.EndPanel
        End Function

        ''' <summary>The log lines a step wrote, shown in place of its description.</summary>
        Public Function MarkUpLog(Lines As List(Of clsMessageLogLine)) As String
            If Lines Is Nothing Then Return ""
            Dim sb As New StringBuilder
            For Each Line As clsMessageLogLine In Lines
                sb.Append(MarkUp(Line.TruncatedLine, If(Line.IsError, Theme.SyntaxColor.Param3, Theme.SyntaxColor.Text)))
            Next
            Return sb.ToString
        End Function

        ''' <summary>The delay or time of a scheduled step; nothing when it runs at once.</summary>
        Public Function MarkUpSchedule(Schedule As clsActionScheduledExecution) As String
            If Schedule Is Nothing OrElse Not Schedule.Enabled Then Return ""
            Return MarkUp(Schedule.Description, Theme.SyntaxColor.Scheduled)
        End Function

        ''' <summary>
        ''' A custom step's description template: plain text as description parts, each %Name%
        ''' placeholder as a parameter part (the caller then puts the setting values in).
        ''' </summary>
        Public Function MarkupFromTemplate(Template As String) As String
            If String.IsNullOrEmpty(Template) Then Return ""
            Dim sb As New StringBuilder
            For Each strPart As String In Regex.Split(Template, "(%[^%\s]+%)")
                If strPart.Trim.Length = 0 Then Continue For
                If strPart.StartsWith(ReplaceEncloseStart) AndAlso strPart.EndsWith(ReplaceEncloseEnd) AndAlso strPart.Length > 2 Then
                    sb.Append(MarkUp(strPart, Theme.SyntaxColor.Param1))
                Else
                    sb.Append(MarkUp(strPart.Trim))
                End If
            Next
            Return sb.ToString
        End Function

        ''' <summary>The database kind of a database step, e.g. "SQL Server".</summary>
        Public Function MarkUpDatabaseType(DBType As DatabaseType) As String
            Return MarkUp(New clsActionDatabaseConnection With {.DBType = DBType}.ProviderName, Theme.SyntaxColor.Param2)
        End Function

        Private Function XmlText(Text As String) As String
            Return Security.SecurityElement.Escape(Text)
        End Function
#End Region

#Region "Plain functions"
        ''' <summary>"CamelCaseWords" as "Camel Case Words".</summary>
        <Extension()>
        Public Function CamelCaseToWords(Text As String) As String
            If String.IsNullOrEmpty(Text) Then Return ""
            Return Regex.Replace(Text, "(?<=[a-z0-9])(?=[A-Z])|(?<=[A-Z])(?=[A-Z][a-z])", " ")
        End Function

        ''' <summary>The field names of a JSON row as a CSV header line.</summary>
        Public Function ChilkatJsonToCSVHeader(Json As Chilkat.JsonObject) As String
            Dim lst As New List(Of String)
            For i As Integer = 0 To Json.Size - 1
                lst.Add(CSVValue(Json.NameAt(i)))
            Next
            Return String.Join(",", lst) & vbCrLf
        End Function

        ''' <summary>The values of a JSON row as a CSV line.</summary>
        Public Function ChilkatJsonToCSV(Json As Chilkat.JsonObject) As String
            Dim lst As New List(Of String)
            For i As Integer = 0 To Json.Size - 1
                lst.Add(CSVValue(ChilkatJsonValueAsString(Json, i)))
            Next
            Return String.Join(",", lst) & vbCrLf
        End Function

        ''' <summary>The value at Index as text; objects and arrays as their JSON.</summary>
        Public Function ChilkatJsonValueAsString(Json As Chilkat.JsonObject, Index As Integer) As String
            Select Case Json.TypeAt(Index)
                Case 3
                    Return Json.ObjectAt(Index).Emit()
                Case 4
                    Return Json.ArrayAt(Index).Emit()
                Case 6
                    Return ""
                Case Else
                    Return Json.StringAt(Index)
            End Select
        End Function

        Private Function CSVValue(Value As String) As String
            If Value Is Nothing Then Return ""
            If Value.IndexOfAny({","c, """"c, ControlChars.Cr, ControlChars.Lf}) = -1 Then Return Value
            Return $"""{Value.Replace("""", """""")}"""
        End Function

        ''' <summary>
        ''' The time as the 8 hex digits of Unix seconds (UTC) that start an ObjectId, so that ids
        ''' can be bracketed by date.
        ''' </summary>
        Public Function DateAsUnixEpochHex(Value As Date) As String
            Dim lngSeconds As Long = CLng(Math.Floor((Value.ToUniversalTime - New Date(1970, 1, 1, 0, 0, 0, DateTimeKind.Utc)).TotalSeconds))
            Return lngSeconds.ToString("x8")
        End Function

        ''' <summary>The folder of a path with forward slashes and no slash at the end ("/" for the root).</summary>
        Public Function DirectoryFromPathUNCStyle(FilePath As String) As String
            If String.IsNullOrEmpty(FilePath) Then Return ""
            Dim strPath As String = FilePath.Replace("\", "/")
            Dim intPos As Integer = strPath.LastIndexOf("/")
            If intPos = -1 Then Return ""
            If intPos = 0 Then Return "/"
            Return strPath.Substring(0, intPos)
        End Function

        ''' <summary>The root of a path, e.g. "C:\"; a Unix root "/" is given as "\", as virtual paths use.</summary>
        Public Function DriveFromPath(FilePath As String) As String
            If String.IsNullOrEmpty(FilePath) Then Return ""
            Return Path.GetPathRoot(FilePath).Replace("/", "\")
        End Function

        ''' <summary>A number of seconds as "[n Days ]hh:mm:ss".</summary>
        Public Function DurationFromSecondsLong(Seconds As Long) As String
            Dim ts As TimeSpan = TimeSpan.FromSeconds(Seconds)
            Dim strTime As String = $"{ts.Hours:00}:{ts.Minutes:00}:{ts.Seconds:00}"
            If ts.Days > 0 Then Return $"{ts.Days} Day{If(ts.Days > 1, "s", "")} {strTime}"
            Return strTime
        End Function

        ''' <summary>The e-mail addresses in a text, comma separated.</summary>
        Public Function ExtractEmailAddressesToCsv(Text As String, Optional Unique As Boolean = False) As String
            Dim lst As List(Of String) = ExtractEmailAddressesToList(Text)
            If lst Is Nothing Then Return ""
            If Unique Then lst = lst.Distinct(StringComparer.OrdinalIgnoreCase).ToList
            Return String.Join(",", lst)
        End Function

        ''' <summary>The files matching a path with a mask (e.g. "C:\Data\*.db"), sorted, as names or full paths.</summary>
        Public Function GetDirectoryToList(PathAndMask As String, Optional NamesOnly As Boolean = False) As List(Of String)
            Dim lst As New List(Of String)
            Dim strFolder As String = Path.GetDirectoryName(PathAndMask)
            Dim strMask As String = Path.GetFileName(PathAndMask)
            If String.IsNullOrEmpty(strMask) Then strMask = "*"
            If Not Directory.Exists(strFolder) Then Return lst
            For Each strFile As String In Directory.GetFiles(strFolder, strMask)
                lst.Add(If(NamesOnly, Path.GetFileName(strFile), strFile))
            Next
            lst.Sort(StringComparer.OrdinalIgnoreCase)
            Return lst
        End Function

        ''' <summary>True for the common English words the signature parser lists.</summary>
        Public Function IsCommonWord(Word As String) As Boolean
            If SignatureParserWords Is Nothing Then SignatureParserWords = New clsMessageSignatureParserText()
            Return SignatureParserWords.IsCommonWord(Word)
        End Function

        ''' <summary>The English name of a language code, e.g. "fr" gives "French"; an unknown code comes back as it is.</summary>
        Public Function LanguageName(Code As String) As String
            Try
                Return Globalization.CultureInfo.GetCultureInfo(Code.Trim).EnglishName
            Catch
                Return Code
            End Try
        End Function

        ''' <summary>True when a search term is a bare full-text word (letters, digits and underscores).</summary>
        Public Function OnlyContainsFTSCharacters(Text As String) As Boolean
            If String.IsNullOrEmpty(Text) Then Return False
            For Each c As Char In Text
                If Not (Char.IsLetterOrDigit(c) OrElse c = "_"c) Then Return False
            Next
            Return True
        End Function

        ''' <summary>The bytes of a file; an empty array when it cannot be read.</summary>
        <Extension()>
        Public Function ReadFileToByteArray(FilePath As String) As Byte()
            Try
                Return File.ReadAllBytes(FilePath)
            Catch
                Return New Byte() {}
            End Try
        End Function

        Public Function ShortFromString(Value As String) As Short
            Return CShort(Math.Max(Short.MinValue, Math.Min(Short.MaxValue, IntFromString(Value))))
        End Function

        ''' <summary>The US state of a ZIP code by its first three digits; "" when none.</summary>
        Public Function USStateForZipCode(ZipCode As Integer) As String
            Dim intPrefix As Integer = ZipCode \ 100
            For Each Range In USZipRanges
                If intPrefix >= Range.Item1 AndAlso intPrefix <= Range.Item2 Then
                    Dim State As clsKeyValuePair = clsThinkAutomationLocalSettings.USStates.FirstOrDefault(Function(s) s.Value = Range.Item3)
                    If State IsNot Nothing Then Return State.Name
                End If
            Next
            Return ""
        End Function

        ' First three ZIP digits (from, to) of each state.
        Private ReadOnly USZipRanges As Tuple(Of Integer, Integer, String)() = {
            Z(5, 5, "NY"), Z(6, 9, "PR"), Z(10, 27, "MA"), Z(28, 29, "RI"), Z(30, 38, "NH"), Z(39, 49, "ME"), Z(50, 59, "VT"),
            Z(60, 69, "CT"), Z(70, 89, "NJ"), Z(100, 149, "NY"), Z(150, 196, "PA"), Z(197, 199, "DE"), Z(200, 205, "DC"),
            Z(206, 219, "MD"), Z(220, 246, "VA"), Z(247, 268, "WV"), Z(270, 289, "NC"), Z(290, 299, "SC"), Z(300, 319, "GA"),
            Z(320, 349, "FL"), Z(350, 369, "AL"), Z(370, 385, "TN"), Z(386, 397, "MS"), Z(398, 399, "GA"), Z(400, 427, "KY"),
            Z(430, 459, "OH"), Z(460, 479, "IN"), Z(480, 499, "MI"), Z(500, 528, "IA"), Z(530, 549, "WI"), Z(550, 567, "MN"),
            Z(570, 577, "SD"), Z(580, 588, "ND"), Z(590, 599, "MT"), Z(600, 629, "IL"), Z(630, 658, "MO"), Z(660, 679, "KS"),
            Z(680, 693, "NE"), Z(700, 715, "LA"), Z(716, 729, "AR"), Z(730, 749, "OK"), Z(750, 799, "TX"), Z(800, 816, "CO"),
            Z(820, 831, "WY"), Z(832, 838, "ID"), Z(840, 847, "UT"), Z(850, 865, "AZ"), Z(870, 884, "NM"), Z(885, 885, "TX"),
            Z(889, 898, "NV"), Z(900, 961, "CA"), Z(967, 968, "HI"), Z(970, 979, "OR"), Z(980, 994, "WA"), Z(995, 999, "AK")}

        Private Function Z(FromPrefix As Integer, ToPrefix As Integer, State As String) As Tuple(Of Integer, Integer, String)
            Return Tuple.Create(FromPrefix, ToPrefix, State)
        End Function

        ''' <summary>
        ''' Writes a file from base64 of compressed bytes (GZip, or raw Deflate when the GZip header
        ''' is missing). False when it fails.
        ''' </summary>
        Public Function WriteFileFromBase64Compressed(Base64 As String, FilePath As String) As Boolean
            Try
                Dim bytData As Byte() = Convert.FromBase64String(Base64)
                Using msIn As New MemoryStream(bytData)
                    Using fsOut As New FileStream(FilePath, FileMode.Create, FileAccess.Write)
                        If bytData.Length > 1 AndAlso bytData(0) = &H1F AndAlso bytData(1) = &H8B Then
                            Using zs As New GZipStream(msIn, CompressionMode.Decompress)
                                zs.CopyTo(fsOut)
                            End Using
                        Else
                            Using zs As New DeflateStream(msIn, CompressionMode.Decompress)
                                zs.CopyTo(fsOut)
                            End Using
                        End If
                    End Using
                End Using
                Return True
            Catch
                Return False
            End Try
        End Function
#End Region

    End Module

End Namespace
