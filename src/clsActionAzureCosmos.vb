' Holds the settings of an Azure Cosmos DB action that either writes a JSON document or runs a
' query, and builds a marked-up description of whichever mode Update selects. The constructor
' assigns a key from UniqueKey, and ToString serialises the properties to JSON.
Imports Newtonsoft.Json
Imports LiteDB
Public Class clsActionAzureCosmos
    Public Property _id As String
    Public Property ClassName As String = "AzureCosmos"
    Public Property ClassDesc As String = "Azure Cosmos DB"
    <JsonIgnore><BsonIgnore>
    Public Property ClassGroup As String = "Azure"
    Public Property AccessKey As String = ""
    Public Property EndPointUrl As String = ""
    Public Property DatabaseId As String = ""
    Public Property ContainerId As String = ""
    Public Property PartitionKey As String = ""
    Public Property CreateDatabase As Boolean
    ''' <summary>
    ''' Defaults to update mode, so a new instance describes its Json document unless Update is
    ''' cleared.
    ''' </summary>
    Public Property Update As Boolean = True
    Public Property Json As String = ""
    Public Property DownloadQuery As String = ""
    Public Property DownloadQueryParameters As String = ""
    Public Property AssignTo As String = ""
    Public Property AssignCountTo As String = ""
    Public Sub New()
        _id = UniqueKey
    End Sub
    <JsonIgnore><BsonIgnore>
    Public ReadOnly Property ActionDescription As String
        Get
            On Error Resume Next
            Dim AD As String = MarkUp(IIf(Update, "Update", "Query").ToString())
            AD &= MarkUp("Database") & MarkUp(Me.DatabaseId, Theme.SyntaxColor.Param1) & MarkUp("Container") & MarkUp(Me.ContainerId, Theme.SyntaxColor.Param1)
            ' AssignTo is labelled "Assign Document Url To" in update mode. In query mode it is
            ' shown with the default label, and AssignCountTo is added after it.
            If Update Then
                AD &= MarkUp(Json, Theme.SyntaxColor.Param2) & MarkUpAssignTo(AssignTo, "Assign Document Url To")
            Else
                AD &= MarkUp(DownloadQuery, Theme.SyntaxColor.Param2) & MarkUpAssignTo(AssignTo) & MarkUpAssignTo(AssignCountTo, "Assign Count To")
            End If
            Return AD

        End Get
    End Property
    Public Overrides Function ToString() As String
        Return JsonConvert.SerializeObject(Me, JsonSettings)
    End Function

End Class
