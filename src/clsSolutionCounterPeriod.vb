''' <summary>
''' Contained in a counter as a number of counts
''' </summary>
Public Class clsSolutionCounterPeriod
    Implements IComparable(Of clsSolutionCounterPeriod)

    Public Property Period As String
    Public Property Count As Integer
    ''' <summary>
    ''' Not serialised; set after loading by the owning counter's SetPeriodType.
    ''' </summary>
    <Newtonsoft.Json.JsonIgnore()>
    Public Property PeriodType As Integer
    <Newtonsoft.Json.JsonIgnore()>
    Public ReadOnly Property PeriodDisplay As String
        Get
            If String.IsNullOrEmpty(Period) = False Then
                ' A value containing a hyphen is parsed as a full date and shown in the short date
                ' format, whatever PeriodType is.
                If Period.Contains("-") Then
                    Dim dte = DateFromString(Period)
                    Return dte.ToShortDateString
                Else
                    Select Case PeriodType
                        Case eSolutionCounterResetPeriod.Year,
                            eSolutionCounterResetPeriod.Quarter,
                            eSolutionCounterResetPeriod.Month,
                            eSolutionCounterResetPeriod.Hour,
                            eSolutionCounterResetPeriod.Minute,
                            eSolutionCounterResetPeriod.Second
                            Return Period
                        Case eSolutionCounterResetPeriod.DayOfWeek
                            ' Stored day numbers start at 0 while WeekdayName expects 1 to 7, so a
                            ' stored 0 becomes WeekdayName(1), and anything outside 0 to 6 is
                            ' shown raw.
                            Dim intDayOfWeek = IntFromString(Period) + 1
                            If intDayOfWeek > 0 And intDayOfWeek < 8 Then
                                Return WeekdayName(intDayOfWeek)
                            Else
                                Return Period
                            End If
                        Case eSolutionCounterResetPeriod.YearAndQuarter
                            ' Needs at least seven characters: the first four are kept as the
                            ' year, index 4 is skipped and the rest is parsed as a month number,
                            ' so a parsed 3 gives the year followed by MonthName(3); shorter or
                            ' out-of-range values are shown raw.
                            If Period.Length > 6 Then
                                Dim strYear = Period.Substring(0, 4)
                                Dim intPeriod = IntFromString(Period.Substring(5))
                                If intPeriod > 0 And intPeriod < 13 Then
                                    Return String.Format("{0} {1}", strYear, MonthName(intPeriod))
                                End If
                            End If
                            Return Period
                        Case eSolutionCounterResetPeriod.YearAndMonth

                            ' The whole value is parsed as a month number from 1 to 12 and shown
                            ' as the month name alone, without a year.
                            Dim intPeriod = IntFromString(Period)
                            If intPeriod > 0 And intPeriod < 13 Then
                                Return MonthName(IntFromString(Period))
                            End If
                            Return Period
                        Case Else
                            Return Period
                    End Select
                End If
            Else
                Return ""
            End If
        End Get

    End Property
    Public Function CompareTo(other As clsSolutionCounterPeriod) As Integer Implements IComparable(Of clsSolutionCounterPeriod).CompareTo
        Try
            ' Periods sort as strings, so "10" sorts before "9"; if other is Nothing the exception
            ' is caught and they compare as equal.
            If Period = other.Period Then
                Return 0
            ElseIf Period > other.Period Then
                Return 1
            Else
                Return -1
            End If
        Catch
            Return 0
        End Try
    End Function
End Class
