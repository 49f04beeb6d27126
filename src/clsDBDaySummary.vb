' Holds one solution's usage counters for a single day as a storable record and renders it as
' compact JSON. A new instance gets its _id from UniqueKey, and AssignFrom then copies every other
' value from the solution's Usage object.
Imports Newtonsoft.Json

Public Class clsDBDaySummary
    Public Property _id As String
    Public Property SolutionId As String = ""
    Public Property Dated As Date
    Public Property MessagesInLast As Date
    Public Property MessagesIn As Integer
    Public Property MessagesOut As Integer
    Public Property MessagesStarted As Integer
    Public Property MessagesFailed As Integer
    Public Property MessagesFailedLast As Date
    Public Property MessagesCompleted As Integer
    Public Property MessagesCompletedLast As Date
    Public Property BytesIn As Long
    Public Property LastError As String
    
    Public Sub New()
        _id = UniqueKey()
    End Sub

    Public Sub AssignFrom(ThisSolution As clsSolution)
        SolutionId = ThisSolution._id
        ' Dated keeps only the local calendar date of CurrentDate, so two readings on the same
        ' local day give equal Dated values. The "last" timestamps below are also converted to
        ' local time.
        Dated = ThisSolution.Usage.CurrentDate.ToLocalTime.Date
        BytesIn = ThisSolution.Usage.BytesIn
        LastError = ThisSolution.Usage.LastError
        MessagesCompleted = ThisSolution.Usage.MessagesCompleted
        MessagesCompletedLast = ThisSolution.Usage.MessagesCompletedLast.ToLocalTime
        MessagesFailed = ThisSolution.Usage.MessagesFailed
        MessagesFailedLast = ThisSolution.Usage.MessagesFailedLast.ToLocalTime
        MessagesIn = ThisSolution.Usage.MessagesIn
        MessagesInLast = ThisSolution.Usage.MessagesInLast.ToLocalTime
        MessagesOut = ThisSolution.Usage.MessagesOut
        MessagesStarted = ThisSolution.Usage.MessagesStarted
    End Sub

    Public Overrides Function ToString() As String
        ' Serializes every public property with the shared JsonSettingsCompressed settings.
        Return JsonConvert.SerializeObject(Me, JsonSettingsCompressed)
    End Function

End Class
