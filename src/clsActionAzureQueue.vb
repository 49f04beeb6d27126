' Holds the settings of an Azure queue action: account, access key, queue name, data, a target to
' assign to, and an Update flag that chooses between putting and getting. ActionDescription builds
' a marked-up one-line summary for display, and ToString serializes the object to JSON with the
' shared settings, leaving out members marked JsonIgnore.
Imports Newtonsoft.Json

Public Class clsActionAzureQueue

    Public Property [_id] As String = TGlobals.UniqueKey
    Public Property ClassName As String = "AzureQueue"
    Public Property ClassDesc As String = "Azure Queue"
    <JsonIgnore, LiteDB.BsonIgnoreAttribute>
    Public Property ClassGroup As String = "Azure"


    Public Property AccessKey As String = ""
    Public Property Account As String = ""
    Public Property QueueName As String = ""
    Public Property Data As String = ""
    Public Property AssignTo As String = ""
    Public Property Update As Boolean

    <JsonIgnore, LiteDB.BsonIgnoreAttribute>
    Public ReadOnly Property ActionDescription As String
        Get
            ' Any runtime error makes execution carry on with the next statement, so building the
            ' description never throws to the caller.
            On Error Resume Next
            Dim strAction As String = TGlobals.MarkUp("Account") & TGlobals.MarkUp(Account, TGlobals.Theme.SyntaxColor.Param1)
            ' Update set reads as "Put", cleared as "Get"; IIf returns Object, hence the ToString
            ' before marking it up.
            strAction &= TGlobals.MarkUp(IIf(Update, "Put", "Get").ToString) & TGlobals.MarkUp("Queue") & TGlobals.MarkUp(QueueName, TGlobals.Theme.SyntaxColor.Param2) & TGlobals.MarkUpAssignTo(AssignTo)
            Return strAction
        End Get
    End Property
    Public Overrides Function ToString() As String
        Return JsonConvert.SerializeObject(Me, TGlobals.JsonSettings)
    End Function

End Class
