' Represents a server notification linked to a message, solution, source, automation and action.
' The constructor gives the text and reference fields empty strings, _id a fresh UniqueKey and
' Dated the current UTC time. ToString renders the notification as JSON with the shared settings.
Imports Newtonsoft.Json
Imports LiteDB

Public Class clsServerNotification
	Public Property _id As String
	Public Property Dated As Date
	Public Property MessageStoreId As String
	Public Property SolutionId As String
	Public Property MessageSourceId As String
	Public Property AutomationId As String
	Public Property ActionId As String
	Public Property Header As String
	Public Property Message1 As String
	Public Property Message2 As String
	Public Property NotificationType As Integer
	Public Property MustAcknowledge As Boolean

	Public Sub New()
		MessageStoreId = ""
		SolutionId = ""
		MessageSourceId = ""
		AutomationId = ""
		ActionId = ""
		Header = ""
		Message1 = ""
		Message2 = ""
		_id = UniqueKey()
		Dated = Now.ToUniversalTime
	End Sub

	Public Overrides Function ToString() As String
		Return JsonConvert.SerializeObject(Me, JsonSettings)
	End Function
End Class
