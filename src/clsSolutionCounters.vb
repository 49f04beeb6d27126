''' <summary>
''' Keeps the counters of one solution, offering lookup by name, removal and a full nested sort.
''' </summary>
Public Class clsSolutionCounters
    Public Property SolutionId As String
    Public Property Counters As New List(Of clsSolutionCounter)

    ''' <summary>
    ''' Returns the matched counter
    ''' </summary>
    ''' <param name="Name">Counter name</param>
    <Newtonsoft.Json.JsonIgnore()>
    Default Public ReadOnly Property CounterForName(Name As String) As clsSolutionCounter
        Get
            For Each item In Counters
                ' Returns the first counter with that exact name, or Nothing when none matches.
                If item.Name = Name Then Return item
            Next
            Return Nothing
        End Get
    End Property

    Public Function Delete(Name As String) As Boolean
        Try
            ' Only the first counter with the name is removed; a duplicate stays until a later
            ' call removes it.
            Dim counter = CounterForName(Name)
            If counter IsNot Nothing Then
                Counters.Remove(counter)
                Return True
            End If
            Return False
        Catch ex As Exception
            Return False
        End Try
    End Function

    Public Sub Sort()
        Try
            ' Each counter sorts its own periods and values before the counters are ordered by
            ' name; an exception leaves whatever ordering was reached.
            For Each item In Counters
                item.Sort()
            Next
            Counters.Sort()
        Catch ex As Exception

        End Try
    End Sub
End Class
