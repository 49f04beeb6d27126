' Stand-in for Azure Cosmos DB's REST API (dbs, colls, docs): databases, containers and JSON documents
' kept in memory for the life of the server. Documents are created (201), upserted (201 new, 200
' replaced) and queried with "SELECT * FROM c [WHERE c.field = value|@param [AND ...]]".
' Each request must carry a master-key signature made with AccountKey.
Imports System.Text.RegularExpressions
Imports Newtonsoft.Json.Linq

Namespace StandIn

    Friend Class CosmosStore
        Inherits Service

        ' Database -> container -> (container resource, documents by id).
        Private ReadOnly databases As New Dictionary(Of String, Dictionary(Of String, Tuple(Of JObject, Dictionary(Of String, JObject))))
        Private Shared ReadOnly SelectAll As New Regex("^\s*SELECT\s+\*\s+FROM\s+(\w+)(?:\s+WHERE\s+(.+))?\s*$", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
        Private Shared ReadOnly Condition As New Regex("^\s*(\w+)\.(\w+)\s*=\s*(@\w+|'[^']*'|""[^""]*""|-?[\d.]+|true|false)\s*$", RegexOptions.IgnoreCase)

        ' The account key (base64) that requests are signed with.
        Private Shared ReadOnly AccountKey As String = Convert.ToBase64String(Text.Encoding.UTF8.GetBytes("stand-in-cosmos-key"))

        Friend Overrides Function Handle(x As Exchange) As Boolean
            If Not x.Path.StartsWith("/dbs", StringComparison.Ordinal) Then Return False
            Dim parts = x.Path.Split({"/"c}, StringSplitOptions.RemoveEmptyEntries)
            If Not Signed(x, parts) Then Return Fail(x, 401, "Unauthorized", "The input authorization token can't serve the request.")
            SyncLock databases
                Select Case parts.Length
                    Case 1
                        If x.Method = "GET" Then
                            Dim list As New JArray(databases.Keys.Select(Function(d) Resource(d, $"dbs/{d}")))
                            x.Reply(200, New JObject From {{"_rid", ""}, {"Databases", list}, {"_count", list.Count}})
                        Else
                            Dim id = CStr(x.Json("id"))
                            If String.IsNullOrEmpty(id) Then Return Fail(x, 400, "BadRequest", "The database id is missing.")
                            If databases.ContainsKey(id) Then Return Fail(x, 409, "Conflict", "Resource with specified id or name already exists.")
                            databases(id) = New Dictionary(Of String, Tuple(Of JObject, Dictionary(Of String, JObject)))
                            x.Reply(201, Resource(id, $"dbs/{id}"))
                        End If
                        Return True
                    Case 2
                        If Not databases.ContainsKey(parts(1)) Then Return Fail(x, 404, "NotFound", "Resource Not Found.")
                        x.Reply(200, Resource(parts(1), $"dbs/{parts(1)}"))
                        Return True
                End Select
                Dim containers As Dictionary(Of String, Tuple(Of JObject, Dictionary(Of String, JObject))) = Nothing
                If parts(2) <> "colls" OrElse Not databases.TryGetValue(parts(1), containers) Then Return Fail(x, 404, "NotFound", "Resource Not Found.")
                If parts.Length = 3 Then
                    If x.Method = "GET" Then
                        Dim list As New JArray(containers.Values.Select(Function(c) c.Item1))
                        x.Reply(200, New JObject From {{"_rid", ""}, {"DocumentCollections", list}, {"_count", list.Count}})
                    Else
                        Dim id = CStr(x.Json("id"))
                        If String.IsNullOrEmpty(id) Then Return Fail(x, 400, "BadRequest", "The collection id is missing.")
                        If containers.ContainsKey(id) Then Return Fail(x, 409, "Conflict", "Resource with specified id or name already exists.")
                        Dim coll = Resource(id, $"dbs/{parts(1)}/colls/{id}")
                        coll("partitionKey") = If(x.Json("partitionKey"), New JObject())
                        coll("indexingPolicy") = New JObject From {{"indexingMode", "consistent"}, {"automatic", True}, {"includedPaths", New JArray()}, {"excludedPaths", New JArray()}}
                        containers(id) = Tuple.Create(coll, New Dictionary(Of String, JObject))
                        x.Reply(201, coll)
                    End If
                    Return True
                End If
                Dim container As Tuple(Of JObject, Dictionary(Of String, JObject)) = Nothing
                If Not containers.TryGetValue(parts(3), container) Then Return Fail(x, 404, "NotFound", "Resource Not Found.")
                If parts.Length = 4 Then
                    x.Reply(200, container.Item1)
                    Return True
                End If
                If parts(4) <> "docs" OrElse parts.Length > 5 OrElse x.Method <> "POST" Then Return False
                Dim documents = container.Item2
                If String.Equals(x.Header("x-ms-documentdb-isquery"), "True", StringComparison.OrdinalIgnoreCase) Then
                    Dim found = Query(CStr(x.Json("query")), TryCast(x.Json("parameters"), JArray), documents.Values)
                    If found Is Nothing Then Return Fail(x, 400, "BadRequest", "The query is not supported by this store.")
                    x.Reply(200, New JObject From {{"_rid", ""}, {"Documents", New JArray(found)}, {"_count", found.Count}})
                    Return True
                End If
                Dim document = TryCast(x.Json, JObject)
                Dim docId = CStr(document?("id"))
                If String.IsNullOrEmpty(docId) Then Return Fail(x, 400, "BadRequest", "The input content is invalid because the required property 'id' is missing.")
                Dim exists = documents.ContainsKey(docId)
                If exists AndAlso Not String.Equals(x.Header("x-ms-documentdb-is-upsert"), "True", StringComparison.OrdinalIgnoreCase) Then
                    Return Fail(x, 409, "Conflict", "Entity with the specified id already exists in the system.")
                End If
                document("_rid") = Guid.NewGuid().ToString("N").Substring(0, 12)
                document("_self") = $"dbs/{parts(1)}/colls/{parts(3)}/docs/{docId}"
                document("_etag") = $"""{Guid.NewGuid()}"""
                document("_ts") = DateTimeOffset.UtcNow.ToUnixTimeSeconds()
                documents(docId) = document
                x.Reply(If(exists, 200, 201), document)
                Return True
            End SyncLock
        End Function

        ' The documents matching the query, or Nothing when the query is not one this store reads.
        Private Shared Function Query(sql As String, parameters As JArray, documents As IEnumerable(Of JObject)) As List(Of JObject)
            Dim m = SelectAll.Match(If(sql, ""))
            If Not m.Success Then Return Nothing
            Dim tests As New List(Of Tuple(Of String, JToken))
            If m.Groups(2).Success Then
                For Each part In Regex.Split(m.Groups(2).Value, "\s+AND\s+", RegexOptions.IgnoreCase)
                    Dim c = Condition.Match(part)
                    If Not c.Success OrElse Not String.Equals(c.Groups(1).Value, m.Groups(1).Value, StringComparison.OrdinalIgnoreCase) Then Return Nothing
                    Dim literal = c.Groups(3).Value
                    Dim value As JToken
                    If literal.StartsWith("@") Then
                        value = parameters?.FirstOrDefault(Function(p) CStr(p("name")) = literal)?("value")
                        If value Is Nothing Then Return Nothing
                    ElseIf literal.StartsWith("'") Then
                        value = New JValue(literal.Substring(1, literal.Length - 2))
                    Else
                        value = JToken.Parse(literal.ToLowerInvariant())
                    End If
                    tests.Add(Tuple.Create(c.Groups(2).Value, value))
                Next
            End If
            Return documents.Where(Function(d) tests.All(Function(t) d(t.Item1) IsNot Nothing AndAlso JToken.DeepEquals(d(t.Item1), t.Item2))).Select(Function(d) CType(d.DeepClone(), JObject)).ToList()
        End Function

        ' Whether the Authorization header signs this request: verb, resource type, resource link in the
        ' path's own case and the x-ms-date header, each on its own line.
        Private Shared Function Signed(x As Exchange, parts As String()) As Boolean
            ' The type is the last type segment (dbs, colls, docs); a path ending in a type signs its parent's link.
            Dim payload = String.Join(vbLf, x.Method.ToLowerInvariant(), parts(((parts.Length - 1) \ 2) * 2),
                                      String.Join("/", parts.Take(parts.Length - parts.Length Mod 2)), x.Header("x-ms-date").ToLowerInvariant(), "", "")
            Using hmac As New Security.Cryptography.HMACSHA256(Convert.FromBase64String(AccountKey))
                Return Uri.UnescapeDataString(x.Header("Authorization")) = "type=master&ver=1.0&sig=" & Convert.ToBase64String(hmac.ComputeHash(Text.Encoding.UTF8.GetBytes(payload)))
            End Using
        End Function

        Private Shared Function Resource(id As String, self As String) As JObject
            Return New JObject From {{"id", id}, {"_rid", Guid.NewGuid().ToString("N").Substring(0, 8)}, {"_self", self & "/"}, {"_etag", $"""{Guid.NewGuid()}"""}, {"_ts", DateTimeOffset.UtcNow.ToUnixTimeSeconds()}}
        End Function

        Private Shared Function Fail(x As Exchange, status As Integer, code As String, message As String) As Boolean
            x.Reply(status, New JObject From {{"code", code}, {"message", message}})
            Return True
        End Function
    End Class

End Namespace
