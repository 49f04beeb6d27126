' Keeps the loaded solutions in a concurrent dictionary keyed by solution id and answers counting,
' search and statistics queries by walking every solution and its message sources, automations and
' actions. A second dictionary caches which solution owns a given message source or automation id;
' only the two id searches fill it, after a full scan, and Remove and Clear wipe it completely.
' Most queries catch any exception during the walk and return zero, an empty string or Nothing
' instead of partial results. Derived properties carry JsonIgnore and BsonIgnore, so serialization
' through ToString or LiteDB stores the solutions themselves rather than the computed values.
Imports System.Collections.Concurrent
Imports System.Runtime.CompilerServices
Imports LiteDB
Imports Newtonsoft.Json

Public Class clsSolutions

    ''' <summary>
    ''' Keyed by each solution's _id; Add relies on that key to reject duplicates.
    ''' </summary>
    Public Property Items As ConcurrentDictionary(Of String, clsSolution) 'instance var

    ''' <summary>
    ''' Maps a message source id or automation id to the solution that owns it. Entries are added
    ''' only after a successful full scan in FindMessageSource or FindAutomation and are never
    ''' removed one at a time, so the whole map is cleared whenever a solution is removed.
    ''' </summary>
    Private ReadOnly LookupId As ConcurrentDictionary(Of String, clsSolution)

    ''' <summary>
    ''' Backing field for CountMessagesProcessedLimitReached; nothing in this class sets it apart
    ''' from that property's setter.
    ''' </summary>
    Private blnLimitNotified As Boolean

    Public Sub New()
        ' These are process-wide LiteDB mapper settings, so every construction resets them for all
        ' users of BsonMapper.Global: empty strings stay empty instead of becoming null, and
        ' surrounding whitespace is kept.
        BsonMapper.Global.EmptyStringToNull = False
        BsonMapper.Global.TrimWhitespace = False
        Items = New ConcurrentDictionary(Of String, clsSolution)
        LookupId = New ConcurrentDictionary(Of String, clsSolution)
    End Sub

    Public Sub SetCustomActions(ByVal CustomActions As clsCustomActions)
        Try
            ' Gives every solution held right now the same CustomActions reference; solutions
            ' added afterwards do not get it unless this is called again.
            For Each Item As KeyValuePair(Of String, clsSolution) In Items
                Item.Value.CustomActions = CustomActions
            Next
        Catch ex As Exception
            TGlobals.SystemError("clsSolutions.SetCustomActions")
        End Try
    End Sub

    Public Function Add(ThisItem As clsSolution) As clsSolution
        Try
            ' A duplicate id returns Nothing, so the caller can tell the solution was not stored;
            ' a null item or null id raises inside the Try and is logged, also giving Nothing.
            If Not Items.ContainsKey(ThisItem._id) AndAlso Items.TryAdd(ThisItem._id, ThisItem) Then
                Return ThisItem
            Else
                Return Nothing
            End If
        Catch ex As Exception
            TGlobals.SystemError("clsSolutions.Add")
            Return Nothing
        End Try
    End Function

    Public Function Remove(Id As String) As Boolean
        Try
            Dim ThisItem As clsSolution = Nothing
            ' The cache is emptied before the removal, even when the id is not present, so no
            ' cached id can keep pointing at a removed solution; later searches rescan and rebuild
            ' it.
            LookupId.Clear()
            ' False when no solution has this id.
            Return Items.TryRemove(Id, ThisItem) 'remove
        Catch ex As Exception
            TGlobals.SystemError("clsSolutions.Remove")
            Return False
        End Try
    End Function

    <JsonIgnore, BsonIgnore>
    ReadOnly Property Count() As Integer
        Get
            Return Items.Count
        End Get
    End Property

    <JsonIgnore, BsonIgnore>
    ReadOnly Property CountMessageSources() As Integer
        Get
            Try
                Dim intCount As Integer
                For Each Item As KeyValuePair(Of String, clsSolution) In Items
                    ' Library solutions are left out of this total, whereas CountAutomations
                    ' includes them.
                    If Not Item.Value.IsLibrary Then intCount += Item.Value.MessageSources.Count
                Next
                Return intCount
            Catch ex As Exception
                Return 0
            End Try
        End Get
    End Property

    <JsonIgnore, BsonIgnore>
    ReadOnly Property CountActiveMessageSources(Optional NotId As String = "") As Integer
        Get
            Try
                Dim intCount As Integer
                For Each Item As KeyValuePair(Of String, clsSolution) In Items
                    ' NotId is passed unchanged to each non-library solution's own CountActive.
                    If Not Item.Value.IsLibrary Then intCount += Item.Value.MessageSources.CountActive(NotId)
                Next
                Return intCount
            Catch ex As Exception
                Return 0
            End Try
        End Get
    End Property

    <JsonIgnore, BsonIgnore>
    ReadOnly Property CountAutomations() As Integer
        Get
            Try
                Dim intCount As Integer
                For Each Item As KeyValuePair(Of String, clsSolution) In Items
                    ' Counts automations in every solution, library included;
                    ' CountAutomationsExcludingLibrary is the variant that skips libraries.
                    intCount += Item.Value.Automations.Count
                Next
                Return intCount
            Catch ex As Exception
                Return 0
            End Try
        End Get
    End Property

    <JsonIgnore, BsonIgnore>
    ReadOnly Property CountAutomationsExcludingLibrary() As Integer
        Get
            Try
                Dim intCount As Integer
                For Each Item As KeyValuePair(Of String, clsSolution) In Items
                    If Not Item.Value.IsLibrary Then intCount += Item.Value.Automations.Count
                Next
                Return intCount
            Catch ex As Exception
                Return 0
            End Try
        End Get
    End Property

    <JsonIgnore, BsonIgnore>
    ReadOnly Property CountMessagesProcessedToday() As Integer
        Get
            Try
                Dim intCount As Integer
                For Each Item As KeyValuePair(Of String, clsSolution) In Items
                    ' Sums MessagesIn from every solution, library included.
                    intCount += Item.Value.Usage.MessagesIn
                Next
                Return intCount
            Catch ex As Exception
                Return 0
            End Try
        End Get
    End Property

    <JsonIgnore, BsonIgnore>
    ReadOnly Property CountText() As String
        Get
            Try
                Dim intSolutions As Integer
                ' Only non-library solutions are counted here, but the automation figure below
                ' comes from CountAutomations, which includes library automations. Example: 2
                ' solutions, 1 automation and 4 message sources give "2 solutions (1 automation)
                ' (4 message sources)".
                For Each Item As clsSolution In Items.Values
                    If Not Item.IsLibrary Then intSolutions += 1
                Next
                Dim intAutomations As Integer = CountAutomations
                Dim intMessageSources As Integer = CountMessageSources
                Dim strCount As String
                strCount = $"{intSolutions} solution{IIf(intSolutions > 1, "s", "")}"
                ' A zero automation or message source count leaves its bracketed part out of the
                ' text entirely.
                If intAutomations > 0 Then
                    strCount = $"{strCount} ({intAutomations} automation{IIf(intAutomations > 1, "s", "")})"
                End If
                If intMessageSources > 0 Then
                    strCount = $"{strCount} ({intMessageSources} message source{IIf(intMessageSources > 1, "s", "")})"
                End If
                Return strCount
            Catch ex As Exception
                Return ""
            End Try
        End Get
    End Property

    <JsonIgnore, BsonIgnore>
    Property CountMessagesProcessedLimitReached As Boolean 'instance var
        'Keeps track of whether we alerted that the limit has been reached (so we don't keep spamming alerts)
        Get
            ' Only stores the flag; whoever raises the alert sets it and later clears it.
            Return blnLimitNotified
        End Get
        Set(value As Boolean)
            blnLimitNotified = value
        End Set
    End Property

    Public Sub Clear()
        ' Both maps are cleared together so the cache never refers to solutions that are gone.
        Items.Clear()
        LookupId.Clear()
    End Sub

    Public Sub ClearQueueCounts()
        'set all to 0
        Try
            ' Resets MessagesQueued on every automation of every solution. Exceptions are
            ' swallowed without logging, so a failure partway leaves some counts reset and others
            ' not.
            For Each Solution In Items.Values
                For Each Automation In Solution.Automations.Items.Values
                    Automation.ProcessInfo.MessagesQueued = 0
                Next
            Next
        Catch
        End Try
    End Sub

    <JsonIgnore, BsonIgnore>
    ReadOnly Property First() As clsSolution
        Get
            Try
                If Items.Count > 0 Then
                    ' Returns the first non-library solution in dictionary enumeration order;
                    ' ConcurrentDictionary does not enumerate in insertion order, so this need not
                    ' be the earliest one added.
                    For Each Item As clsSolution In Items.Values
                        If Not Item.IsLibrary Then
                            Return Item
                        End If
                    Next
                    ' Reached only when every solution is a library, in which case any one of them
                    ' is returned.
                    Return Items.FirstOrDefault.Value
                Else
                    Return Nothing
                End If
            Catch ex As Exception
                Return Nothing
            End Try
        End Get
        'Get first solution that isn't the library
    End Property

    ReadOnly Property Item(Id As String) As clsSolution
        Get
            Try
                Dim FoundItem As clsSolution = Nothing
                ' A missing id gives Nothing; a null id raises inside the Try and is logged before
                ' returning Nothing.
                If Items.TryGetValue(Id, FoundItem) Then 'look up
                    Return FoundItem
                Else
                    Return Nothing
                End If
            Catch ex As Exception
                TGlobals.SystemError("clsSolutions.Item")
                Return Nothing
            End Try
        End Get
    End Property

    ReadOnly Property FindMessageSource(Id As String) As clsMessageSource
        Get
            Try
                If String.IsNullOrEmpty(Id) Then Return Nothing
                Dim FoundMessageSource As clsMessageSource
                ' A cache hit goes straight to the owning solution; a miss is not proof of
                ' absence, only that no earlier scan found this id.
                Dim Solution As clsSolution = SolutionForMessageSourceOrAutomationId(Id)
                If Solution IsNot Nothing Then
                    ' Trusts the cached owner and does not fall back to a scan if that solution no
                    ' longer holds the id.
                    Return Solution.MessageSources.Item(Id)
                Else
                    For Each Item As KeyValuePair(Of String, clsSolution) In Items
                        FoundMessageSource = Item.Value.MessageSources.Item(Id)
                        If FoundMessageSource IsNot Nothing Then
                            ' Records the owner so the next lookup of this id skips the full scan;
                            ' message sources and automations share this one cache.
                            LookupId.TryAdd(Id, Item.Value)
                            Return FoundMessageSource
                        End If
                    Next
                    Return Nothing
                End If
            Catch ex As Exception
                Return Nothing
            End Try
        End Get
    End Property

    ReadOnly Property FindMessageSourceFromAPIPathAddMessage(Path As String) As clsMessageSource
        Get
            Try
                If String.IsNullOrEmpty(Path) Then Return Nothing
                ' The comparison is case-insensitive because both sides are lowercased. If two
                ' message sources share a path, the first one enumerated wins.
                Path = Path.ToLower
                For Each Solution In Items.Values
                    For Each MessageSource In Solution.MessageSources.Items.Values
                        If Not String.IsNullOrEmpty(MessageSource.APIFriendlyPath) AndAlso MessageSource.APIFriendlyPath.ToLower = Path Then
                            Return MessageSource
                        End If
                    Next
                Next
                Return Nothing
            Catch ex As Exception
                Return Nothing
            End Try
        End Get
    End Property

    ReadOnly Property FindMessageSourceFromAPIPathForm(Path As String) As clsMessageSource
        Get
            Try
                If String.IsNullOrEmpty(Path) Then Return Nothing
                Path = Path.ToLower
                For Each Solution In Items.Values
                    For Each MessageSource In Solution.MessageSources.Items.Values
                        ' Same matching as the add-message path search, but against the form path,
                        ' which is a separate setting on each message source.
                        If Not String.IsNullOrEmpty(MessageSource.APIFormFriendlyPath) AndAlso MessageSource.APIFormFriendlyPath.ToLower = Path Then
                            Return MessageSource
                        End If
                    Next
                Next
                Return Nothing
            Catch ex As Exception
                Return Nothing
            End Try
        End Get
    End Property

    ReadOnly Property FindAutomation(Id As String) As clsAutomation
        Get
            Try
                If String.IsNullOrEmpty(Id) Then Return Nothing
                Dim FoundAutomation As clsAutomation
                Dim Solution As clsSolution = SolutionForMessageSourceOrAutomationId(Id)
                If Solution IsNot Nothing Then
                    ' Same cache-then-scan lookup as FindMessageSource, but against each
                    ' solution's automations.
                    Return Solution.Automations.Item(Id)
                Else
                    'not found so search all:
                    For Each Item As KeyValuePair(Of String, clsSolution) In Items
                        FoundAutomation = Item.Value.Automations.Item(Id)
                        If FoundAutomation IsNot Nothing Then
                            LookupId.TryAdd(Id, Item.Value)
                            Return FoundAutomation
                        End If
                    Next
                    Return Nothing
                End If
            Catch ex As Exception
                Return Nothing
            End Try
        End Get
    End Property

    ReadOnly Property FindAutomationUsingAI(AIId As String) As clsAutomation
        'Returns the first Automation that uses the given AIId
        Get
            Try
                If String.IsNullOrEmpty(AIId) Then Return Nothing
                For Each Solution In Items.Values
                    For Each Automation In Solution.Automations.Items.Values
                        For Each Action In Automation.ActionList.List
                            ' Only actions whose ClassName is "OpenAI" are cast. If such an
                            ' action's object is not a clsActionOpenAI, DirectCast throws and the
                            ' whole search returns Nothing.
                            If Action.ClassName = "OpenAI" AndAlso DirectCast(Action.ActionObject, clsActionOpenAI).ProviderId = AIId Then Return Automation
                        Next
                    Next
                Next
                Return Nothing
            Catch ex As Exception
                Return Nothing
            End Try
        End Get
    End Property

    ReadOnly Property SolutionForName(Name As String, Optional NotId As String = "") As clsSolution
        Get
            Try
                ' Matching ignores case and surrounding spaces on both sides, so " Sales " finds a
                ' solution named "sales". A non-empty NotId skips the solution with that id, while
                ' the default empty NotId excludes nothing.
                Name = Name.Trim.ToLower
                If String.IsNullOrEmpty(Name) Then Return Nothing
                For Each Solution In Items.Values
                    If Solution.Name.Trim.ToLower = Name AndAlso (Solution._id <> NotId Or NotId.Length = 0) Then Return Solution
                Next
                Return Nothing
            Catch ex As Exception
                Return Nothing
            End Try
        End Get
    End Property

    ReadOnly Property UsesCustomActionLibraryId(LibraryId As String) As Boolean
        Get
            Try
                For Each Solution In Items
                    ' Stops at the first solution that reports using the library.
                    If Solution.Value.UsesCustomActionLibraryId(LibraryId) Then Return True
                Next
                Return False
            Catch ex As Exception
                Return False
            End Try
        End Get
    End Property

    Public Sub CustomActionUpdated(LibraryId As String)
        Try
            ' The check only decides whether to notify at all; once any solution uses the library,
            ' every solution receives CustomActionUpdated, not just the ones that use it.
            If UsesCustomActionLibraryId(LibraryId) Then
                For Each Item As KeyValuePair(Of String, clsSolution) In Items
                    Item.Value.CustomActionUpdated(LibraryId)
                Next
            End If
        Catch ex As Exception
            TGlobals.SystemError("clsSolutions.CustomActionUpdated")
        End Try
    End Sub

    Private ReadOnly Property SolutionForMessageSourceOrAutomationId(Id As String) As clsSolution
        Get
            Try
                Dim Solution As clsSolution = Nothing
                ' Reads the cache only and never scans; the public Find properties do the fallback
                ' search.
                If LookupId.TryGetValue(Id, Solution) Then 'look up
                    Return Solution
                Else
                    Return Nothing
                End If
            Catch
                Return Nothing
            End Try
        End Get
    End Property

    <JsonIgnore, BsonIgnore>
    ReadOnly Property CurrentStats() As List(Of clsQueuedMessagesStats)
        Get
            Try
                Dim Stats As clsQueuedMessagesStats
                Dim colStats As New List(Of clsQueuedMessagesStats)
                For Each Item As KeyValuePair(Of String, clsSolution) In Items
                    For Each MS As clsMessageSource In Item.Value.MessageSources.Items.Values
                        ' A message source is reported only when it has messages, errors, received
                        ' bytes or a last error. Its entry fills MessageSourceId, Today, Errors,
                        ' Size and LastError but never Queued or Out.
                        If (MS.ProcessInfo.MessagesToday > 0) Or (MS.ProcessInfo.ErrorsCount > 0) Or (MS.ProcessInfo.BytesReceived > 0) Or Not String.IsNullOrEmpty(MS.ProcessInfo.LastError) Then
                            Stats = New clsQueuedMessagesStats
                            Stats.MessageSourceId = MS._id
                            Stats.Today = MS.ProcessInfo.MessagesToday
                            Stats.Errors = MS.ProcessInfo.ErrorsCount
                            Stats.Size = MS.ProcessInfo.BytesReceived
                            Stats.LastError = MS.ProcessInfo.LastError
                            colStats.Add(Stats)
                        End If
                    Next
                    For Each Automation In Item.Value.Automations.Items.Values
                        ' Automations add Queued and Out as activity triggers and fill
                        ' AutomationId instead of MessageSourceId, with no Size.
                        If (Automation.ProcessInfo.MessagesToday > 0) Or (Automation.ProcessInfo.MessagesQueued > 0) Or (Automation.ProcessInfo.ErrorsCount > 0) Or (Automation.ProcessInfo.MessagesOut > 0) Or Not String.IsNullOrEmpty(Automation.ProcessInfo.LastError) Then
                            Stats = New clsQueuedMessagesStats
                            Stats.AutomationId = Automation._id
                            Stats.Today = Automation.ProcessInfo.MessagesToday
                            Stats.Queued = Automation.ProcessInfo.MessagesQueued
                            Stats.Errors = Automation.ProcessInfo.ErrorsCount
                            Stats.Out = Automation.ProcessInfo.MessagesOut
                            Stats.LastError = Automation.ProcessInfo.LastError
                            colStats.Add(Stats)
                        End If
                    Next
                Next
                Return colStats
            Catch
                ' Any failure discards the partial list and returns Nothing, so callers must
                ' handle Nothing as well as an empty list.
                Return Nothing
            End Try
        End Get
    End Property

    ReadOnly Property FindMessageSourceForIncomingEmail(EmailAddress As String) As clsMessageSource
        Get
            Try
                ' Only enabled SMTP message sources inside enabled solutions are checked, and the
                ' first match wins. Each configured address is used as a VB Like pattern with both
                ' sides lowercased, so a configured "orders*" matches any incoming address that
                ' begins with "orders". A null EmailAddress throws here and returns Nothing.
                EmailAddress = EmailAddress.ToLower
                For Each Solution As clsSolution In Items.Values
                    If Solution.Enabled Then
                        For Each MessageSource As clsMessageSource In Solution.MessageSources.Items.Values
                            If MessageSource.Enabled AndAlso MessageSource.MessageSourceType = MessageSourceType.SourceTypeSMTP Then
                                If Not String.IsNullOrEmpty(MessageSource.SMTPEmailAddresses) Then
                                    For Each Address In MessageSource.SMTPIncomingAddresses
                                        'check this value against the incoming address
                                        If EmailAddress Like Address.ToLower Then
                                            'match found, return as the message source to trigger
                                            Return MessageSource
                                        End If
                                    Next
                                End If
                            End If
                        Next
                    End If
                Next
                Return Nothing
            Catch ex As Exception
                Return Nothing
            End Try
        End Get
    End Property

    <JsonIgnore, BsonIgnore>
    ReadOnly Property IncomingEmailAddresses() As String
        Get
            Try
                ' Builds a distinct list from enabled SMTP message sources in enabled solutions
                ' and from the enabled automations of those sources' solution. List.Contains is
                ' case-sensitive, so the same address written in different case appears twice.
                Dim List As New List(Of String)
                Dim strAddress As String
                For Each Solution As clsSolution In Items.Values
                    If Solution.Enabled Then
                        For Each MessageSource As clsMessageSource In Solution.MessageSources.Items.Values
                            If MessageSource.Enabled AndAlso MessageSource.MessageSourceType = MessageSourceType.SourceTypeSMTP Then
                                If Not String.IsNullOrEmpty(MessageSource.SMTPEmailAddresses) Then
                                    For Each strAddress In MessageSource.SMTPIncomingAddresses
                                        If Not List.Contains(strAddress) Then List.Add(strAddress)
                                    Next
                                End If
                                ' This automation loop runs again for each qualifying SMTP source
                                ' in the same solution; the Contains checks keep repeated
                                ' addresses from being added more than once.
                                For Each Automation As clsAutomation In MessageSource.Solution.Automations.Items.Values
                                    If Automation.Enabled AndAlso Not String.IsNullOrEmpty(Automation.SMTPEmailAddresses) Then
                                        For Each strAddress In Automation.SMTPIncomingAddresses
                                            If Not List.Contains(strAddress) Then List.Add(strAddress)
                                        Next
                                    End If
                                Next
                            End If
                        Next
                    End If
                Next
                ' For example, two addresses a and b give "a;b", and none gives an empty string.
                Return String.Join(";", List)
            Catch ex As Exception
                Return ""
            End Try
        End Get
    End Property

    <JsonIgnore, BsonIgnore>
    Public ReadOnly Property BuiltInDatabaseNames As List(Of String)
        Get
            'List of scriptable databases that we can provide values for:
            Try
                ' Gathers the DatabaseName of every BuiltInStore and BuiltInStoreFiles action in
                ' enabled automations of enabled solutions, without duplicates.
                Dim colNames As New List(Of String)
                For Each Solution As clsSolution In Items.Values
                    If Solution.Enabled Then
                        For Each Automation As clsAutomation In Solution.Automations.Items.Values
                            If Automation.Enabled Then
                                For Each Action In Automation.ActionList.List
                                    Select Case Action.ClassName
                                        Case "BuiltInStore"
                                            ' TryCast gives Nothing if the object is of another
                                            ' type, and reading DatabaseName then throws, so the
                                            ' whole property returns Nothing.
                                            Dim ThisAction = TryCast(Action.ActionObject, clsActionBuiltInStore)
                                            If Not colNames.Contains(ThisAction.DatabaseName) Then colNames.Add(ThisAction.DatabaseName)
                                        Case "BuiltInStoreFiles"
                                            Dim ThisAction = TryCast(Action.ActionObject, clsActionBuiltInStoreFiles)
                                            If Not colNames.Contains(ThisAction.DatabaseName) Then colNames.Add(ThisAction.DatabaseName)
                                    End Select
                                Next
                            End If
                        Next
                    End If
                Next
                ' Sorted with the default string comparer so the names come out in a stable,
                ' readable order.
                colNames.Sort()
                Return colNames
            Catch ex As Exception
                Return Nothing
            End Try
        End Get
    End Property

    <JsonIgnore, BsonIgnore>
    ReadOnly Property KeepMessageForMax() As Integer
        Get
            Try
                Dim intKeep As Integer
                For Each Solution As clsSolution In Items.Values
                    ' Takes the largest KeepMessagesForDays over all solutions, disabled and
                    ' library ones included; for example 7, 30 and 14 give 30. With no solutions,
                    ' or only values of zero or less, the result is 0.
                    If Solution.KeepMessagesForDays > intKeep Then intKeep = Solution.KeepMessagesForDays
                Next
                Return intKeep
            Catch
                Return 0
            End Try
        End Get
    End Property

    Public Overrides Function ToString() As String
        ' Serializes this object with the shared JsonSettings. Items is included, while the
        ' JsonIgnore-marked counts and flag and the private cache are left out.
        Return JsonConvert.SerializeObject(Me, TGlobals.JsonSettings)
    End Function

End Class
