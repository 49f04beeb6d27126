''' <summary>
''' An in-memory cache of named collections of scored items, capped at a total item count, with two
''' helper types for scoring and for reusing embedding results. Add stores or replaces a
''' collection's item list, first trying to evict the least recently used collection when space is
''' short; GetSimilarities hands a search item to the named collection; the item total is recomputed
''' by RefreshCount after every Add or Clear rather than tracked incrementally. Each cached item
''' scores itself against a search item, by cosine similarity when both have embeddings and by
''' weighted keyword overlap otherwise. A separate shared cache, keyed by a content hash, keeps up
''' to 1000 embedding results and evicts the least recently read entry.
''' </summary>
Public Class clsKnowledgeStoreCache
    ''' <summary>
    ''' Created lazily by the first Add. Until then it is Nothing, so every reader checks for
    ''' Nothing before using it.
    ''' </summary>
    Private Collections As Concurrent.ConcurrentDictionary(Of String, clsKnowledgeStoreCachedCollection)
    ''' <summary>
    ''' Holds the sum of Items.Count across all collections. RefreshCount recomputes it, so it does
    ''' not reflect changes made directly to a collection's Items until the next Add or Clear.
    ''' </summary>
    Private intItems As Integer
    Private intMaxItems As Integer = 25000

    Sub New(Optional MaxItems As Integer = 25000)
        ' Zero falls back to the default. Negative values are kept as given.
        If MaxItems = 0 Then MaxItems = 25000
        intMaxItems = MaxItems
    End Sub

    ''' <summary>
    ''' This is the default indexer, so cache("name") tells whether that collection is held. Any
    ''' exception is reported and yields False.
    ''' </summary>
    Default Public ReadOnly Property HasCollection(CollectionName As String) As Boolean
        Get
            Try

                If Not Collections Is Nothing Then
                    If Collections.ContainsKey(CollectionName) Then
                        Return True
                    Else
                        Return False
                    End If
                Else
                    Return False
                End If

            Catch ex As Exception
                TGlobals.SystemError("clsKnowledgeStoreCache.HasCollection", "")
                Return False
            End Try

        End Get
    End Property

    ''' <summary>
    ''' Evicts at most one collection per call: the one with the earliest LastUsed, and only if it
    ''' has been idle for more than 60 minutes. For example, with a maximum of 25000 and 24000 held,
    ''' adding 1500 exceeds the 1000 available, so the oldest collection is found; it is cleared if
    ''' last used 90 minutes ago, but nothing is removed if it was used 30 minutes ago.
    ''' </summary>
    Private Sub PruneOldest(Optional NewItemsToAdd As Integer = 0)
        Try

            If NewItemsToAdd <= AvailableCount Then Exit Sub
            ' The scan starts at the current time, so only a collection whose LastUsed is earlier
            ' than now can be chosen.
            Dim dteLastUsed As Date = Now.ToUniversalTime
            Dim strPrune As String = ""
            Dim col As clsKnowledgeStoreCachedCollection = Nothing

            For Each col In Collections.Values
                If col.LastUsed < dteLastUsed Then
                    dteLastUsed = col.LastUsed
                    strPrune = col.Name
                End If
            Next
            ' An empty name means no collection qualified, for example when the dictionary is
            ' empty.
            If strPrune.Length = 0 Then Exit Sub

            If Now.ToUniversalTime.Subtract(dteLastUsed).TotalMinutes > 60 Then
                Me.Clear(strPrune)
            End If

        Catch ex As Exception
            TGlobals.SystemError("clsKnowedgeStoreCache.PruneOldest", "")
        End Try
    End Sub

    ''' <summary>
    ''' A threshold outside the range (0, 1] is replaced by 0.2, and TakeTop is passed on unchanged.
    ''' The result is Nothing when nothing has been added yet, when the name is unknown, or when an
    ''' exception occurs.
    ''' </summary>
    Public ReadOnly Property GetSimilarities(CollectionName As String, ThisSearch As clsKnowledgeStoreCachedItem, SimilarityThreshold As Double, TakeTop As Integer) As List(Of clsKnowledgeStoreSimilarity)
        Get
            Try
                If Collections Is Nothing Then Return Nothing
                Dim lc As clsKnowledgeStoreCachedCollection = Nothing
                If Collections.TryGetValue(CollectionName, lc) Then
                    If Not lc Is Nothing Then
                        If (SimilarityThreshold <= 0) Or (SimilarityThreshold > 1) Then
                            SimilarityThreshold = 0.2
                        End If
                        Return lc.GetSimilarities(ThisSearch, SimilarityThreshold, TakeTop)
                    End If
                End If

                Return Nothing
            Catch ex As Exception
                Return Nothing
            End Try

        End Get
    End Property

    ''' <summary>
    ''' For a name already held, the items are replaced and LastUsed is refreshed with no size
    ''' check, so the total can exceed the maximum. For a new name, the cache prunes first and then
    ''' adds the collection only if it fits. Otherwise the list is silently dropped: with a maximum
    ''' of 25000 and 20000 held, a list of 5000 is rejected.
    ''' </summary>
    Public Sub Add(CollectionName As String, KnowledgeItems As List(Of clsKnowledgeStoreCachedItem))
        Try
            If Collections Is Nothing Then Collections = New Concurrent.ConcurrentDictionary(Of String, clsKnowledgeStoreCachedCollection)
            Dim col As clsKnowledgeStoreCachedCollection = Nothing
            If Collections.TryGetValue(CollectionName, col) Then
                If Not col Is Nothing Then
                    col.LastUsed = Now.ToUniversalTime
                    col.Items = KnowledgeItems
                End If
            Else

                'New item
                PruneOldest(KnowledgeItems.Count)

                ' The comparison is strictly less than, so a list that would bring the total
                ' exactly to the maximum is rejected.
                If KnowledgeItems.Count + Me.Count < MaximumCacheItems Then
                    col = New clsKnowledgeStoreCachedCollection
                    col.Name = CollectionName
                    col.Items = KnowledgeItems
                    ' If another thread added the same name after the lookup, TryAdd returns False
                    ' and this list is discarded.
                    Collections.TryAdd(CollectionName, col)
                End If
            End If
            ' The count is recomputed on both branches, because replacing a collection's list
            ' changes the total as well.
            RefreshCount()

        Catch ex As Exception
            TGlobals.SystemError("clsKnowledgeStoreCache.Add", "")
        End Try
    End Sub

    ''' <summary>
    ''' PruneOldest also uses this. An unknown name does nothing and leaves the count as it was.
    ''' </summary>
    Public Sub Clear(CollectionName As String)
        Try

            If Not Collections Is Nothing Then
                If Collections.ContainsKey(CollectionName) Then
                    Dim col As clsKnowledgeStoreCachedCollection = Nothing
                    Collections.TryRemove(CollectionName, col)
                    col = Nothing
                    RefreshCount()
                End If
            End If
        Catch ex As Exception
            TGlobals.SystemError("clsKnowledgeStoreCache.Clear", "")
        End Try
    End Sub

    Public Sub ClearAll()
        Try
            If Not Collections Is Nothing Then
                ' The dictionary is replaced rather than cleared, so any enumeration already under
                ' way keeps seeing the old contents.
                Collections = New Concurrent.ConcurrentDictionary(Of String, clsKnowledgeStoreCachedCollection)
                intItems = 0
            End If
        Catch ex As Exception
            TGlobals.SystemError("clsKnowledgeStoreCache.ClearAll", "")
        End Try
    End Sub

    Public ReadOnly Property IsFull As Boolean
        Get
            ' This reads the cached count, so it also returns True after MaximumCacheItems is
            ' lowered below the current total.
            If intItems >= intMaxItems Then Return True
            Return False
        End Get
    End Property

    Public ReadOnly Property HasItems As Boolean
        Get
            Try
                If intItems > 0 Then Return True
                Return False
            Catch ex As Exception
                Return False
            End Try
        End Get
    End Property

    ''' <summary>
    ''' The setter neither applies the zero default nor prunes anything. Lowering the maximum below
    ''' Count makes AvailableCount negative.
    ''' </summary>
    Public Property MaximumCacheItems As Integer
        Get
            Return intMaxItems
        End Get
        Set(value As Integer)
            intMaxItems = value
        End Set
    End Property

    Public ReadOnly Property Count As Integer
        Get
            Return intItems
        End Get
    End Property

    Public ReadOnly Property AvailableCount As Integer
        Get
            Return intMaxItems - intItems
        End Get
    End Property

    ''' <summary>
    ''' Any exception is swallowed silently, which can leave intItems holding a partial sum.
    ''' </summary>
    Private Sub RefreshCount()
        Try
            intItems = 0
            If Not Collections Is Nothing Then
                For Each col In Collections.Values
                    If Not col.Items Is Nothing Then
                        intItems += col.Items.Count
                    End If
                Next
            End If
        Catch ex As Exception

        End Try
    End Sub
End Class

''' <summary>
''' One cacheable entry with an embedding vector and a keyword list, which can score its similarity
''' to a search entry.
''' </summary>
Public Class clsKnowledgeStoreCachedItem

    Public Sub New()

    End Sub

    Public Property Title As String
    Public Property Tag As String
    Public Property Embeddings As List(Of Double)
    Public Property Keywords As List(Of String)
    ''' <summary>
    ''' Holds the length of Embeddings. Only SetEmbeddingsFromString and HasEmbeddings set it, so
    ''' after Embeddings is assigned directly, EmbeddingsCount stays 0 until HasEmbeddings is read.
    ''' </summary>
    Private intEmbeddingsCount As Integer
    Public ReadOnly Property EmbeddingsCount As Integer
        Get
            Return intEmbeddingsCount
        End Get
    End Property

    Public ReadOnly Property HasEmbeddings As Boolean
        Get

            Try

                If Not Embeddings Is Nothing Then
                    If intEmbeddingsCount > 0 Then Return True

                    ' The count is filled in lazily here when Embeddings was assigned without
                    ' SetEmbeddingsFromString.
                    intEmbeddingsCount = Embeddings.Count
                    If EmbeddingsCount > 0 Then Return True
                End If

                Return False

            Catch ex As Exception
                Return False
            End Try

        End Get
    End Property

    ''' <summary>
    ''' Values are parsed with the invariant culture, so "0.1,0.2" yields two values in any locale.
    ''' An unparseable part ends parsing and leaves Embeddings Nothing, while intEmbeddingsCount
    ''' keeps the number of values parsed before the failure.
    ''' </summary>
    Public Sub SetEmbeddingsFromString(EmbeddingsCommaSeparated As String)
        Try
            intEmbeddingsCount = 0
            If Not String.IsNullOrEmpty(EmbeddingsCommaSeparated) Then
                Embeddings = New List(Of Double)
                For Each val As String In EmbeddingsCommaSeparated.Split(",")
                    Embeddings.Add(Double.Parse(val, System.Globalization.CultureInfo.InvariantCulture))
                    intEmbeddingsCount += 1
                Next
            Else
                Embeddings = Nothing
            End If
        Catch ex As Exception
            Embeddings = Nothing
        End Try
    End Sub

    Public Sub SetKeywordsFromString(KeywordsCommaSeparated As String)
        Try

            If Not String.IsNullOrEmpty(KeywordsCommaSeparated) Then
                ' Entries may carry a weight after a space, such as "cache 3", which
                ' KeywordTermFrequency reads.
                Keywords = KeywordsCommaSeparated.SplitToList(",", False)
            Else
                Keywords = Nothing
            End If

        Catch ex As Exception
            Keywords = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' This is the default indexer. The non-short-circuit And evaluates HasEmbeddings on both
    ''' items, which also fills both cached counts before CosineSimilarity compares them. The two
    ''' scales differ: cosine gives values from -1 to 1, rounded to four places, while the keyword
    ''' score runs from 0 to 100.
    ''' </summary>
    Default Public ReadOnly Property Similarity(ThisSearchCacheItem As clsKnowledgeStoreCachedItem) As Double
        Get
            Try

                If (Me.HasEmbeddings And ThisSearchCacheItem.HasEmbeddings) Then
                    Return CosineSimilarity(ThisSearchCacheItem)
                Else
                    Return KeywordTermFrequency(ThisSearchCacheItem)
                End If

            Catch ex As Exception
                Return 0
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Returns -1 when the vector lengths differ and 0 when either vector has zero magnitude. For
    ''' example, [1,0] against [1,1] gives a dot product of 1 and magnitudes 1 and 1.4142, so the
    ''' result is 0.7071.
    ''' </summary>
    Private Function CosineSimilarity(ThisSearchCacheItem As clsKnowledgeStoreCachedItem) As Double
        Try

            If Not ThisSearchCacheItem.EmbeddingsCount = EmbeddingsCount Then Return -1

            Dim dblDotProduct As Double = 0
            Dim vector1Magnitude As Double = 0
            Dim vector2Magnitude As Double = 0

            ' Calculate the dot product and magnitudes
            For i As Integer = 0 To EmbeddingsCount - 1
                dblDotProduct += ThisSearchCacheItem.Embeddings(i) * Embeddings(i)
                vector1Magnitude += ThisSearchCacheItem.Embeddings(i) * ThisSearchCacheItem.Embeddings(i)
                vector2Magnitude += Embeddings(i) * Embeddings(i)
            Next

            ' Calculate the magnitude of each vector
            vector1Magnitude = Math.Sqrt(vector1Magnitude)
            vector2Magnitude = Math.Sqrt(vector2Magnitude)

            ' Check for zero magnitudes
            If vector1Magnitude = 0 OrElse vector2Magnitude = 0 Then
                Return 0
            End If

            ' Calculate and return the cosine similarity
            Return Math.Round(dblDotProduct / (vector1Magnitude * vector2Magnitude), 4)
        Catch ex As Exception
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' The result is not normalized, so it equals the cosine only for unit vectors. The loop uses
    ''' the search item's length, so if this item's vector is shorter, the index error is caught and
    ''' -1 is returned.
    ''' </summary>
    Public ReadOnly Property DotProduct(ThisSearchCacheItem As clsKnowledgeStoreCachedItem) As Double
        Get
            Try

                ' Calculate the dot product
                Dim dblDot As Double = 0
                For i As Integer = 0 To ThisSearchCacheItem.EmbeddingsCount - 1
                    dblDot += ThisSearchCacheItem.Embeddings(i) * Embeddings(i)
                Next

                Return dblDot
            Catch ex As Exception
                Return -1
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Returns the share of this item's total keyword weight whose words appear in the search
    ''' item's keywords, times 100. For example, with "ai 3" and "cache 1" the total is 4; a search
    ''' holding "ai" scores 3/4 × 100 = 75.
    ''' </summary>
    Private Function KeywordTermFrequency(ThisSearchCacheItem As clsKnowledgeStoreCachedItem) As Double
        Try

            If Keywords Is Nothing Or ThisSearchCacheItem.Keywords Is Nothing Then Return 0
            Dim intPos As Integer
            Dim intTotal As Integer
            For Each L In Keywords
                intPos = L.IndexOf(" ")
                If Not intPos = -1 Then
                    ' An entry with a space takes its weight from IntFromString applied to the
                    ' text after the first space. An entry with no space weighs 1.
                    intTotal += (L.Substring(intPos + 1).IntFromString)
                Else
                    intTotal += 1
                End If
            Next

            'For each of Keywords, check if the search item contains the keyword, and if so, add to total
            Dim sng As Double
            Dim intT As Integer
            Dim strT As String
            Dim strKey As String
            For Each L In Keywords

                intPos = L.IndexOf(" ")
                If Not intPos = -1 Then
                    strT = L.Substring(intPos + 1)
                    intT = strT.IntFromString
                    strKey = L.Substring(0, intPos)
                Else
                    strKey = L
                    intT = 1
                End If

                ' The bare word must equal a search entry exactly, with case-sensitive list
                ' matching, so a search entry that still carries its own " n" weight does not
                ' match.
                If ThisSearchCacheItem.Keywords.Contains(strKey) Then sng += intT / intTotal
            Next
            If sng > 0 Then Return sng * 100

            Return 0
        Catch ex As Exception
            Return 0
        End Try
    End Function

End Class

''' <summary>
''' A process-wide store of embedding, keyword, token and bucket results, keyed by a content hash,
''' so that Tokenize can skip recomputation.
''' </summary>
Public Class KnowledgeStoreSearchItemCache
    Private Shared Cache As New Concurrent.ConcurrentDictionary(Of String, clsKnowledgeStoreSearchCacheItem)
    Private Shared ReadOnly intMaxItems As Integer = 1000

    ''' <summary>
    ''' Values are copied from the item as they are at call time. When the entry count passes 1000,
    ''' one entry is evicted, which brings the count back to 1000.
    ''' </summary>
    Public Shared Sub Update(TitleAndTextHash As String, ThisItem As clsKnowledgeStoreItem)
        Try

            If Cache Is Nothing Then Cache = New Concurrent.ConcurrentDictionary(Of String, clsKnowledgeStoreSearchCacheItem)

            Dim ci As New clsKnowledgeStoreSearchCacheItem()
            ci.Dated = Now.ToUniversalTime
            ci.Embeddings = ThisItem.Embeddings
            ci.Keywords = ThisItem.Keywords
            ci.Tokens = ThisItem.Tokens
            ci.Bucket = ThisItem.Bucket

            If Cache.ContainsKey(TitleAndTextHash) Then
                Cache(TitleAndTextHash) = ci
            Else
                Cache.TryAdd(TitleAndTextHash, ci)
            End If

            If Cache.Count > intMaxItems Then RemoveOldest()

        Catch ex As Exception
            TGlobals.SystemError("KnowledgeStoreSearchItemCache.Update", "")
        End Try
    End Sub

    ''' <summary>
    ''' Reading an entry refreshes its Dated value, so RemoveOldest evicts the least recently used
    ''' entry rather than the oldest inserted one. The shared instance is returned, so a caller that
    ''' changes it changes the cached entry too.
    ''' </summary>
    Public Shared ReadOnly Property Item(TitleAndTextHash As String) As clsKnowledgeStoreSearchCacheItem
        Get
            Try

                If Cache Is Nothing Then
                    Cache = New Concurrent.ConcurrentDictionary(Of String, clsKnowledgeStoreSearchCacheItem)
                    Return Nothing
                End If

                Dim ci As clsKnowledgeStoreSearchCacheItem = Nothing
                If Cache.TryGetValue(TitleAndTextHash, ci) Then
                    ci.Dated = Now.ToUniversalTime
                    Return ci
                End If

                Return Nothing
            Catch ex As Exception
                Return Nothing
            End Try
        End Get
    End Property

    ''' <summary>
    ''' A linear scan finds the single entry with the earliest Dated value, and only that entry is
    ''' removed.
    ''' </summary>
    Private Shared Sub RemoveOldest()
        Try

            Dim strPrune As String = ""

            Dim dteLastUsed As Date = Now.ToUniversalTime
            For Each col In Cache
                If col.Value.Dated < dteLastUsed Then
                    dteLastUsed = col.Value.Dated
                    strPrune = col.Key
                End If
            Next

            If Not String.IsNullOrEmpty(strPrune) Then
                Dim ci As clsKnowledgeStoreSearchCacheItem = Nothing
                Cache.TryRemove(strPrune, ci)
            End If

        Catch ex As Exception
            TGlobals.SystemError("KnowledgeStoreSearchItemCache.RemoveOldest", "")
        End Try
    End Sub

End Class

''' <summary>
''' The fields hold the same comma-joined strings that clsKnowledgeStoreItem stores.
''' </summary>
Public Class clsKnowledgeStoreSearchCacheItem
    Public Property Embeddings As String
    Public Property Keywords As String
    Public Property Bucket As String
    Public Property Dated As Date
    Public Property Tokens As Integer
End Class
