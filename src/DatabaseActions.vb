' Holds the settings for workflow actions that read and write databases, plus one action that sets
' a message store flag. Each action class creates its own id and its own
' clsActionDatabaseConnection in its constructor. Each builds a marked-up ActionDescription by
' starting from the connection's description and appending its own SQL and target variables.
' ToString serializes the object to JSON with the shared JsonSettings. Properties marked with both
' ignore attributes are left out of JSON and LiteDB storage, so ClassGroup and every computed
' property is rebuilt from code rather than loaded.
Option Compare Text

Imports Newtonsoft.Json

Public Class clsActionDatabaseUpdate
    Public Property _id As String
    Public Property ClassName As String
    Public Property ClassDesc As String
    ''' <summary>
    ''' ClassGroup is never stored, so after loading it keeps the value the constructor assigned.
    ''' </summary>
    <JsonIgnoreAttribute>
    <LiteDB.BsonIgnore>
    Public Property ClassGroup As String
    Public Property Connection As clsActionDatabaseConnection
    Public Property AssignTo As String

    Sub New()
        ClassName = "DatabaseUpdate"
        ClassDesc = "Update A Database Using Extracted Fields"
        ClassGroup = "Data"
        AssignTo = ""
        ' Each new instance gets a fresh key; when Newtonsoft deserializes, the constructor runs
        ' first and the stored _id then replaces this value through the setter.
        _id = UniqueKey()
        Me.Connection = New clsActionDatabaseConnection
    End Sub

    <JsonIgnoreAttribute>
    <LiteDB.BsonIgnore>
    Public ReadOnly Property ActionDescription As String
        Get
            ' AssignTo is passed to MarkUpAssignTo even when it is empty; how an empty value is
            ' rendered is left to that helper.
            Return Me.Connection.ActionDescription & MarkUpAssignTo(AssignTo, "Assign To")
        End Get
    End Property

    Public Overrides Function ToString() As String
        Return JsonConvert.SerializeObject(Me, JsonSettings)
    End Function
End Class

''' <summary>
''' Describes one database target, with its type, connection text and timeout, and is shared in
''' shape by every database action here.
''' </summary>
Public Class clsActionDatabaseConnection
    Public Sub New()
        Me.ConnectionString = ""
        ' The timeout default is 30; no unit is applied within this class.
        Me.TimeOut = 30
    End Sub
    Public Property DBType As DatabaseType
    Public Property ConnectionString As String
    Public Property TimeOut As Integer

    <JsonIgnoreAttribute>
    <LiteDB.BsonIgnore>
    Public ReadOnly Property Provider As String
        Get
            ' Short provider token used in the "provider=" prefix; SQLServerAzure maps to the same
            ' token as SQLServer, and Embedded or any unlisted type yields "".
            Select Case Me.DBType
                Case DatabaseType.SQLServer, DatabaseType.SQLServerAzure
                    Return "SQL Server"
                Case DatabaseType.MySQL
                    Return "MySQL"
                Case DatabaseType.SQLite
                    Return "SQLite"
                Case DatabaseType.Oracle
                    Return "Oracle"
                Case DatabaseType.PostgreSQL
                    Return "PostgreSQL"
                Case DatabaseType.DB2
                    Return "DB2"
                Case DatabaseType.Firebird
                    Return "FirebirdClient"
                Case DatabaseType.Access
                    Return "MS Access"
                Case DatabaseType.ODBC
                    Return "ODBC"
                Case DatabaseType.OleDB
                    Return "OLE DB"
                Case Else
                    Return ""
            End Select
        End Get
    End Property
    <JsonIgnoreAttribute>
    <LiteDB.BsonIgnore>
    Public ReadOnly Property DataTypesForGrid As String
        Get
            ' Pipe-separated choices with an empty first entry, so the first option in the list is
            ' blank.
            Return "|No Value|Char|VarChar|Text|nChar|nVarChar|nText|Integer|Bit|Boolean|SmallInt|TinyInt|BigInt|Decimal|Currency|Double|Single|Date|DateTime|DateTime2|Time|TimeStamp|TimeStampTZ|Binary|Blob|Guid"
        End Get
    End Property

    <JsonIgnoreAttribute>
    <LiteDB.BsonIgnore>
    Public ReadOnly Property ConnectionStringWithProvider As String
        Get
            ' Builds on ConnectionStringWithoutProvider so a stored prefix is not doubled; for
            ' example, SQLServer with "Server=a" gives "provider=SQL Server;Server=a".
            Return $"provider={Provider};{ConnectionStringWithoutProvider}"
        End Get
    End Property

    <JsonIgnoreAttribute>
    <LiteDB.BsonIgnore>
    Public ReadOnly Property ConnectionStringWithoutProvider As String
        Get
            If Not String.IsNullOrEmpty(Me.ConnectionString) Then
                ' The check ignores case and leading spaces, but the Replace below matches the
                ' exact text "provider=<Provider>;" against the untrimmed string.
                If Me.ConnectionString.ToLower.Trim.StartsWith("provider=") Then
                    ' Removes at most the first match, starting from the first character; for
                    ' example, SQLite with "provider=SQLite;Data Source=x.db" returns "Data
                    ' Source=x.db". If the stored token differs from Provider, the string comes
                    ' back unchanged and untrimmed.
                    Return Replace(Me.ConnectionString, $"provider={Provider};", "", 1, 1)
                Else
                    Return Me.ConnectionString.Trim
                End If
            Else
                Return ""
            End If
        End Get
    End Property

    <JsonIgnoreAttribute>
    <LiteDB.BsonIgnore>
    Public ReadOnly Property ProviderName As String
        Get
            ' Display names, which differ from Provider for SQLServerAzure, Firebird, ODBC and
            ' OleDB, and which cover Embedded where Provider has no case.
            Select Case Me.DBType
                Case DatabaseType.SQLServer
                    Return "SQL Server"
                Case DatabaseType.SQLServerAzure
                    Return "SQL Server Azure"
                Case DatabaseType.MySQL
                    Return "MySQL"
                Case DatabaseType.SQLite
                    Return "SQLite"
                Case DatabaseType.Oracle
                    Return "Oracle"
                Case DatabaseType.PostgreSQL
                    Return "PostgreSQL"
                Case DatabaseType.DB2
                    Return "DB2"
                Case DatabaseType.Firebird
                    Return "Firebird"
                Case DatabaseType.Access
                    Return "MS Access"
                Case DatabaseType.ODBC
                    Return "ODBC Data Source"
                Case DatabaseType.OleDB
                    Return "OleDB Data Source"
                Case DatabaseType.Embedded
                    Return "Embedded Database"
                Case Else
                    Return ""
            End Select
        End Get
    End Property
    <JsonIgnoreAttribute>
    <LiteDB.BsonIgnore>
    Public ReadOnly Property ActionDescription As String
        Get
            Dim desc As String = ""
            desc &= MarkUpDatabaseType(Me.DBType)
            desc &= MarkUp("On")
            ' The raw connection string goes through ConnectionStringInstance and
            ' EncloseInQuotesIfNotVar before it is marked up in the first parameter color.
            desc &= MarkUp(EncloseInQuotesIfNotVar(ConnectionStringInstance(Me.ConnectionString)), Theme.SyntaxColor.Param1)
            Return desc
        End Get
    End Property
End Class
Public Class clsActionDatabaseCommand
    Public Property _id As String
    Public Property ClassName As String
    Public Property ClassDesc As String
    <JsonIgnoreAttribute>
    <LiteDB.BsonIgnore>
    Public Property ClassGroup As String
    Public Property Connection As clsActionDatabaseConnection
    Public Property SQL As String
    ''' <summary>
    ''' Only the value 1 is treated as a stored procedure in ActionDescription; any other value is
    ''' described as an SQL statement.
    ''' </summary>
    Public Property CommandType As Integer
    ''' <summary>
    ''' A value of 0 labels the assignment "Rows Affected"; any other value labels it "Assign To".
    ''' </summary>
    Public Property ReturnType As Integer
    Public Property Parameters As String
    Public Property AssignTo As String

    Public Sub New()
        ClassName = "DatabaseCommand"
        ClassDesc = "Execute A Database Command"
        ClassGroup = "Data"
        SQL = ""
        ' Defaults to 1, so a new command is described as a stored procedure until this is
        ' changed.
        CommandType = 1
        Parameters = ""
        AssignTo = ""
        _id = UniqueKey()
        Me.Connection = New clsActionDatabaseConnection
    End Sub

    <JsonIgnoreAttribute>
    <LiteDB.BsonIgnore>
    Public ReadOnly Property ActionDescription As String
        Get
            Dim desc As String
            desc = Me.Connection.ActionDescription & MarkUp(Me.SQL, Theme.SyntaxColor.Param2)
            If Me.CommandType = 1 Then
                desc &= MarkUp("(Stored Procedure)", Theme.SyntaxColor.Param3)
            Else
                desc &= MarkUp("(SQL Statement)", Theme.SyntaxColor.Param3)
            End If
            ' The assignment part is left out entirely when AssignTo is null or empty.
            If Not String.IsNullOrEmpty(Me.AssignTo) Then
                If Me.ReturnType = 0 Then
                    desc &= MarkUpAssignTo(Me.AssignTo, "Rows Affected")
                Else
                    desc &= MarkUpAssignTo(Me.AssignTo, "Assign To")
                End If
            End If
            Return desc
        End Get
    End Property

    <JsonIgnoreAttribute>
    <LiteDB.BsonIgnore>
    Public ReadOnly Property ParametersFormatString As String
        Get
            ' Column layout for the parameter grid: pipe-separated columns, some followed by a
            ' comma and a type with a number in parentheses.
            Return "Name|Type,String(90)|Direction,String(90)|Assign Result To|Size,Integer(55)|Precision,Integer(60)|Scale,Integer(55)|%Value"
        End Get
    End Property

    <JsonIgnoreAttribute>
    <LiteDB.BsonIgnore>
    Public ReadOnly Property ParametersDirectionString As String
        Get
            ' Direction choices with an empty first entry, in the same pipe format as
            ' DataTypesForGrid.
            Return "|Input|Output|Input And Output|Return Value"
        End Get
    End Property

    Public Overrides Function ToString() As String
        Return JsonConvert.SerializeObject(Me, JsonSettings)
    End Function
