' Per-automation summary totals with a per-day breakdown. The Days list is what gets serialized,
' while DaysDict, created empty for every item, is a JSON-ignored lookup keyed by date.
Imports Newtonsoft.Json

Public Class clsServerMessageStoreSummaryQueryItem
	Public Property AutomationId As String = ""
	Public Property Success As Integer
	Public Property Failed As Integer
	Public Property Bytes As Long
	Public Property ExecuteMS As Long
	Public Property Days As List(Of clsServerMessageStoreSummaryQueryItemDay)
	<JsonIgnore()>
	Public Property DaysDict As Dictionary(Of DateTime, clsServerMessageStoreSummaryQueryItemDay) = New Dictionary(Of DateTime, clsServerMessageStoreSummaryQueryItemDay)
End Class

Public Class clsServerMessageStoreSummaryQueryItemDay
	Public Property Dated As DateTime
	Public Property Success As Integer
	Public Property Failed As Integer
	Public Property Bytes As Long
	Public Property ExecuteMS As Long
End Class
