' Holds the settings of a wait-for-SMS-reply action: which sender to listen for, how long to wait,
' and where to store the reply. ActionDescription renders them for display, and ToString gives the
' JSON form.
Imports Newtonsoft.Json

Public Class clsActionTwilioWait
	Public Property _id As String
	Public Property ClassName As String = "TwilioWait"
	Public Property ClassDesc As String = "Twilio Wait For SMS Reply"
	<JsonIgnore>
	<LiteDB.BsonIgnore>
	Public Property ClassGroup As String = "Twilio"
	Public Property From As String = ""
	Public Property WaitForSeconds As Integer = 120
	Public Property AssignBodyTo As String = ""
	Public Property AssignFromTo As String = ""
	Public Sub New()
		_id = UniqueKey
	End Sub
	<JsonIgnore>
	<LiteDB.BsonIgnore>
	Public ReadOnly Property ActionDescription As String
		Get
			' An empty From is shown as "Last Sent".
			Dim sUseFrom = CStr(IIf(From.Length = 0, "Last Sent", From))
			Dim sReturn As String

			sReturn = $"{MarkUp("From")}{MarkUp(sUseFrom, Theme.SyntaxColor.Param1)}" &
				$"{MarkUp("Wait For")}{MarkUp(WaitForSeconds.ToString & " Seconds", Theme.SyntaxColor.Param2)}"

			' Only the body target appears in the description. AssignFromTo is not rendered.
			sReturn &= MarkUpAssignTo(AssignBodyTo, "Assign Message Text To")

			Return sReturn
		End Get
	End Property

	Public Overrides Function ToString() As String
		Return JsonConvert.SerializeObject(Me, JsonSettings)
	End Function
End Class
