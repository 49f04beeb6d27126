''' <summary>
''' Holds one named counter as a list of values, each with its own per-period counts, and produces
''' sorted, display-ready or CSV forms of it. After deserialisation, SetPeriodType should be called
''' so every period learns its period type from the solution's matching counter action, because
''' PeriodDisplay formats by that type. Sort orders the periods inside each value first, then the
''' values, all by plain string comparison.
''' </summary>
Public Class clsSolutionCounter
    Implements IComparable(Of clsSolutionCounter)
    Public Property Name As String

    Public Property Values As New List(Of clsSolutionCounterValue)

    ''' <summary>
    ''' Gets the matching value
    ''' </summary>
    ''' <param name="ValueName">Value name</param>
    <Newtonsoft.Json.JsonIgnore()>
    Default Public ReadOnly Property CounterForValue(ValueName As String) As clsSolutionCounterValue
        Get
            ' Linear search returning the first value whose text matches exactly, or Nothing when
            ' absent, so callers must check the result.
            For Each item In Values
                If item.Value = ValueName Then Return item
            Next
            Return Nothing
        End Get
    End Property

    Public Sub Sort()
        For Each item In Values
            item.Periods.Sort()
        Next
        Values.Sort()
    End Sub

    <Newtonsoft.Json.JsonIgnore()>
    Public ReadOnly Property ToCSVString As String
        Get
            Try
                Dim objWriter As New Chilkat.Csv
                objWriter.HasColumnNames = True
                objWriter.SetColumnName(0, "Name")
                objWriter.SetColumnName(1, "Value")
                objWriter.SetColumnName(2, "Period")
                objWriter.SetColumnName(3, "Counter")
                ' Writes one row per period of every value, starting at row 0 under the header, so
                ' a value with no periods adds no row; any exception returns an empty string
                ' instead of partial CSV.
                Dim intRow As Integer
                For Each item In Values

                    For Each prd In item.Periods
                        objWriter.SetCell(intRow, 0, Name)
                        objWriter.SetCell(intRow, 1, item.Value)
                        ' PeriodDisplay formats by PeriodType, so SetPeriodType should have run
                        ' first or every period keeps its default type.
                        objWriter.SetCell(intRow, 2, prd.PeriodDisplay)
                        objWriter.SetCell(intRow, 3, prd.Count.ToString)
                        intRow += 1
                    Next
                Next
                Return objWriter.SaveToString()
            Catch
                Return ""
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Used for deserialisation of periods
    ''' </summary>
    Public Sub SetPeriodType(ThisSolution As clsSolution)
        Try
            Dim periodtype = FindPeriod(ThisSolution)
            ' Zero means no matching counter action was found, so the existing period types are
            ' left untouched.
            If periodtype > 0 Then
                For Each item In Values
                    For Each prd In item.Periods
                        prd.PeriodType = periodtype
                    Next
                Next
            End If
        Catch
        End Try
    End Sub
    ''' <summary>
    ''' Find period type for counter
    ''' </summary>
    Private Function FindPeriod(ThisSolution As clsSolution) As Integer
        Try


            ' Returns the Period of the first Counter action, across all automations, whose name
            ' matches this counter and whose Operation is 0 or 1; actions with other operations
            ' are skipped.
            For Each automtion In ThisSolution.Automations.Items.Values
                For Each item In automtion.ActionList.List
                    If item.ClassName = "Counter" Then
                        Dim o = TryCast(item.ActionObject, clsActionCounter)
                        If o IsNot Nothing Then
                            If o.Name = Name AndAlso (o.Operation = 0 Or o.Operation = 1) Then
                                Return o.Period
                            End If
                        End If
                    End If
                Next
            Next
            Return 0
        Catch ex As Exception
            ' Any exception while walking the automations and their action lists also yields 0,
            ' the same as no match.
            Return 0
        End Try
    End Function

    Public Function CompareTo(other As clsSolutionCounter) As Integer Implements IComparable(Of clsSolutionCounter).CompareTo
        Try
            ' VB string operators order counters by name; if other is Nothing the exception is
            ' caught and the two compare as equal.
            If Name = other.Name Then
                Return 0
            ElseIf Name > other.Name Then
                Return 1
            Else
                Return -1
            End If
        Catch
            Return 0
        End Try
    End Function
End Class
