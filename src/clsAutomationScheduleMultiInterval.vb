''' <summary>
''' Holds the unit of a relative schedule interval (clsActionMessage.SchedulePeriod).
''' </summary>
Public Class clsAutomationScheduleMultiInterval
    Public Enum SchedulePeriodEnum
        Days
        Minutes
    End Enum
End Class
