''' <summary>
''' Holds the settings for a web chat message source and turns them into two outputs. FormHTML
''' copies the settings into a Bootstrap template field set and renders the chat page.
''' CreateDefaultAutomation appends a starter action list to a given automation, either a keyword
''' demo or one that forwards each chat message to the default AI provider. MessageSource,
''' ForPreview and the two post URLs are runtime-only values that are kept out of JSON and LiteDB
''' storage. FormHTML returns an empty page until MessageSource has been assigned, so the owning
''' source must be set before rendering.
''' </summary>
Public Class clsMessageSourceTypeWebChat
    ''' <summary>
    ''' Owning message source. FormHTML reads its IsActive flag and its Solution for constant
    ''' replacement, and renders nothing while this is Nothing.
    ''' </summary>
    Private objMessageSource As clsMessageSource
    Private strLocalURL As String
    Private strPublicURL As String
    ''' <summary>
    ''' Backs ForPreview. When True, FormHTML posts to LocalPostURL instead of PublicPostURL. It
    ''' starts False, so the public URL is used by default.
    ''' </summary>
    Private blnLocal As Boolean

    ''' <summary>
    ''' true if enabled, else false
    ''' </summary>
    Public Property Enabled As Boolean
    Public Property Header As String
    Public Property StartChatHeader As String
    ''' <summary>
    ''' The Name, Email and Subject prompts are handed to the chat page as they are. The constructor
    ''' leaves them Nothing, and the AskFor...New properties build filled-in defaults.
    ''' </summary>
    Public Property AskForName As clsActionValidationSurveyField
    Public Property AskForEmail As clsActionValidationSurveyField
    Public Property AskForSubject As clsActionValidationSurveyField
    Public Property Footer As String
    Public Property HeaderImage As String
    Public Property ButtonStartChatText As String
    Public Property ButtonSendMessageText As String
    Public Property BotName As String
    Public Property InitialMessage As String
    Public Property MessagePlaceholder As String
    Public Property SendStartChatMessage As Boolean
    Public Property SendEndChatMessage As Boolean
    Public Property Attachments As Boolean
    Public Property AttachmentAccept As String
    Public Property AttachmentMaxSize As Integer
    Public Property Theme As String
    Public Property ThemeSyntaxHighlight As Boolean
    Public Property ThemeShowBorders As Boolean
    Public Property FormSize As Integer
    Public Property Redirect As String
    Public Property AllowedOrigins As String
    ''' <summary>
    ''' MemberwiseClone makes a shallow copy. The clone shares the same AskForName, AskForEmail,
    ''' AskForSubject and MessageSource objects, so editing one of those fields through the copy
    ''' also changes the original.
    ''' </summary>
    Public Function Clone() As clsMessageSourceTypeWebChat
        Return DirectCast(MemberwiseClone(), clsMessageSourceTypeWebChat)
    End Function
    ''' <summary>
    ''' Writes straight to the auto-property backing fields to set the defaults. Enabled,
    ''' Attachments, SendEndChatMessage and the AskFor fields keep their type defaults (False or
    ''' Nothing). AttachmentMaxSize starts at 2000000 and FormSize at 1.
    ''' </summary>
    Public Sub New()
        _Header = "ThinkAutomation Chat"
        _StartChatHeader = "Please enter your name and email address and click the Start Chat button to begin."
        _Footer = "Processed By ThinkAutomation"
        _HeaderImage = "https://cdn.example/help/app-icon-48x48.png"
        _ButtonStartChatText = "Start Chat"
        _ButtonSendMessageText = "Send Message"
        _BotName = "ThinkAutomation"
        _InitialMessage = "How can I help you?"
        _MessagePlaceholder = "Enter message"
        _SendStartChatMessage = True
        _AttachmentAccept = ""
        _AttachmentMaxSize = 2000000
        _Theme = "Light"
        _ThemeSyntaxHighlight = False
        _ThemeShowBorders = True
        ' FormSize is passed through unchanged to the template's FormSize.
        _FormSize = 1
        _Redirect = ""
        _AllowedOrigins = ""
        strLocalURL = ""
        strPublicURL = ""
    End Sub
    ''' <summary>
    ''' These four properties are excluded from both JSON and LiteDB, so they must be set again
    ''' after an instance is loaded or cloned from storage.
    ''' </summary>
    <Newtonsoft.Json.JsonIgnore, LiteDB.BsonIgnore>
    Public Property MessageSource As clsMessageSource
        Get
            Return objMessageSource
        End Get
        Set(value As clsMessageSource)
            objMessageSource = value
        End Set
    End Property
    <Newtonsoft.Json.JsonIgnore, LiteDB.BsonIgnore>
    Public Property ForPreview As Boolean
        Get
            Return blnLocal
        End Get
        Set(value As Boolean)
            blnLocal = value
        End Set
    End Property
    <Newtonsoft.Json.JsonIgnore, LiteDB.BsonIgnore>
    Public Property LocalPostURL As String
        Get
            Return strLocalURL
        End Get
        Set(value As String)
            strLocalURL = value
        End Set
    End Property
    <Newtonsoft.Json.JsonIgnore, LiteDB.BsonIgnore>
    Public Property PublicPostURL As String
        Get
            Return strPublicURL
        End Get
        Set(value As String)
            strPublicURL = value
        End Set
    End Property
    ''' <summary>
    ''' Only LiteDB ignores this property. JSON serialization, including ToString, has no attribute
    ''' excluding it.
    ''' </summary>
    <LiteDB.BsonIgnore>
    Public ReadOnly Property FormHTML As String
        Get
            ' Any exception is logged under this property's name, and an empty string comes back
            ' instead of a partial page.
            Try
                ' Without an owning source there is no IsActive value to pass on, so nothing is
                ' rendered.
                If MessageSource Is Nothing Then Return ""

                Dim objSettings As New clsBootStrapTemplateFields

                With objSettings
                    ' Maps the chat settings onto the template fields one to one. The bot name,
                    ' placeholder and button texts pass through unchanged. Only Title, Header and
                    ' Footer go through solution constant replacement below.
                    .IsChat = True
                    .ChatBotName = BotName
                    .ChatInitialMessage = InitialMessage
                    .ChatMessagePlaceholder = MessagePlaceholder
                    .ChatSendMessageTooltip = ButtonSendMessageText
                    .ChatNameField = AskForName
                    .ChatEmailField = AskForEmail
                    .ChatSubjectField = AskForSubject
                    ' The start-message setting reaches the page as its send-start-token flag.
                    .ChatSendStartToken = SendStartChatMessage
                    .ChatSyntaxHighlight = ThemeSyntaxHighlight
                    .ChatAttachments = Attachments
                    .ChatAttachmentAccept = AttachmentAccept
                    .ChatAttachmentMaxSize = AttachmentMaxSize
                    .ChatShowBorders = ThemeShowBorders
                    .FormSize = FormSize
                    .Skin = Theme
                    .Title = Header
                    .Header = StartChatHeader
                    .Footer = Footer
                    .HeaderImage = HeaderImage
                    .ButtonSubmitText = ButtonStartChatText
                    ' IsPreview and the choice of submit URL below both follow blnLocal, so a
                    ' preview render posts to LocalPostURL.
                    .IsPreview = blnLocal
                    ' An inactive source still renders a page, but with the template's Enabled set
                    ' to False.
                    .Enabled = MessageSource.IsActive
                    ' The template is always asked for Bootstrap 5 markup.
                    .BootStrapVersion = 5
                End With

                ' Example: with ForPreview False and PublicPostURL "X", ActionSubmit becomes "X".
                ' An empty URL is passed on as empty.
                If blnLocal = False Then
                    objSettings.ActionSubmit = PublicPostURL
                Else
                    objSettings.ActionSubmit = LocalPostURL
                End If

                ' A source without a Solution skips constant replacement, and the three texts are
                ' used literally.
                If MessageSource IsNot Nothing AndAlso MessageSource.Solution IsNot Nothing Then
                    With MessageSource.Solution
                        ' Replacement runs after the copy, so the mapped Title (Header), Header
                        ' (StartChatHeader) and Footer are the ones that get expanded.
                        objSettings.Title = .ReplaceSolutionConstants(objSettings.Title)
                        objSettings.Header = .ReplaceSolutionConstants(objSettings.Header)
                        objSettings.Footer = .ReplaceSolutionConstants(objSettings.Footer)
                    End With
                End If

                Return New clsBootStrapTemplate(objSettings).CreatChatPage
            Catch ex As Exception
                SystemError("clsMessageSourceTypeWebChat.FormHTML")
                Return ""
            End Try
        End Get
    End Property
    ''' <summary>
    ''' Each read returns a new field object. It is never stored in AskForName, so callers must
    ''' assign it themselves.
    ''' </summary>
    <Newtonsoft.Json.JsonIgnore, LiteDB.BsonIgnore>
    Public ReadOnly Property AskForNameNew As clsActionValidationSurveyField
        Get
            Return New clsActionValidationSurveyField With {.FieldName = "Name",
                                        .Prompt = "Please enter your name:",
                                        .Validate = True,
                                        .Length = 100}
        End Get
    End Property
    <Newtonsoft.Json.JsonIgnore, LiteDB.BsonIgnore>
    Public ReadOnly Property AskForEmailNew As clsActionValidationSurveyField
        Get
            ' Email is validated with ValidateType 2 and allows up to 250 characters, against 100
            ' for Name.
            Return New clsActionValidationSurveyField With {.FieldName = "Email",
                                        .Prompt = "Please enter your email address:",
                                        .Validate = True,
                                        .ValidateType = 2,
                                        .Length = 250}
        End Get
    End Property
    <Newtonsoft.Json.JsonIgnore, LiteDB.BsonIgnore>
    Public ReadOnly Property AskForSubjectNew As clsActionValidationSurveyField
        Get
            ' Validate is not set here, so the Subject prompt keeps the field type's default.
            Return New clsActionValidationSurveyField With {.FieldName = "Subject",
                                       .Prompt = "Please enter the subject:",
                                       .Length = 1000}
        End Get
    End Property
    ''' <summary>
    ''' Appends actions to the end of ThisAutomation.ActionList in the order they are created, so
    ''' the creation order below is the order the automation runs. UseAI chooses between the keyword
    ''' demo and the AI flow. A non-empty UseKnowledgeStoreCollection adds knowledge store or vector
    ''' context, and UseVectorDB picks which one. On an exception the error is logged, and any
    ''' actions already added stay in the list.
    ''' </summary>
    Public Sub CreateDefaultAutomation(ThisAutomation As clsAutomation, UseAI As Boolean, UseKnowledgeStoreCollection As String, Optional UseVectorDB As Boolean = False, Optional ChatAbout As String = "")
        Try
            If ChatAbout.Length = 0 Then ChatAbout = UseKnowledgeStoreCollection

            ThisAutomation.ActionList.AddComment("Get the chat message text")

            ' Three Set actions on the same variable copy the body, lowercase it, then trim it.
            ' They must run in this order so that the later equality checks compare a normalised
            ' value.
            With DirectCast(ThisAutomation.ActionList.Create("Set").ActionObject, clsActionSet)
                .Name = "ChatMessage"
                .Value = "%Msg_Body%"
                .Operation = clsActionSet.SetActionOperationType.Assign
            End With

            With DirectCast(ThisAutomation.ActionList.Create("Set").ActionObject, clsActionSet)
                .Name = "ChatMessage"
                .Value = "%ChatMessage%"
                .Operation = clsActionSet.SetActionOperationType.LowerCase   'make lowercase for checks later
            End With

            With DirectCast(ThisAutomation.ActionList.Create("Set").ActionObject, clsActionSet)
                .Name = "ChatMessage"
                .Value = "%ChatMessage%"
                .Operation = clsActionSet.SetActionOperationType.TrimSpaces
            End With

            ThisAutomation.ActionList.AddComment("")
            ThisAutomation.ActionList.AddComment("%ChatMessage% contains the chat message received")
            ThisAutomation.ActionList.AddComment("")

            ' Opens an If that matches the normalised message against the literal
            ' "[webchatstart]". That literal is lowercase so it still matches after lowercasing.
            ' Each branch below closes this If with its own EndIf right after its welcome Return.
            Dim ai As clsAction = ThisAutomation.ActionList.Create("If")

            Dim objCondition As New clsConditionLine
            objCondition.IsOperator = IsOperatorType.EqualTo
            objCondition.IfValue = "%ChatMessage%"
            objCondition.IsValue = "[webchatstart]"

            ai.Condition.Add(objCondition)

            ' Demo branch: welcome on the start token, then a Select Case on the message text.
            If UseAI = False Then

                ThisAutomation.ActionList.AddComment("Respond to chat starting")
                ThisAutomation.ActionList.AddReturn("Welcome %Msg_FromName%! This is a sample chat automation. The time is currently %time%. Say 'HTML' for sample HTML response, 'Markdown' for sample markdown response or 'Buttons' for sample button selector.")
                ai = ThisAutomation.ActionList.Create("EndIf")

                ThisAutomation.ActionList.AddComment("")
                ' The Case values are lowercase literals. Because of the earlier lowercasing,
                ' input such as "HTML" or " Markdown " still reaches the matching case.
                DirectCast(ThisAutomation.ActionList.Create("SelectCase").ActionObject, clsActionLogical).SelectCaseVar = "%ChatMessage%"

                ''markdown
                With DirectCast(ThisAutomation.ActionList.Create("Case").ActionObject, clsActionLogical)
                    .CaseOperator = "="
                    .CaseValue = "markdown"
                End With
                ThisAutomation.ActionList.AddComment("Sample Markdown Response")
                ThisAutomation.ActionList.AddReturn("Sample **Markdown** response" & vbCrLf & vbCrLf &
                "## Heading" & vbCrLf & vbCrLf &
                "| Column1        | Column2        |" & vbCrLf &
                "|----------------|----------------|" & vbCrLf &
                "| row 1, value 1 | row 1, value 2 |" & vbCrLf &
                "| row 2, value 2 | row 2, value 2 |" & vbCrLf & vbCrLf &
                "Code block:" & vbCrLf &
                "```" & vbCrLf &
                "{" & vbCrLf &
                "  ""firstName"": ""sample""," & vbCrLf &
                "  ""lastName"": ""json""" & vbCrLf &
                "}" & vbCrLf &
                "```" & vbCrLf & vbCrLf &
                "> block quote" & vbCrLf & vbCrLf &
                "*thanks* :)" & vbCrLf & vbCrLf)

                ''html
                With DirectCast(ThisAutomation.ActionList.Create("Case").ActionObject, clsActionLogical)
                    .CaseOperator = "="
                    .CaseValue = "html"
                End With
                ThisAutomation.ActionList.AddComment("Sample HTML Response")
                ThisAutomation.ActionList.AddReturn("<div class=""card"">" & vbCrLf &
                                                   "  <div class=""card-body"">" & vbCrLf &
                                                   "    Sample <strong>HTML</strong> response" & vbCrLf &
                                                   "  </div>" & vbCrLf &
                                                   "</div>" & vbCrLf)

                ''buttons
                With DirectCast(ThisAutomation.ActionList.Create("Case").ActionObject, clsActionLogical)
                    .CaseOperator = "="
                    .CaseValue = "buttons"
                End With
                ThisAutomation.ActionList.AddComment("Sample Buttons Response")
                ' The blank Buttons variable is declared before the WebChatButton action assigns
                ' into %Buttons%. The following Return then embeds it under the "Click One" line.
                ThisAutomation.ActionList.AddBlankVariable("Buttons")
                With DirectCast(ThisAutomation.ActionList.Create("WebChatButton").ActionObject, clsActionWebChatButton)
                    .AssignTo = "%Buttons%"

                    ' Each button is a survey field of type "Button". Its FieldName is the label
                    ' and its Prompt is the text for that button.
                    Dim bt As New clsActionValidationSurveyField
                    bt.FieldType = "Button"
                    bt.FieldName = "Button 1"
                    bt.Prompt = "You clicked button 1"
                    .Buttons.Add(bt)

                    bt = New clsActionValidationSurveyField
                    bt.FieldType = "Button"
                    bt.FieldName = "Button 2"
                    bt.Prompt = "You clicked button 2"
                    .Buttons.Add(bt)
                End With
                ThisAutomation.ActionList.AddReturn("Click One" & vbCrLf & "%Buttons%")

                ' Any other message falls through to an echo of the normalised text.
                With DirectCast(ThisAutomation.ActionList.Create("Case").ActionObject, clsActionLogical)
                    .CaseOperator = "Else"
                End With
                ThisAutomation.ActionList.AddReturn("You said: %ChatMessage%")

                ai = ThisAutomation.ActionList.Create("EndSelect")

            Else

                ' Names the variable that the AI output is assigned to and that the final Return
                ' sends back.
                Dim strResponse As String = "AIResponse"

                ThisAutomation.ActionList.AddComment("Respond to chat starting")
                ' With a collection, three AI actions run in sequence: a fixed persona context, a
                ' retrieved-document context, and the question itself. All three pass the same
                ' %Msg_ConversationId%.
                If UseKnowledgeStoreCollection.Length > 0 Then
                    ThisAutomation.ActionList.AddReturn($"Welcome %Msg_FromName%! I can answer questions about {ChatAbout}.")
                    ai = ThisAutomation.ActionList.Create("EndIf")
                    ThisAutomation.ActionList.AddComment("")

                    ThisAutomation.ActionList.AddComment("Add our default context")
                    With DirectCast(ThisAutomation.ActionList.Create("OpenAI").ActionObject, clsActionOpenAI)
                        .AddContext = True
                        .AddContextTextRequired = True
                        ' The persona text combines BotName, the registered user from local
                        ' settings and ChatAbout. It tells the model to refuse when the answer is
                        ' not in the supplied articles, and it adds the sender's name.
                        .AddContextText = $"Your name is {BotName}. You are a very enthusiastic representative answering chat messages for {TGlobals.LocalSettings.RegisteredUser}. Answer my questions using the provided articles from the {ChatAbout} documentation. If you are unsure and the answer is not explicitly written in the articles, say ""Sorry, I don't know how to help with that.""" & vbCrLf &
                                        "My name is '%Msg_FromName%'."
                        .ConversationId = "%Msg_ConversationId%"
                    End With
                    ThisAutomation.ActionList.AddComment("")


                    If UseVectorDB = False Then
                        ThisAutomation.ActionList.AddComment($"Add context from the local knowledge store collection {UseKnowledgeStoreCollection}")
                    Else
                        ThisAutomation.ActionList.AddComment($"Add context from the local vector database collection {UseKnowledgeStoreCollection}")
                    End If
                    ' The context search uses the chat message as its query and reads the
                    ' similarity threshold and token limit from the default provider. It returns
                    ' at most 10 results from the named collection.
                    With DirectCast(ThisAutomation.ActionList.Create("OpenAI").ActionObject, clsActionOpenAI)
                        .Provider = TGlobals.LocalSettings.Settings.AIProviders.AIProviderDefault
                        .AddContext = True
                        ' The same collection name is used either as a knowledge store collection
                        ' or as a vector database collection, depending on UseVectorDB.
                        If UseVectorDB = False Then
                            .AddContextFromKB = True
                        Else
                            .AddContextFromVectorDatabase = True
                        End If
                        .AddContextCollectionName = UseKnowledgeStoreCollection
                        .AddContextForSearch = "%ChatMessage%"
                        .AddContextSearchSimilartyThreshold = .Provider.EmbeddingsDefaultThreshold
                        .AddContextMaxTokens = .Provider.AddContextDefaultMaxTokens
                        .AddContextReturnTop = 10
                        .ConversationId = "%Msg_ConversationId%"
                    End With
                    ThisAutomation.ActionList.AddComment("")

                    ThisAutomation.ActionList.AddComment("Send to AI to get the response")
                    ThisAutomation.ActionList.AddBlankVariable(strResponse)
                    With DirectCast(ThisAutomation.ActionList.Create("OpenAI").ActionObject, clsActionOpenAI)
                        .Provider = TGlobals.LocalSettings.Settings.AIProviders.AIProviderDefault
                        .SystemPrompt = "Use the provided articles delimited by triple quotes to answer questions. Ensure you do not say ""According To the provided articles..."""
                        ' The prompt is built with ''' delimiters and then every apostrophe is
                        ' turned into a double quote. ''' therefore becomes the """ delimiter that
                        ' the system prompt refers to. This runs on the template, before
                        ' %ChatMessage% is expanded.
                        .Prompt = $"Question: '''{vbCrLf}%ChatMessage%{vbCrLf}'''{vbCrLf}{vbCrLf}Answer:"
                        .Prompt = .Prompt.Replace("'", """")
                        .AssignTo = $"%{strResponse}%"
                        .ConversationId = "%Msg_ConversationId%"
                        ' For the answering action, AddContextMaxTokens takes the provider's
                        ' DefaultMaxTokens rather than AddContextDefaultMaxTokens.
                        .AddContextMaxTokens = .Provider.DefaultMaxTokens
                    End With

                    ThisAutomation.ActionList.AddComment("")
                    ThisAutomation.ActionList.AddComment("Return the response to the chat")
                    ThisAutomation.ActionList.AddReturn($"%{strResponse}%")
                Else
                    ThisAutomation.ActionList.AddReturn($"Welcome %Msg_FromName%!")
                    ai = ThisAutomation.ActionList.Create("EndIf")
                    ThisAutomation.ActionList.AddComment("")

                    ThisAutomation.ActionList.AddComment("Send to AI to get the response")
                    ThisAutomation.ActionList.AddBlankVariable(strResponse)
                    With DirectCast(ThisAutomation.ActionList.Create("OpenAI").ActionObject, clsActionOpenAI)
                        .Provider = TGlobals.LocalSettings.Settings.AIProviders.AIProviderDefault
                        .Prompt = $"%ChatMessage%"
                        .AssignTo = $"%{strResponse}%"
                        .ConversationId = "%Msg_ConversationId%"
                        .AddContextMaxTokens = .Provider.DefaultMaxTokens
                    End With

                    ThisAutomation.ActionList.AddComment("")
                    ThisAutomation.ActionList.AddComment("Return the response to the chat")
                    ThisAutomation.ActionList.AddReturn($"%{strResponse}%")
                End If

            End If

        Catch ex As Exception
            ' The logged label differs from the method name, so search for this text when tracing
            ' errors from this method.
            SystemError("clsMessageSourceTypeWebChat.CreateExtractedFields")
        End Try
    End Sub

    ''' <summary>
    ''' Serializes with the shared JSON settings. The runtime-only properties marked JsonIgnore are
    ''' left out.
    ''' </summary>
    Public Overrides Function ToString() As String
        Return Newtonsoft.Json.JsonConvert.SerializeObject(Me, TGlobals.JsonSettings)
    End Function
End Class
