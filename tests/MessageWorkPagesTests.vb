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
        Dim Automation = MessageWorkFieldsTests.NewAutomation()
        CType(Automation.ActionList.Create("Set").ActionObject, clsActionSet).Name = "Status"
        Dim Field = CType(Automation.ActionList.Create("ExtractField").ActionObject, clsActionExtractField)
        Field.Name = "Ref"
        Field.LookFor = "Ref:"
        Dim Msg = MessageWorkFieldsTests.NewMessage(Automation, "Ref: A-1")
        Msg.FieldExtractor.ExtractField(Field)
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

End Class
