Imports LiteDB
Imports Newtonsoft.Json

Public Class clsActionFileOps
	Public Property _id As String
	Public Property ClassName As String
	Public Property ClassDesc As String
	''' <summary>
	''' ClassGroup is neither stored nor serialized. The constructor sets it on every new
	''' instance, including instances created while loading.
	''' </summary>
	<JsonIgnore> <BsonIgnore>
	Public Property ClassGroup As String
	Public Property OperationType As Integer
	Public Property FilePath As String
	Public Property FileName As String
	Public Property FileToPath As String
	Public Property FileToName As String
	Public Property Base64Data As String
	Public Property RegExFileName As Boolean
	Public Property Overwrite As Boolean
	Public Property SubFolders As Boolean
	Public Property ReturnAs As Integer
	Public Property AssignTo As String

	Public Sub New()
		ClassName = "FileOps"
		ClassDesc = "File Operation"
		ClassGroup = "General"
		FilePath = ""
		FileName = ""
		FileToPath = ""
		FileToName = ""
		Base64Data = ""
		AssignTo = ""
		' Each new instance gets its own key here. A loaded record's stored _id replaces it.
		_id = UniqueKey
	End Sub

	<JsonIgnore> <BsonIgnore>
	Public ReadOnly Property ActionDescription As String
		Get
			Dim FileOpPath = FilePath
			' FileName is appended only when it is set, so a folder-only path gets no trailing
			' backslash.
			If FileName.Length > 0 Then
				FileOpPath = FileOpPath.AppendBackSlashIfMissing + FileName
			End If
			Dim ResNew = MarkUp(OperationName(OperationType)) + MarkUp(FileOpPath, Theme.SyntaxColor.Param1)
			' Codes 0 to 10 show a destination. Codes 11 and above show extra text instead,
			' and any code above 14 also falls through to the FileToName branch with an empty
			' operation name.
			If OperationType < 11 Then
				' This concatenation is only used to test whether any destination was given.
				' The displayed form below adds the separator.
				FileOpPath = FileToPath + FileToName
				If FileOpPath.Length > 0 Then
					' The backslash goes in only when FileToPath is non-empty, so a bare
					' FileToName is not shown with a leading separator.
					ResNew += MarkUp("To") + MarkUp(IIf(FileToPath.Length > 0, FileToPath.AppendBackSlashIfMissing, "").ToString + FileToName, Theme.SyntaxColor.Param1)
				End If
				' The overwrite flag is shown only for Copy File (code 1).
				If OperationType = 1 AndAlso Overwrite Then
					ResNew += MarkUp("(Overwrite)", Theme.SyntaxColor.Param3)
				End If
			Else
				If OperationType = 14 Then
					ResNew += MarkUp("With") + MarkUp(Base64Data, Theme.SyntaxColor.Param1)
				Else
					If OperationType <> 13 Then
						ResNew += MarkUp("With") + MarkUp(FileToName, Theme.SyntaxColor.Param1)
					Else
						If SubFolders Then
							ResNew += MarkUp("(Including Sub-Folders)", Theme.SyntaxColor.Param2)
						End If
						' A ReturnAs value other than 0 or 1 adds no suffix.
						Select Case ReturnAs
							Case 0
								ResNew += MarkUp("(Comma Separated)", Theme.SyntaxColor.Param3)
							Case 1
								ResNew += MarkUp("(One Path Per Line)", Theme.SyntaxColor.Param3)
						End Select
					End If
				End If
			End If
			ResNew += MarkUpAssignTo(AssignTo, "Assign To")
			Return ResNew
		End Get
	End Property

	<JsonIgnore> <BsonIgnore>
	Default Public ReadOnly Property OperationName(TypeNumber As Integer) As String
		Get
			Select Case TypeNumber
				Case 0
					Return "Create Folder"
				Case 1
					Return "Copy File"
				Case 2
					Return "Move File"
				Case 3
					Return "Delete File"
				Case 4
					Return "Rename File"
				Case 5
					Return "Check If File/Folder Exists"
				Case 6
					Return "Get SHA 256 Hash Checksum For File"
				Case 7
					Return "Get File Size"
				Case 8
					Return "Get File Date"
				Case 9
					Return "Get File Version"
				Case 10
					Return "Read File To Base64 String"
				Case 11
					Return "Append To Filename"
				Case 12
					Return "Prefix Filename"
				Case 13
					Return "Get Folder Contents"
				Case 14
					Return "Write Binary File From Base64 String"
				Case Else
					Return ""
			End Select
		End Get
	End Property

	<JsonIgnore> <BsonIgnore>
	Public ReadOnly Property OperationTypesCount As Integer
		Get
			' This is the highest code in OperationName plus one. Raise it whenever a case is
			' added there.
			Return 14 + 1
		End Get
	End Property

	''' <summary>
	''' Properties marked JsonIgnore, such as ClassGroup and ActionDescription, are left out of
	''' this JSON.
	''' </summary>
	Public Overrides Function ToString() As String
		Return JsonConvert.SerializeObject(Me, JsonSettings)
	End Function