End Class

Public Class clsActionDatabaseUpdateCustom
    Public Property _id As String
    Public Property ClassName As String
    Public Property ClassDesc As String
    <JsonIgnoreAttribute>
    <LiteDB.BsonIgnore>
    Public Property ClassGroup As String
    Public Property Connection As clsActionDatabaseConnection
    Public Property SQLInsert As String
    Public Property SQLInsertParameters As String
    Public Property SQLSelect As String
    Public Property SQLSelectParameters As String
    Public Property SQLUpdate As String
    Public Property SQLUpdateParameters As String
    Public Property AssignInsertRowsTo As String
    Public Property AssignUpdateRowsTo As String
    Sub New()
        ClassName = "DatabaseUpdateCustom"
        ClassDesc = "Update A Database Using Custom SQL"
        ClassGroup = "Data"
        Me.SQLInsert = ""
        Me.SQLInsertParameters = ""
        Me.SQLSelect = ""
        Me.SQLSelectParameters = ""
        Me.SQLUpdate = ""
        Me.SQLUpdateParameters = ""
        Me.AssignInsertRowsTo = ""
        Me.AssignUpdateRowsTo = ""
        _id = UniqueKey()
        Me.Connection = New clsActionDatabaseConnection
    End Sub
    <JsonIgnoreAttribute>
    <LiteDB.BsonIgnore>
    Public ReadOnly Property ActionDescription As String
        Get
            ' The description shows only the connection; none of the three SQL texts or assignment
            ' targets are included.
            Return Me.Connection.ActionDescription
        End Get
    End Property
    Public Overrides Function ToString() As String
        Return JsonConvert.SerializeObject(Me, JsonSettings)
    End Function
