' Builds complete HTML pages from a clsBootStrapTemplateFields settings object: a survey or
' validation form page, a chat page, or a page wrapped around supplied content, all styled with
' Bootstrap. The constructor normalises the settings once, filling default texts, encoding user
' text, switching captcha and attachments on or off, and choosing size-dependent CSS classes, and
' every later property reads that edited object. CreatePage, CreatChatPage and CreateWrapPage fill
' %token% placeholders in a template by string replacement, drawing HTML and JavaScript fragments
' from the private properties, then pass the result through RedIndent. The generated scripts post
' the form with jQuery ajax and reveal or hide elements by fixed ids such as ta_mainForm,
' ta_resultsDiv and ta_submitButton, so each id must match between the markup fragments and the
' script fragments.
Imports System.Text
Imports ThinkAutomationCoreClasses.Extensions

''' <summary>
''' The page getters depend on the defaults, encoding and class choices applied in the constructor,
''' so they are read only after construction.
''' </summary>
Public Class clsBootStrapTemplate
  ''' <summary>
  ''' Settings for the page being built. The constructor writes defaults and encoded texts back into
  ''' this object, and every fragment property reads it afterwards.
  ''' </summary>
  Private ReadOnly Current As clsBootStrapTemplateFields
  ''' <summary>
  ''' Size-dependent class names. The constructor overwrites them for FormSize 0, 1 and 2. Any other
  ''' FormSize keeps these initial values, which are the small variants with RatingSm "sm".
  ''' </summary>
  Private ReadOnly InputGroupSm As String = "input-group-sm"
  ''' <summary>
  ''' Wrapper class for each field's div. For Bootstrap 5 the constructor replaces it with spacing
  ''' and label-size classes, for example "mb-2 col-form-label-sm" when FormSize is 0, because
  ''' version 5 has no form-group class.
  ''' </summary>
  Private ReadOnly FormGroup As String = "form-group"
  Private ReadOnly FormControlSm As String = "form-control-sm"
  Private ReadOnly ColFormLabelSm As String = "col-form-label-sm"
  Private ReadOnly BtnSm As String = "btn-sm"
  ''' <summary>
  ''' Bottom-margin class used for field spacing. Its value is chosen per FormSize: mb-2, mb-4 or
  ''' mb-3.
  ''' </summary>
  Private ReadOnly MB3 As String = "mb-2"
  ''' <summary>
  ''' Written into the star rating input's data-size attribute.
  ''' </summary>
  Private ReadOnly RatingSm As String = "sm"
  ''' <summary>
  ''' Extra modal-dialog class that only FormSize 2 sets, to " modal-lg". The leading space is
  ''' needed because the value is appended directly after other class names.
  ''' </summary>
  Private ReadOnly ModalSm As String = ""
  ''' <summary>
  ''' Each page getter resets this to true, and FormField clears it when it renders the first field
  ''' of that page.
  ''' </summary>
  Private blnFirstField As Boolean = True
  ''' <summary>
  ''' Markdown converter used by Encode.
  ''' </summary>
  Private ReadOnly MD As clsMarkDownToHTML
  ''' <summary>
  ''' Prepares the settings before any page is built. Any exception is reported through
  ''' TGlobals.SystemError and leaves the instance only partly prepared.
  ''' </summary>
  Sub New(ForMessage As clsBootStrapTemplateFields)
    Try
      Me.MD = New clsMarkDownToHTML
      Me.Current = ForMessage
      ' Validation pages get accept and reject wording. Other pages get submit and reset wording,
      ' with "Start Chat" on the submit button of a chat page. Each default applies only when the
      ' text is null or empty.
      If Me.Current.IsValidation Then
        If String.IsNullOrEmpty(Me.Current.ButtonSubmitText) Then
          Me.Current.ButtonSubmitText = "Accept"
        End If
        If String.IsNullOrEmpty(Me.Current.ButtonCancelText) Then
          Me.Current.ButtonCancelText = "Do Not Accept"
        End If
        If String.IsNullOrEmpty(Me.Current.Confirmation) Then
          Me.Current.Confirmation = "Accepted"
        End If
        If String.IsNullOrEmpty(Me.Current.ConfirmationNotAccepted) Then
          Me.Current.ConfirmationNotAccepted = "Not accepted"
        End If
      Else
        If String.IsNullOrEmpty(Me.Current.ButtonSubmitText) Then
          If Me.Current.IsChat Then
            Me.Current.ButtonSubmitText = "Start Chat"
          Else
            Me.Current.ButtonSubmitText = "Submit"
          End If
        End If
        If String.IsNullOrEmpty(Me.Current.ChatSendMessageTooltip) Then
          Me.Current.ChatSendMessageTooltip = "Send Message"
        End If
        If String.IsNullOrEmpty(Me.Current.ButtonCancelText) Then
          Me.Current.ButtonCancelText = "Reset"
        End If
        If String.IsNullOrEmpty(Me.Current.Confirmation) Then
          Me.Current.Confirmation = "Form submitted successfully"
        End If
        If String.IsNullOrEmpty(Me.Current.CaptchaNotCompletedMessage) Then
          Me.Current.CaptchaNotCompletedMessage = "Please complete the Captcha"
        End If
        If Me.Current.IsChat Then
          If String.IsNullOrEmpty(Me.Current.ChatBotName) Then
            Me.Current.ChatBotName = "ThinkAutomation"
          Else
            ' A bot name containing both "@" and "<" is treated as "Name <address>" and reduced
            ' with JustFriendlyNameFromEmailAddress. A plain name is kept as it is.
            If Me.Current.ChatBotName.Contains("@") And Me.Current.ChatBotName.Contains("<") Then
              Me.Current.ChatBotName = Me.Current.ChatBotName.JustFriendlyNameFromEmailAddress
            End If
          End If
        End If
      End If

      ' A header identical to the title would be printed twice, so it is blanked. The check runs
      ' before encoding, so it compares the raw texts.
      If Me.Current.Title = Me.Current.Header Then Me.Current.Header = ""
      ' Disabled pages carry a suffix in the title: "Survey" becomes "Survey (disabled)", and an
      ' empty title becomes "(disabled)" with no leading space. Later, SubmitScript emits no
      ' script and the buttons get a disabled attribute.
      If Not Me.Current.Enabled Then
        If Me.Current.Title.Length > 0 Then Me.Current.Title &= " "
        Me.Current.Title &= "(disabled)"
      End If
      ' Inside a container, the card's skin classes colour the text, so the custom foreground
      ' colour is dropped.
      If Me.Current.UseContainer Then Me.Current.Foreground = ""
      If Not String.IsNullOrEmpty(Me.Current.StyleSheetLink) Then
        If Me.Current.StyleSheetLink.IsUrl Then
          If Not Me.Current.StyleSheetLink.StartsWith("https://") Then
            Me.Current.StyleSheetLink = $"https://{Me.Current.StyleSheetLink.TrimStartIfEqualTo("http://")}"
          End If
          Me.Current.Background = ""
          Me.Current.Foreground = ""
        End If
      Else
        Me.Current.StyleSheetLink = ""
      End If
      ' On non-wrapper pages, the footer is replaced by one of two fixed credit lines unless the
      ' local registration flags exempt it. Wrapper pages keep the footer they were given.
      If Me.Current.IsWrapper = False Then
        If TGlobals.LocalSettings.RegisteredSerialSeldelioSoftware = False AndAlso (TGlobals.LocalSettings.RegisteredProEdition = False Or TGlobals.LocalSettings.RegisteredCommunityEdition) Then
          If TGlobals.LocalSettings.RegisteredCommunityEdition Then
            Me.Current.Footer = "ThinkAutomation Community Edition"
          Else
            Me.Current.Footer = "Processed By ThinkAutomation"
          End If
        End If
      End If


      ' Texts are encoded once here, so every fragment property can insert them without further
      ' escaping.
      Me.blnFirstField = True
      With Me.Current
        .ButtonSubmitText = Encode(.ButtonSubmitText)
        .ButtonCancelText = Encode(.ButtonCancelText)
        .Title = Encode(.Title)
        .Header = Encode(.Header)
        .Footer = Encode(.Footer)
        .Confirmation = Encode(.Confirmation)
        .ConfirmationNotAccepted = Encode(.ConfirmationNotAccepted)
        .SidePaneContent = Encode(.SidePaneContent)
        .WrapContent = Encode(.WrapContent)
        .ChatBotName = Encode(.ChatBotName)
        If Not .SurveyFields Is Nothing Then
          ' Survey prompts and help texts are encoded in place, so FormField later writes them
          ' straight into labels and placeholders.
          For Each SurveyField As clsActionValidationSurveyField In .SurveyFields
            SurveyField.Prompt = Encode(SurveyField.Prompt)
            SurveyField.HelpText = Encode(SurveyField.HelpText)
          Next
          ' ValidationShowYesNo is forced on for every non-validation page, and for validation
          ' pages with at least one survey field. A validation page with no fields keeps its
          ' setting. If that setting is false, SubmitScript posts the acceptance as soon as the
          ' page loads instead of showing buttons.
          If .SurveyFields.Count > 0 Or Not .IsValidation Then
            .ValidationShowYesNo = True 'if there are survey fields, then show the buttons
          End If
        End If
        If .IsChat Then
          .ChatInitialMessage = Encode(.ChatInitialMessage)
          .ChatMessagePlaceholder = Encode(.ChatMessagePlaceholder)
          .ChatSendMessageTooltip = Encode(.ChatSendMessageTooltip)
          If Not .ChatNameField Is Nothing Then
            .ChatNameField.Prompt = Encode(.ChatNameField.Prompt)
            .ChatNameField.HelpText = Encode(.ChatNameField.HelpText)
          End If
          If Not .ChatEmailField Is Nothing Then
            .ChatEmailField.Prompt = Encode(.ChatEmailField.Prompt)
            .ChatEmailField.HelpText = Encode(.ChatEmailField.HelpText)
          End If
          If Not .ChatSubjectField Is Nothing Then
            .ChatSubjectField.Prompt = Encode(.ChatSubjectField.Prompt)
            .ChatSubjectField.HelpText = Encode(.ChatSubjectField.HelpText)
          End If
          ' Attachments stay enabled only when there is both a non-zero maximum size and an accept
          ' list, because ChatShowFile builds its size and type checks from those two values.
          If .ChatAttachments = True Then
            If .ChatAttachmentMaxSize = 0 Or String.IsNullOrEmpty(.ChatAttachmentAccept) Then
              .ChatAttachments = False
            End If
          End If
        End If
      End With
      ' A redirect replaces the in-page results, so waiting for results is turned off. After a
      ' successful post, SubmitScript sends the browser to the redirect URL.
      If Me.Current.Redirect.Length > 0 Then Me.Current.WaitForResults = False

      If Me.Current.CaptchaInclude Then
        ' Captcha is dropped for previews, for validation pages, and when no site key is set. The
        ' message is encoded only when captcha was requested.
        If Me.Current.IsPreview Or Me.Current.IsValidation Or Me.Current.CaptchaSiteKey.Length = 0 Then
          Me.Current.CaptchaInclude = False 'no need for captcha in preview
        End If
        Me.Current.CaptchaNotCompletedMessage = Encode(Me.Current.CaptchaNotCompletedMessage)
      End If

      ' The version comes from local settings, not from the form, and 0 falls back to 5. Most
      ' fragments test for 5 and emit version 4 markup for any other value.
      Me.Current.BootStrapVersion = TGlobals.LocalSettings.Settings.BootStrapVersion 'force the BS version

      If Me.Current.BootStrapVersion = 0 Then Me.Current.BootStrapVersion = 5
      ' FormSize 0 selects the small Bootstrap variants. FormSize 1 selects the default size, with
      ' empty classes and wider mb-4 spacing. FormSize 2 selects the large variants plus a large
      ' modal. Other values keep the field initialisers.
      Select Case Me.Current.FormSize
        Case 0
          InputGroupSm = "input-group-sm"
          FormControlSm = "form-control-sm"
          ColFormLabelSm = "col-form-label-sm"
          BtnSm = "btn-sm"
          MB3 = "mb-2"
          RatingSm = "xs"
        Case 1
          InputGroupSm = ""
          FormControlSm = ""
          ColFormLabelSm = ""
          BtnSm = ""
          MB3 = "mb-4"
          RatingSm = "sm"
        Case 2
          InputGroupSm = "input-group-lg"
          FormControlSm = "form-control-lg"
          ColFormLabelSm = "col-form-label-lg"
          BtnSm = "btn-lg"
          MB3 = "mb-3"
          RatingSm = "md"
          ModalSm = " modal-lg"
      End Select

      ' Example: FormSize 2 on Bootstrap 5 sets FormGroup to "mb-3 col-form-label-lg".
      If Me.Current.BootStrapVersion = 5 Then
        Me.FormGroup = $"{MB3} {ColFormLabelSm}"
      End If
    Catch ex As Exception
      TGlobals.SystemError("clsBootStrapTemplate.New", "")
    End Try
  End Sub
  ''' <summary>
  ''' Turns user text into HTML. Text containing markdown is converted by MD, unless its trimmed
  ''' form starts with "&lt;" or ends with "&gt;". Text recognised as HTML is kept as it is, and
  ''' anything else is HTML-encoded. Null or empty input gives an empty string. If anything throws,
  ''' the text is returned unchanged.
  ''' </summary>
  Private Function Encode(Text As String) As String
    Try
      If Not String.IsNullOrEmpty(Text) Then
        If Text.ContainsMarkDown And Not Text.Trim.StartsWith("<") And Not Text.Trim.EndsWith(">") Then
          ' The call passes Not WrapNoBootStrap, so the converter's output varies with whether the
          ' page uses Bootstrap.
          Return MD.HTMLFromMarkDown(Text, False, Not Me.Current.WrapNoBootStrap, False)
        Else
          If Not Text.IsHtml Then
            Return Text.HTMLEncode
          Else
            Return Text
          End If
        End If
      Else
        Return ""
      End If
    Catch
      Return Text
    End Try
  End Function
  ''' <summary>
  ''' Returns the Bootstrap CSS and script tags for the chosen version. A wrapper page without
  ''' Bootstrap gets nothing. Version 5 gets a dark or standard stylesheet plus the bundle script.
  ''' Every other version gets the version 4 stylesheet with separate popper and Bootstrap scripts.
  ''' </summary>
  Private ReadOnly Property BootStrap As String
    Get
      If Me.Current.IsWrapper And Me.Current.WrapNoBootStrap Then
        Return ""
      ElseIf Me.Current.BootStrapVersion = 5 Then
        Dim strVersion As String
        ' Only the exact skin text "Dark" selects the dark stylesheet. This comparison is
        ' case-sensitive, unlike the lower-cased skin checks elsewhere in the class.
        If Me.Current.Skin = "Dark" Then
          strVersion = "<link href=""https://cdn.jsdelivr.net/npm/bootstrap-dark-5@1.1.3/dist/css/bootstrap-night.min.css"" rel=""stylesheet"">"
        Else
          strVersion = "<link href=""https://cdn.jsdelivr.net/npm/bootstrap@5.0.2/dist/css/bootstrap.min.css"" rel=""stylesheet"" integrity=""sha384-EVSTQN3/azprG1Anm3QDgpJLIm9Nao0Yz1ztcQTwFspd3yD65VohhpuuCOmLASjC"" crossorigin=""anonymous"">"
        End If
        Return $"{strVersion}{vbCrLf}<script src=""https://cdn.jsdelivr.net/npm/bootstrap@5.0.2/dist/js/bootstrap.bundle.min.js"" integrity=""sha384-MrcW6ZMFYlzcLA8Nl+NtUVF0sA7MsXsP1UyJoMp4YLEuNSfAP+JcXn/tWtIaxVXM"" crossorigin=""anonymous""></script>"
      Else
        ' Popper is loaded before the Bootstrap 4 script because that script needs popper for
        ' dropdowns and tooltips.
        Return "<link href=""https://cdn.jsdelivr.net/npm/bootstrap@4.5.3/dist/css/bootstrap.min.css"" integrity=""sha384-TX8t27EcRE3e/ihU7zmQxVncDAy5uIKz4rEkgIXeMed4M0jlfIDPvg6uqKI2xXr2"" rel=""stylesheet"" crossorigin=""anonymous"">" &
          vbCrLf &
          "<script src=""https://cdn.jsdelivr.net/npm/popper.js@1.16.1/dist/umd/popper.min.js"" integrity=""sha384-9/reFTGAW83EW2RDu2S0VKaIzap3H66lZH81PoYlFhbGU+6BZp6G7niu735Sk7lN"" crossorigin=""anonymous""></script>" &
          vbCrLf &
          "<script src=""https://cdn.jsdelivr.net/npm/bootstrap@4.5.3/dist/js/bootstrap.min.js"" integrity=""sha384-w1Q4orYjBQndcko6MimVbzY0tgp4pWB4lZ7lr30WKz0vr/aWKhXdBNmNb5D92v7s"" crossorigin=""anonymous""></script>"
      End If
    End Get
  End Property
  ''' <summary>
  ''' Parses the MetaTags text as a two-column Name|Value table through clsTableData. It emits one
  ''' meta tag per row where both cells are non-empty, inserting values without encoding. Empty
  ''' input or a parse error gives an empty string. Only CreateWrapPage uses it.
  ''' </summary>
  Private ReadOnly Property MetaTags As String
    Get
      Try

        If Me.Current.MetaTags.Length > 0 Then
          Dim sb As New StringBuilder
          Dim tdMetaTags As New clsTableData("", "") With {.FormatString = "Name|Value", .TableString = Me.Current.MetaTags}
          For l As Integer = 0 To tdMetaTags.RowCount - 1
            If tdMetaTags.RowColString(l, 0).Length > 0 And tdMetaTags.RowColString(l, 1).Length > 0 Then
              Dim strName As String = tdMetaTags.RowColString(l, 0)
              sb.AppendLine($"<meta name=""{strName}"" content=""{tdMetaTags.RowColString(l, 1)}"">")
            End If
          Next
          Return sb.ToString
        Else
          Return ""
        End If
      Catch
        Return ""
      End Try
    End Get
  End Property

  ''' <summary>
  ''' Stylesheet and script for highlight.js. CreatChatPage inserts them only when
  ''' ChatSyntaxHighlight is set.
  ''' </summary>
  Private ReadOnly Property HighlightJS As String
    Get
      Return "<link rel=""stylesheet"" href=""https://cdnjs.cloudflare.com/ajax/libs/highlight.js/11.7.0/styles/default.min.css"">" & vbCrLf &
             "<script src=""https://cdnjs.cloudflare.com/ajax/libs/highlight.js/11.7.0/highlight.min.js""></script>"
    End Get
  End Property
  ''' <summary>
  ''' Builds the chat page from the BlankChatFormTemplate resource by replacing its tokens in order:
  ''' highlighting, texts, attachment input, theme classes, pre-chat fields, the post URL, the
  ''' optional attachment scripts and size classes. It then re-indents the result. String.Replace
  ''' does nothing when a token is absent, so a mismatch between template and code raises no error.
  ''' </summary>
  Public ReadOnly Property CreatChatPage As String
    Get
      Me.blnFirstField = True
      Dim strTemplate As String = My.Resources.BlankChatFormTemplate
      Dim strBotName As String = Me.Current.ChatBotName
      ' The constructor already defaults the bot name for chat pages. This line covers instances
      ' whose settings did not have IsChat set.
      If String.IsNullOrEmpty(strBotName) Then strBotName = "ThinkAutomation"
      Dim strHeaderImage = Me.Current.HeaderImage
      ' The header image also serves as the favicon, with a fixed icon used when none is set.
      If String.IsNullOrEmpty(strHeaderImage) Then strHeaderImage = "https://assets.example/help/app-icon-48x48.png"
      ' Tokens written as "//%name%" sit in the template's script as JavaScript comments, so
      ' leaving them in place changes nothing. With highlighting on, the skin chooses dark or
      ' light highlight colours, and the re-highlight call runs only for messages containing
      ' "<code>". With highlighting off, both tokens are blanked and no library is loaded.
      If Me.Current.ChatSyntaxHighlight Then
        Select Case Me.Current.Skin.ToLower
          Case "dark"
            strTemplate = strTemplate.Replace("%highlightjs%", $"{Me.HighlightJS}{vbCrLf}{My.Resources.ChatFormHighlightJS}")
          Case Else
            strTemplate = strTemplate.Replace("%highlightjs%", $"{Me.HighlightJS}{vbCrLf}{My.Resources.ChatFormHighlightJSLight}")
        End Select
        strTemplate = strTemplate.Replace("//%highlightall%", "if (message.indexOf(""<code>"") !== -1){document.querySelectorAll('pre code').forEach((el) => {hljs.highlightElement(el);})}")
      Else
        strTemplate = strTemplate.Replace("%highlightjs%", "")
        strTemplate = strTemplate.Replace("//%highlightall%", "")
      End If
      strTemplate = strTemplate.Replace("%favicon%", strHeaderImage)
      strTemplate = strTemplate.Replace("%header%", Me.Current.Title)
      strTemplate = strTemplate.Replace("%startchatbuttontext%", Me.Current.ButtonSubmitText)
      strTemplate = strTemplate.Replace("%sendbuttontooltip%", Me.Current.ChatSendMessageTooltip)
      strTemplate = strTemplate.Replace("%startchatheader%", Me.Current.Header)
      strTemplate = strTemplate.Replace("%footerblock%", Me.FooterBlock)
      strTemplate = strTemplate.Replace("%botname%", strBotName)
      strTemplate = strTemplate.Replace("%title%", strBotName)
      ' The attachment input must be inserted before the theme replacements below, because its
      ' markup contains %themebackground% and %themebordercolor%, which those replacements then
      ' fill.
      strTemplate = strTemplate.Replace("<!-- attachment -->", ChatAttachmentInput)
      'theme stuff (we have: light, dark, blue, grey, green, red, yellow, teal)
      Dim strTheme As String = ""
      Dim strBcThemeSubtle As String = ""
      Dim B30 As String = "style=""--bs-bg-opacity: .3;"""
      Dim B50 As String = "style=""--bs-bg-opacity: .5;"""
      Dim B60 As String = "style=""--bs-bg-opacity: .6;"""
      Dim strBgTheme As String = ""
      Dim strForegroundTheme As String = ""
      Dim strBorderColor As String = ""
      Dim strButtonTheme As String = ""
      Dim strSentBackgroundTheme As String = ""
      Dim strSentForegroundTheme As String = ""
      Dim strReceivedBackgroundTheme As String = ""
      Dim strReceivedForegroundTheme As String = ""
      Dim strBorder0 As String = ""
      Select Case Me.Current.Skin.ToLower
        Case "light"
          strTheme = "light"
          strButtonTheme = "primary"
          strReceivedBackgroundTheme = "bg-light"
          strReceivedForegroundTheme = "text-dark"
          strSentBackgroundTheme = "bg-secondary bg-opacity-10"
          strSentForegroundTheme = "text-bg-light"
        Case "dark"
          strTheme = "dark"
          strButtonTheme = "secondary"
          strReceivedBackgroundTheme = "bg-body-tertiary"
          strReceivedForegroundTheme = "text-light"
          strSentBackgroundTheme = "bg-dark"
          strSentForegroundTheme = "text-light"
        Case "blue"
          strTheme = "primary"
          strButtonTheme = "primary"
          strBorderColor = "border-primary"
          strReceivedBackgroundTheme = "bg-primary bg-opacity-75"
          strReceivedForegroundTheme = "text-bg-primary"
          strSentBackgroundTheme = "bg-primary bg-opacity-50"
          strSentForegroundTheme = "text-bg-primary"
        Case "green"
          strTheme = "success"
          strButtonTheme = "success"
          strBorderColor = "border-success"
          strReceivedBackgroundTheme = "bg-success bg-opacity-75"
          strReceivedForegroundTheme = "text-bg-success"
          strSentBackgroundTheme = "bg-success bg-opacity-50"
          strSentForegroundTheme = "text-bg-success"
        Case "red"
          strTheme = "danger"
          strButtonTheme = "danger"
          strBorderColor = "border-danger"
          strReceivedBackgroundTheme = "bg-danger bg-opacity-75"
          strReceivedForegroundTheme = "text-bg-danger"
          strSentBackgroundTheme = "bg-danger bg-opacity-50"
          strSentForegroundTheme = "text-bg-danger"
        Case "yellow"
          strTheme = "warning"
          strButtonTheme = "warning"
          strBorderColor = "border-warning"
          strReceivedBackgroundTheme = "bg-warning bg-opacity-75"
          strReceivedForegroundTheme = "text-bg-warning"
          strSentBackgroundTheme = "bg-warning bg-opacity-50"
          strSentForegroundTheme = "text-bg-warning"
        Case "teal"
          strTheme = "info"
          strButtonTheme = "info"
          strBorderColor = "border-info"
          strReceivedBackgroundTheme = "bg-info bg-opacity-75"
          strReceivedForegroundTheme = "text-bg-info"
          strSentBackgroundTheme = "bg-info bg-opacity-50"
          strSentForegroundTheme = "text-bg-info"
        Case "grey"
          strTheme = "secondary"
          strButtonTheme = "secondary"
          strBorderColor = "border-secondary"
          strReceivedBackgroundTheme = "bg-secondary bg-opacity-75"
          strReceivedForegroundTheme = "text-bg-secondary"
          strSentBackgroundTheme = "bg-secondary bg-opacity-50"
          strSentForegroundTheme = "text-bg-secondary"
      End Select
      strBgTheme = $"bg-{strTheme}" 'the header and footer background
      strForegroundTheme = $"text-bg-{strTheme}" 'the header and footer text
      strBcThemeSubtle = $"bg-{strTheme}-subtle" 'for the input background
      ' The light skin gets no subtle input background, so inputs keep the default colour.
      If strTheme = "light" Then strBcThemeSubtle = ""
      If Not Me.Current.ChatShowBorders Then strBorder0 = "border-0"
      ' strTheme is "dark" only for the dark skin. In that case the template's inline dark-gray
      ' text colour rule is removed.
      If strTheme = "dark" Then
        strTemplate = strTemplate.Replace("color: var(--bs-gray-dark); ", "")
      End If
      ' Every "--bs-secondary" text in the template becomes the theme variable, for example
      ' "--bs-success" for green. Because this is a substring replacement, longer variable names
      ' that begin with it are rewritten too.
      strTemplate = strTemplate.Replace("--bs-secondary", $"--bs-{strTheme}")
      strTemplate = strTemplate.Replace("%theme%", strTheme)
      strTemplate = strTemplate.Replace("%themebackground%", strBgTheme)
      strTemplate = strTemplate.Replace("%themebackgroundsubtle%", strBcThemeSubtle)
      strTemplate = strTemplate.Replace("%themebackground30%", B30)
      strTemplate = strTemplate.Replace("%themebackground50%", B50)
      strTemplate = strTemplate.Replace("%themebackground60%", B60)
      strTemplate = strTemplate.Replace("%themeforegroundheader%", strForegroundTheme)
      strTemplate = strTemplate.Replace("%themebordercolor%", strBorderColor)
      strTemplate = strTemplate.Replace("%themebutton%", strButtonTheme)
      strTemplate = strTemplate.Replace("%themesentbackground%", strSentBackgroundTheme)
      strTemplate = strTemplate.Replace("%themesentforeground%", strSentForegroundTheme)
      strTemplate = strTemplate.Replace("%themereceivedbackground%", strReceivedBackgroundTheme)
      strTemplate = strTemplate.Replace("%themereceivedforeground%", strReceivedForegroundTheme)
      strTemplate = strTemplate.Replace("%themeborder0%", strBorder0)
      'pre-chat survey if they were needed
      Dim strFocus As String = ""
      Dim sb As New StringBuilder
      If Not Me.Current.ChatNameField Is Nothing Then
        sb.AppendLine(Me.FormField(Me.Current.ChatNameField, "name"))
        strFocus = "Name"
      End If
      If Not Me.Current.ChatEmailField Is Nothing Then
        sb.AppendLine(Me.FormField(Me.Current.ChatEmailField, "email"))
        If strFocus.Length = 0 Then strFocus = "Email"
      End If
      If Not Me.Current.ChatSubjectField Is Nothing Then
        sb.AppendLine(FormField(Me.Current.ChatSubjectField))
        If strFocus.Length = 0 Then strFocus = "Subject"
      End If
      ' %nameentered% is blank when pre-chat fields must be filled and "y" when there are none.
      ' Without fields, the focus hook is removed.
      If sb.Length > 0 Then
        strTemplate = strTemplate.Replace("%nameentered%", "")
        strTemplate = strTemplate.Replace("//%initialfocus%", $"$('#ta_startChatModal').on('shown.bs.modal',function(){{$('#{strFocus}').focus();}});")
      Else
        strTemplate = strTemplate.Replace("%nameentered%", "y")
        strTemplate = strTemplate.Replace("//%initialfocus%", "")
      End If
      strTemplate = strTemplate.Replace("%prechatsurvey%", sb.ToString)
      ' "&results=true" is appended with an ampersand, so ActionSubmit is expected to already
      ' carry a query string.
      strTemplate = strTemplate.Replace("%url%", $"{Me.Current.ActionSubmit}&results=true")
      ' The trimmed message text is always substituted. It is shown only when the
      ' "//%initialmessage%" comment is replaced by the append call, which happens only for a
      ' non-empty message.
      Dim strInitialMessage As String = ""
      If Not String.IsNullOrEmpty(Me.Current.ChatInitialMessage) Then strInitialMessage = "appendChatLineReceived(strInitialMessage);"
      strTemplate = strTemplate.Replace("%initialmessagetext%", Me.Current.ChatInitialMessage.Trim)
      strTemplate = strTemplate.Replace("//%initialmessage%", strInitialMessage)
      strTemplate = strTemplate.Replace("%messageplaceholder%", Me.Current.ChatMessagePlaceholder)
      If Not String.IsNullOrEmpty(Me.Current.HeaderImage) Then
        strTemplate = strTemplate.Replace("%headerimage%", $"<img src='{Me.Current.HeaderImage}' width='32' height='32' />")
      Else
        strTemplate = strTemplate.Replace("%headerimage%", "")
      End If
      ' When ChatSendStartToken is set, the template posts the fixed "[webchatstart]" message.
      If Me.Current.ChatSendStartToken Then
        strTemplate = strTemplate.Replace("%sendtoken%", "postMessage('[webchatstart]');")
      Else
        strTemplate = strTemplate.Replace("%sendtoken%", "")
      End If
      strTemplate = strTemplate.Replace("%populatefieldsscript%", Me.PopulateFieldsScript)
      ' ChatPostFormData and ChatShowFile return nothing when attachments are off, so their
      ' comment tokens are simply removed. ChatSetSendTimeout returns code in both cases.
      strTemplate = strTemplate.Replace("//%postformdata%", ChatPostFormData)
      strTemplate = strTemplate.Replace("//%showfile%", ChatShowFile)
      strTemplate = strTemplate.Replace("//%setsendtimeout%", ChatSetSendTimeout)
      ' The template is written with small classes. FormSize 1 strips them and FormSize 2 swaps
      ' them for large ones, while %textsize% becomes "small", nothing or "fs-5". These are plain
      ' text replacements, so they also change matching text in inserted fragments, such as the
      ' attachment input's form-control-sm.
      Select Case Me.Current.FormSize
        Case 1
          strTemplate = strTemplate.Replace("btn-sm", "")
          strTemplate = strTemplate.Replace("input-group-sm", "")
          strTemplate = strTemplate.Replace("form-control-sm", "")
          strTemplate = strTemplate.Replace("col-form-label-sm", "col-form-label")
          strTemplate = strTemplate.Replace("%textsize%", "")
        Case 2
          strTemplate = strTemplate.Replace("btn-sm", "btn-lg")
          strTemplate = strTemplate.Replace("input-group-sm", "input-group-lg")
          strTemplate = strTemplate.Replace("form-control-sm", "form-control-lg")
          strTemplate = strTemplate.Replace("col-form-label-sm", "col-form-label-lg")
          strTemplate = strTemplate.Replace("%textsize%", "fs-5")
        Case Else
          strTemplate = strTemplate.Replace("%textsize%", "small")
      End Select
      Return Me.RedIndent(strTemplate)
    End Get
  End Property
  ''' <summary>
  ''' Returns a paperclip label wrapping a visually hidden file input whose accept list comes from
  ''' ChatAttachmentAccept. Clearing the value on click lets picking the same file again still fire
  ''' onchange, which calls showFile. Its theme tokens are left for CreatChatPage to fill.
  ''' </summary>
  Private Function ChatAttachmentInput() As String
    If Me.Current.ChatAttachments Then
      Return "<label class=""input-group-text %themebackground% bg-opacity-50 %themebordercolor%"" for=""ta_chatFile"">
    								<input id=""ta_chatFile"" name=""ta_chatFile"" type=""file"" accept=""%accept%"" class=""form-control form-control-sm visually-hidden"" onchange=""showFile()"" onclick=""this.value=null;"">
    								<i id=""ta_attach"" name=""ta_attach"" type=""button"" class=""fa fa-paperclip text-body""></i>
									</label>".Replace("%accept%", Me.Current.ChatAttachmentAccept)
    Else
      Return ""
    End If
  End Function

  ''' <summary>
  ''' When attachments are on, defines postFormData. It sends the whole main form, message plus
  ''' file, as multipart FormData. processData and contentType are false, so jQuery neither
  ''' serialises the data nor sets a content type, and the browser adds the multipart boundary.
  ''' Inputs are cleared before the request, and the response goes to processLineReceived.
  ''' </summary>
  Private Function ChatPostFormData() As String
    If Me.Current.ChatAttachments Then
      Return "function postFormData() {
            const form = $('#ta_mainForm')[0];
            var formContent = new FormData(form);
            $('#ta_chatMessage').val('');
            $('#ta_chatMessage').blur();
            $('#ta_chatFile').val('');
            $('#ta_chatFile').addClass('visually-hidden');
            $('#ta_attach').removeClass('visually-hidden');
            $.ajax({
                type: 'post',
                url: `%url%${urlParams()}`,
                async: true,
                cache: false,
                contentType: false,
                processData: false,
                data: formContent
            })
            .done(function (response) { processLineReceived(response); })
            .fail(function (xhr, textStatus, errorThrown) { appendErrorLine(textStatus); });
        }".Replace("%url%", $"{Me.Current.ActionSubmit}&results=true")

    Else
      Return ""
    End If
  End Function
  ''' <summary>
  ''' Builds the showFile handler. The accept list is turned into content types by
  ''' ContentTypesForExtensions and written as a quoted array, and %maxsize% gets
  ''' ChatAttachmentMaxSize. A file whose type is not listed, or whose size in bytes exceeds the
  ''' maximum, is cleared with an alert. Otherwise the file input replaces the paperclip icon.
  ''' </summary>
  Private Function ChatShowFile() As String
    If Me.Current.ChatAttachments Then
      Dim strReturn As String = "function showFile() {
        	const files = $('#ta_chatFile').prop('files');
           	if (files.length > 0){
           		const file = files[0];
           		const fileTypes = [
%filetypes%
           		]
           		if (fileTypes.includes(file.type) == false) {
           			$('#ta_chatFile').val('');alert('File type not allowed');
           		} else {
           			if (file.size > %maxsize%) {
           				$('#ta_chatFile').val('');alert('File too large.');
           			} else {
           				$('#ta_chatFile').removeClass('visually-hidden');$('#ta_attach').addClass('visually-hidden');
           			}
           		}
           	}
        }"
      Dim sb As New StringBuilder
      Dim lstFileTypes As List(Of String) = Me.Current.ChatAttachmentAccept.ContentTypesForExtensions
      For Each FileType As String In lstFileTypes
        ' A comma and line break go before every entry except the first, so three types give three
        ' quoted lines with no trailing comma.
        If sb.Length > 0 Then
          sb.Append(",")
          sb.AppendLine()
        End If
        sb.Append($"           			'{FileType}'")
      Next
      strReturn = strReturn.Replace("%filetypes%", sb.ToString)
      strReturn = strReturn.Replace("%maxsize%", Me.Current.ChatAttachmentMaxSize.ToString)
      Return strReturn
    Else
      Return ""
    End If
  End Function
  ''' <summary>
  ''' Returns the send step for the chat script. With attachments, a chosen file sends through
  ''' postFormData, and an empty file input clears the message box and uses postMessage. Without
  ''' attachments, only the postMessage path is emitted.
  ''' </summary>
  Private Function ChatSetSendTimeout() As String
    If Me.Current.ChatAttachments Then
      Return "const file = $('#ta_chatFile').val();
                if (file.length === 0) {
                	$('#ta_chatMessage').val('');$('#ta_chatMessage').blur();setTimeout(postMessage(message),50);	
                } else {
                	setTimeout(postFormData(), 50);
              	}"
    Else
      Return "$('#ta_chatMessage').val('');$('#ta_chatMessage').blur();setTimeout(postMessage(message),50);"
    End If
  End Function
  ''' <summary>
  ''' Builds the full form page. The head pulls Font Awesome, jQuery and Bootstrap, plus TinyMCE and
  ''' rating assets when fields need them. All interpolated fragments are evaluated here, before the
  ''' token replacements below run. Any error is reported and gives an empty page.
  ''' </summary>
  Public ReadOnly Property CreatePage As String
    Get
      Try
        Me.blnFirstField = True

        Dim strTemplate As String = $"<!doctype html>
