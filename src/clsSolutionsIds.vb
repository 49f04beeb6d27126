' Wraps a list of clsSolutionIds, created empty, and ToString serialises it with JsonSettings.
Imports Newtonsoft.Json

Public Class clsSolutionsIds
    Public SolutionIds As List(Of clsSolutionIds)
    Public Sub New()
        SolutionIds = New List(Of clsSolutionIds)
    End Sub

    Public Overrides Function ToString() As String
        Return JsonConvert.SerializeObject(Me, JsonSettings)
    End Function
End Class
