Imports System.Threading
''' <summary>
''' An item to track requests for a specific id that are limited
''' </summary>
Public Class clsServerRateLimiterItem

    ''' <summary>
    ''' The request that creates the item counts as 1 in every window.
    ''' </summary>
    Public Sub New()
        dteLastRequest = Now
        intLastHour = Now.Hour
        intLastMinute = Now.Minute 
        intLastSecond = Now.Second
        lngLastMinuteRequests = 1
        lngLastSecondRequests = 1
        lngLastHourRequests = 1
    End Sub

    Public Property Id As String

    ''' <summary>
    ''' Each window is the clock's hour, minute or second, not a sliding span. For example, 10:59:59
    ''' and 11:00:00 fall in different windows, so all three counts restart at 1.
    ''' </summary>
    Public Sub Increment()
        SyncLock objLock
        Try
            Dim dtePrevious As Date = dteLastRequest
            dteLastRequest = Now
            intThisHour = dteLastRequest.Hour
            intThisMinute = dteLastRequest.Minute
            intThisSecond = dteLastRequest.Second

            'Check if the hour is the same
            If intThisHour = intLastHour Then
                'The hour is the same, increment the hour count
                Interlocked.Increment(lngLastHourRequests)
            Else
                'It is a different hour, reset the hour count
                intLastHour = intThisHour
                ' Setting the count to 1 makes the current request the first in the new window.
                Interlocked.Exchange(lngLastHourRequests, 1)
            End If

            If intThisMinute = intLastMinute Then
                'The minute is the same, increment the minute count
                Interlocked.Increment(lngLastMinuteRequests)
            Else
                'It is a different minute, reset the minute count
                intLastMinute = intThisMinute
                Interlocked.Exchange(lngLastMinuteRequests, 1) 
            End If

            If intThisSecond = intLastSecond AndAlso dteLastRequest.Subtract(dtePrevious).TotalSeconds < 1 Then
                'The second is the same, increment the second count
                Interlocked.Increment(lngLastSecondRequests) 
            Else
                'It is a different second, reset the second count
                intLastSecond = intThisSecond
                Interlocked.Exchange(lngLastSecondRequests, 1) 
            End If
        Catch

        End Try
        End SyncLock

    End Sub
    Public ReadOnly Property LastHourRequests As Long
        Get
            Return Interlocked.Read(lngLastHourRequests)
        End Get
    End Property
    Public ReadOnly Property LastMinuteRequests As Long
        Get
            Return Interlocked.Read(lngLastMinuteRequests)
        End Get
    End Property
    Public ReadOnly Property LastSecondRequests As Long
        Get
            Return Interlocked.Read(lngLastSecondRequests)
        End Get
    End Property
    ''' <summary>
    ''' Indicates the last request was more than five minutes ago
    ''' </summary>
    ''' <returns></returns>
    Public ReadOnly Property Expired As boolean
        Get
            ' TimeSpan.Minutes is the whole-minute part, so an idle gap of 5 min 59 s is not yet
            ' expired while 6 min is. With the 30-second sweep, an id is removed 6 to 6.5 minutes
            ' after its last request.
            If Now.Subtract(dteLastRequest).Minutes > 5 Then
                Return True
            Else
                Return False
            End If
        End Get
    End Property
#Region "Private Members"
    Private intLastHour As Integer
    Private intLastMinute As Integer
    Private intLastSecond As Integer
    Private lngLastMinuteRequests As Long
    Private lngLastSecondRequests As Long
    Private lngLastHourRequests As Long
    Private dteLastRequest As Date
    Private intThisHour As Integer
    Private intThisMinute As Integer
    Private intThisSecond As Integer
    Private ReadOnly objLock As New Object
#End Region
End Class
