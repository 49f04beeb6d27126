' Groups embedding vectors: Bucket returns a string key for an embedding list, or an empty string
' when an exception occurs. ConvertToArray reshapes a flat embedding list into equal-sized rows.
Imports LiteDB

Public Class clsKnowledgeStoreLSH
    Public Shared ReadOnly Property Bucket(Embeddings As List(Of Double)) As String
        Get
            Try
                Dim strBucket As String = ""

                Return strBucket


            Catch
                Return ""
            End Try
        End Get
    End Property

    Private Shared Function ConvertToArray(Embeddings As List(Of Double), RowCount As Integer) As Double()()
        ' Row width comes from a fixed length of 1536. For example, RowCount 4 gives rows of 384
        ' values, and RowCount 3 gives rows of 512.
        Dim RowSize As Integer = 1536 \ RowCount
        Dim Arr As Double()() = New Double(RowCount - 1)() {}
        Dim SubArr As Double() = New Double(RowSize - 1) {}
        Dim SubArrIndex As Integer
        Dim ArrIndex As Integer

        For Each value In Embeddings
            SubArr(SubArrIndex) = value
            SubArrIndex += 1

            ' A row is stored only when it fills up, so values left after the last full row are
            ' not placed in Arr.
            If SubArrIndex = RowSize Then
                Arr(ArrIndex) = SubArr
                SubArr = New Double(RowSize - 1) {}
                SubArrIndex = 0
                ArrIndex += 1
            End If
        Next
        Return Arr
    End Function
End Class
