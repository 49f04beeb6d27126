''' <summary>
''' Holds the settings for a step that asks users for a response, by email, as a request to
''' connected users or through chat. Its defaults embed placeholder names wrapped in
''' TGlobals.ReplaceEncloseStart/ReplaceEncloseEnd. ActionDescription builds a marked-up one-line
''' summary from the send flags, the timeout flag and SurveyFieldsAssignDescription. The default
''' indexer looks up a survey field by its normalised name. ToString serialises the object with the
''' shared JSON settings, which leaves out the JsonIgnore properties.
''' </summary>
Public Class clsActionValidation
    Public Property _id As String
    Public Property ClassName As String
    Public Property ClassDesc As String

    ''' <summary>
    ''' Neither LiteDB nor JSON stores this property, so its value comes from the constructor, which
    ''' sets "Outgoing" each time an instance is created.
    ''' </summary>
    <LiteDB.BsonIgnore>
    <Newtonsoft.Json.JsonIgnore>
    Public Property ClassGroup As String
    Public Property SendToUsers As Boolean
    Public Property SendEmail As Boolean
    Public Property SendChat As Boolean
    Public Property OpeningMessageText As String
    Public Property SendTo As String
    Public Property SendToUserNames As String
    Public Property FromAddress As String
    Public Property Subject As String
    Public Property Body As String
    Public Property MaxWaitFor As Integer
    Public Property TimeOutContinue As Boolean
    Public Property ConfirmationMessage As String
    Public Property ShowYesNoButtons As Boolean
    ''' <summary>
    ''' Each field's FieldName is matched by SurveyFieldForName, and each field's AssignTo feeds
    ''' SurveyFieldsAssignDescription.
    ''' </summary>
    Public Property SurveyFields As List(Of clsActionValidationSurveyField)
    Public Property Title As String
    Public Property ConfirmationAccepted As String
    Public Property ConfirmationNotAccepted As String
    Public Property ButtonSubmitText As String
    Public Property ButtonCancelText As String
    Public Property Skin As String
    Public Property UseContainer As Boolean
    Public Property Background As String
    Public Property Foreground As String
    Public Property StyleSheetLink As String

    Public Property AssignResultTo As String
    Public Sub New()
        ClassName = "Validation"
        ClassDesc = "Wait For User Response"
        ClassGroup = "Outgoing"
        _id = TGlobals.UniqueKey
        ' A new instance starts with an empty list, so both the indexer and
        ' SurveyFieldsAssignDescription can iterate it without a null check.
        SurveyFields = New List(Of clsActionValidationSurveyField)
        SendToUsers = True
        ' The placeholders are built from the enclosure constants, so changing those constants
        ' changes the text these defaults produce.
        OpeningMessageText = $"ThinkAutomation user response request: {TGlobals.ReplaceEncloseStart}Msg_Subject{TGlobals.ReplaceEncloseEnd}"
        SendTo = ""
        SendToUserNames = ""
        FromAddress = $"{TGlobals.ReplaceEncloseStart}SolutionEmail{TGlobals.ReplaceEncloseEnd}"
        Subject = $"ThinkAutomation user response request: {TGlobals.ReplaceEncloseStart}Msg_Subject{TGlobals.ReplaceEncloseEnd}"
        ' The body uses Markdown: bold solution and automation names, a quoted subject line and a
        ' link whose target is the Msg_ValidationUrl placeholder.
        Body = $"**{TGlobals.ReplaceEncloseStart}SolutionName{TGlobals.ReplaceEncloseEnd}** - **{TGlobals.ReplaceEncloseStart}AutomationName{TGlobals.ReplaceEncloseEnd}**{vbCrLf}{vbCrLf}> {TGlobals.ReplaceEncloseStart}Msg_Subject{TGlobals.ReplaceEncloseEnd}{vbCrLf}{vbCrLf}User response requested. Please click the link below to continue processing:{vbCrLf}{vbCrLf}[Click To Respond]({TGlobals.ReplaceEncloseStart}Msg_ValidationUrl{TGlobals.ReplaceEncloseEnd}){vbCrLf}"
        MaxWaitFor = 2880
        ConfirmationMessage = ""
        ShowYesNoButtons = True
        Title = "ThinkAutomation User Request"
        ConfirmationAccepted = "Accepted"
        ConfirmationNotAccepted = "Not Accepted"
        ButtonSubmitText = "Accept"
        ButtonCancelText = "Do Not Accept"
        Skin = ""
        UseContainer = True
        Background = ""
        Foreground = ""
        StyleSheetLink = ""

        AssignResultTo = ""
    End Sub

    <LiteDB.BsonIgnore>
    <Newtonsoft.Json.JsonIgnore>
    Public ReadOnly Property ActionDescription As String
        Get
            Try
                Dim sReturn As String = ""
                ' Segments are added in a fixed order: email, user or chat request, timeout flag,
                ' survey assignments, then the result assignment.
                If SendEmail Then
                    sReturn &= TGlobals.MarkUp("Email To") & TGlobals.MarkUp(SendTo, TGlobals.Theme.SyntaxColor.Param1)
                End If
                If SendToUsers Then
                    If SendChat Then
                        sReturn &= TGlobals.MarkUp("From Chat To")
                    Else
                        sReturn &= TGlobals.MarkUp("User Request To")
                    End If
                    ' IIf returns Object, hence ToString. An empty SendToUserNames is shown as
                    ' "All Connected Users". A Nothing value throws on Length, and the Catch below
                    ' handles it.
                    sReturn &= TGlobals.MarkUp(IIf(SendToUserNames.Length > 0, SendToUserNames, "All Connected Users").ToString, TGlobals.Theme.SyntaxColor.Param1)
                End If
                If TimeOutContinue Then
                    sReturn &= TGlobals.MarkUp("(On Timeout Continue)", TGlobals.Theme.SyntaxColor.Param3)
                End If
                Dim sSurveyFields As String = SurveyFieldsAssignDescription
                If sSurveyFields.Length > 0 Then
                    sReturn &= TGlobals.MarkUp("Set")
                    sReturn &= TGlobals.MarkUp(sSurveyFields, TGlobals.Theme.SyntaxColor.AssignToColor)
                End If
                sReturn &= TGlobals.MarkUpAssignTo(AssignResultTo)
                Return sReturn
            Catch ex As Exception
                TGlobals.SystemError("clsActionValidation.ActionDescription")
                Return ""
            End Try
        End Get
    End Property
    ''' <summary>
    ''' The field name is trimmed, lowercased and stripped of enclosures, then compared exactly with
    ''' Name, so Name must already be lowercase and unenclosed. For example, a FieldName of "  Email
    ''' " matches "email" but not "Email". The first match wins when names repeat. The result is
    ''' Nothing when nothing matches or when a field's name is Nothing.
    ''' </summary>
    <Newtonsoft.Json.JsonIgnore> Default Public ReadOnly Property SurveyFieldForName(Name As String) As clsActionValidationSurveyField
        Get
            Try
                For Each x As clsActionValidationSurveyField In SurveyFields
                    If x.FieldName.Trim.ToLower.RemoveEnclosings(TGlobals.ReplaceEncloseStart, TGlobals.ReplaceEncloseEnd) = Name Then
                        Return x
                    End If
                Next
                Return Nothing
            Catch ex As Exception
                Return Nothing
            End Try
        End Get
    End Property
    ''' <summary>
    ''' Lists assignTo=FieldName pairs, separated by commas, for fields with a non-empty AssignTo.
    ''' For example, A→x, B with no assignment and C→y give "x=A,y=C". The result is empty when no
    ''' field qualifies or an error occurs.
    ''' </summary>
    <Newtonsoft.Json.JsonIgnore>
    Public ReadOnly Property SurveyFieldsAssignDescription As String
        Get
            Try
                Dim sbFields As New System.Text.StringBuilder
                For Each oField As clsActionValidationSurveyField In SurveyFields
                    If oField.AssignTo.Length > 0 Then
                        If sbFields.Length > 0 Then
                            sbFields.Append(",")
                        End If
                        sbFields.Append($"{oField.AssignTo}={oField.FieldName}")
                    End If
                Next
                Return sbFields.ToString
            Catch ex As Exception
                Return ""
            End Try
        End Get
    End Property
    Public Overrides Function ToString() As String
        Return Newtonsoft.Json.JsonConvert.SerializeObject(Me, TGlobals.JsonSettings)
    End Function
End Class
