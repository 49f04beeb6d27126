' Groups message ids with their solution, automation and folder context and a flag; ToString
' renders them as compact single-line JSON.
Imports Newtonsoft.Json
Public Class clsServerMessageStoreMessageIds
    Public Property SolutionId As String = ""
    Public Property AutomationId As String = ""
    Public Property FolderId As String = ""
    Public Property FromFolderId As String = ""
    Public Property Ids As New List(Of String)
    Public Property Flag As Integer

    Public Overrides Function ToString() As String
        Return JsonConvert.SerializeObject(Me, Formatting.None)
    End Function
End Class
