' Defines four data actions: an embedded LiteDB file store, a counter, a CSV reader and an Excel
' or CSV lookup. Each action gets a fresh _id from UniqueKey when constructed and serializes
' itself to JSON through ToString with the shared JsonSettings. Each builds a marked-up,
' human-readable ActionDescription from its settings. Properties tagged JsonIgnore and BsonIgnore
' are fixed or computed and stay out of both JSON and LiteDB storage. The file-store action also
' derives its database file path and LiteDB connection string from DatabaseName, Password and
' Operation.
Imports System.Text
Imports LiteDB
Imports Newtonsoft.Json

Public Class clsActionBuiltInStoreFiles
    Public Property _id As String
    Public Property ClassName As String = "BuiltInStoreFiles"
    Public Property ClassDesc As String = "Embedded Files Store"
    <JsonIgnore>
    <BsonIgnore>
    Public Property ClassGroup As String = "Data"
    Public Property DatabaseName As String = "FileStore"
    Public Property Password As String = ""
    Public Property CollectionName As String = ""
    Public Property Operation As String = "Save"
    Public Property LocalPath As String = ""
    Public Property LocalFiles As clsActionFileSelection
    Public Property StorePath As String = "/"
    Public Property SaveTo As String = ""
    Public Property SaveToBase64 As Boolean
    Public Property DeleteAfter As Boolean
    Public Property ReturnAs As Integer
    Public Property AssignTo As String = ""
    Public Property Base64Content As String = ""
    Public Sub New()
        ' LocalFiles is created here so the Upload/Save branch of ActionDescription has an object
        ' to read from.
        _id = UniqueKey
        LocalFiles = New clsActionFileSelection
    End Sub
    <JsonIgnore>
    <BsonIgnore>
    Public ReadOnly Property ActionDescription As String
        Get
            ' The text starts with "Database.Collection" followed by the operation name. With the
            ' defaults and no collection it reads "FileStore." then "Save". An operation not
            ' listed below keeps only these two parts.
            Dim cmd As String = $"{MarkUp($"{DatabaseName}.{CollectionName}", Theme.SyntaxColor.Param1, False)}{MarkUp(Operation)}"
            Select Case Operation
                Case "Upload", "Save"
                    ' An empty StorePath is shown as the root "/".
                    cmd &= LocalFiles.ActionDescription & MarkUp("To") &
                    MarkUp($"{ IIf(StorePath.Length > 0, StorePath, "/").ToString}", Theme.SyntaxColor.Param3) & MarkUpAssignTo(AssignTo, "Assign To")
                Case "Download", "Get"
                    ' IIf returns Object, hence the ToString. The delete-after marker appears only
                    ' when DeleteAfter is set.
                    cmd &= MarkUp(StorePath, Theme.SyntaxColor.Param2) & MarkUp("Save To") & MarkUp($"{SaveTo}", Theme.SyntaxColor.Param3) & IIf(DeleteAfter, MarkUp("(Delete After)", Theme.SyntaxColor.Param3), "").ToString & MarkUpAssignTo(AssignTo, "Assign Local Path To")
                Case "Delete"
                    cmd &= MarkUp(StorePath, Theme.SyntaxColor.Param3) & MarkUpAssignTo(AssignTo, "Assign To")
                Case "Get List", "List", "Get Info"
                    cmd &= MarkUp($"{StorePath}", Theme.SyntaxColor.Param2) & MarkUpAssignTo(AssignTo, "Assign To")
                Case "Drop Collection", "Drop"
                    cmd &= MarkUpAssignTo(AssignTo, "Assign To")
            End Select
            Return cmd
        End Get
    End Property
    <JsonIgnore>
    <BsonIgnore>
    Default Public ReadOnly Property ConnectionString(DBName As String) As String
        Get
            Dim connString As String = $"Filename={DatabasePath(DBName)};Connection=shared;"
            If Not String.IsNullOrEmpty(Password) Then
                ' Embedded double quotes are backslash-escaped so the quoted value is not cut
                ' short. For example, ab"c becomes Password="ab\"c";. The Password key is added
                ' only when a password is set.
                Dim quotedPassword As String = Password.Replace("""", "\""")
                connString &= $"Password=""{quotedPassword}"";"
            End If
            ' The match ignores case because Operation is lowercased first. Listed read operations
            ' open the file read-only. Any other operation, such as Save, Delete or Drop, opens it
            ' read-write.
            Select Case Operation.ToLower()
                Case "download", "get", "get link", "link", "get list", "list", "collections"
                    connString &= "ReadOnly=true;"
            End Select
            Return connString
        End Get
    End Property
    <JsonIgnore>
    <BsonIgnore>
    Public ReadOnly Property DatabasePath(DBName As String) As String
        Get
            ' Joins the store folder, the name and ".db". For example, a DataPath of C:\Data\ and
            ' DBName FileStore give C:\Data\EmbeddedStore\FileStore.db.
            Return $"{EmbeddedStorePath}{DBName}.db"
        End Get
    End Property
    <JsonIgnore>
    <BsonIgnore>
    Public ReadOnly Property EmbeddedStorePath As String
        Get
            Dim DefaultDB As String = $"{LocalSettings.DataPath}EmbeddedStore\"
            ' The folder is checked, and created if missing, on every read of this property.
            ' Callers therefore get a folder that exists before LiteDB opens a file in it.
            DefaultDB.CheckDirectoryExistsOrCreate
            Return DefaultDB
        End Get
    End Property
    <JsonIgnore>
    <BsonIgnore>
    Public ReadOnly Property NameAndCollection As String
        Get
            ' This is the same "Database.Collection" pair that heads ActionDescription, without
            ' markup.
            Return $"{DatabaseName}.{CollectionName}"
        End Get
    End Property
    Public Overrides Function ToString() As String
        Return JsonConvert.SerializeObject(Me, JsonSettings)
    End Function
End Class
Public Class clsActionCounter
    Public Property _id As String
    Public Property ClassName As String = "Counter"
    Public Property ClassDesc As String = "Counter"
    <JsonIgnore>
    <BsonIgnore>
    Public Property ClassGroup As String = "Data"
    Public Property Name As String = ""
    Public Property Value As String = ""
    Public Property SetValue As String = ""
    ''' <summary>
    ''' Holds an eSolutionCounterResetPeriod value as a plain integer. PeriodDesc maps it to text.
    ''' </summary>
    Public Property Period As Integer
    ''' <summary>
    ''' Holds an operation code from 0 to 4, mapped by OpDesc. ActionDescription checks code 3 (Set)
    ''' and code 4 (Get All) directly.
    ''' </summary>
    Public Property Operation As Integer
    Public Property AssignTo As String = ""
    Public Sub New()
        _id = UniqueKey
    End Sub
    <JsonIgnore>
    <BsonIgnore>
    Public ReadOnly Property ActionDescription As String
        Get
            ' When any statement fails, execution resumes at the next one, so the description
            ' comes back partial rather than raising an error.
            On Error Resume Next
            Dim cmd As String = MarkUp(OpDesc)
            ' Get All (code 4) shows no reset period.
            If Operation <> 4 Then cmd &= MarkUpUnQuoted(PeriodDesc, Theme.SyntaxColor.Param1)
            cmd &= $"{MarkUp("Name")}{MarkUp(Name, Theme.SyntaxColor.Param2)}"
            ' The current value appears in brackets only when one is set.
            If Value.Length > 0 Then cmd &= MarkUp($"({Value})", Theme.SyntaxColor.Param3)
            ' Only Set (code 3) shows the target value.
            If Operation = 3 Then cmd &= $"{MarkUp("To")}{MarkUp(SetValue, Theme.SyntaxColor.Param3)}"
            cmd &= MarkUpAssignTo(AssignTo)
            Return cmd
        End Get
    End Property
    Private ReadOnly Property PeriodDesc As String
        Get
            ' Any Period that matches none of the listed enum members, including unset values, is
            ' described as "Static".
            Select Case Period
                Case eSolutionCounterResetPeriod.Day
                    Return "Per Day"
                Case eSolutionCounterResetPeriod.DayOfWeek
                    Return "Per Day Of Week"
                Case eSolutionCounterResetPeriod.YearAndMonth
                    Return "Per Year/Month"
                Case eSolutionCounterResetPeriod.Year
                    Return "Per Year"
                Case eSolutionCounterResetPeriod.Month
                    Return "Per Month"
                Case eSolutionCounterResetPeriod.YearAndWeek
                    Return "Per Year/Week Number"
                Case eSolutionCounterResetPeriod.Hour
                    Return "Per Hour"
                Case eSolutionCounterResetPeriod.Minute
                    Return "Per Minute"
                Case Else
                    Return "Static"
            End Select
        End Get
    End Property
    Private ReadOnly Property OpDesc As String
        Get
            ' An unknown code gives an empty string, so the description then begins with the
            ' period text.
            Select Case Operation
                Case 0
                    Return "Increment"
                Case 1
                    Return "Decrement"
                Case 2
                    Return "Get"
                Case 3
                    Return "Set"
                Case 4
                    Return "Get All"
                Case Else
                    Return ""
            End Select
        End Get
    End Property
    Public Overrides Function ToString() As String
        Return JsonConvert.SerializeObject(Me, JsonSettings)
    End Function
End Class
Public Class clsActionCSVRead
    Public Property _id As String
    Public Property ClassName As String = "CSVRead"
    Public Property ClassDesc As String = "Read CSV"
    <JsonIgnore>
    <BsonIgnore>
    Public Property ClassGroup As String = "CSV"
    Public Property FileName As String = ""
    Public Property HasColumnNames As Boolean = True
    Public Property ReturnColumnNames As Boolean = True
    Public Property DeleteColumns As String = ""
    Public Property DeleteLastRows As Integer
    Public Property SortByColumn As String = ""
    Public Property SortAscending As Boolean
    Public Property TopRows As Integer
    Public Property AssignTo As String = ""
    Public Sub New()
        _id = UniqueKey
    End Sub
    <JsonIgnore>
    <BsonIgnore>
    Public ReadOnly Property ActionDescription As String
        Get
            ' Errors are skipped in the same way as in the counter's description.
            On Error Resume Next
            ' Only the file name and the assignment target are described. The sorting, trimming
            ' and column options are not shown.
            Dim cmd As String = MarkUp(FileName, Theme.SyntaxColor.Param1)
            cmd &= MarkUpAssignTo(AssignTo)
            Return cmd
        End Get
    End Property
    Public Overrides Function ToString() As String
        Return JsonConvert.SerializeObject(Me, JsonSettings)
    End Function
End Class
Public Class clsActionExcelLookup
    Public Property _id As String
    Public Property ClassName As String = "ExcelLookup"
    Public Property ClassDesc As String = "Lookup From Excel Or CSV"
    <JsonIgnore>
    <BsonIgnore>
    Public Property ClassGroup As String = "Data"
    Public Property ExcelFile As String = ""
    Public Property Password As String = ""
    ''' <summary>
    ''' Defaults to on.
    ''' </summary>
    Public Property CompressCSV As Boolean = True
    ''' <summary>
    ''' Holds pipe-formatted table text with the columns Sheet, Cell and Assign, which
    ''' ActionDescription parses through clsTableData.
    ''' </summary>
    Public Property FieldAssignments As String = ""
    Public Sub New()
        _id = UniqueKey
    End Sub
    <JsonIgnore>
    <BsonIgnore>
    Public ReadOnly Property ActionDescription As String
        Get
            Dim cmd As String = MarkUp(ExcelFile, Theme.SyntaxColor.Param2)
            ' The assignments are parsed and described only when some exist. Otherwise the
            ' description is just the file name.
            If FieldAssignments.Length > 0 Then
                Dim td As New clsTableData("", "")
                ' The format string is set before TableString so the text is split into these
                ' three columns.
                td.FormatString = "Sheet|Cell|Assign"
                td.TableString = FieldAssignments
                Dim sb As New StringBuilder
                For RowN As Integer = 0 To td.RowCount - 1
                    Dim Sheet As String = td.RowColString(RowN, 0)
                    Dim Cell As String = td.RowColString(RowN, 1)
                    Dim Assign As String = td.RowColString(RowN, 2)
                    If sb.Length > 0 Then sb.Append(",")
                    ' Each row is rendered as target=cell and joined by commas. For example, rows
                    ' with cell A1 assigned to x and cell B2 assigned to y give "x=A1,y=B2".
                    sb.Append($"{Assign}={Cell}")
                Next
                cmd &= MarkUp(sb.ToString, Theme.SyntaxColor.AssignToColor)
            End If
            Return cmd
        End Get
    End Property
    Public Overrides Function ToString() As String
        Return JsonConvert.SerializeObject(Me, JsonSettings)
    End Function
End Class
