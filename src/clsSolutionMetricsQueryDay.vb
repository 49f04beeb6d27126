''' <summary>
''' Holds one automation's figures for a date: success and failure counts, bytes, average
''' milliseconds.
''' </summary>
Public Class clsSolutionMetricsQueryDay

    Public Property Dated As Date
    Public Property AutomationId As String
    Public Property Success As Integer
    Public Property Failed As Integer
    Public Property Bytes As Long
    Public Property AverageMs As Integer


End Class
