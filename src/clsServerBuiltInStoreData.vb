' Serves requests against embedded LiteDB database files kept in the store folder. It covers
' document collections (upsert, update, delete, get, SQL, listing and dropping collections),
' file-storage collections (upload, download, info, list, delete), listing and deleting whole
' databases, and purging expired key value records. BuiltInStore and BuiltInStoreFiles each
' validate the database and collection names and lower-case the operation. They then answer the
' database-level operations without opening a database, or else open one LiteDatabase for the call
' inside a Using block and dispatch on the operation. Outcomes go back in a
' clsServerBuiltInStoreDataResult whose AssignValue, Log, ErrorMessage and RecordsAffected the
' caller reads, so most failures arrive as text rather than exceptions. A knowledge search object
' and its cache are kept on the instance: kbsearch creates the search lazily, and updates, deletes
' and drops clear both for the affected collection name.
Imports ThinkAutomationCoreClasses.TGlobals
Imports LiteDB
Imports ThinkAutomationCoreClasses.TLogs
Imports ThinkAutomationCoreClasses.TStrings
Imports ThinkAutomationCoreClasses.TJson
Imports Chilkat
Imports Newtonsoft.Json
Imports System.IO

''' <summary>
''' Keeps no database open between calls; each method that needs a database opens and disposes its
''' own LiteDatabase, so an instance only carries the knowledge search and cache references.
''' </summary>
Public Class clsServerBuiltInStoreData
    ''' <summary>
    ''' Created on the first kbsearch request in BuiltInStore if nothing was assigned through
    ''' KnowledgeSearch, then reused by later calls on the same instance.
    ''' </summary>
    Private objKnowledgeSearch As clsKnowledgeStoreSearch
    ''' <summary>
    ''' Handed to the knowledge search when BuiltInStore creates it, and cleared per collection by
    ''' KnowledgeBaseClearCache; it stays Nothing unless set through the constructor or the
    ''' property.
    ''' </summary>
    Private objKnowledgeSearchCache As clsKnowledgeStoreCache
    Public Property KnowledgeSearch() As clsKnowledgeStoreSearch
        Get
            Return objKnowledgeSearch
        End Get
        Set(ByVal value As clsKnowledgeStoreSearch)
            objKnowledgeSearch = value
        End Set
    End Property

    Public Property KnowledgeSearchCache() As clsKnowledgeStoreCache
        Get
            Return objKnowledgeSearchCache
        End Get
        Set(ByVal value As clsKnowledgeStoreCache)
            objKnowledgeSearchCache = value
        End Set
    End Property

    ''' <summary>
    ''' Passing no cache leaves KnowledgeSearchCache as Nothing, in which case
    ''' KnowledgeBaseClearCache only calls the search object's ClearCacheForUpdate.
    ''' </summary>
    Public Sub New(Optional ByVal UseKnowledgeCache As clsKnowledgeStoreCache = Nothing)
        If UseKnowledgeCache IsNot Nothing Then KnowledgeSearchCache = UseKnowledgeCache
    End Sub

    ''' <summary>
    ''' Builds the database list from the .db entries in the store folder of a fresh
    ''' clsActionBuiltInStore, removing the extension and sorting the names. Any exception yields an
    ''' empty list, so a caller cannot tell a failure from an empty folder.
    ''' </summary>
    Public Function GetDatabases() As List(Of String)
        Try
            Dim objStore As New clsActionBuiltInStore
            Dim files As List(Of String) = GetDirectoryToList($"{objStore.EmbeddedStorePath}*.db", True)

            Dim results As New List(Of String)
            For Each file As String In files
                ' Example: Orders.db is listed as Orders; GetCollections appends .db again when it
                ' checks for the file.
                results.Add(TrimEndIfEqualTo(file, ".db"))
            Next
            results.Sort()

            Return results
        Catch ex As Exception
            Return New List(Of String)
        End Try
    End Function

    ''' <summary>
    ''' Deletes, from every collection of the Key_Value_Pair_Store database, each record whose
    ''' expires field is non-empty and earlier than the current UTC time. Collection names come from
    ''' the JSON that GetCollections builds, so file-storage _chunks collections are never visited.
    ''' A missing database gives no names and an empty result. Each collection with deletions adds
    ''' one log line, and any exception returns a result carrying only the error text.
    ''' </summary>
    Public Function PurgeKeyValueExpired() As clsServerBuiltInStoreDataResult
        Try
            Dim results As New List(Of String)

            ' GetCollections does not read Operation; it uses the database name, the collection
            ' name and the store path of this object.
            Dim objStore As New clsActionBuiltInStore With {
                .DatabaseName = "Key_Value_Pair_Store",
                .Operation = "collections"
            }

            Dim result = GetCollections(objStore)
            If result.Success Then

                Dim ja As New Chilkat.JsonArray
                ' Each element is one of the Name and Count objects GetCollections emits; only
                ' Name is kept for the purge loop.
                If ja.Load(result.AssignValue) Then
                    For i As Integer = 0 To ja.Size - 1
                        Dim tableJson As Chilkat.JsonObject = ja.ObjectAt(i)
                        results.Add(tableJson.StringOf("Name"))
                    Next
                End If
            End If

            Dim outcome As New clsServerBuiltInStoreDataResult
            If results.Count > 0 Then
                Using db As New LiteDatabase(objStore(objStore.DatabaseName))
                    Dim dtn As Date = Now()
                    ' The cutoff is bound as a string in the UTC JSON date format, so expires
                    ' values written in that same format are the ones that order correctly against
                    ' it.
                    Dim wda As String = DateAndTimeStringJsonFormat(dtn.ToUniversalTime)
                    Dim prm As New BsonDocument
                    prm("wda") = New BsonValue(wda)
                    For Each name As String In results
                        ' The collection name is spliced into the statement text and only the
                        ' cutoff is a parameter. LENGTH(expires) > 0 keeps records with an empty
                        ' expires value out of the purge.
                        Dim tmpSQL As String = $"DELETE {name} WHERE LENGTH(expires) > 0 AND expires < @wda"
                        Dim dbr As IBsonDataReader = db.Execute(tmpSQL, prm)
                        If dbr IsNot Nothing Then
                            ' The DELETE count is read from the reader's Current value directly,
                            ' without a Read call.
                            Dim intDeleted As Integer = dbr.Current.AsInt32
                            If intDeleted > 0 Then outcome.Log.Add($"Deleted {intDeleted} expired key value pair records from {name}")
                        End If
                    Next
                End Using
            End If

            Return outcome

        Catch ex As Exception
            Return New clsServerBuiltInStoreDataResult With {.ErrorMessage = Err.Description}
        End Try
    End Function

    ''' <summary>
    ''' Lists the collections of one database as an indented JSON array of Name and Count objects
    ''' sorted by name, leaving out file-storage _chunks collections, and sets RecordsAffected to
    ''' the number of names listed. An invalid name, a missing .db file or a LiteDB failure each
    ''' come back as ErrorMessage on the result. Only an exception outside those steps makes it
    ''' return Nothing. Example: collections Users, Orders, files and files_chunks give three
    ''' entries in the order files, Orders, Users.
    ''' </summary>
    Public Function GetCollections(Settings As clsActionBuiltInStore) As clsServerBuiltInStoreDataResult
        Try
            Dim Result As New clsServerBuiltInStoreDataResult
            Result.DatabaseName = Settings.DatabaseName
            Result.CollectionName = Settings.CollectionName

            If Not IsValidDatabaseName(Settings.DatabaseName) Then
                Result.ErrorMessage = $"Database name {Settings.DatabaseName} is invalid."
                Return Result
            End If

            ' Checking for the file first matters because LiteDB creates a new, empty database
            ' file when asked to open a path that does not exist.
            If CheckFileExists($"{Settings.EmbeddedStorePath}{Settings.DatabaseName}.db") Then
                Try
                    Using db As New LiteDatabase(Settings(Settings.DatabaseName))
                        Dim collectionNames = db.GetCollectionNames
                        Dim results As New List(Of String)
                        For Each collectionName In collectionNames
                            ' _chunks collections hold the data blocks of file storage created by
                            ' BuiltInStoreFiles; the files collection that owns them is still
                            ' listed under its own name.
                            If Not collectionName.EndsWith("_chunks") Then
                                results.Add(collectionName)
                            End If
                        Next
                        Dim ja As New Chilkat.JsonArray

                        results.Sort()
                        ' Counts the filtered names, even if one of them is later skipped because
                        ' GetCollection returned Nothing.
                        Result.RecordsAffected = results.Count
                        For Each collectionName As String In results
                            Dim col = db.GetCollection(collectionName)
                            If col IsNot Nothing Then
                                Dim recCount As Integer = col.Count
                                If ja.AddObjectAt(-1) Then
                                    Dim cjo As Chilkat.JsonObject = ja.ObjectAt(ja.Size - 1)
                                    cjo.AddStringAt(-1, "Name", collectionName)
                                    ' The count is passed as text; AddNumberAt writes it into the
                                    ' JSON as a number, not a quoted string.
                                    cjo.AddNumberAt(-1, "Count", recCount.ToString)
                                End If
                            End If
                        Next
                        ' EmitCompact False makes Emit produce indented multi-line JSON for
                        ' AssignValue.
                        ja.EmitCompact = False

                        Result.AssignValue = ja.Emit
                    End Using

                Catch ex As Exception
                    Result.ErrorMessage = Err.Description
                End Try
            Else
                Result.ErrorMessage = $"No database file for {Settings.DatabaseName}"
            End If

            Return Result

        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Runs one document-store operation described by Settings and reports it through the returned
    ''' result. Validation runs in a fixed order: strip a trailing .db, reject an empty or invalid
    ''' database name, lower-case Operation, then require SQL text for sql and a valid collection
    ''' name for every operation except sql and the database-level ones. databases, collections,
    ''' drop database and kbsearch return before any database is opened; every other operation runs
    ''' against one LiteDatabase opened for this call. Settings is changed in place (DatabaseName,
    ''' Operation, Json, ExistingId, SQL), so the caller sees the normalized values afterwards.
    ''' </summary>
    Public Function BuiltInStore(Settings As clsActionBuiltInStore) As clsServerBuiltInStoreDataResult
        Dim Result As New clsServerBuiltInStoreDataResult
        Try
            ' A Nothing DatabaseName throws here and ends in the outer Catch, with the exception
            ' text as ErrorMessage.
            If Settings.DatabaseName.ToLower.EndsWith(".db") Then Settings.DatabaseName = TrimEndIfEqualTo(Settings.DatabaseName, ".db")
            ' The emptiness check runs after the extension is trimmed.
            If Settings.DatabaseName.Length = 0 Then
                Result.ErrorMessage = $"Embedded database {Settings.Operation} failed: No database name"
                Return Result
            End If
            ' Rejects names that contain any character Path.GetInvalidFileNameChars reports, such
            ' as a forward slash, so the name stays one file name inside the store folder.
            If Not IsValidDatabaseName(Settings.DatabaseName) Then
                Result.ErrorMessage = $"Embedded database {Settings.Operation} failed: Database name {Settings.DatabaseName} is invalid."
                Return Result
            End If

            'ensure operation is lower case
            Settings.Operation = Settings.Operation.ToLower

            ' This first Select only validates. Any operation not listed here, including unknown
            ' ones, must supply a valid collection name, so an unknown operation with an empty
            ' collection reports the missing collection and never reaches Invalid operation.
            Select Case Settings.Operation
                Case "sql"
                    If Settings.SQL.Length = 0 Then
                        Result.ErrorMessage = $"Embedded database {Settings.Operation} failed: No SQL statement"
                        Return Result
                    End If
                ' drop collection is not in this list and is validated like the other collection
                ' operations, while the short form drop skips the collection checks.
                Case "drop database", "collections", "drop", "databases"
                    'don't need collection
                Case Else
                    If Settings.CollectionName.Length = 0 Then
                        Result.ErrorMessage = $"Embedded database {Settings.Operation} failed: No collection name"
                        Return Result
                    End If
                    ' Besides the identifier-character check, a leading underscore or dollar sign
                    ' is refused. Or evaluates all three tests, so a Nothing CollectionName throws
                    ' into the outer Catch.
                    If Settings.CollectionName.ContainsInvalidIdentifierCharacters Or Settings.CollectionName.StartsWith("_") Or Settings.CollectionName.StartsWith("$") Then
                        Result.ErrorMessage = $"Embedded database {Settings.Operation} failed: Collection name {Settings.CollectionName} is invalid. Collection names can only contain letters or numbers."
                        Return Result
                    End If
            End Select

            ' Assigned only after validation passes; the early error returns above leave these two
            ' values as the result's defaults.
            Result.DatabaseName = Settings.DatabaseName
            Result.CollectionName = Settings.CollectionName
            Select Case Settings.Operation
                Case "databases"
                    ' Lists every .db file in the store folder; the database named in Settings
                    ' only had to pass validation.
                    Dim dbs = GetDatabases()
                    Result.RecordsAffected = dbs.Count
                    ' Example: databases Orders and Users give AssignValue Orders,Users and
                    ' RecordsAffected 2.
                    Result.AssignValue = String.Join(",", dbs)
                    Return Result
                Case "collections"
                    ' Returns GetCollections' own result object, so the names just set on this
                    ' Result are discarded, and a Nothing from GetCollections is passed straight
                    ' through.
                    Return GetCollections(Settings)
                Case "drop database"
                    ' Deleting the file removes the whole database. A missing file is still logged
                    ' as dropped, so only a failed File.Delete produces an ErrorMessage.
                    Dim pth As String = Settings.DatabasePath(Settings.DatabaseName)
                    If CheckFileExists(pth) Then
                        Try
                            File.Delete(pth)
                            Result.AssignValue = Settings.DatabaseName
                            Result.Log.Add($"Embedded database {Settings.DatabaseName} dropped.")
                        Catch
                            Result.ErrorMessage = $"Embedded database {Settings.DatabaseName} could not be dropped. {Err.Description}"
                        End Try
                    Else
                        Result.Log.Add($"Embedded database {Settings.DatabaseName} dropped.")
                    End If
                    Return Result
                ' The search object is built once with the current cache, kept on the instance,
                ' and called through its default member; its result is returned unchanged.
                Case "kbsearch"
                    'uses similarity search and not metadata filter
                    If KnowledgeSearch Is Nothing Then KnowledgeSearch = New clsKnowledgeStoreSearch(KnowledgeSearchCache)
                    Return KnowledgeSearch(Settings)
            End Select

            ' Opened through the settings object's default indexer with the database name. LiteDB
            ' creates a missing database file on open, so an insert into a new database name
            ' creates that database.
            Using db As New LiteDatabase(Settings(Settings.DatabaseName))
                Select Case Settings.Operation
                    ' All four names do an upsert. The JSON gets an _id if it lacks a non-empty
                    ' one, Update is tried first, and Insert runs only when no document with that
                    ' _id exists. This branch leaves the knowledge caches untouched.
                    Case "insert", "add", "save", "put"
                        ' BsonAutoId.ObjectId only matters when LiteDB has to assign an id; every
                        ' document reaching Insert here already carries an _id.
                        Dim col As ILiteCollection(Of BsonDocument) = db.GetCollection(Settings.CollectionName, BsonAutoId.ObjectId)
                        If Settings.EnsureIndex.Length > 0 Then
                            ' EnsureIndex is a comma-separated field list. Each field other than
                            ' _id gets an index, and a log line is added only when EnsureIndex
                            ' reports that it created the index.
                            Dim idxs As List(Of String) = Settings.EnsureIndex.SplitToList(",", True)
                            For Each idx In idxs
                                If idx.ToLower <> "_id" Then
                                    If col.EnsureIndex(idx) Then
                                        Result.Log.Add($"Embedded database {Settings.NameAndCollection} index added on {idx}")
                                    End If
                                End If
                            Next
                        End If
                        ' IsJson screens the text before Chilkat parses it; a failure at either
                        ' step gives the same Json is invalid error.
                        If Settings.Json.IsJson Then
                            Try
                                Dim cjo As New Chilkat.JsonObject
                                If cjo.Load(Settings.Json) Then
                                    Dim _Id As String = ""
                                    ' When there is no _id, UniqueKey supplies one as the first
                                    ' member, and Settings.Json is re-emitted so that the document
                                    ' LiteDB deserializes below carries it.
                                    If Not cjo.HasMember("_id") Then
                                        _Id = UniqueKey
                                        cjo.AddStringAt(0, "_id", _Id)
                                        Settings.Json = cjo.Emit
                                    Else
                                        _Id = cjo.StringOf("_id")
                                        ' An _id that is present but empty, as in
                                        ' {"_id":"","name":"a"}, is replaced in place the same
                                        ' way.
                                        If String.IsNullOrEmpty(_Id) Then
                                            _Id = UniqueKey
                                            cjo.SetStringOf("_id", _Id)
                                            Settings.Json = cjo.Emit
                                        End If
                                    End If

                                    ' The stored document is deserialized from Settings.Json,
                                    ' which holds re-emitted text only when the _id was added or
                                    ' replaced; otherwise it is the caller's original text.
                                    If cjo.Emit IsNot Nothing Then
                                        'try updating
                                        Dim row = LiteDB.JsonSerializer.Deserialize(Settings.Json)
                                        ' Update returns False when no document has this _id, and
                                        ' that is what routes new documents to Insert. Example:
                                        ' {"_id":"a1","qty":2} replaces an existing a1 and reports
                                        ' a1, or else is inserted and reports the id LiteDB
                                        ' returns.
                                        If Not col.Update(row.AsDocument) Then
                                            'try inserting
                                            Dim indexNode = col.Insert(row.AsDocument)
                                            ' RawValue is the inserted _id as LiteDB holds it,
                                            ' converted to text for AssignValue.
                                            Result.AssignValue = $"{indexNode.RawValue.ToString}"
                                            Result.Log.Add($"Document inserted into embedded database {Settings.NameAndCollection} with id {Result.AssignValue}")
                                        Else
                                            Result.AssignValue = _Id
                                            Result.Log.Add($"Document updated in embedded database {Settings.NameAndCollection} with id {Result.AssignValue}")
                                        End If
                                    Else
                                        Result.ErrorMessage = $"Could not insert into embedded database {Settings.NameAndCollection}. Json is invalid."
                                    End If
                                Else
                                    Result.ErrorMessage = $"Could not insert into embedded database {Settings.NameAndCollection}. Json is invalid."
                                End If
                            Catch
                                Result.ErrorMessage = $"Could not insert into embedded database {Settings.NameAndCollection}. {Err.Description}."
                            End Try
                        Else
                            Result.ErrorMessage = $"Could not insert into embedded database {Settings.NameAndCollection}. Json is invalid."
                        End If
                    ' Like insert, this falls back to Insert when Update finds nothing, but the id
                    ' comes from ExistingId when given. ExistingId overrides any _id in the JSON,
                    ' and the JSON's _id is used only when ExistingId is empty; with neither,
                    ' nothing is written. Example: ExistingId k9 with JSON {"_id":"k1","v":1}
                    ' stores the document under k9.
                    Case "update"
                        If Settings.Json.IsJson Then
                            Dim cjo As New Chilkat.JsonObject
                            If cjo.Load(Settings.Json) Then
                                If Not cjo.HasMember("_id") Then
                                    cjo.AddStringAt(0, "_id", Settings.ExistingId)
                                Else
                                    If Settings.ExistingId.Length > 0 Then
                                        cjo.SetStringOf("_id", Settings.ExistingId)
                                    Else
                                        ' Copying the JSON's _id back lets the later log text and
                                        ' AssignValue report it.
                                        Settings.ExistingId = cjo.StringOf("_id")
                                    End If
                                End If
                                If String.IsNullOrEmpty(Settings.ExistingId) Then
                                    Result.ErrorMessage = $"Could not update document in embedded database {Settings.NameAndCollection}. No _id specified."
                                    Return Result
                                End If

                                ' Re-emitted every time here, so the _id chosen above always
                                ' reaches the deserialized document.
                                Settings.Json = cjo.Emit
                                Dim col = db.GetCollection(Settings.CollectionName, BsonAutoId.ObjectId)
                                Dim row = LiteDB.JsonSerializer.Deserialize(Settings.Json).AsDocument
                                Try
                                    If Not col.Update(row) Then
                                        'Try inserting the row which will auto increment the primary key
                                        Dim indexNode = col.Insert(row)
                                        Result.AssignValue = $"{indexNode.RawValue.ToString}"
                                        Result.Log.Add($"Document inserted into embedded database {Settings.NameAndCollection} with id {Result.AssignValue}")
                                    Else
                                        Result.AssignValue = Settings.ExistingId
                                        Result.Log.Add($"Document updated in embedded database {Settings.NameAndCollection} with id {Settings.ExistingId}")
                                    End If
                                    ' Runs after either the update or the insert path, and is
                                    ' skipped only when Update or Insert throws.
                                    KnowledgeBaseClearCache(Settings.CollectionName)
                                Catch
                                    Result.ErrorMessage = $"Could not update embedded database {Settings.NameAndCollection}. {Err.Description}"
                                End Try
                            Else
                                Result.ErrorMessage = $"Could not update embedded database {Settings.NameAndCollection}. Json is invalid."
                            End If
                        Else
                            Result.ErrorMessage = $"Could not update embedded database {Settings.NameAndCollection}. Json is invalid."
                        End If
                    ' Deletes by ExistingId passed as a string value, so a document whose _id is
                    ' stored as a number is not matched. A document that is not found is logged,
                    ' not treated as an error. The knowledge caches for the collection are cleared
                    ' whether or not anything was deleted.
                    Case "delete"
                        If Settings.ExistingId.Length > 0 Then
                            Dim col = db.GetCollection(Settings.CollectionName, BsonAutoId.ObjectId)
                            Try
                                If col.Delete(Settings.ExistingId) Then
                                    Result.AssignValue = Settings.ExistingId
                                    Result.Log.Add($"Document deleted in embedded database {Settings.NameAndCollection} with id {Settings.ExistingId}")
                                Else
                                    Result.Log.Add($"Document not found for delete in embedded database {Settings.NameAndCollection} with id {Settings.ExistingId}")
                                End If
                                KnowledgeBaseClearCache(Settings.CollectionName)
                            Catch
                                Result.ErrorMessage = $"Could not delete document in embedded database {Settings.NameAndCollection}. {Err.Description}."
                            End Try
                        Else
                            Result.ErrorMessage = $"Could not delete document in embedded database {Settings.NameAndCollection}. No _id specified."
                        End If
                    ' Same steps as delete, except that the knowledge caches are not cleared.
                    Case "deletekeyvalue"
                        If Settings.ExistingId.Length > 0 Then
                            Dim col = db.GetCollection(Settings.CollectionName, BsonAutoId.ObjectId)
                            Try
                                If col.Delete(Settings.ExistingId) Then
                                    Result.AssignValue = Settings.ExistingId
                                    Result.Log.Add($"Document deleted in embedded database {Settings.NameAndCollection} with id {Settings.ExistingId}")
                                Else
                                    Result.Log.Add($"Document not found for delete in embedded database {Settings.NameAndCollection} with id {Settings.ExistingId}")
                                End If
                            Catch
                                Result.ErrorMessage = $"Could not delete document in embedded database {Settings.NameAndCollection}. {Err.Description}."
                            End Try
                        Else
                            Result.ErrorMessage = $"Could not delete document in embedded database {Settings.NameAndCollection}. No _id specified."
                        End If
                    ' Reads one document by ExistingId as a string value. LiteDB serializes it and
                    ' Chilkat reloads it, so AssignValue holds Chilkat's emitted form. A document
                    ' that is not found is only logged and AssignValue is left untouched.
                    Case "get"
                        If Settings.ExistingId.Length > 0 Then
                            Dim col = db.GetCollection(Settings.CollectionName, BsonAutoId.ObjectId)
                            Dim fnd = col.FindById(Settings.ExistingId)
                            If fnd IsNot Nothing Then
                                Dim strJson As String = LiteDB.JsonSerializer.Serialize(fnd)
                                Dim cjo As New Chilkat.JsonObject
                                If cjo.Load(strJson) Then
                                    Result.AssignValue = cjo.Emit
                                    Result.Log.Add($"Document read from embedded database {Settings.NameAndCollection} with id {Settings.ExistingId}")
                                Else
                                    Result.ErrorMessage = $"Could not get document from embedded database {Settings.NameAndCollection} with id {Settings.ExistingId}. Invalid Json returned."
                                End If
                            Else
                                Result.Log.Add($"Document not found for get in embedded database {Settings.NameAndCollection} with id {Settings.ExistingId}")
                            End If
                        Else
                            Result.ErrorMessage = $"Could not get document in embedded database {Settings.NameAndCollection}. No _id specified."
                        End If
                    ' Runs LiteDB SQL with typed parameters after PreProcessSQL has rewritten it,
                    ' and shapes the returned documents as JSON, CSV or text according to
                    ' ReturnAs. Numeric rows, such as the count returned by a write statement, are
                    ' summed instead and returned as that total.
                    Case "sql"
                        Dim paramList As New BsonDocument
                        ' SQLParameters is a table string read with the columns Name, Type and
                        ' Value; each row becomes one entry of the BsonDocument that the
                        ' statement's @name placeholders bind to.
                        If Settings.SQLParameters.Length > 0 Then
                            Dim tmpParams As New clsTableData("", "")
                            tmpParams.FormatString = "Name|Type|Value"
                            tmpParams.TableString = Settings.SQLParameters
                            For i As Integer = 0 To tmpParams.RowCount - 1
                                Dim colName As String = tmpParams.RowColString(i, "Name")
                                Dim colType As String = tmpParams.RowColString(i, "Type")
                                Dim colValue As String = tmpParams.RowColString(i, "Value")
                                ' A leading @ is dropped, so both @qty and qty bind to @qty in the
                                ' statement.
                                If colName.StartsWith("@") Then colName = colName.Substring(1)
                                ' Type names match without regard to case, and unlisted types fall
                                ' back to a string. Example: qty|int|5 binds the string 5 because
                                ' int is not listed, while qty|integer|5 binds the number 5.
                                Select Case colType.ToLower
                                    Case "null", "no value"
                                        paramList(colName) = New BsonValue
                                    Case "int32", "integer", "smallint", "tinyint"
                                        paramList(colName) = New BsonValue(colValue.IntFromString)
                                    Case "int64", "bigint"
                                        paramList(colName) = New BsonValue(colValue.LngFromString)
                                    Case "decimal", "currency"
                                        paramList(colName) = New BsonValue(colValue.DecimalFromString)
                                    Case "double", "single"
                                        paramList(colName) = New BsonValue(colValue.DblFromString)
                                    Case "datetime", "date", "datetime2"
                                        ' Dates are bound as JSON-format strings rather than BSON
                                        ' dates, so they compare against stored values as strings.
                                        paramList(colName) = New BsonValue(colValue.DateFromString.DateAndTimeStringJsonFormat)
                                    Case "boolean", "bit"
                                        paramList(colName) = New BsonValue(colValue.BoolFromString)
                                    Case "objectid"
                                        ' ObjectId's constructor throws on text that is not a
                                        ' valid ObjectId; the outer Catch then turns that into the
                                        ' method's ErrorMessage.
                                        paramList(colName) = New BsonValue(New ObjectId(colValue))
                                    Case Else
                                        paramList(colName) = New BsonValue(colValue)
                                End Select
                            Next
                        End If

                        'Note: "Performance problems can also occur when queries have two or more index lookups, one fetching the items from the collection and others doing subqueries that use other indexes. To improve performance, some queries can be rewritten as JOINs."
                        'LiteDB Documentation: https://www.litedb.org/api/query/

                        'rewrite/replacements required
                        'select * to select $ optimized query response (top level documents only)
                        'This comparison is done using the string that prefixes the from clause
                        'Thus "select * FROM ..." or "select * " or "select *,..." are changed to use $
                        'However note that "select *,count(*) " and "select a, *, b" are not changed to use $ optimized query response

                        Dim cjoResult As New Chilkat.JsonObject
                        ' cjaResult and stbResult stay Nothing until the first document row
                        ' arrives, which is how the code after the loop tells no rows from some
                        ' rows.
                        Dim cjaResult As Chilkat.JsonArray = Nothing
                        Dim stbResult As Text.StringBuilder = Nothing
                        ' The prefix is taken after the rewrite, so log text uses the rewritten
                        ' statement's first word, e.g. SELECT for SELECT * FROM orders.
                        Settings.SQL = PreProcessSQL(Settings.SQL)
                        Dim stmtPrefix As String = ""
                        ' stmtPrefix is only used in log and error text; a statement with no space
                        ' leaves it empty.
                        Dim spcPos = Settings.SQL.IndexOf(" ")
                        If spcPos <> -1 Then
                            stmtPrefix = Settings.SQL.Substring(0, spcPos).Trim
                        End If
                        Try
                            Using reader = db.Execute(Settings.SQL, paramList)
                                Dim doc As String
                                While reader.Read()
                                    ' Each row is serialized to JSON text by LiteDB; rows that are
                                    ' not loadable JSON objects fall through to the IsNumeric test
                                    ' below.
                                    doc = LiteDB.JsonSerializer.Serialize(reader.Current)
                                    If doc IsNot Nothing Then

                                        If doc.IsJson Then
                                            ' cjoResult is reused for every row; for Json output a
                                            ' copy goes into the array, so loading the next row
                                            ' does not change earlier entries.
                                            If cjoResult.Load(doc) Then
                                                If Settings.ReturnAs = clsActionBuiltInStore.ReturnAsEnum.Json Then
                                                    If cjaResult Is Nothing Then cjaResult = New Chilkat.JsonArray
                                                    cjaResult.AddObjectCopyAt(-1, cjoResult)
                                                Else
                                                    ' For CSV the header is built from the first row's
                                                    ' members only, so fields that appear only in later
                                                    ' rows get no header column.
                                                    If stbResult Is Nothing Then
                                                        stbResult = New Text.StringBuilder
                                                        If Settings.ReturnAs = clsActionBuiltInStore.ReturnAsEnum.CSV Then
                                                            stbResult.Append(ChilkatJsonToCSVHeader(cjoResult))
                                                        End If
                                                    End If
                                                    ' Text output with single-field rows writes that one
                                                    ' value per line; every other case, including
                                                    ' multi-field rows in Text mode, appends
                                                    ' ChilkatJsonToCSV output. Example: SELECT name FROM
                                                    ' users as Text gives one name per line.
                                                    If cjoResult.Size = 1 And Settings.ReturnAs = clsActionBuiltInStore.ReturnAsEnum.Text Then
                                                        stbResult.Append(ChilkatJsonValueAsString(cjoResult, 0) & vbCrLf)
                                                    Else
                                                        stbResult.Append(ChilkatJsonToCSV(cjoResult))
                                                    End If
                                                End If
                                                ' Counts document rows; a write count never adds
                                                ' here.
                                                Result.RecordsAffected += 1
                                            End If
                                        ElseIf IsNumeric(doc) Then 'execute or upsert count
                                            Result.RecordsAffected += doc.LngFromString
                                            Result.HasRecordsAffected = True
                                        End If
                                    End If
                                End While
                            End Using
                        Catch
                            ' An error whose text starts with Could not find file is logged as
                            ' returning no documents rather than reported as a failure; either way
                            ' the method returns here without setting AssignValue.
                            If Err.Description.StartsWith("Could not find file") Then
                                Result.Log.Add($"Execute sql {stmtPrefix} using embedded database {Settings.DatabaseName} returned no documents")
                            Else
                                Result.ErrorMessage = $"Execute sql {stmtPrefix} using embedded database {Settings.DatabaseName} failed: {Err.Description}"
                            End If
                            Return Result
                        End Try

                        ' Example: an UPDATE that changes three documents yields one numeric row
                        ' 3, so AssignValue becomes 3.
                        If Result.HasRecordsAffected Then
                            Result.AssignValue = $"{Result.RecordsAffected}"
                            Result.Log.Add($"Execute sql {stmtPrefix} using embedded database {Settings.DatabaseName} {Result.RecordsAffected} documents affected")
                        ElseIf Settings.ReturnAs = clsActionBuiltInStore.ReturnAsEnum.Json Then
                            If cjaResult IsNot Nothing Then
                                ' A single document comes back as a bare object rather than a
                                ' one-element array, so callers get a different JSON shape for one
                                ' row than for several.
                                If cjaResult.Size > 1 Then
                                    Result.AssignValue = cjaResult.Emit
                                Else
                                    cjoResult = cjaResult.ObjectAt(0)
                                    Result.AssignValue = cjoResult.Emit
                                End If
                                Result.Log.Add($"Execute sql {stmtPrefix} using embedded database {Settings.DatabaseName} returned {Result.RecordsAffected} documents")
                            Else
                                Result.Log.Add($"Execute sql {stmtPrefix} using embedded database {Settings.DatabaseName} returned no documents")
                            End If
                        Else
                            If stbResult IsNot Nothing Then
                                ' TrimEndCrlf removes the trailing line break left by the last
                                ' appended row; when no rows came back AssignValue is left
                                ' untouched.
                                Result.AssignValue = stbResult.ToString.TrimEndCrlf
                                Result.Log.Add($"Execute sql {stmtPrefix} using embedded database {Settings.DatabaseName} returned {Result.RecordsAffected} documents as CSV")
                            End If
                        End If
                    ' Drops one collection from the open database and logs whether LiteDB reported
                    ' it as dropped. The knowledge caches for the name are cleared whenever the
                    ' file check passes. Unlike the files store, no _chunks collection is removed
                    ' here.
                    Case "drop collection", "drop"
                        Dim pth As String = Settings.DatabasePath(Settings.DatabaseName)
                        If CheckFileExists(pth) Then
                            If db.DropCollection(Settings.CollectionName) Then
                                Result.AssignValue = Settings.CollectionName
                                Result.Log.Add($"Embedded database {Settings.DatabaseName} collection {Settings.CollectionName} dropped.")
                            Else
                                Result.Log.Add($"Embedded database {Settings.DatabaseName} collection {Settings.CollectionName} not dropped.")
                            End If
                            KnowledgeBaseClearCache(Settings.CollectionName)
                        Else
                            Result.Log.Add($"Embedded database {Settings.DatabaseName} collection {Settings.CollectionName} not dropped. No database file.")
                        End If
                    ' Reached by any operation name that passed validation but has no branch here,
                    ' after the database has already been opened.
                    Case Else
                        Result.ErrorMessage = "Invalid operation"
                End Select
            End Using
            Return Result

        Catch ex As Exception
            Result.ErrorMessage = Err.Description
            Return Result
        End Try
    End Function

    ''' <summary>
    ''' Returns True for Nothing; otherwise the name must contain none of the characters the
    ''' platform forbids in file names.
    ''' </summary>
    Private Function IsValidDatabaseName(DatabaseName As String) As Boolean
        Return DatabaseName Is Nothing OrElse DatabaseName.IndexOfAny(Path.GetInvalidFileNameChars) = -1
    End Function

    ''' <summary>
    ''' Clears the search object's data for one collection and the shared cache entry for it. Any
    ''' exception is swallowed, so a cache failure never fails the data operation that called this.
    ''' </summary>
    Private Sub KnowledgeBaseClearCache(CollectionName As String)
        Try
            If KnowledgeSearch IsNot Nothing Then KnowledgeSearch.ClearCacheForUpdate(CollectionName)
            If KnowledgeSearchCache IsNot Nothing Then KnowledgeSearchCache.Clear(CollectionName)
        Catch
        End Try
    End Sub

    'parse and modify statement for litedb/nosql sql operators
    Private Function PreProcessSQL(SQL As String) As String
        'rewrite/replacements required
        'select * to select $ optimized query response (top level documents only)
        'This comparison is done using the string that prefixes the from clause
        'Thus "select * FROM ..." or "select * " or "select *,..." are changed to use $
        'However note that "select *,count(*) " and "select a, *, b" are not changed to use $ optimized query response
        'select avg(columnname) FROM new required aggregation function operators e.g. avg on key value collection
        'column name aggregation functions are provided by parsing group by sql comments to identify the column Name
        'in general aggregation functions are not required more efficient collection specific sql should be used
        Dim rewrite As Boolean
        ' Rewrites run on SQL in this order: trim, SELECT * to SELECT $, DELETE FROM to DELETE,
        ' then select-list changes for the GROUP BY column and for aggregates. Because SQL is
        ' reassigned step by step, an exception returns the statement with whatever rewrites were
        ' already applied.
        Try
            Dim selectStart As Integer
            Dim groupBy As Integer
            Dim fromSelect As String = ""
            Dim columnName As String = ""
            Dim columnNameFunction As String = ""
            Dim columnNameQuery As String = ""

            SQL = SQL.TrimBlanks
            ' Only a statement that begins with select * followed by a space is changed, so select
            ' * from orders becomes SELECT $ from orders while select *,count(*) from orders is
            ' left as written.
            If SQL.ToLower.StartsWith("select * ") Then
                SQL = SQL.ReplaceCaseInsensitive("SELECT * ", "SELECT $ ")
            End If
            ' LiteDB's DELETE names the collection directly, so DELETE FROM orders WHERE x = 1
            ' becomes DELETE orders WHERE x = 1. Such a statement then has no from for the
            ' select-list search below and skips it.
            If SQL.ToLower.StartsWith("delete from ") Then
                SQL = SQL.ReplaceCaseInsensitive("DELETE FROM ", "DELETE ")
            End If

            'parse return columns (could also include functions avg(columnname))
            selectStart = SQL.IndexOf(" from ", StringComparison.OrdinalIgnoreCase)
            ' The text before the first from, matched without regard to case, with select and a
            ' leading $ removed, is taken as the select list; statements without a from skip all
            ' select-list rewriting.
            If selectStart <> -1 Then
                'columnNames holds fields and agregation functions
                fromSelect = SQL.Substring(0, selectStart).Trim
                fromSelect = fromSelect.TrimStartIfEqualTo("select ").Trim
                fromSelect = fromSelect.TrimStartIfEqualTo("$").Trim
                'change ' delimiters to "
                fromSelect = fromSelect.Replace("'", """")
                columnName = ""
                columnNameFunction = ""
                columnNameQuery = ""
                'this splits on commas this selects * in select * from class, as in select a,*,b as class
                Dim columnNames As List(Of String) = fromSelect.SplitToListExceptDoubleQuoted(",", False, False)
                'scan group by for column name value to use
                groupBy = SQL.IndexOf(" group by ", StringComparison.OrdinalIgnoreCase)
                ' The grouping column is the first word after group by, cut at a space or else at
                ' a semicolon. The first select-list entry equal to it, ignoring case, becomes
                ' @key AS column, which marks the list for rebuilding.
                If groupBy <> -1 Then
                    columnName = SQL.Substring(groupBy + " group by ".Length)
                    ' selectStart is reused here as a position inside the text that follows group
                    ' by.
                    selectStart = columnName.IndexOf(" ")
                    If selectStart = -1 Then
                        selectStart = columnName.IndexOf(";")
                    End If
                    If selectStart <> -1 Then
                        columnName = columnName.Substring(0, selectStart)
                    End If
                    columnName = columnName.Trim
                    For i = 0 To columnNames.Count - 1
                        If columnNames(i).ToLower = columnName.ToLower Then
                            columnNames(i) = $"@key AS {columnName}"
                            rewrite = True
                            Exit For
                        End If
                    Next
                End If
                'scan return columns for aggregation functions
                For i = 0 To columnNames.Count - 1
                    ' Entries with a parenthesis and no asterisk are aggregate candidates, so
                    ' count(*) and other starred entries are left unchanged.
                    If columnNames(i).Contains("(") And Not columnNames(i).Contains("*") Then
                        'column to aggregate
                        columnNameQuery = TrimEndIfEqualTo(TrimAfter(columnNames(i), "("), ")")
                        'if column name is empty use blank as field may contain aggregate function only e.g. avg(rating), avg(price), min(rating), max(price)
                        If columnNameQuery.Length > 0 Then
                            'aggregation function reserved words
                            '  sum of non-null value
                            '  avg of non-null value
                            '  min value - for mongodb compatibility not required for key value store - exception for min(key) (lt)
                            '  max value - for mongodb compatibility not required for key value store - exception for max(key) (gt)
                            '  first columnNameQuery value - for mongodb compatibility not required for key value store - exception for first(key) ($top = 1 asc)
                            '  last columnNameQuery value - for mongodb compatibility not required for key value store - exception for last(key) ($top = 1 desc)
                            columnNameFunction = TrimTo(columnNames(i), "(").ToLower
                            ' Only the listed function names are rewritten to run over every value
                            ' of the field, e.g. sum(price) becomes sum(*.price); other functions
                            ' such as count(price) stay as written.
                            Select Case columnNameFunction
                                Case "sum", "min", "max", "first", "last", "avg", "any"
                                    columnNames(i) = $"{columnNameFunction}(*.{columnNameQuery})"
                                    rewrite = True
                            End Select
                        End If
                    End If
                Next
                ' Only the original select-list text just before the first " from " is
                ' replaced. The rebuilt list is joined with "," and no spaces.
                If rewrite Then
                    ' The list is found by searching backwards from the first from for the
                    ' stripped list text, and is replaced by the rebuilt entries. Example: select
                    ' category,sum(price) from items group by category becomes select @key AS
                    ' category,sum(*.price) from items group by category. A list that contained
                    ' single quotes no longer matches after the quote conversion, so SQL is then
                    ' left unchanged.
                    Dim fromPos As Integer = SQL.IndexOf(" from ", StringComparison.OrdinalIgnoreCase)
                    Dim listPos As Integer = SQL.LastIndexOf(fromSelect, fromPos - 1)
                    If listPos <> -1 Then SQL = String.Concat(SQL.Substring(0, listPos), String.Join(",", columnNames), SQL.Substring(listPos + fromSelect.Length))
                End If
            End If

            Return SQL
        Catch
            Return SQL
        End Try
    End Function

    ''' <summary>
    ''' Runs one file-storage operation on a LiteDB file store whose file records live in the named
    ''' collection and whose data blocks live in that name plus _chunks. IsLocal decides how content
    ''' moves: when False, uploads arrive as compressed base64 in Settings and downloads go back as
    ''' compressed base64, using the temp folder in between; when True, the local paths in Settings
    ''' are read and written directly. Validation mirrors BuiltInStore, except that a trailing .db
    ''' is not stripped. File ids are store paths normalized to start with $.
    ''' </summary>
    Public Function BuiltInStoreFiles(Settings As clsActionBuiltInStoreFiles, Optional IsLocal As Boolean = False) As clsServerBuiltInStoreDataResult
        Dim Result As New clsServerBuiltInStoreDataResult
        Try
            If Settings.DatabaseName.Length = 0 Then
                Result.ErrorMessage = $"Embedded database Files Store {Settings.Operation} failed: No database name"
                Return Result
            End If
            If Not IsValidDatabaseName(Settings.DatabaseName) Then
                Result.ErrorMessage = $"Embedded database Files Store {Settings.Operation} failed: Database name {Settings.DatabaseName} is invalid."
                Return Result
            End If

            'ensure operation is lower case
            Settings.Operation = Settings.Operation.ToLower

            ' Only these three operations skip the collection-name checks; drop and list still
            ' need a valid collection.
            If {"collections", "databases", "drop database"}.Contains(Settings.Operation) = False Then
                If Settings.CollectionName.Length = 0 Then
                    Result.ErrorMessage = $"Embedded database Files Store {Settings.Operation} failed: No collection name"
                    Return Result
                End If
                If Settings.CollectionName.ContainsInvalidIdentifierCharacters Or Settings.CollectionName.StartsWith("_") Or Settings.CollectionName.StartsWith("$") Then
                    Result.ErrorMessage = $"Embedded database Files Store {Settings.Operation} failed: Collection name {Settings.CollectionName} is invalid. Collection names can only contain letters or numbers."
                    Return Result
                End If
            End If

            Result.DatabaseName = Settings.DatabaseName
            Result.CollectionName = Settings.CollectionName
            Select Case Settings.Operation
                Case "databases"
                    ' Same listing as BuiltInStore: every .db file in the store folder,
                    ' comma-joined.
                    Dim dbs = GetDatabases()
                    Result.RecordsAffected = dbs.Count
                    Result.AssignValue = String.Join(",", dbs)
                    Return Result
                Case "drop database"
                    ' Behaves like BuiltInStore's drop database: a missing file is still logged as
                    ' dropped.
                    Dim pth As String = Settings.DatabasePath(Settings.DatabaseName)
                    If CheckFileExists(pth) Then
                        Try
                            File.Delete(pth)
                            Result.AssignValue = Settings.DatabaseName
                            Result.Log.Add($"Embedded database {Settings.DatabaseName} dropped.")
                        Catch
                            Result.ErrorMessage = $"Embedded database {Settings.DatabaseName} could not be dropped. {Err.Description}"
                        End Try
                    Else
                        Result.Log.Add($"Embedded database {Settings.DatabaseName} dropped.")
                    End If
                    Return Result
            End Select

            Using db As New LiteDatabase(Settings(Settings.DatabaseName))
                Dim col As ILiteStorage(Of String) = Nothing
                ' Storage is opened for every operation except collections. GetStorage pairs the
                ' files collection with its _chunks collection under string ids, and col stays
                ' Nothing for collections, which does not use it.
                If Settings.Operation <> "collections" Then col = db.GetStorage(Of String)(Settings.CollectionName, $"{Settings.CollectionName}_chunks")

                Select Case Settings.Operation
                    ' The stored id is built from StorePath, or from the local path's folder when
                    ' StorePath is empty. The file name is added unless the normalized path
                    ' already ends with it, and then the id is prefixed with $.
                    Case "save", "upload", "put", "add" 'put, save akin to cloud file server, add akin to store
                        Dim strName As String = NameFromPath(Settings.LocalPath)    'name of saved file excluding path
                        If Settings.StorePath.Length = 0 Then
                            Settings.StorePath = DirectoryFromPathUNCStyle(Settings.LocalPath)
                        Else
                            Settings.StorePath = DirectoryFromPathUNCStyle(Settings.StorePath)
                        End If
                        'if the store path does not end with name of saved file excluding path create folder below store path
                        If Not Settings.StorePath.EndsWith(strName) Then
                            Settings.StorePath = AppendForwardSlashIfMissing(Settings.StorePath)
                            Settings.StorePath &= strName
                        End If

                        ' Remote callers send the file as compressed base64, which is written to
                        ' the temp folder under the file's name and deleted after the upload
                        ' whether it succeeds or throws. Local callers must name an existing file,
                        ' and this method never deletes it.
                        If Not IsLocal Then
                            If Settings.Base64Content.Length > 0 Then
                                Settings.LocalPath = String.Concat(LocalSettings.TempPath, strName)
                                If Not WriteFileFromBase64Compressed(Settings.Base64Content, Settings.LocalPath) Then
                                    Result.ErrorMessage = $"Save file to embedded database {Settings.NameAndCollection} failed. {Settings.LocalPath} could not write file content."
                                    Return Result
                                End If
                            Else
                                Result.ErrorMessage = $"Save file to embedded database {Settings.NameAndCollection} failed. {Settings.LocalPath} no file content."
                                Return Result
                            End If
                        Else
                            If Not CheckFileExists(Settings.LocalPath) Then
                                Result.ErrorMessage = $"Save file to embedded database {Settings.NameAndCollection} failed. {Settings.LocalPath} file does not exist."
                                Return Result
                            End If
                        End If
                        ' Ids always get a leading $; get, info, delete and list add the same
                        ' prefix, directly or through FormatStorePath, so lookups match what was
                        ' saved.
                        If Not Settings.StorePath.StartsWith("$") Then Settings.StorePath = $"${Settings.StorePath}"
                        Try
                            ' When EnsureUnique is set and the id already exists, UniqueKey is
                            ' inserted before the last dot, or appended when there is none.
                            ' Example: $docs/a.pdf becomes $docs/a plus the key plus .pdf. A dot
                            ' in a folder name counts when the file name has none, so $v1.2/readme
                            ' gets the key between v1 and .2. Without EnsureUnique, Upload writes
                            ' over the existing file under the same id.
                            If Settings.LocalFiles.EnsureUnique Then
                                If col.FindById(Settings.StorePath) IsNot Nothing Then
                                    Dim dp As Integer = Settings.StorePath.LastIndexOf(".")
                                    If dp > 0 Then
                                        Settings.StorePath = String.Concat(Settings.StorePath.Substring(0, dp), UniqueKey, ".", Settings.StorePath.Substring(dp + 1))
                                    Else
                                        Settings.StorePath &= UniqueKey
                                    End If
                                End If
                            End If

                            Dim fle = col.Upload(Settings.StorePath, Settings.LocalPath)
                            If fle IsNot Nothing Then
                                ' AssignValue gets the file link's ToString, built from the stored
                                ' file's metadata together with the settings' database, collection
                                ' and password.
                                Dim tmp As New clsActionBuiltInStoreFileLink
                                tmp.DatabaseName = Settings.DatabaseName
                                tmp.CollectionName = Settings.CollectionName
                                tmp.Password = Settings.Password
                                tmp.Id = fle.Id
                                tmp.Size = fle.Length
                                tmp.UploadDate = fle.UploadDate
                                tmp.MimeType = fle.MimeType
                                Result.AssignValue = tmp.ToString
                                Result.Log.Add($"Saved file to embedded database {Settings.NameAndCollection} {fle.Id}")
                            Else
                                Result.ErrorMessage = $"Saved file to embedded database {Settings.NameAndCollection} failed."
                            End If
                            If Not IsLocal Then KillFile(Settings.LocalPath)
                        Catch
                            Result.ErrorMessage = $"Save file to embedded database {Settings.NameAndCollection} failed. {Err.Description}"
                            If Not IsLocal Then KillFile(Settings.LocalPath)
                        End Try
                    ' Returns the raw bytes in FileContent and the file's name in AssignValue,
                    ' with no compression and no temp file.
                    Case "getbinary" 'internal use only for agent store picture transfers
                        If Settings.StorePath.Length > 0 Then
                            Try
                                ' The name is taken, with / turned into \, before FormatStorePath
                                ' rewrites StorePath into an id.
                                Dim strName As String = NameFromPath(Settings.StorePath.Replace("/", "\"))
                                FormatStorePath(Settings)
                                Dim fle As LiteFileInfo(Of String) = col.FindById(Settings.StorePath)
                                If fle IsNot Nothing Then
                                    Dim stmContent As New IO.MemoryStream
                                    fle.CopyTo(stmContent)
                                    Result.AssignValue = strName
                                    Result.FileContent = stmContent.ToArray
                                Else
                                    Result.ErrorMessage = $"Get file from embedded database failed. No file at {Settings.StorePath}"
                                End If
                            Catch
                                Result.ErrorMessage = $"Get file from embedded database {Settings.NameAndCollection} failed. {Err.Description}"
                            End Try
                        Else
                            Result.ErrorMessage = $"Get file from embedded database {Settings.NameAndCollection} failed. No path specified."
                        End If
                    ' Once the file is found there are three outcomes. SaveToBase64 returns the
                    ' whole file as compressed base64. Otherwise SaveTo is required: remote
                    ' callers get compressed base64 of a temp copy, and local callers get the file
                    ' written to SaveTo with that path in AssignValue.
                    Case "get", "download" 'get to download by path akin to cloud and store
                        If Settings.StorePath.Length > 0 Then
                            Try
                                Dim strName As String = NameFromPath(Settings.StorePath.Replace("/", "\"))
                                FormatStorePath(Settings)
                                Dim fle As LiteFileInfo(Of String) = col.FindById(Settings.StorePath)
                                If fle IsNot Nothing Then
                                    If Not Settings.SaveToBase64 Then
                                        If Settings.SaveTo.Length > 0 Then
                                            ' Only the folder of SaveTo is kept and the stored
                                            ' file's own name is appended, so the saved file keeps
                                            ' its stored name whatever file name SaveTo gave.
                                            Settings.SaveTo = String.Concat(DirectoryFromPath(Settings.SaveTo), strName)
                                            If Not IsLocal Then
                                                'save to base64 for script agent execution on cloud file server
                                                Dim strSavedFile As String = $"{LocalSettings.TempPath}{strName}"
                                                fle.SaveAs(strSavedFile, True)
                                                Result.AssignValue = ReadFileToBase64Compressed(strSavedFile)
                                                Result.Log.Add($"Get file from embedded database {Settings.NameAndCollection}. Saved to {Settings.SaveTo}")
                                                ' The temp copy is removed once its content has been
                                                ' read into AssignValue.
                                                KillFile(strSavedFile)
                                            Else
                                                'save directly to file
                                                fle.SaveAs(Settings.SaveTo, True)
                                                Result.AssignValue = Settings.SaveTo
                                                Result.Log.Add($"Get file from embedded database {Settings.NameAndCollection}. Saved to {Settings.SaveTo}")
                                            End If
                                        Else
                                            Result.ErrorMessage = $"Get file from embedded database {Settings.NameAndCollection} failed. No save to path specified."
                                        End If
                                    Else
                                        'save to base64 for agent execution on cloud file server
                                        Dim stmContent As New IO.MemoryStream
                                        fle.CopyTo(stmContent)
                                        Result.AssignValue = ByteArrayToBase64Compressed(stmContent.ToArray)
                                    End If
                                Else
                                    Result.ErrorMessage = $"Get file from embedded database failed. No file at {Settings.StorePath}"
                                End If
                            Catch
                                Result.ErrorMessage = $"Get file from embedded database {Settings.NameAndCollection} failed. {Err.Description}"
                            End Try
                        Else
                            Result.ErrorMessage = $"Get file from embedded database {Settings.NameAndCollection} failed. No path specified."
                        End If
                    ' A file that is not found is an error here, unlike document delete, which
                    ' only logs it.
                    Case "delete"
                        If Settings.StorePath.Length > 0 Then
                            Try
                                FormatStorePath(Settings)
                                If col.Delete(Settings.StorePath) Then
                                    Result.AssignValue = Settings.StorePath
                                    Result.Log.Add($"Deleted file {Settings.StorePath} from embedded database {Settings.NameAndCollection}")
                                Else
                                    Result.ErrorMessage = $"Delete file from embedded database failed. No file at {Settings.StorePath}"
                                End If
                            Catch
                                Result.ErrorMessage = $"Delete file {Settings.StorePath} from embedded database {Settings.NameAndCollection} failed. {Err.Description}"
                            End Try
                        Else
                            Result.ErrorMessage = $"Delete file from embedded database {Settings.NameAndCollection} failed. No path specified."
                        End If
                    ' Returns the same link text as a save, for an id that already exists.
                    Case "info", "get info"
                        If Settings.StorePath.Length > 0 Then
                            Try
                                FormatStorePath(Settings)
                                Dim fle As LiteFileInfo(Of String) = col.FindById(Settings.StorePath)
                                If fle IsNot Nothing Then
                                    Dim tmp As New clsActionBuiltInStoreFileLink
                                    tmp.DatabaseName = Settings.DatabaseName
                                    tmp.CollectionName = Settings.CollectionName
                                    tmp.Password = Settings.Password
                                    tmp.Id = fle.Id
                                    tmp.Size = fle.Length
                                    tmp.UploadDate = fle.UploadDate
                                    tmp.MimeType = fle.MimeType
                                    Result.AssignValue = tmp.ToString
                                    Result.Log.Add($"Read file info from embedded database {Settings.NameAndCollection} {fle.Id}")
                                Else
                                    Result.ErrorMessage = $"Read file info from embedded database failed. No file at {Settings.StorePath}"
                                End If
                            Catch
                                Result.ErrorMessage = $"Read file info from embedded database {Settings.NameAndCollection} failed. {Err.Description}"
                            End Try
                        Else
                            Result.ErrorMessage = $"Read file info from embedded database {Settings.NameAndCollection} failed. No path specified."
                        End If
                    ' StorePath is split into a folder prefix and an optional name pattern. Every
                    ' file whose id starts with the prefix matches, including files in deeper
                    ' folders, and the pattern is then applied with Like to the lower-cased file
                    ' name of each id. An empty name part selects everything under the prefix.
                    Case "list", "get list"
                        Try
                            Dim fnm As String = NameFromPath(Settings.StorePath).ToLower
                            Settings.StorePath = AppendForwardSlashIfMissing(DirectoryFromPathUNCStyle(Settings.StorePath))
                            If Not Settings.StorePath.StartsWith("$") Then Settings.StorePath = $"${Settings.StorePath}"
                            Dim col2 As ILiteStorage(Of String) = col
                            Dim fles As IEnumerable(Of LiteFileInfo(Of String)) = col2.Find(Function(x) x.Id.StartsWith(Settings.StorePath))
                            Dim resRows As New List(Of clsActionBuiltInStoreFileLink)

                            For Each fle As LiteFileInfo(Of String) In fles
                                Dim blnSelect As Boolean
                                If fnm.Length > 0 Then
                                    blnSelect = NameFromPath(fle.Id).ToLower Like fnm
                                Else
                                    blnSelect = True
                                End If
                                If blnSelect Then
                                    Dim tmp As New clsActionBuiltInStoreFileLink
                                    tmp.DatabaseName = Settings.DatabaseName
                                    tmp.CollectionName = Settings.CollectionName
                                    tmp.Password = Settings.Password
                                    tmp.Id = fle.Id
                                    tmp.Size = fle.Length
                                    tmp.UploadDate = fle.UploadDate
                                    tmp.MimeType = fle.MimeType
                                    resRows.Add(tmp)
                                End If
                            Next
                            ' Rows are serialized only for Json and CSV; any other ReturnAs leaves
                            ' AssignValue untouched while RecordsAffected still counts the files.
                            If resRows.Count > 0 Then
                                Result.RecordsAffected = resRows.Count
                                Select Case Settings.ReturnAs
                                    Case clsActionBuiltInStore.ReturnAsEnum.Json
                                        Result.AssignValue = JsonConvert.SerializeObject(resRows, Formatting.Indented)
                                        Result.Log.Add($"List files from embedded database {Settings.NameAndCollection} returned {resRows.Count} files.")
                                    Case clsActionBuiltInStore.ReturnAsEnum.CSV
                                        Dim objcsv As New Chilkat.Csv
                                        objcsv.HasColumnNames = True
                                        objcsv.SetColumnName(0, "DatabaseName")
                                        objcsv.SetColumnName(1, "CollectionName")
                                        objcsv.SetColumnName(2, "Id")
                                        objcsv.SetColumnName(3, "Size")
                                        objcsv.SetColumnName(4, "UploadDate")
                                        objcsv.SetColumnName(5, "MimeType")
                                        ' rowIdx starts at zero, so SetCell fills data rows in
                                        ' list order, and the upload date is written in SQL date
                                        ' format.
                                        Dim rowIdx As Integer
                                        For Each Item As clsActionBuiltInStoreFileLink In resRows
                                            objcsv.SetCell(rowIdx, 0, Item.DatabaseName)
                                            objcsv.SetCell(rowIdx, 1, Item.CollectionName)
                                            objcsv.SetCell(rowIdx, 2, Item.Id)
                                            objcsv.SetCell(rowIdx, 3, Item.Size.ToString)
                                            objcsv.SetCell(rowIdx, 4, DateAndTimeStringSQLFormat(Item.UploadDate))
                                            objcsv.SetCell(rowIdx, 5, Item.MimeType)
                                            rowIdx += 1
                                        Next
                                        Result.AssignValue = objcsv.SaveToString
                                        Result.Log.Add($"List files from embedded database {Settings.NameAndCollection} returned {resRows.Count} files as CSV.")
                                    Case Else
                                End Select
                            Else
                                Result.Log.Add($"List files from embedded database {Settings.NameAndCollection} returned no files.")
                            End If
                        Catch
                            Result.ErrorMessage = $"List files from embedded database {Settings.NameAndCollection} failed. {Err.Description}"
                            Return Result
                        End Try
                    ' Appends collection names comma-separated to AssignValue, skipping _chunks
                    ' collections; unlike GetCollections there is no sorting and no counts.
                    Case "collections"
                        Dim names = db.GetCollectionNames
                        For Each collectionName In names
                            If Not collectionName.EndsWith("_chunks") Then
                                If Result.AssignValue.Length > 0 Then Result.AssignValue &= ","
                                Result.AssignValue &= collectionName
                            End If
                        Next
                    Case "drop collection", "drop"
                        ' The _chunks companion is dropped only when the files collection itself
                        ' was dropped.
                        If db.DropCollection(Settings.CollectionName) Then
                            db.DropCollection($"{Settings.CollectionName}_chunks") 'also drops any extraneous orphaned chunks
                            Result.AssignValue = Settings.CollectionName
                            Result.Log.Add($"Embedded database {Settings.DatabaseName} collection {Settings.CollectionName} dropped.")
                        Else
                            Result.Log.Add($"Embedded database {Settings.DatabaseName} collection {Settings.CollectionName} not dropped.")
                        End If
                    Case Else
                        Result.ErrorMessage = "Invalid operation"
                End Select
            End Using

            Return Result
        Catch ex As Exception
            Result.ErrorMessage = Err.Description
            Return Result
        End Try
    End Function

    ''' <summary>
    ''' Normalizes StorePath into a storage id: the folder part with a trailing forward slash, then
    ''' the file name unless ExcludeFileName is set, then a leading $. Every call in this class
    ''' passes only Settings, so the file name is always kept.
    ''' </summary>
    Private Sub FormatStorePath(Settings As clsActionBuiltInStoreFiles, Optional ExcludeFileName As Boolean = False)
        Dim strName As String = NameFromPath(Settings.StorePath.Replace("/", "\"))
        Settings.StorePath = $"{AppendForwardSlashIfMissing(DirectoryFromPathUNCStyle(Settings.StorePath))}{IIf(Not ExcludeFileName, strName, "")}"
        If Not Settings.StorePath.StartsWith("$") Then Settings.StorePath = $"${Settings.StorePath}"
    End Sub

End Class
