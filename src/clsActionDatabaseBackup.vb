''' <summary>
''' Holds the settings for copying tables from a source database connection to a target one: the two
''' connections, which tables to copy, an auto-increment flag and an assignment target.
''' ActionDescription builds a marked-up summary in a fixed order: source description, table choice,
''' target description, then the AssignTo markup. ToString serialises the instance to JSON.
''' </summary>
Public Class clsActionDatabaseBackup

    Public Property _id As String
    Public Property ClassName As String = "DatabaseBackup"
    Public Property ClassDesc As String = "Copy A Database"
    ''' <summary>
    ''' Never serialized, so every instance keeps "Data" from the initializer.
    ''' </summary>
    <Newtonsoft.Json.JsonIgnore()>
    <LiteDB.BsonIgnore>
    Public Property ClassGroup As String = "Data"

    Public Property Connection As clsActionDatabaseConnection
    Public Property ToConnection As clsActionDatabaseConnection

    ''' <summary>
    ''' AllTables defaults to False, so a new instance describes the Tables string, which starts
    ''' empty rather than Nothing.
    ''' </summary>
    Public Property AllTables As Boolean
    Public Property Tables As String = ""
    Public Property IncludeAutoInc As Boolean = True
    Public Property AssignTo As String = ""

    Public Sub New()
        Me._id = TGlobals.UniqueKey()

        ' Both connections exist from construction, so ActionDescription can read them without
        ' null checks.
        Me.Connection = New clsActionDatabaseConnection
        Me.ToConnection = New clsActionDatabaseConnection
    End Sub

    <Newtonsoft.Json.JsonIgnore()>
    <LiteDB.BsonIgnore>
    Public ReadOnly Property ActionDescription As String
        Get
            ' The source connection's text leads, so the summary reads from left to right as
            ' source, tables, target.
            Dim strDesc As String = Me.Connection.ActionDescription

            strDesc &= TGlobals.MarkUp("Copy")

            ' Tables appears in the summary only when AllTables is False.
            If Me.AllTables = False Then
                strDesc &= TGlobals.MarkUp("Tables") & TGlobals.MarkUp(Me.Tables, TGlobals.Theme.SyntaxColor.Param1)
            Else
                strDesc &= TGlobals.MarkUp("All Tables")
            End If

            strDesc &= TGlobals.MarkUp("To")
            strDesc &= Me.ToConnection.ActionDescription
            strDesc &= TGlobals.MarkUpAssignTo(Me.AssignTo, "Assign To")

            Return strDesc
        End Get
    End Property

    Public Overrides Function ToString() As String
        ' ActionDescription and ClassGroup carry JsonIgnore, so neither appears in this output.
        Return Newtonsoft.Json.JsonConvert.SerializeObject(Me, TGlobals.JsonSettings)
    End Function

End Class
