''' <summary>
''' Holds one day's working window and, through its default indexer, tells whether a time of day
''' falls inside it. The string setters parse text into TimeSpans and also cache their total
''' seconds, which the indexer compares against. The window defaults to the whole day.
''' </summary>
Public Class clsScheduleDay
    Public Property WorkingDay As Boolean = True

    Private tmeStart As TimeSpan
    Private tmeEnd As TimeSpan
    Dim StartTotalSeconds As Double = 0
    ''' <summary>
    ''' 86399 seconds is 23:59:59, the same end the constructor sets.
    ''' </summary>
    Dim EndTotalSeconds As Double = 86399

    Public Sub New()
        On Error Resume Next
        tmeStart = New System.TimeSpan(0, 0, 0)
        tmeEnd = New System.TimeSpan(23, 59, 59)
    End Sub

    Public Property StartTime As String
        Get
            Return tmeStart.ToString
        End Get
        Set(value As String)
            Try
                tmeStart = value.TimeSpanFromString
                ' The cached seconds change only after a successful parse; on failure both stay as
                ' they were and the error is reported.
                StartTotalSeconds = tmeStart.TotalSeconds
            Catch ex As Exception
                TGlobals.SystemError("clsScheduleDay.PeriodStart", "")
            End Try
        End Set
    End Property

    Public Property EndTime As String
        Get
            Return tmeEnd.ToString
        End Get
        Set(value As String)
            Try
                tmeEnd = value.TimeSpanFromString
                EndTotalSeconds = tmeEnd.TotalSeconds
            Catch ex As Exception
                TGlobals.SystemError("clsScheduleDay.PeriodEnd", "")
            End Try
        End Set
    End Property

    <Newtonsoft.Json.JsonIgnore>
    <LiteDB.BsonIgnoreAttribute>
    Default Public ReadOnly Property TimeInside(TheTime As System.TimeSpan) As Boolean
        Get
            ' On a non-working day every time is rejected, whatever the window.
            If WorkingDay = False Then Return False
            If TheTime.TotalSeconds >= StartTotalSeconds Then
                ' Both bounds are inclusive: with a start of 09:00 (32400) and an end of 17:00
                ' (61200), 17:00:00 is inside but 17:00:01 is not.
                If TheTime.TotalSeconds <= EndTotalSeconds Then
                    Return True
                Else
                    Return False
                End If
            Else
                Return False
            End If
        End Get
    End Property


End Class