<html lang=""en"">
  <head>
    <meta charset=""utf-8"">
    <meta name=""viewport"" content=""width=device-width, initial-scale=1, shrink-to-fit=no"">
    <link href=""https://cdn.jsdelivr.net/npm/font-awesome@4.7.0/css/font-awesome.min.css"" rel=""stylesheet"">
    <script src=""https://cdn.jsdelivr.net/npm/jquery@3.5.1/dist/jquery.min.js""></script>
    {Me.BootStrap}
    {Me.TinyMCEInclude}
    {Me.RatingInclude}
    %stylesheet%
	<meta name=""robots"" content=""noindex"">
    %title%
    {Me.TinyMCEScript}
  </head>
  <body%bodystyle%>
    <!--Generated by ThinkAutomation-->
  	<div class=""container-fluid mt-3"">
        %content%
    </div>
    {Me.GoogleReCaptchaScript}    
    {Me.SubmitScript}
    {Me.PopulateFieldsScript}
    {Me.VisibilityScript}
    {Me.WhosOnTag}
    {Me.CustomFooter}
    {Me.LoginForm}
  </body>
</html>"

        ' Colours are normalised to "#" plus six characters. "ff0000" gains a hash, a
        ' nine-character value such as "#80FF0000" loses the two characters after the hash and
        ' becomes "#FF0000", and any other hash value passes unchanged.
        Dim strBackground As String = Me.Current.Background
        Dim strForeground As String = Me.Current.Foreground
        If Not String.IsNullOrEmpty(strBackground) Then
          If Not strBackground.StartsWith("#") Then
            strBackground = $"#{strBackground}"
          Else
            If strBackground.Length = 9 Then
              strBackground = $"#{strBackground.Substring(3)}"
            End If
          End If
        Else
          strBackground = ""
        End If
        If Not String.IsNullOrEmpty(strForeground) Then
          If Not strForeground.StartsWith("#") Then
            strForeground = $"#{strForeground}"
          Else
            If strForeground.Length = 9 Then
              strForeground = $"#{strForeground.Substring(3)}"
            End If
          End If
        Else
          strForeground = ""
        End If
        ' Black text and a white background, the white check ignoring case, are treated as no
        ' custom colour, so no inline style is written for them and Bootstrap's defaults apply.
        If strForeground = "#000000" Then strForeground = ""
        If strBackground = "#00000000" Then strBackground = ""
        If strForeground = "#00000000" Then strForeground = ""
        If strBackground.ToLower = "#ffffff" Then strBackground = ""
        Dim strBodyStyle As String = ""
        ' An inline body style is written only when no custom style sheet is set. For example,
        ' background "336699" with no foreground gives ' style="background-color:#336699;"'.
        If Me.Current.StyleSheetLink.Length = 0 AndAlso (strBackground.Length > 0 Or strForeground.Length > 0) Then
          strBodyStyle = $" style=""{IIf(strBackground.Length > 0, $"background-color:{strBackground};", "")}{IIf(strForeground.Length > 0, $"color:{strForeground};", "")}"""
        End If

        strTemplate = strTemplate.Replace("%bodystyle%", strBodyStyle)
        strTemplate = strTemplate.Replace("%stylesheet%", Me.CustomStyleSheetLink)
        ' %content% is replaced before %form% because FormBody's output itself contains the %form%
        ' token that FormFields then fills.
        strTemplate = strTemplate.Replace("%content%", Me.FormBody)
        strTemplate = strTemplate.Replace("%title%", TitleTag)
        strTemplate = strTemplate.Replace("%background%", strBackground)
        strTemplate = strTemplate.Replace("%foreground%", strForeground)
        strTemplate = strTemplate.Replace("%form%", Me.FormFields)


        Return Me.RedIndent(strTemplate)
      Catch
        TGlobals.SystemError("clsBootStrapTemplate.Page", "")
        Return ""
      End Try
    End Get
  End Property
  ''' <summary>
  ''' Title is already encoded by the constructor; an empty title emits no title element.
  ''' </summary>
  Private ReadOnly Property TitleTag As String
    Get
      If Me.Current.Title.Length > 0 Then
        Return $"<title>{Me.Current.Title}</title>"
      Else
        Return ""
      End If
    End Get
  End Property
  ''' <summary>
  ''' Builds a page around supplied content. The head gets meta tags, then the non-Bootstrap default
  ''' CSS, the Bootstrap includes, or nothing when WrapNoStyles is set. WrappedBody supplies the
  ''' layout with a %wrappedcontent% token.
  ''' </summary>
  Public ReadOnly Property CreateWrapPage As String
    Get
      Try

        Dim strStyleSheet As String = ""
        If Not Me.Current.WrapNoStyles Then
          If Current.WrapNoBootStrap Then
            strStyleSheet = DefaultStyleSheetNoneBootStrap
          Else
            strStyleSheet = Me.BootStrap
          End If
        End If
        Dim sb As New StringBuilder
        With sb
          .AppendLine("<!doctype html>")
          .AppendLine("<html>")
          .AppendLine(" <head>")
          .AppendLine(" <meta charset=""utf-8"">")
          .AppendLine(Me.MetaTags)
          If strStyleSheet.Length > 0 Then .AppendLine(strStyleSheet)
          .AppendLine("%stylesheet%")
          .AppendLine("%title%")
          .AppendLine(" </head>")
          .AppendLine("<body%bodystyle%>")
          If Not Me.Current.WrapNoBootStrap Then .AppendLine("<div class=""container-fluid"">")
          .AppendLine("%content%")
          If Not Me.Current.WrapNoBootStrap Then .AppendLine("</div>")
          .AppendLine("</body>")
          .AppendLine("</html>")
        End With
        Dim strTemplate As String = sb.ToString

        ' Same colour normalisation as CreatePage, but only the black text and white background
        ' values are cleared.
        Dim strBackground As String = Me.Current.Background
        Dim strForeground As String = Me.Current.Foreground
        If Not String.IsNullOrEmpty(strBackground) Then
          If Not strBackground.StartsWith("#") Then
            strBackground = $"#{strBackground}"
          Else
            If strBackground.Length = 9 Then
              strBackground = $"#{strBackground.Substring(3)}"
            End If
          End If
        Else
          strBackground = ""
        End If
        If Not String.IsNullOrEmpty(strForeground) Then
          If Not strForeground.StartsWith("#") Then
            strForeground = $"#{strForeground}"
          Else
            If strForeground.Length = 9 Then
              strForeground = $"#{strForeground.Substring(3)}"
            End If
          End If
        Else
          strForeground = ""
        End If
        If strForeground = "#000000" Then strForeground = ""
        If strBackground.ToLower = "#ffffff" Then strBackground = ""
        Dim strBodyStyle As String = ""
        If Me.Current.StyleSheetLink.Length = 0 AndAlso (strBackground.Length > 0 Or strForeground.Length > 0) Then
          strBodyStyle = $" style=""{IIf(strBackground.Length > 0, $"background-color:{strBackground};", "")}{IIf(strForeground.Length > 0, $"color:{strForeground}", "")}"""
        End If

        strTemplate = strTemplate.Replace("%bodystyle%", strBodyStyle)
        strTemplate = strTemplate.Replace("%stylesheet%", Me.CustomStyleSheetLink)
        strTemplate = strTemplate.Replace("%content%", Me.WrappedBody)
        strTemplate = strTemplate.Replace("%title%", TitleTag)
        strTemplate = strTemplate.Replace("%background%", strBackground)
        strTemplate = strTemplate.Replace("%foreground%", strForeground)
        ' The wrapped content is inserted last, so token-like text inside it, such as %title%, is
        ' not replaced.
        strTemplate = strTemplate.Replace("%wrappedcontent%", Me.Current.WrapContent)
        Return Me.RedIndent(strTemplate)
      Catch
        TGlobals.SystemError("clsBootStrapTemplate.Page", "")
        Return ""
      End Try
    End Get
  End Property
  ''' <summary>
  ''' The configured default CSS is written into the head as it is, with no wrapping style element
  ''' added.
  ''' </summary>
  Private ReadOnly Property DefaultStyleSheetNoneBootStrap As String
    Get
      Return TGlobals.LocalSettings.Settings.EmailDefaultCSS
    End Get
  End Property
  ''' <summary>
  ''' A URL becomes a link element. A value containing ":\" and a dot, such as "C:\css\site.css", is
  ''' read as a local file, and its contents are inlined in a style element when the file exists.
  ''' Anything else, or a missing file, gives nothing.
  ''' </summary>
  Private ReadOnly Property CustomStyleSheetLink As String
    Get
      If Me.Current.StyleSheetLink.Length > 0 Then
        If Me.Current.StyleSheetLink.IsUrl Then
          Return $"<link rel=""stylesheet"" href=""{Me.Current.StyleSheetLink}"">"
        ElseIf Me.Current.StyleSheetLink.Contains(":\") And Me.Current.StyleSheetLink.Contains(".") Then
          If Me.Current.StyleSheetLink.CheckFileExists Then
            Return $"<style>{vbCrLf}{Me.Current.StyleSheetLink.ReadFileToString}{vbCrLf}</style>{vbCrLf}"
          End If
        End If
      End If
      Return ""
    End Get
  End Property
  ''' <summary>
  ''' The leading space lets the result be appended directly after "card". Unknown skins add no
  ''' background class.
  ''' </summary>
  Private ReadOnly Property BgClass As String
    Get
      Select Case Me.Current.Skin.ToLower
        Case "light"
          Return " bg-light"
        Case "dark"
          Return " bg-dark"
        Case "blue"
          Return " bg-primary"
        Case "grey"
          Return " bg-secondary"
        Case "green"
          Return " bg-success"
        Case "red"
          Return " bg-danger"
        Case "yellow"
          Return " bg-warning"
        Case "teal"
          Return " bg-info"
        Case Else
          Return ""
      End Select
    End Get
  End Property
  ''' <summary>
  ''' White text for every skin except light, default and empty, including skins that have no
  ''' background class.
  ''' </summary>
  Private ReadOnly Property TextColorClass As String
    Get
      Select Case Me.Current.Skin.ToLower
        Case "light", "default", ""
          Return ""
        Case Else
          Return " text-white"
      End Select
    End Get
  End Property
  ''' <summary>
  ''' Light and grey skins get a dark primary button and every other skin a blue one. BtnSm carries
  ''' the size chosen by FormSize.
  ''' </summary>
  Private ReadOnly Property ButtonPrimaryClass As String
    Get
      Select Case Me.Current.Skin.ToLower
        Case "light", "grey"
          Return $"btn-dark {BtnSm}"
        Case Else
          Return $"btn-primary {BtnSm}"
      End Select
    End Get
  End Property
  ''' <summary>
  ''' Outline colour for button-group options by skin. Teal and any unlisted skin fall to the
  ''' secondary outline.
  ''' </summary>
  Private ReadOnly Property ButtonGroupClass As String
    Get
      Select Case Me.Current.Skin.ToLower
        Case "dark", "grey", "green", "red"
          Return $"btn btn-outline-light {BtnSm}"
        Case "light", "yellow", "default", ""
          Return $"btn btn-outline-dark {BtnSm}"
        Case "blue"
          Return $"btn btn-outline-info {BtnSm}"
        Case Else
          Return $"btn btn-outline-secondary {BtnSm}"
      End Select
    End Get
  End Property
  ''' <summary>
  ''' On the grey skin the secondary button uses the light style instead of secondary.
  ''' </summary>
  Private ReadOnly Property ButtonSecondaryClass As String
    Get
      Select Case Me.Current.Skin.ToLower
        Case "grey"
          Return $"btn-light {BtnSm}"
        Case Else
          Return $"btn-secondary {BtnSm}"
      End Select
    End Get
  End Property
  ''' <summary>
  ''' On the green skin the accept button uses warning colours instead of success.
  ''' </summary>
  Private ReadOnly Property ButtonSuccessClass As String
    Get
      Select Case Me.Current.Skin.ToLower
        Case "green"
          Return $"btn-warning {BtnSm}"
        Case Else
          Return $"btn-success {BtnSm}"
      End Select
    End Get
  End Property
  ''' <summary>
  ''' Coloured skins get semi-transparent white help text, while light, dark and default get the
  ''' muted grey.
  ''' </summary>
  Private ReadOnly Property TextMutedClass As String
    Get
      Select Case Me.Current.Skin.ToLower
        Case "blue", "grey", "green", "red", "yellow", "teal"
          Return "text-white-50"
        Case Else
          Return "text-muted"
      End Select
    End Get
  End Property
  ''' <summary>
  ''' HeaderImageStyle gets a trailing semicolon written back into the settings. Without a style,
  ''' the image is limited to 80% width.
  ''' </summary>
  Private ReadOnly Property CardImage As String
    Get
      If Not String.IsNullOrEmpty(Me.Current.HeaderImage) Then
        Dim strStyle As String = ""
        If Not String.IsNullOrEmpty(Me.Current.HeaderImageStyle) Then
          If Not Me.Current.HeaderImageStyle.EndsWith(";") Then
            Me.Current.HeaderImageStyle &= ";"
          End If
          strStyle = Me.Current.HeaderImageStyle
        End If
        If strStyle.Length = 0 Then strStyle = "max-width:80%;"
        If Not Me.Current.WrapNoBootStrap Then
          Return $"<div class=""text-center mb-2"">
                             <img class=""card-img-top"" src=""{Me.Current.HeaderImage}"" class=""image-fluid mx-auto d-block"" style=""{strStyle}"">
                           </div>"
        Else
          Return $"<img src=""{Me.Current.HeaderImage}"" class=""header-image"" style=""{strStyle}"">"
        End If
      Else
        Return ""
      End If
    End Get
  End Property
  ''' <summary>
  ''' Two layouts with the same parts: a coloured card with card-body and card-footer, or plain
  ''' divs. Both keep this order: image, title, header, then ta_mainDiv holding the form start, the
  ''' %form% token, captcha, buttons, form end and confirmation divs, then the footer with its link.
  ''' </summary>
  Private ReadOnly Property FormBody As String
    Get
      Try
        If Me.Current.UseContainer Then
          Return $"<div class=""card{Me.BgClass}{Me.TextColorClass}"">
                              {Me.CardImage}
				              <div class=""card-body"">
                                {TitleBlock}
  				                {Me.HeaderBlock}
                                    <div id=""ta_mainDiv"">
  				                            {Me.FormStart}
  					                            %form%  
                                                {Me.GoogleReCaptchaButton}
                                                {Me.ButtonBlock}
                                            {Me.FormEnd}
                                            {Me.ConfirmationsBlock}
                                        </div>
				                    </div>
				                {Me.FooterBlock(False)}
			                </div>"
        Else
          Return $"<div class=""mt-3"">
				              <div>
                                {Me.CardImage}
                                {Me.TitleBlock}
  				                {Me.HeaderBlock}
                                <div id=""ta_mainDiv"">
  				                  {Me.FormStart}
  					                %form%
                                    {Me.GoogleReCaptchaButton}
                                    {ButtonBlock}
                                  {FormEnd}
                                  {Me.ConfirmationsBlock}
                                </div>
				            </div>
				            {Me.FooterBlock(False)}
			             </div>"
        End If
      Catch
        TGlobals.SystemError("clsBootStrapTemplate.FormBody", "")
        Return ""
      End Try
    End Get
  End Property
  ''' <summary>
  ''' Three layouts for wrapped content, plain, card or no-Bootstrap, each holding the
  ''' %wrappedcontent% token. FooterBlock(True) keeps the footer text without turning it into a
  ''' link.
  ''' </summary>
  Private ReadOnly Property WrappedBody As String
    Get
      Try
        If Current.WrapNoBootStrap Then
          Return $"<div class=""container"">
				              <div>
                                {Me.CardImage}
                                {TitleBlock}
  				                {Me.HeaderBlock}
                                <div id=""ta_mainDiv"">
  					                %wrappedcontent%
                                </div>
				            </div>
				            {Me.FooterBlock(True)}
			             </div>"
        Else
          If Me.Current.UseContainer Then
            Return $"<div class=""card{Me.BgClass}{Me.TextColorClass} mt-3"">
                              {Me.CardImage}
				              <div class=""card-body"">
                                {TitleBlock}
  				                {Me.HeaderBlock}
                                    <div id=""ta_mainDiv"">
  					                    %wrappedcontent%  
                                    </div>
				               </div>
				                {Me.FooterBlock(True)}
			                </div>"
          Else
            Return $"<div class=""mt-3"">
				              <div>
                                {Me.CardImage}
                                {TitleBlock}
  				                {Me.HeaderBlock}
                                <div id=""ta_mainDiv"">
  					                %wrappedcontent%
                                </div>
				            </div>
				            {Me.FooterBlock(True)}
			             </div>"
          End If
        End If
      Catch
        TGlobals.SystemError("clsBootStrapTemplate.WrappedBody", "")
        Return ""
      End Try
    End Get
  End Property
  ''' <summary>
  ''' Opens the side-pane grid when enabled. A left pane writes the pane column and its content
  ''' before the form column. A right pane opens only the form column here and leaves FormEnd to
  ''' write the pane. The form element opens only when there is something to submit, and FormEnd
  ''' tests the same condition so the tags stay balanced.
  ''' </summary>
  Private ReadOnly Property FormStart As String
    Get
      Dim strFormStart As String = ""
      If Me.Current.SidePane Then
        strFormStart = $"<div class=""container-fluid"">{vbCrLf}<div class=""row"">{vbCrLf}"
        If Me.Current.SidePaneRight Then
          strFormStart &= $"<div class=""col-sm"">{vbCrLf}"
        Else
          ' Example: SidePaneCols 4 gives the pane "col-sm-4", and the form's plain "col-sm"
          ' column takes the remaining width.
          strFormStart &= $"<div class=""col-sm-{Me.Current.SidePaneCols}"">{vbCrLf}"
          strFormStart &= Me.Current.SidePaneContent & vbCrLf
          strFormStart &= "</div>" & vbCrLf
          strFormStart &= $"<div class=""col-sm"">{vbCrLf}"
        End If
      End If
      If Me.Current.SurveyFields.Count = 0 And Not Me.Current.ValidationShowYesNo And Not Me.Current.CaptchaInclude Then
        Return strFormStart
      Else
        strFormStart &= "<form id=""ta_mainForm"" class=""needs-validation"" novalidate>"
        Return strFormStart
      End If
    End Get
  End Property
  ''' <summary>
  ''' Closes what FormStart opened: the form element when one was opened, then the form column, the
  ''' right-hand pane when set, and the row and container.
  ''' </summary>
  Private ReadOnly Property FormEnd As String
    Get
      Dim strReturn As String = "</form>"
      If Me.Current.SurveyFields.Count = 0 And Not Me.Current.ValidationShowYesNo And Not Me.Current.CaptchaInclude Then
        strReturn = ""
      End If
      If Current.SidePane Then
        strReturn &= vbCrLf
        strReturn &= $"</div>{vbCrLf}"
        If Me.Current.SidePaneRight Then
          strReturn &= $"<div class=""col-sm-{Me.Current.SidePaneCols}"">{vbCrLf}"
          strReturn &= Me.Current.SidePaneContent & vbCrLf
          strReturn &= "</div>" & vbCrLf
        End If
        strReturn &= $"</div>{vbCrLf}</div>{vbCrLf}"
      End If
      Return strReturn
    End Get
  End Property
  ''' <summary>
  ''' Wrapper pages without Bootstrap get a plain h2. All other pages get a card-title h5.
  ''' </summary>
  Private ReadOnly Property TitleBlock As String
    Get
      If Me.Current.Title.Length > 0 Then
        If Me.Current.WrapNoBootStrap Then
          Return $"<h2>{Me.Current.Title}</h2>"
        Else
          Return $"<h5 class=""card-title"">{Me.Current.Title}</h5>"
        End If
      Else
        Return ""
      End If
    End Get
  End Property
  ''' <summary>
  ''' Emits the hidden divs that the submit scripts reveal by removing d-none. This means inline
  ''' completed and results divs, or the results modal when ConfirmationModal is set. The error div
  ''' is always present, and validation pages add the not-accepted div. An empty ActionSubmit adds a
  ''' preview note to the error text.
  ''' </summary>
  Private ReadOnly Property ConfirmationsBlock As String
    Get
      Dim sb As New StringBuilder
      If Not Me.Current.ConfirmationModal Then
        sb.AppendLine("<div id=""ta_completedDiv"" class=""alert alert-success d-none"" role=""alert"">")
        sb.AppendLine(Me.Current.Confirmation)
        sb.AppendLine("</div>")
        sb.AppendLine("<div id=""ta_resultsDiv"" class=""card card-body d-none""></div>")
      Else
        sb.AppendLine(Me.ModalResultsDiv)
      End If
      sb.AppendLine("<div id=""ta_errorDiv"" class=""alert alert-danger d-none"" role=""alert"">")
      sb.AppendLine($"The form could not be submitted. {IIf(Me.Current.ActionSubmit.Length = 0, "The preview form cannot be posted locally.", "")}")
      sb.AppendLine("</div>")
      If Me.Current.IsValidation Then
        sb.AppendLine("<div id=""ta_notacceptedDiv"" class=""alert alert-warning d-none"" role=""alert"">")
        sb.AppendLine(Me.Current.ConfirmationNotAccepted)
        sb.AppendLine("</div>")
      End If
      Return sb.ToString
    End Get
  End Property
  ''' <summary>
  ''' Builds the results modal with Bootstrap 5 attributes, switching to role attributes,
  ''' data-dismiss and the older close button for version 4. Both variants contain the ta_resultsDiv
  ''' that PostForm's script fills.
  ''' </summary>
  Private ReadOnly Property ModalResultsDiv As String
    Get
      Dim sb As New StringBuilder
      Dim strTagModal As String = ""
      Dim strTagModalDialog As String = ""
      Dim strDataDismiss As String = "data-bs-dismiss=""modal"""
      Dim strModalClose As String = $"<button type=""button"" class=""btn-close"" {strDataDismiss} aria-label=""Close""></button>"
      If Me.Current.BootStrapVersion = 4 Then
        strTagModal = " role=""dialog"""
        strTagModalDialog = " role=""document"""
        strDataDismiss = "data-dismiss=""modal"""
        strModalClose = $"<button type=""button"" class=""close"" {strDataDismiss} aria-label=""Close""><span aria-hidden=""true"">&times;</span></button>"
      End If
      ' With WaitForResults, the confirmation sits in the modal header with the close button.
      ' Without it, the confirmation is the first modal body, and ta_resultsDiv follows as a
      ' second body.
      If Me.Current.WaitForResults Then
        'with results
        sb.AppendLine($"<div id=""ta_resultsModal"" class=""modal fade"" tabindex=""-1""{strTagModal} aria-hidden=""true"">")
        sb.AppendLine($"  <div class=""modal-dialog modal-dialog-centered modal-dialog-scrollable{ModalSm}""{strTagModalDialog}>")
        sb.AppendLine("    <div class=""modal-content"">")
        sb.AppendLine("      <div class=""modal-header"">")
        sb.AppendLine($"       {Me.Current.Confirmation}")
        sb.AppendLine($"       {strModalClose}")
        sb.AppendLine("      </div>")
        sb.AppendLine("      <div id=""ta_resultsDiv"" class=""modal-body""></div>")
        sb.AppendLine("      <div class=""modal-footer"">")
        sb.AppendLine($"        <button type=""button"" class=""btn {Me.ButtonSecondaryClass}"" {strDataDismiss}>Close</button>")
        sb.AppendLine("      </div>")
        sb.AppendLine("    </div>")
        sb.AppendLine("  </div>")
        sb.AppendLine("</div>")
      Else
        'without results
        sb.AppendLine($"<div id=""ta_resultsModal"" class=""modal fade"" tabindex=""-1""{strTagModal} aria-hidden=""true"">")
        ' In this variant the scrollable class is left out for Bootstrap 4.
        sb.AppendLine($"  <div class=""modal-dialog modal-dialog-centered{IIf(Me.Current.BootStrapVersion <> 4, " modal-dialog-scrollable", "")}{ModalSm}""{strTagModalDialog}>")
        sb.AppendLine("    <div class=""modal-content"">")
        sb.AppendLine("      <div class=""modal-body"">")
        sb.AppendLine($"        {Me.Current.Confirmation}")
        sb.AppendLine("      </div>")
        sb.AppendLine("      <div id=""ta_resultsDiv"" class=""modal-body""></div>")
        sb.AppendLine("      <div class=""modal-footer"">")
        sb.AppendLine($"        <button type=""button"" class=""btn {Me.ButtonSecondaryClass}"" {strDataDismiss}>Close</button>")
        sb.AppendLine("      </div>")
        sb.AppendLine("    </div>")
        sb.AppendLine("  </div>")
        sb.AppendLine("</div>")
      End If
      Return sb.ToString
    End Get
  End Property
  ''' <summary>
  ''' Emits buttons only when the page has something to submit. The submit button is always present
  ''' and uses the success style on validation pages and the primary style otherwise. The not-accept
  ''' button appears only on validation pages, and Reset only with more than one survey field.
  ''' Disabled pages mark submit and not-accept as disabled.
  ''' </summary>
  Private ReadOnly Property ButtonBlock As String
    Get
      If Me.Current.ValidationShowYesNo Or Me.Current.SurveyFields.Count > 0 Then
        'survey fields or the validation requires buttons
        Dim strDisabled As String = ""
        If Not Me.Current.Enabled Then strDisabled = " disabled"
        Dim strAlign As String = ""
        ' Right alignment uses text-end in Bootstrap 5 and text-right in version 4, which is the
        ' same utility under each version's name.
        Select Case Me.Current.ButtonAlignment
          Case 1 'right
            If Me.Current.BootStrapVersion = 5 Then
              strAlign = " text-end"
            Else
              strAlign = " text-right"
            End If
          Case 2 'center
            strAlign = " text-center"
        End Select
        Dim strTop As String = "4"
        ' The top margin is smaller when the captcha widget sits directly above the buttons.
        If Me.Current.CaptchaInclude Then strTop = "2"
        Dim sb As New StringBuilder
        sb.AppendLine($"<div id=""ta_buttons"" class=""mt-{strTop} mb-3{strAlign}"">")
        Dim strSubmit As String = $"<button id=""ta_submitButton"" type=""submit"" class=""btn {IIf(Me.Current.IsValidation, Me.ButtonSuccessClass, Me.ButtonPrimaryClass)}"" style= ""min-width:80px;""{strDisabled}>{Me.Current.ButtonSubmitText}</button>"
        Dim strReset As String = $"<button id=""ta_resetButton"" type=""reset"" class=""btn {Me.ButtonSecondaryClass} ml-1"" style=""min-width:80px;"">Reset</button>"
        Dim strNotAccept As String = $"<button id=""ta_notacceptButton"" type=""button"" class=""btn {BtnSm} btn-warning ml-1"" style=""min-width:80px;""{strDisabled}>{Me.Current.ButtonCancelText}</button>"
        If Me.Current.IsValidation Then
          sb.AppendLine(strSubmit)
          sb.AppendLine(strNotAccept)
          If Me.Current.SurveyFields.Count > 1 Then sb.AppendLine(strReset)
        Else
          sb.AppendLine(strSubmit)
          If Me.Current.SurveyFields.Count > 1 Then sb.AppendLine(strReset)
        End If
        sb.AppendLine("</div>")
        Return sb.ToString
      Else
        Return ""
      End If
    End Get
  End Property
  ''' <summary>
  ''' The Bootstrap variant carries the id ta_header, which HideForm hides after a successful post.
  ''' The non-Bootstrap variant has no id.
  ''' </summary>
  Private ReadOnly Property HeaderBlock As String
    Get
      If Not String.IsNullOrEmpty(Me.Current.Header) Then
        Dim sb As New StringBuilder
        If Me.Current.WrapNoBootStrap Then
          sb.AppendLine($"<div class=""header"">")
          sb.AppendLine($"<p>{Me.Current.Header}</p>")
          sb.AppendLine("</div>")
        Else
          sb.AppendLine($"<div id=""ta_header"" class=""card-text"">")
          sb.AppendLine($"<p>{Me.Current.Header}</p>")
          sb.AppendLine("</div>")
        End If
        Return sb.ToString
      Else
        Return ""
      End If
    End Get
  End Property
  ''' <summary>
  ''' A footer containing the credit name checked below becomes a link whose source parameter is
  ''' webchat or webform, unless NoLink is passed, as wrapped pages do. Other footers are written as
  ''' they are, already encoded by the constructor.
  ''' </summary>
  Private ReadOnly Property FooterBlock(Optional ByVal NoLink As Boolean = False) As String
    Get
      If Me.Current.Footer.Length > 0 Then
        Dim strFooter As String
        If Me.Current.Footer.Contains("ThinkAutomation") And Not NoLink Then
          strFooter = $"<a class=""small text-body text-opacity-50 text-decoration-none fw-semibold"" style=""font-size:9pt;"" tabindex=""-1"" href=""https://www.vendor.example?source={IIf(Me.Current.IsChat, "webchat", "webform")}"" target=""_blank"" rel=""nofollow"">{Me.Current.Footer}</a>"
        Else
          strFooter = Me.Current.Footer
        End If
        If Me.Current.WrapNoBootStrap Then
          Return $"<div class=""footer"" aria-hidden=""true"">{strFooter}</div>"
        Else
          Return $"<div class=""{IIf(Me.Current.UseContainer, "card-footer ", "")}text-center pt-2"" aria-hidden=""true"">{strFooter}</div>"
        End If
      Else
        Return ""
      End If
    End Get
  End Property
  ''' <summary>
  ''' The reCAPTCHA script, which renders the g-recaptcha div, is included only when captcha
  ''' survived the constructor's checks.
  ''' </summary>
  Private ReadOnly Property GoogleReCaptchaScript As String
    Get
      If Me.Current.CaptchaInclude Then
        Return "<script src=""https://www.google.com/recaptcha/api.js""></script>"
      Else
        Return ""
      End If
    End Get
  End Property
  ''' <summary>
  ''' Renders the reCAPTCHA widget with the site key, a hidden input carrying the not-completed
  ''' message, and the ta_recaptchaAlert that validateCaptcha shows. On Bootstrap 5 the widget
  ''' follows the button alignment through flex classes.
  ''' </summary>
  Private ReadOnly Property GoogleReCaptchaButton() As String
    Get
      If Me.Current.CaptchaInclude Then
        Dim strPosition As String = ""
        If Me.Current.BootStrapVersion = 5 Then
          Select Case Me.Current.ButtonAlignment
            Case 1 'right
              strPosition = "d-flex justify-content-end"
            Case 2 'center
              strPosition = "d-flex justify-content-center"
          End Select
        End If
        Dim sb As New StringBuilder
        sb.AppendLine($"<div class=""{strPosition}"">")
        sb.AppendLine($"  <div class=""{Me.FormGroup}"">")
        sb.AppendLine($"   <div class=""g-recaptcha"" data-sitekey=""{Me.Current.CaptchaSiteKey}""></div>")
        sb.AppendLine($"   <input class=""form-control d-none"" data-recaptcha=""true"" data-error=""{Me.Current.CaptchaNotCompletedMessage}"" id=""ta_recaptchaInput"" name=""ta_recaptchaInput"">")
        sb.AppendLine("  </div>")
        sb.AppendLine("</div>")
        sb.AppendLine($"<div id=""ta_recaptchaAlert"" class=""alert alert-warning small p-2 d-none"" role=""alert"">{Me.Current.CaptchaNotCompletedMessage}</div>")
        Return sb.ToString
      Else
        Return ""
      End If
    End Get
  End Property
  ''' <summary>
  ''' Chooses the page's submission script. A disabled page gets none. A validation page without
  ''' accept buttons posts its acceptance on load. Otherwise the script defines formSubmit through
  ''' PostForm and a submit handler that runs browser validation and the optional upload and captcha
  ''' checks, then disables the button, shows a spinner and calls formSubmit. Validation pages also
  ''' get the not-accept script.
  ''' </summary>
  Private ReadOnly Property SubmitScript() As String
    Get
      If Not Me.Current.Enabled Then
        Return ""
      ElseIf Me.Current.IsValidation And Not Me.Current.ValidationShowYesNo Then
        Return Me.AcceptOnLoadScript
      Else
        Dim strHideFormAndShowResults As String = ""
        Dim strHideFormAndShowError As String = Me.HideForm(True)
        ' On success, the browser goes to Redirect when it is set. Otherwise HideForm hides or
        ' resets the form and reveals the confirmation. Errors always go through HideForm(True).
        If Me.Current.Redirect.Length > 0 Then
          strHideFormAndShowResults = $"window.location.href= ""{Me.Current.Redirect}"";"
        Else
          strHideFormAndShowResults &= Me.HideForm
        End If
        Dim sb As New StringBuilder
        sb.AppendLine("<script>")
        sb.AppendLine(Me.PostForm(Me.Current.ActionSubmit, strHideFormAndShowResults, strHideFormAndShowError, "formSubmit"))
        If Me.Current.SurveyFieldsHasFileUpload Then sb.Append(Me.ValidateUploadsScript)
        sb.AppendLine("$(document).ready(function () {")
        ' grecaptcha.getResponse returns an empty string until the user completes the challenge.
        ' An empty response shows the alert and stops; otherwise the spinner-and-submit code runs
        ' from inside this function.
        If Me.Current.CaptchaInclude Then
          sb.AppendLine("  function validateCaptcha() {")
          sb.AppendLine("    var response = grecaptcha.getResponse()")
          sb.AppendLine("    if (response.length === 0) {")
          sb.AppendLine($"      {Me.ShowHideCaptchaAlert(True)}")
          sb.AppendLine("      return false")
          sb.AppendLine("    } else {")
          sb.AppendLine($"      {Me.ShowHideCaptchaAlert(False)}")
          sb.Append(Me.AddButtonSpinnerAndSubmit)
          sb.AppendLine("      return true")
          sb.AppendLine("    }")
          sb.AppendLine("  }")
        End If
        sb.AppendLine("  $(""#ta_mainForm"").submit(function (e) {")
        ' preventDefault stops the browser's own post so that formSubmit's ajax call does the
        ' sending. was-validated makes Bootstrap show the invalid styles on failing inputs.
        sb.AppendLine("    e.preventDefault()")
        ' TinyMCE keeps its content in the editor, so triggerSave copies it back into the
        ' textareas before validation and serialisation.
        If Me.TinyMCEUsed Then sb.AppendLine("    tinyMCE.triggerSave();")
        sb.AppendLine("    const form = $(""#ta_mainForm"")[0]")
        sb.AppendLine("    const isValid = form.checkValidity()")
        sb.AppendLine("    if (isValid === false) { e.stopPropagation() }")
        sb.AppendLine("    form.classList.add(""was-validated"")")
        sb.AppendLine("    if (isValid === true) {")
        If Me.Current.SurveyFieldsHasFileUpload And Not Me.Current.IsValidation Then sb.AppendLine("      if (validateUploads() === false) { return false }")
        If Me.Current.CaptchaInclude Then
          sb.AppendLine("    validateCaptcha();")
        Else
          sb.Append(Me.AddButtonSpinnerAndSubmit)
        End If
        sb.AppendLine("    }")
        sb.AppendLine("  });")
        ' Closing the results modal reloads the page, giving a fresh form.
        If Me.Current.ConfirmationModal Then
          sb.AppendLine("  $(""#ta_resultsModal"").on(""hidden.bs.modal"", function () { location.reload() })")
        End If
        sb.AppendLine("});")
        sb.AppendLine("</script>")
        If Me.Current.IsValidation Then
          Dim sb2 As New StringBuilder
          sb2.AppendLine(sb.ToString)
          sb2.AppendLine(Me.NotAcceptScript)
          Return sb2.ToString
        Else
          Return sb.ToString
        End If
      End If
    End Get
  End Property
  ''' <summary>
  ''' Writes validateUploads, which calls one generated validateFile_&lt;FieldName&gt; function per
  ''' file field and fails at the first that returns false, with those functions appended after it.
  ''' Field names go unescaped into JavaScript identifiers and jQuery id selectors, so they must be
  ''' valid in both.
  ''' </summary>
  Private ReadOnly Property ValidateUploadsScript As String
    Get
      If Me.Current.IsValidation Or Not Me.Current.SurveyFieldsHasFileUpload Then
        Return ""
      Else
        Dim sb As New StringBuilder
        sb.AppendLine("function validateUploads() {")
        Dim sbBody As New StringBuilder
        For Each SurveyField As clsActionValidationSurveyField In Me.Current.SurveyFields
          If SurveyField.FieldType.ToLower = "file" Then
            sbBody.AppendLine(Me.ValidateUploadScript(SurveyField))
            sb.AppendLine($"  if (validateFile_{SurveyField.FieldName}() === false) {{return false}}")
          End If
        Next
        sb.AppendLine("  return true;")
        sb.AppendLine("}")
        sb.Append(sbBody.ToString)
        Return sb.ToString
      End If
    End Get
  End Property
  ''' <summary>
  ''' The field's Mask holds the allowed extensions, converted to content types, and Length is the
  ''' maximum size in bytes for each selected file. An empty type list allows any type. For example,
  ''' Length 1048576 marks a 2,000,000-byte file is-invalid. A Length of 0 rejects every non-empty
  ''' file.
  ''' </summary>
  Private ReadOnly Property ValidateUploadScript(ThisField As clsActionValidationSurveyField) As String
    Get
      Dim sb As New StringBuilder
      Dim lstFileTypes As List(Of String) = ThisField.Mask.ContentTypesForExtensions
      Dim strFileType As String
      Dim sbTypeList As New StringBuilder
      For Each FileType As String In lstFileTypes
        strFileType = FileType
        If sbTypeList.Length > 0 Then sbTypeList.Append(",")
        sbTypeList.Append($"'{strFileType}'")
      Next
      Dim strField As String = "$('#" & ThisField.FieldName & "')"
      sb.AppendLine($"function validateFile_{ThisField.FieldName}() {{")
      sb.AppendLine($"  const fileTypes = [{sbTypeList}]")
      sb.AppendLine($"  const fileSize = {ThisField.Length}")
      sb.AppendLine($"  const files = {strField}.prop('files')")
      sb.AppendLine("  if (files.length > 0) {")
      sb.AppendLine("    for (const file of files) {")
      sb.AppendLine("      if (fileTypes.length > 0 && !fileTypes.includes(file.type)) {")
      sb.AppendLine($"        {strField}.addClass('is-invalid')")
      sb.AppendLine("        return false")
      sb.AppendLine("      } else {")
      sb.AppendLine("        if (file.size > fileSize) {")
      sb.AppendLine($"          {strField}.addClass('is-invalid')")
      sb.AppendLine("          return false")
      sb.AppendLine("        }")
      sb.AppendLine("      }")
      sb.AppendLine("    }")
      sb.AppendLine("  }")
      sb.AppendLine($"  {strField}.removeClass('is-invalid')")
      sb.AppendLine("  return true")
      sb.AppendLine("}")
      Return sb.ToString
    End Get
  End Property
  ''' <summary>
  ''' The button is disabled so it cannot be clicked again. formSubmit posts synchronously (async:
  ''' false) and blocks the page while it runs, so the 200 ms delay lets the spinner appear first.
  ''' </summary>
  Private ReadOnly Property AddButtonSpinnerAndSubmit() As String
    Get
      Dim sb As New StringBuilder
      sb.AppendLine("      $(""#ta_submitButton"").prop(""disabled"", true)")
      sb.AppendLine("      $(""#ta_submitButton"").html(""<span class='spinner-border spinner-border-sm' role='status' aria-hidden='true'></span>"")")
      sb.AppendLine("      setTimeout(formSubmit,200)")
      Return sb.ToString
    End Get
  End Property
  ''' <summary>
  ''' Used for validation pages without buttons: the post runs on page load, and the outcome only
  ''' reveals the completed or error div, leaving the page otherwise as it is.
  ''' </summary>
  Private ReadOnly Property AcceptOnLoadScript() As String
    Get
      Dim sb As New StringBuilder
      sb.AppendLine("<script>")
      sb.AppendLine(Me.PostForm(Me.Current.ActionSubmit, Me.ShowCompletedDiv, Me.ShowErrorDiv))
      sb.AppendLine("$(document).ready(function(){")
      sb.AppendLine("  formSubmit()")
      sb.AppendLine("});")
      sb.AppendLine("</script>")
      Return sb.ToString
    End Get
  End Property
  ''' <summary>
  ''' Defines formNotAccept, which posts to ActionCancel and, on success, hides the form and shows
  ''' the not-accepted div. It is bound to the not-accept button's click.
  ''' </summary>
  Private ReadOnly Property NotAcceptScript() As String
    Get
      Dim strHideFormAndShowNotAccepted As String = Me.HideForm(False, True)
      Dim strHideFormAndShowError As String = Me.HideForm(True)
      Dim sb As New StringBuilder
      sb.AppendLine("<script>")
      sb.AppendLine(PostForm(Me.Current.ActionCancel, strHideFormAndShowNotAccepted, strHideFormAndShowError, "formNotAccept"))
      sb.AppendLine("$(document).ready(function () {")
      sb.AppendLine("  $(""#ta_notacceptButton"").click( function(e) {")
      sb.AppendLine("    e.preventDefault()")
      sb.AppendLine("    formNotAccept()")
      sb.AppendLine("  });")
      sb.AppendLine("});")
      sb.AppendLine("</script>")
      Return sb.ToString
    End Get
  End Property
  ''' <summary>
  ''' Builds a named function that posts synchronously to Url with jQuery ajax. Without upload
  ''' fields, the data is the serialised form; with them, it is multipart FormData sent unprocessed.
  ''' On success, SubmitFunc runs, and non-validation pages that wait for results or use a modal
  ''' also write the response into ta_resultsDiv. On failure, ErrorFunc runs and textStatus is
  ''' always written.
  ''' </summary>
  Private ReadOnly Property PostForm(Url As String, SubmitFunc As String, ErrorFunc As String, Optional FunctionName As String = "formSubmit") As String
    Get
      Dim sb As New StringBuilder
      If Current.IsPreview Then
        If Url.Length > 0 Then
          sb.AppendLine("// Using local URL For preview.")
        Else
          sb.AppendLine("// URL Is blank For preview.")
        End If
      End If
      Dim blnUseFormData As Boolean = Me.Current.SurveyFieldsHasFileUpload
      sb.AppendLine($"function {FunctionName}(){{")
      If blnUseFormData Then
        sb.AppendLine("  const form = $(""#ta_mainForm"")[0]")
        sb.AppendLine("  const formContent = new FormData(form)")
      End If
      sb.AppendLine("  $.ajax({")
      sb.AppendLine("    type: ""post"",")
      sb.AppendLine("    url: ""%url%"",")
      sb.AppendLine("    async: false,")
      If Not blnUseFormData Then
        sb.AppendLine($"    data: {Me.FormSerialize}")
      Else
        sb.AppendLine("    cache: false,")
        sb.AppendLine("    contentType: false,")
        sb.AppendLine("    processData: false,")
        sb.AppendLine("    data: formContent")
      End If
      sb.AppendLine("  })")
      sb.AppendLine("  .done(function(response) {%submitfunc%} )")
      sb.AppendLine("  .fail(function(xhr, textStatus, errorThrown) {%errorfunc%});")
      sb.AppendLine("}")
      Dim strFunctionTemplate As String = sb.ToString
      ' The response is inserted as HTML while the error status uses text(), so only server output
      ' is interpreted as markup.
      Dim strResultsBody As String = "$(""#ta_resultsDiv"").html(response);" & Me.ShowResultsDiv
      Dim strErrorBody As String = "$(""#ta_resultsDiv"").text(textStatus);" & Me.ShowResultsDiv
      If Not Me.Current.IsValidation AndAlso (Me.Current.WaitForResults Or Me.Current.ConfirmationModal) Then
        SubmitFunc &= strResultsBody
      End If
      ErrorFunc &= strErrorBody


      ' %url% is replaced before the two bodies, so any "%url%" text inside the submit or error
      ' script is left as it is.
      Return strFunctionTemplate.Replace("%url%", Url).Replace("%submitfunc%", SubmitFunc).Replace("%errorfunc%", ErrorFunc)
    End Get
  End Property
  Private ReadOnly Property FormSerialize As String
    Get
      ' A validation page with no fields has no inputs worth serialising, so it posts the fixed
      ' body "accept=true".
      If Me.Current.IsValidation And Me.Current.SurveyFields.Count = 0 Then
        Return """accept=true"""
      Else
        Return "$(""#ta_mainForm"").serialize()"
      End If
    End Get
  End Property
  ''' <summary>
  ''' Builds the script run after a response. Unless ConfirmationKeepForm is set, it hides the form,
  ''' header and buttons, or only the buttons when a modal shows the result. With
  ''' ConfirmationKeepForm set, it restores the submit button's label and enabled state and resets
  ''' the captcha. It then reveals the error, not-accepted or completed div, and ShowError takes
  ''' precedence over ShowNotAccepted.
  ''' </summary>
  Private ReadOnly Property HideForm(Optional ByVal ShowError As Boolean = False, Optional ByVal ShowNotAccepted As Boolean = False) As String
    Get
      Dim strHide As String
      If Not Me.Current.ConfirmationKeepForm Then
        If Not Me.Current.ConfirmationModal Then
          strHide = "$(""#ta_mainForm"").addClass(""d-none"");$(""#ta_header"").addClass(""d-none"");$(""#ta_buttons"").addClass(""d-none"");"
        Else
          strHide = "$(""#ta_buttons"").addClass(""d-none"");"
        End If
      Else
        'keep the form: just re-enable the submit button
        strHide = $"$(""#ta_submitButton"").prop(""disabled"", false);$(""#ta_submitButton"").html(""{Me.Current.ButtonSubmitText}"");"
        If Me.Current.CaptchaInclude Then
          strHide &= "grecaptcha.reset();" & Me.ShowHideCaptchaAlert(False)
        End If
      End If
      If Not ShowError Then
        If Not ShowNotAccepted Then
          strHide &= Me.ShowCompletedDiv
        Else
          strHide &= $"$(""#ta_notacceptedDiv"").removeClass(""d-none"");"
        End If
      Else
        strHide &= Me.ShowErrorDiv
      End If
      Return strHide
    End Get
  End Property
  Private ReadOnly Property ShowHideCaptchaAlert(ByVal Show As Boolean) As String
    Get
      If Not Show Then
        Return $"$(""#ta_recaptchaAlert"").addClass(""d-none"");"
      Else
        Return $"$(""#ta_recaptchaAlert"").removeClass(""d-none"");"
      End If
    End Get
  End Property
  ''' <summary>
  ''' With a modal, the confirmation is already inside the modal, so no inline div is revealed.
  ''' </summary>
  Private ReadOnly Property ShowCompletedDiv As String
    Get
      If Not Me.Current.ConfirmationModal Then
        Return $"$(""#ta_completedDiv"").removeClass(""d-none"");"
      Else
        Return ""
      End If
    End Get
  End Property
  ''' <summary>
  ''' Inline mode reveals the results div and re-hides any earlier error. Modal mode opens
  ''' ta_resultsModal through Bootstrap's modal plugin.
  ''' </summary>
  Private ReadOnly Property ShowResultsDiv As String
    Get
      If Not Me.Current.ConfirmationModal Then
        Return $"$(""#ta_resultsDiv"").removeClass(""d-none"");$(""#ta_errorDiv"").addClass(""d-none"");"
      Else
        Return $"$(""#ta_resultsModal"").modal(""show"");"
      End If
    End Get
  End Property
  Private ReadOnly Property ShowErrorDiv As String
    Get
      Return $"$(""#ta_errorDiv"").removeClass(""d-none"");"
    End Get
  End Property
  ''' <summary>
  ''' Replaces the submit button's content with the Spinner markup below.
  ''' </summary>
  Private ReadOnly Property ShowSpinner As String
    Get
      Return $"$(""#ta_submitButton"").html(""{Me.Spinner}"");"
    End Get
  End Property
  Private ReadOnly Property HideSpinner As String
    Get
      Return ""
    End Get
  End Property
  Private ReadOnly Property Spinner As String
    Get
      Return "<span class='spinner-border spinner-border-sm' role='status'></span>"
    End Get
  End Property
  ''' <summary>
  ''' Adds an external include script only when the form requests it and the integration settings
  ''' provide a server and a domain. The p parameter is the gateway host plus "form" or "validate"
  ''' for untitled pages, or "form/" followed by the URL-encoded, already HTML-encoded title. The
  ''' server's scheme is stripped and https forced. Any error drops the tag.
  ''' </summary>
  Private ReadOnly Property WhosOnTag As String
    Get
      Try
        If Me.Current.WhosOnInclude = False Then Return ""
        If Not TGlobals.LocalSettings.Settings.WhosOnIntegration Then Return ""
        If TGlobals.LocalSettings.Settings.WhosOnServer.Length = 0 Or TGlobals.LocalSettings.Settings.WhosOnDomain.Length = 0 Then Return ""
        Dim strTitle As String = Current.Title.URLEncode
        If String.IsNullOrEmpty(Current.Title) Then
          If Not Current.IsValidation Then
            strTitle = $"{TGlobals.LocalSettings.Settings.GatewayHTTPHost.AppendForwardSlashIfMissing}form"
          Else
            strTitle = $"{TGlobals.LocalSettings.Settings.GatewayHTTPHost.AppendForwardSlashIfMissing}validate"
          End If
        Else
          strTitle = $"{TGlobals.LocalSettings.Settings.GatewayHTTPHost.AppendForwardSlashIfMissing}form/{Current.Title.URLEncode}"
        End If
        Dim strServer As String = TGlobals.LocalSettings.Settings.WhosOnServer
        strServer = strServer.TrimStartIfEqualTo("https://")
        strServer = strServer.TrimStartIfEqualTo("http://")
        Dim strURL As String = $"https://{strServer.AppendForwardSlashIfMissing}include.js?domain={TGlobals.LocalSettings.Settings.WhosOnDomain}&p={strTitle}"
        Dim sb As New StringBuilder
        sb.AppendLine("<!-- Embedded WhosOn Start -->")
        sb.AppendLine($"<script type='text/javascript' src='{strURL}'></script>")
        sb.AppendLine("<script type='text/javascript'>")
        ' When the button is not wanted, sWOResponse is blanked before sWOTrackPage is called, if
        ' that function exists.
        If Not Me.Current.WhosOnShowButton Then sb.AppendLine("sWOResponse='';")
        sb.AppendLine("if(sWOTrackPage)sWOTrackPage();")
        sb.AppendLine("</script>")
        sb.AppendLine("<!-- Embedded WhosOn End -->")
        Return sb.ToString
      Catch
        Return ""
      End Try
    End Get
  End Property
  ''' <summary>
  ''' Custom HTML is added raw at the end of the body. A null CustomHTML throws inside Trim, and the
  ''' catch returns an empty string.
  ''' </summary>
  Private ReadOnly Property CustomFooter As String
    Get
      Try
        If String.IsNullOrEmpty(Me.Current.CustomHTML.Trim) Then Return ""
        Return $"{Me.Current.CustomHTML.Trim}{vbCrLf}"
      Catch
        Return ""
      End Try
    End Get
  End Property
  ''' <summary>
  ''' Reads webformtemplatelogin.html from the application root and fills its tokens
  ''' case-insensitively. A missing or empty file gives no login form.
  ''' </summary>
  Private ReadOnly Property LoginForm As String
    Get
      If Not Me.Current.RequireLogin Then Return ""
      Dim strTemplate As String = $"{TGlobals.LocalSettings.ApplicationRoot}webformtemplatelogin.html".ReadFileToString
      If strTemplate.Length = 0 Then Return ""
      strTemplate = strTemplate.ReplaceCaseInsensitive("%solutionid%", Me.Current.LoginSolutionId)
      strTemplate = strTemplate.ReplaceCaseInsensitive("%title%", Me.Current.Title)
      strTemplate = strTemplate.ReplaceCaseInsensitive("%loginurl%", Me.Current.LoginPostURL)
      Return strTemplate

    End Get
  End Property
  Private ReadOnly Property PopulateFieldsScript() As String
    Get
      Try
        Dim sb As New StringBuilder
        sb.AppendLine("<script type='text/javascript'>")
        sb.AppendLine("var queryDict = {};")
        sb.AppendLine("location.search.substr(1).split(""&"").forEach(function(item) {queryDict[item.split(""="")[0]] = item.split(""="")[1]})")
        sb.AppendLine("for (var prop in queryDict) {")
        sb.AppendLine("  if (prop.indexOf(""x-"") == 0) {")
        sb.AppendLine("    var element = document.getElementById(prop.replace(""x-"", """"));")
        sb.AppendLine("    var value = queryDict[prop];")
        sb.AppendLine("    if (element) { ")
        sb.AppendLine("      if (element.nodeName == ""P"") {")
        sb.AppendLine("        element.textContent = decodeURIComponent(value);")
        sb.AppendLine("      } else {")
        sb.AppendLine("        switch(element.type) {")
        sb.AppendLine("          case ""checkbox"":")
        sb.AppendLine("            element.checked = (value.toLowerCase() == ""on"" || value.toLowerCase() == ""yes"" || value.toLowerCase() == ""true"")")
        sb.AppendLine("            break;")
        sb.AppendLine("          default:")
        sb.AppendLine("            element.value = decodeURIComponent(value);")
        sb.AppendLine("        }")
        sb.AppendLine("      }")
        sb.AppendLine("    }")
        sb.AppendLine("  }")
        sb.AppendLine("}")
        sb.AppendLine("</script>")

        Return sb.ToString
      Catch
        Return ""
      End Try
    End Get
  End Property
  ''' <summary>
  ''' When any field has a visibility table, one change handler on the whole form re-evaluates every
  ''' field's conditions whenever any input changes.
  ''' </summary>
  Private ReadOnly Property VisibilityScript() As String
    Get
      Try
        Dim blnFound As Boolean = False
        For Each SurveyField As clsActionValidationSurveyField In Me.Current.SurveyFields
          If Not String.IsNullOrEmpty(SurveyField.VisibilityTable) Then
            blnFound = True
            Exit For
          End If
        Next
        If Not blnFound Then Return ""
        Dim sb As New StringBuilder
        sb.AppendLine("<script type='text/javascript'>")
        sb.AppendLine("$(""#ta_mainForm"").change(function(){")
        For Each SurveyField As clsActionValidationSurveyField In Me.Current.SurveyFields
          If SurveyField.VisibilityTable.Length > 0 Then
            sb.Append(Me.VisibilityChangeJavaScript(SurveyField))
          End If
        Next
        sb.AppendLine("});")
        sb.AppendLine("</script>")
        Return sb.ToString
      Catch
        Return ""
      End Try
    End Get
  End Property
  ''' <summary>
  ''' Turns a field's FieldName|Is|Value|AndOr rows into one if statement that shows this field's
  ''' _fg wrapper when the conditions hold and hides it otherwise, or the reverse when
  ''' VisibilityConditional is false. Rows naming a field that Current(strField) cannot find are
  ''' skipped.
  ''' </summary>
  Private ReadOnly Property VisibilityChangeJavaScript(ThisField As clsActionValidationSurveyField) As String
    Get
      Try
        If String.IsNullOrEmpty(ThisField.VisibilityTable) Then Return ""
        Dim tdVis As New clsTableData("", "")

        Dim strField As String
        Dim strOperator As String
        Dim strTest As String
        Dim strJoin As String
        tdVis.FormatString = "FieldName|Is|Value|AndOr"
        tdVis.TableString = ThisField.VisibilityTable
        Dim iNumberOfRows As Integer = tdVis.RowCount
        If iNumberOfRows = 0 Then Return ""
        Dim strPositiveJS As String
        Dim strNegativeJS As String
        If ThisField.VisibilityConditional Then
          strPositiveJS = $"$(""#{ThisField.FieldName}_fg"").show();"
          strNegativeJS = $"$(""#{ThisField.FieldName}_fg"").hide();"
        Else
          strPositiveJS = $"$(""#{ThisField.FieldName}_fg"").hide();"
          strNegativeJS = $"$(""#{ThisField.FieldName}_fg"").show();"
        End If
        Dim sb As New StringBuilder
        Dim iActualRow As Integer = 0
        For i As Integer = 0 To iNumberOfRows - 1
          strField = tdVis.RowColString(i, 0).Trim
          strOperator = tdVis.RowColString(i, 1).Trim
          strTest = tdVis.RowColString(i, 2).Trim
          strJoin = tdVis.RowColString(i, 3).Trim
          Dim ThisCheck As clsActionValidationSurveyField = Me.Current(strField)
          If ThisCheck IsNot Nothing Then
            ' Numeric types compare unquoted. Booleans normalise the test to true or false and
            ' compare the checked state. Every other type quotes the test value as a string.
            Select Case ThisCheck.FieldType.ToLower
              Case "number", "decimal", "currency", "range"
                'ok
              Case "boolean"
                strTest = strTest.ToLower
                Select Case strTest.ToLower
                  Case "true", "on", "yes", "1", "checked"
                    strTest = "true"
                  Case Else
                    strTest = "false"
                End Select
              Case Else 'quote it
                strTest = $"""{strTest}"""
            End Select
            ' The AndOr cell joins its row to the previous one. For example, rows (Country,=,UK,)
            ' and (Age,>,17,and), where Age is a number, give: if($("#Country").val() == "UK" &&
            ' $("#Age").val() > 17).
            Select Case strJoin.ToLower
              Case "and", "" : strJoin = " && "
              Case "or" : strJoin = " || "
              Case Else : strJoin = ""
            End Select
            ' "=" or empty becomes "==" and "<>" becomes "!=". Other operators such as ">" pass
            ' through unchanged.
            Select Case strOperator
              Case "=", ""
                strOperator = "=="
              Case "<>"
                strOperator = "!="
            End Select
            If strField.Length > 0 Then
              iActualRow += 1
              If sb.Length = 0 Then
                sb.Append("  if(")
              Else
                If iActualRow > 1 Then sb.Append($"{strJoin}")
              End If
              If ThisCheck.FieldType.ToLower = "boolean" Then
                sb.Append($"$(""#{strField}"").prop(""checked"") {strOperator} {strTest}")
              Else
                ' Button-group and radio lists have no single element with the field's id holding
                ' the value, so the checked radio with that name is read instead.
                If ThisCheck.Validate And ThisCheck.ValidateList.Length > 0 And ThisCheck.ValidateListType > 0 Then
                  sb.Append($"$(""input[name='{ThisCheck.FieldName}']:checked"").val() {strOperator} {strTest}")
                Else
                  sb.Append($"$(""#{strField}"").val() {strOperator} {strTest}")
                End If
              End If
            End If
          End If
        Next
        If sb.Length > 0 Then
          sb.Append(")")
          sb.AppendLine($" {{{strPositiveJS}}} else {{{strNegativeJS}}}")
        End If
        Return sb.ToString
      Catch
        Return ""
      End Try
    End Get
  End Property
  ''' <summary>
  ''' True when any field type contains "html", such as "html editor". This gates the TinyMCE
  ''' include, its init script and triggerSave in SubmitScript.
  ''' </summary>
  Private ReadOnly Property TinyMCEUsed As Boolean
    Get
      Try
        For Each SurveyField As clsActionValidationSurveyField In Me.Current.SurveyFields
          If SurveyField.FieldType.ToLower.Contains("html") Then
            Return True
          End If
        Next
        Return False
      Catch
        Return False
      End Try
    End Get
  End Property
  Private ReadOnly Property TinyMCEInclude As String
    Get
      If Me.TinyMCEUsed Then
        Return "<script src=""https://cdn.tiny.cloud/1/YOUR_TINYMCE_API_KEY/tinymce/6/tinymce.min.js"" referrerpolicy=""origin""></script>"
      Else
        Return ""
      End If
    End Get
  End Property
  ''' <summary>
  ''' Comma-separated names of the HTML editor fields, in survey order.
  ''' </summary>
  Private ReadOnly Property TinyMCEElements As String
    Get
      Dim strReturn As String = ""
      For Each SurveyField As clsActionValidationSurveyField In Me.Current.SurveyFields
        If SurveyField.FieldType.ToLower.Contains("html") Then
          If strReturn.Length > 0 Then strReturn &= ","
          strReturn &= $"{SurveyField.FieldName}"
        End If
      Next
      Return strReturn
    End Get
  End Property
  ''' <summary>
  ''' Initialises TinyMCE on every textarea with class mceEditor, which FormField gives to HTML
  ''' editor fields. Only the exact skin "Dark" switches to the dark editor skin and content CSS.
  ''' </summary>
  Private ReadOnly Property TinyMCEScript As String
    Get
      If Me.TinyMCEUsed Then
        Dim sb As New StringBuilder
        sb.AppendLine("<script>")
        Dim strMceColors As String
        If Me.Current.Skin = "Dark" Then
          sb.AppendLine("const useDarkMode = true;")
          strMceColors = "{ font-family:Helvetica,Arial,sans-serif; font-size:16px; background-color:#222222; }"
        Else
          sb.AppendLine("const useDarkMode = false;")
          strMceColors = "{ font-family:Helvetica,Arial,sans-serif; font-size:16px }"
        End If
        sb.AppendLine("tinymce.init({")
        sb.AppendLine("  selector: '.mceEditor',")
        sb.AppendLine("  plugins: 'preview importcss searchreplace autolink directionality code visualblocks visualchars image link media codesample table charmap pagebreak nonbreaking anchor insertdatetime advlist lists wordcount help charmap quickbars emoticons',")
        sb.AppendLine("  editimage_cors_hosts: ['picsum.photos'],")
        sb.AppendLine("  menubar: 'file edit view insert format tools table',")
        sb.AppendLine("  toolbar: 'undo redo | bold italic underline | forecolor backcolor | fontfamily fontsize blocks | alignleft aligncenter alignright alignjustify | outdent indent | numlist bullist | charmap emoticons | image media link',")
        sb.AppendLine("  image_advtab: true,")
        sb.AppendLine("  importcss_append: true,")
        sb.AppendLine("  image_caption: true,")
        sb.AppendLine("  quickbars_selection_toolbar: 'bold italic | quicklink h2 h3 blockquote quickimage quicktable',")
        sb.AppendLine("  quickbars_insert_toolbar: false,")
        sb.AppendLine("  noneditable_class: 'mceNonEditable',")
        sb.AppendLine("  toolbar_mode: 'sliding',")
        sb.AppendLine("  statusbar: false,")
        sb.AppendLine("  skin: useDarkMode ? 'oxide-dark' : 'oxide',")
        sb.AppendLine("  content_css: useDarkMode ? 'dark' : 'default',")
        sb.AppendLine($"  content_style: 'body {strMceColors}'")
        sb.AppendLine("});")
        sb.AppendLine("</script>")
        Return sb.ToString

      Else
        Return ""
      End If
    End Get
  End Property
  ''' <summary>
  ''' True only when a field type is exactly "rating", which loads the star rating plugin's scripts
  ''' and styles.
  ''' </summary>
  Private ReadOnly Property RatingUsed As Boolean
    Get
      Try
        For Each Field As clsActionValidationSurveyField In Me.Current.SurveyFields
          If Field.FieldType.ToLower = "rating" Then
            Return True
          End If
        Next
        Return False
      Catch
        Return False
      End Try
    End Get
  End Property
  Private ReadOnly Property RatingInclude As String
    Get
      If RatingUsed Then
        Dim sb As New StringBuilder
        sb.AppendLine("<script src=""https://assets.example/webforms/rating/js/star-rating.min.js""></script>")
        sb.AppendLine("<script src=""https://assets.example/webforms/rating/themes/krajee-svg/theme.min.js""></script>")
        sb.AppendLine("<link href=""https://assets.example/webforms/rating/css/star-rating.min.css"" media=""all"" rel=""stylesheet"" type=""text/css"" />")
        sb.AppendLine("<link href=""https://assets.example/webforms/rating/themes/krajee-svg/theme.css"" media=""all"" rel=""stylesheet"" type=""text/css"" />")
        Return sb.ToString
      Else
        Return ""
      End If
    End Get
  End Property
  ''' <summary>
  ''' Renders enabled survey fields in list order. Disabled fields are left out of the markup
  ''' entirely.
  ''' </summary>
  Public ReadOnly Property FormFields As String
    Get
      Try
        Dim sb As New StringBuilder
        For Each SurveyField As clsActionValidationSurveyField In Me.Current.SurveyFields
          If SurveyField.Enabled Then
            sb.Append(Me.FormField(SurveyField))
          End If
        Next
        Return sb.ToString
      Catch
        TGlobals.SystemError("clsBootStrapTemplate.FormFields", "")
        Return ""
      End Try
    End Get
  End Property
  ''' <summary>
  ''' Renders one field as a wrapper div with id &lt;FieldName&gt;_fg, the id the visibility script
  ''' shows and hides, plus a label placed according to PromptLocation and an input chosen by field
  ''' type. PromptLocation is adjusted and written back to the field first. Floating labels (3) need
  ''' Bootstrap 5 and otherwise become placeholders (2). Checkboxes cannot float, and ratings, files
  ''' and button-group or radio lists allow only above or in a row.
  ''' </summary>
  Private ReadOnly Property FormField(Field As clsActionValidationSurveyField, Optional AutoCompleteName As String = "") As String
    Get
      Dim blnRow As Boolean
      Try
        Dim sb As New StringBuilder
        Dim strDivClass As String
        Dim strLabeClass As String = $" class=""{Me.ColFormLabelSm}"""
        Dim strInputPlaceHolder As String = ""
        Dim strLabel As String = ""
        Dim strAppEnd As String = ""
        Dim strFirst As String = ""
        If Me.blnFirstField Then
          Me.blnFirstField = False
        Else
          strFirst = ""
        End If
        ' Prompt and help text are trimmed and written back into the field.
        Field.Prompt = Field.Prompt.Trim
        Field.HelpText = Field.HelpText.Trim
        If Field.PromptLocation = 3 And Me.Current.BootStrapVersion <> 5 Then Field.PromptLocation = 2
        Select Case Field.FieldType.ToLower
          Case "boolean"
            If Field.PromptLocation = 3 Then Field.PromptLocation = 0
          Case "rating", "file"
            If Field.PromptLocation > 1 Then Field.PromptLocation = 0
        End Select
        If Field.Validate And Field.ValidateType = 3 And Field.ValidateList.Length > 0 Then 'drop down list, radio button list
          If Field.ValidateListType > 0 Then
            If Field.PromptLocation > 1 Then Field.PromptLocation = 0
          End If
        End If
        ' In a row, the label takes col-sm-2 and InputGroup wraps the input in col-sm-10, so the
        ' pair fills Bootstrap's twelve-column row.
        Select Case Field.PromptLocation
          Case 1
            ' in a row
            blnRow = True
            strLabeClass = $" class=""col-sm-2 {Me.ColFormLabelSm}"""
            strLabel = $"<label for=""{Field.FieldName}""{strLabeClass}>{Field.Prompt}</label>"
            strDivClass = $"{Me.FormGroup} row {InputGroupSm}"
          Case 2
            'placeholder
            strDivClass = $"{Me.FormGroup} {InputGroupSm}"
            strInputPlaceHolder = $" placeholder=""{Field.Prompt}"""
          Case 3 'floating label
            ' Bootstrap's floating labels need a placeholder on the input and the label placed
            ' after it, so the label is written after the input further down.
            strDivClass = $"form-floating {Me.MB3} {Me.ColFormLabelSm}"
            strLabel = $"<label for=""{Field.FieldName}""{strLabeClass}>{Field.Prompt}</label>"
            strInputPlaceHolder = $" placeholder=""{Field.Prompt}"""
          Case Else
            ' above
            strLabel = $"<label for=""{Field.FieldName}""{strLabeClass}>{Field.Prompt}</label>"
            strDivClass = Me.FormGroup
        End Select
        ' collapse hides the wrapper on load until the visibility script shows it.
        If Field.VisibilityHiddenOnLoad Then strDivClass &= " collapse"

        Dim strDiv As String = $"<div id=""{Field.FieldName}_fg"" class=""{strDivClass}"">"
        Dim strReqd As String = ""
        Dim strMaxLength As String = ""
        Dim strDefaultValue As String = ""
        Dim strIconTemplate As String = ""
        Dim strValue As String = ""
        Dim strHelpDiv As String = ""
        Dim strAria As String = ""
        Dim strInlineError As String = ""
        Dim strAutoComplete = ""
        If AutoCompleteName.Length > 0 Then strAutoComplete = $" autocomplete=""{AutoCompleteName}"""
        ' File fields get an invalid-feedback div, whose id is added to aria-describedby together
        ' with the help block id when help text exists.
        If Field.FieldType.ToLower = "file" Then strInlineError = $"{Field.FieldName}InvalidFile"
        If Field.HelpText.Length > 0 Then
          If Me.Current.BootStrapVersion = 5 Then
            strHelpDiv = $"<div id=""{Field.FieldName}HelpBlock"" class=""form-text {Me.TextMutedClass}"">{Field.HelpText}</div>"
          Else
            strHelpDiv = $"<small id=""{Field.FieldName}HelpBlock"" class=""form-text {Me.TextMutedClass}"">{Field.HelpText}</small>"
          End If
          If strInlineError.Length > 0 Then
            strAria = $" aria-describedby=""{Field.FieldName}HelpBlock {strInlineError}"""
          Else
            strAria = $" aria-describedby=""{Field.FieldName}HelpBlock"""
          End If
        Else
          If strInlineError.Length > 0 Then
            strAria = $" aria-describedby=""{strInlineError}"""
          End If
        End If

        ' required lets the browser's checkValidity in the submit handler enforce the field.
        If Field.Validate Then strReqd = " required"
        If Field.Length > 0 Then strMaxLength = $" maxLength=""{Field.Length}"""
        ' ValidateType 2 forces the email icon here and type="email" for text-like inputs.
        If Field.Validate And Field.ValidateType = 2 Then
          strIconTemplate = "fa fa-at"
        Else
          Select Case Field.FieldType.ToLower
            Case "email"
              strIconTemplate = "fa fa-at"
            Case "password"
              ' The Mask text is appended raw inside the input tag after a space, so whatever it
              ' holds becomes attribute text.
              strDefaultValue = $" {Field.Mask}"
              strIconTemplate = "fa fa-user"
            Case "url"
              strDefaultValue = $" {Field.Mask}"
              strIconTemplate = "fa fa-link"
            Case "tel", "telephone"
              strDefaultValue = $" {Field.Mask}"
              strIconTemplate = "fa fa-phone"
            Case "number", "decimal", "currency", "boolean"
              strDefaultValue = ""
            Case "html editor", "rating"
              strDefaultValue = ""
              strIconTemplate = ""
            Case "file"
              strIconTemplate = ""
            Case Else
              strDefaultValue = $" {Field.Mask}"
              strIconTemplate = "fa fa-file-text-o"
          End Select
        End If
        If Field.PromptLocation = 3 Then strIconTemplate = "" 'no need with floating label
        ' A default value becomes the value attribute. When the prompt is not already a
        ' placeholder, it also becomes the placeholder below, so a text field with default "abc"
        ' above its label gets value="abc" and placeholder="abc".
        If Field.DefaultValue.Length > 0 Then strValue = $" value=""{Field.DefaultValue}"""
        If Field.Validate And Field.ValidateType = 3 And Field.ValidateList.Length > 0 Then 'drop down list, radio button list
          sb.AppendLine(strDiv)
          If Field.PromptLocation <> 3 Then sb.AppendLine(strLabel)
          Dim sbOptions As New StringBuilder
          ' Options are split on "|" and each is URL-decoded, so an option can contain an encoded
          ' "|". Blank options are skipped, and the default is matched without regard to case.
          Dim lstValues As List(Of String) = Field.ValidateList.SplitToList("|", False)
          ' The button group relies on Bootstrap 5's btn-check class, so version 4 falls back to a
          ' dropdown.
          If Me.Current.BootStrapVersion = 4 AndAlso Field.ValidateListType = 1 Then Field.ValidateListType = 0
          Select Case Field.ValidateListType
            Case 0 'dropdown
              sbOptions.AppendLine($"<select class=""{IIf(Me.Current.BootStrapVersion = 5, "form-select", $"form-control {Me.FormControlSm}")}"" id=""{Field.FieldName}"" name=""{Field.FieldName}""{strAria}{strFirst}>")
              For Each Option1 As String In lstValues
                Dim strOption As String = Option1.URLDecode()
                If strOption.Trim.Length > 0 Then
                  If strOption.ToLower = Field.DefaultValue.ToLower Then
                    sbOptions.AppendLine($"<option selected>{strOption.HTMLEncode}</option>")
                  Else
                    sbOptions.AppendLine($"<option>{strOption.HTMLEncode}</option>")
                  End If
                End If
              Next
              sbOptions.AppendLine("</select>")
            Case 1 'button group
              strIconTemplate = ""
              sbOptions.AppendLine($"<div class=""input-group {InputGroupSm}"">")
              sbOptions.AppendLine($"<div class=""btn-group"" role=""group"" id=""{Field.FieldName}""{strAria}>")
              ' i advances for every entry, including skipped blanks, so option ids follow list
              ' positions.
              Dim i As Integer = 0
              For Each Option1 As String In lstValues
                i += 1
                Dim strOption As String = Option1.URLDecode()
                If strOption.Trim.Length > 0 Then
                  sbOptions.AppendLine($"<input type=""radio"" class=""btn-check"" value=""{strOption.HTMLEncode}"" name=""{Field.FieldName}"" id=""{Field.FieldName}{i}"" autocomplete=""off"" {IIf(strOption.ToLower = Field.DefaultValue.ToLower, "checked", "")}>")
                  sbOptions.AppendLine($"<label class=""{ButtonGroupClass}"" for=""{Field.FieldName}{i}"">{strOption.HTMLEncode}</label>")
                End If
              Next
              sbOptions.AppendLine("</div>")
              sbOptions.AppendLine("</div>")
            Case 2 'radio button list
              strIconTemplate = ""
              sbOptions.AppendLine($"<div id=""{Field.FieldName}"" class=""card card-body""{strAria}>")
              Dim i As Integer = 0
              For Each Option1 As String In lstValues
                i += 1
                Dim strOption As String = Option1.URLDecode()
                If strOption.Trim.Length > 0 Then
                  ' A radio list with no default takes its first option as the default, written
                  ' back into the field, so one radio always starts checked unless the first entry
                  ' is blank.
                  If i = 1 And Field.DefaultValue.Length = 0 Then Field.DefaultValue = strOption
                  sbOptions.AppendLine("<div class=""form-check"">")
                  sbOptions.AppendLine($"<input type=""radio"" class=""form-check-input"" value=""{strOption.HTMLEncode}"" name=""{Field.FieldName}"" id=""{Field.FieldName}{i}"" {IIf(strOption.ToLower = Field.DefaultValue.ToLower, "checked", "")}>")
                  sbOptions.AppendLine($"<label class=""form-check-label"" for=""{Field.FieldName}{i}"">{strOption.HTMLEncode}</label>")
                  sbOptions.AppendLine("</div>")
                End If
              Next
              sbOptions.AppendLine("</div>")
          End Select
          ' The dropdown keeps its icon addon, while button groups and radio lists cleared theirs
          ' above.
          sb.AppendLine(Me.InputGroup(strIconTemplate, sbOptions.ToString, blnRow, strHelpDiv))
          If Field.PromptLocation = 3 Then sb.AppendLine(strLabel)
          If strAppEnd.Length > 0 Then sb.AppendLine(strAppEnd)
          sb.AppendLine("</div>")
        Else
          If strInputPlaceHolder.Length = 0 And Field.DefaultValue.Length > 0 Then
            Select Case Field.FieldType.ToLower
              Case "date", "datetime"
                ' Date and time defaults are converted with the date helpers and set as the value,
                ' not as a placeholder.
                strInputPlaceHolder = $" value=""{Field.DefaultValue.DateFromString.DateStringSQLFormat}"""
              Case "time"
                strInputPlaceHolder = $" value=""{Field.DefaultValue.TimeFromStringAsSQLTime}"""
              Case Else
                strInputPlaceHolder = $" placeholder=""{Field.DefaultValue}"""
            End Select
          End If

          Select Case Field.FieldType.ToLower
            Case "text", "password", "email", "url", "telephone", "tel"
              sb.AppendLine(strDiv)
              If Field.PromptLocation <> 3 Then sb.AppendLine(strLabel)
              Dim strType As String
              ' One line or fewer gives an input; more lines give a textarea of that many rows,
              ' without an icon addon.
              If Field.Lines <= 1 Then
                strType = Field.FieldType.ToLower
                If Field.Validate And Field.ValidateType = 2 Then
                  strType = "email"
                Else
                  Select Case Field.FieldType.ToLower
                    Case "tel", "telephone"
                      strType = "tel"
                  End Select
                End If
                sb.AppendLine(
                      Me.InputGroup(strIconTemplate,
                        $"<input type=""{strType}"" class=""form-control {FormControlSm}"" id=""{Field.FieldName}"" name=""{Field.FieldName}""{strInputPlaceHolder}{strAria}{strMaxLength}{strValue}{strDefaultValue}{strReqd}{strFirst}{strAutoComplete}>",
                      blnRow, strHelpDiv))
              Else
                sb.AppendLine(
                      Me.InputGroup("",
                        $"<textarea class=""form-control {FormControlSm}"" id=""{Field.FieldName}"" name=""{Field.FieldName}"" rows=""{Field.Lines}""{strAria}{strValue}{strMaxLength}{strInputPlaceHolder}{strReqd}{strFirst}></textarea>",
                      blnRow, strHelpDiv))
              End If
              If Field.PromptLocation = 3 Then sb.AppendLine(strLabel)
              If strAppEnd.Length > 0 Then sb.AppendLine(strAppEnd)
              sb.AppendLine("</div>")
            Case "html editor"
              sb.AppendLine(strDiv)
              sb.AppendLine(strLabel)
              sb.AppendLine($"<textarea class=""mceEditor"" id=""{Field.FieldName}"" name=""{Field.FieldName}""{strReqd}></textarea>")
              sb.AppendLine("</div>")
            Case "number", "decimal", "currency"
              Dim strNumberOf As String = ""
              Dim strNumberTo As String = ""
              Dim strstep As String = ""
              If Field.Validate Then
                ' A bound of 0 is treated as unset, so no min="0" or max="0" attribute is written.
                If Field.ValidateLow <> 0 Then strNumberOf = $" min=""{Field.ValidateLow}"""
                If Field.ValidateHigh <> 0 Then strNumberTo = $" max=""{Field.ValidateHigh}"""
              End If
              Select Case Field.FieldType.ToLower
                Case "decimal"
                  ' Decimal and currency allow two decimal places. Plain numbers keep the
                  ' browser's default whole-number step.
                  strstep = " step=""0.01"""
                  strIconTemplate = "fa fa-calculator"
                Case "currency"
                  strstep = " step=""0.01"""
                  strIconTemplate = "fa fa-dollar"
                Case Else
                  strIconTemplate = "fa fa-calculator"
              End Select

              sb.AppendLine(strDiv)
              If Field.PromptLocation <> 3 Then sb.AppendLine(strLabel)
              sb.AppendLine(
                Me.InputGroup(strIconTemplate,
                  $"<input type=""number"" class=""form-control {FormControlSm}"" id=""{Field.FieldName}"" name=""{Field.FieldName}""{strAria}{strNumberOf}{strNumberTo}{strstep}{strValue}{strInputPlaceHolder}{strReqd}{strFirst}>",
                  blnRow, strHelpDiv))
              If Field.PromptLocation = 3 Then sb.AppendLine(strLabel)
              If strAppEnd.Length > 0 Then sb.AppendLine(strAppEnd)
              sb.AppendLine("</div>")
            Case "date", "datetime", "time"
              Select Case Field.FieldType.ToLower
                Case "date", "datetime"
                  strIconTemplate = "fa fa-calendar"
                Case "time"
                  strIconTemplate = "fa fa-clock-o"
              End Select
              If Field.PromptLocation = 3 Then strIconTemplate = ""

              sb.AppendLine(strDiv)
              If Field.PromptLocation <> 3 Then sb.AppendLine(strLabel)
              sb.AppendLine(
                Me.InputGroup(strIconTemplate,
                  $"<input type=""{Field.FieldType.ToLower}"" class=""form-control {FormControlSm}"" id=""{Field.FieldName}"" name=""{Field.FieldName}""{strAria}{strDefaultValue}{strInputPlaceHolder}{strReqd}{strFirst}>",
                  blnRow, strHelpDiv))
              If Field.PromptLocation = 3 Then sb.AppendLine(strLabel)
              If strAppEnd.Length > 0 Then sb.AppendLine(strAppEnd)
              sb.AppendLine("</div>")
            Case "file"
              Dim strMultiple As String = ""
              Dim strAccepts As String = Field.FileAcceptList
              If strAccepts.Length > 0 Then strAccepts = $"accept=""{strAccepts}"""
              ' ValidateType 3 on a file field allows selecting several files, and each is checked
              ' by its validateFile function.
              If Field.ValidateType = 3 Then strMultiple = " multiple"
              sb.AppendLine(strDiv)
              If Field.PromptLocation <> 3 Then sb.AppendLine(strLabel)
              sb.AppendLine(Me.InputGroup(strIconTemplate, $"<input type=""file"" class=""form-control {FormControlSm}"" id=""{Field.FieldName}"" name=""{Field.FieldName}"" {strAccepts}{strAria}{strInputPlaceHolder}{strReqd}{strMultiple}{strFirst}>", blnRow, strHelpDiv))
              sb.AppendLine($"<div id=""{Field.FieldName}InvalidFile"" class=""invalid-feedback"">File type not allowed, or file is too large.</div>")
              If Field.PromptLocation = 3 Then sb.AppendLine(strLabel)
              If strAppEnd.Length > 0 Then sb.AppendLine(strAppEnd)
              sb.AppendLine("</div>")
            Case "boolean"
              ' In a row layout, the label sits in col-sm-2 and the checkbox in col-sm-10.
              ' Otherwise the label wraps the checkbox, with the prompt text after it.
              If blnRow Then
                sb.AppendLine($"<div id=""{Field.FieldName}_fg"" class=""{Me.MB3} row {Me.ColFormLabelSm}"">")
                sb.AppendLine(strLabel)
                sb.AppendLine("<div class=""col-sm-10"">")
                sb.AppendLine($"<input type=""checkbox"" class=""form-check-input mt-2"" id=""{Field.FieldName}"" name=""{Field.FieldName}""{strAria}{strReqd}{strFirst}>")
                If strHelpDiv.Length > 0 Then sb.AppendLine(strHelpDiv)
                sb.AppendLine("</div>")
                sb.AppendLine("</div>")
              Else
                sb.AppendLine($"<div id=""{Field.FieldName}_fg"" class=""{strDivClass} form-check {Me.ColFormLabelSm}"">")
                sb.AppendLine($"<label class=""form-check-label"" for=""{Field.FieldName}"">")
                sb.AppendLine($"<input type=""checkbox"" class=""form-check-input"" id=""{Field.FieldName}"" name=""{Field.FieldName}""{strAria}{strReqd}{strFirst}>{Field.Prompt}")
                sb.AppendLine("</label>")
                If strHelpDiv.Length > 0 Then sb.AppendLine(strHelpDiv)
                sb.AppendLine("</div>")
              End If
            Case "range"
              Dim strMin As String = ""
              Dim strMax As String = ""
              If Field.Validate Then
                If Field.ValidateLow <> 0 Then strMin = $" min=""{Field.ValidateLow}"""
                If Field.ValidateHigh <> 0 Then strMax = $" max=""{Field.ValidateHigh}"""
              End If
              sb.AppendLine(strDiv)
              sb.AppendLine(strLabel)
              sb.AppendLine(Me.InputGroup("",
                  $"<input type=""{Field.FieldType.ToLower}"" class=""{IIf(Me.Current.BootStrapVersion = 5, "form-range", "form-control-range")}"" id=""{Field.FieldName}"" name=""{Field.FieldName}""{strAria}{strMin}{strMax}{strReqd}>",
                  blnRow, strHelpDiv))
              If strAppEnd.Length > 0 Then sb.AppendLine(strAppEnd)
              sb.AppendLine("</div>")
            Case "rating"
              ' Bounds are clamped: a negative low becomes 0, and a high that is zero or less,
              ' below low, or above 10 becomes 5. For example, low 1 and high 12 give high 5, and
              ' a default of "7" is then capped to value 5. The star count equals the high bound.
              If Field.ValidateLow < 0 Then Field.ValidateLow = 0
              If Field.ValidateHigh <= 0 Or Field.ValidateHigh < Field.ValidateLow Or Field.ValidateHigh > 10 Then
                Field.ValidateHigh = 5
              End If
              Dim strMin As String = $" data-min=""{Convert.ToInt32(Field.ValidateLow)}"""
              Dim strMax As String = $" data-max=""{Convert.ToInt32(Field.ValidateHigh)}"""
              Dim iValue As Integer = Field.DefaultValue.IntFromString
              If iValue < 0 Then iValue = 0
              If iValue > Field.ValidateHigh Then iValue = Field.ValidateHigh
              sb.AppendLine(strDiv)
              sb.AppendLine(strLabel)
              sb.AppendLine(Me.InputGroup("",
                  $"<input type=""number"" class=""rating"" id=""{Field.FieldName}"" name=""{Field.FieldName}""{strAria}{strMin}{strMax} data-show-caption=""false"" data-show-clear=""false"" value=""{iValue}"" data-step=""1"" data-stars=""{CType(Field.ValidateHigh, Integer)}"" data-size=""{Me.RatingSm}"">",
                  blnRow, strHelpDiv))
              sb.AppendLine("</div>")
            Case "label"
              sb.AppendLine(strDiv)
              ' The prompt is written as a paragraph with the field's id, which lets
              ' PopulateFieldsScript set its text, since that script writes decoded text into P
              ' elements.
              sb.AppendLine($"<p class=""card-text"" id=""{Field.FieldName}"">{Field.Prompt}</p>")
              sb.AppendLine("</div>")
          End Select
        End If

        Return sb.ToString
      Catch
        TGlobals.SystemError("clsBootStrapTemplate.FormField", "")
        Return ""
      End Try
    End Get
  End Property
  ''' <summary>
  ''' Wraps an input in an input group with a leading addon when Text is set; text starting with "fa
  ''' " becomes an icon span. Bootstrap 4 needs the extra input-group-prepend wrapper. Row adds the
  ''' col-sm-10 column, and the help div follows the group inside that column.
  ''' </summary>
  Private ReadOnly Property InputGroup(Text As String, Input As String, Row As Boolean, HelpDiv As String) As String
    Get
      Try
        Dim sb As New StringBuilder
        If Row Then sb.AppendLine("<div class=""col-sm-10"">")
        If Text.Length > 0 Then
          If Text.Substring(0, 3) = "fa " Then
            Text = $"<span class=""{Text}""></span>"
          End If
          sb.AppendLine($"<div class=""input-group {InputGroupSm}"">")
          If Not (Me.Current.BootStrapVersion = 5) Then sb.AppendLine("<div class=""input-group-prepend"">")
          sb.AppendLine($"<span class=""input-group-text"">{Text}</span>")
          If Not (Me.Current.BootStrapVersion = 5) Then sb.AppendLine("</div>")
        End If
        sb.AppendLine(Input)
        If Text.Length > 0 Then sb.AppendLine("</div>")
        If HelpDiv.Length > 0 Then sb.AppendLine(HelpDiv)
        If Row Then sb.AppendLine("</div>")
        Return sb.ToString
      Catch
        TGlobals.SystemError("clsBootStrapTemplate.InputGroup", "")
        Return ""
      End Try
    End Get
  End Property
  ''' <summary>
  ''' Re-indents generated HTML line by line, using two spaces per level. Each line is trimmed. A
  ''' recognised closing tag lowers the level before the line is written, and an opening tag raises
  ''' it afterwards. Lines inside multi-line script or style blocks are written without trimming or
  ''' indent. Empty lines are dropped, and on any error the input is returned unchanged.
  ''' </summary>
  Public Function RedIndent(HTML As String) As String
    Try
      Dim lst As List(Of String) = HTML.SplitToListCrLf(False)
      Dim str As String
      Dim sb As New StringBuilder
      Dim iLevel As Integer
      Dim Sentences As String
      Dim blnIgnore As Boolean
      For Each row In lst
        str = row
        ' Lines inside script and style blocks keep their own leading whitespace; all other lines
        ' are trimmed so that only the computed indent remains.
        If Not blnIgnore Then str = str.Trim
        If Not String.IsNullOrEmpty(str) Then
          ' The closing script or style line clears the ignore flag before its indent is computed,
          ' so that line itself is indented normally.
          If str.Trim = "</script>" Then blnIgnore = False
          If str.Trim = "</style>" Then blnIgnore = False
          ' Closing tags count only when they are the whole trimmed line, so "</div></div>" on one
          ' line changes nothing.
          If str = "</html>" Then iLevel = iLevel - 1
          If str = "</head>" Then iLevel = iLevel - 1
          If str = "</body>" Then iLevel = iLevel - 1
          If str = "</div>" Then iLevel = iLevel - 1
          If str = "</form>" Then iLevel = iLevel - 1
          If str = "</select>" Then iLevel = iLevel - 1
          If str = "</label>" Then iLevel = iLevel - 1
          If str = "</nav>" Then iLevel = iLevel - 1
          If str = "</table>" Then iLevel = iLevel - 1
          If str = "</tr>" Then iLevel = iLevel - 1
          If str = "</td>" Then iLevel = iLevel - 1
          If str = "</thead>" Then iLevel = iLevel - 1
          If str = "</tbody>" Then iLevel = iLevel - 1
          If str = "</header>" Then iLevel = iLevel - 1
          If str = "</footer>" Then iLevel = iLevel - 1
          If str = "</main>" Then iLevel = iLevel - 1


          ' Example: level 2 builds "--", which becomes four spaces.
          If iLevel > 0 And Not blnIgnore Then
            Sentences = New String("-"c, iLevel)
            Sentences = Sentences.Replace("-", "  ")
          Else
            Sentences = ""
          End If
          sb.AppendLine($"{Sentences}{str}")
          ' An html tag sets the level to 1 outright rather than adding to it.
          If str.StartsWith("<html ") Or str.StartsWith("<html>") Then iLevel = 1
          If str = "<head>" Then iLevel = iLevel + 1
          If str.StartsWith("<header") Then iLevel = iLevel + 1
          If str.StartsWith("<main") Then iLevel = iLevel + 1
          If str.StartsWith("<footer") Then iLevel = iLevel + 1
          If str.StartsWith("<body") Then iLevel = iLevel + 1
          If str.StartsWith("<form") Then iLevel = iLevel + 1
          ' "<div class='x'>" raises the level, while "<div class='x'>text</div>" opens and closes
          ' on one line and leaves it unchanged.
          If str.StartsWith("<div") And Not str.Contains("</div>") Then iLevel = iLevel + 1
          If str.StartsWith("<label") And Not str.Contains("</label>") Then iLevel = iLevel + 1
          If str.StartsWith("<nav") And Not str.Contains("</nav>") Then iLevel = iLevel + 1
          If str.StartsWith("<select") Then iLevel = iLevel + 1
          ' A script or style opening without its closing tag on the same line starts the
          ' untouched block.
          If str.Trim.StartsWith("<script") And Not str.Contains("</script>") Then blnIgnore = True
          If str.Trim.StartsWith("<style>") And Not str.Contains("</style>") Then blnIgnore = True
          If str.StartsWith("<table") Then iLevel = iLevel + 1
          If str.StartsWith("<tr") And Not str.Contains("</tr>") Then iLevel = iLevel + 1
          If str.StartsWith("<td") And Not str.Contains("</td>") Then iLevel = iLevel + 1
          If str.StartsWith("<thead") Then iLevel = iLevel + 1
          If str.StartsWith("<tbody") Then iLevel = iLevel + 1

        End If

      Next
      Return sb.ToString
    Catch
      Return HTML
    End Try
  End Function
End Class
