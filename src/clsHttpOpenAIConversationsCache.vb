' Keeps per-conversation histories in memory, keyed by a conversation Id, where each history is a
' list of exchanges and context snippets appended oldest first. Callers add exchanges with Add and
' context with AddContext, and both trim the list against a line cap and a token budget by
' dropping the oldest entries not marked required. Readers such as GetText and the search
' properties either lock the list or copy it under the lock before reading, and every list doubles
' as its own lock object. Purge drops entries older than KeepForMinutes and then removes
' conversations left empty.
Imports System.Collections.Concurrent
Imports Newtonsoft.Json

''' <summary>
''' One stored entry: either a user message with its reply, or a context snippet whose text is kept
''' in response and identified by contextId.
''' </summary>
Public Class clsHttpOpenAIConversationMessage
    Public Property contextId As String
    Public Property message As String
    Public Property response As String
    ''' <summary>
    ''' Creation time in UTC; RemoveOld and the five-minute checks in the search properties measure
    ''' age from this value.
    ''' </summary>
    Public Property dated As Date = Now.ToUniversalTime
    Public Property isContext As Boolean
    ''' <summary>
    ''' Summed by QueueTotalTokens to enforce the token budget.
    ''' </summary>
    Public Property tokens As Integer
    ''' <summary>
    ''' Entries with this set are never removed by RemoveFirstNotRequired, so pruning skips them,
    ''' and GetText leaves them out of its context section.
    ''' </summary>
    Public Property isrequired As Boolean

    ''' <summary>
    ''' Excluded from JSON serialization because it is derived from message.
    ''' </summary>
    <JsonIgnore()>
    Public ReadOnly Property messageWithoutQuestionAnswerBlock As String
        Get
            Try
                If Not String.IsNullOrEmpty(Me.message) Then
                    Dim strReturn As String = ""
                    ' The doubled quotes inside the literal make this three double-quote
                    ' characters.
                    Dim de As String = """"""""
                    ' First the "Question: " prefix followed by the three quotes is dropped, then
                    ' any leftover triple quotes, then the result is trimmed and passed to
                    ' TrimEndIfEqualTo with "Answer:"; for example Question: """Why?""" becomes
                    ' "Why?" after the two replacements.
                    strReturn = Me.message.Replace($"Question: {de}", "").Replace(de, "").Trim().TrimEndIfEqualTo("Answer:").Trim()
                    Return strReturn
                Else
                    Return ""
                End If
            Catch ex As Exception
                ' On any failure the raw message is returned instead of an empty string.
                Return Me.message
            End Try
        End Get
    End Property

End Class

