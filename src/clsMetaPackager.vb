' Packages one solution into a single password-protected LiteDB file and reads it back. Export
' deletes any existing file, then writes the solution, its message sources and automations, and
' only the custom actions the solution uses, each type to its own collection. Import and
' ImportCustomActions reopen the file and rebuild the objects, relinking message sources and
' automations to the solution through SolutionId. Each public call sets strFilePath, which
' ConnectionString reads, so every private load and save uses the path from the latest public
' call.
Imports LiteDB
Imports Newtonsoft.Json

Public Class clsMetaPackager

    ''' <summary>
    ''' Holds the text of the latest failure and is never cleared on success, so check the return
    ''' value before reading LastError.
    ''' </summary>
    Private strLastError As String = ""
    Public ReadOnly Property LastError As String
        Get
            Return strLastError
        End Get
    End Property
    Private strFilePath As String = ""
    Public Sub New()
        ' These settings change the process-wide BsonMapper.Global, not just this instance, so
        ' empty strings and surrounding whitespace survive a round trip for all LiteDB users.
        LiteDB.BsonMapper.Global.EmptyStringToNull = False
        LiteDB.BsonMapper.Global.TrimWhitespace = False
    End Sub
    Public Function Import(ByVal FilePath As String) As clsSolution
        Try
            If String.IsNullOrEmpty(FilePath) Then
                strLastError = "No file path"
                Return Nothing
            Else
                ' Stored in the field because ConnectionString and the private loaders read the
                ' path from here rather than taking it as a parameter.
                strFilePath = FilePath
            End If
            If Not strFilePath.CheckFileExists() Then
                strLastError = "File does not exist"
                Return Nothing
            End If
            Return LoadSolution()

        Catch ex As Exception
            ExportError("Import")
            Return Nothing
        End Try
    End Function
    Public Function ImportCustomActions(ByVal FilePath As String) As clsCustomActions
        Try
            If String.IsNullOrEmpty(FilePath) Then
                strLastError = "No file path"
                Return Nothing
            Else
                strFilePath = FilePath
            End If
            If Not strFilePath.CheckFileExists() Then
                strLastError = "File does not exist"
                Return Nothing
            End If
            Return LoadCustomActions()

        Catch ex As Exception
            ExportError("ImportCustomActions")
            Return Nothing
        End Try
    End Function

    Public Function Export(ByVal ThisSolution As clsSolution, ByVal CustomActions As clsCustomActions, ByVal FilePath As String) As Boolean
        Try
            If String.IsNullOrEmpty(FilePath) Then
                strLastError = "No file path"
                Return False
            Else
                strFilePath = FilePath
            End If
            ' Deleting the old file first means the package holds only this export, with nothing
            ' left from earlier ones.
            If strFilePath.CheckFileExists Then strFilePath.KillFile()
            ' If the solution save fails, nothing else is written and False is returned. Failures
            ' in the later saves show only in LastError, and the method still returns True.
            If SaveSolution(ThisSolution, "Solutions") Then
                For Each KVP As KeyValuePair(Of String, clsMessageSource) In ThisSolution.MessageSources.Items
                    SaveMessageSource(KVP.Value, "MessageSources")
                Next
                For Each KVP As KeyValuePair(Of String, clsAutomation) In ThisSolution.Automations.Items
                    SaveAutomation(KVP.Value)
                Next
                For Each KVP As KeyValuePair(Of String, clsActionCustom) In CustomActions.Items
                    ' Skips library actions whose _id the solution does not use, so unrelated
                    ' custom actions stay out of the package.
                    If ThisSolution.UsesCustomActionLibraryId(KVP.Value._id) Then
                        SaveCustomAction(KVP.Value)
                    End If
                Next
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            ExportError("Export")
            Return False
        End Try
    End Function
    Private ReadOnly Property ConnectionString As String
        Get
            ' Every package file is opened with the same fixed password, combined with the current
            ' strFilePath.
            Return String.Format("Filename={0};Password=ta5solutionpackage", strFilePath)
        End Get
    End Property

    Private Function LoadCustomActions() As clsCustomActions
        Try
            Dim _Return As New clsCustomActions
            ' Using disposes the database and releases the file once reading ends.
            Using DB As New LiteDatabase(ConnectionString)
                Dim _ActionsList = DB.GetCollection(Of clsActionCustom)("CustomActions").FindAll()
                For Each _Action In _ActionsList
                    ' Add refuses duplicate ids, so if an _id repeats, the first one read is kept.
                    _Return.Add(_Action)
                Next
            End Using
            Return _Return
        Catch ex As Exception
            ExportError("LoadCustomActions")
            Return Nothing
        End Try
    End Function

    Private Function LoadSolution() As clsSolution
        Try
            Using DB As New LiteDatabase(ConnectionString)
                Dim _SolutionList = DB.GetCollection(Of clsSolution)("Solutions").FindAll()
                ' Only the first stored solution is used. A file with none returns Nothing and
                ' leaves LastError unchanged.
                If _SolutionList.Count > 0 Then
                    Dim _ThisSolution = _SolutionList.First
                    ' Both loaders run while the database is still open and attach only rows whose
                    ' SolutionId equals this solution's _id.
                    LoadAutomations(DB, _ThisSolution)
                    LoadMessageSources(DB, _ThisSolution)
                    Return _ThisSolution
                End If
            End Using
            Return Nothing
        Catch ex As Exception
            ExportError("LoadSolution")
            Return Nothing
        End Try
    End Function
    Private Sub LoadMessageSources(ByVal DB As LiteDatabase, ByVal ThisSolution As clsSolution)
        Try
            ThisSolution.MessageSources.Clear()
            ' A skip of 0 and a limit of Int32.MaxValue return every match; SaveMessageSource
            ' indexes SolutionId for this lookup.
            Dim _MessageSourceList = DB.GetCollection(Of clsMessageSource)("MessageSources").Find(Query.EQ("SolutionId", ThisSolution._id), 0, Int32.MaxValue)
            For Each messagesource In _MessageSourceList
                messagesource.SetSolution(ThisSolution)
                ' Runtime state is reset so imported sources start fresh: no process info and not
                ' paused.
                messagesource.ProcessInfo.Clear()
                messagesource.Paused = False
                messagesource.PausedForDay = False
                If messagesource.Schedule IsNot Nothing Then
                    ' Setting both timestamps a day back makes the last check appear to have run a
                    ' day ago.
                    messagesource.Schedule.LastCheckStarted = Now.AddDays(-1)
                    messagesource.Schedule.LastCheckCompleted = Now.AddDays(-1)
                End If
                ThisSolution.MessageSources.Add(messagesource)
            Next
        Catch ex As Exception
            ExportError("LoadMessageSources")
            ' Rethrowing lets LoadSolution's handler also run. That handler overwrites LastError
            ' with its own context and returns Nothing.
            Throw
        End Try
    End Sub
    Private Sub LoadAutomations(ByVal DB As LiteDatabase, ByVal ThisSolution As clsSolution)
        Try
            ThisSolution.Automations.Clear()
            Dim _AutomationsList = DB.GetCollection(Of clsAutomation)("Automations").Find(Query.EQ("SolutionId", ThisSolution._id), 0, Int32.MaxValue)
            For Each automation In _AutomationsList
                automation.SetSolution(ThisSolution)
                automation.ProcessInfo.Clear()
                ThisSolution.Automations.Add(automation)
            Next


        Catch ex As Exception
            ExportError("LoadAutomations")
            Throw
        End Try
    End Sub
    Private Function SaveSolution(ByVal ThisSolution As clsSolution, Optional CollectionName As String = "Solutions") As Boolean
        Try
            Using DB As New LiteDatabase(ConnectionString)
                Dim _Collection = DB.GetCollection(Of clsSolution)(CollectionName)
                ' Update returns False when no document has this _id, so Insert runs. On a freshly
                ' deleted file, every save inserts.
                If Not _Collection.Update(ThisSolution) Then
                    _Collection.Insert(ThisSolution)
                End If
                Return True
            End Using
        Catch ex As Exception
            ExportError("SaveSolution")
            Return False
        End Try
    End Function
    Private Function SaveAutomation(ByVal ThisAutomation As clsAutomation, Optional CollectionName As String = "Automations") As Boolean
        Try
            Using DB As New LiteDatabase(ConnectionString)
                Dim _Collection = DB.GetCollection(Of clsAutomation)(CollectionName)
                ' Indexes SolutionId, the field the import queries filter on.
                _Collection.EnsureIndex("SolutionId")
                If Not _Collection.Update(ThisAutomation) Then
                    _Collection.Insert(ThisAutomation)
                End If
                Return True
            End Using
        Catch ex As Exception
            ExportError("SaveAutomation")
            Return False
        End Try
    End Function

    Private Function SaveCustomAction(ByVal ThisAction As clsActionCustom) As Boolean
        Try
            Using DB As New LiteDatabase(ConnectionString)
                Dim _StringVersion = ThisAction.ToString
                Dim _Collection = DB.GetCollection(Of clsActionCustom)("CustomActions")
                ' Upsert updates the document with this _id or inserts it when none exists.
                _Collection.Upsert(ThisAction)
                Return True
            End Using
        Catch ex As Exception
            ExportError("SaveCustomAction")
            Return False
        End Try
    End Function
    Private Function SaveMessageSource(ByVal ThisMessageSource As clsMessageSource, Optional CollectionName As String = "MessageSources") As Boolean
        Try
            Using DB As New LiteDatabase(ConnectionString)
                Dim _Collection = DB.GetCollection(Of clsMessageSource)(CollectionName)
                _Collection.EnsureIndex("SolutionId")
                If Not _Collection.Update(ThisMessageSource) Then
                    _Collection.Insert(ThisMessageSource)
                End If
                Return True
            End Using
        Catch ex As Exception
            ExportError("SaveMessageSource")
            Return False
        End Try
    End Function

    Private Sub ExportError(ByVal FromProc As String)
        ' Produces text such as "<error text> From clsMetaExport.Import". It relies on the VB Err
        ' object, which the Catch block fills from the caught exception.
        strLastError = String.Format("{0} From clsMetaExport.{1}", Err.Description, FromProc)
    End Sub
End Class
