' Accumulates per-day usage counters for a solution. CurrentDate is the UTC date the counts belong
' to, and the Inc methods bump a counter and stamp the matching UTC time. Clear zeroes everything
' and moves CurrentDate to today.
Imports Newtonsoft.Json
Imports System.Threading

Public Class clsSolutionUsage

    Public Property CurrentDate As Date

    Public Property MessagesInLast As Date
    Public Property MessagesIn As Integer
    Public Property MessagesOut As Integer
    Public Property MessagesStarted As Integer
    Public Property MessagesFailed As Integer
    Public Property MessagesFailedLast As Date
    Public Property MessagesCompleted As Integer
    Public Property MessagesCompletedLast As Date
    Public Property WebMessageStoreViewCount As Integer
    Public Property BytesIn As Long
    Public Property LastError As String = ""

    Public Sub IncMessagesIn()
        ' Interlocked works on the auto-property backing field _MessagesIn, so concurrent
        ' increments are not lost; the timestamp after it is an ordinary assignment.
        Interlocked.Increment(_MessagesIn)
        Me.MessagesInLast = Now.ToUniversalTime
    End Sub

    Public Sub IncMessagesCompleted()
        Interlocked.Increment(_MessagesCompleted)
        Me.MessagesCompletedLast = Now.ToUniversalTime
    End Sub
    Public Sub IncMessagesFailed()
        Interlocked.Increment(_MessagesFailed)
        Me.MessagesFailedLast = Now.ToUniversalTime
    End Sub
    Public Sub IncMessageStoreWebView()
        Interlocked.Increment(_WebMessageStoreViewCount)
    End Sub
    Public Sub IncBytesReceived(ByVal Bytes As Long)
        ' Bytes is added atomically to the Long backing field, so counts beyond Integer range are
        ' kept.
        Interlocked.Add(_BytesIn, Bytes)
    End Sub

    Public Sub New()

        Me.CurrentDate = Now.ToUniversalTime.Date
    End Sub
    Public Sub Clear()
        ' Nothing assigned to a Date is Date.MinValue, which here means no event yet.
        Me.MessagesInLast = Nothing
        Me.MessagesCompletedLast = Nothing
        Me.MessagesFailedLast = Nothing
        Me.MessagesIn = 0
        Me.MessagesOut = 0
        Me.MessagesCompleted = 0
        Me.MessagesStarted = 0
        Me.MessagesFailed = 0
        Me.WebMessageStoreViewCount = 0
        Me.BytesIn = 0
        Me.LastError = ""
        Me.CurrentDate = Now.ToUniversalTime.Date
    End Sub
End Class
