' Tracks requests per id in a concurrent dictionary of clsServerRateLimiterItem and reports
' whether the hour, minute or second limit is exceeded. IsRateLimited both records the request and
' answers, so each call counts once. Setting Enabled starts or stops a 30-second timer whose
' handler removes items reporting Expired; while disabled nothing is counted or purged.
Imports System.Collections.Concurrent
Imports System.Timers

''' <summary>
''' Checks if an id is blocked due to excessive requests
''' Use a per user/ip id that allows normal use but blocks
''' scrapping/attackers
''' </summary>
Public Class clsServerRateLimiter

#Region "Public Methods"
    Public Sub New()
        Items = New ConcurrentDictionary(Of String, clsServerRateLimiterItem)
        ' Created stopped; only setting Enabled to True starts the purge.
        ExpiredTimer = New System.Timers.Timer(30000)
        AddHandler ExpiredTimer.Elapsed, AddressOf OnExpiredTimer
        ExpiredTimer.Stop
    End Sub
    Public Property Enabled As Boolean
        Get
            Return blnEnabled
        End Get
        Set(value As Boolean)
            blnEnabled = value
            If value Then
                ExpiredTimer.Start
            Else
                ExpiredTimer.Stop
            End If
        End Set
    End Property
    ''' <summary>
    ''' The limits are held in Long fields with defaults of 4 per second, 200 per minute and 4000
    ''' per hour.
    ''' </summary>
    Public Property RequestsPerHour As Integer
        Get
            Return lngRequestsPerHour
        End Get
        Set(value As Integer)
            lngRequestsPerHour = value
        End Set
    End Property
    Public Property RequestsPerMinute As Integer
        Get
            Return lngRequestsPerMinute
        End Get
        Set(value As Integer)
            lngRequestsPerMinute = value
        End Set
    End Property
    Public Property RequestsPerSecond As Integer
        Get
            Return lngRequestsPerSecond
        End Get
        Set(value As Integer)
            lngRequestsPerSecond = value
        End Set
    End Property
    ''' <summary>
    ''' Number of items in the list
    ''' </summary>
    ''' <returns></returns>
    Public ReadOnly Property Count As Integer
        Get
            Try
                Return Items.Count
            Catch
                Return 0
            End Try
        End Get
    End Property
    ''' <summary>
    ''' Clear all ids
    ''' </summary>
    Public Sub Clear()
        Try
            Items.Clear
        Catch ex As Exception
            
        End Try
    End Sub
    Public ReadOnly Property IsRateLimited(Id As String) As Boolean
        Get
            Try
                If Enabled Then
                    If String.IsNullOrEmpty(Id) = False Then
                        Dim item As clsServerRateLimiterItem = Nothing
                        ' An id's first request only creates its item, with every count at 1, and
                        ' returns False. Later calls increment before comparing.
                        If Items.TryGetValue(Id, item) Then
                            item.Increment
                            ' Limits are strict greater-than checks, tested hour first: with the
                            ' default of 4 per second, the fifth request within one second returns
                            ' True. Blocked requests are still counted, so repeated calls keep the
                            ' counts rising.
                            If item.LastHourRequests > lngRequestsPerHour Then
                                Return True
                            Else If item.LastMinuteRequests > lngRequestsPerMinute Then
                                Return True
                            Else If item.LastSecondRequests > lngRequestsPerSecond Then
                                Return True
                            End If
                        Else
                            item = new clsServerRateLimiterItem
                            item.Id = Id
                            ' If another thread added the same id first, TryAdd fails and this
                            ' request is not counted in the stored item.
                            Items.TryAdd(Id, item)
                        End If
                    End If
                End If
                ' Also reached when disabled, for an empty or null id, or for an id that is under
                ' every limit.
                Return False
            Catch
                Return False
            End Try
        End Get
    End Property

#End Region
#Region "Private Methods"
    Private Sub OnExpiredTimer(sender As Object, e As EventArgs)
        Try
            Dim expired As clsServerRateLimiterItem = FirstExpired
            If expired IsNot Nothing Then
                Dim item As clsServerRateLimiterItem = Nothing
                ' Each pass rescans the dictionary from the start and removes one expired item;
                ' the loop ends when FirstExpired returns Nothing, including after an exception.
                Do While expired IsNot Nothing
                    Items.TryRemove(expired.Id, item)
                    expired = FirstExpired
                Loop
            End If
        Catch

        End Try
    End Sub
    ''' <summary>
    ''' Get the first expired item, if any
    ''' </summary>
    ''' <returns></returns>
    Private ReadOnly Property FirstExpired As clsServerRateLimiterItem
        Get
            Try
                For Each i As clsServerRateLimiterItem In Items.Values
                    If i.Expired Then
                        Return i
                    End If
                Next
                Return Nothing
            Catch
                Return Nothing
            End Try
        End Get
    End Property
#End Region
#Region "Private Members"
    Private ReadOnly Items As ConcurrentDictionary(Of String, clsServerRateLimiterItem)
    Private lngRequestsPerSecond As Long = 4
    Private lngRequestsPerMinute As Long = 200
    Private lngRequestsPerHour As Long = 4000
    Private blnEnabled As Boolean = False
    Private ReadOnly ExpiredTimer As Timers.Timer
#End Region
End Class
