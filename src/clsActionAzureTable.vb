' Holds the settings of an Azure table action: account, key, table name, the partition and row
' keys of one entity, field assignment lists for reading and writing, and a target for a URL.
' ActionDescription renders a marked-up summary, and ToString serializes the object to JSON with
' the shared settings, skipping JsonIgnore members.
Imports Newtonsoft.Json

Public Class clsActionAzureTable


    Public Property [_id] As String = TGlobals.UniqueKey
    Public Property ClassName As String = "AzureTable"
    Public Property ClassDesc As String = "Azure Table"
    <JsonIgnore, LiteDB.BsonIgnoreAttribute>
    Public Property ClassGroup As String = "Azure"

    Public Property AccessKey As String = ""
    Public Property Account As String = ""
    Public Property TableName As String = ""
    Public Property PartitionKey As String = ""
    Public Property RowKey As String = ""
    Public Property FieldAssignmentsGet As String = ""
    Public Property FieldAssignmentsPut As String = ""
    Public Property Update As Boolean
    Public Property AssignURLTo As String = ""
    <JsonIgnore, LiteDB.BsonIgnoreAttribute>
    Public ReadOnly Property ActionDescription As String
        Get
            ' Errors inside the getter resume at the next statement instead of reaching the
            ' caller.
            On Error Resume Next
            Dim strAction As String = TGlobals.MarkUp("Account") & TGlobals.MarkUp(Account, TGlobals.Theme.SyntaxColor.Param1)
            ' The keys are joined as PartitionKey:RowKey, so "p1" and "r7" show as "p1:r7"; the
            ' "Assign URL To" part appears only when Update is set and AssignURLTo is non-empty,
            ' otherwise an empty string is appended.
            strAction &= $"{TGlobals.MarkUp(IIf(Update, "Update", "Get").ToString)}{TGlobals.MarkUp($"{PartitionKey}:{RowKey}", TGlobals.Theme.SyntaxColor.Param2)}{TGlobals.MarkUp("In Table")}{TGlobals.MarkUp(TableName, TGlobals.Theme.SyntaxColor.Param2)}{IIf(Update And AssignURLTo.Length > 0, TGlobals.MarkUpAssignTo(AssignURLTo, "Assign URL To"), "")}"

            Return strAction
        End Get
    End Property
    Public Overrides Function ToString() As String
        Return JsonConvert.SerializeObject(Me, TGlobals.JsonSettings)
    End Function

End Class
