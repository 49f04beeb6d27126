' Holds the settings of an outbound telephone call action and renders them as a marked-up,
' one-line description for display. The constructor gives each instance a fresh _id from
' UniqueKey. ToString serializes the whole object to JSON with the shared JsonSettings. ClassGroup
' and ActionDescription are excluded from both JSON and LiteDB storage by their attributes.
Imports Newtonsoft.Json

Public Class clsActionTwilioCall
	Public Property _id As String
	Public Property ClassName As String = "TwilioCall"
	Public Property ClassDesc As String = "Twilio Make A Telephone Call"
	<JsonIgnore>
	<LiteDB.BsonIgnore>
	Public Property ClassGroup As String = "Twilio"
	Public Property CallerID As String = ""
	Public Property CallFrom As String = ""
	Public Property CallTo As String = ""
	Public Property CallConnect As Boolean
	Public Property Say As String = ""
	Public Property SayVoice As String = "Alice"
	Public Property SayLanguage As String = "en-US"
	Public Property Play As String = ""
	Public Property SendDigits As String = ""
	Public Property IfMachineHangUp As Boolean
	Public Property RingFor As Integer = 30
	Public Property RecordCall As Boolean
	Public Property AssignToCallStatus As String = ""
	Public Property AssignToCallDuration As String = ""
	Public Property AssignToRecordingURL As String = ""
	Public Sub New()
		_id = UniqueKey
	End Sub
	<JsonIgnore>
	<LiteDB.BsonIgnore>
	Public ReadOnly Property ActionDescription As String
		Get
			' If a step fails, for example .Length on a property set to Nothing, execution resumes
			' at the next statement, so the description is returned with that part left out
			' instead of the call throwing.
			On Error Resume Next

			Dim sReturn As String

			sReturn = MarkUp("To") & MarkUp(CallTo, Theme.SyntaxColor.Param1) &
				MarkUp("Using Caller ID") & MarkUp(CallerID, Theme.SyntaxColor.Param1)

			If Say.Length > 0 Then
				sReturn &= MarkUp($"And Say {Say.EncloseInQuotes}", Theme.SyntaxColor.Param2)
			End If

			' CallFrom appears only when CallConnect is set.
			If CallConnect Then sReturn &= MarkUp("Then Connect Call To") & MarkUp(CallFrom, Theme.SyntaxColor.Param2)

			If SendDigits.Length > 0 Then
				sReturn &= MarkUp("Send Digits " & SendDigits.EncloseInQuotes, Theme.SyntaxColor.Param2)
			End If

			' The recording target is shown only when RecordCall is true, while the status target
			' is always handed to MarkUpAssignTo.
			If RecordCall Then sReturn &= MarkUpAssignTo(AssignToRecordingURL, "Record Call Assign URL To")

			sReturn &= MarkUpAssignTo(AssignToCallStatus, "Assign Status To")
			Return sReturn
		End Get
	End Property
	Public Overrides Function ToString() As String
		Return JsonConvert.SerializeObject(Me, JsonSettings)
	End Function
End Class
