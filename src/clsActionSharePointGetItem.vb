' Holds the settings of a SharePoint action that reads list items: the list and view to query,
' text rules that map query inputs and returned fields to variables, and a nested connection
' object. It is stored as JSON and in LiteDB, and its summary joins the list name with the
' connection's own summary.
Imports Newtonsoft.Json

Public Class clsActionSharePointGetItem
    Public Property _id As String
    Public Property ClassName As String = "SharePointGetItem"
    Public Property ClassDesc As String = "SharePoint Get Item"
    <JsonIgnore>
    <LiteDB.BsonIgnore>
    Public Property ClassGroup As String = "SharePoint"

    Public Property Service As clsActionSharePointService

    Public Property ListName As String = ""
    Public Property ListId As String = ""

    Public Property View As String = ""  'view name or guid to give to list

    Public Property QueryAssignments As String = "" 'SiteUrl|:=~= [VariableName]; etc
    Public Property ReturnAssignments As String = "" 'ListField|:=~= [VariableName]; etc

    Public Sub New()
        _id = TGlobals.UniqueKey
        ' Service is created here so that ActionDescription can call Service.ActionDescription on
        ' a new action without first checking for Nothing.
        Service = New clsActionSharePointService
    End Sub
    <JsonIgnore>
    <LiteDB.BsonIgnore>
    Public ReadOnly Property ActionDescription As String
        Get
            Return TGlobals.MarkUp(ListName, TGlobals.Theme.SyntaxColor.Param1, False) & Service.ActionDescription
        End Get
    End Property

    Public Overrides Function ToString() As String
        Return JsonConvert.SerializeObject(Me, TGlobals.JsonSettings)
    End Function
End Class
