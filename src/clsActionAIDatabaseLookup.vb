Imports Newtonsoft.Json
Imports LiteDB

''' <summary>
''' Stored settings for one AI database lookup step: the AI provider (ProviderId) turns Question
''' into a SELECT over the tables named in Tables, which runs on Connection; the rows go to the
''' assign variables as in clsActionDatabaseLookup.
''' </summary>
Public Class clsActionAIDatabaseLookup
    Public Property _id As String
    Public Property ClassName As String = "AIDatabaseLookup"
    Public Property ClassDesc As String = "AI Database Lookup"
    <JsonIgnore>
    <BsonIgnore>
    Public Property ClassGroup As String = "Data"

    Public Property ProviderId As String = ""
    Public Property Connection As clsActionDatabaseConnection
    Public Property Tables As String = ""
    Public Property Question As String = ""
    Public Property MaxRows As Integer = 1000
    Public Property AssignSQLTo As String = ""
    Public Property AssignJsonTo As String = ""
    Public Property AssignCSVTo As String = ""

    Public Sub New()
        _id = TGlobals.UniqueKey
        Connection = New clsActionDatabaseConnection
    End Sub

    <JsonIgnore>
    <BsonIgnore>
    Public ReadOnly Property ActionDescription As String
        Get
            Dim desc As String = Connection.ActionDescription & TGlobals.MarkUp("Ask") & TGlobals.MarkUpQuoted(Question, TGlobals.Theme.SyntaxColor.Param2)
            If Tables.Length > 0 Then desc &= TGlobals.MarkUp("Tables") & TGlobals.MarkUp(Tables, TGlobals.Theme.SyntaxColor.Param3)
            desc &= TGlobals.MarkUpAssignTo(AssignSQLTo, "Assign SQL To")
            desc &= TGlobals.MarkUpAssignTo(AssignCSVTo, "Assign CSV To")
            desc &= TGlobals.MarkUpAssignTo(AssignJsonTo, "Assign Json To")
            Return desc
        End Get
    End Property

    Public Overrides Function ToString() As String
        Return JsonConvert.SerializeObject(Me, TGlobals.JsonSettings)
    End Function
End Class
