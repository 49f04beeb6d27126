''' <summary>
''' Holds one counter value with its per-period counts, summing those counts for display and
''' ordering values by their text.
''' </summary>
Public Class clsSolutionCounterValue
    Implements IComparable(Of clsSolutionCounterValue)
    Public Property Value As String
    Public Property Periods As New List(Of clsSolutionCounterPeriod)

    <Newtonsoft.Json.JsonIgnore()>
    Public ReadOnly Property TotalCount As Integer
        Get
            ' The property name serves as the Get's return variable, starting at 0 on every read,
            ' so an empty Periods list gives 0.
            For Each item In Periods
                TotalCount += item.Count
            Next
            Return TotalCount
        End Get
    End Property
    <Newtonsoft.Json.JsonIgnore()>
    Public ReadOnly Property ValueAndTotal As String
        Get
            Dim intCount = TotalCount
            ' A total of 0 or less shows the bare value; counts of 2 and 3 give the value followed
            ' by "(5)".
            If intCount > 0 Then
                Return String.Format("{0} ({1})", Value, intCount)
            Else
                Return Value
            End If
        End Get
    End Property

    Public Function CompareTo(other As clsSolutionCounterValue) As Integer Implements IComparable(Of clsSolutionCounterValue).CompareTo
        Try
            If Value = other.Value Then
                Return 0
            ElseIf Value > other.Value Then
                Return 1
            Else
                Return -1
            End If
        Catch
            Return 0
        End Try
    End Function
End Class
