' Holds the settings of a SharePoint action that writes a list item. These are the target list and
' view, field-to-value assignments, the field whose value is handed back to a variable, and the
' field that names the item to update, plus a nested connection object. It serializes to JSON and
' LiteDB, and its summary joins ListName with the connection summary.
Imports Newtonsoft.Json

Public Class clsActionSharePointPutItem
    Public Property _id As String
    Public Property ClassName As String = "SharePointPutItem"
    Public Property ClassDesc As String = "SharePoint Update Item"
    <JsonIgnore>
    <LiteDB.BsonIgnore>
    Public Property ClassGroup As String = "SharePoint"

    Public Property Service As clsActionSharePointService

    Public Property ListName As String = ""
    Public Property ListId As String = ""

    Public Property View As String = ""  'view name or guid to give to list

    Public Property FieldAssignments As String = "" 'ListField|:=[opt @]~= value; etc
    Public Property ReturnIdField As String = ""  'ListField (idfield) to assign to variable
    Public Property ItemIdField As String = "" 'idfield

    Public Sub New()
        _id = TGlobals.UniqueKey
        ' Built eagerly because ActionDescription dereferences Service.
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
