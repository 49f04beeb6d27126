' Wraps the Azure Cosmos DB REST API through the Chilkat Rest client: it checks, lists and creates
' databases and containers, upserts documents and runs SQL queries. Each public member follows the
' same path. It builds a master-key signature for the verb and resource, asks CreateRest for a
' connected client carrying that signature and the matching date header, sends one request, and
' maps the status code to a return value. Public members catch their own errors and return an
' empty string, False or Nothing, leaving the reason in LastError. The signing date is cached in
' strLastDate, so the signature must be generated before CreateRest reads that date.
Imports System.Net
Imports System.Net.Http
Imports System.Text
Imports Newtonsoft.Json
Imports System.Web

Imports Chilkat

Public Class clsCosmos

    Private ReadOnly strEndpoint As String = ""
    ''' <summary>
    ''' Base64 account key, passed to the signing function and decoded there into the HMAC key.
    ''' </summary>
    Private ReadOnly masterKey As String = ""
    ''' <summary>
    ''' API version sent as the x-ms-version header on every request.
    ''' </summary>
    Private ReadOnly xVersion As String = "2018-12-31"

    ''' <summary>
    ''' Reason for the last failure. CreateRest resets it to "" at the start of each request, so
    ''' after a successful call it reads empty.
    ''' </summary>
    Private strLastError As String = ""
    ''' <summary>
    ''' Cached RFC 1123 date string; an empty value makes the next read of utc_date capture the
    ''' current UTC time.
    ''' </summary>
    Private strLastDate As String = ""

    Public Sub New(EndPoint As String, Key As String)
        strEndpoint = EndPoint
        If strEndpoint.Length > 0 Then
            If strEndpoint.ToLower.StartsWith("https://") = False Then
                strEndpoint = $"https://{strEndpoint}"
            End If
            ' The slash is stripped before the port check, so "host:443/" ends up as plain "host".
            If strEndpoint.EndsWith("/") Then strEndpoint = strEndpoint.Substring(0, strEndpoint.Length - 1)
            If strEndpoint.EndsWith(":443") Then strEndpoint = strEndpoint.Substring(0, strEndpoint.Length - 4)
            ' Appending the suffix lets callers pass just the account name; the comparison ignores
            ' case.
            If strEndpoint.ToLower.EndsWith(".documents.azure.com") = False Then strEndpoint &= ".documents.azure.com"
        End If
        masterKey = Key
    End Sub

    Private ReadOnly Property EndPointHost As String
        Get
            Return strEndpoint.Substring(8)
        End Get
    End Property

    Private ReadOnly Property utc_date As String
        Get
            ' Reuses one date until the signing function clears it, so the x-ms-date header
            ' carries exactly the string that was signed.
            If strLastDate.Length = 0 Then
                strLastDate = DateTime.UtcNow.ToString("r")
            End If
            Return strLastDate
        End Get
    End Property

    Public ReadOnly Property LastError As String
        Get
            Return strLastError
        End Get
    End Property

    ''' <summary>
    ''' Default property, so an instance can be indexed by database name. It signs a GET on the item
    ''' link "dbs/{name}" and returns True only for status 200; any other status returns False with
    ''' the status text in LastError.
    ''' </summary>
    Default Public ReadOnly Property DatabaseExists(DatabaseName As String) As Boolean
        Get
            Try
                If String.IsNullOrEmpty(DatabaseName) Then
                    strLastError = "No database name"
                    Return False
                End If

                ' The signature argument is evaluated before CreateRest runs, so the fresh date
                ' captured while signing is the one CreateRest later sends.
                Dim rest As Rest = CreateRest(GenerateMasterKeyAuthorizationSignature("GET",
                                                                                       $"dbs/{DatabaseName}",
                                                                                       "dbs", masterKey, "master",
                                                                                       "1.0"))
                If rest Is Nothing Then
                    Return False
                End If

                rest.FullRequestString("GET", $"/dbs/{DatabaseName}", "")
                If rest.ResponseStatusCode = 200 Then
                    Return True
                End If

                strLastError = rest.ResponseStatusText
                Return False
            Catch
                strLastError = Err.Description
                Return False
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Creates a database and returns its name on success, or "" with LastError set on failure.
    ''' </summary>
    Public Function CreateDatabase(DatabaseName As String) As String
        Try
            If String.IsNullOrEmpty(DatabaseName) Then
                strLastError = "No database name"
                Return ""
            End If

            ' The resource id is empty because new databases are posted to the account root. The
            ' signature covers the parent link, and passing True adds the JSON content type.
            Dim rest As Rest = CreateRest(GenerateMasterKeyAuthorizationSignature("POST", "", "dbs", masterKey, "master",
                                          "1.0"), True)
            If rest Is Nothing Then
                Return ""
            End If

            Dim json As New JsonObject With {
                .EmitCompact = False
            }
            ' Index -1 appends the member, giving a body of {"id": name}.
            json.AddStringAt(-1, "id", DatabaseName)

            rest.FullRequestString("POST", "/dbs", json.Emit)

            ' Only 201 Created counts as success; any other status, for example when the name
            ' already exists, returns "".
            If rest.ResponseStatusCode = 201 Then
                strLastError = ""
                Return DatabaseName
            End If

            strLastError = rest.ResponseStatusText
            Return ""
        Catch
            strLastError = Err.Description
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Returns database ids. The result is Nothing on failure and an empty list when the account
    ''' has no databases.
    ''' </summary>
    Public ReadOnly Property GetDatabases() As List(Of String)
        Get
            Try
                Dim rest As Rest = CreateRest(GenerateMasterKeyAuthorizationSignature("GET", "", "dbs", masterKey,
                                              "master", "1.0"))
                If rest Is Nothing Then
                    Return Nothing
                End If

                Dim result As String = rest.FullRequestString("GET", "/dbs", "")

                If rest.ResponseStatusCode = 200 Then
                    Dim json As New JsonObject
                    json.Load(result)

                    ' The response's "Databases" array is re-emitted as text and deserialized by
                    ' Newtonsoft into clsCosmosDB objects, of which only the id is kept.
                    Dim lsDBs As List(Of clsCosmosDB) = JsonConvert.DeserializeObject(Of List(Of clsCosmosDB))(json.ArrayOf("Databases").Emit)
                    Dim dbNames As New List(Of String)

                    For Each DB As clsCosmosDB In lsDBs
                        dbNames.Add(DB.id)
                    Next

                    strLastError = ""
                    Return dbNames
                End If

                strLastError = rest.ResponseStatusText
                Return Nothing
            Catch
                strLastError = Err.Description
                Return Nothing
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Lists container ids. Listing is signed against the parent database link "dbs/{name}" with
    ''' resource type "colls", not against a container link.
    ''' </summary>
    Public ReadOnly Property GetContainers(DatabaseName As String) As List(Of String)
        Get
            Try
                If String.IsNullOrEmpty(DatabaseName) Then
                    strLastError = "No database name"
                    Return Nothing
                End If
                Dim rest As Rest = CreateRest(GenerateMasterKeyAuthorizationSignature("GET",
                                                                                       $"dbs/{DatabaseName}",
                                                                                       "colls", masterKey, "master",
                                                                                       "1.0"))
                If rest Is Nothing Then
                    Return Nothing
                End If

                Dim result As String = rest.FullRequestString("GET", $"/dbs/{DatabaseName}/colls", "")

                If rest.ResponseStatusCode = 200 Then
                    Dim json As New JsonObject
                    json.Load(result)

                    ' Containers come back under the "DocumentCollections" member of the response.
                    Dim lsColls As List(Of clsCosmosCollection) = JsonConvert.DeserializeObject(Of List(Of clsCosmosCollection))(json.ArrayOf("DocumentCollections").Emit)
                    Dim collNames As New List(Of String)

                    For Each Coll As clsCosmosCollection In lsColls
                        collNames.Add(Coll.id)
                    Next

                    strLastError = ""
                    Return collNames
                End If

                strLastError = rest.ResponseStatusText
                Return Nothing
            Catch
                strLastError = Err.Description
                Return Nothing
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Signs and requests the full container link; the result is True only for status 200, and a
    ''' missing name on either argument fails before any request.
    ''' </summary>
    Public ReadOnly Property ContainerExists(DatabaseName As String, ContainerName As String) As Boolean
        Get
            Try
                If String.IsNullOrEmpty(DatabaseName) Then
                    strLastError = "No database name"
                    Return False
                End If

                If String.IsNullOrEmpty(ContainerName) Then
                    strLastError = "No container name"
                    Return False
                End If

                Dim rest As Rest = CreateRest(GenerateMasterKeyAuthorizationSignature("GET",
                                                                                       $"dbs/{DatabaseName}/colls/{ContainerName}",
                                                                                       "colls", masterKey, "master",
                                                                                       "1.0"))
                If rest Is Nothing Then
                    Return False
                End If

                rest.FullRequestString("GET", $"/dbs/{DatabaseName}/colls/{ContainerName}", "")
                If rest.ResponseStatusCode = 200 Then
                    Return True
                End If

                strLastError = rest.ResponseStatusText
                Return False
            Catch
                strLastError = Err.Description
                Return False
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Creates a container partitioned on one path and returns the container name, or "" on
    ''' failure.
    ''' </summary>
    Public Function CreateContainer(DatabaseName As String, ContainerName As String, PartitionKey As String) As String
        Try
            If String.IsNullOrEmpty(DatabaseName) Then
                strLastError = "No database name"
                Return ""
            End If

            If String.IsNullOrEmpty(ContainerName) Then
                strLastError = "No container name"
                Return ""
            End If

            Dim rest As Rest = CreateRest(GenerateMasterKeyAuthorizationSignature("POST",
                                                                                   $"dbs/{DatabaseName}",
                                                                                   "colls", masterKey, "master",
                                                                                   "1.0"), True)
            If rest Is Nothing Then
                Return ""
            End If

            ' Ensures a path form: "customerId" becomes "/customerId", while "/customerId" is left
            ' as is.
            If PartitionKey.StartsWith("/") = False Then
                PartitionKey = $"/{PartitionKey}"
            End If

            ' Serializes to
            ' {"id":name,"partitionKey":{"paths":["/customerId"],"kind":"Hash","Version":null}}.
            Dim collection As New clsCosmosCreateCollection With {
                .id = ContainerName,
                .partitionKey = New clsCosmosCreateCollectionPartitionKey With {.paths = New List(Of String)}
            }

            collection.partitionKey.paths.Add(PartitionKey)

            rest.FullRequestString("POST", $"/dbs/{DatabaseName}/colls", JsonConvert.SerializeObject(collection))

            If rest.ResponseStatusCode = 201 Then
                strLastError = ""
                Return ContainerName
            End If

            strLastError = rest.ResponseStatusText
            Return ""
        Catch
            strLastError = Err.Description
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Writes a document and returns its full link. PartitionKey here is the name of a member
    ''' inside the document, not a path, and the request is signed as a POST to the container with
    ''' resource type "docs".
    ''' </summary>
    Public Function Upsert(DatabaseName As String, ContainerName As String, PartitionKey As String, Document As String) As String
        Try
            If String.IsNullOrEmpty(DatabaseName) Then
                strLastError = "No database name"
                Return ""
            End If

            If String.IsNullOrEmpty(ContainerName) Then
                strLastError = "No container name"
                Return ""
            End If

            If String.IsNullOrEmpty(Document) Then
                strLastError = "No document"
                Return ""
            End If

            Dim partitionKeyValue As String = ""
            Dim hasId As Boolean

            Dim json As New JsonObject
            json.Load(Document)
            ' A document without an id gets a new GUID in "D" format as its first member, and is
            ' re-emitted in indented form.
            If json.HasMember("id") = False Then
                Dim g As Guid = Guid.NewGuid
                json.AddStringAt(0, "id", g.ToString("D"))
                json.EmitCompact = False
                Document = json.Emit
            Else
                ' hasId is set only when the caller supplied an id. A generated GUID is new, so
                ' that case is sent as a plain create.
                hasId = True
            End If
            ' Reads the named member's value and wraps it in a JSON array for the header, e.g.
            ' member "customerId" holding "abc" gives ["abc"].
            If PartitionKey.Length > 0 Then
                partitionKeyValue = json.StringOf(PartitionKey)
                Dim arrKey As New JsonArray
                arrKey.AddStringAt(-1, partitionKeyValue)
                partitionKeyValue = arrKey.Emit
            End If

            Dim rest As Rest = CreateRest(GenerateMasterKeyAuthorizationSignature("POST",
                                                                                   $"dbs/{DatabaseName}/colls/{ContainerName}",
                                                                                   "docs", masterKey, "master",
                                                                                   "1.0"), True)
            If rest Is Nothing Then
                Return ""
            End If

            If hasId = True Then
                ' The upsert header makes the service replace an existing document with the same
                ' id instead of rejecting it.
                rest.AddHeader("x-ms-documentdb-is-upsert", "True")
            End If
            If partitionKeyValue.Length > 0 Then
                rest.AddHeader("x-ms-documentdb-partitionkey", partitionKeyValue)
            End If
            Dim result As String = rest.FullRequestString("POST", $"/dbs/{DatabaseName}/colls/{ContainerName}/docs",
                                                          Document)

            ' Status 200 means an existing document was replaced and 201 means a new one was
            ' created. The returned link is the endpoint plus "/" plus the document's "_self"
            ' value.
            If rest.ResponseStatusCode = 200 OrElse rest.ResponseStatusCode = 201 Then
                Dim json2 As New JsonObject
                json2.Load(result)
                Dim s As String = json2.StringOf("_self")
                Return $"{strEndpoint}/{s}"
            End If

            strLastError = rest.ResponseStatusText
            Return ""
        Catch
            strLastError = Err.Description
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Runs a parameterized SQL query. The result pair's Name holds the document count as text and
    ''' its Value holds the JSON, or Nothing is returned on failure.
    ''' </summary>
    Public ReadOnly Property Query(DatabaseName As String, ContainerName As String, SQL As String, Parameters As List(Of clsKeyValuePair)) As clsKeyValuePair
        Get
            Try
                If String.IsNullOrEmpty(DatabaseName) Then
                    strLastError = "No database name"
                    Return Nothing
                End If

                If String.IsNullOrEmpty(ContainerName) Then
                    strLastError = "No container name"
                    Return Nothing
                End If

                If String.IsNullOrEmpty(SQL) Then
                    strLastError = "No query"
                    Return Nothing
                End If

                Dim rest As Rest = CreateRest(GenerateMasterKeyAuthorizationSignature("POST", $"dbs/{DatabaseName}/colls/{ContainerName}",
                                                                                       "docs", masterKey, "master",
                                                                                       "1.0"))
                If rest Is Nothing Then
                    Return Nothing
                End If

                ' Content-Type is set here rather than through CreateRest's Json flag, because the
                ' query endpoint expects application/query+json.
                rest.AddHeader("Content-Type", "application/query+json")
                rest.AddHeader("x-ms-documentdb-isquery", "True")
                ' Allows the query to run across all partitions instead of requiring a partition
                ' key header.
                rest.AddHeader("x-ms-documentdb-query-enablecrosspartition", "True")
                ' A value of -1 asks the service for as many items per page as it will return.
                rest.AddHeader("x-ms-max-item-count", "-1")

                ' The body is {"query":SQL,"parameters":[{"name":..,"value":..}]}. Parameter names
                ' are copied as given, so callers must include the "@" prefix used in the SQL.
                Dim cosmosQuery As New clsCosmosQuery
                cosmosQuery.query = SQL
                If Parameters IsNot Nothing Then
                    For Each Param As clsKeyValuePair In Parameters
                        Dim P As New clsCosmosQueryParameter
                        P.name = Param.Name
                        P.value = Param.Value
                        cosmosQuery.parameters.Add(P)
                    Next
                End If

                Dim sql_Send As String = JsonConvert.SerializeObject(cosmosQuery)
                Dim json As String = rest.FullRequestString("POST", $"/dbs/{DatabaseName}/colls/{ContainerName}/docs", sql_Send)

                If rest.ResponseStatusCode = 200 Then
                    strLastError = ""
                    Dim json2 As New JsonObject
                    json2.Load(json)
                    Dim counter As Integer = json2.IntOf("_count")
                    Dim KVP As New clsKeyValuePair
                    ' Shapes the value by count: 0 gives "", 1 gives the single document object,
                    ' and 3 gives the whole "Documents" array. For example, three matches return
                    ' Name "3" and Value "[...]".
                    Select Case counter
                        Case 0
                            KVP.Value = ""
                        Case 1
                            Dim json3 As JsonObject = json2.ObjectOf("Documents[0]")
                            json3.EmitCompact = False
                            KVP.Value = json3.Emit
                        Case Else
                            Dim json3 As JsonArray = json2.ArrayOf("Documents")
                            json3.EmitCompact = False
                            KVP.Value = json3.Emit
                    End Select
                    KVP.Name = counter.ToString
                    Return KVP
                End If

                strLastError = rest.ResponseStatusText
                Return Nothing
            Catch
                strLastError = Err.Description
                Return Nothing
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Builds a connected client with the common headers, or returns Nothing with LastError set.
    ''' </summary>
    Private ReadOnly Property CreateRest(AuthHeader As String, Optional Json As Boolean = False) As Rest
        Get
            Try
                strLastError = ""

                If String.IsNullOrEmpty(EndPointHost) Then
                    strLastError = "No Azure end point specified"
                    Return Nothing
                End If

                Dim r As New Rest
                ' Connects to port 443 with TLS on and automatic reconnect on.
                If r.Connect(EndPointHost, 443, True, True) = False Then
                    strLastError = $"Could not connect to {EndPointHost}"
                    Return Nothing
                End If

                ' Reads the cached date, the same one already signed by the caller's signature
                ' call.
                r.AddHeader("x-ms-date", utc_date)
                r.AddHeader("x-ms-version", xVersion)
                r.AddHeader("authorization", AuthHeader)
                r.AddHeader("Accept", "application/json")
                If Json = True Then
                    r.AddHeader("Content-Type", "application/json")
                End If
                Return r

            Catch
                strLastError = Err.Description
                Return Nothing
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Builds the master-key authorization header for one request, and returns the URL-encoded
    ''' string "type=master&amp;ver=1.0&amp;sig=&lt;base64 HMAC&gt;".
    ''' </summary>
    Private Function GenerateMasterKeyAuthorizationSignature(verb As String, resourceId As String, resourceType As String, key As String, keyType As String, tokenVersion As String) As String
        ' Clearing the cache forces utc_date to take a new timestamp, which both this payload and
        ' the later header share.
        strLastDate = ""

        Dim hmacSha256 As New System.Security.Cryptography.HMACSHA256 With {
            .Key = Convert.FromBase64String(key)
        }

        ' The verb, type and date are lowercased and the resource id keeps its case, each line
        ' ending with a line feed. A GET on database mydb signs "get\ndbs\ndbs/mydb\n<date>\n\n".
        Dim payload As String = String.Format(System.Globalization.CultureInfo.InvariantCulture, "{0}" & vbLf & "{1}" & vbLf & "{2}" & vbLf & "{3}" & vbLf & "{4}" & vbLf,
                        verb.ToLowerInvariant(),
                        resourceType.ToLowerInvariant(),
                        resourceId,
                        utc_date.ToLowerInvariant(),
                        ""
        )

        Dim hashPayload As String = Convert.ToBase64String(hmacSha256.ComputeHash(System.Text.Encoding.UTF8.GetBytes(payload)))
        ' The whole token is URL-encoded because it travels as a header value that contains "&",
        ' "=" and base64 characters.
        Dim authorizationString As String = HttpUtility.UrlEncode(String.Format(System.Globalization.CultureInfo.InvariantCulture, "type={0}&ver={1}&sig={2}",
                        keyType,
                        tokenVersion,
                        hashPayload
        ))

        Return authorizationString
    End Function

    ''' <summary>
    ''' Request body shape for creating a container.
    ''' </summary>
    Public Class clsCosmosCreateCollection
        Public id As String
        Public partitionKey As clsCosmosCreateCollectionPartitionKey
    End Class

    Public Class clsCosmosCreateCollectionPartitionKey
        Public paths As List(Of String)
        ''' <summary>
        ''' Defaults to "Hash". Version is never assigned, so Newtonsoft writes it as null.
        ''' </summary>
        Public kind As String = "Hash"
        Public Version As String
    End Class

    ''' <summary>
    ''' Shape of one entry in the list-databases response; the underscore members are the service's
    ''' system properties.
    ''' </summary>
    Public Class clsCosmosDB
        Public id As String
        Public _rid As String
        Public _ts As Integer
        Public _self As String
        Public _etag As String
        Public _colls As String
        Public _users As String
    End Class

    ''' <summary>
    ''' This and the next few classes mirror a container's JSON; only id is read by GetContainers.
    ''' </summary>
    Public Class clsCosmosCollectionIndex
        Public Property kind As String
        Public Property dataType As String
        Public Property precision As Integer
    End Class

    Public Class clsCosmosCollectionmIncludedPath
        Public Property path As String
        Public Property indexes As List(Of clsCosmosCollectionIndex)
    End Class

    Public Class clsCosmosCollectionIndexingPolicy
        Public Property indexingMode As String
        Public Property automatic As Boolean
        Public Property includedPaths As List(Of clsCosmosCollectionmIncludedPath)
        Public Property excludedPaths As List(Of Object)
    End Class

    Public Class clsCosmosCollectionPartitionKey
        Public Property paths As List(Of String)
        Public Property kind As String
    End Class
    Public Class clsCosmosCollection
        Public Property id As String
        Public Property indexingPolicy As clsCosmosCollectionIndexingPolicy
        Public Property partitionKey As clsCosmosCollectionPartitionKey

        Public Property _rid As String
        Public Property _ts As Integer
        Public Property _self As String
        Public Property _etag As String
        Public Property _docs As String
        Public Property _sprocs As String
        Public Property _triggers As String
        Public Property _udfs As String
        Public Property _conflicts As String
    End Class

    ''' <summary>
    ''' The parameters list starts non-null, so Query can add to it directly and an unparameterized
    ''' query serializes an empty array.
    ''' </summary>
    Public Class clsCosmosQuery
        Public Property query As String
        Public Property parameters As New List(Of clsCosmosQueryParameter)
    End Class

    Public Class clsCosmosQueryParameter
        Public name As String
        Public value As String
    End Class

End Class
