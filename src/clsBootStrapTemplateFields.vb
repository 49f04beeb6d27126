''' <summary>
''' Holds the settings for a generated Bootstrap form page: titles, colours, confirmation behaviour,
''' login, captcha, wrapper, side pane and chat options, plus a list of survey field definitions.
''' The fields sit in a private list. Reading SurveyFields returns that live list, while assigning
''' it stores clones of each field in a new list. The default indexer looks up a field by name,
''' ignoring case and surrounding spaces. SurveyFieldsHasFileUpload scans the same list for enabled
''' "file" fields unless validation mode is on.
''' </summary>
Public Class clsBootStrapTemplateFields
	Public Property Enabled As Boolean = True
	Public Property Title As String = ""
	Public Property Header As String = ""
	Public Property Footer As String = "Processed By ThinkAutomation"
	Public Property Confirmation As String = ""
	Public Property ConfirmationModal As Boolean
	Public Property ConfirmationKeepForm As Boolean
	Public Property ConfirmationNotAccepted As String = ""
	Public Property ButtonSubmitText As String = ""
	Public Property ButtonCancelText As String = ""
	Public Property ButtonAlignment As Integer
	Public Property Skin As String = ""
	Public Property UseContainer As Boolean
	Public Property HeaderImage As String = ""
	Public Property HeaderImageStyle As String = ""
	Public Property Background As String = ""
	Public Property BackgroundSecondary As String = ""
	Public Property Foreground As String = ""
	Public Property StyleSheetLink As String = ""
	Public Property RequireLogin As Boolean
	Public Property LoginPostURL As String = ""
	Public Property LoginSolutionId As String = ""
	Public Property Redirect As String = ""
	Public Property ActionSubmit As String = ""
	Public Property ActionCancel As String = ""
	Public Property IsValidation As Boolean
	Public Property ValidationShowYesNo As Boolean = True
	Public Property AllowAttachments As Boolean
	Public Property WaitForResults As Boolean
	Public Property WhosOnInclude As Boolean
	Public Property WhosOnShowButton As Boolean
	Public Property CaptchaInclude As Boolean
	Public Property CaptchaSiteKey As String = ""
	Public Property CaptchaNotCompletedMessage As String = ""
	Public Property IsPreview As Boolean
	Public Property IsWrapper As Boolean
	Public Property WrapContent As String = ""
	Public Property MetaTags As String = ""
	Public Property WrapNoBootStrap As Boolean
	Public Property WrapNoStyles As Boolean
	Public Property BootStrapVersion As Integer
	Public Property FormSize As Integer
	Public Property SidePane As Boolean
	Public Property SidePaneRight As Boolean
	Public Property SidePaneCols As Integer
	Public Property SidePaneContent As String = ""
	Public Property CustomHTML As String = ""
	Public Property IsChat As Boolean
	Public Property ChatNameField As clsActionValidationSurveyField
	Public Property ChatEmailField As clsActionValidationSurveyField
	Public Property ChatSubjectField As clsActionValidationSurveyField
	Public Property ChatBotName As String = ""
	Public Property ChatInitialMessage As String = "How can I help you today?"
	Public Property ChatMessagePlaceholder As String = "Enter message"
	Public Property ChatSendStartToken As Boolean
	Public Property ChatSyntaxHighlight As Boolean
	Public Property ChatAttachments As Boolean
	Public Property ChatAttachmentAccept As String = ""
	Public Property ChatAttachmentMaxSize As Integer
	Public Property ChatSendMessageTooltip As String = ""
	Public Property ChatShowBorders As Boolean

	''' <summary>
	''' Backing store for SurveyFields; it starts empty, so the indexer and the file-upload check
	''' work before any assignment.
	''' </summary>
	Private listFields As New List(Of clsActionValidationSurveyField)
	Public Property SurveyFields As List(Of clsActionValidationSurveyField)
		Get
			Return listFields
		End Get
		Set(value As List(Of clsActionValidationSurveyField))
			' Replaces the list rather than clearing it, and stores clones, so later edits to the
			' caller's list or its field objects leave this instance unchanged.
			listFields = New List(Of clsActionValidationSurveyField)

			For Each f In value
				Dim c = f.Clone
				listFields.Add(c)
			Next
		End Set
	End Property
	''' <summary>
	''' Default property, so instance("Email") returns the first field whose name matches after
	''' lowercasing and trimming both sides; " email " matches "Email". It returns Nothing when
	''' nothing matches or the comparison throws, such as for a field with no name.
	''' </summary>
	Public ReadOnly Default Property SurveyFieldForName(FieldName As String) As clsActionValidationSurveyField
		Get
			Try
				For Each f In listFields
					If f.FieldName.ToLower.Trim = FieldName.ToLower.Trim Then Return f
				Next

				Return Nothing
			Catch
				Return Nothing
			End Try
		End Get
	End Property
	Public ReadOnly Property SurveyFieldsHasFileUpload As Boolean
		Get
			Try
				' Validation forms never report file uploads, whatever their fields contain.
				If IsValidation Then Return False

				For Each f In listFields
					' Disabled file fields are skipped. The type comparison ignores case but is
					' not trimmed, so "File" counts and " file" does not.
					If f.Enabled = True AndAlso f.FieldType.ToLower = "file" Then Return True
				Next

				Return False
			Catch
				Return False
			End Try
		End Get
	End Property
End Class
