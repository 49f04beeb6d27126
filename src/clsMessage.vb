' Represents one incoming message while an automation processes it. Assigning raw MIME to Mime
' parses it with Chilkat into headers, addresses, bodies and attachment records, and saves
' attachment files to a per-task temp folder. The same object carries the run state the action
' engine reads and writes: the log, error counters, block flags, loop holders, timing and debug
' settings. Placeholder replacement, built-in field values, condition checks, word indexes and
' lazily cached derived values (digest, signature, conversation id, bounce details) all read the
' parsed properties. The constructor needs a non-null automation, and MessageProcesssorTaskNumber
' must be set before the first parse that saves attachments.
Imports System.Text.RegularExpressions
Imports ThinkAutomationTextSummarizer
Imports Newtonsoft.Json
Imports System.Text
Imports Chilkat

''' <summary>
''' Public properties without JsonIgnore make up the JSON that ToString produces; JsonIgnore members
''' are runtime-only state used while actions execute.
''' </summary>
Public Class clsMessage
    Public Property SolutionId As String
    Public Property MessageSourceId As String
    Public Property AutomationId As String
    ''' <summary>
    ''' SetFromMime adds every named header here, in MIME order; Origin, FromIP and the msg_headers
    ''' field read from this collection.
    ''' </summary>
    Public Property MessageHeaders As clsMessageHeader
    Public Property ContentType As String = ""
    Public Property ContentTransferEncoding As String = ""
    Public Property CharSet As String = ""
    Public Property Language As String = ""
    ''' <summary>
    ''' Can be derived from BodyHTML during parsing when the MIME has no usable plain-text part;
    ''' other members (digest, summaries, word indexes, body lines) read this value.
    ''' </summary>
    Public Property BodyPlainText As String = ""
    Public Property BodyHTML As String = ""
    ''' <summary>
    ''' Starts as Now and is replaced by the parsed local date; any parsed date on or before 1 Jan
    ''' 1990 is replaced with Now again.
    ''' </summary>
    Public Property Dated As Date
    ''' <summary>
    ''' Set to Dated after parsing, so the msg_datesent field returns the same value as msg_date
    ''' unless something changes one of them later.
    ''' </summary>
    Public Property OrigDate As Date
    Public Property From As clsMessageRecipients
    Public Property Sender As clsMessageRecipients
    Public Property ReplyTo As clsMessageRecipients
    Public Property InReplyTo As clsMessageRecipients
    Public Property References As String = ""
    Public Property ReturnPath As String = ""
    Public Property ToAddress As clsMessageRecipients
    Public Property CC As clsMessageRecipients
    Public Property BCC As clsMessageRecipients
    Public Property Subject As String = ""
    Public Property Comments As String = ""
    ''' <summary>
    ''' Byte size reported by the parser; StartProcessing prints it in file-size form.
    ''' </summary>
    Public Property Size As Integer
    Public Property ReadReceipt As Boolean
    ''' <summary>
    ''' After parsing this holds only HIGH, LOW or NORMAL, whatever header spelling supplied it.
    ''' </summary>
    Public Property Importance As String = ""
    Public Property Sensitivity As String = ""
    ''' <summary>
    ''' A non-empty store id is the gate for TaID and for the validate, results, view and callback
    ''' URLs; while it is empty they all return "".
    ''' </summary>
    Public Property MessageStoreId As String = ""
    Public Property MessageStoreFolderId As String = ""
    Public Property Attachments As clsMessageAttachments
    Public Property RelatedItems As clsMessageAttachments
    ''' <summary>
    ''' First choice for the message id during parsing, ahead of the Message-ID header.
    ''' </summary>
    <JsonIgnore> Public Property IncomingUid As String = ""
    ''' <summary>
    ''' A non-empty value makes StartProcessing log "Continue" instead of Process/Debug, and
    ''' ValidateAction uses it to look up the action.
    ''' </summary>
    <JsonIgnore> Public Property ValidateActionId As String = ""
    <JsonIgnore> Public Property ValidationRequired As Boolean
    <JsonIgnore> Public Property ValidationSend As Boolean = True
    <JsonIgnore> Public Property ValidationExpires As Date
    <JsonIgnore> Public Property ValidationResults As clsQueuedMessageValidated
    ''' <summary>
    ''' AddLogRunTimeError and MessageError set this; AddLog never sets it.
    ''' </summary>
    <JsonIgnore> Public Property LastErrorNumber As Integer
    ''' <summary>
    ''' Written by MessageError on every caught exception, but by AddLog only for error lines logged
    ''' while CurrentLineNumber is above zero.
    ''' </summary>
    Public Property LastError As String = ""
    ''' <summary>
    ''' Incremented with Interlocked in AddLog, so concurrent error logging does not lose counts.
    ''' </summary>
    Public Property ErrorCount As Integer
    <JsonIgnore> Public Property ErrorHandled As Boolean
    ''' <summary>
    ''' Every log line ends up here, whether it came through AddLog or was appended directly by
    ''' AddLogLine.
    ''' </summary>
    Public Property AutomationLog As List(Of clsMessageLogLine)
    Public Property AutomationReturnValue As String = ""
    Public Property AutomationPending As Boolean
    Public Property AutomationSuccess As Boolean
    Public Property AutomationDate As Date
    <JsonIgnore> Public Property Flag As Integer
    <JsonIgnore> Public Property OnError As clsActionOnError
    ''' <summary>
    ''' Created on first use by ForLoopHolder; holds one holder per loop action id.
    ''' </summary>
    <JsonIgnore> Public Property ForEachList As List(Of clsMessageForEachHolder)
    ''' <summary>
    ''' Besides skipping all file saves during parsing, this also enables the charset repair pass in
    ''' SetFromMime.
    ''' </summary>
    <JsonIgnore> Public Property DontSaveAttachments As Boolean
    <JsonIgnore> Public Property IFBlockID As String = ""
    <JsonIgnore> Public Property INIFBlock As Boolean
    <JsonIgnore> Public Property INElseBlock As Boolean
    <JsonIgnore> Public Property INSelectBlock As Boolean
    <JsonIgnore> Public Property SelectBlockID As String = ""
    <JsonIgnore> Public Property ActionCount As Integer
    <JsonIgnore> Public Property CurrentAction As String = ""
    ''' <summary>
    ''' Copied onto each log line; while it is 0, error lines do not update LastError or ErrorCount,
    ''' and StartProcessing uses 0 together with SubCall to tag a called run.
    ''' </summary>
    <JsonIgnore> Public Property CurrentLineNumber As Integer
    <JsonIgnore> Public Property SQLKeyFieldBlank As Boolean
    <JsonIgnore> Public Property SQLSuccess As Boolean
    ''' <summary>
    ''' Gate for the logging helpers: 0 keeps only errors and AlwaysLog lines, above 1 adds detailed
    ''' lines, above 2 adds debug lines.
    ''' </summary>
    <JsonIgnore> Public Property LogLevel As Integer = 1
    <JsonIgnore> Public Property ActionsLoopComplete As Boolean
    <JsonIgnore> Public Property Executed As Boolean
    <JsonIgnore> Public Property Reprocess As Boolean
    <JsonIgnore> Public Property TestMessage As Boolean
    <JsonIgnore> Public Property IsRead As Boolean
    <JsonIgnore> Public Property IsNewMessage As Boolean
    <JsonIgnore> Public Property NotificationCount As Integer
    <JsonIgnore> Public Property HasLastSMS As Boolean
    ''' <summary>
    ''' Becomes part of AttachmentTempPath; that path is cached on first use, so changing this
    ''' number afterwards does not move the folder.
    ''' </summary>
    <JsonIgnore> Public Property MessageProcesssorTaskNumber As Long
    ''' <summary>
    ''' Holds the last value computed by StopWatchAfterAction; StartStopWatch resets it to 0.
    ''' </summary>
    <JsonIgnore> Public Property LastActionExecutionMs As Long

    ''' <summary>
    ''' Raised synchronously from AddLog with this message as sender and the new line as data, after
    ''' masking and after the line is stored.
    ''' </summary>
    Public Event OnLog As EventHandler(Of clsMessageLogLine)
    ''' <summary>
    ''' Raised by DebugPrint for any non-null object.
    ''' </summary>
    Public Event OnDebug As EventHandler(Of Object)
    Private strMessageID As String = ""
    ''' <summary>
    ''' Every assignment strips enclosing brackets, so a header value such as &lt;abc@x&gt; is
    ''' stored without the angle brackets.
    ''' </summary>
    Public Property _id As String
        Get
            Return strMessageID
        End Get
        Set(value As String)
            strMessageID = value.StripBrackets
        End Set
    End Property
    ''' <summary>
    ''' Recomputed on every MessageHash read, so it always reflects the current MIME.
    ''' </summary>
    Private strMessageHash As String = ""
    ''' <summary>
    ''' Captured by the first MessageHash read and never overwritten, so it keeps the hash of the
    ''' MIME as it was then.
    ''' </summary>
    Private strMessageHashOriginal As String = ""
    ''' <summary>
    ''' Only the Mime setter writes this, and each change to it triggers a parse.
    ''' </summary>
    Private strMime As String = ""
    Private strFromIP As String = ""
    Private ReadOnly strReturnValue As String = ""

    ''' <summary>
    ''' Filled lazily from BodyPlainText by SplitBody and never reset, so later body edits do not
    ''' change the cached lines.
    ''' </summary>
    Private strBodyLines As List(Of String)
    ''' <summary>
    ''' One tokenizer is shared by every word-index member, and each member sets its own options
    ''' before use; IncludeNumbers, UniqueWords and RemoveCommonWords are set only by WordIndexFor,
    ''' so after that call they stay in effect for the others.
    ''' </summary>
    Private objTokenizer As clsTokenizer
    ''' <summary>
    ''' Invoked through its default member with the text plus encoding flags; it is assigned only in
    ''' the constructor.
    ''' </summary>
    Private ReadOnly objFieldReplace As clsFieldReplacements
    ''' <summary>
    ''' listKeywords is built once by GetKeyword and then reused; listTempFiles collects extra files
    ''' that DeleteTempFilesList removes.
    ''' </summary>
    Private listKeywords As List(Of String), listTempFiles As List(Of String)
    Private strRootAutomationId As String = ""
    ''' <summary>
    ''' Built on the first msg_json request and then reused, so later changes to the message are not
    ''' reflected in that field.
    ''' </summary>
    Private objMsgJson As ThinkAutomation.clsMessageForMsgJson
    Private strTAID As String = ""
    Private strBounceAddress As String = ""
    Private strBounceType As String = ""
    ''' <summary>
    ''' Set after the first bounce check, whether it succeeded or threw, so the MIME is examined at
    ''' most once.
    ''' </summary>
    Private blnBounceChecked As Boolean
    ''' <summary>
    ''' Cache for the quotation-stripped body; an empty result is not treated as cached, so it is
    ''' recomputed on each read.
    ''' </summary>
    Private strBodyLastReply As String = ""
    Private strSignatureJson As String = ""
    Private strAttachmentTempPath As String = ""
    Private strConversationId As String = ""
    ''' <summary>
    ''' Created by StartStopWatch; ExecutionTime stops it.
    ''' </summary>
    Private ExecutionStopWatch As Stopwatch

    <JsonIgnore> Public Property Solution As clsSolution
    <JsonIgnore> Public Property MessageSource As clsMessageSource
    <JsonIgnore> Public Property Automation As clsAutomation
    <JsonIgnore> Public Property FieldExtractor As clsFieldParsing
    <JsonIgnore> Public Property ExtractedFields As clsMessageExtractedFields
    <JsonIgnore> Public Property Variables As clsMessageVariables
    <JsonIgnore> Public Property HasPersistedVars As Boolean
    <JsonIgnore> Public Property Lists As clsMessageListsHolder
    <JsonIgnore> Public Property Debug As Boolean
    <JsonIgnore> Public Property DebugClientId As String
    <JsonIgnore> Public Property DebugBreakLine As Integer
    <JsonIgnore> Public Property DebugAtBreakPoint As Boolean
    <JsonIgnore> Public Property DebugCurrentLineNumber As Integer
    <JsonIgnore> Public Property DebugFirstBreakPointReached As Boolean
    <JsonIgnore> Public Property SubCall As Boolean

    ''' <summary>
    ''' Binds the message to its automation, solution and optional source, then creates every child
    ''' collection so later code can use them without null checks. Everything runs in a single Try,
    ''' so an exception stops initialisation at that point and leaves the remaining members unset;
    ''' with a null automation nothing after the first assignment runs.
    ''' </summary>
    Public Sub New(ByVal ForMessageSource As clsMessageSource, ByVal ForAutomation As clsAutomation)
        Try
            Automation = ForAutomation
            Solution = ForAutomation.Solution
            MessageSource = ForMessageSource
            ' A message can exist without a solution or source; in that case their ids are left
            ' unset.
            If Not Solution Is Nothing Then SolutionId = Solution._id
            AutomationId = Automation._id
            If Not MessageSource Is Nothing Then MessageSourceId = MessageSource._id
            MessageHeaders = New clsMessageHeader
            Attachments = New clsMessageAttachments
            RelatedItems = New clsMessageAttachments
            ' These helpers receive a reference back to this message so they can read and write
            ' its fields and log through it.
            ExtractedFields = New clsMessageExtractedFields(Me)
            Variables = New clsMessageVariables(Me)
            FieldExtractor = New clsFieldParsing(Automation, Me)
            AutomationLog = New List(Of clsMessageLogLine)
            ' These Now values are only defaults; parsing MIME overwrites both.
            Dated = Now
            OrigDate = Now
            IsRead = True
            IsNewMessage = True
            ' Empty recipient lists let parsing and field lookups use .Data and .EmailAddresses
            ' without checking for null.
            From = New clsMessageRecipients("")
            Sender = New clsMessageRecipients("")
            ToAddress = New clsMessageRecipients("")
            CC = New clsMessageRecipients("")
            BCC = New clsMessageRecipients("")
            ReplyTo = New clsMessageRecipients("")
            InReplyTo = New clsMessageRecipients("")
            ' Must be created here, because ReplaceFieldNames and the other replace helpers call
            ' it for every placeholder lookup.
            objFieldReplace = New clsFieldReplacements(Me)
            'Pick up the OnError action of the automation
            For Each ThisAction As clsAction In Automation.ActionList.List
                ' The whole action list is scanned, so if there are several OnError actions the
                ' last one wins.
                If ThisAction.ClassName = "OnError" Then OnError = CType(ThisAction.ActionObject, clsActionOnError)
            Next
        Catch
            MessageError("New")
        End Try
    End Sub
    ''' <summary>
    ''' Write-once: only the first non-empty assignment is stored and later sets are ignored; until
    ''' one is stored, reads return AutomationId. For example, setting "A" and then "B" leaves the
    ''' value "A".
    ''' </summary>
    <JsonIgnore> Public Property RootAutomationId As String
        Get
            If Not String.IsNullOrEmpty(strRootAutomationId) Then
                Return strRootAutomationId
            Else
                Return AutomationId
            End If
        End Get
        Set(value As String)
            If String.IsNullOrEmpty(strRootAutomationId) Then strRootAutomationId = value
        End Set
    End Property
    ''' <summary>
    ''' Reading this has a side effect: when the id is empty a new GUID is assigned to _id, so the
    ''' same id is returned on every later read and used by every member that reads _id.
    ''' </summary>
    <JsonIgnore> ReadOnly Property LinkGUID As String
        Get
            'Returns a GUID
            On Error Resume Next
            If _id.Length = 0 Then _id = GetGUID()
            Return _id
        End Get
    End Property
    ''' <summary>
    ''' A non-empty string is deserialized into ValidationResults and an empty string clears it;
    ''' malformed JSON or a null value goes to MessageError and leaves the previous results in
    ''' place.
    ''' </summary>
    <JsonIgnore> Public WriteOnly Property ValidateResultsJson() As String
        Set(ByVal value As String)
            Try
                If value.Length > 0 Then
                    ValidationResults = JsonConvert.DeserializeObject(Of clsQueuedMessageValidated)(value)
                    If Not ValidationResults Is Nothing Then
                    End If
                Else
                    ValidationResults = Nothing
                End If
            Catch
                MessageError("ValidateResultsJson")
            End Try
        End Set
    End Property
    ''' <summary>
    ''' For latin1 or unspecified language, the summarizer runs over the body with inner whitespace
    ''' trimmed, limited to 10 percent and 5 sentences, and the result's concepts longer than one
    ''' character are joined with spaces. For example, concepts "a", "invoice", "payment" give
    ''' "invoice payment". Other languages return Digest instead, and any exception returns "".
    ''' </summary>
    <JsonIgnore> Public ReadOnly Property Summary() As String
        Get
            Try
                If Language = "latin1" Or Language.Length = 0 Then
                    Dim result = Summarizer.Summarize(
                    contentProvider:=New DirectTextContentProvider(TrimInside(BodyPlainText)),
                    summarizerArguments:=New SummarizerArguments With
                            {
                            .MaxSummarySizeInPercent = 10,
                            .MaxSummarySentences = 5
                            }
                    )
                    Dim sb = New Text.StringBuilder()
                    For Each concept In result.Concepts
                        If concept.Length > 1 Then sb.Append(concept & " ")
                    Next
                    Return sb.ToString.Trim
                Else
                    Return Digest
                End If
            Catch
                Return ""
            End Try
        End Get
    End Property
    ''' <summary>
    ''' Same computation as Summary, but returns "" rather than the digest when the language is
    ''' neither latin1 nor blank.
    ''' </summary>
    <JsonIgnore> Public ReadOnly Property Concepts() As String
        Get
            Try
                If Language = "latin1" Or Language.Length = 0 Then
                    Dim result = Summarizer.Summarize(
                    contentProvider:=New DirectTextContentProvider(TrimInside(BodyPlainText)),
                    summarizerArguments:=New SummarizerArguments With
                            {
                            .MaxSummarySizeInPercent = 10,
                            .MaxSummarySentences = 5
                            }
                    )
                    Dim sb = New Text.StringBuilder()
                    For Each concept In result.Concepts
                        If concept.Length > 1 Then sb.Append(concept & " ")
                    Next
                    Return sb.ToString.Trim
                Else
                    Return ""
                End If
            Catch
                Return ""
            End Try
        End Get
    End Property
    ''' <summary>
    ''' Joins each log line's dated form, one per line; an exception part-way returns "" instead of
    ''' a partial log.
    ''' </summary>
    <JsonIgnore> ReadOnly Property AutomationLogString As String
        Get
            Try
                Dim sb As New Text.StringBuilder()
                For Each line In AutomationLog
                    sb.AppendLine(line.LineWithDate)
                Next

                Return sb.ToString
            Catch
                Return ""
            End Try
        End Get
    End Property
    ''' <summary>
    ''' Starts a fresh watch and clears LastActionExecutionMs before the first action, so each run's
    ''' timing starts from zero.
    ''' </summary>
    Public Sub StartStopWatch()
        'Start debug timming
        Try
            ExecutionStopWatch = Stopwatch.StartNew
            LastActionExecutionMs = 0
        Catch
        End Try
    End Sub
    ''' <summary>
    ''' Sets LastActionExecutionMs to the watch's elapsed milliseconds minus the value it already
    ''' held; the watch itself keeps running.
    ''' </summary>
    Public Sub StopWatchAfterAction()
        Try
            If Not ExecutionStopWatch Is Nothing Then
                'Ignore comments
                If Me.CurrentAction <> "Comment" Then
                    LastActionExecutionMs = ExecutionStopWatch.ElapsedMilliseconds - LastActionExecutionMs
                End If
            End If
        Catch

        End Try
    End Sub
    ''' <summary>
    ''' Writes the opening log line for a run, tagged AlwaysLog so it appears even when LogLevel is
    ''' 0. For example, a non-debug run with no pending validation logs "Process Message, Dated
    ''' &lt;date&gt;, From a@b, (&lt;size&gt;), Subject: &lt;first 50 chars&gt;". The From and
    ''' Subject parts are added only when they are non-empty; failures are swallowed so logging can
    ''' never stop processing.
    ''' </summary>
    Public Sub StartProcessing()
        Try
        Dim sb As New System.Text.StringBuilder
        If Me.ValidateActionId.Length = 0 Then
            If Me.Debug Then
                sb.Append("Debug")
            Else
                sb.Append("Process")
            End If
            ' " [Called]" is added only when the run starts before any action line and the message
            ' was invoked as a sub-call.
            If Me.CurrentLineNumber = 0 AndAlso Me.SubCall Then sb.Append(" [Called]")
        Else
            sb.Append("Continue")
        End If
        sb.Append($" Message, Dated {Me.Dated:G}")
        If Me.From.EmailAddresses.Length > 0 Then sb.Append($", From {Me.From.EmailAddresses}")
        sb.Append($", ({Me.Size.FormatFileSize})")
        If Me.Subject.Length > 0 Then sb.Append($", Subject: {Me.Subject.TruncateWithElipses(50)}")
        Me.AddLog(sb.ToString, False, True)
        Catch
        End Try
    End Sub
    ''' <summary>
    ''' Reading this stops the watch, so StopWatchAfterAction gets the same elapsed total on every
    ''' later call until StartStopWatch is called again.
    ''' </summary>
    <JsonIgnore> ReadOnly Property ExecutionTime() As Long
        Get
            'Return number of milliseconds
            If Not ExecutionStopWatch Is Nothing Then
                ExecutionStopWatch.Stop()
                Return ExecutionStopWatch.ElapsedMilliseconds
            Else
                Return 0
            End If
        End Get
    End Property
    ''' <summary>
    ''' Builds "&lt;automation temp path&gt;Task&lt;task number&gt;\" once and creates the folder if
    ''' needed; with task number 3 the folder name is Task3. The path is cached before the folder is
    ''' created, so if creation throws, only that read falls back to TempPath and later reads return
    ''' the cached path without trying to create it again.
    ''' </summary>
    <JsonIgnore> ReadOnly Property AttachmentTempPath() As String
        Get
            Try
                If strAttachmentTempPath.Length = 0 Then
                    strAttachmentTempPath = String.Format("{0}Task{1}\", Automation.TempPath, MessageProcesssorTaskNumber)
                    If Not System.IO.Directory.Exists(strAttachmentTempPath) Then System.IO.Directory.CreateDirectory(strAttachmentTempPath)
                End If
                Return strAttachmentTempPath
            Catch
                Return TempPath
            End Try
        End Get
    End Property
    ''' <summary>
    ''' Uses the automation's temp folder, or the local settings' folder when no automation is
    ''' attached.
    ''' </summary>
    <JsonIgnore> ReadOnly Property TempPath() As String
        Get
            If Not Automation Is Nothing Then
                Return Automation.TempPath
            Else
                Return LocalSettings.TempPath
            End If
        End Get
    End Property
    ''' <summary>
    ''' Splits a comma-separated list and records each name longer than one character that is not
    ''' already listed (exact, case-sensitive match), for DeleteTempFilesList to remove later. A
    ''' null argument throws and is reported through MessageError.
    ''' </summary>
    Public Sub AddToTempFiles(ByVal FileNames As String)
        Try
            If FileNames.Length > 0 Then
                If listTempFiles Is Nothing Then listTempFiles = New List(Of String)
                Dim tempfiles As List(Of String) = FileNames.SplitCSVToList(False)
                For Each FileName In tempfiles
                    If FileName.Length > 1 AndAlso Not listTempFiles.Contains(FileName) Then listTempFiles.Add(FileName)
                Next
            End If
        Catch
            MessageError("AddToTempFiles")
        End Try
    End Sub
    ''' <summary>
    ''' Joins text and value with a single space; a value longer than 200 characters is replaced by
    ''' its length in file-size form, so a 5000-character value logs as its size rather than its
    ''' content. The leading "*" check runs on the joined text, so only a star at the start of Text
    ''' marks the line as an error.
    ''' </summary>
    Public Sub AddLogWithValue(ByVal Text As String, ByVal Value As String, Optional ByVal IsError As Boolean = False)
        'Add a value to the text properly formatting for large values
        Try
            If Not String.IsNullOrEmpty(Value) Then
                Dim Formatted As String
                If Value.Length > 200 Then Formatted = Value.Length.FormatFileSize Else Formatted = Value
                Text = $"{Text.Trim} {Formatted.Trim}"
            End If
            'Check for error Flag
            If Text.StartsWith("*") Then
                Text = Text.Substring(1)
                IsError = True
            End If
            AddLog(Text, IsError)
        Catch
            MessageError("AddLog", True)
        End Try
    End Sub
    ''' <summary>
    ''' Logged only when LogLevel is 2 or more.
    ''' </summary>
    Public Sub AddDetailedLog(ByVal Text As String, Optional ByVal IsError As Boolean = False)
        'Add log text if the log detail is detailed
        If LogLevel > 1 Then AddLog(Text, IsError) 'Detailed
    End Sub
    ''' <summary>
    ''' Same level rule as AddDetailedLog, with the value formatting of AddLogWithValue.
    ''' </summary>
    Public Sub AddDetailedLogWithValue(ByVal Text As String, ByVal Value As String, Optional ByVal IsError As Boolean = False)
        'Add log text if the log detail is detailed
        If LogLevel > 1 Then AddLogWithValue(Text, Value, IsError) 'Detailed
    End Sub
    ''' <summary>
    ''' Logged only when LogLevel is 3 or more.
    ''' </summary>
    Public Sub AddDebugLog(ByVal Text As String, Optional ByVal IsError As Boolean = False)
        'Add log text if the log detail is debug
        If LogLevel > 2 Then AddLog(Text, IsError) 'Debug
    End Sub
    ''' <summary>
    ''' Same level rule as AddDebugLog, with the value formatting of AddLogWithValue.
    ''' </summary>
    Public Sub AddDebugLogWithValue(ByVal Text As String, ByVal Value As String, Optional ByVal IsError As Boolean = False)
        'Add log text if the log detail is debug
        If LogLevel > 2 Then AddLogWithValue(Text, Value, IsError) 'Debug
    End Sub
    ''' <summary>
    ''' Appends the line as given, with no masking, level check, error counting or OnLog event.
    ''' </summary>
    Public Sub AddLogLine(ByVal ThisLine As clsMessageLogLine)
        AutomationLog.Add(ThisLine)
    End Sub

    ''' <summary>
    ''' Records the VB error number and message and logs them as an error line; unlike MessageError,
    ''' it does not report to SystemError.
    ''' </summary>
    Public Sub AddLogRunTimeError(ByVal Err As ErrObject, ByVal FromProc As String)
        Dim Msg As String = $"{Err.Description} From {FromProc}"
        LastErrorNumber = Err.Number
        LastError = Msg
        AddLog(Msg, True)
    End Sub
    ''' <summary>
    ''' Normalises one log entry and stores it. Text wrapped in ^...^ is unwrapped and marked as an
    ''' error, and error text containing a Chilkat log is reduced to the extracted error before the
    ''' level gate. Line breaks are then collapsed, so "a\r\nb" becomes "a b", and secrets are
    ''' masked before the line is stored or raised through OnLog.
    ''' </summary>
    Public Sub AddLog(ByVal Text As String, Optional ByVal IsError As Boolean = False, Optional ByVal AlwaysLog As Boolean = False)
        'Ignore blank log entries
        Try
            ' A null or empty text exits before any counters change or any event is raised.
            If String.IsNullOrEmpty(Text) Then Exit Sub
            If Text.StartsWith("^") And Text.EndsWith("^") Then
                Text = Text.RemoveEnclosings("^").Trim
                IsError = True
            End If
            If IsError AndAlso Text.IndexOf("ChilkatLog:", StringComparison.OrdinalIgnoreCase) <> -1 Then Text = Text.ExtractChilkatError

            'logging off
            If LogLevel = 0 And Not IsError And Not AlwaysLog Then Exit Sub
            'Remove end of line crlf
            Text = Text.Replace(vbCr, " ")
            Text = Text.Replace(vbLf, "")
            ' Masking happens before storage and before the event, so neither the log nor OnLog
            ' handlers see the raw secret values.
            If LocalSettings.Settings.Secrets.Count > 0 Then Text = LocalSettings.Settings.Secrets.MaskSecrets(Text)

            Dim logline As New clsMessageLogLine
            logline.MessageStoreId = Me.MessageStoreId
            logline.NodeName = NodeName()
            logline.AutomationId = Me.AutomationId
            logline.LineText = Text
            logline.LineNumber = Me.CurrentLineNumber
            logline.IsError = IsError
            AutomationLog.Add(logline)
            If IsError And logline.LineNumber > 0 Then
                LastError = Text
                ErrorHandled = False
                Threading.Interlocked.Increment(ErrorCount)
            End If
            ' Exceptions from handlers are caught below and reported with DontReLog set, so a
            ' failing handler cannot cause recursive logging.
            RaiseEvent OnLog(Me, logline)
        Catch
            MessageError("AddLog", True)
        End Try
    End Sub
    ''' <summary>
    ''' Null data is ignored; handler exceptions are swallowed.
    ''' </summary>
    Public Sub DebugPrint(ByVal Data As Object)
        Try
            If Data Is Nothing Then Exit Sub
            RaiseEvent OnDebug(Me, Data)
        Catch
        End Try
    End Sub
    ''' <summary>
    ''' Returns everything after the first blank line (CRLF CRLF) in the raw MIME, skipping those
    ''' four characters; for "H: v\r\n\r\nBody" it returns "Body". MIME without a blank line is
    ''' returned whole.
    ''' </summary>
    <JsonIgnore> ReadOnly Property MessageText As String
        'This is the message body text, stripp off the header information
        Get
            Try
                Dim i As Integer = strMime.IndexOf(vbCrLf & vbCrLf)
                If i <> -1 Then
                    Return strMime.Substring(i + 4)
                Else
                    Return strMime
                End If
            Catch
                Return ""
            End Try
        End Get
    End Property
    ''' <summary>
    ''' Wraps the plain body in a minimal HTML page with a monospace font and the HTML-encoded
    ''' subject as title; a Margin above 0 adds a pixel margin to the body style, for example 10
    ''' gives margin:10px.
    ''' </summary>
    <JsonIgnore> ReadOnly Property BodyPlainTextAsHtml(Optional Margin As Integer = 0) As String
        Get
            Try
                Dim marginstring As String = ""
                'Margin
                If Margin > 0 Then marginstring = $";margin:{Margin}px;"

                Return $"<html><head><title>{Subject.HTMLEncode}</title></head><body style='font-family: Consolas, ""Courier New"", Courier, monospace{marginstring}'>{BodyPlainText.PlainTextToHTML(False)}</body></html>"

            Catch
                Return ""
            End Try
        End Get
    End Property
    ''' <summary>
    ''' Order matters: the last-reply body is first cut to 2000 characters, then whitespace is
    ''' normalised and trimmed inside, then the result is cut to 750 characters with an ellipsis.
    ''' </summary>
    <JsonIgnore> ReadOnly Property Digest As String
        Get
            Try
                Return BodyPlainTextLastReply.Truncate(2000).NormalizeWhiteSpace.TrimInside.TruncateWithElipses(750)
            Catch
                Return ""
            End Try
        End Get
    End Property
    ''' <summary>
    ''' Uses Talon to strip quoted earlier replies from the plain body; if extraction throws, the
    ''' full body is returned.
    ''' </summary>
    <JsonIgnore> Public ReadOnly Property BodyPlainTextLastReply As String
        Get
            Try
                If strBodyLastReply.Length = 0 Then strBodyLastReply = Talon.Quotations.ExtractFromPlain(BodyPlainText)
                Return strBodyLastReply
            Catch
                Return BodyPlainText
            End Try
        End Get
    End Property
    ''' <summary>
    ''' Creates the shared signature word list on first use, extracts a signature from this message
    ''' and caches its string form; when no signature is found nothing is cached and extraction runs
    ''' again on the next read.
    ''' </summary>
    <JsonIgnore> Public ReadOnly Property SignatureJson As String
        Get
            Try
                If strSignatureJson.Length = 0 Then
                    If TGlobals.SignatureParserWords Is Nothing Then TGlobals.SignatureParserWords = New clsMessageSignatureParserText()
                    Dim parser As New clsSignatureParsing(Me, TGlobals.SignatureParserWords)
                    Dim ThisSig As clsMessageSignature = parser.Extract
                    If Not ThisSig Is Nothing Then strSignatureJson = ThisSig.ToString
                End If

                Return strSignatureJson
            Catch
                Return ""
            End Try
        End Get
    End Property
    ''' <summary>
    ''' Hashes the current MIME on every read; the first read also stores the hash as the original
    ''' for later comparison.
    ''' </summary>
    <JsonIgnore> ReadOnly Property MessageHash As String
        'Use MD5 on MIME for message hash for checking resubmission
        Get
            Try
                strMessageHash = MD5Hash(strMime)
                If strMessageHashOriginal.Length = 0 Then strMessageHashOriginal = strMessageHash
                Return strMessageHash
            Catch
                Return ""
            End Try
        End Get
    End Property
    ''' <summary>
    ''' Computed once from the first From and first To full address, the solution id and the
    ''' subject, then cached; later changes to those properties do not change the returned id.
    ''' </summary>
    <JsonIgnore> ReadOnly Property ConversationId() As String
        Get
            Try
                If strConversationId.Length = 0 Then
                    Dim msgrecips As New clsMessageRecipients($"{From.FirstFull},{ToAddress.FirstFull}")
                    strConversationId = msgrecips.ConversationId(Me.SolutionId, Me.Subject)
                End If
                Return strConversationId
            Catch
                Return ""
            End Try
        End Get
    End Property
    ''' <summary>
    ''' Returns the message's origin header value, or "" when there are no headers.
    ''' </summary>
    <JsonIgnore> ReadOnly Property Origin() As String
        Get
            Try
                'The origin value in the header is the source and could be used in the UI
                If MessageHeaders IsNot Nothing Then
                    Return MessageHeaders.HeaderValueForName("origin")
                Else
                    Return ""
                End If
            Catch
                Return ""
            End Try
        End Get
    End Property
    ''' <summary>
    ''' Assigning new text parses it at once; assigning the same text again does not re-parse. A
    ''' parse clears To, CC and BCC but not Attachments, RelatedItems or MessageHeaders, so a second
    ''' different MIME adds to those collections.
    ''' </summary>
    <JsonIgnore> Public Property Mime() As String
        Get
            Return strMime
        End Get
        Set(ByVal value As String)
            If value <> strMime Then
                strMime = value
                SetFromMime()
            End If
        End Set
    End Property
    ''' <summary>
    ''' Examines the MIME on first read of either bounce property; the later read uses the cached
    ''' result.
    ''' </summary>
    <JsonIgnore> ReadOnly Property BounceAddress() As String
        Get
            If Not blnBounceChecked Then GetBounceInfo()
            Return strBounceAddress
        End Get
    End Property
    <JsonIgnore> ReadOnly Property BounceType() As String
        Get
            If Not blnBounceChecked Then GetBounceInfo()
            Return strBounceType
        End Get
    End Property
    ''' <summary>
    ''' Loads every base property from strMime with a Chilkat Email object, in this order: charset
    ''' and language, addresses, subject and date, bodies, ids and header details, attachment name
    ''' shortening, attachments, attached messages, related items, date and id fallbacks, and
    ''' finally the header collection. Attachment files are saved to AttachmentTempPath unless
    ''' DontSaveAttachments is set. Any exception stops the parse where it happened and is reported
    ''' through MessageError.
    ''' </summary>
    Private Sub SetFromMime()
        'Poplulate all the base properties from the message
        Try
            Dim eml As New Chilkat.Email
            Dim i As Integer
            ' This local CharSet is separate from the CharSet property; it holds only the charset
            ' found in an alternative part.
            Dim CharSet As String = ""
            Dim strTest As String
            Dim recip As clsMessageRecipient
            Dim anattachment As clsMessageAttachment
            Dim x As Integer
            With eml
                ' Unparseable MIME is logged as an error and the method returns, leaving all
                ' properties as they were.
                If Not .SetFromMimeText(strMime) Then
                    AddLog("Invalid mime for message", True)
                    Exit Sub
                End If

                'Set default CharSet - May be overriden in the mime headers
                Me.CharSet = .Charset
                Me.Language = .Language
                Me.ContentTransferEncoding = GetHeader(eml, "Content-Transfer-Encoding")

                'view raw message can be saved with the wrong charset by dumb programs
                If Me.DontSaveAttachments And Me.ContentTransferEncoding.Length = 0 Then
                    Dim ContentTransferEncoding As String
                    Dim strContentType As String
                    For x = 0 To .NumAlternatives - 1
                        ContentTransferEncoding = .GetAltHeaderField(x, "content-transfer-encoding")
                        If String.IsNullOrEmpty(ContentTransferEncoding) Then ContentTransferEncoding = ""
                        If ContentTransferEncoding.Length = 0 Then
                            strContentType = .GetAltHeaderField(x, "content-type")
                            If String.IsNullOrEmpty(strContentType) Then strContentType = ""
                            If strContentType.Length > 0 Then
                                i = strContentType.IndexOf("charset=", StringComparison.OrdinalIgnoreCase)
                                If i <> -1 Then
                                    CharSet = strContentType.Substring(i + 8).Trim
                                    i = CharSet.IndexOf(";")
                                    If i <> -1 Then CharSet = CharSet.Substring(0, i)
                                    CharSet = CharSet.Replace("""", "")
                                    Exit For
                                End If
                            End If
                        End If
                    Next
                    ' The email's charset is overridden only when the found value differs,
                    ' ignoring case, and the property is then re-read from the email.
                    If CharSet.Length > 0 AndAlso Me.CharSet.ToLower <> CharSet.ToLower Then
                        .Charset = CharSet
                        Me.CharSet = .Charset
                    End If
                End If

                'extract addresses
                Me.From.Data = .From

                ' Clearing first means a re-parse replaces these lists rather than appending to
                ' them; addresses that come back empty are skipped.
                Me.ToAddress.Clear()
                Me.CC.Clear()
                Me.BCC.Clear()
                If .NumTo > 0 Then
                    For i = 0 To .NumTo - 1
                        recip = New clsMessageRecipient
                        recip.FullAddress = .GetTo(i)
                        If recip.FullAddress.Length > 0 Then Me.ToAddress.Items.Add(recip)
                    Next
                End If
                If .NumCC > 0 Then
                    For i = 0 To .NumCC - 1
                        recip = New clsMessageRecipient
                        recip.FullAddress = .GetCC(i)
                        If recip.FullAddress.Length > 0 Then Me.CC.Items.Add(recip)
                    Next
                End If
                If .NumBcc > 0 Then
                    For i = 0 To .NumBcc - 1
                        recip = New clsMessageRecipient
                        recip.FullAddress = .GetBcc(i)
                        If recip.FullAddress.Length > 0 Then Me.BCC.Items.Add(recip)
                    Next
                End If
                Me.Subject = .Subject
                If String.IsNullOrEmpty(Me.Subject) Then Me.Subject = ""
                ' The parser's local-time date; out-of-range values are corrected near the end of
                ' the method.
                Me.Dated = .LocalDate

                'Get the plaintext body
                If .HasPlainTextBody Then Me.BodyPlainText = .GetPlainTextBody
                If .HasHtmlBody Then Me.BodyHTML = .GetHtmlBody

                ' Chilkat can return null for missing bodies, so both are normalised to "" before
                ' the length checks below.
                If String.IsNullOrEmpty(Me.BodyPlainText) Then Me.BodyPlainText = ""
                If String.IsNullOrEmpty(Me.BodyHTML) Then Me.BodyHTML = ""

                'Body of email that fails to parse
                If Me.BodyPlainText.Length = 0 And Me.BodyHTML.Length = 0 Then
                    Me.BodyHTML = .Body
                    If String.IsNullOrEmpty(Me.BodyHTML) Then Me.BodyHTML = ""
                End If

                Me.ContentType = GetHeader(eml, "content-type")
                'If just the body HTML, convert to text. We disable preserve links if set on message source to avoid link cleanup
                If Not Me.BodyPlainText.ContainsNoneBlank AndAlso Me.BodyHTML.Length > 0 Then
                    Dim preservelinks As Boolean = True
                    If Not Me.MessageSource Is Nothing AndAlso Me.MessageSource.PreserveLinks Then preservelinks = False
                    Me.BodyPlainText = Me.BodyHTML.HTMLToPlainText(preservelinks)
                End If

                'Sender information
                Me.ReplyTo.Data = .ReplyTo
                Me.Sender.Data = .Sender
                'ids, tracing, and referencing
                Me._id = Me.IncomingUid
                If String.IsNullOrEmpty(Me._id) Then Me._id = GetHeader(eml, "message-id")
                If String.IsNullOrEmpty(Me._id) Then Me._id = ""
                Me.InReplyTo.Data = GetHeader(eml, "in-reply-to")
                Me.References = GetHeader(eml, "references")
                Me.ReturnPath = GetHeader(eml, "return-path")
                'Details
                Me.Size = .Size
                ' Headers are tried in this order: x-priority, priority, x-msmail-priority,
                ' importance; the first non-empty one is used.
                Me.Importance = GetHeader(eml, "x-priority")
                If Me.Importance.Length = 0 Then Me.Importance = GetHeader(eml, "priority")
                If Me.Importance.Length = 0 Then Me.Importance = GetHeader(eml, "x-msmail-priority")
                If Me.Importance.Length = 0 Then Me.Importance = GetHeader(eml, "importance")
                If Me.Importance.Length > 0 Then
                    Me.Importance = Me.Importance.TrimTo("(")
                    ' After TrimTo("("), the value is trimmed and lowercased and mapped: "1", "2",
                    ' "high", "urgent" become HIGH; "4", "5", "low", "non-urgent" become LOW;
                    ' anything else, such as "3" or "normal", becomes NORMAL.
                    Select Case Me.Importance.Trim.ToLower
                        Case "1", "2", "high", "urgent" : Me.Importance = "HIGH"
                        Case "4", "5", "low", "non-urgent" : Me.Importance = "LOW"
                        Case Else
                            Me.Importance = "NORMAL"
                    End Select
                End If
                If Me.Importance.Length = 0 Then Me.Importance = "NORMAL"
                Me.Sensitivity = GetHeader(eml, "sensitivity")
                If Me.Sensitivity.Length = 0 Then Me.Sensitivity = "NORMAL"
                'Attachments / related items
                .OverwriteExisting = False
                'FileNames with long paths can prevent saving, so we shrink it before saving
                If Not Me.DontSaveAttachments Then
                    If .NumAttachments > 0 Then
                        For i = 0 To .NumAttachments - 1
                            strTest = .GetAttachmentFilename(i)
                            ' A name is shortened when the name length plus the temp path length
                            ' reaches 256, and the new name is written back into the email so the
                            ' save uses it.
                            If Not String.IsNullOrEmpty(strTest) AndAlso strTest.Length + AttachmentTempPath.Length >= 256 Then
                                strTest = ShrinkFileName(strTest, i)
                                .SetAttachmentFilename(i, strTest)
                            End If
                        Next
                    End If
                    If .NumRelatedItems > 0 Then
                        For i = 0 To .NumRelatedItems - 1
                            strTest = .GetRelatedFilename(i)
                            ' ShrinkFileName is given this loop's index, so the numeric suffix
                            ' counts related items from 1.
                            If Not String.IsNullOrEmpty(strTest) AndAlso strTest.Length + AttachmentTempPath.Length >= 256 Then
                                strTest = ShrinkFileName(strTest, i)
                                .SetRelatedFilename(i, strTest)
                            End If
                        Next
                    End If
                End If

                'Attachments
                If .NumAttachments > 0 Then
                    For i = 0 To .NumAttachments - 1
                        If Not .GetAttachmentContentType(i).MIMETypeNotSupported Then
                            'get the filename
                            anattachment = New clsMessageAttachment(Me)
                            anattachment.Name = .GetAttachmentFilename(i)
                            anattachment.ContentType = .GetAttachmentContentType(i).BlankStringIfNull
                            anattachment.Size = .GetAttachmentSize(i)
                            'Add attachment
                            Dim inlinedetail As String = .GetAttachmentHeader(i, "content-disposition")
                            If String.IsNullOrEmpty(inlinedetail) Then inlinedetail = ""
                            Dim cidfield As String = .GetAttachmentHeader(i, "content-id")
                            If String.IsNullOrEmpty(cidfield) Then cidfield = ""
                            If inlinedetail.IndexOf("inline;", StringComparison.OrdinalIgnoreCase) = -1 Or cidfield.Length = 0 Then
                                'Save attachments now after files are checked for length
                                If Not Me.DontSaveAttachments AndAlso .SaveAttachedFile(i, AttachmentTempPath) Then
                                    anattachment.Name = .GetAttachmentFilename(i)
                                    anattachment.Location = $"{AttachmentTempPath}{anattachment.Name}"
                                End If
                                Me.Attachments.Add(anattachment)
                            Else
                                'test if an inline file name is in attachments and remove it
                                Dim blnFound As Boolean = False
                                ' An inline part whose name already appears among the related
                                ' items is not added here, because the related-items loop below
                                ' adds it.
                                For x = 0 To .NumRelatedItems - 1
                                    If .GetRelatedFilename(x).BlankStringIfNull = anattachment.Name Then
                                        blnFound = True
                                        Exit For
                                    End If
                                Next
                                If Not blnFound Then
                                    anattachment.IsRelatedItem = True
                                    anattachment.RelatedContentID = .GetAttachmentHeader(i, "Content-ID").StripBrackets
                                    If Not Me.DontSaveAttachments AndAlso .SaveAttachedFile(i, AttachmentTempPath) Then
                                        anattachment.Name = .GetAttachmentFilename(i)
                                        anattachment.Location = $"{AttachmentTempPath}{anattachment.Name}"
                                    End If
                                    Me.RelatedItems.Add(anattachment)
                                End If
                            End If
                        End If
                    Next
                End If
                ' Each attached message becomes an attachment record with type message/rfc822 and,
                ' when saving is allowed, is written to the temp folder as an .eml file.
                If .NumAttachedMessages > 0 Then
                    Dim EMLContainer As Chilkat.Email
                    For i = 0 To .NumAttachedMessages - 1
                        EMLContainer = .GetAttachedMessage(i)
                        anattachment = New clsMessageAttachment(Me)
                        anattachment.IsAttachedMessage = True
                        anattachment.Name = .GetAttachedMessageFilename(i).PrepareFileName("_", False)
                        ' An empty or over-long name is replaced using the loop index: an unnamed
                        ' message at index 2 becomes attachedmessage2.eml, and a 150-character
                        ' name keeps its first 100 base characters, then the index, then its own
                        ' extension.
                        If anattachment.Name.Length = 0 Or anattachment.Name.Length > 100 Then
                            Dim ext As String = "eml"
                            If anattachment.Name.Length > 0 Then
                                ext = anattachment.Name.FileNameExtension
                                anattachment.Name = anattachment.Name.FileNameWithoutExtension
                                anattachment.Name = anattachment.Name.Truncate(100)
                                anattachment.Name = $"{anattachment.Name}{i}.{ext}"
                            Else
                                anattachment.Name = $"attachedmessage{i}.{ext}"
                            End If
                        End If
                        anattachment.ContentType = "message/rfc822"
                        anattachment.Size = EMLContainer.Size
                        If Not Me.DontSaveAttachments Then
                            anattachment.Location = $"{AttachmentTempPath}{anattachment.Name}"
                            EMLContainer.SaveEml(anattachment.Location)
                        End If
                        Me.Attachments.Add(anattachment)
                    Next
                End If

                'Related Items
                If .NumRelatedItems > 0 Then
                    For i = 0 To .NumRelatedItems - 1
                        anattachment = New clsMessageAttachment(Me)
                        anattachment.IsRelatedItem = True
                        anattachment.Name = .GetRelatedFilename(i)
                        anattachment.ContentType = .GetRelatedContentType(i).BlankStringIfNull
                        anattachment.RelatedContentID = .GetRelatedContentID(i).StripBrackets
                        ' An unnamed related item gets relateditem<index>.dat, and the name is
                        ' written back to the email so the save below uses the same name.
                        If anattachment.Name.Length = 0 Then
                            anattachment.Name = $"relateditem{i}.dat"
                            .SetRelatedFilename(i, anattachment.Name)
                        End If
                        'Save attachments now after files are checked for length
                        If Not Me.DontSaveAttachments AndAlso .SaveRelatedItem(i, AttachmentTempPath) Then
                            anattachment.Name = .GetRelatedFilename(i)
                            anattachment.Location = $"{AttachmentTempPath}{anattachment.Name}"
                        End If
                        Me.RelatedItems.Add(anattachment)
                    Next
                End If
                ' Dates on or before 1 Jan 1990 are treated as missing and replaced with Now;
                ' OrigDate then copies the final value.
                If Me.Dated <= DateSerial(1990, 1, 1) Then Me.Dated = Now()
                Me.OrigDate = Me.Dated
                ' Final id fallback when neither the incoming uid nor a Message-ID header supplied
                ' one.
                If String.IsNullOrEmpty(Me._id) Then Me._id = TGlobals.UniqueKey & MessageSourceId
                'Process x-ta-RunWith and x-ta-RunWithDebug headers
                'This overrides source settings <XTA-RunWith>
                If .NumHeaderFields > 0 Then
                    Dim Field As String, Value As String
                    For i = 0 To .NumHeaderFields - 1
                        Field = .GetHeaderFieldName(i)
                        Value = .GetHeaderFieldValue(i)
                        If Not String.IsNullOrEmpty(Field) Then
                            Select Case Field.ToLower
                                Case "subject"
                                    If Not String.IsNullOrEmpty(Me.CharSet) Then
                                        Value = .BEncodeString(Value, Me.CharSet)
                                    End If
                                Case "x-ta-runwith" : TestMessage = Value.BoolFromString
                                Case "x-ta-runwithdebug" : TestMessage = Value.BoolFromString : Debug = TestMessage
                            End Select
                            'Add header to headers
                            MessageHeaders.Add(Field, Value)
                        End If
                    Next
                End If
            End With
        Catch
            MessageError("SetFromMime")
        End Try
    End Sub
    ''' <summary>
    ''' Runs Chilkat's bounce examination on the raw MIME and stores the bounce address and a
    ''' readable type name. Codes 3 and 4 both map to "General Bounce", and 0 or any unlisted code
    ''' maps to "". The checked flag is set on success and on exception, so the examination is not
    ''' repeated.
    ''' </summary>
    Private Sub GetBounceInfo()
        'See if message is a bounce (or autoreply)
        Try
            Dim mybounce As New Chilkat.Bounce
            mybounce.UnlockComponent("YOUR_CHILKAT_UNLOCK_CODE")
            With mybounce
                If .ExamineMime(strMime) Then
                    strBounceAddress = .BounceAddress
                    'No Bounce = 0
                    'Hard Bounce = 1
                    'Soft Bounce = 2
                    'General Bounce = 3
                    'Delivery Delay = 4
                    'Blocked = 5
                    'Auto-Reply/Out-Of-Office = 6
                    'Transient Message = 7
                    'Subscribe Request = 8
                    'Unsubscribe Request = 9
                    'Virus Notification = 10
                    'Suspected Bounce = 11
                    'Challenge/Response = 12
                    'Address Change Notification = 13
                    'Relayed Message = 14
                    'Abuse Feedback Report = 15
                    'BounceType Property Values:
                    Select Case .BounceType
                        Case 1 : strBounceType = "Hard Bounce"
                        Case 2 : strBounceType = "Soft Bounce"
                        Case 3 To 4 : strBounceType = "General Bounce"
                        Case 5 : strBounceType = "Blocked"
                        Case 6 : strBounceType = "Auto-Reply/Out-Of-Office"
                        Case 7 : strBounceType = "Transient Message"
                        Case 8 : strBounceType = "Subscribe Request"
                        Case 9 : strBounceType = "Unsubscribe Request"
                        Case 10 : strBounceType = "Virus Notification"
                        Case 11 : strBounceType = "Suspected Bounce"
                        Case 12 : strBounceType = "Challenge/Response"
                        Case 13 : strBounceType = "Address Change Notification"
                        Case 14 : strBounceType = "Relayed Message"
                        Case 15 : strBounceType = "Abuse Feedback Report"
                        Case Else : strBounceType = ""
                    End Select
                Else
                    ' MIME that the examiner does not accept produces empty address and type.
                    strBounceAddress = ""
                    strBounceType = ""
                End If
            End With
            blnBounceChecked = True

        Catch
            strBounceType = ""
            strBounceAddress = ""
            blnBounceChecked = True
        End Try
    End Sub
    ''' <summary>
    ''' Shortens a file name so that temp path plus name fits in 256 characters, keeping the
    ''' extension and adding "_" with Number + 1. With a 100-character path, a 200-character .pdf
    ''' name and Number 0, the allowance is 256 - 100 - 4 - 2 = 150, so the base is cut to 150
    ''' characters and the result is base + "_1.pdf". On failure the input name is returned
    ''' unchanged.
    ''' </summary>
    Private Function ShrinkFileName(ByVal FileName As String, ByVal Number As Integer) As String
        'FileNames with long paths can prevent saving, so we shrink it before saving
        Try
            Dim sizeallowed As Integer = 256
            sizeallowed -= AttachmentTempPath.Length
            Dim strExt As String = FileName.FileNameExtensionWithDot
            Dim strPrefix As String = $"_{Number + 1}"
            sizeallowed -= strExt.Length + strPrefix.Length
            FileName = FileName.FileNameWithoutExtension
            FileName = FileName.Truncate(sizeallowed)
            Return $"{FileName.Trim}{strPrefix}{strExt}"
        Catch
            Return FileName
        End Try
    End Function
    ''' <summary>
    ''' Splits the body into lines on first use; an empty body is never split and counts as 0 lines.
    ''' </summary>
    <JsonIgnore> ReadOnly Property BodyLinesCount As Integer
        Get
            If strBodyLines Is Nothing And Me.BodyPlainText.Length > 0 Then SplitBody()
            If Not strBodyLines Is Nothing Then
                Return strBodyLines.Count
            Else
                Return 0
            End If
        End Get
    End Property
    ReadOnly Property BodyLineValue(ByVal LineNumber As Integer) As String
        'Return line from message body
        Get
            Try
                If strBodyLines Is Nothing And Me.BodyPlainText.Length > 0 Then
                    SplitBody()
                End If
                If Not strBodyLines Is Nothing AndAlso (LineNumber > 0 And LineNumber <= strBodyLines.Count) Then
                    Return strBodyLines(LineNumber - 1)
                Else
                    Return ""
                End If
            Catch
                Return ""
            End Try
        End Get

    End Property
    ''' <summary>
    ''' Splits on CRLF; the result is cached in strBodyLines and not refreshed when the body
    ''' changes.
    ''' </summary>
    Private Sub SplitBody()
        strBodyLines = SplitToListCrLf(Me.BodyPlainText)
    End Sub
    ''' <summary>
    ''' On the first read, headers are tried in order: the saved sender-IP header, RemoteHost,
    ''' X-Originating-IP with its square brackets removed, then the first non-local address found in
    ''' a Received header. If none yields a value, a fixed local address is used, and the result is
    ''' cached. Assigning a value replaces the cache; assigning "" makes the next read derive it
    ''' again.
    ''' </summary>
    Public Property FromIP() As String
        'Try remotehost and if not found look to x-originating-ip
        Get
            Try
                If strFromIP.Length = 0 Then
                    'This value we save to persist before any mime changes
                    strFromIP = MessageHeaders.HeaderValueForName("X-TA_SenderIP")
                    If strFromIP.Length = 0 Then
                        strFromIP = MessageHeaders.HeaderValueForName("RemoteHost")
                        If strFromIP.Length = 0 Then
                            strFromIP = MessageHeaders.HeaderValueForName("X-Originating-IP")
                            If strFromIP.Length > 0 Then strFromIP = strFromIP.RemoveStartCharIfPresent("[").RemoveEndCharIfPresent("]")
                            If strFromIP.Length = 0 Then
                                strFromIP = MessageHeaders.HeaderValueForName("Received")
                                If strFromIP.Length > 0 Then strFromIP = strFromIP.ExtractFirstNoneLocalIPAddress(True)
                            End If
                        End If
                    End If
                    If strFromIP.Length = 0 Then strFromIP = "127.0.0.1" 'used for web api and portal based inbound messages
                End If
                Return strFromIP
            Catch
                Return ""
            End Try
        End Get
        Set(ByVal value As String)
            If strFromIP <> value Then strFromIP = value
        End Set
    End Property
    ''' <summary>
    ''' Counts words over the subject plus the plain body, using the shared tokenizer.
    ''' </summary>
    <JsonIgnore> ReadOnly Property WordCount As Integer
        Get
            'Returns the word count of the subject and body
            Try
                If objTokenizer Is Nothing Then objTokenizer = New clsTokenizer
                objTokenizer.InputText = SubjectAndBody()
                Return objTokenizer.WordCount(False)
            Catch
                MessageError("WordCount")
                Return 0
            End Try
        End Get
    End Property
    ''' <summary>
    ''' Comma-separated tokens of subject and body, in unsorted order and without counts.
    ''' </summary>
    <JsonIgnore> ReadOnly Property WordIndex As String
        Get
            Try
                If objTokenizer Is Nothing Then objTokenizer = New clsTokenizer
                objTokenizer.InputText = SubjectAndBody()
                objTokenizer.SortByCount = False
                objTokenizer.ReturnTop = 0
                objTokenizer.IncludeCount = False
                Return objTokenizer.TokenizeToCommaSeparated
            Catch
                MessageError("WordIndex")
                Return ""
            End Try
        End Get
    End Property
    ''' <summary>
    ''' Same as WordIndex but ranked by count, with Top passed straight to the tokenizer.
    ''' </summary>
    ReadOnly Property WordIndexSorted(Optional Top As Integer = 0) As String
        Get
            'Returns concepts array by ranking and optionally specify top number to return
            Try
                If objTokenizer Is Nothing Then objTokenizer = New clsTokenizer
                objTokenizer.InputText = SubjectAndBody()
                objTokenizer.SortByCount = True
                objTokenizer.ReturnTop = Top
                objTokenizer.IncludeCount = False
                Return objTokenizer.TokenizeToCommaSeparated
            Catch
                MessageError("WordIndexSorted")
                Return ""
            End Try
        End Get
    End Property
    ''' <summary>
    ''' Unsorted comma-separated tokens with their counts included.
    ''' </summary>
    <JsonIgnore> ReadOnly Property WordIndexWithCount As String
        Get
            Try
                If objTokenizer Is Nothing Then objTokenizer = New clsTokenizer
                objTokenizer.InputText = SubjectAndBody()
                objTokenizer.SortByCount = False
                objTokenizer.ReturnTop = 0
                objTokenizer.IncludeCount = True
                Return objTokenizer.TokenizeToCommaSeparated
            Catch
                MessageError("WordIndexWithCount")
                Return ""
            End Try
        End Get
    End Property
    ''' <summary>
    ''' Tokens with counts, ranked by count, with Top passed through.
    ''' </summary>
    ReadOnly Property WordIndexWithCountSorted(Optional Top As Integer = 0) As String
        Get
            Try
                If objTokenizer Is Nothing Then objTokenizer = New clsTokenizer
                objTokenizer.InputText = SubjectAndBody()
                objTokenizer.SortByCount = True
                objTokenizer.ReturnTop = Top
                objTokenizer.IncludeCount = True
                Return objTokenizer.TokenizeToCommaSeparated
            Catch
                MessageError("WordIndexWithCountSorted")
                Return ""
            End Try
        End Get
    End Property
    ''' <summary>
    ''' On the first call it tokenizes subject and body, ranked by count with counts, and caches the
    ''' list; later calls reuse it even if the text has changed. Each entry is split at its first
    ''' space, so "12 invoice" gives Count 12 and Token "invoice"; an entry without a space becomes
    ''' the token alone. An index past the end returns Nothing, and a negative index throws and is
    ''' reported through MessageError.
    ''' </summary>
    ReadOnly Property GetKeyword(ByVal Index As Integer) As clsMessageKeyword
        'Get the word count and tokens
        Get
            Try
                If listKeywords Is Nothing Then
                    If objTokenizer Is Nothing Then objTokenizer = New clsTokenizer
                    objTokenizer.InputText = SubjectAndBody()
                    objTokenizer.SortByCount = True
                    objTokenizer.ReturnTop = 0
                    objTokenizer.IncludeCount = True
                    listKeywords = objTokenizer.Tokenize
                End If
                If Not listKeywords Is Nothing AndAlso Index <= listKeywords.Count - 1 Then
                    Dim sToken As String = listKeywords(Index)
                    If sToken.Length > 0 Then
                        Dim tokenObj As New clsMessageKeyword
                        Dim pos As Integer = sToken.IndexOf(" ")
                        If pos > 0 Then
                            tokenObj.Count = sToken.Substring(0, pos).IntFromString
                            tokenObj.Token = sToken.Substring(pos + 1).Trim
                        Else
                            tokenObj.Token = sToken
                        End If
                        Return tokenObj
                    End If
                End If
                Return Nothing
            Catch
                MessageError("GetKeyword")
                Return Nothing
            End Try
        End Get
    End Property
    ''' <summary>
    ''' Tokenizes arbitrary text rather than the message, keeping numbers, repeated words and common
    ''' words, in original order.
    ''' </summary>
    ReadOnly Property WordIndexFor(Data As String) As List(Of String)
        'Get the word count and tokens
        Get
            Try
                If objTokenizer Is Nothing Then objTokenizer = New clsTokenizer
                objTokenizer.InputText = Data
                objTokenizer.SortByCount = False
                objTokenizer.ReturnTop = 0
                objTokenizer.IncludeCount = False
                objTokenizer.IncludeNumbers = True
                objTokenizer.UniqueWords = False
                objTokenizer.RemoveCommonWords = False
                Return objTokenizer.Tokenize
            Catch
                MessageError("WordIndexFor")
                Return New List(Of String)
            End Try
        End Get
    End Property
    ''' <summary>
    ''' The URL carries TaID, so it is produced only when the message has a store id.
    ''' </summary>
    ReadOnly Property ValidateURL() As String
        Get
            Try
                If MessageStoreId.Length > 0 Then
                    Return $"{LocalSettings.WebApiURL}validate?taid={TaID}"
                Else
                    Return ""
                End If
            Catch
                Return ""
            End Try
        End Get
    End Property
    <JsonIgnore> ReadOnly Property ResultsURL() As String
        Get
            Try
                If MessageStoreId.Length > 0 Then
                    Return $"{LocalSettings.WebApiURL}results?taid={TaID}"
                Else
                    Return ""
                End If
            Catch
                Return ""
            End Try
        End Get
    End Property
    ''' <summary>
    ''' Unlike the other URLs, this one uses the pass-through base and a view id derived from the
    ''' store id, not TaID.
    ''' </summary>
    <JsonIgnore> ReadOnly Property ViewURL() As String
        Get
            Try
                If MessageStoreId.Length > 0 Then
                    'Message file to display as html
                    Return $"{LocalSettings.WebApiPassThroughURL}viewmessage?id={LocalSettings.ViewMessageTaId(MessageStoreId)}"
                Else
                    Return ""
                End If
            Catch
                Return ""
            End Try
        End Get
    End Property
    <JsonIgnore> ReadOnly Property CallbackURL() As String
        Get
            Try
                If MessageStoreId.Length > 0 Then
                    Return $"{LocalSettings.WebApiURL}callback?taid={TaID}"
                Else
                    Return ""
                End If
            Catch
                Return ""
            End Try
        End Get
    End Property
    ''' <summary>
    ''' Concatenates the server uid, the store id and a salted URL-safe hash of the first two. It is
    ''' computed only while empty and a store id exists, then cached for every URL that uses it.
    ''' </summary>
    <JsonIgnore> ReadOnly Property TaID As String
        Get
            Try
                If strTAID.Length = 0 And MessageStoreId.Length > 0 Then
                    Dim TempCode As String = LocalSettings.PasswordHasher.HashPasswordForUrl($"{LocalSettings.Settings.ServerUid}{MessageStoreId}", LocalSettings.ServerSalt)
                    strTAID = $"{LocalSettings.Settings.ServerUid}{MessageStoreId}{TempCode}"
                End If
                Return strTAID
            Catch
                Return ""
            End Try
        End Get
    End Property
    ''' <summary>
    ''' Returns the holder whose ID matches, or creates, stores and returns a new one, so repeated
    ''' calls for one loop action share the same holder.
    ''' </summary>
    ReadOnly Property ForLoopHolder(ByVal ActionID As String) As clsMessageForEachHolder
        'Generate loop holder if not exist
        Get
            Try
                If ForEachList Is Nothing Then ForEachList = New List(Of clsMessageForEachHolder)
                For Each ThisFor In ForEachList
                    If ThisFor.ID = ActionID Then Return ThisFor
                Next
                Dim NewFor As New clsMessageForEachHolder
                NewFor.ID = ActionID
                ForEachList.Add(NewFor)
                Return NewFor
            Catch
                Return Nothing
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Evaluates one condition line: IfValue is resolved to sValue (the tested value), IsValue to
    ''' sField (the operand). The comparison is numeric when the operand is numeric, date-based when
    ''' both sides are valid dates (both then rewritten in SQL date format), and otherwise text. For
    ''' example, IfValue resolving to "42", IsValue "40" and GreaterThan give a numeric comparison
    ''' that passes. The outcome is logged at detailed level; any exception is reported and the
    ''' condition counts as passed.
    ''' </summary>
    Public Function CheckThisCondition(ByVal ThisLine As clsConditionLine, Optional ByVal SelectCase As Boolean = False) As Boolean
        Try
            If ThisLine.UsesList Then
                Return ContainsList(ThisLine)
            Else
                Dim Result As Boolean
                Dim sDescription As String = ""
                Dim strValueLabel As String = ThisLine.IfValue
                Dim sField As String = ReplaceFieldNames(ThisLine.IsValue, False)
                Dim sValue As String = ReplaceFieldNames(ThisLine.IfValue, False)

                'Possible that fieldnames in quotes and dates today could be changed in future
                Dim CheckType As Integer = 0 '0 string, 1 numeric, 2 date
                Dim TestDate As Date
                Dim CompareDate As Date

                'This needs to do most appropriate check numeric, date, string comparison
                If IsNumeric(sField) Then
                    CheckType = 1
                ElseIf sField.IsValidDate AndAlso sValue.IsValidDate Then
                    CheckType = 2
                    sField = DateAndTimeStringSQLFormat(sField.DateFromString)
                    CompareDate = sField.DateFromString
                End If
                ' TestDate is filled whenever the tested value is a date, even when the comparison
                ' type is not date; the hour, minute, weekday and date-only operators read it, and
                ' when it is not filled they compare against the default date value.
                If sValue.IsValidDate Then
                    sValue = DateAndTimeStringSQLFormat(sValue.DateFromString)
                    TestDate = sValue.DateFromString
                End If
                Select Case ThisLine.IsOperator
                    Case IsOperatorType.EqualTo
                        Select Case CheckType
                            Case 0, 2 'Alphanumeric
                                ' Text equality ignores case, so "ABC" equals "abc".
                                If String.Compare(sValue, sField, True) = 0 Then Result = True
                            Case 1 'Numeric
                                If sValue.NumericEqual(sField) Then Result = True
                        End Select
                        sDescription = $"equality comparison of {strValueLabel} equal to {sField}"
                    Case IsOperatorType.NotEqualTo
                        Select Case CheckType
                            Case 0, 2 'Alphanumeric
                                If sValue <> sField Then Result = True
                            Case 1 'Numeric
                                If Not sValue.NumericEqual(sField) Then Result = True
                        End Select
                        sDescription = $"inequality comparison of {strValueLabel} not equal to {sField}"
                    Case IsOperatorType.LessThan
                        Select Case CheckType
                            Case 0, 2 'Alphanumeric
                                ' StrComp with text comparison ignores case and returns -1, 0 or
                                ' 1, so only a strict -1 counts as less than.
                                If StrComp(sValue, sField, CompareMethod.Text) = -1 Then Result = True
                            Case 1 'Numeric
                                If sValue.NumericLessThan(sField) Then Result = True
                        End Select
                        sDescription = $"comparison of {strValueLabel} less than {sField}"
                    Case IsOperatorType.GreaterThan
                        Select Case CheckType
                            Case 0, 2 'Alphanumeric
                                If StrComp(sValue, sField, CompareMethod.Text) = 1 Then Result = True
                            Case 1 'Numeric
                                If sValue.NumericGreaterThan(sField) Then Result = True
                        End Select
                        sDescription = $"comparison of {strValueLabel} greater than {sField}"
                    Case IsOperatorType.LessThanOrEqual
                        Select Case CheckType
                            Case 0, 2 'Alphanumeric
                                If sValue <= sField Then Result = True
                            Case 1 'Numeric
                                If sValue.NumericLessThanOrEqual(sField) Then Result = True
                        End Select
                        sDescription = $"comparison of {strValueLabel} less than or equal to {sField}"
                    Case IsOperatorType.GreaterThanOrEqual
                        Select Case CheckType
                            Case 0, 2 'Alphanumeric
                                If sValue >= sField Then Result = True
                            Case 1 'Numeric
                                If sValue.NumericGreaterThanOrEqual(sField) Then Result = True
                        End Select
                        sDescription = $"comparison of {strValueLabel} greater than or equal to {sField}"
                    Case IsOperatorType.IsBlank
                        Select Case CheckType
                            Case 2
                                If TestDate = Nothing Then Result = True
                            Case Else
                                'Checks exist for backward compatibility
                                If sValue.Trim.Length = 0 Then Result = True
                        End Select
                        sDescription = $"check that {strValueLabel} is blank"
                    Case IsOperatorType.IsNotBlank
                        Select Case CheckType
                            Case 2
                                If TestDate <> Nothing Then Result = True
                            Case Else
                                'Checks exist for backward compatibility
                                If sValue.Length > 0 Then Result = True
                        End Select
                        sDescription = $"check that {strValueLabel} is not blank"
                    Case IsOperatorType.IsNumeric
                        ' Only values of 1 to 99 characters are tested, so an empty value or a
                        ' longer one stays False.
                        If sValue.Length > 0 And sValue.Length < 100 Then Result = IsNumeric(sValue)
                        sDescription = $"check that {strValueLabel} is a number"
                    Case IsOperatorType.StartsWith
                        ' The tested value is not trimmed for StartsWith, so leading spaces make
                        ' it fail; EndsWith below trims first.
                        If sValue.StartsWith(sField, StringComparison.OrdinalIgnoreCase) Then Result = True
                        sDescription = $"check that {strValueLabel} starts with {sField}"
                    Case IsOperatorType.EndsWith
                        If sValue.Trim.EndsWith(sField, StringComparison.OrdinalIgnoreCase) Then Result = True
                        sDescription = $"check that {strValueLabel} ends with {sField}"
                    Case IsOperatorType.Contains
                        ' Matching is done by the ContainsWithWildCards helper, with the resolved
                        ' operand as the pattern.
                        If sValue.ContainsWithWildCards(sField) Then Result = True
                        sDescription = $"check that {strValueLabel} contains {sField}"
                    Case IsOperatorType.ContainsRegex
                        'Used by message source condition
                        Try
                            ' The resolved operand is used directly as the pattern; an invalid
                            ' pattern leaves Result False and puts the parse error into the logged
                            ' description.
                            Dim objRegex As New Regex(sField)

                            Result = objRegex.IsMatch(sValue)
                            sDescription = $"check that {strValueLabel} matches regex {sField}"
                        Catch
                            sDescription = $"check that {strValueLabel} matches regex with failed {Err.Description}"
                        End Try
                    Case IsOperatorType.DoesNotContain
                        If Not sValue.ContainsWithWildCards(sField) Then Result = True
                        sDescription = $"check that {strValueLabel} does not contain {sField}"
                    Case IsOperatorType.LengthEqualTo
                        ' The operand is converted with IntFromString, so "5" means length exactly
                        ' 5.
                        If sValue.Length = sField.IntFromString Then Result = True
                        sDescription = $"check that Length of {strValueLabel} equals {sField}"
                    Case IsOperatorType.LengthGreaterThan
                        If sValue.Length > sField.IntFromString Then Result = True
                        sDescription = $"check that Length of {strValueLabel} is greater than {sField}"
                    Case IsOperatorType.LengthLessThan
                        If sValue.Length < sField.IntFromString Then Result = True
                        sDescription = $"check that Length of {strValueLabel} is less than {sField}"
                    Case IsOperatorType.ContainsValidEmailAddress
                        Result = sValue.IsValidEmail
                        sDescription = $"check that {strValueLabel} is a valid email address"
                    Case IsOperatorType.ContainsValidEmailAndMX
                        Result = sValue.IsValidEmail
                        ' The MX lookup runs only after the address passes the syntax check.
                        If Result AndAlso Not LocalSettings.ChilkatFunctions.EmailHasMXRecord(sValue) Then Result = False
                        sDescription = $"check that {strValueLabel} is a valid email address and has MX record"
                    Case IsOperatorType.ContainsInvalidEmailAddress
                        Result = Not sValue.IsValidEmail
                        sDescription = $"check that {strValueLabel} is not a valid email address"
                    Case IsOperatorType.HourGreaterThan
                        If TestDate.Hour > sField.IntFromString Then Result = True
                        sDescription = $"check that Hour of {strValueLabel} is greater than {sField}"
                    Case IsOperatorType.HourLessThan
                        If TestDate.Hour < sField.IntFromString Then Result = True
                        sDescription = $"check that Hour of {strValueLabel} is less than {sField}"
                    Case IsOperatorType.MinuteGreaterThan
                        If TestDate.Minute > sField.IntFromString Then Result = True
                        sDescription = $"check that Minute of {strValueLabel} is greater than {sField}"
                    Case IsOperatorType.MinuteLessThan
                        If TestDate.Minute < sField.IntFromString Then Result = True
                        sDescription = $"check that Minute of {strValueLabel} is less than {sField}"
                    Case IsOperatorType.WeekdayNumberEqualTo
                        ' DayOfWeek runs from Sunday as 0 to Saturday as 6, so an operand of "1"
                        ' matches Mondays.
                        If TestDate.DayOfWeek = sField.IntFromString Then Result = True
                        sDescription = $"check that Day Of Week of {strValueLabel} is equal than {sField}"
                    Case IsOperatorType.DateOnlyEqualTo
                        ' CompareDate is set only when both sides were dates; otherwise the
                        ' date-only operators compare against the default date value.
                        If TestDate.Date = CompareDate.Date Then Result = True
                        sDescription = $"check that Date of {strValueLabel} is equal than {CompareDate.Date}"
                    Case IsOperatorType.DateOnlyLessThan
                        If TestDate.Date < CompareDate.Date Then Result = True
                        sDescription = $"check that Date of {strValueLabel} is less than {CompareDate.Date}"
                    Case IsOperatorType.DateOnlyGreaterThan
                        If TestDate.Date > CompareDate.Date Then Result = True
                        sDescription = $"check that Date of {strValueLabel} is greater than {CompareDate.Date}"
                End Select
                AddDetailedLog($"{IIf(SelectCase, "Select Case ", "").ToString}{IIf(Result, "Passed ", "Failed ").ToString}{sDescription}")
                Return Result
            End If
        Catch
            MessageError("CheckThisCondition")
            ' Evaluation failures pass the condition rather than failing it.
            Return True
        End Try

    End Function
    ''' <summary>
    ''' Checks the resolved IfValue against each list item, passing on the first hit for "any" or
    ''' failing on the first miss for ContainsAllOf. An item in [square brackets] is escaped and
    ''' matched as a whole word ignoring case, so "[inv]" matches "inv 42" but not "invoice"; other
    ''' items use wildcard containment. An item that resolves to "" counts as not found. An empty
    ''' list gives False for "any" and True for "all", and an exception returns True.
    ''' </summary>
    Private Function ContainsList(ByVal ThisLine As clsConditionLine) As Boolean
        Try
            Dim strValueLabel As String = ThisLine.IfValue
            Dim sValue As String = ReplaceFieldNames(ThisLine.IfValue, False)
            Dim blnContainsAll As Boolean
            If ThisLine.IsOperator = IsOperatorType.ContainsAllOf Then blnContainsAll = True
            For Each item In ThisLine.IsValueList
                Dim blnItemFound As Boolean
                Dim blnRegEx As Boolean = False
                blnItemFound = False
                Dim sField As String = item
                If sField.IsEnclosed("[", "]") Then
                    blnRegEx = True
                    sField = sField.RemoveEnclosings("[", "]")
                End If
                sField = ReplaceFieldNames(sField, False)
                If Not String.IsNullOrEmpty(sField) Then
                    If blnRegEx Then
                        Try
                            Dim objRegex As New Regex($"\b{Regex.Escape(sField)}\b", RegexOptions.IgnoreCase)
                            blnItemFound = objRegex.IsMatch(sValue)
                        Catch
                            blnItemFound = False
                        End Try
                    Else
                        If sValue.ContainsWithWildCards(sField) Then blnItemFound = True
                    End If
                End If

                If blnItemFound Then
                    If blnContainsAll Then
                        'Continue because all must be true
                    Else
                        AddDetailedLog($"Passed check that {strValueLabel} contains {sField} in {ThisLine.IsValueList.Count} items")
                        Return True
                    End If
                Else
                    If blnContainsAll Then
                        AddDetailedLog($"Failed check that {strValueLabel} contains all of {ThisLine.IsValueList.Count} items")
                        Return False
                    Else
                        'Continue untll one item is found
                    End If
                End If
            Next
            If Not blnContainsAll Then
                AddDetailedLog($"Failed check that {strValueLabel} contains any of {ThisLine.IsValueList.Count} items")
                Return False
            Else
                AddDetailedLog($"Passed check that {strValueLabel} contains all of {ThisLine.IsValueList.Count} items")
                Return True
            End If
        Catch
            MessageError("ContainsList")
            Return True
        End Try
    End Function
    ''' <summary>
    ''' Returns the saved locations of attachments whose path matches the resolved mask and whose
    ''' file exists, without duplicates, adding inline items when requested. It returns an empty
    ''' list when attachments are not included or the mask resolves to "".
    ''' </summary>
    ReadOnly Property AttachmentsFileSelectionToList(Settings As clsActionFileSelection) As List(Of String)
        'Used by delete/move/copy/export - List of attachment filenames for a condition
        Get
            Try
                If Settings.IncludeAttachments Then
                    Dim FilePaths As New List(Of String)
                    Dim strAttachmentMask As String = ReplaceFieldNames(Settings.AttachmentsMask, False)
                    If strAttachmentMask.Length > 0 Then
                        For Each attachment In Attachments.Items
                            If attachment.Location.FileNameContainsMask(strAttachmentMask) AndAlso CheckFileExists(attachment.Location) Then
                                If Not FilePaths.Contains(attachment.Location) Then FilePaths.Add(attachment.Location)
                            End If
                        Next
                        If Settings.AttachmentsIncludeInline Then
                            For Each attachment In RelatedItems.Items
                                If attachment.Location.FileNameContainsMask(strAttachmentMask) AndAlso CheckFileExists(attachment.Location) Then
                                    If Not FilePaths.Contains(attachment.Location) Then FilePaths.Add(attachment.Location)
                                End If
                            Next
                        End If
                    End If
                    Return FilePaths
                Else
                    Return New List(Of String)
                End If
            Catch
                Return New List(Of String)
            End Try
        End Get
    End Property

    ''' <summary>
    ''' When attachments are selected by mask, the attachment placeholders are removed from the path
    ''' list, so attachment files enter only through the mask-filtered list above, not as every
    ''' attachment.
    ''' </summary>
    ReadOnly Property ReplaceFileSelectionPathsToList(Settings As clsActionFileSelection) As List(Of String)
        'Used by delete/move/copy/export - File path list for a condition
        Get
            Try
                If Not Settings Is Nothing AndAlso Not Settings.Files Is Nothing AndAlso Settings.Files.Count > 0 Then
                    'Contains paths, select add strings
                    Dim strTempFiles As String = Settings.FilesCommaSeparated
                    If Settings.IncludeAttachments And Settings.AttachmentsMask.Length > 0 Then
                        strTempFiles = strTempFiles.ReplaceCaseInsensitive("%msg_attachments%", "")
                        strTempFiles = strTempFiles.ReplaceCaseInsensitive("%msg_attachmentssavedto%", "")
                        strTempFiles = strTempFiles.ReplaceCaseInsensitive("%msg_attachmentsinline%", "")
                        strTempFiles = strTempFiles.ReplaceCaseInsensitive("%msg_attachmentsinlinesavedto%", "")
                    End If
                    Return ReplaceFilePathsToList(strTempFiles)
                Else
                    Return New List(Of String)
                End If
            Catch
                Return New List(Of String)
            End Try
        End Get
    End Property
    ''' <summary>
    ''' Expands a comma-separated path list. Attachment selectors are first swapped for their
    ''' saved-to forms, then each item is resolved; a resolved value is split on ";", line feeds,
    ''' "|" and commas, so "a.pdf;b.pdf" gives two entries. Items without placeholders are kept as
    ''' written, items that resolve to blank are dropped, and duplicates are removed with a
    ''' case-sensitive match.
    ''' </summary>
    ReadOnly Property ReplaceFilePathsToList(data As String) As List(Of String)
        'Used by delete/move/copy/export - File path list for a condition
        Get
            Try
                If String.IsNullOrEmpty(data) Then Return New List(Of String)
                Dim items As List(Of String) = data.SplitCSVToList()
                Dim strTemp As String
                Dim SplitItems As New List(Of String)
                Dim NewList As New List(Of String)
                For Each strItem In items
                    strItem = strItem.Trim
                    If strItem.Length > 0 Then
                        'Change selectors to attachments
                        If strItem.ToLower = "%msg_attachments%" Then strItem = "%msg_attachmentssavedto%"
                        If strItem.ToLower = "%msg_attachmentsinline%" Then strItem = "%msg_attachmentsinlinesavedto%"

                        strTemp = ReplaceFieldNames(strItem, False) 'Takes care of @ replace is HTML
                        If strTemp <> strItem Then
                            'replace can return multiple item selectors, split and add
                            If strTemp.Trim.Length > 0 Then
                                strTemp = strTemp.Replace(";", "|")
                                strTemp = strTemp.Replace(vbLf, "|")
                                strTemp = strTemp.Replace(vbCr, "")
                                strTemp = strTemp.TrimBlanks
                                SplitItems = strTemp.SplitToList("|", True)
                                For Each strValue In SplitItems
                                    If strValue.Trim.Length > 0 Then
                                        Dim ItemsInSelector = strValue.SplitCSVToList()
                                        For Each anitem In ItemsInSelector
                                            anitem = anitem.Trim
                                            If anitem.Length > 0 Then
                                                If Not NewList.Contains(anitem) Then NewList.Add(anitem)
                                            End If
                                        Next
                                    End If
                                Next
                            End If
                        Else
                            'Add without any change
                            If Not NewList.Contains(strItem) Then NewList.Add(strItem)
                        End If
                    End If
                Next
                Return NewList
            Catch
                Return New List(Of String)
            End Try
        End Get
    End Property
    ''' <summary>
    ''' Parses a table with the given format and resolves placeholders cell by cell, copying
    ''' field-selector columns unchanged unless AllCols is set. If anything throws, the original
    ''' text is returned.
    ''' </summary>
    ReadOnly Property ReplaceFieldNamesInGrid(FormatString As String, Data As String, Optional AllCols As Boolean = False) As String
        'This takes a table in a string and replaces any fields in the columns other than field selectors
        Get
            Try
                Dim OriginalGrid As New clsTableData("", "")
                Dim NewGrid As New clsTableData("", "")
                OriginalGrid.FormatString = FormatString
                NewGrid.FormatString = FormatString
                OriginalGrid.TableString = Data
                Dim r, c, cols As Integer
                cols = OriginalGrid.ColumnDefinitions.Count
                For r = 0 To OriginalGrid.RowCount - 1
                    For c = 0 To cols - 1
                        If Not OriginalGrid.ColumnDefinitions(c).FieldSelector Or AllCols Then
                            NewGrid.RowColString(r, c) = ReplaceFieldNames(OriginalGrid.RowColString(r, c), False)
                        Else
                            NewGrid.RowColString(r, c) = OriginalGrid.RowColString(r, c)
                        End If
                    Next
                Next
                Return NewGrid.TableString
            Catch
                Return Data
            End Try
        End Get
    End Property
    ''' <summary>
    ''' Resolves placeholders in text, choosing the encoding from the text itself: JSON text gets
    ''' JSON-safe values, HTML text gets HTML-encoded values, and anything else is plain. JSON is
    ''' checked before HTML, so JSON that looks like HTML is still treated as JSON. Null or empty
    ''' input returns "", and text without placeholders is returned unchanged.
    ''' </summary>
    ReadOnly Property ReplaceFieldNames(ByVal data As String, Optional FromInlineFunction As Boolean = False) As String
        Get
            Try
                If String.IsNullOrEmpty(data) Then Return ""
                'Optimization
                If Not data.ContainsVariable Then Return data

                If data.IsJson Then Return Me.objFieldReplace(data, FromInlineFunction, False, False, True)
                If data.IsHtml Then Return Me.objFieldReplace(data, FromInlineFunction, True)
                Return Me.objFieldReplace(data, FromInlineFunction)
            Catch
                Return data
            End Try
        End Get
    End Property
    ''' <summary>
    ''' Builds a connection string with placeholders resolved and the provider always placed in
    ''' front. For provider P and "Server=%srv%" resolving to db1, the result is
    ''' "provider=P;Server=db1". If the resolved text already starts with provider=, the first
    ''' "provider=P;" is removed, ignoring case, so the provider is not repeated; OleDB strings get
    ''' an extra provider rewrite. A null connection or an exception returns "".
    ''' </summary>
    ReadOnly Property ReplaceFieldNamesConnectionstring(Connection As clsActionDatabaseConnection, Optional FromInlineFunction As Boolean = False) As String
        Get
            Try

                If Connection Is Nothing Then Return ""
                Dim strConnect As String = Connection.ConnectionStringWithoutProvider

                'Check for fieldnames if database SQL contains any field values
                If strConnect.ContainsVariable Then
                    strConnect = Me.objFieldReplace(strConnect, FromInlineFunction)
                    'just in case user includes provider in the connectionstring
                    If strConnect.ToLower.Trim.StartsWith("provider=") Then
                        strConnect = Replace(strConnect, $"provider={Connection.Provider};", "", 1, 1, CompareMethod.Text).Trim
                    Else
                        strConnect = strConnect.Trim
                    End If
                End If
                'OLEDB has some issues with inline parameters and embedded carriage returns
                If Connection.DBType = DatabaseType.OleDB Then
                    strConnect = strConnect.ConnectionStringOLEDBProviderReplaced
                End If
                strConnect = $"provider={Connection.Provider};{strConnect}"
                Return strConnect
            Catch
                Return ""
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Resolves both names, uses RenameTo when it is non-empty, keeps only the file-name part,
    ''' replaces the filename placeholder with the original base name and cleans invalid characters.
    ''' The original extension is appended when missing, compared ignoring case: original report.pdf
    ''' renamed to "archive" gives archive.pdf, while "archive.PDF" is kept as it is. A name that
    ''' cleans to empty falls back to the original name.
    ''' </summary>
    ReadOnly Property ReplaceFieldNamesFileName(ByVal OriginalFileName As String, Optional RenameTo As String = "") As String
        Get
            Try
                OriginalFileName = ReplaceFieldNames(OriginalFileName)
                RenameTo = ReplaceFieldNames(RenameTo)
                'Rename File - If supplied other than original Name
                Dim strNewFile As String
                If RenameTo.Length > 0 Then
                    strNewFile = RenameTo
                Else
                    strNewFile = OriginalFileName
                End If

                'Process filename and remove path and extension
                OriginalFileName = OriginalFileName.NameFromPath
                strNewFile = strNewFile.NameFromPath
                Dim ext As String = OriginalFileName.FileNameExtension
                OriginalFileName = OriginalFileName.FileNameWithoutExtension
                Dim FileNameField As String = $"{ReplaceEncloseStart}filename{ReplaceEncloseEnd}"
                'support %filename% or @filename@ in formats to allow to be kept
                If strNewFile.ContainsCaseInsensitive(FileNameField) Then strNewFile = Replace(strNewFile, FileNameField, OriginalFileName, 1, -1, CompareMethod.Text)
                'If format incluses %filename% or @filename@, then we just replace with original filename (which may have changed with receipt
                strNewFile = strNewFile.PrepareFileName("_", False)
                If strNewFile.Length = 0 Then
                    strNewFile = If(ext.Length > 0, $"{OriginalFileName}.{ext}", OriginalFileName)
                ElseIf Not strNewFile.ToLower.EndsWith($".{ext.ToLower}") Then
                    strNewFile &= $".{ext}"
                End If
                Return strNewFile
            Catch
                Return OriginalFileName
            End Try
        End Get
    End Property
    ''' <summary>
    ''' Always HTML-encodes substituted values, whatever the text looks like.
    ''' </summary>
    ReadOnly Property ReplaceFieldNamesHtmlEncode(data As String, Optional FromInlineFunction As Boolean = False) As String
        Get
            Try
                Return Me.objFieldReplace(data, FromInlineFunction, True)
            Catch
                Return data
            End Try
        End Get
    End Property
    ''' <summary>
    ''' Always RTF-encodes substituted values.
    ''' </summary>
    ReadOnly Property ReplaceFieldNamesRtfEncode(data As String, Optional FromInlineFunction As Boolean = False) As String
        Get
            Try
                Return Me.objFieldReplace(data, FromInlineFunction, False, True)
            Catch
                Return data
            End Try
        End Get
    End Property
    ''' <summary>
    ''' Maps a built-in field name (trimmed, case-insensitive) to its value, encoded as requested;
    ''' unknown names return "". Dates use JSON format for JSON encoding and SQL format otherwise.
    ''' Values that are already JSON downgrade JSON encoding to none so they are not escaped twice,
    ''' while counts, size, the local view URL and signature JSON are returned without encoding.
    ''' </summary>
    ReadOnly Property BuiltInFieldValue(Name As String, Optional EncodeType As Integer = EncodeTextType.NoEncode) As String
        Get
            'Return built in field value
            Select Case Name.Trim.ToLower
                Case "msg_body" : Return BodyPlainText.EncodeTo(EncodeType)
                Case "msg_subject" : Return Subject.EncodeTo(EncodeType)
                Case "msg_html" : Return BodyHTML.EncodeTo(EncodeType)
                Case "msg_text" : Return MessageText.EncodeTo(EncodeType)
                Case "msg_to" : Return ToAddress.EmailAddresses.EncodeTo(EncodeType)
                Case "msg_towithnames" : Return ToAddress.Data.EncodeTo(EncodeType)
                Case "msg_from" : Return From.Data.EncodeTo(EncodeType)
                Case "msg_fromemail" : Return From.FirstAddress.EncodeTo(EncodeType)
                Case "msg_fromname" : Return From.FirstName.EncodeTo(EncodeType)
                Case "msg_fromip" : Return FromIP.EncodeTo(EncodeType)
                Case "msg_cc" : Return CC.EmailAddresses.EncodeTo(EncodeType)
                Case "msg_ccwithnames" : Return CC.Data.EncodeTo(EncodeType)
                Case "msg_date", "msg_dated" : If EncodeType = EncodeTextType.isJSON Then Return Dated.DateAndTimeStringJsonFormat Else Return Dated.DateAndTimeStringSQLFormat.EncodeTo(EncodeType)
                Case "msg_datesent", "msg_origdate" : If EncodeType = EncodeTextType.isJSON Then Return OrigDate.DateAndTimeStringJsonFormat Else Return OrigDate.DateAndTimeStringSQLFormat.EncodeTo(EncodeType)
                Case "msg_bcc" : Return BCC.EmailAddresses.EncodeTo(EncodeType)
                Case "msg_bccwithnames" : Return BCC.Data.EncodeTo(EncodeType)
                Case "msg_digest" : Return Digest.EncodeTo(EncodeType)
                Case "msg_messageid", "msg_id", "msg_uid" : Return _id.EncodeTo(EncodeType)
                Case "msg_messagestoreid" : Return MessageStoreId.EncodeTo(EncodeType)
                Case "msg_conversationid" : Return ConversationId.EncodeTo(EncodeType)
                Case "msg_replyto" : Return ReplyTo.EmailAddresses.EncodeTo(EncodeType)
                Case "msg_inreplyto" : Return InReplyTo.EmailAddresses.EncodeTo(EncodeType)
                Case "msg_importance" : Return Importance.EncodeTo(EncodeType)
                Case "msg_sensitivity" : Return Sensitivity.EncodeTo(EncodeType)
                Case "msg_lastreplybody" : Return BodyPlainTextLastReply.EncodeTo(EncodeType)
                Case "msg_references" : Return References.EncodeTo(EncodeType)
                Case "msg_returnpath" : Return ReturnPath.EncodeTo(EncodeType)
                Case "msg_headers" : Return MessageHeaders.HeadersString.EncodeTo(EncodeType)
                Case "msg_charset" : Return CharSet.EncodeTo(EncodeType)
                Case "msg_mimetext", "msg_mime" : Return Mime.EncodeTo(EncodeType)
                ' The JSON snapshot is built on first request and then reused, so later changes to
                ' the message do not appear in it.
                Case "msg_json"
                    If Me.objMsgJson Is Nothing Then
                        Me.objMsgJson = New clsMessageForMsgJson
                        objMsgJson.SetFromMessage(Me)
                    End If
                    If EncodeType = EncodeTextType.isJSON Then EncodeType = EncodeTextType.NoEncode
                    Return objMsgJson.ToString.EncodeTo(EncodeType)
                Case "msg_attachments" : Return Attachments.FileListCR.EncodeTo(EncodeType)
                Case "msg_attachmentsinline" : Return RelatedItems.FileListCR.EncodeTo(EncodeType)
                Case "msg_attachmentssavedto" : Return Attachments.SavedToCR.EncodeTo(EncodeType)
                Case "msg_attachmentsinlinesavedto" : Return RelatedItems.SavedToCR.EncodeTo(EncodeType)
                Case "msg_attachmentcount" : Return Attachments.Count.ToString
                Case "msg_attachmentinlinecount" : Return RelatedItems.Count.ToString
                ' Attachment and inline lists, each with sizes, joined by a comma only when both
                ' are non-empty.
                Case "msg_attachmentlistwithsizes"
                    'All attachments and inline items
                    Dim AllFiles As String = Attachments.FileListWithSize.EncodeTo(EncodeType)
                    If RelatedItems.Count > 0 Then
                        If AllFiles.Length > 0 Then AllFiles &= ","
                        AllFiles &= RelatedItems.FileListWithSize.EncodeTo(EncodeType)
                    End If
                    Return AllFiles
                Case "msg_size" : Return Size.ToString
                Case "msg_wordcount" : Return WordCount.ToString
                Case "msg_wordindex" : Return WordIndex.EncodeTo(EncodeType)
                Case "msg_wordindexsorted" : Return WordIndexSorted.EncodeTo(EncodeType)
                Case "msg_wordindexwithcount" : Return WordIndexWithCount.EncodeTo(EncodeType)
                Case "msg_wordindexwithcountsorted" : Return WordIndexWithCountSorted.EncodeTo(EncodeType)
                Case "msg_validationurl" : Return ValidateURL.EncodeTo(EncodeType)
                Case "msg_webcallbackurl" : Return CallbackURL.EncodeTo(EncodeType)
                Case "msg_resultsurl" : Return ResultsURL.EncodeTo(EncodeType)
                Case "msg_viewurl" : Return ViewURL.EncodeTo(EncodeType)
                Case "msg_viewurllocal" : Return LocalSettings.MessageStoreViewMessageLocalUrl(_id)
                Case "msg_extractedfieldsjson"
                    If EncodeType = EncodeTextType.isJSON Then EncodeType = EncodeTextType.NoEncode
                    Return ExtractedFields.Json.EncodeTo(EncodeType)
                Case "msg_bouncetype" : Return BounceType.EncodeTo(EncodeType)
                Case "msg_bounceaddress" : Return BounceAddress.EncodeTo(EncodeType)
                Case "msg_signaturejson" : Return SignatureJson
                Case Else
                    Return ""
            End Select

        End Get
    End Property
    ''' <summary>
    ''' Strips the placeholder delimiters from the name, so an enclosed name such as %total% targets
    ''' total. An extracted field with that name takes precedence; otherwise the variable is set,
    ''' with global variables winning there. Null values become "", and values of 500 characters or
    ''' more are logged as their length only.
    ''' </summary>
    Public Sub AssignTo(ByVal FieldOrVariable As String, Value As String)
        'Assigns a value to a variable
        Try
            If String.IsNullOrEmpty(FieldOrVariable) Then Exit Sub
            FieldOrVariable = FieldOrVariable.Trim
            FieldOrVariable = FieldOrVariable.RemoveEnclosings(TGlobals.ReplaceEncloseStart, TGlobals.ReplaceEncloseEnd)
            If Value Is Nothing Then Value = ""
            Dim lookupfield As clsMessageExtractedField = ExtractedFields(FieldOrVariable)
            If Not lookupfield Is Nothing Then
                lookupfield.Value = Value
                AddLog($"Field {FieldOrVariable} Set To {IIf(Value.Length < 500, Value, $"{Value.Length} Bytes")}")
            Else
                VariableValue(FieldOrVariable) = Value
                AddLog($"Variable {FieldOrVariable} Set To {IIf(Value.Length < 500, Value, $"{Value.Length} Bytes")}")
            End If
        Catch
            MessageError("AssignTo")
        End Try
    End Sub
    ''' <summary>
    ''' A solution-level global with that name counts first; otherwise the message's own variables
    ''' decide.
    ''' </summary>
    Public ReadOnly Property HasVariable(ByVal Name As String) As Boolean
        Get
            Try
                If Not Solution Is Nothing AndAlso Solution.HasGlobalVariableName(Name) Then Return True Else Return Variables(Name)
            Catch
                Return False
            End Try
        End Get
    End Property
    ''' <summary>
    ''' Reads and writes go to the solution's global variable when one exists with that name,
    ''' otherwise to this message's variables, so a global always shadows a message variable with
    ''' the same name.
    ''' </summary>
    Public Property VariableValue(ByVal Name As String) As String
        Get
            Try
                If Not Solution Is Nothing Then
                    If Solution.HasGlobalVariableName(Name) Then
                        'Global variables take precedence
                        Return Solution.Variables.Value(Name)
                    Else
                        Return Variables.Value(Name)
                    End If
                Else
                    Return Variables.Value(Name)
                End If
            Catch
                MessageError("VariableValue.Get")
                Return ""
            End Try
        End Get
        Set(ByVal value As String)
            Try
                If Not Solution Is Nothing Then
                    If Solution.HasGlobalVariableName(Name) Then
                        Solution.Variables.Value(Name) = value
                        Exit Property
                    Else
                        Variables.Value(Name) = value
                        Exit Property
                    End If
                Else
                    Variables.Value(Name) = value
                    Exit Property
                End If
            Catch
                MessageError("VariableValue.Set")
            End Try
        End Set
    End Property
    Public Function FindSelectCaseMatch(ByVal SelectCaseAction As clsAction) As Integer
        'Loop through Case statements until one comes true
        Try
            Dim SelectCaseAI As clsActionLogical = TryCast(SelectCaseAction.ActionObject, clsActionLogical)
            Dim NextLine As Integer = Automation.ActionList.ActionLineNumberFromID(SelectCaseAction._id)
            Dim Action As clsAction
            Dim CaseAI As clsActionLogical
            Dim blnFoundCase As Boolean
            Dim blnHasMore As Boolean = True

            Dim CheckLine As clsConditionLine
            Do
                NextLine += 1
                Action = Automation.ActionList.ActionForLineNumber(NextLine)
                Select Case Action.ClassName.ToLower
                    Case "case"
                        CaseAI = TryCast(Action.ActionObject, clsActionLogical)
                        If Action.SelectBlockID = SelectCaseAction._id Then
                            If CaseAI.CaseOperator.ToLower = "else" Then
                                blnFoundCase = True
                            Else
                                CheckLine = New clsConditionLine
                                CheckLine.IfValue = SelectCaseAI.SelectCaseVar
                                CheckLine.IsOperator = CaseAI.CaseOperatorType
                                CheckLine.IsValue = CaseAI.CaseValue
                                blnFoundCase = CheckThisCondition(CheckLine, True)
                            End If
                        End If
                    Case "endselect"
                        If Action.SelectBlockID = SelectCaseAction._id Then blnHasMore = False
                End Select
            Loop Until blnFoundCase Or Not blnHasMore Or NextLine > Automation.ActionList.Count
            Return NextLine
        Catch
            MessageError("FindSelectCaseMatch")
            Return 0
        End Try
    End Function
    ''' <summary>
    ''' Subject, a space, then the plain body; every "FW:" in the subject is removed, matching case
    ''' exactly, so "FW: Invoice" contributes " Invoice ". If this throws, only the body is
    ''' returned.
    ''' </summary>
    Private Function SubjectAndBody() As String
        Try

            Dim strInput As String = ""
            If Subject.Length > 0 Then
                strInput = Subject & " "
                'remove forward marker in subject
                If strInput.Contains("FW:") Then strInput = strInput.Replace("FW:", "")
            End If
            Return strInput & Me.BodyPlainText

        Catch
            Return BodyPlainText
        End Try
    End Function
    ''' <summary>
    ''' Looks up the pending validation action by id in the automation's list; an empty id or a
    ''' failed lookup returns Nothing.
    ''' </summary>
    <JsonIgnore> Public ReadOnly Property ValidateAction() As clsAction
        Get
            Try
                If ValidateActionId.Length > 0 Then
                    Return Automation.ActionList(ValidateActionId)
                Else
                    Return Nothing
                End If
            Catch
                Return Nothing
            End Try
        End Get
    End Property
    ''' <summary>
    ''' Gets a header field value from the email
    ''' </summary>
    ''' <param name="EML">The email</param>
    ''' <param name="Header">Header field to search for</param>
    ''' <returns>Returns the field value or empty if not found</returns>
    Private Function GetHeader(ByVal EML As Chilkat.Email, ByVal Header As String) As String
        ' Missing headers come back from Chilkat as null, so they are normalised to "" here, and
        ' exceptions also yield "".
        Try
            Dim response As String = EML.GetHeaderField(Header)
            If String.IsNullOrEmpty(response) Then
                Return ""
            Else
                Return response
            End If
        Catch
            Return ""
        End Try
    End Function
    ''' <summary>
    ''' Wording depends on what is attached: source and automation names, the automation name only,
    ''' or a generic text when there is no automation.
    ''' </summary>
    <JsonIgnore> ReadOnly Property PauseOnErrorMessageText() As String
        Get
            If Not Automation Is Nothing Then
                If Not MessageSource Is Nothing Then
                    Return $"Message Source {MessageSource.Name} has been paused because Automation {Automation.Name} generated errors. Please review and resume the Message Source."
                Else
                    Return $"Automation {Automation.Name} generated errors."
                End If
            Else
                Return "Message generated errors."
            End If
        End Get
    End Property
    ''' <summary>
    ''' Returns a new list with attachments first, then inline items; the items themselves are the
    ''' same objects, so edits to them affect the message.
    ''' </summary>
    <JsonIgnore> ReadOnly Property AllAttachments() As List(Of clsMessageAttachment)
        Get
            Try
                Dim listAll As New List(Of clsMessageAttachment)
                If Not Attachments Is Nothing Then
                    For Each attachment In Attachments.Items
                        listAll.Add(attachment)
                    Next
                End If
                If Not RelatedItems Is Nothing Then
                    For Each attachment In RelatedItems.Items
                        listAll.Add(attachment)
                    Next
                End If
                Return listAll
            Catch
                Return New List(Of clsMessageAttachment)
            End Try
        End Get
    End Property
    ''' <summary>
    ''' Reads the VB Err object, so it only reports meaningful values when called from inside a
    ''' Catch block. It records the error, reports it to the system log, and adds an error line
    ''' unless DontReLog is set, which AddLog uses so its own failures do not recurse.
    ''' </summary>
    Private Sub MessageError(ByVal FromProc As String, Optional ByVal DontReLog As Boolean = False)
        LastError = Err.Description
        LastErrorNumber = Err.Number
        SystemError($"clsMessage.{FromProc}", LastError)
        If Not DontReLog Then AddLog($"{LastError} From {FromProc}", True)
    End Sub
    ''' <summary>
    ''' Serializes with the shared JSON settings; members marked JsonIgnore are left out.
    ''' </summary>
    Public Overrides Function ToString() As String
        Return JsonConvert.SerializeObject(Me, JsonSettings)
    End Function
    ''' <summary>
    ''' Deletes each saved attachment and inline file and records on each item whether deletion
    ''' succeeded, then removes the extra temp files; the attachment lists themselves are left
    ''' intact.
    ''' </summary>
    Public Sub DeleteTemporaryFiles()
        Try
            'Delete Temp files
            For Each attachment In Attachments.Items
                If attachment.Location.Length > 0 Then attachment.TempFileDeleted = KillFile(attachment.Location)
            Next
            For Each attachment In RelatedItems.Items
                If attachment.Location.Length > 0 Then attachment.TempFileDeleted = KillFile(attachment.Location)
            Next
            DeleteTempFilesList()

        Catch
            MessageError("DeleteTemporaryFiles")
        End Try
    End Sub
    ''' <summary>
    ''' Deletes every recorded extra temp file and clears the list, so a second call deletes
    ''' nothing; exceptions are swallowed.
    ''' </summary>
    Private Sub DeleteTempFilesList()
        Try
            If Not listTempFiles Is Nothing AndAlso listTempFiles.Count > 0 Then
                For Each FileName In listTempFiles
                    If FileName.Length > 0 Then KillFile(FileName)
                Next
                listTempFiles.Clear()
            End If
        Catch
        End Try
    End Sub
    ''' <summary>
    ''' Clears the attachment collections and deletes the extra temp files; saved attachment files
    ''' are removed only by DeleteTemporaryFiles, which must run before this while the locations are
    ''' still known.
    ''' </summary>
    Private Sub CleanUp()
        'Free Memory
        If Not Attachments Is Nothing Then Attachments.Clear()
        If Not RelatedItems Is Nothing Then RelatedItems.Clear()
        'attachments are deleted with message deletetemporaryfile call
        If Not listTempFiles Is Nothing Then DeleteTempFilesList()
    End Sub
End Class
