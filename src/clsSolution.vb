' Holds the settings for one solution and owns its message sources, automations, constants and
' runtime usage objects. The constructor links the sources and automations back to the solution.
' From these it derives a per-solution document folder, a Markdown status report, an OpenAPI
' header and lookups across automations, such as call links, incoming-address matches and global
' variable names. Persistence uses a LiteDB "Solutions" collection, and copying and searching use
' the Newtonsoft JSON from ToString. Because the collections marked JsonIgnore/BsonIgnore are left
' out of both, CreateCopy rebuilds them by hand. Three values are cached lazily: the document root
' path, the available-actions list and the global-variable-name dictionary. The dictionary is
' rebuilt only after AutomationsChanged raises its stale flag or before it first exists.
Imports System.ComponentModel
Imports System.IO
Imports System.Web
Imports LiteDB
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports System.Text
Imports System.Collections.Concurrent
Imports System.Security.AccessControl
Imports System.Threading
Imports Chilkat

''' <summary>
''' A solution contains all the metadata required to process incoming messages.
''' </summary>
Public Class clsSolution
    ''' <summary>
    ''' Identifier that other objects point at. Message sources and Call/OnError actions store it as
    ''' AutomationId-style references. The constructor sets a fresh UniqueKey, and CreateCopy
    ''' replaces it again for the copy.
    ''' </summary>
    Public Property _id As String
    Public Property ClassName As String = "Solution"
    Public Property Enabled As Boolean = True
    Public Property Name As String = "Default"
    Public Property ContactName As String = ""
    Public Property ContactEmail As String = ""
    Public Property CreatedDate As Date
    Public Property CreatedByUsername As String = ""
    Public Property LastEditedByUsername As String = ""
    Public Property LastEditedDate As Date
    Public Property AzureContainer As String = ""
    Public Property UTCOffsetMins As Integer
    ''' <summary>
    ''' Default retention is 1095 days (365 * 3). DeleteFrom turns this into a cutoff date.
    ''' </summary>
    Public Property KeepMessagesForDays As Integer = 365 * 3
    ''' <summary>
    ''' With the default of 0, DeleteSentItemsFrom evaluates to the current moment.
    ''' </summary>
    Public Property KeepSentItemsForDays As Integer = 0
    Public Property ToRemove As Boolean
    Public Property SampleSolution As Boolean

    '06072022 DailyReport
    Public Property SendDailyReport As Boolean
    ''' <summary>
    ''' Any value outside 0–2 matches no Case in SummaryMarkdown, so the source and automation
    ''' tables come out with headers only.
    ''' </summary>
    Public Property DailyReportSortOrder As Integer  '0=Most messages today, 1=Name, 2=date created

    Public Property IsLibrary As Boolean
    Public Property MicrosoftUseClientCredentials As Boolean
    Public Property MicrosoftClientId As String = ""
    Public Property MicrosoftClientSecret As String = ""
    Public Property MicrosoftTenantId As String
    Public Property MicrosoftUseAppOnlyAccess As Boolean
    Public Property AddKeywords As Boolean

    Public Property WebMessageStoreShow As Boolean = True
    Public Property WebMessageStoreDark As Boolean
    Public Property WebMessageStoreRequireLogin As Boolean = True
    Public Property WebMessageStoreShowAutomationMenu As Boolean = True
    Public Property WebMessageStoreAutoSelectFirstAutomation As Boolean = True
    Public Property WebMessageStoreShowDateSelector As Boolean
    Public Property WebMessageStoreAllowPublic As Boolean
    Public Property WebMessageStoreMessagesPerPage As Integer = 100
    Public Property WebMessageStoreIconURL As String = ""

    ''' <summary>
    ''' Runtime-only keyword-rebuild state. It is excluded from both JSON and LiteDB, so it never
    ''' survives a save or a copy.
    ''' </summary>
    <JsonIgnore, BsonIgnore> Public Property KeywordsRebuildRunning As Boolean
    <JsonIgnore, BsonIgnore> Public Property KeywordsRebuildCount As Integer

    ''' <summary>
    ''' The collections below carry JsonIgnore/BsonIgnore, so Save and ToString hold only the
    ''' solution's own settings plus Constants.
    ''' </summary>
    <JsonIgnore, BsonIgnore> Public Property MessageSources As clsMessageSources
    <JsonIgnore, BsonIgnore> Public Property Automations As clsAutomations
    ''' <summary>
    ''' Constants is the one child collection that is serialized with the solution, so a JSON round
    ''' trip copies it.
    ''' </summary>
    Public Property Constants As clsVariables
    <JsonIgnore, BsonIgnore> Public Property CustomActions As clsCustomActions
    <JsonIgnore, BsonIgnore> Public Property Usage As clsSolutionUsage
    <JsonIgnore, BsonIgnore> Public Property Variables As clsMessageVariables

    ''' <summary>
    ''' Created on the first ReplaceSolutionConstants call that finds a variable, then reused for
    ''' later calls.
    ''' </summary>
    Private objFieldReplace As clsFieldReplacements
    ''' <summary>
    ''' Filled on the first AvailableActions read and never refreshed. Later reads return it
    ''' whatever ClassNames they pass.
    ''' </summary>
    Private listAvailableActions As List(Of clsActionAvailable)

    ''' <summary>
    ''' Set by AutomationsChanged and cleared by CreateGlobalVariablesList. While True, the next
    ''' name lookup rebuilds listGlobalVariableNames.
    ''' </summary>
    Private blnGlobalVariablesNeedsRefresh As Boolean
    ''' <summary>
    ''' Key is the trimmed lowercase name. Value is the name in its first-seen spelling, wrapped in
    ''' ReplaceEncloseStart/ReplaceEncloseEnd.
    ''' </summary>
    Private listGlobalVariableNames As ConcurrentDictionary(Of String, String)

    ''' <summary>
    ''' An empty value means DocumentRoot recomputes the path from Name on its next read.
    ''' </summary>
    Private strDocumentRoot As String = ""

    ''' <summary>
    ''' Collections are created here because deserialization leaves the ignored ones unset. This
    ''' makes every new or deserialized instance start with empty sources, automations and
    ''' variables.
    ''' </summary>
    Public Sub New()
        _id = UniqueKey
        CreatedDate = Now
        CreatedByUsername = CurrentUserName

        Usage = New clsSolutionUsage
        Constants = New clsVariables
        MessageSources = New clsMessageSources
        Automations = New clsAutomations
        Variables = New clsMessageVariables
        ' Gives the sources and automations a back-reference to this solution. CreateCopy relies
        ' on the same call for cloned items.
        MessageSources.SetSolution(Me)
        Automations.SetSolution(Me)

        strDocumentRoot = ""
    End Sub

    ''' <summary>
    ''' Resets cached state so a reload starts fresh. Clearing strDocumentRoot makes the next
    ''' DocumentRoot read rebuild the path from the current Name.
    ''' </summary>
    Public Sub ClearForReload()
        Try
            strDocumentRoot = ""
            Constants.Clear()
        Catch ex As Exception
            SystemError("clsSolution.Clear", "")
        End Try

    End Sub


    ''' <summary>
    ''' This works as a counter rather than a flag. Each True set increments it atomically and False
    ''' removes the changes seen by the last read, so concurrent writers can't lose a True. The getter reports True while
    ''' the count is above zero.
    ''' </summary>
    <JsonIgnore, BsonIgnore>
    Public Property MessageStatsUpdated As Boolean
        Get
            ' The getter snapshots the counter into intUpdatedSeen, and a later False subtracts
            ' only that snapshot. Example: the count is 3 and a read sees 3. Two more True sets
            ' raise it to 5. False then subtracts 3, leaving 2, so the getter still reports True.
            intUpdatedSeen = intUpdated
            If intUpdatedSeen > 0 Then
                Return True
            Else
                Return False
            End If
        End Get
        Set(value As Boolean)
            If value = True Then
                Threading.Interlocked.Increment(intUpdated)
            Else
                ' Exchange also zeroes the snapshot, so a second False with no read in between
                ' subtracts 0 rather than the same amount twice.
                Threading.Interlocked.Add(intUpdated, -Threading.Interlocked.Exchange(intUpdatedSeen, 0))
            End If
        End Set
    End Property
    Private intUpdated As Long
    Private intUpdatedSeen As Long

    ''' <summary>
    ''' Default indexed property. The list is built once by a throwaway clsActions bound to this
    ''' solution.
    ''' </summary>
    <Browsable(False)>
    <JsonIgnore, BsonIgnore>
    Default Public ReadOnly Property AvailableActions(ClassNames As List(Of String)) As List(Of clsActionAvailable)
        Get
            Try
                If listAvailableActions Is Nothing Then
                    Dim objActions As New clsActions
                    objActions.SetSolution(Me, Nothing)
                    listAvailableActions = objActions.AvailableActions(ClassNames)
                End If
                Return listAvailableActions
            Catch ex As Exception
                SystemError("clsSolution.AvailableActions", "")
                ' On failure callers receive Nothing, not an empty list.
                Return Nothing
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Opens the metadata file for this call only, and the Using block closes it before returning.
    ''' </summary>
    Public Function Save(MetaDataFile As String) As Boolean
        Try

            Using db As LiteDatabase = New LiteDatabase(MetaDataFile)
                Dim col = db.GetCollection(Of clsSolution)("Solutions", BsonAutoId.ObjectId)
                ' Update returns False when no stored document has this solution's id, so the
                ' first save of a new solution falls through to Insert.
                If col.Update(Me) = False Then
                    col.Insert(Me)
                End If
                Return True
            End Using

        Catch ex As Exception
            SystemError("clsSolution.Save", "")
            Return False
        End Try
    End Function

    <JsonIgnore, BsonIgnore>
    Public ReadOnly Property DeleteFrom As Date
        Get
            ' Negates the retention days. With 1095, the cutoff is today minus 1095 days, and
            ' messages older than that fall before DeleteFrom.
            Return Now.AddDays(0 - KeepMessagesForDays)
        End Get
    End Property

    <JsonIgnore, BsonIgnore>
    Public ReadOnly Property DeleteSentItemsFrom As Date
        Get
            ' A retention of 0 gives a cutoff of now, so every sent item is older than the cutoff.
            Return Now.AddDays(0 - KeepSentItemsForDays)
        End Get
    End Property

    <Browsable(False)>
    <JsonIgnore, BsonIgnore>
    Public ReadOnly Property FirstMessageSourceId As String
        Get
            Try
                If MessageSources.Count > 0 Then
                    ' "First" means the first entry the Items enumeration yields; nothing here
                    ' sorts it. Any exception yields an empty id.
                    Return MessageSources.Items.FirstOrDefault().Value._id
                Else
                    Return ""
                End If
            Catch
                Return ""
            End Try
        End Get
    End Property

    <Browsable(False)>
    <JsonIgnore, BsonIgnore>
    Public ReadOnly Property FirstAutomationId As String
        Get
            Try
                If Automations.Count > 0 Then
                    Return Automations.Items.FirstOrDefault().Value._id
                Else
                    Return ""
                End If
            Catch
                Return ""
            End Try
        End Get
    End Property

    <JsonIgnore, BsonIgnore>
    Public ReadOnly Property DocumentRoot As String
        Get
            Try
                If strDocumentRoot.Length = 0 Then
                    ' Builds the path from Name: truncated to 250 characters, passed through
                    ' PrepareFileName with "_", then truncated to 50. It always ends in a
                    ' backslash. RenameDocumentRoot must use the same formula to find the same
                    ' folder.
                    strDocumentRoot = $"{LocalSettings.DataPath}{Truncate(PrepareFileName(Truncate(Name, 250), "_", False, False), 50)}\"
                    ' If CreateDirectory fails, the error is logged but the path is still cached
                    ' and returned, so callers may get a folder that does not exist.
                    If Not Directory.Exists(strDocumentRoot) Then
                        Try
                            Directory.CreateDirectory(strDocumentRoot)
                        Catch
                            SystemError("Solution.DocumentRoot", "")
                        End Try
                    End If
                End If
                Return strDocumentRoot
            Catch
                Return ""
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Maps a virtual path onto the document root by dropping everything up to and including the
    ''' first backslash. Example: for "D:\Inbox\Sub", the remainder "Inbox\Sub" is appended under
    ''' DocumentRoot.
    ''' </summary>
    Public ReadOnly Property DocumentRootFromVirtualPath(Path As String) As String
        Get
            Try
                If Not String.IsNullOrEmpty(Path) Then
                    Dim intDrive = Path.IndexOf("\")
                    Dim strFolder As String = ""
                    ' With no backslash, or with an empty or null Path, the whole virtual path
                    ' collapses to DocumentRoot itself.
                    If intDrive <> -1 Then
                        Dim strTemp As String = Path.Substring(intDrive + 1)
                        strFolder = TrimStartAndEndIfEqualTo(strTemp, "\")
                        Return $"{DocumentRoot}{AppendBackSlashIfMissing(strFolder)}"
                    Else
                        Return DocumentRoot
                    End If
                Else
                    Return DocumentRoot
                End If
            Catch
                Return ""
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Reverse mapping: a physical path under DocumentRoot becomes the drive label from
    ''' DriveFromPath plus the part below the root. Comparisons ignore case.
    ''' </summary>
    Public ReadOnly Property DocumentRootVirtualPath(Path As String) As String
        Get
            Try
                If Not String.IsNullOrEmpty(Path) Then
                    If Path.ToLower = DocumentRoot.ToLower Then
                        Return DriveFromPath(DocumentRoot)
                    ElseIf Path.ToLower.StartsWith(DocumentRoot.ToLower) Then
                        ' Example: root "C:\Data\Orders\" and path "C:\Data\Orders\In" leave the
                        ' remainder "In", which is appended after the drive label.
                        Return $"{DriveFromPath(DocumentRoot)}{AppendBackSlashIfMissing(Path.Substring(DocumentRoot.Length))}"
                    End If
                    ' Paths outside the document root are not rejected. They map to the bare drive
                    ' label, just like an empty path.
                    Return DriveFromPath(DocumentRoot)
                Else
                    Return DriveFromPath(DocumentRoot)
                End If
            Catch
                Return ""
            End Try
        End Get
    End Property

    <JsonIgnore, BsonIgnore>
    Public ReadOnly Property NameIsValid As Boolean
        Get
            Try
                ' Names are compared trimmed and lowercased. Empty or whitespace-only names and
                ' this reserved set are invalid. A Nothing Name throws and also yields False.
                Select Case Name.ToLower.Trim
                    Case "", "temp", "embeddedstore", "updates", "scriptpackages", "gatewaystore", "httpcache", "ebwebview", "backup", "oauth"
                        Return False
                End Select
                Return True
            Catch
                Return False
            End Try
        End Get
    End Property

    Public Function RenameDocumentRoot(NewSolutionName As String) As Boolean
        Try
            ' Uses the same truncation chain as DocumentRoot. The cached strDocumentRoot is not
            ' updated here, so DocumentRoot keeps returning the old path until it is cleared, for
            ' example by ClearForReload.
            Dim strNewPath = $"{LocalSettings.DataPath}{Truncate(PrepareFileName(Truncate(NewSolutionName, 250), "_", False, False), 50)}\"
            If Directory.Exists(DocumentRoot) Then
                ' Directory.Move throws if the target already exists. The empty Catch turns that
                ' into a False result.
                Directory.Move(DocumentRoot, strNewPath)
                Return True
            End If
        Catch
        End Try

        Return False
    End Function

    Public Function DeleteDocumentRoot() As Boolean
        Try
            ' Reading DocumentRoot creates the folder when the cache is empty, so it usually
            ' exists by the time it is checked. After deletion, the cached path stays set, and
            ' DocumentRoot will not recreate the folder until the cache is cleared.
            Dim strPath = DocumentRoot
            If strPath.Length > 0 AndAlso Directory.Exists(strPath) Then
                Directory.Delete(strPath, True)
                Return True
            End If
        Catch
        End Try

        Return False
    End Function

    <JsonIgnore, BsonIgnore>
    Public ReadOnly Property ExistingAzureAccountName As String
        Get
            Try
                ' Returns the account name from the first automation, in enumeration order, whose
                ' action list reports a non-empty one.
                For Each kvp In Automations.Items
                    Dim str As String = kvp.Value.ActionList.ExistingAzureAccountName
                    If str.Length > 0 Then Return str
                Next
                Return ""
            Catch
                Return ""
            End Try
        End Get
    End Property

    <JsonIgnore, BsonIgnore>
    Public ReadOnly Property ExistingAzureAccessKey As String
        Get
            Try
                For Each kvp In Automations.Items
                    Dim str As String = kvp.Value.ActionList.ExistingAzureAccessKey
                    If str.Length > 0 Then Return str
                Next
                Return ""
            Catch
                Return ""
            End Try
        End Get
    End Property

    ''' <summary>
    ''' True as soon as any automation's action list reports using the given custom-action library.
    ''' </summary>
    Public ReadOnly Property UsesCustomActionLibraryId(LibraryId As String) As Boolean
        Get
            Try
                For Each kvp In Automations.Items
                    If kvp.Value.ActionList.UsesCustomActionLibraryId(LibraryId) Then Return True
                Next
                Return False
            Catch
                Return False
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Fans the update out to every automation's action list. An exception in one automation stops
    ''' the remaining ones and is logged.
    ''' </summary>
    Public Sub CustomActionUpdated(LibraryId As String)
        Try
            For Each kvp In Automations.Items
                kvp.Value.ActionList.CustomActionUpdated(LibraryId)
            Next
        Catch
            SystemError("clsSolution.CustomActionUpdated", "")
        End Try
    End Sub

    <JsonIgnore, BsonIgnore>
    Public ReadOnly Property SummaryMarkdown As String
        Get
            ' Builds a Markdown report in three parts: the solution totals from Usage, then one
            ' row per message source, then one row per automation. Rows are ordered by
            ' DailyReportSortOrder.
            Try
                Dim mark As New System.Text.StringBuilder

                mark.AppendLine("| Messages                 | Value  |")
                mark.AppendLine("|:------------------------ | ------:|")
                mark.AppendLine($"| Messages In Today       | **{Usage.MessagesIn}** |")
                mark.AppendLine($"| Last Message In         | **{Usage.MessagesInLast.ToLocalTime.ToLongTimeString}** |")
                mark.AppendLine($"| Bytes In                | **{FormatFileSize(Usage.BytesIn)}** |")
                mark.AppendLine($"| Messages Out            | **{Usage.MessagesOut}** |")
                mark.AppendLine($"| Messages Started        | **{Usage.MessagesStarted}** |")
                mark.AppendLine($"| Messages Completed      | **{Usage.MessagesCompleted}** |")
                mark.AppendLine($"| Messages Failed         | **{Usage.MessagesFailed}** |")
                mark.AppendLine($"| Last Message Failed     | **{Usage.MessagesFailedLast.ToLocalTime.ToLongTimeString}** |")
                mark.AppendLine($"| Web Message Store Views | **{Usage.WebMessageStoreViewCount}** |")

                mark.AppendLine("")
                mark.AppendLine("### Message Sources")
                mark.AppendLine("| Name                | Details                    | Default Automation | Messages In | Bytes In    | Errors     | Last Error           |")
                mark.AppendLine("|:------------------- |:-------------------------- |:------------------ | -----------:| -----------:| ----------:|:-------------------- |")


                Dim listTemp As New List(Of String)

                For Each itmExisting In MessageSources.Items.Values
                    Select Case DailyReportSortOrder
                        Case 0   'Most msgs
                            ' Counts are zero-padded to 10 digits so text order equals numeric
                            ' order. 7 becomes "0000000007" and 42 becomes "0000000042". Ascending
                            ' Sort puts 7 first, and the Reverse below puts 42 first. The tab plus
                            ' id keeps equal counts distinct and lets the id be recovered.
                            listTemp.Add($"{itmExisting.ProcessInfo.MessagesToday.ToString("0000000000")}{vbTab}{itmExisting._id}")
                        Case 1  'Name
                            listTemp.Add($"{itmExisting.Name}{vbTab}{itmExisting._id}")
                        Case 2  'created date
                            ' Relies on the SQL-style date text sorting chronologically as a plain
                            ' string.
                            listTemp.Add($"{DateAndTimeStringSQLFormat(itmExisting.CreatedDate)}{vbTab}{itmExisting._id}")
                    End Select
                Next

                listTemp.Sort()
                ' Only the message-count order is reversed, giving busiest first. Name and
                ' created-date orders stay ascending.
                If DailyReportSortOrder = 0 Then listTemp.Reverse()

                For Each str As String In listTemp
                    ' Cuts the sort key away so that only the id after the tab remains for the
                    ' lookup. Ids that no longer resolve are skipped silently.
                    str = TrimAfter(str, vbTab)
                    Dim objSource = MessageSources.Item(str)
                    If objSource IsNot Nothing Then mark.AppendLine(objSource.StatusTableMarkdown)
                Next

                mark.AppendLine("")
                mark.AppendLine("### Automations")
                mark.AppendLine("| Name                | Actions | Messages Today | Queued | Processing | Errors | Last Error           |")
                mark.AppendLine("|:------------------- | -------:| --------------:| ------:| ----------:| ------:|:-------------------- |")

                listTemp.Clear()
                For Each itmExisting In Automations.Items.Values
                    Select Case DailyReportSortOrder
                        Case 0
                            listTemp.Add($"{itmExisting.ProcessInfo.MessagesToday.ToString("0000000000")}{vbTab}{itmExisting._id}")
                        Case 1
                            listTemp.Add($"{itmExisting.Name}{vbTab}{itmExisting._id}")
                        Case 2
                            listTemp.Add($"{DateAndTimeStringSQLFormat(itmExisting.CreatedDate)}{vbTab}{itmExisting._id}")
                    End Select
                Next
                listTemp.Sort()
                If DailyReportSortOrder = 0 Then listTemp.Reverse()

                For Each str As String In listTemp
                    str = TrimAfter(str, vbTab)
                    ' Same sort-then-lookup scheme as the sources, using the automations
                    ' collection's default indexer.
                    Dim objAutomation = Automations(str)
                    If objAutomation IsNot Nothing Then mark.AppendLine(objAutomation.StatusTableMarkdown)
                Next

                mark.AppendLine("")

                Return mark.ToString
            Catch ex As Exception
                ' On any failure the report body becomes the error description instead of
                ' Markdown.
                Return Err.Description
            End Try
        End Get
    End Property

    <JsonIgnore, BsonIgnore>
    Public ReadOnly Property OpenAPIJson As String
        Get
            ' Uses Chilkat's JsonObject with EmitCompact off, giving indented output. There is no
            ' Try here, so failures propagate to the caller, unlike most members in this class.
            Dim root As New JsonObject With {.EmitCompact = False}
            With root
                .AddStringAt(-1, "openapi", "3.1.0")

                Dim ob As New JsonObject
                With ob
                    .AddStringAt(-1, "title", Name)
                    .AddStringAt(-1, "contact.name", ContactName)
                    .AddStringAt(-1, "contact.email", ContactEmail)
                    .AddStringAt(-1, "version", "1.0.1")
                End With
                ' AddObjectCopyAt stores a copy, which is why ob can be reassigned afterwards
                ' without changing the "info" entry.
                .AddObjectCopyAt(-1, "info", ob)

                Dim arr As New JsonArray
                ob = New JsonObject
                With ob
                    .AddStringAt(-1, "url", LocalSettings.WebApiURL)
                    .AddStringAt(-1, "description", "Public API")
                End With
                ' Each server entry is copied into the array, so reusing ob for the local server
                ' below leaves this one intact.
                arr.AddObjectCopyAt(-1, ob)

                ob = New JsonObject
                With ob
                    .AddStringAt(-1, "url", LocalSettings.LocalApiURL(True))
                    .AddStringAt(-1, "description", "Local API")
                End With
                arr.AddObjectCopyAt(-1, ob)

                .AddArrayCopyAt(-1, "servers", arr)

                Return .Emit
            End With
        End Get
    End Property
    ''' <summary>
    ''' Returns Nothing or empty input as "". Text with no variable marker is returned untouched,
    ''' without creating the replacer. On error the original text is returned.
    ''' </summary>
    Public ReadOnly Property ReplaceSolutionConstants(data As String) As String
        Get
            Try

                If Not String.IsNullOrEmpty(data) Then
                    If data.ContainsVariable Then
                        If objFieldReplace Is Nothing Then objFieldReplace = New clsFieldReplacements(Nothing)
                        Return objFieldReplace.ReplaceSolutionConstants(Me, data, 0)
                    Else
                        Return data
                    End If
                Else
                    Return ""
                End If
            Catch
                Return data
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Lists, comma-separated, the names of other automations that contain a Call action targeting
    ''' ThisAutomation. Self-calls are ignored.
    ''' </summary>
    Public ReadOnly Property CalledAutomationNames(ThisAutomation As clsAutomation) As String
        Get
            Try
                Dim strResult As String = ""
                For Each objAutomation In Automations.Items.Values
                    If objAutomation._id <> ThisAutomation._id Then
                        For Each action In objAutomation.ActionList.List
                            If action.ClassName = "Call" Then
                                Dim objCall = TryCast(action.ActionObject, clsActionCallAutomation)
                                If objCall IsNot Nothing Then
                                    If objCall.AutomationId = ThisAutomation._id Then
                                        If strResult.Length > 0 Then strResult &= ", "
                                        strResult &= objAutomation.Name
                                        ' Stops scanning this caller's actions after the first
                                        ' match, so each calling automation is named once even if
                                        ' it calls several times.
                                        Exit For
                                    End If
                                End If
                            End If
                        Next
                    End If
                Next
                Return strResult
            Catch
                Return ""
            End Try
        End Get
    End Property

    <JsonIgnore, BsonIgnore>
    Public ReadOnly Property CalledAutomationIds As List(Of String)
        Get
            Try
                Dim listResults As New List(Of String)
                For Each objAutomation In Automations.Items.Values
                    For Each action In objAutomation.ActionList.List
                        If action.ClassName = "Call" Then
                            Dim objCall = TryCast(action.ActionObject, clsActionCallAutomation)
                            If objCall IsNot Nothing Then
                                If Not listResults.Contains(objCall.AutomationId) Then listResults.Add(objCall.AutomationId)
                            End If
                        End If
                    Next
                Next
                Return listResults
            Catch
                Return Nothing
            End Try
        End Get
    End Property


    ''' <summary>Check if automation is called by any other automations in the same solution</summary>
    Public ReadOnly Property IsCalledAutomation(ThisAutomation As clsAutomation) As Boolean
        Get
            Try
                Dim listResults As New List(Of String)
                For Each objAutomation In Automations.Items.Values
                    If objAutomation._id <> ThisAutomation._id Then
                        For Each action In objAutomation.ActionList.List
                            If action.ClassName = "Call" Then
                                Dim objCall = TryCast(action.ActionObject, clsActionCallAutomation)
                                If objCall IsNot Nothing Then
                                    If objCall.AutomationId = ThisAutomation._id Then Return True
                                End If
                            End If
                        Next
                    End If
                Next
                Return False
            Catch
                Return False
            End Try
        End Get
    End Property


    ''' <summary>
    ''' Returns the first enabled automation, in enumeration order, with an incoming pattern that
    ''' EmailAddress matches. When the solution itself is disabled, it always returns Nothing.
    ''' </summary>
    Public ReadOnly Property FindAutomationForIncomingEmail(EmailAddress As String) As clsAutomation
        Get
            Try
                If Enabled Then
                    For Each itm In Automations.Items.Values
                        If itm.Enabled AndAlso Not String.IsNullOrEmpty(itm.SMTPEmailAddresses) Then
                            For Each add In itm.SMTPIncomingAddresses
                                ' VB Like treats * ? # and [...] in each stored address as
                                ' wildcards, so "*@example.com" matches any sender at that domain.
                                ' Case sensitivity follows the file's Option Compare setting.
                                If EmailAddress Like add Then
                                    Return itm
                                End If
                            Next
                        End If
                    Next
                End If
                Return Nothing
            Catch
                Return Nothing
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Callers must invoke this after changing Set actions. Otherwise GlobalVariableNamesList and
    ''' HasGlobalVariableName keep serving the old cached names.
    ''' </summary>
    Public Sub AutomationsChanged()
        blnGlobalVariablesNeedsRefresh = True
    End Sub

    ''' <summary>
    ''' Merges solution constants with the global constants from LocalSettings. Duplicates are
    ''' removed on the final string, case-sensitively and after any enclosing, and the result is
    ''' sorted.
    ''' </summary>
    Public ReadOnly Property ConstantsList(Optional AddEnclosings As Boolean = False) As List(Of String)
        Get
            Try
                Dim listResult As New List(Of String)
                For Each itm In Constants.Items
                    Dim str = itm.Value.Name.Trim
                    If AddEnclosings Then str = $"{ReplaceEncloseStart}{str}{ReplaceEncloseEnd}"
                    If Not listResult.Contains(str) Then listResult.Add(str)
                Next
                For Each itm In LocalSettings.Settings.Constants.Items
                    Dim str = itm.Value.Name.Trim
                    If AddEnclosings Then str = $"{ReplaceEncloseStart}{str}{ReplaceEncloseEnd}"
                    If Not listResult.Contains(str) Then listResult.Add(str)
                Next
                listResult.Sort()
                Return listResult
            Catch
                Return New List(Of String)
            End Try
        End Get
    End Property

    Public ReadOnly Property GlobalVariableNamesList(Optional AddEnclosings As Boolean = False) As List(Of String)
        Get
            Try
                ' Rebuilds on first use or after AutomationsChanged. The stored values already
                ' carry the enclosing markers.
                If listGlobalVariableNames Is Nothing Or blnGlobalVariablesNeedsRefresh Then CreateGlobalVariablesList()

                'Build list
                If AddEnclosings Then
                    Return listGlobalVariableNames.Values.ToList
                Else
                    Dim listResult As New List(Of String)
                    For Each str As String In listGlobalVariableNames.Values
                        ' Without enclosings, the markers are stripped from each cached value.
                        ' This returns the name in its first-seen spelling.
                        listResult.Add(str.RemoveEnclosings(ReplaceEncloseStart, ReplaceEncloseEnd))
                    Next
                    Return listResult
                End If
            Catch
                Return New List(Of String)
            End Try
        End Get
    End Property

    Private Function CreateGlobalVariablesList() As Boolean
        Try
            ' The flag is cleared before the scan, so an AutomationsChanged call that arrives
            ' during the rebuild still triggers another rebuild later.
            blnGlobalVariablesNeedsRefresh = False
            If listGlobalVariableNames Is Nothing Then
                listGlobalVariableNames = New ConcurrentDictionary(Of String, String)
            Else
                listGlobalVariableNames.Clear()
            End If

            'Find ALL global variable names that aren't already in the list
            For Each objAutomation In Automations.Items.Values
                For Each objAction As clsAction In objAutomation.ActionList.List
                    ' Only enabled Set actions flagged IsGlobal contribute. If TryCast yields
                    ' Nothing, the next line throws, the method returns False, and the names
                    ' gathered so far remain.
                    If objAction.ClassName = "Set" And objAction.Enabled Then
                        Dim objSet = TryCast(objAction.ActionObject, clsActionSet)
                        If objSet.IsGlobal Then
                            Dim str As String = objSet.Name.Trim
                            If str.Length > 0 Then
                                ' Lowercase keys make "Total" and "total" one entry, and whichever
                                ' spelling is met first is kept.
                                Dim strKey = str.ToLower
                                If Not listGlobalVariableNames.ContainsKey(strKey) Then
                                    listGlobalVariableNames.TryAdd(strKey, $"{ReplaceEncloseStart}{str}{ReplaceEncloseEnd}")
                                End If
                            End If
                        End If
                    End If
                Next
            Next
            Return True
        Catch
            Return False
        End Try
    End Function

    Public ReadOnly Property HasGlobalVariableName(Name As String) As Boolean
        Get
            Try
                ' Normalized the same way as the dictionary keys, trimmed and lowercased, so
                ' lookups ignore case and padding.
                Name = Name.Trim.ToLower
                If listGlobalVariableNames Is Nothing Or blnGlobalVariablesNeedsRefresh Then CreateGlobalVariablesList()
                If listGlobalVariableNames.ContainsKey(Name) Then Return True
                Return False
            Catch
                Return False
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Scans the live actions instead of the cache. A global Set action with the same name counts
    ''' only if its id differs from ActionId, so the action being edited never matches itself.
    ''' </summary>
    Public ReadOnly Property HasGlobalVariableNameElsewhere(Name As String, ActionId As String) As Boolean
        Get
            Try
                Name = Name.ToLower.Trim
                For Each objAutomation In Automations.Items.Values
                    For Each objAction As clsAction In objAutomation.ActionList.List
                        If objAction.ClassName = "Set" And objAction.Enabled Then
                            Dim objSet = TryCast(objAction.ActionObject, clsActionSet)
                            If objSet.IsGlobal Then
                                If Name = objSet.Name.ToLower.Trim Then
                                    If objSet._id <> ActionId Then Return True
                                End If
                            End If
                        End If
                    Next
                Next
                Return False
            Catch
                Return False
            End Try
        End Get
    End Property

    <JsonIgnore, BsonIgnore>
    Public ReadOnly Property LastChangedDate As Date
        Get
            Try
                ' Starts at Date's default minimum and keeps the latest edit date among
                ' automations, sources and the solution itself. On error it falls back to the
                ' solution's own LastEditedDate.
                Dim TimeLastUpdated As Date
                For Each objAutomation In Automations.Items.Values
                    If objAutomation.LastEditedDate > TimeLastUpdated Then TimeLastUpdated = objAutomation.LastEditedDate
                Next
                For Each objSource In MessageSources.Items.Values
                    If objSource.LastEditedDate > TimeLastUpdated Then TimeLastUpdated = objSource.LastEditedDate
                Next
                If LastEditedDate > TimeLastUpdated Then TimeLastUpdated = LastEditedDate
                Return TimeLastUpdated
            Catch
                Return LastEditedDate
            End Try
        End Get
    End Property

    Public Function CreateCopy() As clsSolution
        Try
            ' The JSON round trip copies Name, settings and Constants. The constructor supplies
            ' empty source and automation collections, which are filled below. Because Name is
            ' kept, the copy resolves to the same DocumentRoot until it is renamed.
            Dim objCopy = JsonConvert.DeserializeObject(Of clsSolution)(Me.ToString)
            objCopy._id = UniqueKey

            Dim objOldAutomation As clsAutomation
            Dim objOldMessageSource As clsMessageSource
            Dim objNewAutomation As clsAutomation
            Dim objNewMessageSource As clsMessageSource
            Dim strOldAutomationId As String

            'Create new message sources
            Dim listTranslationIds As New List(Of clsKeyValuePair)
            For Each objOldMessageSource In MessageSources.Items.Values
                ' Each source is cloned through its own JSON and gets a new id. Its AutomationId
                ' still points at the original automation until the remapping loop below.
                objNewMessageSource = JsonConvert.DeserializeObject(Of clsMessageSource)(objOldMessageSource.ToString)
                objNewMessageSource._id = UniqueKey
                objNewMessageSource.SetSolution(objCopy)
                objCopy.MessageSources.Add(objNewMessageSource)
            Next

            'Create new automations
            For Each objOldAutomation In Automations.Items.Values
                objNewAutomation = JsonConvert.DeserializeObject(Of clsAutomation)(objOldAutomation.ToString)
                strOldAutomationId = objNewAutomation._id
                objNewAutomation._id = UniqueKey
                ' Records each old-to-new automation id pair. The three remapping passes below
                ' depend on this table being complete first.
                listTranslationIds.Add(New clsKeyValuePair(strOldAutomationId, objNewAutomation._id))
                objNewAutomation.SetSolution(objCopy)
                objCopy.Automations.Add(objNewAutomation)
            Next

            'Update sources to use new automation Id's
            For Each objSource In objCopy.MessageSources.Items.Values
                For Each pair As clsKeyValuePair In listTranslationIds
                    ' Sources pointing at an automation outside this solution find no pair and
                    ' keep their original AutomationId.
                    If objSource.AutomationId = pair.Name Then
                        objSource.AutomationId = pair.Value
                        Exit For
                    End If
                Next
            Next

            'Update automations to use new automation Id's
            For Each objAutomation In objCopy.Automations.Items.Values
                For Each action As clsAction In objAutomation.ActionList.List
                    Select Case action.ClassName
                        ' Call targets inside the solution are redirected to the copied
                        ' automations, so the copy never calls into the original.
                        Case "Call"
                            Dim objcall = TryCast(action.ActionObject, clsActionCallAutomation)
                            If objcall IsNot Nothing Then
                                For Each pair As clsKeyValuePair In listTranslationIds
                                    If objcall.AutomationId = pair.Name Then
                                        objcall.AutomationId = pair.Value
                                        Exit For
                                    End If
                                Next
                            End If

                        Case "OnError"
                            Dim objError = TryCast(action.ActionObject, clsActionOnError)
                            If objError IsNot Nothing Then
                                ' Empty or missing OnError targets are skipped. Non-empty ones are
                                ' remapped the same way as Call targets.
                                If Not String.IsNullOrEmpty(objError.PassToAutomationID) Then
                                    For Each pair As clsKeyValuePair In listTranslationIds
                                        If objError.PassToAutomationID = pair.Name Then
                                            objError.PassToAutomationID = pair.Value
                                            Exit For
                                        End If
                                    Next
                                End If
                            End If
                    End Select
                Next
            Next

            Return objCopy
        Catch
            SystemError("clsSolution.CreateCopy", "")
            Return Nothing
        End Try
    End Function

    Public ReadOnly Property ContainsPropertyValue(SearchText As String) As Boolean
        Get
            Try
                ' Searches only the serialized JSON, so text found solely inside sources,
                ' automations or other ignored members is not matched.
                Return Me.ToString.JsonContainsPropertyValue(SearchText)
            Catch
                Return False
            End Try
        End Get
    End Property

    Public Overrides Function ToString() As String
        ' The JSON here excludes every JsonIgnore member and is the basis for CreateCopy and
        ' ContainsPropertyValue.
        Return JsonConvert.SerializeObject(Me, JsonSettings)
    End Function

End Class
