''' <summary>
''' When a message source last started and finished checking for new messages.
''' </summary>
Public Class clsSchedule
    Public Property LastCheckStarted As Date
    Public Property LastCheckCompleted As Date
End Class
