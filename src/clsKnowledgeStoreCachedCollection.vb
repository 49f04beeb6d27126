''' <summary>
''' Holds a named set of cached knowledge items and answers similarity queries against them, with
''' LastUsed set at construction and refreshed on every query. The default property scores each item
''' against the search through the item's own default property and keeps those scoring strictly
''' above Threshold, recording the score with the item's Title as _id. With two or more hits the
''' results are sorted highest first and cut to TakeTop, which is clamped to the hit count and
''' raised from zero to one; zero or one hit returns the list unsorted, and a missing list or any
''' exception returns Nothing.
''' </summary>
Public Class clsKnowledgeStoreCachedCollection
    Property Name As String
    Property LastUsed As Date
    Property Items As New List(Of clsKnowledgeStoreCachedItem)

    Public Sub New()
        LastUsed = Now.ToUniversalTime
    End Sub

    Default Public ReadOnly Property GetSimilarities(ThisSearch As clsKnowledgeStoreCachedItem, Threshold As Double, TakeTop As Integer) As List(Of clsKnowledgeStoreSimilarity)
        Get
            Try
                If Items IsNot Nothing Then
                    LastUsed = Now.ToUniversalTime
                    Dim dblSimilarity As Double
                    Dim ReturnSimilarities As New List(Of clsKnowledgeStoreSimilarity)
                    Dim intHits As Integer
                    Dim sText As clsKnowledgeStoreSimilarity
                    For Each Item In Items
                        dblSimilarity = Item(ThisSearch)
                        If dblSimilarity > Threshold Then
                            sText = New clsKnowledgeStoreSimilarity With {.Similarity = dblSimilarity, ._id = Item.Title}
                            ReturnSimilarities.Add(sText)
                            intHits += 1
                        End If
                    Next

                    If intHits > 1 Then
                        If TakeTop > intHits Then TakeTop = intHits
                        If TakeTop = 0 Then TakeTop = 1
                        'Sorts descending
                        Return ReturnSimilarities.OrderByDescending(Function(similarity) similarity.Similarity).Take(TakeTop).ToList

                    Else
                        Return ReturnSimilarities
                    End If
                Else
                    Return Nothing
                End If
            Catch ex As Exception
                Return Nothing
            End Try
        End Get
    End Property

End Class