End Class

Public Class clsActionForEach
	Public Property _id As String
	Public Property ClassName As String
	Public Property ClassDesc As String
	<JsonIgnore> <BsonIgnore>
	Public Property ClassGroup As String
	Public Property ObjectType As String
	Public Property AssignTo1 As String
	Public Property AssignTo2 As String
	Public Property AssignTo3 As String
	Public Property AssignIterationTo As String
	Public Property DataIn As String
	Public Property Mask As String

	Public Sub New()
		ClassName = "ForEach"
		ClassDesc = "For Each"
		ClassGroup = "Flow"
		ObjectType = ""
		AssignTo1 = ""
		AssignTo2 = ""
		AssignTo3 = ""
		AssignIterationTo = ""
		DataIn = ""
		Mask = ""
		_id = UniqueKey
	End Sub

	<JsonIgnore> <BsonIgnore>
	Public ReadOnly Property ActionDescription As String
		Get
			Dim ResNew As String
			If DataIn.Length > 0 Then
				ResNew = MarkUp(ObjectType, Theme.SyntaxColor.IfBlock) + MarkUp(DataIn, Theme.SyntaxColor.Param1)
			Else
				ResNew = MarkUp(ObjectType, Theme.SyntaxColor.IfBlock)
			End If
			' When ObjectType contains ReplaceEncloseStart, the assign-to names and the mask
			' are not shown, but the iteration count still is.
			If ObjectType.IndexOf(ReplaceEncloseStart) = -1 Then
				Dim AssignTo As String = AssignTo1.RemoveEnclosings(ReplaceEncloseStart, ReplaceEncloseEnd)
				' The names are joined with ", " only between non-empty values. For example,
				' "", "B", "C" gives "B, C", with no leading separator.
				If AssignTo2.Length > 0 Then
					If AssignTo.Length > 0 Then
						AssignTo += ", "
					End If
					AssignTo += AssignTo2.RemoveEnclosings(ReplaceEncloseStart, ReplaceEncloseEnd)
				End If
				If AssignTo3.Length > 0 Then
					If AssignTo.Length > 0 Then
						AssignTo += ", "
					End If
					AssignTo += AssignTo3.RemoveEnclosings(ReplaceEncloseStart, ReplaceEncloseEnd)
				End If
				' The mask is shown only for the "Json Member In" loop type.
				If ObjectType = "Json Member In" AndAlso Mask.Length > 0 Then
					ResNew += MarkUp(Mask, Theme.SyntaxColor.Param3)
				End If
				ResNew += MarkUpAssignTo(AssignTo, "Assign To")
			End If
			ResNew += MarkUpAssignTo(AssignIterationTo, "Assign Iteration Count To")
			Return ResNew
		End Get
	End Property

	Public Overrides Function ToString() As String
		Return JsonConvert.SerializeObject(Me, JsonSettings)
	End Function

End Class

Public Class clsActionForward
	Public Property _id As String
	Public Property ClassName As String
	Public Property ClassDesc As String
	<JsonIgnore> <BsonIgnore>
	Public Property ClassGroup As String
	Public Property EmailForwardFrom As String
	Public Property EmailForwardTo As String
	Public Property EmailForwardSubject As String
	Public Property EmailForwardPlusAttach As String
	Public Property EmailForwardDropAttachments As Boolean

	Public Sub New()
		ClassName = "Forward"
		ClassDesc = "Forward Original Message"
		ClassGroup = "Outgoing"
		EmailForwardFrom = ""
		EmailForwardTo = ""
		EmailForwardSubject = ""
		EmailForwardPlusAttach = ""
		_id = UniqueKey
		' These replace the empty values set above. New forwards default to the incoming
		' Msg_From value and to "FW: " plus Msg_Subject.
		EmailForwardFrom = String.Format("{0}Msg_From{1}", ReplaceEncloseStart, ReplaceEncloseEnd)
		EmailForwardSubject = String.Format("FW: {0}Msg_Subject{1}", ReplaceEncloseStart, ReplaceEncloseEnd)
	End Sub

	<JsonIgnore> <BsonIgnore>
	Public ReadOnly Property ActionDescription As String
		Get
			Dim ResNew = MarkUp("To") + MarkUp(EmailForwardTo, Theme.SyntaxColor.Param1)
			ResNew += MarkUp("From") + MarkUp(EmailForwardFrom, Theme.SyntaxColor.Param1)
			' The subject is shown without a label.
			ResNew += MarkUp(EmailForwardSubject, Theme.SyntaxColor.Param2)
			If EmailForwardDropAttachments Then
				ResNew += MarkUp("(Drop Incoming Attachments)", Theme.SyntaxColor.Param3)
			End If
			Return ResNew
		End Get
	End Property

	Public Overrides Function ToString() As String
		Return JsonConvert.SerializeObject(Me, JsonSettings)
	End Function

