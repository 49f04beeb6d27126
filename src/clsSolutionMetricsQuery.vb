''' <summary>
''' Carries a solution id, a date range whose end defaults to the current UTC time, and the per-day
''' metric results.
''' </summary>
Public Class clsSolutionMetricsQuery
    Public Property SolutionId As String = ""
    Public Property FromDate As Date
    Public Property ToDate As Date = Now.ToUniversalTime
    Public Property Days As New List(Of clsSolutionMetricsQueryDay)
    Public Overrides Function ToString() As String
        Return Newtonsoft.Json.JsonConvert.SerializeObject(Me, JsonSettingsCompressed)
    End Function
End Class
