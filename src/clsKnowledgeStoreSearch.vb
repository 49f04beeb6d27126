' Runs a similarity search over one LiteDB knowledge-store collection and returns the
' best-matching articles as a JSON array. The query item comes from Settings.Json, and a
' similarity threshold can be overridden through Settings.EnsureIndex. Candidate scores come from
' the shared cache when it has them. Otherwise the code scores rows read from the database: small
' collections are read in full and then cached, while large ones are pre-filtered by Bucket. The
' top matches are then read back one by one until the token or text-length budget is spent. The
' threshold is instance state, so an override also applies to later searches on the same object.
Imports LiteDB
Imports Talon
Imports UnDotNet.HtmlToText
Imports Newtonsoft.Json

Public Class clsKnowledgeStoreSearch

    ''' <summary>
    ''' May be Nothing; every cache call below is guarded, and the search then always reads from the
    ''' database.
    ''' </summary>
    Private ReadOnly SearchCache As clsKnowledgeStoreCache
    Sub New(UseCache As clsKnowledgeStoreCache)
        SearchCache = UseCache
    End Sub

    ''' <summary>
    ''' Drops the cached rows for a collection, so the next search rereads it from the database.
    ''' </summary>
    Sub ClearCacheForUpdate(CollectionName As String)
        If SearchCache IsNot Nothing Then SearchCache.Clear(CollectionName)
    End Sub

    ''' <summary>
    ''' Default cut-off; only scores strictly above it are kept.
    ''' </summary>
    Private dblSimilarityThreshold As Double = 0.75
    Public Property SimilarityThreshold As Double
        Get
            Return dblSimilarityThreshold
        End Get
        Set
            dblSimilarityThreshold = Value
        End Set
    End Property

    Default ReadOnly Property Search(Settings As clsActionBuiltInStore) As clsServerBuiltInStoreDataResult
        Get
            Dim rVal As New clsServerBuiltInStoreDataResult

            Try
                Dim sw As New Stopwatch
                sw.Start()

                Dim objData As clsKnowledgeStoreItem = JsonConvert.DeserializeObject(Of clsKnowledgeStoreItem)(Settings.Json)
                Dim objSrc As New clsKnowledgeStoreCachedItem

                If Not String.IsNullOrEmpty(Settings.EnsureIndex) Then
                    ' Accepts a fraction or a percentage. For example, "80" becomes 0.8 and is
                    ' used, while "100" becomes 1.0 and "0.1" is below 0.2, so both leave the
                    ' current threshold unchanged.
                    Dim dblNewThreshold As Double = DblFromString(Settings.EnsureIndex)
                    If dblNewThreshold > 1 Then dblNewThreshold /= 100
                    If dblNewThreshold >= 0.2 And dblNewThreshold < 1 Then
                        SimilarityThreshold = dblNewThreshold
                    End If
                End If


                Dim oSimilarity As List(Of clsKnowledgeStoreSimilarity) = Nothing
                ' Collections smaller than this are scanned in full and cached; when a cache
                ' exists, its AvailableCount replaces the figure.
                Dim intSearchSize As Integer = 15000
                ' Maximum number of matches to keep, later limited to between 1 and the number of
                ' matches found.
                Dim intSQL = IntFromString(Settings.SQL)

                rVal.DatabaseName = Settings.DatabaseName
                rVal.CollectionName = Settings.CollectionName

                objSrc.SetKeywordsFromString(objData.Keywords)
                objSrc.SetEmbeddingsFromString(objData.Embeddings)

                Dim blnCacheUsed As Boolean = False
                Dim intTotal As Integer
                Dim intTotalLength As Integer
                Dim intReturnCount As Integer

                ' Opened from the value Settings' indexer returns for the database name and
                ' disposed once both phases finish.
                Using db = New LiteDatabase(Settings(Settings.DatabaseName))

                    If SearchCache IsNot Nothing Then
                        ' A cache miss returns Nothing, which sends the search to the database
                        ' scan below.
                        oSimilarity = SearchCache.GetSimilarities(Settings.CollectionName, objSrc, SimilarityThreshold, intSQL)
                        If oSimilarity IsNot Nothing Then blnCacheUsed = True
                        intSearchSize = SearchCache.AvailableCount
                    End If

                    If Not blnCacheUsed Then
                        Dim objReturn As New List(Of clsKnowledgeStoreSimilarity)
                        Dim objCache As List(Of clsKnowledgeStoreCachedItem) = Nothing
                        Dim intInternalTotal As Integer
                        Dim intTotalRecords As Integer = db.GetCollection(Settings.CollectionName).Count()
                        Dim strSQL As String
                        Dim prmBucket As BsonDocument = Nothing
                        ' A full scan happens when the collection is under intSearchSize or under
                        ' 1000 rows, whichever gives more room.
                        If intTotalRecords < intSearchSize Or intTotalRecords < 1000 Then
                            strSQL = $"SELECT _id,Embeddings,Keywords FROM {Settings.CollectionName}" 'Return all documents and get similarities client side. This is for little collections only.
                        Else
                            Dim objSQL As New StringBuilder

                            '' Build the bucket query
                            Dim items As New List(Of String)
                            ' Space-separated bucket tokens each become one LIKE parameter. For
                            ' example, "ab cd" gives "Bucket LIKE @b0 OR Bucket LIKE @b1" with b0
                            ' "%ab%" and b1 "%cd%". Rows with no bucket are also included, and the
                            ' result is capped at 500 rows.
                            If objData.Bucket.Contains(" ") Then
                                items = objData.Bucket.Split(" ").ToList
                            Else
                                items = New List(Of String)
                                items.Add(objData.Bucket)
                            End If

                            prmBucket = New BsonDocument
                            Dim intBucket As Integer
                            For Each strBucket In items
                                If objSQL.Length > 0 Then objSQL.Append(" OR ")
                                objSQL.Append($"Bucket LIKE @b{intBucket}")
                                prmBucket($"b{intBucket}") = $"%{strBucket}%"
                                intBucket += 1
                            Next

                            strSQL = $"SELECT _id,Embeddings,Keywords FROM {Settings.CollectionName} WHERE {objSQL} OR Bucket = null ORDER BY Bucket LIMIT 500"

                        End If


                        ' prmBucket is still Nothing on the full-scan path, whose query has no
                        ' parameters.
                        Using reader As IBsonDataReader = db.Execute(strSQL, prmBucket)
                            Do While reader.Read
                                Dim strJson As String = LiteDB.JsonSerializer.Serialize(reader.Current)
                                ' Rows that cannot be serialised or loaded as JSON are skipped
                                ' instead of failing the search.
                                If strJson Is Nothing Then Continue Do

                                Dim arr As New Chilkat.JsonObject
                                Dim blnReturn As Boolean = arr.Load(strJson)
                                If Not blnReturn Then Continue Do

                                Dim objActual As New clsKnowledgeStoreCachedItem

                                objActual.Title = arr.StringOf("_id")
                                objActual.SetEmbeddingsFromString(arr.StringOf("Embeddings"))
                                objActual.SetKeywordsFromString(arr.StringOf("Keywords"))

                                Dim objParent As New clsKnowledgeStoreSimilarity

                                ' The cached item's default property scores the row against the
                                ' query's embeddings and keywords.
                                objParent.Similarity = objActual(objSrc)
                                If objParent.Similarity > SimilarityThreshold Then
                                    objParent._id = objActual.Title
                                    objReturn.Add(objParent)
                                    intInternalTotal += 1
                                End If

                                ' Every scanned row is cached, not only the matches, so a later
                                ' search with another threshold can reuse the set. This happens
                                ' only on the full-scan path, because intTotalRecords <
                                ' intSearchSize always forces that path.
                                If intTotalRecords < intSearchSize AndAlso SearchCache IsNot Nothing Then
                                    If objCache Is Nothing Then
                                        objCache = New List(Of clsKnowledgeStoreCachedItem)
                                    End If
                                    objCache.Add(objActual)
                                End If
                            Loop

                            If intTotalRecords < intSearchSize AndAlso SearchCache IsNot Nothing Then
                                If objCache IsNot Nothing Then
                                    SearchCache.Add(Settings.CollectionName, objCache)
                                End If
                            End If
                        End Using

                        ' With two or more matches, the list is sorted by score and cut to intSQL.
                        ' For example, 7 matches with SQL 3 keeps the top 3, and SQL 0 keeps 1.
                        ' With zero or one match, the list is used as it is.
                        If intInternalTotal > 1 Then
                            If intSQL > intInternalTotal Then intSQL = intInternalTotal
                            If intSQL = 0 Then intSQL = 1

                            oSimilarity = objReturn.OrderByDescending(Function(similarity) similarity.Similarity).Take(intSQL).ToList
                        Else
                            oSimilarity = objReturn
                        End If
                    End If


                    Dim arrResults As New Chilkat.JsonArray
                    If oSimilarity.Count > 0 Then
                        ' One parameter document is reused, and its id is overwritten for each
                        ' match.
                        Dim prm As New BsonDocument
                        For Each objParent In oSimilarity
                            prm("id") = objParent._id

                            Using reader2 As IBsonDataReader = db.Execute($"SELECT _id,Text,Tag,Tokens,TextLength FROM {Settings.CollectionName} WHERE _id=@id", prm)
                                If reader2.Read Then
                                    Dim strJson2 As String = LiteDB.JsonSerializer.Serialize(reader2.Current)
                                    If strJson2 IsNot Nothing Then

                                        Dim arr As New Chilkat.JsonObject
                                        Dim blnReturn As Boolean = arr.Load(strJson2)
                                        If blnReturn Then

                                            Dim intTextLength = arr.IntOf("TextLength")
                                            Dim intTokens = arr.IntOf("Tokens")
                                            Dim strTag As String = arr.StringOf("Tag")
                                            If Not String.IsNullOrEmpty(strTag) Then
                                                ' A tag stored as the literal text "null" is treated
                                                ' as no tag.
                                                If strTag = "null" Then strTag = ""
                                            Else
                                                strTag = ""
                                            End If

                                            ' An article is added only if the running total plus
                                            ' its tokens stays strictly below TotalTokens. For
                                            ' example, with a budget of 1000 and 700 already used,
                                            ' a 300-token article is skipped, but later smaller
                                            ' ones can still fit.
                                            If objData.TotalTokens > intTotal + intTokens Then
                                                intReturnCount += 1
                                                Dim result As New Chilkat.JsonObject
                                                result.AddStringAt(-1, "Title", arr.StringOf("_id"))
                                                result.AddStringAt(-1, "Text", arr.StringOf("Text"))
                                                result.AddStringAt(-1, "Tag", strTag)
                                                result.AddIntAt(-1, "Tokens", intTokens)
                                                ' Invariant culture keeps a dot as the decimal
                                                ' separator whatever the server locale.
                                                result.AddNumberAt(-1, "Similarity", objParent.Similarity.ToString(System.Globalization.CultureInfo.InvariantCulture))
                                                arrResults.AddObjectCopyAt(-1, result)
                                                intTotal += intTokens
                                                intTotalLength += intTextLength

                                                ' Stops reading once either the token budget or the
                                                ' text-length budget is reached.
                                                If intTotal >= objData.TotalTokens Or intTotalLength >= objData.TextLength Then Exit For
                                            End If
                                        End If
                                    End If
                                End If
                            End Using

                        Next
                    End If

                    ' Emits indented rather than compact JSON into the result value.
                    arrResults.EmitCompact = False
                    rVal.AssignValue = arrResults.Emit

                End Using

                sw.Stop()

                rVal.Log.Add($"Knowledge base search returned {intReturnCount} articles in {sw.ElapsedMilliseconds}ms{IIf(blnCacheUsed, " using cache", "")}.")

                Return rVal
            Catch
                ' A missing database file is reported as an empty search in the log, not as an
                ' error.
                If Err.Description.StartsWith("Could not find file") Then
                    rVal.Log.Add($"Knowledge base search using collection {Settings.CollectionName} returned no documents")
                Else
                    rVal.ErrorMessage = $"Knowledge base search using collection {Settings.CollectionName} failed: {Err.Description}"
                End If
                Return rVal
            End Try

        End Get
    End Property
End Class

''' <summary>
''' Pairs a document id with its similarity score, both when carried between the two search phases
''' and when returned from the cache.
''' </summary>
Public Class clsKnowledgeStoreSimilarity
    Public Property _id As String
    Public Property Similarity As Double
End Class