End Class

Public Class clsActionSlack
	Public Property _id As String
	Public Property ClassName As String
	Public Property ClassDesc As String
	<JsonIgnore> <BsonIgnore>
	Public Property ClassGroup As String
	Public Property Token As clsAuthOAuthToken
	Public Property Text As String
	Public Property Team As String
	Public Property TeamDomain As String
	Public Property ChannelID As String
	Public Property ChannelName As String
	Public Property AssignTo As String
	Public Property PostAsMe As Boolean
	''' <summary>
	''' Files is not set in the constructor and may be Nothing, which the description checks
	''' for.
	''' </summary>
	Public Property Files As clsActionFileSelection

	Public Sub New()
		ClassName = "Slack"
		ClassDesc = "Send Slack Message"
		ClassGroup = "Outgoing"
		Text = ""
		Team = ""
		TeamDomain = ""
		ChannelID = ""
		ChannelName = ""
		AssignTo = ""
		_id = UniqueKey
	End Sub

	<JsonIgnore> <BsonIgnore>
	Public ReadOnly Property ActionDescription As String
		Get
			Dim ResNew = MarkUp(Text, Theme.SyntaxColor.Param1) + MarkUp("To Channel") + MarkUp(ChannelName, Theme.SyntaxColor.Param1)
			If PostAsMe Then
				ResNew += MarkUp("(Post As User)", Theme.SyntaxColor.Param2)
			End If
			' Files is optional; its own description is appended only when present.
			If Files IsNot Nothing Then
				ResNew += Files.ActionDescription
			End If
			ResNew += MarkUpAssignTo(AssignTo, "Assign Response To")
			Return ResNew
		End Get
	End Property

	Public Overrides Function ToString() As String
		Return JsonConvert.SerializeObject(Me, JsonSettings)
	End Function
End Class

Public Class clsActionTwitter
	Public Property _id As String
	Public Property ClassName As String
	Public Property ClassDesc As String
	<JsonIgnore> <BsonIgnore>
	Public Property ClassGroup As String
	''' <summary>
	''' Token is not set in the constructor and may be Nothing.
	''' </summary>
	Public Property Token As clsAuthOAuthToken
	Public Property TweetText As String
	Public Property MediaFiles As String
	Public Property ReplyToIncoming As Boolean
	Public Property ReplySettings As String
	Public Property AssignTo As String

	Public Sub New()
		ClassName = "Twitter"
		ClassDesc = "Send Tweet"
		ClassGroup = "Outgoing"
		TweetText = ""
		MediaFiles = ""
		ReplySettings = ""
		AssignTo = ""
		_id = UniqueKey
	End Sub

	<JsonIgnore> <BsonIgnore>
	Public ReadOnly Property ActionDescription As String
		Get
			Dim ResNew = MarkUp(TweetText, Theme.SyntaxColor.Param1)
			' The "As" part appears only when a token exists and carries a non-empty display
			' name.
			If Token IsNot Nothing AndAlso Not String.IsNullOrEmpty(Token.user_displayName) Then
				ResNew += MarkUp("As") + MarkUp(Token.user_displayName, Theme.SyntaxColor.Param2)
			End If
			If ReplyToIncoming Then
				ResNew += MarkUp("(Reply To Incoming)", Theme.SyntaxColor.Param3)
			End If
			ResNew += MarkUpAssignTo(AssignTo, "Assign To")
			Return ResNew
		End Get
	End Property

	Public Overrides Function ToString() As String
		Return JsonConvert.SerializeObject(Me, JsonSettings)
	End Function
End Class
