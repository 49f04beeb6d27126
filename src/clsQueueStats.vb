' Holds queue counters as a summary plus optional per-source breakdowns, and renders both as JSON
' through ToString using the shared compressed settings. NeedToSend decides whether a summary is
' worth reporting.
Imports Newtonsoft.Json

Public Class clsQueueStats
    Public Property Queued As Long
    Public Property QueuedCached As Long
    Public Property QueuedSize As Long
    Public Property Stats As List(Of clsQueuedMessagesStats)
    ''' <summary>
    ''' True whenever Stats is set, even to an empty list. Otherwise it is True only if Queued or
    ''' QueuedCached is above zero, so a summary with only QueuedSize set gives False. JsonIgnore
    ''' keeps it out of the JSON.
    ''' </summary>
    <JsonIgnore> Public ReadOnly Property NeedToSend As Boolean
        Get
            Try
                If Stats IsNot Nothing Then Return True
                If Queued > 0 Or QueuedCached > 0 Then Return True
                Return False
            Catch
                Return False
            End Try
        End Get
    End Property
    Public Overrides Function ToString() As String
        Return JsonConvert.SerializeObject(Me, TGlobals.JsonSettingsCompressed)
    End Function
End Class

Public Class clsQueuedMessagesStats
    Public Property MessageSourceId As String = ""
    Public Property AutomationId As String = ""
    Public Property Queued As Long
    Public Property Today As Long
    Public Property Total As Long
    Public Property Errors As Long
    Public Property Out As Long
    Public Property Size As Long
    Public Property LastError As String = ""
    Public Property FolderTotals As Dictionary(Of String, Long)
    Public Overrides Function ToString() As String
        Return JsonConvert.SerializeObject(Me, TGlobals.JsonSettingsCompressed)
    End Function
End Class
