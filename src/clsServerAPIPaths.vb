' Keeps a thread-safe map from normalized friendly path strings to API path records, and persists
' that map as JSON in a cache file under the data path. Each record holds an instance id, a
' message source id and a page name. The constructor creates the file's directory if needed and
' loads the cache. Add, Delete and DeleteMessageSource set a dirty flag that Save checks before
' writing. Every lookup, add and delete first passes the key through PreparePath, so keys that
' differ only in case, slash direction, doubled slashes or outer slashes reach the same entry.
' Each record works out its TAID on first read and caches it until one of its ids changes.
Imports System.Collections.Concurrent
Imports Newtonsoft.Json
Public Class clsServerAPIPath

    ''' <summary>
    ''' Cached TAID. An empty value means it has not been computed yet, and the InstanceId and
    ''' MessageSourceId setters clear it.
    ''' </summary>
    Private strTAID As String = ""
    Private strInstanceId As String = ""
    Private strMessageSourceId As String = ""
    Private blnLocal As Boolean ' Allows paths to be set to localhost service

    Public Sub New(IsLocal As Boolean)
        Me.blnLocal = IsLocal
        ' Stamped in UTC at construction. Load then overwrites it with the persisted value.
        Me.DateCreated = Now.ToUniversalTime
    End Sub

    Public Property InstanceId As String
        Get
            Return strInstanceId
        End Get
        Set(value As String)
            ' Only a real change clears the cached TAID, so assigning the same id again keeps the
            ' value already computed.
            If strInstanceId <> value Then
                strInstanceId = value
                strTAID = ""
            End If
        End Set
    End Property

    Public Property MessageSourceId As String
        Get
            Return strMessageSourceId
        End Get
        Set(value As String)
            If strMessageSourceId <> value Then
                strMessageSourceId = value
                strTAID = ""
            End If
        End Set
    End Property

    Public Property PageName As String = "addmessage"
    Public Property Path As String

    Public Property DateCreated As Date

    ''' <summary>
    ''' TAID is derived from other values, so it is not persisted and is recomputed after a load.
    ''' </summary>
    <JsonIgnore>
    Public ReadOnly Property TAID As String
        Get
            ' Computed whenever the cache is empty. Non-local records look it up from the settings
            ' by message source id and instance id. Local records use the message source id
            ' itself. An empty lookup result is tried again on the next read.
            If strTAID.Length = 0 Then
                If blnLocal = False Then
                    strTAID = TGlobals.LocalSettings.WebApiTaId(MessageSourceId, InstanceId)
                Else
                    strTAID = MessageSourceId
                End If
            End If
            Return strTAID
        End Get
    End Property

    <JsonIgnore>
    Public ReadOnly Property TAPath As String
        Get
            ' For example, PageName "addmessage" and TAID "abc" give "addmessage?taid=abc".
            Return $"{PageName}?taid={TAID}"
        End Get
    End Property

End Class

Public Class clsServerAPIPaths

    ''' <summary>
    ''' Default indexer. It returns Nothing for a null or empty key, for a key that normalizes to
    ''' empty, for an unknown key, and when any exception is swallowed.
    ''' </summary>
    Default Public ReadOnly Property APIPath(FriendlyPath As String) As clsServerAPIPath
        Get
            Try
                If String.IsNullOrEmpty(FriendlyPath) = False Then
                    Dim FoundPath As clsServerAPIPath = Nothing
                    FriendlyPath = PreparePath(FriendlyPath)
                    If FriendlyPath.Length > 0 Then
                        If Me.Paths.TryGetValue(FriendlyPath, FoundPath) Then
                            Return FoundPath
                        End If
                    End If
                End If
            Catch
            End Try
            Return Nothing
        End Get
    End Property


    ''' <summary>
    ''' Needs a non-empty FriendlyPath and InstanceId, while MessageSourceId may be empty. Returns
    ''' the stored record, or Nothing when the input is rejected or the path normalizes to empty.
    ''' </summary>
    Public Function Add(InstanceId As String, MessageSourceId As String, FriendlyPath As String, Optional PageName As String = "addmessage") As clsServerAPIPath
        ' Existing APIPath for the corresponding path will be overwritten
        Try
            If String.IsNullOrEmpty(FriendlyPath) = False And String.IsNullOrEmpty(InstanceId) = False Then
                FriendlyPath = PreparePath(FriendlyPath)
                If FriendlyPath.Length > 0 Then
                    ' The new record takes the collection's local flag, which decides how its TAID
                    ' is resolved.
                    Dim APIPath As New clsServerAPIPath(blnLocal)
                    APIPath.InstanceId = InstanceId
                    APIPath.MessageSourceId = MessageSourceId
                    APIPath.Path = FriendlyPath
                    APIPath.PageName = PageName
                    If FriendlyPath.Length > 0 Then
                        If Paths.ContainsKey(FriendlyPath) Then
                            Paths(FriendlyPath) = APIPath
                        Else
                            Paths.TryAdd(FriendlyPath, APIPath)
                        End If
                        ' Marks the map as changed so the next Save writes it.
                        blnUpdated = True
                    End If
                    Return APIPath
                End If
            End If
        Catch
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Removes the entry under the normalized key. The dirty flag is set only when an entry was
    ''' actually removed.
    ''' </summary>
    Public Sub Delete(FriendlyPath As String)
        Try
            If String.IsNullOrEmpty(FriendlyPath) = False Then
                FriendlyPath = PreparePath(FriendlyPath)
                If FriendlyPath.Length > 0 Then
                    Dim APIPath As clsServerAPIPath = Nothing
                    If Paths.TryRemove(FriendlyPath, APIPath) Then
                        blnUpdated = True
                    End If
                End If
            End If
        Catch
        End Try
    End Sub

    Public Sub DeleteMessageSource(Id As String)
        Try
            ' Matching records are collected first and deleted in a second pass, not during the
            ' scan of Values. If nothing matches, Found stays Nothing and the dirty flag is left
            ' untouched.
            Dim Found As List(Of clsServerAPIPath) = Nothing
            For Each Path As clsServerAPIPath In Paths.Values
                If Path.MessageSourceId = Id Then
                    If Found Is Nothing Then Found = New List(Of clsServerAPIPath)
                    Found.Add(Path)
                End If
            Next
            If Found IsNot Nothing Then
                For Each Path In Found
                    ' Each record's Path is already in normalized form, so Delete finds it under
                    ' the same key.
                    Me.Delete(Path.Path)
                Next
            End If
        Catch
        End Try
    End Sub

    Public Sub New(Optional IsLocal As Boolean = False)
        ' No separator is inserted between DataPath and the file name.
        CacheFileName = $"{TGlobals.LocalSettings.DataPath}APIPaths.json"
        CacheFileName.CheckDirectoryExistsOrCreate(False)
        ' An empty map exists before Load runs, so the collection stays usable if reading the file
        ' throws.
        Me.Paths = New ConcurrentDictionary(Of String, clsServerAPIPath)
        ' Set before Load because Load builds every record with this flag.
        blnLocal = IsLocal
        Load()
    End Sub

    Private Sub Load()
        Try
            Dim json As String = ReadFileToString(CacheFileName)
            ' Empty file content gives an empty map. Unparsable JSON is caught below and also
            ' gives an empty map.
            If json.Length > 0 Then
                Try
                    Me.Paths = JsonConvert.DeserializeObject(Of ConcurrentDictionary(Of String, clsServerAPIPath))(json)
                    ' Loaded paths are rebuilt with the collection's local flag.
                    For Each Key As String In Me.Paths.Keys
                        Dim Loaded As clsServerAPIPath = Me.Paths(Key)
                        Dim APIPath As New clsServerAPIPath(blnLocal)
                        APIPath.InstanceId = Loaded.InstanceId
                        APIPath.MessageSourceId = Loaded.MessageSourceId
                        APIPath.Path = Loaded.Path
                        APIPath.PageName = Loaded.PageName
                        ' Copying DateCreated last replaces the constructor's fresh timestamp with
                        ' the stored creation time. Setting the ids through their setters leaves
                        ' TAID to be recomputed.
                        APIPath.DateCreated = Loaded.DateCreated
                        Me.Paths(Key) = APIPath
                    Next
                Catch
                    ' A bad cache is discarded. The dirty flag stays false, so nothing is written
                    ' back until something changes.
                    Me.Paths = New ConcurrentDictionary(Of String, clsServerAPIPath)
                End Try
            Else
                Me.Paths = New ConcurrentDictionary(Of String, clsServerAPIPath)
            End If
        Catch
            TGlobals.SystemError("clsServerAPIPaths.Load", "")
        End Try
    End Sub

    Public Sub Save()
        Try
            ' Writes only when something changed. If the write throws, the flag is not cleared, so
            ' a later Save tries again.
            If blnUpdated Then
                WriteTextFile(JsonConvert.SerializeObject(Me.Paths, TGlobals.JsonSettings), CacheFileName, False)
                blnUpdated = False
            End If
        Catch
            TGlobals.SystemError("clsServerAPIPaths.Save", "")
        End Try
    End Sub

    ''' <summary>
    ''' Trace for " /API\Orders//New/ ": lowercasing, trimming and turning backslashes into forward
    ''' slashes give "/api/orders//new/". Collapsing "//" then gives "/api/orders/new/", before
    ''' TrimStartAndEndIfEqualTo is applied. Null or empty input returns "".
    ''' </summary>
    Public ReadOnly Property PreparePath(Path As String) As String
        Get
            If String.IsNullOrEmpty(Path) = False Then
                Path = Path.ToLower.Trim.Replace("\", "/")
                Path = Path.Replace("//", "/")
                Path = Path.TrimStartAndEndIfEqualTo("/")
                Return Path
            Else
                Return ""
            End If
        End Get
    End Property


    ''' <summary>
    ''' Keyed by normalized path. Load replaces the whole dictionary.
    ''' </summary>
    Private Paths As ConcurrentDictionary(Of String, clsServerAPIPath)
    Private ReadOnly CacheFileName As String = ""
    Private blnUpdated As Boolean
    ''' <summary>
    ''' Passed to every record that Add and Load create.
    ''' </summary>
    Private blnLocal As Boolean

End Class
