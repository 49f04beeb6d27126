' Captures a message's pending validation step as a serializable request. SetFromMessage copies
' the validation action's settings, survey fields, loop state and variables from a clsMessage,
' substituting message field values into the text settings. ToString serializes the request to
' JSON with FormHTML left empty. ToStringIncludingHTML raises a private flag for the length of one
' serialization, so FormHTML's getter renders the full Bootstrap form page into that output.
' HasExpired compares Expires against the current UTC time.
Imports System.Web
Imports System.Web.HttpUtility
Imports Newtonsoft.Json

Public Class clsQueuedMessageValidationRequest
#Region "Public Properties"
    ''' <summary>
    ''' This is a runtime-only flag; JsonIgnore keeps it out of both JSON forms.
    ''' </summary>
    <JsonIgnore()>
    Public FormOpen As Boolean
    Public Property MessageStoreId() As String
    Public Property IncomingUid() As String
    Public Property AutomationId() As String
    Public Property ActionId() As String
    Public Property Expires As Date
    Public Property OpeningMessageText() As String
    Public Property SendToUsers() As Boolean
    Public Property SendChat() As Boolean
    Public Property SendToUserNames() As String
    Public Property TimeOutContinue() As Boolean
    Public Property ConfirmationMessage() As String
    Public Property ShowYesNoButtons() As Boolean
    ''' <summary>
    ''' This list starts empty and SetFromMessage only appends to it, so calling SetFromMessage
    ''' twice on one instance adds every field again.
    ''' </summary>
    Public Property SurveyFields() As New List(Of clsActionValidationSurveyField)
    Public Property Title() As String
    Public Property [Header]() As String
    Public Property ConfirmationAccepted() As String
    Public Property ConfirmationNotAccepted() As String
    Public Property ButtonSubmitText() As String
    Public Property ButtonCancelText() As String
    Public Property Skin() As String
    Public Property StyleSheetLink() As String
    ''' <summary>
    ''' This defaults to True and is overwritten only when the message carries a clsActionValidation
    ''' action object.
    ''' </summary>
    Public Property UseContainer() As Boolean = True
    Public Property Background() As String
    Public Property Foreground() As String
    ''' <summary>
    ''' SetFromMessage appends to this in a fixed order: $-prefixed engine state first, then
    ''' automation variables, then extracted fields.
    ''' </summary>
    Public Property Variables() As New List(Of clsKeyValuePair)
    ''' <summary>
    ''' This stays Nothing unless the source message has at least one for-each holder.
    ''' </summary>
    Public Property ForEachList() As List(Of clsMessageForEachHolder)
    Public Property ExecutionTime() As Long
    Public Property Send() As Boolean = True
    <JsonIgnore()>
    Public SentToUsers As Boolean
#End Region

