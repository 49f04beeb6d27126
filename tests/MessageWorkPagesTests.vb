Imports System.IO
Imports ThinkAutomationCoreClasses
Imports ThinkAutomationCoreClasses.Scripting
Imports ThinkAutomationCoreClasses.ThinkAutomation
Imports Xunit

' Message work seen from scripts and web callers: the script API, web replies and the pages built
' for forms and chats.
Public Class MessageWorkPagesTests

    Public Sub New()
        MessageWorkFieldsTests.EnsureSettings()
    End Sub

    <Fact>
    Public Sub ScriptsReadAndWriteMessageValues()
        Dim Msg = MessageWithStatusAndRef()
        Dim Script As New currentMessage(Msg)
        Assert.Equal("A-1", Script.GetValue("%Ref%"))
        Assert.Equal("Order 77", Script.GetValue("Msg_Subject"))
        Script.SetValue("Status", "closed")
        Assert.Equal("closed", Script("status"))
        Script.SetValueInteger("Status", 42)
        Assert.Equal(42, Script.GetValueInteger("Status"))
        ' An extracted field is set in place of a variable of the same name.
        Script.SetValue("Ref", "B-2")
        Assert.Equal("B-2", Msg.ExtractedFields("Ref").Value)
        Script.AddToLog("from script")
        Assert.Contains(Msg.AutomationLog, Function(L) L.LineText = "from script" AndAlso Not L.IsError)

        Dim Settings As New actionSettings
        Settings.Add("Count ", "7")
        Settings.Add("count", "8")
        Settings.Add("Rows", "a" & vbTab & "1" & ChrW(27) & "b" & vbTab & "2", True, "Name|Value")
        Assert.Equal(7, Settings.valueInteger("COUNT"))
        Assert.Equal(2, Settings.tableDataRows("rows"))
        Assert.Equal("2", Settings.tableDataRowColumnValue("rows", 1, 1))
        Assert.Equal("", Settings.value("missing"))

        Dim Common As New helpersCommon
        Assert.Equal("Leeds", Common.Json_StringOf("{""a"":{""city"":""Leeds""}}", "a.city"))
        Assert.Equal("a &lt; b", Common.HTML_Encode("a < b"))
        Assert.Equal("x y", Common.Text_TrimInside(" x   y "))
        Assert.Contains("<strong>b</strong>", New helpersMarkdown().HTML_FromMarkDown("**b**"))
    End Sub

    <Fact>
    Public Sub WebRepliesTurnMarkdownAndStoredFilesIntoContent()
        Dim Reply As New clsQueuedMessageCompleteRunWithResults With {.AutomationReturnValue = "**Done**", .AutomationSuccess = True}
        Reply.PreProcessForHTTPResponse(False, False, True, "")
        Assert.Contains("<strong>Done</strong>", Reply.AutomationReturnValue)
        Assert.Equal("text/html", Reply.AutomationReturnValueContentType)
        ' Plain text for a web form is encoded; JSON is marked as JSON.
        Reply = New clsQueuedMessageCompleteRunWithResults With {.AutomationReturnValue = "a < b"}
        Reply.PreProcessForHTTPResponse(False, False, True, "")
        Assert.Equal("a &lt; b", Reply.AutomationReturnValue)
        Reply = New clsQueuedMessageCompleteRunWithResults With {.AutomationReturnValue = "{""ok"":true}"}
        Reply.PreProcessForHTTPResponse(False, False, False, "")
        Assert.Equal("application/json", Reply.AutomationReturnValueContentType)

        ' A stored-file link is replaced by the file's bytes.
        Dim Local As String = Path.Combine(Path.GetTempPath(), "MessageWorkReply.txt")
        File.WriteAllText(Local, "file body")
        Dim Save As New clsActionBuiltInStoreFiles With {.DatabaseName = "MsgReply" & Guid.NewGuid.ToString("N").Substring(0, 6), .CollectionName = "Out", .LocalPath = Local}
        Dim Link As String = New clsServerBuiltInStoreData().BuiltInStoreFiles(Save, True).AssignValue
        Reply = New clsQueuedMessageCompleteRunWithResults With {.AutomationReturnValue = Link, .AutomationSuccess = True}
        Reply.PreProcessForHTTPResponse(False, False, False, "")
        Assert.Equal("file body", Text.Encoding.UTF8.GetString(Reply.FileContent))
        Assert.Equal("MessageWorkReply.txt", Reply.FileName)
    End Sub

    <Fact>
    Public Sub WebFormPageHoldsItsFieldsAndEncodedTitle()
        Dim Automation = MessageWorkFieldsTests.NewAutomation()
        Dim Source As New clsMessageSource With {.Name = "Contact", .Enabled = True, .MessageSourceType = MessageSourceType.SourceTypeWebForm}
        Source.SetSolution(Automation.Solution)
        Dim Form As New clsMessageSourceTypeWebForm With {.Title = "Contact & Help",
            .SurveyFields = New List(Of clsActionValidationSurveyField) From {New clsActionValidationSurveyField With {.FieldName = "Email", .FieldType = "Email", .Prompt = "Your email"}}}
        Source.WebForm = Form
        Form.MessageSource = Source
        Dim Page As String = Form.FormHTML
        Assert.StartsWith("<!DOCTYPE html>", Page.TrimStart, StringComparison.OrdinalIgnoreCase)
        Assert.Contains("Contact &amp; Help", Page)
        Assert.Contains("Your email", Page)
        Assert.Contains("name=""Email""", Page)
        Assert.Contains("Submit", Page)
    End Sub

    <Fact>
    Public Sub ChatButtonsSendTheirPromptAndOtherInputsFormAForm()
        Dim Inputs As New List(Of clsActionValidationSurveyField) From {
            New clsActionValidationSurveyField With {.FieldName = "Yes", .FieldType = "Button"},
            New clsActionValidationSurveyField With {.FieldName = "Docs", .FieldType = "Link", .Prompt = "https://example.com/docs"},
            New clsActionValidationSurveyField With {.FieldName = "Qty", .FieldType = "Number", .Prompt = "How many?"}}
        Dim Button As New clsActionWebChatButton
        Dim Html As String = Button(Inputs)
        Assert.Contains("btn-outline-primary", Html)
        Assert.Contains("sendMessage(&quot;Yes&quot;)", Html)
        Assert.Contains("<a href=""https://example.com/docs""", Html)
        Assert.Contains("How many?", Html)
        Assert.Contains("onclick=""sendForm(", Html)
        Assert.StartsWith("<!-- ThinkAutomation Redirect Start -->", Html)
    End Sub

    <Fact>
    Public Sub DebugStatusSendsOnlyValuesChangedSinceTheLastCall()
        Dim Msg = MessageWithStatusAndRef()
        Msg.Variables.Value("Status") = New String("x"c, 6000)
        Msg.Lists = New clsMessageListsHolder
        Msg.Lists.Create("Names", Nothing, "Ann", 0, False)
        Msg.DebugCurrentLineNumber = 3
        Dim Status As New clsQueuedMessageDebugStatus
        Status.SetFromMessage(Msg)
        Assert.Equal("", Status.ClientId)
        Assert.Equal(3, Status.BreakLine)
        Assert.True(Status.Variables.First(Function(V) V.Name = "Status").Value.Length <= 5000)
        Assert.Equal("A-1", Status.Variables.First(Function(V) V.Name = "Ref").Value)
        Assert.Contains(Status.Variables, Function(V) V.Name = "List.names")
        ' The next call carries only what changed.
        Msg.Variables.Value("Status") = "done"
        Status.SetFromMessage(Msg)
        Assert.Equal({"Status"}, Status.Variables.Select(Function(V) V.Name).ToArray)
        Assert.Equal("done", Status.Variables(0).Value)
        Assert.Contains("""BreakLine"":3", Status.ToString)
    End Sub

    ' A message whose automation sets the variable Status and extracts the field Ref as "A-1".
    Private Shared Function MessageWithStatusAndRef() As clsMessage
        Dim Automation = MessageWorkFieldsTests.NewAutomation()
        CType(Automation.ActionList.Create("Set").ActionObject, clsActionSet).Name = "Status"
        Dim Field = CType(Automation.ActionList.Create("ExtractField").ActionObject, clsActionExtractField)
        Field.Name = "Ref"
        Field.LookFor = "Ref:"
        Dim Msg = MessageWorkFieldsTests.NewMessage(Automation, "Ref: A-1")
        Msg.FieldExtractor.ExtractField(Field)
        Return Msg
    End Function

    Private Shared Function NewValidationMessage(Automation As clsAutomation) As clsMessage
        Dim Step1 = Automation.ActionList.Create("Validation")
        Dim Validation = CType(Step1.ActionObject, clsActionValidation)
        Validation.Title = "Approve %Msg_Subject%"
        Validation.SurveyFields.Add(New clsActionValidationSurveyField With {.FieldName = "Reason", .Prompt = "Why %Msg_Subject%?", .AssignTo = "%Reason%"})
        CType(Automation.ActionList.Create("Set").ActionObject, clsActionSet).Name = "Reason"
        Dim Msg = MessageWorkFieldsTests.NewMessage(Automation)
        Msg.ValidateActionId = Step1._id
        Msg.MessageStoreId = "M1"
        Msg.Variables.Value("Reason") = "none"
        Msg.IFBlockID = "B7"
        Return Msg
    End Function

    <Fact>
    Public Sub ValidationRequestCarriesTheFormAndTheAnswersMergeByName()
        Dim Msg = NewValidationMessage(MessageWorkFieldsTests.NewAutomation())
        Dim Request As New clsQueuedMessageValidationRequest
        Request.SetFromMessage(Msg)
        Assert.Equal("Approve Order 77", Request.Title)
        Assert.Equal("Why Order 77?", Request.SurveyFields(0).Prompt)
        Assert.Equal("M1", Request.MessageStoreId)
        Assert.Contains(Request.Variables, Function(V) V.Name = "$IfBlockId" AndAlso V.Value = "B7")
        Assert.Contains(Request.Variables, Function(V) V.Name = "Reason" AndAlso V.Value = "none")

        Dim Validated As New clsQueuedMessageValidated With {.Result = True}
        Validated.SetVariablesFromRequest(Request)
        Assert.Equal(Request.ActionId, Validated.ActionId)
        ' Answers replace a value of the same name, enclosed or not, and add new names.
        Validated.SetSurveyFields(New clsQueuedMessageValidated With {.Variables = New List(Of clsKeyValuePair) From {
            New clsKeyValuePair("%Reason%", "urgent"), New clsKeyValuePair("Extra", "1")}})
        Assert.Equal("urgent", Validated.Variables.Single(Function(V) V.Name = "Reason").Value)
        Assert.Contains(Validated.Variables, Function(V) V.Name = "Extra")
    End Sub

    <Fact>
    Public Sub ApprovalAndChatFormsBuildTheirPages()
        Dim Automation = MessageWorkFieldsTests.NewAutomation()
        Dim Request As New clsQueuedMessageValidationRequest
        Request.SetFromMessage(NewValidationMessage(Automation))
        ' The approval page is only built while serializing with HTML.
        Assert.Equal("", Request.FormHTML)
        Dim Json As String = Request.ToStringIncludingHTML
        Assert.Contains("Why Order 77?", Json)
        Assert.Contains("validate?taid=", Json)
        Assert.Contains("""FormHTML"":""""", Request.ToString)

        Automation.Solution.Constants.Value("Brand") = "Acme"
        Dim Source As New clsMessageSource With {.Name = "Chat", .Enabled = True, .AutomationId = Automation._id, .MessageSourceType = MessageSourceType.SourceTypeWebChat}
        Source.SetSolution(Automation.Solution)
        Dim Chat As New clsMessageSourceTypeWebChat With {.Header = "%Brand% Help", .PublicPostURL = "https://127.0.0.1/chat?id=1", .MessageSource = Source}
        Dim Page As String = Chat.FormHTML
        Assert.Contains("Acme Help", Page)
        Assert.Contains("https://127.0.0.1/chat?id=1&results=true", Page)
        Chat.ForPreview = True
        Chat.LocalPostURL = "http://127.0.0.1/local?id=1"
        Assert.Contains("http://127.0.0.1/local?id=1&results=true", Chat.FormHTML)
        Assert.Equal("", New clsMessageSourceTypeWebChat().FormHTML)
    End Sub

    <Fact>
    Public Sub ChatPageFillsTheTemplateForSurveyThemeAndSize()
        Dim Chat As New clsMessageSourceTypeWebChat
        Dim Fields As New clsBootStrapTemplateFields With {.IsChat = True, .Skin = "Blue", .Title = "Help desk", .Header = "Say hello",
            .ChatNameField = Chat.AskForNameNew, .ChatEmailField = Chat.AskForEmailNew, .ChatInitialMessage = " Hi! ",
            .ChatMessagePlaceholder = "Type here", .ChatSendStartToken = True, .ButtonSubmitText = "Go", .ActionSubmit = "https://127.0.0.1/c?x=1",
            .FormSize = 2, .Footer = "", .Enabled = True, .BootStrapVersion = 5}
        Dim Page As String = New clsBootStrapTemplate(Fields).CreatChatPage
        Assert.Contains("<title>ThinkAutomation</title>", Page)
        Assert.Contains("Help desk", Page)
        Assert.Contains("Please enter your email address:", Page)
        Assert.Contains("$('#Name').focus()", Page)
        Assert.Contains("postMessage('[webchatstart]');", Page)
        Assert.Contains("appendChatLineReceived(strInitialMessage);", Page)
        Assert.Contains("bg-primary-subtle", Page)
        Assert.Contains("btn-lg", Page)
        Assert.DoesNotContain("%theme", Page)
        Assert.DoesNotContain("%nameentered%", Page)
    End Sub

End Class
