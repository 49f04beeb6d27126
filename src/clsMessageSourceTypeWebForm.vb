' Holds the settings of a web form message source and turns them into a rendered HTML page and
' into extraction actions inside an automation. FormHTML copies the design options into a
' clsBootStrapTemplateFields layout, picks local or public post URLs according to ForPreview,
' replaces solution constants, and hands the layout to clsBootStrapTemplate to build the page.
' CreateExtractedFields finds or creates an anchor action, then AddExtractedField inserts or
' updates one JSON extract-field action per survey field, chained one after another. SampleJson
' gives the example JSON attached to the first of them. MessageSource must be set for FormHTML to
' return anything but an empty string; it and the post URLs are kept out of JSON and LiteDB
' storage.
Imports Newtonsoft.Json

Public Class clsMessageSourceTypeWebForm
    Public Property Enabled As Boolean
    ''' <summary>
    ''' The form's inputs, in display order; the same list drives the rendered page, the sample JSON
    ''' and the extract-field actions.
    ''' </summary>
    Public Property SurveyFields As List(Of clsActionValidationSurveyField)

    'design options
    Public Property Title As String = ""
    Public Property Header As String = ""
    Public Property Footer As String = "Processed By ThinkAutomation"
    Public Property HeaderImage As String = ""
    Public Property HeaderImageStyle As String = "padding:15px;"
    Public Property ConfirmationMessage As String = "Form submitted successfully."
    Public Property ConfirmationModal As Boolean
    Public Property ConfirmationKeepForm As Boolean
    Public Property ButtonSubmitText As String = "Submit"
    Public Property ButtonCancelText As String = "Reset"
    Public Property ButtonAlignment As Integer
    Public Property Skin As String = ""
    Public Property Background As String = ""
    Public Property Foreground As String = ""
    Public Property StyleSheetLink As String = ""
    Public Property FormSize As Integer
    Public Property Redirect As String = ""
    Public Property UseContainer As Boolean = True
    Public Property AllowAttachments As Boolean = False
    Public Property WaitForResults As Boolean = True
    Public Property AllowedOrigins As String = ""
    Public Property CaptchaInclude As Boolean
    Public Property CaptchaSiteKey As String = ""
    ''' <summary>
    ''' Only CaptchaSiteKey is passed to the layout in FormHTML, so the secret key never appears in
    ''' the rendered page.
    ''' </summary>
    Public Property CaptchaSecretKey As String = ""
    Public Property CaptchaNotCompletedMessage As String = "Please complete the Captcha"
    Public Property WhosOnInclude As Boolean
    Public Property WhosOnShowButton As Boolean
    Public Property SidePane As Boolean
    Public Property SidePaneRight As Boolean = True
    Public Property SidePaneCols As Integer = 4
    Public Property SidePaneContent As String = ""
    Public Property CustomHTML As String = ""
    Public Property RequireLogin As Boolean

    Private objMessageSource As clsMessageSource
    Private strLocalURL As String = ""
    Private strPublicURL As String = ""
    ''' <summary>
    ''' Backs ForPreview and is read directly by FormHTML to choose between the local and public
    ''' URLs.
    ''' </summary>
    Private blnLocal As Boolean

    ''' <summary>
    ''' Starting with an empty list lets FormHTML, SampleJson and CreateExtractedFields loop over a
    ''' new instance without meeting Nothing.
    ''' </summary>
    Public Sub New()
        SurveyFields = New List(Of clsActionValidationSurveyField)
    End Sub

    ''' <summary>
    ''' MemberwiseClone is shallow, so the clone and the original share the same SurveyFields list
    ''' and field objects.
    ''' </summary>
    Public Function Clone() As clsMessageSourceTypeWebForm
        Return DirectCast(Me.MemberwiseClone(), clsMessageSourceTypeWebForm)
    End Function

    ''' <summary>
    ''' Runtime link to the owning source; FormHTML returns "" until it is set and reads IsActive,
    ''' SolutionId, _id and Solution from it.
    ''' </summary>
    <JsonIgnore, LiteDB.BsonIgnore>
    Public Property MessageSource As clsMessageSource
        Get
            Return objMessageSource
        End Get
        Set(value As clsMessageSource)
            objMessageSource = value
        End Set
    End Property

    ''' <summary>
    ''' True renders for preview: the form posts to LocalPostURL and logs in through a relative
    ''' /auth path instead of the public pass-through URL.
    ''' </summary>
    <JsonIgnore, LiteDB.BsonIgnore>
    Public Property ForPreview As Boolean
        Get
            Return blnLocal
        End Get
        Set(value As Boolean)
            blnLocal = value
        End Set
    End Property

    <JsonIgnore, LiteDB.BsonIgnore>
    Public Property LocalPostURL As String
        Get
            Return strLocalURL
        End Get
        Set(value As String)
            strLocalURL = value
        End Set
    End Property

    <JsonIgnore, LiteDB.BsonIgnore>
    Public Property PublicPostURL As String
        Get
            Return strPublicURL
        End Get
        Set(value As String)
            strPublicURL = value
        End Set
    End Property

    ''' <summary>
    ''' Marked only BsonIgnore, so it is left out of LiteDB documents but, unless
    ''' TGlobals.JsonSettings says otherwise, Json.NET includes it when serializing, and serializing
    ''' then renders the page.
    ''' </summary>
    <LiteDB.BsonIgnore>
    Public ReadOnly Property FormHTML As String
        Get
            Try
                If MessageSource Is Nothing Then Return ""
                Dim objLayout As New clsBootStrapTemplateFields

                objLayout.Skin = Skin
                objLayout.StyleSheetLink = StyleSheetLink
                objLayout.SurveyFields = SurveyFields
                objLayout.Title = Me.Title
                objLayout.UseContainer = UseContainer
                objLayout.Header = Me.Header
                objLayout.Footer = Me.Footer
                objLayout.HeaderImage = Me.HeaderImage
                objLayout.HeaderImageStyle = Me.HeaderImageStyle
                objLayout.Confirmation = Me.ConfirmationMessage
                objLayout.ConfirmationModal = Me.ConfirmationModal
                objLayout.ConfirmationKeepForm = Me.ConfirmationKeepForm
                objLayout.Foreground = Me.Foreground
                objLayout.Background = Me.Background
                objLayout.ButtonSubmitText = Me.ButtonSubmitText
                objLayout.ButtonAlignment = Me.ButtonAlignment
                objLayout.AllowAttachments = Me.AllowAttachments
                objLayout.WhosOnInclude = Me.WhosOnInclude
                objLayout.WhosOnShowButton = Me.WhosOnShowButton
                objLayout.WaitForResults = Me.WaitForResults
                objLayout.IsPreview = blnLocal
                ' The rendered form's enabled state follows the message source's IsActive, not
                ' this class's own Enabled property.
                objLayout.Enabled = Me.MessageSource.IsActive
                objLayout.CaptchaInclude = Me.CaptchaInclude
                objLayout.CaptchaSiteKey = Me.CaptchaSiteKey
                objLayout.CaptchaNotCompletedMessage = Me.CaptchaNotCompletedMessage
                objLayout.Redirect = Me.Redirect
                objLayout.FormSize = Me.FormSize
                objLayout.SidePane = Me.SidePane
                objLayout.SidePaneRight = Me.SidePaneRight
                objLayout.SidePaneCols = Me.SidePaneCols
                objLayout.SidePaneContent = Me.SidePaneContent
                objLayout.CustomHTML = Me.CustomHTML

                objLayout.RequireLogin = RequireLogin
                objLayout.LoginSolutionId = MessageSource.SolutionId

                If Not blnLocal Then
                    ' The "&results=true" flag is added only when the form waits for results and
                    ' has no redirect: WaitForResults True with Redirect "" gives PublicPostURL
                    ' followed by "&results=true", while any Redirect text leaves the URL
                    ' unchanged.
                    objLayout.ActionSubmit = String.Format("{0}{1}", Me.PublicPostURL, IIf(objLayout.WaitForResults And objLayout.Redirect.Length = 0, "&results=true", ""))
                    ' The public login URL is the pass-through base URL with "auth?id=" and the
                    ' message source id appended, so the base is expected to end with its own
                    ' separator.
                    objLayout.LoginPostURL = String.Format("{0}auth?id={1}", TGlobals.LocalSettings.WebApiPassThroughURL, Me.MessageSource._id)
                Else
                    objLayout.ActionSubmit = String.Format("{0}{1}", Me.LocalPostURL, IIf(objLayout.WaitForResults And objLayout.Redirect.Length = 0, "&results=true", ""))
                    ' In preview the login URL is relative to the local server instead of using
                    ' the pass-through base.
                    objLayout.LoginPostURL = String.Format("/auth?id={0}", Me.MessageSource._id)
                End If

                ' Solution constants are only replaced when a solution is attached; otherwise all
                ' texts are rendered as stored.
                If Not MessageSource Is Nothing AndAlso Not MessageSource.Solution Is Nothing Then
                    Dim objSol As clsSolution = MessageSource.Solution
                    objLayout.Title = objSol.ReplaceSolutionConstants(objLayout.Title)
                    objLayout.Header = objSol.ReplaceSolutionConstants(objLayout.Header)
                    objLayout.Footer = objSol.ReplaceSolutionConstants(objLayout.Footer)
                    objLayout.Confirmation = objSol.ReplaceSolutionConstants(objLayout.Confirmation)
                    objLayout.ConfirmationNotAccepted = objSol.ReplaceSolutionConstants(objLayout.ConfirmationNotAccepted)
                    objLayout.ButtonSubmitText = objSol.ReplaceSolutionConstants(objLayout.ButtonSubmitText)
                    objLayout.CustomHTML = objSol.ReplaceSolutionConstants(objLayout.CustomHTML)
                    For Each loopSF In objLayout.SurveyFields
                        loopSF.Prompt = objSol.ReplaceSolutionConstants(loopSF.Prompt)
                        loopSF.HelpText = objSol.ReplaceSolutionConstants(loopSF.HelpText)
                        ' ValidateList is decoded with URLDataDecode before constants are
                        ' replaced, so the layout receives the decoded list.
                        loopSF.ValidateList = objSol.ReplaceSolutionConstants(loopSF.ValidateList.URLDataDecode)
                        loopSF.DefaultValue = objSol.ReplaceSolutionConstants(loopSF.DefaultValue)
                    Next
                    objSol = Nothing
                End If

                Dim objTemplate As New clsBootStrapTemplate(objLayout)
                Return objTemplate.CreatePage
            Catch ex As Exception
                ' Any failure is logged and yields "", the same result as a missing MessageSource,
                ' so callers cannot tell the two apart.
                TGlobals.SystemError("clsMessageSourceTypeWebForm.FormHTML", "")
                Return ""
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Builds an indented JSON object with one string member per survey field, in list order,
    ''' including Label and File fields. Each value is the field's DefaultValue when it is
    ''' non-empty, otherwise a sample chosen by type. For example, a field "Age" of type "Number"
    ''' with no default gives "Age": "100", and a "Boolean" field gives "on".
    ''' </summary>
    Private ReadOnly Property SampleJson As String
        Get
            Dim objJson As New Chilkat.JsonObject()
            objJson.EmitCompact = False

            For Each loopSF In SurveyFields
                Dim strValue As String
                ' The type is lower-cased, so "Date" and "date" match the same case; unknown types
                ' fall to "sample text".
                Select Case loopSF.FieldType.ToLower
                    Case "date"
                        strValue = Date.Now.Date.DateStringSQLFormat
                    Case "time"
                        strValue = Date.Now.TimeStringSQLFormat
                    Case "boolean"
                        strValue = "on"
                    Case "number"
                        strValue = "100"
                    Case Else
                        strValue = "sample text"
                End Select

                ' Index -1 appends the member at the end, keeping survey field order; every value
                ' is stored as a JSON string, numbers included.
                objJson.AddStringAt(-1, loopSF.FieldName, IIf(loopSF.DefaultValue.Length > 0, loopSF.DefaultValue, strValue).ToString)
            Next

            Return objJson.Emit
        End Get
    End Property

    ''' <summary>
    ''' Places the extraction actions after an anchor action: a comment titled "Extract Web Form
    ''' Data", or the last extract field that reads JSON from %msg_body%, whichever comes later in
    ''' the list. A new anchor comment is created only when neither that comment nor any extract
    ''' field exists. Each new action's id becomes the next anchor, so the fields stay in
    ''' SurveyFields order.
    ''' </summary>
    Public Sub CreateExtractedFields(ThisAutomation As clsAutomation, Optional IsNew As Boolean = False)
        Try
            'starting from top
            Dim blnFoundTitle As Boolean
            Dim blnFoundJsonFieldExtraction As Boolean
            Dim strAfterId As String = ""

            For Each loopA In ThisAutomation.ActionList.List
                ' Only the first matching title comment is taken, because blnFoundTitle blocks
                ' later matches.
                If Not blnFoundTitle AndAlso loopA.ClassName = "Comment" AndAlso (TryCast(loopA.ActionObject, clsActionComment)).Comment = "Extract Web Form Data" Then
                    'found
                    strAfterId = loopA._id
                    blnFoundTitle = True
                End If

                If loopA.ClassName = "ExtractField" Then
                    Dim thisEF As clsActionExtractField = loopA.ActionObject
                    If Not thisEF Is Nothing Then
                        ' The %msg_body% match ignores case, and a later matching extract field
                        ' replaces the title comment as the anchor.
                        If thisEF.ExtractFrom.ToLower = "%msg_body%" And thisEF.ExtractJson Then
                            strAfterId = loopA._id
                        End If
                    End If
                    ' Set for any extract field, whatever it reads from, so an unrelated extract
                    ' field also stops the title comment from being created. In that case, with no
                    ' title and no %msg_body% JSON field, strAfterId stays empty.
                    blnFoundJsonFieldExtraction = True
                End If
            Next

            If Not blnFoundTitle And Not blnFoundJsonFieldExtraction Then
                Dim objA As clsAction = ThisAutomation.ActionList.Create("Comment", "")
                TryCast(objA.ActionObject, clsActionComment).Comment = "Extract Web Form Data"
                strAfterId = objA._id
            End If

            ' First is cleared after the first extracted survey field, so only that field can
            ' carry the sample JSON.
            Dim First As Boolean = True
            For Each loopF In SurveyFields
                ' This type test is exact and case-sensitive, unlike the lower-cased matches in
                ' SampleJson and AddExtractedField.
                If loopF.FieldType <> "Label" And loopF.FieldType <> "File" Then
                    Dim objF As clsActionExtractField = AddExtractedField(ThisAutomation, loopF, First, strAfterId)
                    ' When AddExtractedField fails and returns Nothing, the anchor is unchanged,
                    ' so the next field goes after the last one that succeeded.
                    If Not objF Is Nothing Then
                        strAfterId = objF._id
                    End If
                    First = False
                End If
            Next

            ' Only a new automation gets the trailing comments and the Return action, added after
            ' the extraction actions have been placed.
            If IsNew Then
                ThisAutomation.ActionList.AddComment("", "")
                ThisAutomation.ActionList.AddComment("Return confirmation data to the web form", "")
                ThisAutomation.ActionList.AddComment("This can be text, Markdown, HTML or a file path", "")
                ThisAutomation.ActionList.AddReturn("Form data processed at **%Time%**", "")
            End If

        Catch ex As Exception
            ' Actions added before the error remain in the automation; the error is only logged.
            TGlobals.SystemError("clsMessageSourceTypeWebForm.CreateExtractedFields", "")
        End Try
    End Sub

    ''' <summary>
    ''' Finds an existing extract field with the survey field's name or creates one after AfterId,
    ''' then overwrites its JSON path, insert name, type and helper message. Running it again
    ''' therefore updates existing actions to match the form instead of adding duplicates.
    ''' </summary>
    Private Function AddExtractedField(ThisAutomation As clsAutomation, ThisField As clsActionValidationSurveyField, First As Boolean, AfterId As String) As clsActionExtractField
        Try
            Dim thisEF As clsActionExtractField = ThisAutomation.ActionList.ExtractFieldForName(ThisField.FieldName)

            If thisEF Is Nothing Then
                thisEF = TryCast(ThisAutomation.ActionList.Create("ExtractField", AfterId).ActionObject, clsActionExtractField)
                thisEF.Name = ThisField.FieldName
            End If

            thisEF.ExtractJson = True
            thisEF.ExtractJsonPath = ThisField.FieldName
            thisEF.InsertFieldName = ThisField.FieldName

            ' Maps the type case-insensitively: "Date" becomes TypeDate, "Number" becomes
            ' TypeNumeric, and any unlisted type such as "Dropdown" becomes TypeText.
            Select Case ThisField.FieldType.ToLower
                Case "date"
                    thisEF.FieldType = ExtractFieldType.TypeDate
                Case "time"
                    thisEF.FieldType = ExtractFieldType.TypeTime
                Case "boolean"
                    thisEF.FieldType = ExtractFieldType.TypeBoolean
                Case "number"
                    thisEF.FieldType = ExtractFieldType.TypeNumeric
                Case Else
                    thisEF.FieldType = ExtractFieldType.TypeText
            End Select

            If First Then
                thisEF.HelperMessage = SampleJson
            Else
                ' Clearing the message on the other fields removes any sample JSON left from an
                ' earlier run in which a different field came first.
                thisEF.HelperMessage = ""
            End If
            Return thisEF

        Catch ex As Exception
            ' Any failure, including a created action that is not a clsActionExtractField, returns
            ' Nothing; the caller then keeps its previous anchor.
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Properties marked JsonIgnore (MessageSource, ForPreview and both post URLs) are left out of
    ''' this text.
    ''' </summary>
    Public Overrides Function ToString() As String
        Return JsonConvert.SerializeObject(Me, TGlobals.JsonSettings)
    End Function
End Class