#Region "Public ReadOnly Property"
    ''' <summary>
    ''' An Expires equal to Nothing (Date's default) means no expiry, so the result is False.
    ''' Otherwise the result is True only once the current UTC time is past Expires: with Expires at
    ''' 10:00 UTC it reads False at 09:59 UTC and True at 10:01. Expires is compared as stored, so
    ''' it must hold a UTC time. Any exception also yields False.
    ''' </summary>
    <JsonIgnore()>
    Public ReadOnly Property HasExpired() As Boolean
        Get
            Try
                If Not Expires = Nothing Then
                    If Now.ToUniversalTime > Expires Then
                        Return True
                    End If
                End If
            Catch
            End Try
            Return False
        End Get
    End Property
#End Region


    ''' <summary>
    ''' Returns with nothing set if the message has no validation action. The identifiers are copied
    ''' whenever an action exists, but the display settings and survey fields only when the action
    ''' is a clsActionValidation. Text settings pass through ReplaceFieldNames, so field
    ''' placeholders carry the message's values. Any exception is logged through SystemError and
    ''' leaves the request partly filled.
    ''' </summary>
    Public Sub SetFromMessage(EMessage As clsMessage)
        Try
            Dim EAction As clsAction = EMessage.ValidateAction
            If EAction Is Nothing Then
                Exit Sub
            End If
            Dim objAction As clsActionValidation
            objAction = Nothing
            ' Both the ClassName check and the TryCast must succeed; otherwise objAction stays
            ' Nothing and the Else branch below applies.
            If EAction.ClassName = "Validation" Then
                objAction = TryCast(EAction.ActionObject, clsActionValidation)
            End If
            IncomingUid = EMessage._id
            AutomationId = EMessage.AutomationId
            ActionId = EMessage.ValidateActionId
            MessageStoreId = EMessage.MessageStoreId

            If Not objAction Is Nothing Then
                OpeningMessageText = EMessage.ReplaceFieldNames(objAction.OpeningMessageText, False)
                SendToUsers = objAction.SendToUsers
                SendChat = objAction.SendChat
                SendToUserNames = EMessage.ReplaceFieldNames(objAction.SendToUserNames, False)
                TimeOutContinue = objAction.TimeOutContinue
                ShowYesNoButtons = objAction.ShowYesNoButtons
                ConfirmationAccepted = EMessage.ReplaceFieldNames(objAction.ConfirmationAccepted, False)
                ConfirmationNotAccepted = EMessage.ReplaceFieldNames(objAction.ConfirmationNotAccepted, False)
                ButtonSubmitText = EMessage.ReplaceFieldNames(objAction.ButtonSubmitText, False)
                ButtonCancelText = EMessage.ReplaceFieldNames(objAction.ButtonCancelText, False)
                Skin = objAction.Skin
                Background = EMessage.ReplaceFieldNames(objAction.Background, False)
                Foreground = EMessage.ReplaceFieldNames(objAction.Foreground, False)
                UseContainer = objAction.UseContainer
                StyleSheetLink = objAction.StyleSheetLink
                ' In chat mode the title and confirmation text come from the message itself (its
                ' subject and sender) instead of the action's configured text.
                If Not objAction.SendChat Then
                    Title = EMessage.ReplaceFieldNames(objAction.Title, False)
                    ConfirmationMessage = EMessage.ReplaceFieldNames(objAction.ConfirmationMessage, False)
                Else
                    Title = EMessage.Subject
                    ConfirmationMessage = EMessage.From.FirstFull
                End If
                ' Each field is rebuilt as a new object, so substituting into DefaultValue, Mask,
                ' Prompt, HelpText and ValidateList leaves the action's own survey field
                ' definitions unchanged.
                For Each f As clsActionValidationSurveyField In objAction.SurveyFields
                    Dim newf As New clsActionValidationSurveyField
                    newf.FieldName = f.FieldName
                    newf.AssignTo = f.AssignTo
                    newf.ChangeCase = f.ChangeCase
                    newf.DefaultValue = EMessage.ReplaceFieldNames(f.DefaultValue, False)
                    newf.FieldType = f.FieldType
                    newf.Length = f.Length
                    newf.Lines = f.Lines
                    newf.Mask = EMessage.ReplaceFieldNames(f.Mask, False)
                    newf.Prompt = EMessage.ReplaceFieldNames(f.Prompt, False)
                    newf.HelpText = EMessage.ReplaceFieldNames(f.HelpText, False)
                    newf.Validate = f.Validate
                    newf.ValidateHigh = f.ValidateHigh
                    newf.ValidateList = EMessage.ReplaceFieldNames(f.ValidateList, False)
                    newf.ValidateListType = f.ValidateListType
                    newf.ValidateLow = f.ValidateLow
                    newf.ValidateType = f.ValidateType
                    newf.VisibilityConditional = f.VisibilityConditional
                    newf.VisibilityTable = f.VisibilityTable
                    newf.VisibilityHiddenOnLoad = f.VisibilityHiddenOnLoad
                    Me.SurveyFields.Add(newf)
                Next
            Else
                ' Without a validation action object, the request is marked to continue when it
                ' times out.
                TimeOutContinue = True
            End If

            ' Variables
            If EMessage.ForEachList IsNot Nothing AndAlso EMessage.ForEachList.Count > 0 Then
                ' Holders are copied field by field, and the List entries are appended one at a
                ' time into the new holder's List.
                Me.ForEachList = New List(Of clsMessageForEachHolder)
                For Each fe In EMessage.ForEachList
                    Dim newFE As New clsMessageForEachHolder
                    newFE.Count = fe.Count
                    newFE.Id = fe.Id
                    newFE.Iteration = fe.Iteration
                    newFE.Data = fe.Data
                    newFE.DataIsJson = fe.DataIsJson
                    newFE.DataJsonPath = fe.DataJsonPath
                    For Each l In fe.List
                        newFE.List.Add(l)
                    Next
                    Me.ForEachList.Add(newFE)
                Next
            End If
            ' Message engine state travels as $-prefixed variables, each added only when it
            ' differs from its empty, False or zero value. For example, Flag 3 adds
            ' ("$MessageFlag","3"), while Flag 0 adds nothing.
            If EMessage.IFBlockID.Length > 0 Then Variables.Add(New clsKeyValuePair("$IfBlockId", EMessage.IFBlockID))
            If EMessage.INIFBlock Then Variables.Add(New clsKeyValuePair("$InIfBlock", EMessage.INIFBlock.ToString))
            If EMessage.INElseBlock Then Variables.Add(New clsKeyValuePair("$InElseBlock", EMessage.INElseBlock.ToString))
            If EMessage.INSelectBlock Then Variables.Add(New clsKeyValuePair("$InSelectBlock", EMessage.INSelectBlock.ToString))
            If EMessage.SelectBlockID.Length > 0 Then Variables.Add(New clsKeyValuePair("$SelectBlockId", EMessage.SelectBlockID))
            If EMessage.Flag > 0 Then Variables.Add(New clsKeyValuePair("$MessageFlag", EMessage.Flag.ToString))
            If EMessage.MessageStoreFolderId.Length > 0 Then Variables.Add(New clsKeyValuePair("$MessageStoreFolderId", EMessage.MessageStoreFolderId))

            If EMessage.Lists IsNot Nothing Then Variables.Add(New clsKeyValuePair("$Lists", EMessage.Lists.ToString))

            Try
                ' $LogLevel is added only when the message's level differs from the configured
                ' default; a failure here just skips that entry.
                If Not EMessage.LogLevel = LocalSettings.Settings.DefaultLoggingLevel Then
                    Variables.Add(New clsKeyValuePair("$LogLevel", EMessage.LogLevel.ToString))
                End If
            Catch
            End Try

            Dim kv As clsKeyValuePair
            ' Automation variables are added with the message's current values, then the extracted
            ' fields follow, both after the $ entries above.
            For Each v In EMessage.Automation.VariablesList
                kv = New clsKeyValuePair(v.Name, EMessage.VariableValue(v.Name))
                Variables.Add(kv)
            Next
            For Each f In EMessage.ExtractedFields.Items.Values
                kv = New clsKeyValuePair(f.Name, f.Value)
                Variables.Add(kv)
            Next
        Catch ex As Exception
            SystemError("clsQueuedMessageValidation.SetFromMessage", "")
        End Try

    End Sub

    ''' <summary>
    ''' Returns an empty string unless ToStringIncludingHTML has set blnIncludeHTML. Because this
    ''' property has no JsonIgnore, serialization reads it, so plain ToString emits it empty.
    ''' Otherwise it maps the request's display settings onto clsBootStrapTemplateFields and renders
    ''' the page; errors are logged and an empty string is returned.
    ''' </summary>
    Public ReadOnly Property FormHTML As String
        Get
            Try
                If Not blnIncludeHTML Then Return ""
                Dim objFields As New clsBootStrapTemplateFields
                objFields.IsValidation = True
                objFields.Enabled = True
                objFields.ValidationShowYesNo = ShowYesNoButtons
                objFields.Background = Background
                objFields.ButtonSubmitText = ButtonSubmitText
                objFields.ButtonCancelText = ButtonCancelText
                objFields.Foreground = Foreground
                objFields.Header = OpeningMessageText
                objFields.Confirmation = ConfirmationAccepted
                objFields.ConfirmationNotAccepted = ConfirmationNotAccepted
                objFields.Skin = Skin
                objFields.StyleSheetLink = StyleSheetLink
                objFields.SurveyFields = SurveyFields
                objFields.Title = Title
                objFields.UseContainer = UseContainer
                ' The submit and cancel targets both come from WebApiURLValidate for this
                ' MessageStoreId and differ only in the Boolean passed.
                objFields.ActionSubmit = LocalSettings.WebApiURLValidate(MessageStoreId, True)
                objFields.ActionCancel = LocalSettings.WebApiURLValidate(MessageStoreId, False)
                objFields.WhosOnInclude = LocalSettings.Settings.WhosOnIntegration
                objFields.WhosOnShowButton = LocalSettings.Settings.WhosOnShowButton
                Return New clsBootStrapTemplate(objFields).CreatePage
            Catch ex As Exception
                SystemError("clsQueuedMessageValidation.FormHTML", "")
            End Try
            Return ""
        End Get
    End Property

#Region "Overrides"

#Region "ToString"
    Public Overrides Function ToString() As String
        ' FormHTML serializes as an empty string here, because blnIncludeHTML is False outside
        ' ToStringIncludingHTML.
        Return ([JsonConvert].SerializeObject(Me, JsonSettingsCompressed))
    End Function

    ''' <summary>
    ''' Only FormHTML reads this flag; as a private field it is not serialized itself.
    ''' </summary>
    Private blnIncludeHTML As Boolean

    <JsonIgnore()>
    Public ReadOnly Property ToStringIncludingHTML() As String
        Get
            ' The flag must be raised before serializing, because SerializeObject evaluates
            ' FormHTML; it is lowered afterwards so later ToString calls stay free of HTML.
            Me.blnIncludeHTML = True
            Dim strReturn As String = ([JsonConvert].SerializeObject(Me, JsonSettingsCompressed))
            Me.blnIncludeHTML = False
            Return strReturn
        End Get
    End Property

#End Region

#End Region
End Class
