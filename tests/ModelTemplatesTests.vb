Imports System.IO
Imports ThinkAutomationCoreClasses.ThinkAutomation
Imports Xunit

''' <summary>
''' Template automations of the message sources, custom actions from the solution library and the
''' small helpers of single steps.
''' </summary>
Public Class ModelTemplatesTests

    Public Sub New()
        If TGlobals.LocalSettings Is Nothing Then
            TGlobals.LocalSettings = New clsThinkAutomationLocalSettings(Path.Combine(Path.GetTempPath(), "ModelTests")) With {.Settings = New clsSettings}
        End If
    End Sub

    Private Shared Function NewAutomation() As clsAutomation
        Dim Solution As New clsSolution With {.Name = "Templates"}
        Return Solution.Automations.CreateDefault
    End Function

    Private Shared Function Fields(Automation As clsAutomation) As List(Of clsActionExtractField)
        Return Automation.ActionList.List.Where(Function(A) A.ClassName = "ExtractField").Select(Function(A) CType(A.ActionObject, clsActionExtractField)).ToList
    End Function

    ''' <summary>Extracts one field of a template from the sample the template shows with its first field.</summary>
    Private Shared Function FromSample(Automation As clsAutomation, Name As String) As String
        Dim Sample = Fields(Automation).First.HelperMessage
        Dim Msg As New clsMessage(Nothing, Automation) With {.BodyPlainText = Sample}
        Return Msg.FieldExtractor.ExtractField(Automation.ActionList.ExtractFieldForName(Name)).Value
    End Function

    <Fact>
    Public Sub SourceTemplatesExtractTheirOwnSamples()
        Dim Teams = NewAutomation()
        Call New clsMessageSourceTypeTeams With {.Name = "Bot"}.CreateExtractedFields(Teams)
        Assert.Equal(12, Fields(Teams).Count - 1)
        Assert.Equal("Test User", FromSample(Teams, "FromName"))
        Assert.Equal("2021-03-24", FromSample(Teams, "TimeStamp"))
        Assert.Equal("", Teams.ActionList.MissingVariablesMessage)
        Assert.IsType(Of clsActionLogical)(Teams.ActionList.List.Last.ActionObject)

        Dim Twitter = NewAutomation()
        Call New clsMessageSourceTypeTwitter().CreateTwitterExtractedFields(Twitter)
        Assert.Equal("SampleCompany", FromSample(Twitter, "username"))

        Dim Graph = NewAutomation()
        Call New clsMessageSourceTypeGraphDelta With {.ResourceType = GraphDeltaResource.Events}.CreateExtractedFields(Graph)
        Assert.Equal("Extract Events message data", CType(Graph.ActionList.List(0).ActionObject, clsActionComment).Comment)
        Assert.Equal("Date", Graph.ActionList.ExtractFieldForName("startDateTime").FieldTypeName)
        Assert.Equal("Boolean", Graph.ActionList.ExtractFieldForName("isAllDay").FieldTypeName)

        Dim Pickup = NewAutomation()
        Call New clsMessageSourceTypeFilePickup().CreateFilePickupExtractedFields(Pickup)
        Assert.Equal("Sample.exe", FromSample(Pickup, "Name"))
        Assert.Equal("2020-11-20", FromSample(Pickup, "Created"))
        ' Sizes past the Integer range (about 2 GB) still fit.
        Dim Big As New clsMessage(Nothing, Pickup) With {.BodyPlainText = "{""Size"": 3000000000}"}
        Assert.Equal("3000000000", Big.FieldExtractor.ExtractField(Pickup.ActionList.ExtractFieldForName("Size")).Value)
    End Sub

    <Fact>
    Public Sub WebFormTemplateFollowsTheSurveyFieldsAndCanBeRerun()
        Dim Form As New clsMessageSourceTypeWebForm
        Form.SurveyFields.Add(New clsActionValidationSurveyField With {.FieldName = "Email"})
        Form.SurveyFields.Add(New clsActionValidationSurveyField With {.FieldName = "Note", .FieldType = "Label"})
        Form.SurveyFields.Add(New clsActionValidationSurveyField With {.FieldName = "Due", .FieldType = "Date"})
        Dim Automation = NewAutomation()
        Form.CreateExtractedFields(Automation, True)
        Assert.Equal({"Email", "Due"}, Fields(Automation).Select(Function(F) F.Name))
        Assert.Equal("Date", Automation.ActionList.ExtractFieldForName("Due").FieldTypeName)
        Assert.Equal("sample text", FromSample(Automation, "Email"))
        Assert.Equal("Return", Automation.ActionList.List.Last.ClassName)

        ' A second run keeps one step per field and adds the new field after the others.
        Dim Count = Automation.ActionList.Count
        Form.SurveyFields.Add(New clsActionValidationSurveyField With {.FieldName = "Qty", .FieldType = "Number"})
        Form.CreateExtractedFields(Automation)
        Assert.Equal(Count + 1, Automation.ActionList.Count)
        Assert.Equal({"Email", "Due", "Qty"}, Fields(Automation).Select(Function(F) F.Name))
        Assert.Equal("", Fields(Automation)(1).HelperMessage)
    End Sub

    <Fact>
    Public Sub BuildsTheAIEmailClassifier()
        Dim Automation = NewAutomation()
        Automation.ActionList.AddComment("old")
        Call New clsMessageSource().CreateChatGPTAutomation(Automation, "", 1)
        Dim Steps = Automation.ActionList
        Assert.Equal("This Automation classifies incoming emails using AI.", CType(Steps.List(0).ActionObject, clsActionComment).Comment)
        ' The last reply is cleaned up in place before it goes to the AI.
        Dim Sets = Steps.List.Where(Function(A) A.ClassName = "Set").Select(Function(A) CType(A.ActionObject, clsActionSet)).ToList
        Assert.Equal({"EmailMessage", "EmailMessage", "EmailMessage", "Classifications", "Classification"}, Sets.Select(Function(S) S.Name))
        Assert.Equal(0, Sets(0).Operation)
        Dim AI = CType(Steps.List.Single(Function(A) A.ClassName = "OpenAI").ActionObject, clsActionOpenAI)
        Assert.Contains("%Classifications%", AI.Prompt)
        Assert.DoesNotContain("'''", AI.Prompt)
        Assert.Equal("%Classification%", AI.AssignTo)
        Assert.Equal("", Steps.MissingVariablesMessage)
        Assert.Equal("Return", Steps.List.Last.ClassName)

        ' Template 0 replies from a knowledge store: each of its AI steps takes the default provider.
        Dim Saved = TGlobals.LocalSettings.Settings.AIProviders
        Try
            TGlobals.LocalSettings.Settings.AIProviders = New clsSettingsAIProviders
            Dim Provider As New clsSettingAIProvider With {.Provider = AIProviderType.OpenAI, .IsDefault = True, .EmbeddingsSize = 1536}
            TGlobals.LocalSettings.Settings.AIProviders.Add(Provider)
            Dim Reply = NewAutomation()
            Call New clsMessageSource().CreateChatGPTAutomation(Reply, "Manuals", 0)
            Dim AISteps = Reply.ActionList.List.Where(Function(A) A.ClassName = "OpenAI").Select(Function(A) CType(A.ActionObject, clsActionOpenAI)).ToList
            Assert.Equal(3, AISteps.Count)
            Assert.All(AISteps, Sub(S) Assert.Same(Provider, S.Provider))
            Assert.Equal("Manuals", AISteps(1).AddContextCollectionName)
            Assert.Equal(0.35, AISteps(1).AddContextSearchSimilartyThreshold, 3)
            Assert.Equal("Return", Reply.ActionList.List.Last.ClassName)
        Finally
            TGlobals.LocalSettings.Settings.AIProviders = Saved
        End Try
    End Sub

    <Fact>
    Public Sub CustomStepsTakeTheLibraryDefinitionAndKeepTheirValues()
        Dim Library As New clsActionCustom With {.CustomClassName = "Mailer", .ClassDesc = "Send Mail", .ActionDescriptionTemplate = "Send %To%", .Script = "public class ThinkAutomationScript {}", .HelpDetails = "Sends it."}
        Library.Settings.Add(New clsActionCustomSetting With {.Name = "To", .Label = "To", .IsRequired = True, .HelpText = "Address"})
        Library.Settings.Add(New clsActionCustomSetting With {.Name = "Secret", .Label = "Secret", .InputType = ActionSettingInputType.inputHidden})
        Dim Actions As New clsCustomActions
        Assert.Same(Library, Actions.Add(Library))
        Assert.Null(Actions.Add(Library))
        Assert.Same(Library, Actions.ItemForClassName(" MAILER "))
        Assert.True(Actions.IsCustomAction("mailer"))

        Dim Solution As New clsSolution With {.CustomActions = Actions}
        Dim Automation = Solution.Automations.CreateDefault
        Dim Custom = CType(Automation.ActionList.Create("Mailer").ActionObject, clsActionCustom)
        Assert.Equal(Library._id, Custom.LibraryId)
        Assert.Equal("", Custom.Script)
        Custom.Settings(0).Value = "sales@example.com"
        Custom.Settings.Add(New clsActionCustomSetting With {.Name = "Old"})
        Assert.Contains("sales@example.com", Custom.ActionDescription)

        ' A new library version: its settings win, the user's values stay.
        Library.Settings.Insert(0, New clsActionCustomSetting With {.Name = "Cc", .Label = "Cc"})
        Custom.SetFromLibrary(Library, True)
        Assert.Equal({"Cc", "To", "Secret"}, Custom.Settings.Select(Function(S) S.Name))
        Assert.Equal("sales@example.com", Custom.Settings(1).Value)
        Assert.Equal("public class TaCustom" & Library._id & " {}", Custom.ScriptClassRenamed)
        Custom.ScriptLanguage = 1
        Assert.StartsWith("Public Class TaCustom", Custom.ScriptClassRenamed)

        Dim Help = Library.HelpMarkdown
        Assert.StartsWith("## Send Mail", Help)
        Assert.Contains("**To** (To) *(Required)*", Help)
        Assert.Contains("Address", Help)
        Assert.DoesNotContain("Secret", Help)
        Assert.StartsWith("### Details", Library.HelpMarkdown(True))
    End Sub

    <Fact>
    Public Sub StepHelpersWorkOutTimesAndTexts()
        Dim Later As New clsActionScheduledExecution With {.ScheduleType = 1, .After = 2}
        Dim Due = Date.Parse(Later.Header)
        Assert.InRange(Due, Date.UtcNow.AddHours(2).AddMinutes(-1), Date.UtcNow.AddHours(2).AddMinutes(1))
        Assert.Equal("After 2 Hours", Later.Description)
        Assert.Equal("", New clsActionScheduledExecution With {.ScheduleType = 10, .ExecuteOn = Date.UtcNow.AddDays(-1)}.Header)

        Dim Send As New clsActionMessage With {.ScheduleSend = True, .ScheduleInterval = 90, .SchedulePeriod = 1}
        Assert.InRange(Send.ScheduledDateUtc, Date.UtcNow.AddMinutes(89), Date.UtcNow.AddMinutes(91))
        Send.ScheduleInterval = 0
        Send.ScheduleOn = New Date(2030, 1, 2, 3, 4, 5)
        Assert.Equal(New Date(2030, 1, 2, 3, 4, 5), Send.ScheduledDateUtc)

        Dim Meeting As New clsActionOffice365Appointment
        For Each Pair In {("1 Minute", 1), ("15 Minutes", 15), ("1 Hour", 60), ("2 Hours", 120), ("7 Days", 10080), ("None", 0)}
            Meeting.ReminderMins = Pair.Item2
            Assert.Equal(Pair.Item1, Meeting.ReminderText)
        Next
        Meeting.ReminderText = "2 weeks"
        Assert.Equal(20160, Meeting.ReminderMins)

        Dim Automation = NewAutomation()
        Automation.Name = "Shared"
        Automation.Details = "For the library"
        Dim Template As New clsAutomationOnlineLibraryTemplate
        Template.SetFromAutomation(Automation)
        Assert.Equal(Automation._id, Template._id)
        Assert.Equal("Shared", Template.Name)
        Dim Restored = Newtonsoft.Json.JsonConvert.DeserializeObject(Of clsAutomation)(Template.Json)
        Assert.Equal(Automation._id, Restored._id)
        Assert.Equal(Automation.ActionList.Count, Restored.ActionList.Count)
    End Sub

End Class
