' Holds the settings for opening a database reader: a connection settings object, the reader's
' variable name, a select statement, text for parameters and field assignments, a Json flag and a
' row limit. The constructor always creates a Connection, so ActionDescription can build on
' Connection.ActionDescription right away. ToString serializes the object with JsonSettings.
Imports Newtonsoft.Json
Imports LiteDB

Public Class clsActionDatabaseOpenReader

    Public Property _id As String

    Public Property ClassName As String = "DatabaseOpenReader"
    Public Property ClassDesc As String = "Open Database Reader"

    <JsonIgnore()>
<BsonIgnore()> Public Property ClassGroup As String = "Data"

    ''' <summary>
    ''' A nested settings object whose own description opens this action's description. Setting it
    ''' to Nothing would make ActionDescription fail.
    ''' </summary>
    Public Property Connection As clsActionDatabaseConnection


    Public Property Name As String = "" 'variable name for data reader
    Public Property SQLSelectStatement As String = "" 'select * from tbldata where [First]=@value
    Public Property SQLParameters As String = "" 'name, type, value,
    Public Property Json As Boolean
    Public Property FieldAssignments As String = "" 'name=$%fielda%
    Public Property MaxRows As Integer

    Public Sub New()
        _id = UniqueKey
        Connection = New clsActionDatabaseConnection
    End Sub

    <JsonIgnore()>
    <BsonIgnore()> Public ReadOnly Property ActionDescription() As String
        Get
            ' The text is the connection summary, then the unquoted reader name in the assign
            ' color, then "Using" and the select statement.
            Return Connection.ActionDescription & _
                MarkUpUnQuoted(Name, Theme.SyntaxColor.AssignToColor, False) & _
                MarkUp("Using", "", False) & MarkUp(SQLSelectStatement, Theme.SyntaxColor.Param2, False)
        End Get
    End Property


    Public Overrides Function ToString() As String
        Return JsonConvert.SerializeObject(Me, JsonSettings)
    End Function

End Class