Public Class clsHttpOpenAIConversationsCache

    ''' <summary>
    ''' Conversation Id to its entry list, ordered oldest first; each list is also the lock that
    ''' guards it.
    ''' </summary>
    Private ReadOnly Cache As New ConcurrentDictionary(Of String, List(Of clsHttpOpenAIConversationMessage))

    ''' <summary>
    ''' Default age limit of 2880 minutes (48 hours), used only by RemoveOld during Purge.
    ''' </summary>
    Private intKeepForMinutes As Integer = 48 * 60

    Public Property KeepForMinutes As Integer
        Get
            Return intKeepForMinutes
        End Get
        Set(value As Integer)
            intKeepForMinutes = value
        End Set
    End Property

    ''' <summary>
    ''' Token pruning starts once the total reaches this fraction of MaxTokens and trims down to it.
    ''' </summary>
    Private PrunePercentage As Double = 0.7
    ''' <summary>
    ''' Returns the number of context messages removed. If RemoveAll is set, returns the number of messages cleared from the conversation
    ''' </summary>
    Public Function ClearContext(Id As String, Optional ByVal RemoveAll As Boolean = False) As Integer
        Try
            Dim intReturn As Integer
            Dim Conversation As List(Of clsHttpOpenAIConversationMessage) = Nothing

            ' An unknown Id returns 0 without creating an entry.
            If Cache.ContainsKey(Id) Then
                If Cache.TryGetValue(Id, Conversation) Then
                    SyncLock Conversation
                        ' Rebuilds the list in place, keeping only non-context entries in their
                        ' original order; every context entry is counted and removed, required
                        ' ones included, because isrequired is not checked here.
                        If RemoveAll = False Then
                            Dim NewQueue As New List(Of clsHttpOpenAIConversationMessage)
                            For Each Message In Conversation
                                Dim isContext As Boolean = Message.isContext
                                If Not isContext Then
                                    NewQueue.Add(Message)
                                Else
                                    intReturn += 1
                                End If
                            Next
                            Conversation.Clear()
                            For Each Message In NewQueue
                                Conversation.Add(Message)
                            Next
                        Else
                            ' Full clear: the count covers all entries, and the emptied list stays
                            ' in Cache until Purge removes empty conversations.
                            intReturn = Conversation.Count
                            Conversation.Clear()
                        End If
                    End SyncLock
                    Return intReturn
                End If
            End If

            Return 0
        Catch ex As Exception
            TGlobals.SystemError("clsHttpOpenAIConversationsCache.ClearContext", "")
            Return 0
        End Try
    End Function
    Public Function AddContext(Id As String, ContextId As String, Message As String, Tokens As Integer, MaxLines As Integer, MaxTokens As Integer, IsRequired As Boolean) As Boolean
        Try
            If Not String.IsNullOrEmpty(Id) Then
                ' Both the text and an identifier are needed, since the identifier is the key used
                ' below to skip duplicates.
                If String.IsNullOrEmpty(Message) Or String.IsNullOrEmpty(ContextId) Then Return False

                Dim Conversation As List(Of clsHttpOpenAIConversationMessage) = Nothing
                ' Creates the list on first use; GetOrAdd returns whichever list won if another
                ' thread added the Id in between, so both threads lock the same object.
                If Cache.ContainsKey(Id) = False Then
                    Conversation = New List(Of clsHttpOpenAIConversationMessage)
                    Conversation = Cache.GetOrAdd(Id, Conversation)
                Else
                    If Cache.TryGetValue(Id, Conversation) = False Then
                        Return False
                    End If
                End If

                SyncLock Conversation
                    ' Pruning before the duplicate check frees room first, and a context entry
                    ' removed here can be added again by this same call.
                    Prune(Conversation, MaxLines, MaxTokens)
                    Dim bolExists As Boolean
                    ' Context identifiers compare trimmed and case-insensitively, so "Pricing "
                    ' and "pricing" match; a match skips straight to the final Return False.
                    For Each thisContextMessage In Conversation
                        If thisContextMessage.isContext Then
                            If thisContextMessage.contextId.ToLower.Trim = ContextId.ToLower.Trim Then
                                bolExists = True
                                Exit For
                            End If
                        End If
                    Next
                    If bolExists = False Then
                        ' Normalizes the text by collapsing blank lines, trimming, stripping
                        ' trailing dash runs and leading hash runs through the string extensions,
                        ' then trimming again.
                        Message = Message.RemoveRepeatedBlankLines()
                        Message = Message.Trim
                        Message = Message.TrimEndIfEqualToRepeat("-")
                        Message = Message.TrimStartIfEqualToRepeat("#")
                        Message = Message.Trim

                        ' The identifier is prepended as a title line only when the text is not
                        ' just the identifier (case-insensitive), does not already start with it
                        ' (case-sensitive) and AddTitleToContext accepts it; leading hashes are
                        ' stripped from the title.
                        If Not Message.ToLower = ContextId.ToLower Then
                            If Not Message.StartsWith(ContextId) Then
                                If AddTitleToContext(ContextId) Then
                                    Message = $"{ContextId.TrimStartIfEqualToRepeat("#")}{vbCrLf}{Message}"
                                End If
                            End If
                        End If
                        ' Text emptied by normalization is not stored, yet the call still returns
                        ' True.
                        If Message.Length > 0 Then
                            ' Context text goes into response, not message, which is why GetText
                            ' reads response for context entries.
                            Dim ctx As New clsHttpOpenAIConversationMessage With {.contextId = ContextId, .isContext = True, .isrequired = IsRequired, .response = Message, .tokens = Tokens}
                            Conversation.Add(ctx)
                        End If
                        ' The second prune keeps the list within MaxLines and the token budget;
                        ' the new entry itself is removed here if it is not required and every
                        ' older entry is required.
                        Prune(Conversation, MaxLines, MaxTokens)

                        Return True
                    End If
                End SyncLock
            End If

            Return False
        Catch ex As Exception
            TGlobals.SystemError("clsHttpOpenAIConversationsCache.AddContext", "")
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Rejects identifiers that look like bracketed tags or file paths: "[notes]" and
    ''' "C:\docs\a.txt" return False, while "Pricing" returns True.
    ''' </summary>
    Private Function AddTitleToContext(Title As String) As Boolean
        Try
            If Title.StartsWith("[") Then Return False
            If Title.Contains(":\") AndAlso Title.Contains(".") Then Return False
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    Public Sub Add(Id As String, Message As String, Response As String, MessageTokens As Integer, ResponseTokens As Integer, MaxLines As Integer, MaxTokens As Integer)
        Try
            If Not String.IsNullOrEmpty(Id) Then
                ' The entry's token cost is the sum of both sides; a null Message or Response
                ' throws on Trim and ends in the error handler with nothing stored.
                Dim ThisMessage As New clsHttpOpenAIConversationMessage With {.message = Message.Trim, .response = Response.Trim, .tokens = (MessageTokens + ResponseTokens)}
                Dim Conversation As List(Of clsHttpOpenAIConversationMessage) = Nothing
                If Cache.TryGetValue(Id, Conversation) Then
                    SyncLock Conversation
                        ' Pruning runs before the append, so right after this call the list can
                        ' hold MaxLines + 1 entries until the next prune.
                        Prune(Conversation, MaxLines, MaxTokens)
                        Conversation.Add(ThisMessage)
                    End SyncLock
                Else
                    Conversation = New List(Of clsHttpOpenAIConversationMessage)
                    Conversation.Add(ThisMessage)
                    ' If another thread registered the Id first, TryAdd fails and the new entry
                    ' goes into that thread's list under its lock instead.
                    If Not Cache.TryAdd(Id, Conversation) AndAlso Cache.TryGetValue(Id, Conversation) Then
                        SyncLock Conversation
                            Prune(Conversation, MaxLines, MaxTokens)
                            Conversation.Add(ThisMessage)
                        End SyncLock
                    End If
                End If
            End If
        Catch ex As Exception
            TGlobals.SystemError("clsHttpOpenAIConversationsCache.Add", "")
        End Try
    End Sub
    ''' <summary>
    ''' Applies the token budget first, then the line cap; MaxLines of zero or less disables the
    ''' line cap.
    ''' </summary>
    Private Sub Prune(ThisQueue As List(Of clsHttpOpenAIConversationMessage), MaxLines As Integer, MaxTokens As Integer)
        Try
            If ThisQueue IsNot Nothing Then
                PruneToTokenLimit(ThisQueue, MaxTokens)

                If MaxLines > 0 Then
                    If ThisQueue.Count > MaxLines Then
                        Dim bolStop As Boolean
                        ' Stops once the count is within MaxLines or only required entries remain,
                        ' so required entries can keep the list above the cap.
                        Do
                            If RemoveFirstNotRequired(ThisQueue) = False Then
                                bolStop = True
                            End If
                        Loop Until ThisQueue.Count <= MaxLines Or bolStop = True
                    End If
                End If
            End If
        Catch ex As Exception
            TGlobals.SystemError("clsHttpOpenAIConversationsCache.Prune", "")
        End Try
    End Sub
    ''' <summary>
    ''' Example: MaxTokens 4000 gives a threshold of 2800; a total of 3100 drops the oldest
    ''' non-required entries one at a time, recounting after each, until the total is at most 2800.
    ''' MaxTokens of zero or less disables this.
    ''' </summary>
    Private Sub PruneToTokenLimit(ThisQueue As List(Of clsHttpOpenAIConversationMessage), MaxTokens As Integer)
        Try
            If ThisQueue IsNot Nothing Then
                If MaxTokens > 0 Then
                    Dim PruneTokens As Integer = Math.Round(MaxTokens * PrunePercentage)
                    Dim intTokens As Integer = QueueTotalTokens(ThisQueue)
                    Dim bolStop As Boolean
                    ' A total exactly equal to the threshold still removes at least one entry,
                    ' because the entry test uses >= while the exit test uses <=.
                    If intTokens >= PruneTokens Then
                        Do
                            If RemoveFirstNotRequired(ThisQueue) Then
                                intTokens = QueueTotalTokens(ThisQueue)
                            Else
                                bolStop = True
                            End If
                        Loop Until intTokens <= PruneTokens Or bolStop
                    End If
                End If
            End If
        Catch ex As Exception
            TGlobals.SystemError("clsHttpOpenAIConversationsCache.PruneToTokenLimit", "")
        End Try
    End Sub

    ''' <summary>
    ''' Removes the lowest-index (oldest) entry not marked required; returns False when the list is
    ''' empty or every entry is required.
    ''' </summary>
    Private Function RemoveFirstNotRequired(ThisQueue As List(Of clsHttpOpenAIConversationMessage)) As Boolean
        Try
            If ThisQueue IsNot Nothing Then
                If ThisQueue.Count > 0 Then
                    For I As Integer = 0 To ThisQueue.Count - 1
                        If ThisQueue(I).isrequired = False Then
                            ThisQueue.RemoveAt(I)
                            Return True
                        End If
                    Next
                End If
            End If
            Return False
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Plain sum of the stored token counts; an exception yields 0.
    ''' </summary>
    Private Function QueueTotalTokens(ThisQueue As List(Of clsHttpOpenAIConversationMessage)) As Integer
        Try
            Dim intTokens As Integer
            For Each Message In ThisQueue
                intTokens += Message.tokens
            Next
            Return intTokens
        Catch ex As Exception
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' Drops the single oldest non-required entry of one conversation; unknown Ids are ignored.
    ''' </summary>
    Public Sub PruneOldest(Id As String)
        Try
            If Not String.IsNullOrEmpty(Id) Then
                Dim Conversation As List(Of clsHttpOpenAIConversationMessage) = Nothing
                If Cache.TryGetValue(Id, Conversation) Then
                    If Conversation IsNot Nothing Then
                        SyncLock Conversation
                            RemoveFirstNotRequired(Conversation)
                        End SyncLock
                    End If
                End If
            End If
        Catch ex As Exception
            TGlobals.SystemError("clsHttpOpenAIConversationsCache.PruneOldest", "")
        End Try
    End Sub
    ''' <summary>
    ''' Empties the list but leaves the Id in Cache; errors here are swallowed without being
    ''' reported.
    ''' </summary>
    Public Sub Clear(Id As String)
        Try
            Dim Conversation As List(Of clsHttpOpenAIConversationMessage) = Nothing
            If Cache.TryGetValue(Id, Conversation) Then
                SyncLock Conversation
                    Conversation.Clear()
                End SyncLock
            End If
        Catch ex As Exception

        End Try
    End Sub
    Public Sub Purge()
        Try
            Dim lstRemove As List(Of String) = Nothing
            ' Enumerating the ConcurrentDictionary tolerates concurrent changes; empty lists are
            ' only noted here and removed after the loop, so the dictionary is not changed during
            ' its own enumeration.
            For Each ThisQueue In Cache
                SyncLock ThisQueue.Value
                    RemoveOld(ThisQueue.Value)
                    If ThisQueue.Value.Count = 0 Then
                        If lstRemove Is Nothing Then lstRemove = New List(Of String)
                        lstRemove.Add(ThisQueue.Key)
                    End If
                End SyncLock
            Next
            If lstRemove IsNot Nothing Then
                If lstRemove.Count > 0 Then
                    Dim QueueRemove As List(Of clsHttpOpenAIConversationMessage) = Nothing
                    For Each MessageQueue In lstRemove
                        ' The removed list is not used further.
                        Cache.TryRemove(MessageQueue, QueueRemove)
                    Next
                End If
            End If
        Catch ex As Exception
            TGlobals.SystemError("clsHttpOpenAIConversationsCache.Purge", "")
        End Try
    End Sub
    ''' <summary>
    ''' Removes a prefix: everything up to the newest entry at or past the age limit goes, including
    ''' newer or required entries before it. With a 48-hour limit and ages 50h, 10h, 49h, 1h, the
    ''' last old index is 2, so the first three are removed and only the 1h entry stays.
    ''' </summary>
    Private Sub RemoveOld(Conversation As List(Of clsHttpOpenAIConversationMessage))
        Try
            Dim intRemoveFrom As Integer = -1
            For I As Integer = 0 To Conversation.Count - 1
                If Now.ToUniversalTime.Subtract(Conversation(I).dated).TotalMinutes >= intKeepForMinutes Then
                    intRemoveFrom = I
                End If
            Next
            If intRemoveFrom >= 0 Then
                Conversation.RemoveRange(0, intRemoveFrom + 1)
            End If
        Catch ex As Exception
            TGlobals.SystemError("clsHttpOpenAIConversationsCache.RemoveOld", "")
        End Try
    End Sub

    ''' <summary>
    ''' Default property: trims the conversation to the token budget under the lock, then returns
    ''' the cached list itself, the same object other methods lock and change, or Nothing for an
    ''' empty or unknown Id.
    ''' </summary>
    Default Public ReadOnly Property GetAll(Id As String, MaxTokens As Integer) As List(Of clsHttpOpenAIConversationMessage)
        Get
            Try
                If Not String.IsNullOrEmpty(Id) Then
                    Dim Conversation As List(Of clsHttpOpenAIConversationMessage) = Nothing
                    If Cache.TryGetValue(Id, Conversation) Then
                        SyncLock Conversation
                            PruneToTokenLimit(Conversation, MaxTokens)
                        End SyncLock
                        Return Conversation
                    Else
                        Return Nothing
                    End If
                Else
                    Return Nothing
                End If
            Catch ex As Exception
                Return Nothing
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Get all conversation and context text as string (without prompts)
    ''' </summary>
    Public ReadOnly Property GetText(Id As String, MaxTokens As Integer) As String
        Get
            Try
                If Not String.IsNullOrEmpty(Id) Then
                    Dim Conversation As List(Of clsHttpOpenAIConversationMessage) = Nothing
                    If Cache.TryGetValue(Id, Conversation) Then
                        SyncLock Conversation
                            PruneToTokenLimit(Conversation, MaxTokens)
                            ' Works on a copy taken under the lock so the text is built without
                            ' holding it.
                            Conversation = New List(Of clsHttpOpenAIConversationMessage)(Conversation)
                        End SyncLock
                        ' For context "A" and one exchange "hi"/"hello" the result is the lines
                        ' "Context:", "A", a blank line, "User:", "  hi", "Assistant:", "  hello".
                        Dim sb As New Text.StringBuilder
                        For Each Message In Conversation
                            ' Only non-required context entries are written; the "Context:" header
                            ' precedes the first one and a blank line separates the later ones.
                            If Message.isContext And Message.isrequired = False Then
                                If Not String.IsNullOrEmpty(Message.response) Then
                                    If sb.Length > 0 Then
                                        sb.AppendLine()
                                    Else
                                        sb.AppendLine("Context:")
                                    End If
                                    sb.AppendLine(Message.response.Trim)
                                End If
                            End If
                        Next
                        ' Adds a blank line between the context section and the dialogue, only
                        ' when context was written.
                        If sb.Length > 0 Then sb.AppendLine()
                        ' Each exchange becomes a "User:" block built from the message with
                        ' question markers stripped, then an "Assistant:" block; every non-empty
                        ' line is indented by two spaces, and assistant lines are trimmed first.
                        For Each Message In Conversation
                            If Not Message.isContext Then
                                If Not String.IsNullOrEmpty(Message.message) Then
                                    sb.AppendLine("User:")
                                    Dim MessageLines As List(Of String) = Message.messageWithoutQuestionAnswerBlock.SplitToListCrLf(False)
                                    For Each strLine In MessageLines
                                        If strLine.Length > 0 Then
                                            sb.AppendLine($"  {strLine}")
                                        End If
                                    Next
                                End If
                                If Not String.IsNullOrEmpty(Message.response) Then
                                    sb.AppendLine("Assistant:")
                                    Dim MessageLines As List(Of String) = Message.response.SplitToListCrLf(False)
                                    For Each strline In MessageLines
                                        strline = strline.Trim
                                        If strline.Length > 0 Then
                                            sb.AppendLine($"  {strline}")
                                        End If
                                    Next
                                End If
                            End If
                        Next
                        Return sb.ToString
                    Else
                        Return ""
                    End If
                Else
                    Return ""
                End If
            Catch ex As Exception
                Return ""
            End Try
        End Get
    End Property


    ''' <summary>
    ''' Last user text that might help with context search
    ''' </summary>
    Public ReadOnly Property GetLastUserTextForSearch(Id As String) As String
        Get
            Try
                If Not String.IsNullOrEmpty(Id) Then
                    Dim strReturn As String = ""
                    Dim Conversation As List(Of clsHttpOpenAIConversationMessage) = Nothing
                    If Cache.TryGetValue(Id, Conversation) Then
                        SyncLock Conversation
                            Conversation = New List(Of clsHttpOpenAIConversationMessage)(Conversation)
                        End SyncLock
                        ' Scans from newest to oldest and takes the first non-context entry with a
                        ' message younger than five minutes; if none qualifies the result is "".
                        For I As Integer = Conversation.Count - 1 To 0 Step -1
                            Dim this = Conversation(I)
                            If this.isContext = False Then
                                If Not String.IsNullOrEmpty(this.message) Then
                                    If Now.ToUniversalTime.Subtract(this.dated).TotalMinutes < 5 Then
                                        strReturn = this.message
                                        Exit For
                                    End If
                                End If
                            End If
                        Next
                    End If
                    If strReturn.Length > 0 Then
                        ' Strips the question and answer markers and every double-quote character
                        ' ($"""" is a single quote character) before keeping the first line.
                        strReturn = strReturn.Replace("Question:", "")
                        strReturn = strReturn.Replace("Answer:", "")
                        strReturn = strReturn.Replace($"""", "")
                        strReturn = strReturn.Trim
                        'Get the first top line of the question
                        strReturn = strReturn.ExtractToEndOfLine
                        Return strReturn
                    End If
                End If
                Return ""
            Catch ex As Exception
                Return ""
            End Try
        End Get
    End Property


    ''' <summary>
    ''' Most recent response, test to prevent next request repeating.. Checks if the response was less than 5 minutes ago. returns blank otherwise
    ''' </summary>
    Public ReadOnly Property GetLastResponseForSearch(Id As String) As String
        Get
            Try
                If Not String.IsNullOrEmpty(Id) Then
                    Dim strReturn As String = ""
                    Dim Conversation As List(Of clsHttpOpenAIConversationMessage) = Nothing
                    If Cache.TryGetValue(Id, Conversation) Then
                        SyncLock Conversation
                            Conversation = New List(Of clsHttpOpenAIConversationMessage)(Conversation)
                        End SyncLock
                        ' Same backward five-minute scan as GetLastUserTextForSearch, but the
                        ' stored response is returned as is, with no cleanup.
                        For I As Integer = Conversation.Count - 1 To 0 Step -1
                            Dim this = Conversation(I)
                            If this.isContext = False Then
                                If Not String.IsNullOrEmpty(this.response) Then
                                    If Now.ToUniversalTime.Subtract(this.dated).TotalMinutes < 5 Then
                                        strReturn = this.response
                                        Exit For
                                    End If
                                End If
                            End If
                        Next
                    End If
                    Return strReturn
                Else
                    Return ""
                End If
            Catch ex As Exception
                Return ""
            End Try
        End Get
    End Property

End Class
