''' <summary>
''' Carries a solution id and its per-day usage records, serialised to JSON by ToString.
''' </summary>
Public Class clsSolutionUsageQuery
    Public Property SolutionId As String = ""
    Public Property Days As New List(Of clsSolutionUsage)
    Public Overrides Function ToString() As String
        Return Newtonsoft.Json.JsonConvert.SerializeObject(Me, JsonSettingsCompressed)
    End Function
End Class
