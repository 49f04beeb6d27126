' Holds the settings of an SMS-send action: recipient, sender or messaging service, body, media
' link and a status target. ActionDescription renders them as marked-up text, and ToString
' serializes the object to JSON with the shared settings.
Imports Newtonsoft.Json

Public Class clsActionTwilioSMS
	Public Property _id As String
	Public Property ClassName As String = "TwilioSMS"
	Public Property ClassDesc As String = "Twilio Send SMS Message"
	<JsonIgnore>
	<LiteDB.BsonIgnore>
	Public Property ClassGroup As String = "Twilio"
	Public Property From As String = ""
	Public Property SendTo As String = ""
	Public Property Body As String = ""
	Public Property MediaURL As String = ""
	Public Property AssignStatusTo As String = ""
	Public Property UseMessageServiceSid As String = ""
	Public Sub New()
		_id = UniqueKey
	End Sub
	<JsonIgnore>
	<LiteDB.BsonIgnore>
	Public ReadOnly Property ActionDescription As String
		Get
			Dim sReturn = $"{MarkUp("To")}{MarkUp(SendTo, Theme.SyntaxColor.Param1)}"
			' A non-empty service SID takes precedence, so From is not shown at all when one is
			' set.
			If Not String.IsNullOrEmpty(UseMessageServiceSid) Then
				sReturn &= $"{MarkUp("Use Message Service SID")}{MarkUp(UseMessageServiceSid, Theme.SyntaxColor.Param1)}"
			Else
				sReturn &= $"{MarkUp("From")}{MarkUp(From, Theme.SyntaxColor.Param1)}"
			End If
			' An empty body still produces a MarkUp call with an empty string, but an empty
			' MediaURL adds nothing. Because IIf evaluates both branches, MarkUp(MediaURL) runs
			' even when its result is discarded.
			sReturn &=
			$"{MarkUp(IIf(Body.Length > 0, Body.EncloseInQuotes, "").ToString, Theme.SyntaxColor.Param2)}" &
			$"{IIf(MediaURL.Length > 0, MarkUp(MediaURL, Theme.SyntaxColor.Param3), "").ToString}"
			sReturn &= MarkUpAssignTo(AssignStatusTo, "Assign Status To")
			Return sReturn
		End Get
	End Property

	Public Overrides Function ToString() As String
		Return JsonConvert.SerializeObject(Me, JsonSettings)
	End Function
End Class
