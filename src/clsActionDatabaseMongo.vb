' Holds the settings for one MongoDB action: the connection, database, collection, a JSON
' document, a query, an assignment target and flags that choose between upsert, update, delete and
' insert. ActionDescription turns these settings into a marked-up summary for display. ToString
' serializes the whole object with JsonSettings. ClassGroup and ActionDescription carry ignore
' attributes, so the JSON and BSON serializers leave them out.
Imports Newtonsoft.Json
Imports LiteDB

Public Class clsActionDatabaseMongo

	Public Property _id As String

       Public Property ClassName As String = "DatabaseMongo"
       Public Property ClassDesc As String = "Update MongoDB"

       <JsonIgnore()>
<BsonIgnore()> Public Property ClassGroup As String = "Data"

       Public Property ConnectionString As String = "mongodb://localhost:27017"
       Public Property DatabaseName As String = ""
       Public Property CollectionName As String = ""

       Public Property CreateDatabase As Boolean
       Public Property Upsert As Boolean
       Public Property Update As Boolean
       Public Property Delete As Boolean

       Public Property Json As String = ""
       Public Property Query As String = ""
       Public Property AllDocuments As Boolean 'update all matching documents not just first
       Public Property AssignTo As String = ""

       Public Sub New()
           ' Each new instance takes a key from UniqueKey at construction.
           _id = UniqueKey
       End Sub

       <JsonIgnore()>
       <BsonIgnore()> Public ReadOnly Property ActionDescription() As String
           Get
               ' With On Error Resume Next, a step that fails is skipped and the text built so far
               ' is still returned.
               On Error Resume Next

               Dim sDesc As String = MarkUp("Database", "", False) & MarkUp(DatabaseName, Theme.SyntaxColor.Param1, False)
               ' sID names what AssignTo receives: "Id" for upsert and insert, "Count" for update
               ' and delete.
               Dim sID As String = "Id"

               sDesc &= MarkUp("Collection", "", False) & MarkUp(CollectionName, Theme.SyntaxColor.Param2, False)

               ' The flags are tested in order Upsert, Update, Delete, so the first one set
               ' decides the mode. With Update and Delete both True, only the update text appears,
               ' and with no flag set the action is described as an insert.
               If Upsert Then
                   sDesc &= MarkUp("Upsert", "", False) & MarkUp(Json, Theme.SyntaxColor.Param2, False)
                   sDesc &= MarkUp("Query", "", False) & MarkUp(Query, Theme.SyntaxColor.Param2, False)
               ElseIf Update Then
                   sDesc &= MarkUp("Update", "", False) & MarkUp(Json, Theme.SyntaxColor.Param2, False)
                   sDesc &= MarkUp("Query", "", False) & MarkUp(Query, Theme.SyntaxColor.Param2, False)
                   sID = "Count"
                   If AllDocuments Then sDesc &= MarkUp("All", "", False)
               ElseIf Delete Then
                   sDesc &= MarkUp("Delete", "", False) & MarkUp(Query, Theme.SyntaxColor.Param2, False)
                   If AllDocuments Then sDesc &= MarkUp("All", "", False)
                   sID = "Count"
               Else
                   sDesc &= MarkUp("Insert", "", False) & MarkUp(Json, Theme.SyntaxColor.Param2, False)
               End If


               ' AssignTo is shown only when it is non-empty. For example, a delete with AssignTo
               ' "n" ends with "Assign Count To" followed by n.
               If AssignTo.Length > 0 Then
                   sDesc &= MarkUpAssignTo(AssignTo, $"Assign {sID} To")
               End If

               Return sDesc
           End Get
       End Property

       Public Overrides Function ToString() As String
           Return JsonConvert.SerializeObject(Me, JsonSettings)
       End Function

   End Class
