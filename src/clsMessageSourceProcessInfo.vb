Imports System.Threading
''' <summary>
''' Live counters for one message source, updated from several threads. Every change increments
''' intUpdated, so a reader can poll MessageStatsUpdated and set it to False after publishing.
''' </summary>
Public Class clsMessageSourceProcessInfo

    ''' <summary>
    ''' Sets the number of messages Errors
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property ConnectionErrors As Integer

    ''' <summary>
    ''' Sets the number of messages errors
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property ErrorsCount As Long
        Get
            Return intErrorsCount
        End Get
        Set(value As Long)
            ' Setting the current value again does not mark the stats as updated.
            If value <> intErrorsCount Then
                Interlocked.Exchange(intErrorsCount, value)
                Interlocked.Increment(intUpdated)
            End If
        End Set
    End Property
    Private intErrorsCount As Long

    ''' <summary>
    ''' Increments the MessagesToday total
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub IncMessagesCount()
        Interlocked.Increment(intMessagesToday)
        Interlocked.Increment(intUpdated)
    End Sub

    ''' <summary>
    ''' Sets the number of MessagesToday 
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property MessagesToday As Long
        Get
            Return intMessagesToday
        End Get
        Set(value As Long)
            If value <> intMessagesToday Then
                Interlocked.Exchange(intMessagesToday, value)
                Interlocked.Increment(intUpdated)
            End If
        End Set
    End Property
    Private intMessagesToday As Long

    ''' <summary>
    ''' Gets or sets the error
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property LastError As String
        Get
            Return strLastError
        End Get
        Set(value As String)
            ' As with the counters, an unchanged message does not mark an update.
            If value <> strLastError Then
                strLastError = value
                Interlocked.Increment(intUpdated)
            End If
        End Set
    End Property
    Private strLastError As String = ""

    ''' <summary>
    ''' Increments the Bytes received total
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub IncBytesReceived(Bytes As Long)
        Interlocked.Add(lngBytesReceived, Bytes)
        Interlocked.Increment(intUpdated)
    End Sub

    ''' <summary>
    ''' Sets the number of BytesReceived 
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property BytesReceived As Long
        Get
            Return lngBytesReceived
        End Get
        Set(value As Long)
            If value <> lngBytesReceived Then
                Interlocked.Exchange(lngBytesReceived, value)
                Interlocked.Increment(intUpdated)
            End If
        End Set
    End Property
    Private lngBytesReceived As Long

    ''' <summary>
    ''' Gets or sets the message Updated Status 
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property MessageStatsUpdated As Boolean
        Get
            ' True after any change since the last reset.
            intUpdatedSeen = intUpdated
            If intUpdatedSeen > 0 Then Return True Else Return False
        End Get
        Set(value As Boolean)
            If Not value Then
                ' False removes the changes seen by the last poll. True adds one change, so the next
                ' poll reports an update.
                Interlocked.Add(intUpdated, -Interlocked.Exchange(intUpdatedSeen, 0))
            Else
                Interlocked.Increment(intUpdated)
            End If
        End Set
    End Property
    Private intUpdated As Integer
    Private intUpdatedSeen As Integer

    ''' <summary>
    ''' Clear zeroes the counters but marks them updated, so the zeroed values still get published.
    ''' ConnectionErrors is not cleared.
    ''' </summary>
    Public Sub Clear()
        Interlocked.Exchange(lngBytesReceived, 0L)
        Interlocked.Exchange(intMessagesToday, 0L)
        Interlocked.Exchange(intErrorsCount, 0L)
        Interlocked.Increment(intUpdated)
        strLastError = ""
    End Sub

    ''' <summary>
    ''' This copies through the target's setters, so each value that differs also marks the target
    ''' updated. ConnectionErrors is a plain property and marks nothing.
    ''' </summary>
    Public Sub CopyTo(Info As clsMessageSourceProcessInfo)
        Info.BytesReceived = lngBytesReceived
        Info.ConnectionErrors = ConnectionErrors
        Info.ErrorsCount = intErrorsCount
        Info.LastError = LastError
        Info.MessagesToday = intMessagesToday
    End Sub

End Class