End Class

Public Class clsActionDatabaseLookup
    Public Property _id As String
    Public Property ClassName As String
    Public Property ClassDesc As String
    <JsonIgnoreAttribute>
    <LiteDB.BsonIgnore>
    Public Property ClassGroup As String
    Public Property Connection As clsActionDatabaseConnection
    Public Property SQLSelectStatement As String
    Public Property SQLParameters As String
    Public Property FieldAssignments As String
    ''' <summary>
    ''' Defaults to 1000 in the constructor.
    ''' </summary>
    Public Property MaxRows As Integer
    Public Property AssignJsonTo As String
    Public Property AssignCSVTo As String
    Public Property AssignRowCountTo As String

    Public Sub New()
        ClassName = "DatabaseLookup"
        ClassDesc = "Lookup From A Database"
        Me.ClassGroup = "Data"
        Me.SQLSelectStatement = ""
        Me.SQLParameters = ""
        Me.FieldAssignments = ""
        Me.MaxRows = 1000
        Me.AssignJsonTo = ""
        Me.AssignCSVTo = ""
        Me.AssignRowCountTo = ""
        _id = UniqueKey()
        Me.Connection = New clsActionDatabaseConnection
    End Sub

    <JsonIgnoreAttribute>
    <LiteDB.BsonIgnore>
    Public ReadOnly Property ActionDescription As String
        Get
            Dim desc As String = Me.Connection.ActionDescription & MarkUp(Me.SQLSelectStatement, Theme.SyntaxColor.Param2)

            ' FieldAssignments holds entries separated by Chr(27), and each entry holds two parts
            ' split by a tab.
            If Me.FieldAssignments.Length > 0 Then
                Dim l As List(Of String) = Me.FieldAssignments.Split(Chr(27)).ToList
                Dim strEntry As String
                Dim idx As Integer
                Dim sbAssignments As New Text.StringBuilder
                For Each strEntry In l
                    If strEntry.Length > 0 Then
                        idx = strEntry.IndexOf(vbTab)
                        ' Only entries whose tab comes after at least one character are used;
                        ' empty entries, entries without a tab, and entries starting with a tab
                        ' are skipped.
                        If idx > 0 Then
                            If sbAssignments.Length > 0 Then sbAssignments.Append(",")
                            ' Swaps the parts around "=": the entry "Name<tab>vName" becomes
                            ' "vName=Name". Entries are joined with commas and no spaces.
                            sbAssignments.Append($"{strEntry.Substring(idx + 1)}={strEntry.Substring(0, idx)}")
                        End If
                    End If
                Next
                desc &= MarkUp(sbAssignments.ToString, Theme.SyntaxColor.AssignToColor)
            End If

            ' The three targets are appended in this order whether or not they are set; how empty
            ' targets show depends on MarkUpAssignTo.
            desc &= MarkUpAssignTo(Me.AssignRowCountTo, "Assign Row Count To")
            desc &= MarkUpAssignTo(Me.AssignCSVTo, "Assign CSV To")
            desc &= MarkUpAssignTo(Me.AssignJsonTo, "Assign Json To")

            Return desc
        End Get
    End Property

    Public Overrides Function ToString() As String
        Return JsonConvert.SerializeObject(Me, JsonSettings)
    End Function
End Class

Public Class clsActionSetFlag
    Public Property _id As String
    Public Property ClassName As String
    Public Property ClassDesc As String
    <JsonIgnoreAttribute>
    <LiteDB.BsonIgnore>
    Public Property ClassGroup As String
    Public Property Flag As String
    Public Sub New()
        ClassName = "SetFlag"
        ClassDesc = "Set Message Store Flag"
        ClassGroup = "General"
        Flag = ""
        _id = UniqueKey()
    End Sub

    <JsonIgnoreAttribute>
    <LiteDB.BsonIgnore>
    Public ReadOnly Property ActionDescription As String
        Get
            Dim strFlagName As String = ""
            ' Flag is stored as text and converted to an index; only a value above zero is looked
            ' up in LocalSettings.Settings.
            Dim FlagState As Integer = IntFromString(Me.Flag)
            If FlagState > 0 Then
                Dim ff As clsSettingsMessageStoreFlag = LocalSettings.Settings(FlagState)
                ' A lookup that returns Nothing leaves the name empty, so only the raw flag value
                ' is shown.
                If Not ff Is Nothing Then
                    strFlagName = ff.Description
                End If
            End If
            ' IIf evaluates both branches, so MarkUp runs even when the name is empty; the
            ' parenthesised name is appended only when it has text.
            Return $"{MarkUp("To")}{MarkUp(Me.Flag, Theme.SyntaxColor.Param1)}{IIf(strFlagName.Length > 0, MarkUp($"({strFlagName})", Theme.SyntaxColor.Param2), "")}"
        End Get
    End Property

    Public Overrides Function ToString() As String
        Return JsonConvert.SerializeObject(Me, JsonSettings)
    End Function
End Class
