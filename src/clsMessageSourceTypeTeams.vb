''' <summary>
''' Builds a starting set of actions in the given automation for an incoming Teams message. It adds
''' one JSON extract action per message property, converts the message text to plain text, and
''' extracts the text that follows Name. It then adds a Return action that replies to the sender.
''' Actions are appended in call order, so statement order here is execution order. Later actions
''' read fields named by earlier ones: %MessageText% feeds %MessagePlainText%, which feeds
''' %MessageTextAfterName%. ExtractedField does the shared setup for each JSON field, and
''' SampleTeamsJson supplies example data.
''' </summary>
Public Class clsMessageSourceTypeTeams

	''' <summary>
	''' Name is written into the comment texts and the helper message, and is the LookFor value, so
	''' it has to match the mention as it appears in the plain-text message.
	''' </summary>
	Public Property Name As String = ""
	Public Property SecurityToken As String = ""

	Public Sub CreateExtractedFields(ThisAutomation As clsAutomation)
		Try
			DirectCast(ThisAutomation.ActionList.Create("Comment").ActionObject, clsActionComment).Comment = String.Format("Extract Teams message data for {0}", Name)
			' Each call appends one extract action. The second argument becomes both the action
			' name and the field that later actions reference; for example, JSON "text" is stored
			' as MessageText, which the Set action below reads as %MessageText%.
			Dim messageType = ExtractedField(ThisAutomation, "type", "Type")
			' Only the first extract gets the sample payload as its helper message, giving example
			' data for the whole JSON document that all the following paths read.
			messageType.HelperMessage = SampleTeamsJson
			Dim messageId = ExtractedField(ThisAutomation, "id", "Id")
			' The two timestamp fields are the only ones that pass IsDate, which switches their
			' field type to date.
			Dim timestamp = ExtractedField(ThisAutomation, "timestamp", "TimeStamp", IsDate:=True)
			Dim localTimestamp = ExtractedField(ThisAutomation, "localTimestamp", "LocalTimeStamp", IsDate:=True)
			Dim channelId = ExtractedField(ThisAutomation, "channelId", "ChannelId")
			' Dotted paths reach into nested objects: "from.id" reads id inside the from object,
			' and the channelData paths below work the same way.
			Dim fromId = ExtractedField(ThisAutomation, "from.id", "FromId")
			Dim fromName = ExtractedField(ThisAutomation, "from.name", "FromName")
			Dim recipient = ExtractedField(ThisAutomation, "recipient", "Recipient")
			Dim topicName = ExtractedField(ThisAutomation, "topicName", "TopicName")
			Dim text = ExtractedField(ThisAutomation, "text", "MessageText")
			Dim teamsChannelId = ExtractedField(ThisAutomation, "channelData.teamsChannelId", "TeamsChannelId")
			Dim teamsTeamId = ExtractedField(ThisAutomation, "channelData.teamsTeamId", "TeamsTeamId")


			Dim comment1 = DirectCast(ThisAutomation.ActionList.Create("Comment").ActionObject, clsActionComment)
			DirectCast(ThisAutomation.ActionList.Create("Comment").ActionObject, clsActionComment).Comment = "Convert text to plain text"

			' Teams text can carry markup, as in the sample's "<at>Name</at> test message", so it
			' is converted first. The following extract can then search for Name in plain text.
			Dim MessagePlainText = DirectCast(ThisAutomation.ActionList.Create("Set").ActionObject, clsActionSet)
			MessagePlainText.Name = "MessagePlainText"
			MessagePlainText.Value = "%MessageText%"
			MessagePlainText.Operation = clsActionSet.SetActionOperationType.ConvertToPlainText

			Dim comment2 = DirectCast(ThisAutomation.ActionList.Create("Comment").ActionObject, clsActionComment)
			DirectCast(ThisAutomation.ActionList.Create("Comment").ActionObject, clsActionComment).Comment = String.Format("Extract the user entered text following the @{0}", Name)

			' Searches the plain text for Name and captures what follows. For the sample message
			' that is the "test message" part.
			Dim MessageTextAfterName = DirectCast(ThisAutomation.ActionList.Create("ExtractField").ActionObject, clsActionExtractField)
			MessageTextAfterName.Name = "MessageTextAfterName"
			MessageTextAfterName.ExtractFrom = "%MessagePlainText%"
			MessageTextAfterName.HelperMessage = String.Format("@{0} User entered text.", Name)
			MessageTextAfterName.LookFor = Name
			' Capturing to the end of the body rather than the end of the line keeps every line of
			' multi-line user input.
			MessageTextAfterName.Until_EndOfBody = True
			MessageTextAfterName.Until_EndOfLine = False

			Dim comment3 = DirectCast(ThisAutomation.ActionList.Create("Comment").ActionObject, clsActionComment)
			DirectCast(ThisAutomation.ActionList.Create("Comment").ActionObject, clsActionComment).Comment = "%MessageTextAfterName% will contain the user entered text. Add any additional Actions here."

			Dim comment4 = DirectCast(ThisAutomation.ActionList.Create("Comment").ActionObject, clsActionComment)
			DirectCast(ThisAutomation.ActionList.Create("Comment").ActionObject, clsActionComment).Comment = "The Return value will be sent back to the Teams user."
			' The Return action object must be a clsActionLogical, or DirectCast throws and the
			' catch below reports it.
			Dim action = DirectCast(ThisAutomation.ActionList.Create("Return").ActionObject, clsActionLogical)
			action.ReturnValue = "Hello %FromName% from ThinkAutomation! You sent: %MessageTextAfterName%"

		Catch ex As Exception
			' Actions appended before a failure remain in the action list; only a system error is
			' recorded.
			TGlobals.SystemError("clsMessageSourceTypeTeams.CreateExtractedFields", "")
		End Try
	End Sub
	''' <summary>
	''' Creates one JSON extract action where Name serves as both the action name and the inserted
	''' field name, and the path comes from ExtractFrom. On an exception it returns Nothing; the
	''' caller dereferences only messageType, so a Nothing there would fall into the caller's catch.
	''' </summary>
	Private Function ExtractedField(ThisAutomation As clsAutomation, ExtractFrom As String, Name As String, Optional IsDate As Boolean = False) As clsActionExtractField
		Try
			Dim action = DirectCast(ThisAutomation.ActionList.Create("ExtractField").ActionObject, clsActionExtractField)
			action.Name = Name
			action.ExtractJson = True
			action.ExtractJsonPath = ExtractFrom
			action.InsertFieldName = Name
			If IsDate Then
				action.FieldType = ExtractFieldType.TypeDate
			End If
			Return action
		Catch ex As Exception
			Return Nothing
		End Try
	End Function

	''' <summary>
	''' Example message containing every path the extracts read, including the nested from and
	''' channelData objects.
	''' </summary>
	Private ReadOnly Property SampleTeamsJson As String
		Get
			Return "{
	""type"": ""message"",
	""id"": ""sampleid"",
	""timestamp"": ""2021-03-24T12:13:16.6417157Z"",
	""localTimestamp"": ""2021-03-24T12:13:16.6417157+00:00"",
	""serviceUrl"": null,
	""channelId"": ""msteams"",
	""from"": {
		""id"": ""sampleid"",
		""name"": ""Test User"",
		""aadObjectId"": ""sampleid""
	},
	""conversation"": {
		""isGroup"": true,
		""id"": ""sampleid"",
		""name"": null,
		""conversationType"": ""channel"",
		""tenantId"": ""sampleid""
	},
	""recipient"": null,
	""textFormat"": ""plain"",
	""attachmentLayout"": null,
	""membersAdded"": [
	],
	""membersRemoved"": [
	],
	""topicName"": null,
	""historyDisclosed"": null,
	""locale"": ""en-US"",
	""text"": ""<at>Name</at> test message"",
	""speak"": null,
	""inputHint"": null,
	""summary"": null,
	""suggestedActions"": null,
	""attachments"": [
		{
			""contentType"": ""text/html"",
			""contentUrl"": null,
			""content"": ""<div><div>Name test message</div></div>"",
			""name"": null,
			""thumbnailUrl"": null
		}
	],
	""entities"": [
		{
			""type"": ""clientInfo"",
			""locale"": ""en-US"",
			""country"": ""US"",
			""platform"": ""Windows"",
			""timezone"": ""Europe/London""
		}
	],
	""channelData"": {
		""teamsChannelId"": ""sampleid"",
		""teamsTeamId"": ""sampleid"",
		""channel"": {
			""id"": ""sampleid""
		},
		""team"": {
			""id"": ""sampleid""
		},
		""tenant"": {
			""id"": ""sampleid""
		}
	},
	""action"": null,
	""replyToId"": null,
	""value"": null,
	""name"": null,
	""relatesTo"": null,
	""code"": null,
	""localTimezone"": ""Europe/London""
}"
		End Get
	End Property
End Class
