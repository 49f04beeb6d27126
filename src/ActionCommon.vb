Imports ThinkAutomationCoreClasses
Public Class clsActionMessageStoreFolder
    ''' <summary>
    ''' Each new instance gets its own key from TGlobals.UniqueKey, since property initializers run
    ''' once per construction; ClassName and ClassDesc are plain serialized defaults.
    ''' </summary>
    Property _id As String = TGlobals.UniqueKey
    Property ClassName As String = "MessageStoreFolder"
    Property ClassDesc As String = "Set Message Store Folder"
    ''' <summary>
    ''' Marked to be skipped by both Newtonsoft.Json and LiteDB, so ClassGroup is never written by
    ''' ToString or stored in a document, and an instance read back always carries the initializer's
    ''' value.
    ''' </summary>
    <Newtonsoft.Json.JsonIgnore>
    <LiteDB.BsonIgnore>
    Property ClassGroup As String = "Common"

    Property FolderPath As String = ""
    Property AssignTo As String = ""

    ''' <summary>
    ''' Display-only text, also kept out of JSON and storage: the markup shows "To" followed by
    ''' FolderPath in the Param1 colour, and AssignTo does not appear in it.
    ''' </summary>
    <Newtonsoft.Json.JsonIgnore>
    <LiteDB.BsonIgnore>
    ReadOnly Property ActionDescription As String
        Get
            Return TGlobals.MarkUp("To") & TGlobals.MarkUp(Me.FolderPath, TGlobals.Theme.SyntaxColor.Param1)
        End Get
    End Property

    Public Overrides Function ToString() As String
        ' Serializes every public property not marked JsonIgnore, so the computed description and
        ' ClassGroup are left out of the text.
        Return Newtonsoft.Json.JsonConvert.SerializeObject(Me, TGlobals.JsonSettings)
    End Function
End Class

Public Class clsActionBuiltInStoreKeyValue
    Property _id As String = TGlobals.UniqueKey
    Property ClassName As String = "BuiltInStoreKeyValue"
    Property ClassDesc As String = "Embedded Value Store"
    <Newtonsoft.Json.JsonIgnore>
    <LiteDB.BsonIgnore>
    Property ClassGroup As String = "Data"
    ''' <summary>
    ''' Operation is matched as exact text in ActionDescription and OpenReadOnly but lower-cased in
    ''' GetAllSQL; the values tested are "Set", "Drop", "Get", "Delete", "Get All", "Find" and "get
    ''' count".
    ''' </summary>
    Property CollectionName As String = ""
    Property Operation As String = "Set"
    Property Key As String = ""
    ''' <summary>
    ''' LikeOperator, Sort and GetAllOption are small integer codes read by the Select Case blocks
    ''' below; Limit defaults to 1000, and any value of 0 or less drops the LIMIT clause.
    ''' </summary>
    Property LikeOperator As Integer
    Property Value As String = ""
    Property TTLSeconds As Integer
    Property Sort As Integer
    Property Limit As Integer = 1000
    Property GetAllOption As Integer
    Property AssignTo As String = ""

    ''' <summary>
    ''' Builds the display line from Operation; "Drop" omits the "In" word before the collection,
    ''' and any operation not listed below gets only the assign-to markup.
    ''' </summary>
    <Newtonsoft.Json.JsonIgnore>
    <LiteDB.BsonIgnore>
    ReadOnly Property ActionDescription As String
        Get
            Dim sVal As String = TGlobals.MarkUp(Me.Operation)
            If Me.Operation = "Drop" Then
                sVal &= TGlobals.MarkUp(Me.CollectionName, TGlobals.Theme.SyntaxColor.Param1)
            Else
                sVal &= TGlobals.MarkUp("In") & TGlobals.MarkUp(Me.CollectionName, TGlobals.Theme.SyntaxColor.Param1)
            End If
            Select Case Me.Operation
                Case "Set"
                    sVal &= TGlobals.MarkUp("Key") & TGlobals.MarkUp(Me.Key, TGlobals.Theme.SyntaxColor.Param2) & TGlobals.MarkUp("=") & TGlobals.MarkUp(Me.Value, TGlobals.Theme.SyntaxColor.Param2)
                    ' A TTL of 0 or less adds nothing, so no expiry note is shown.
                    If Me.TTLSeconds > 0 Then
                        sVal &= TGlobals.MarkUp($"(Expires After {Me.TTLSeconds} Seconds)", TGlobals.Theme.SyntaxColor.Param3)
                    End If
                Case "Get", "Delete"
                    sVal &= TGlobals.MarkUp("For Key") & TGlobals.MarkUp(Me.Key, TGlobals.Theme.SyntaxColor.Param2) & TGlobals.MarkUpAssignTo(Me.AssignTo, "Assign To")
                Case "Get All"
                    ' Code 2 is the only one labelled "Keys And Values" here, while GetAllSQL
                    ' selects both columns for any code other than 0 and 1, so a value such as 3
                    ' queries both columns but shows no label.
                    Select Case Me.GetAllOption
                        Case 0
                            sVal &= TGlobals.MarkUp("Keys")
                        Case 1
                            sVal &= TGlobals.MarkUp("Values")
                        Case 2
                            sVal &= TGlobals.MarkUp("Keys And Values")
                    End Select
                    sVal &= TGlobals.MarkUpAssignTo(Me.AssignTo, "Assign To")
                Case "Find"
                    sVal &= TGlobals.MarkUp("Where Key")
                    Select Case Me.LikeOperator
                        Case 0
                            sVal &= TGlobals.MarkUp("Starts With")
                        Case 1
                            sVal &= TGlobals.MarkUp("Ends With")
                        Case 2
                            sVal &= TGlobals.MarkUp("Contains")
                    End Select
                    sVal &= TGlobals.MarkUp(Me.Key, TGlobals.Theme.SyntaxColor.Param2) & TGlobals.MarkUpAssignTo(Me.AssignTo, "Assign To")
                Case Else
                    sVal &= TGlobals.MarkUpAssignTo(Me.AssignTo, "Assign To")
            End Select

            Return sVal
        End Get
    End Property

    ''' <summary>
    ''' Builds the query text for listing or searching a collection. For example, Operation "Find",
    ''' LikeOperator 0, GetAllOption 2, Sort 0, Limit 1000, collection "c" and key "ab" give "SELECT
    ''' _id,value FROM c WHERE _id LIKE 'ab%' ORDER BY _id LIMIT 1000".
    ''' </summary>
    <Newtonsoft.Json.JsonIgnore>
    <LiteDB.BsonIgnore>
    ReadOnly Property GetAllSQL(ForCollection As String, ForKey As String) As String
        Get
            ' A count returns at once, so the selection, filter, sort and limit options don't
            ' apply to it.
            If Me.Operation.ToLower = "get count" Then
                Return $"SELECT Count(*) FROM {ForCollection}"
            End If
            Dim sSQL As String = "SELECT "
            Select Case Me.GetAllOption
                Case 0
                    sSQL &= "_id"
                Case 1
                    sSQL &= "value"
                Case Else
                    sSQL &= "_id,value"
            End Select
            ' The collection name is inserted as given, while the key below is passed through
            ' SQLEscape before it is placed inside quotes.
            sSQL &= $" FROM {ForCollection}"
            If Me.Operation.ToLower = "find" Then
                ' A LikeOperator outside 0 to 2 adds no WHERE clause, so every row in the
                ' collection matches.
                Select Case Me.LikeOperator
                    Case 0
                        sSQL &= $" WHERE _id LIKE '{ForKey.SQLEscape}%'"
                    Case 1
                        sSQL &= $" WHERE _id LIKE '%{ForKey.SQLEscape}'"
                    Case 2
                        sSQL &= $" WHERE _id LIKE '%{ForKey.SQLEscape}%'"
                End Select
            End If
            ' Sort codes other than 0 and 1 add no ORDER BY, leaving the row order unspecified.
            Select Case Me.Sort
                Case 0
                    sSQL &= " ORDER BY _id"
                Case 1
                    sSQL &= " ORDER BY value"
            End Select
            If Me.Limit > 0 Then
                sSQL &= $" LIMIT {Me.Limit}"
            End If
            Return sSQL
        End Get
    End Property

    ''' <summary>
    ''' Points LiteDB at the single store file in shared connection mode, and adds ReadOnly=true
    ''' when OpenReadOnly allows it.
    ''' </summary>
    <Newtonsoft.Json.JsonIgnore>
    <LiteDB.BsonIgnore>
    ReadOnly Property ConnectionString As String
        Get
            Dim sRet As String = $"Filename={Me.DatabasePath};Connection=shared;"
            If Me.OpenReadOnly Then
                sRet &= "ReadOnly=true;"
            End If
            Return sRet
        End Get
    End Property

    ''' <summary>
    ''' The match is case-sensitive: only "Get" and "Get All" open read-only, and every other
    ''' operation, including a differently cased one, opens writable.
    ''' </summary>
    <Newtonsoft.Json.JsonIgnore>
    <LiteDB.BsonIgnore>
    ReadOnly Property OpenReadOnly As Boolean
        Get
            Try
                Select Case Me.Operation
                    Case "Get", "Get All"
                        Return True
                    Case Else
                        Return False
                End Select
            Catch ex As Exception
            End Try
            Return False
        End Get
    End Property

    ''' <summary>
    ''' The folder is the data path with "EmbeddedStore\" appended directly, and
    ''' CheckDirectoryExistsOrCreate is called on it every time this property is read.
    ''' </summary>
    <Newtonsoft.Json.JsonIgnore>
    <LiteDB.BsonIgnore>
    ReadOnly Property EmbeddedStorePath As String
        Get
            Dim sPath As String = $"{TGlobals.LocalSettings.DataPath}EmbeddedStore\"
            sPath.CheckDirectoryExistsOrCreate()
            Return sPath
        End Get
    End Property

    <Newtonsoft.Json.JsonIgnore>
    <LiteDB.BsonIgnore>
    ReadOnly Property DatabasePath As String
        Get
            Return $"{Me.EmbeddedStorePath}{Me.DatabaseName}"
        End Get
    End Property

    ''' <summary>
    ''' A fixed file name, so every key/value step shares one database file and keeps its data apart
    ''' only by collection name.
    ''' </summary>
    <Newtonsoft.Json.JsonIgnore>
    <LiteDB.BsonIgnore>
    ReadOnly Property DatabaseName As String
        Get
            Return "Key_Value_Pair_Store.db"
        End Get
    End Property

    Public Overrides Function ToString() As String
        Return Newtonsoft.Json.JsonConvert.SerializeObject(Me, TGlobals.JsonSettings)
    End Function
End Class


Public Class clsActionBuiltInStore
    Property _id As String = TGlobals.UniqueKey
    Property ClassName As String = "BuiltInStore"
    Property ClassDesc As String = "Embedded Data Store"
    <Newtonsoft.Json.JsonIgnore>
    <LiteDB.BsonIgnore>
    Property ClassGroup As String = "Data"

    ''' <summary>
    ''' DatabaseName is a bare name; DatabasePath adds the store folder and the ".db" extension, and
    ''' ParseConnectionString can overwrite it along with Password.
    ''' </summary>
    Property DatabaseName As String = "DataStore"
    Property Password As String = ""
    Property CollectionName As String = ""
    Property EnsureIndex As String = ""
    Property ExistingId As String = ""
    Property Operation As String = "Insert"
    Property Json As String = ""
    Property SQL As String = ""
    Property SQLParameters As String = ""
    ''' <summary>
    ''' Holds a ReturnAsEnum position as an integer, so the default 0 means Text.
    ''' </summary>
    Property ReturnAs As Integer
    Property AssignTo As String = ""
    ''' <summary>
    ''' The ReturnAs numbers, shared by the embedded files store step.
    ''' </summary>
    Public Enum ReturnAsEnum
        Text
        Json
        CSV
    End Enum

    <Newtonsoft.Json.JsonIgnore>
    <LiteDB.BsonIgnore>
    ReadOnly Property ActionDescription As String
        Get
            ' The header shows "Database.Collection" only when a collection is set, otherwise just
            ' the database name; Insert labels its target "Assign Id To" while the other
            ' operations use "Assign To".
            Dim sVal As String = $"{TGlobals.MarkUp($"{Me.DatabaseName}{IIf(Me.CollectionName.Length > 0, $".{Me.CollectionName}", "")}", TGlobals.Theme.SyntaxColor.Param1)}{TGlobals.MarkUp(Me.Operation)}"
            Select Case Me.Operation
                Case "Insert"
                    sVal &= TGlobals.MarkUp(Me.Json, TGlobals.Theme.SyntaxColor.Param2) & TGlobals.MarkUpAssignTo(Me.AssignTo, "Assign Id To")
                Case "Update"
                    sVal &= TGlobals.MarkUp(Me.Json, TGlobals.Theme.SyntaxColor.Param2) & TGlobals.MarkUp("WHERE ID=") & TGlobals.MarkUp(Me.ExistingId, TGlobals.Theme.SyntaxColor.Param3) & TGlobals.MarkUpAssignTo(Me.AssignTo, "Assign To")
                Case "Delete", "Get"
                    sVal &= TGlobals.MarkUp("WHERE ID=") & TGlobals.MarkUp(Me.ExistingId, TGlobals.Theme.SyntaxColor.Param3) & TGlobals.MarkUpAssignTo(Me.AssignTo, "Assign To")
                Case "SQL"
                    sVal &= TGlobals.MarkUp(Me.SQL, TGlobals.Theme.SyntaxColor.Param2) & TGlobals.MarkUpAssignTo(Me.AssignTo, "Assign To")
                Case Else
                    sVal &= TGlobals.MarkUpAssignTo(Me.AssignTo, "Assign To")
            End Select
            Return sVal
        End Get
    End Property

    <Newtonsoft.Json.JsonIgnore>
    <LiteDB.BsonIgnore>
    Default ReadOnly Property ConnectionString(DBName As String) As String
        Get
            ' For example, DBName "Orders" with Password "x" gives
            ' "Filename=<store>Orders.db;Connection=shared;Password="x";", with "ReadOnly=true;"
            ' added when OpenReadOnly is set.
            Dim sRet As String = $"Filename={Me.DatabasePath(DBName)};Connection=shared;"
            ' An empty or missing password adds no Password setting. Embedded double quotes are
            ' escaped and the value is wrapped in quotes, so a"b becomes Password="a\"b";.
            If Not String.IsNullOrEmpty(Me.Password) Then
                sRet &= $"Password=""{Me.Password.Replace("""", "\""")}"";"
            End If
            If Me.OpenReadOnly Then
                sRet &= "ReadOnly=true;"
            End If
            Return sRet
        End Get
    End Property

    ''' <summary>
    ''' Takes a six-column parameter table (Name|Type|Size|Precision|Scale|Value) and keeps only
    ''' Name, Type and Value for each row in SQLParameters. Because the assignment comes last, any
    ''' failure while reading or copying leaves SQLParameters as it was.
    ''' </summary>
    WriteOnly Property SQLLookupParameters() As String
        Set(value As String)
            Try
                Dim ParamsTable As New clsTableData("", "")
                ParamsTable.FormatString = "Name|Type|Size|Precision|Scale|Value"
                ParamsTable.TableString = value
                Dim ParamsTable2 As New clsTableData("", "")
                ParamsTable2.FormatString = "Name|Type|Value"
                Dim i As Integer
                For i = 0 To ParamsTable.RowCount - 1
                    ParamsTable2.RowColString(i, 0) = ParamsTable.RowColString(i, "Name")
                    ParamsTable2.RowColString(i, 1) = ParamsTable.RowColString(i, "Type")
                    ParamsTable2.RowColString(i, 2) = ParamsTable.RowColString(i, "Value")
                Next
                Me.SQLParameters = ParamsTable2.TableString
            Catch ex As Exception
            End Try
        End Set
    End Property

    ''' <summary>
    ''' Reads only the "database" and "password" settings, matched case-insensitively after
    ''' trimming. Parts without "=" and any other keys are ignored, and each part splits at its
    ''' first "=", so "Database=Sales;Password=p=1" gives DatabaseName "Sales" and Password "p=1".
    ''' An exception stops parsing and keeps whatever was already assigned.
    ''' </summary>
    Sub ParseConnectionString(ConnectionString As String)
        Try
            Dim lConnectionString As List(Of String) = ConnectionString.SplitToList(";")
            For Each Setting As String In lConnectionString
                Dim i As Integer = Setting.IndexOf("=")
                If i <> -1 Then
                    Dim key As String = Setting.Substring(0, i).Trim()
                    Dim value1 As String = Setting.Substring(i + 1).Trim()
                    Select Case key.ToLower()
                        Case "database"
                            Me.DatabaseName = value1.TrimBlanks
                        Case "password"
                            Me.Password = value1.TrimBlanks
                    End Select
                End If
            Next
        Catch ex As Exception
        End Try

    End Sub
    ''' <summary>
    ''' Decides whether the connection string asks for ReadOnly. "get" and "kbsearch" always do, and
    ''' "sql" does unless the text contains one of the listed write keywords, checked as plain
    ''' case-insensitive substrings anywhere in it. "SELECT * FROM t" opens read-only, while "SELECT
    ''' * INTO x FROM t" does not because of "into ". A null Operation throws on ToLower, is caught
    ''' and ends at the final False.
    ''' </summary>
    <Newtonsoft.Json.JsonIgnore>
    <LiteDB.BsonIgnore>
    ReadOnly Property OpenReadOnly As Boolean
        Get
            Try
                Select Case Me.Operation.ToLower
                    Case "get", "kbsearch"
                        Return True
                    Case "sql"
                        If Me.SQL.ContainsCaseInsensitive("insert ") Or
                           Me.SQL.ContainsCaseInsensitive("update ") Or
                           Me.SQL.ContainsCaseInsensitive("delete ") Or
                           Me.SQL.ContainsCaseInsensitive("for update") Or
                           Me.SQL.ContainsCaseInsensitive("drop ") Or
                           Me.SQL.ContainsCaseInsensitive("create ") Or
                           Me.SQL.ContainsCaseInsensitive("rename ") Or
                           Me.SQL.ContainsCaseInsensitive("into ") Then
                            Return False
                        End If
                        Return True
                    Case Else
                        Return False
                End Select
            Catch ex As Exception
            End Try
            Return False
        End Get
    End Property

    <Newtonsoft.Json.JsonIgnore>
    <LiteDB.BsonIgnore>
    ReadOnly Property EmbeddedStorePath As String
        Get
            ' Unlike the key/value store, the folder comes straight from the local settings; it is
            ' checked or created on each read.
            Dim sPath As String = TGlobals.LocalSettings.EmbeddedStorePath
            sPath.CheckDirectoryExistsOrCreate()
            Return sPath
        End Get
    End Property

    <Newtonsoft.Json.JsonIgnore>
    <LiteDB.BsonIgnore>
    ReadOnly Property DatabasePath(DBName As String) As String
        Get
            ' Folder and name are joined without adding a separator, so "Orders" becomes
            ' "<folder>Orders.db".
            Return $"{Me.EmbeddedStorePath}{DBName}.db"
        End Get
    End Property

    <Newtonsoft.Json.JsonIgnore>
    <LiteDB.BsonIgnore>
    ReadOnly Property NameAndCollection As String
        Get
            ' The dot is always included, so an empty CollectionName gives "DataStore." with the
            ' default database name.
            Return $"{Me.DatabaseName}.{Me.CollectionName}"
        End Get
    End Property

    Public Overrides Function ToString() As String
        Return Newtonsoft.Json.JsonConvert.SerializeObject(Me, TGlobals.JsonSettings)
    End Function
    ''' <summary>
    ''' Uses the same serialization as ToString, but with TGlobals.JsonSettingsCompresssedEncoded
    ''' instead of TGlobals.JsonSettings.
    ''' </summary>
    Public Function ToStringAsciiEncoded() As String
        Return Newtonsoft.Json.JsonConvert.SerializeObject(Me, TGlobals.JsonSettingsCompresssedEncoded)
    End Function
End Class
