Imports ThinkAutomationCoreClasses.ThinkAutomation
Imports Xunit

''' <summary>
''' AI provider settings, solution counters and the template automations of the message sources.
''' </summary>
Public Class ModelSettingsTests

    Public Sub New()
        If TGlobals.LocalSettings Is Nothing Then
            TGlobals.LocalSettings = New clsThinkAutomationLocalSettings(IO.Path.Combine(IO.Path.GetTempPath(), "ModelTests")) With {.Settings = New clsSettings}
        End If
    End Sub

    <Fact>
    Public Sub KeepsOneDefaultAIProviderAndPassesItOnWhenDeleted()
        Dim Providers As New clsSettingsAIProviders
        Dim OpenAI As New clsSettingAIProvider With {.Provider = AIProviderType.OpenAI, .IsDefault = True}
        Dim Grok As New clsSettingAIProvider With {.Provider = AIProviderType.Grok}
        Providers.Add(OpenAI)
        Providers.Add(Grok)
        Assert.Same(OpenAI, Providers.AIProviderDefault)
        Assert.Same(OpenAI, Providers.AIProviderForEmbeddings)

        ' A new default clears the flag on the others.
        Dim Second As New clsSettingAIProvider With {.Provider = AIProviderType.Gemini, .IsDefault = True}
        Providers.Add(Second)
        Assert.False(OpenAI.IsDefault)
        Assert.Same(Second, Providers.AIProviderDefault)

        ' Deleting the default makes the first remaining provider the default.
        Providers.Delete(Second.Id)
        Assert.Equal(2, Providers.Count)
        Assert.Same(OpenAI, Providers.AIProviderDefault)
        Assert.Same(Grok, Providers(Grok.Id))
    End Sub

    <Fact>
    Public Sub ChangesAModelContextSizeOnlyWhenItDiffers()
        ' OpenAI is the enum's first member, so its models come from SetDefaults, as clsSettingsLoader does.
        Dim OpenAI As New clsSettingAIProvider With {.Provider = AIProviderType.OpenAI}
        OpenAI.SetDefaults()
        Dim Model = OpenAI.ModelForName("gpt-4.1-mini")
        Assert.Equal("gpt-4.1-mini", Model.Name)
        Dim Before = Model.MaxTokens

        Assert.True(OpenAI.ModelSetContextSize("GPT-4.1-MINI", Before + 1))
        Assert.Equal(Before + 1, OpenAI.ModelForName("gpt-4.1-mini").MaxTokens)
        Assert.Equal(Before + 1, OpenAI.Model.MaxTokens)
        ' The same size again, or a model the provider does not list, changes nothing.
        Assert.False(OpenAI.ModelSetContextSize("gpt-4.1-mini", Before + 1))
        Assert.False(OpenAI.ModelSetContextSize("no-such-model", 5))
    End Sub

    <Fact>
    Public Sub ProvidersNameTheirEndpointsAndModels()
        Dim Grok As New clsSettingAIProvider With {.Provider = AIProviderType.Grok}
        Assert.Equal("https://api.x.ai/v1/chat/completions", Grok.CompletionEndpoint)
        Assert.Equal("Grok (xAI) [grok-3-mini]", Grok.DisplayName)
        Assert.Equal({"grok-3-mini", "grok-3"}, Grok.Models.Select(Function(M) M.Name))
        Assert.Same(Grok.Model, Grok.ModelForName("GROK-3-MINI"))
        ' An unknown model on a listed provider gives the provider default.
        Assert.Equal("grok-3-mini", Grok.ModelForName("grok-9").Name)
        ' Asking again does not add the default model to the list a second time.
        Assert.Equal("grok-3-mini", Grok.ModelForName("grok-9").Name)
        Assert.Equal({"grok-3-mini", "grok-3"}, Grok.Models.Select(Function(M) M.Name))
        ' An Optima address too short to hold a port gives no end point.
        Assert.Equal("", New clsSettingAIProvider With {.Provider = AIProviderType.Optima, .OptimaEndpoint = "http"}.EndPoint)
        Assert.Contains("Grok (xAI) [grok-3-mini]", Grok.ActionDescription)
        Grok.Moderated = True
        Assert.Contains("(Moderated)", Grok.ActionDescription)

        ' Azure sends every call to its deployment and the bare key.
        Dim Azure As New clsSettingAIProvider With {.Provider = AIProviderType.Azure, .DeploymentEndpoint = "https://example.invalid/deploy", .APIKey = "k1"}
        Assert.Equal("https://example.invalid/deploy", Azure.CompletionEndpoint)
        Assert.Equal("", Azure.EmbeddingsEndPoint)
        Assert.False(Azure.UsingEmbeddings)
        Assert.Equal("k1", Azure.Authorization)
        Assert.Equal("Bearer k1", New clsSettingAIProvider With {.Provider = AIProviderType.Gemini, .APIKey = "k1"}.Authorization)
    End Sub

    <Fact>
    Public Sub WritesCounterPeriodsAsCsvRows()
        Dim Counter As New clsSolutionCounter With {.Name = "Orders"}
        Dim Value As New clsSolutionCounterValue With {.Value = "Shop"}
        Value.Periods.Add(New clsSolutionCounterPeriod With {.Period = "1", .Count = 4, .PeriodType = eSolutionCounterResetPeriod.DayOfWeek})
        Value.Periods.Add(New clsSolutionCounterPeriod With {.Period = "7", .Count = 2, .PeriodType = eSolutionCounterResetPeriod.Hour})
        Counter.Values.Add(Value)

        Dim Csv = Counter.ToCSVString
        Assert.StartsWith("Name,Value,Period,Counter", Csv)
        ' Day of week periods are zero-based: "1" is the second day.
        Assert.Contains($"Orders,Shop,{WeekdayName(2)},4", Csv)
        Assert.Contains("Orders,Shop,7,2", Csv)
    End Sub

    <Fact>
    Public Sub BuildsTheWebChatTemplateAutomation()
        Dim Solution As New clsSolution
        Dim Automation = Solution.Automations.CreateDefault
        Dim WebChat As New clsMessageSourceTypeWebChat
        WebChat.CreateDefaultAutomation(Automation, False, "Help")

        Dim Steps = Automation.ActionList
        Assert.True(Steps.IFBlocksClosed)
        Assert.True(Steps.SelectBlocksClosed)
        Dim Sets = Steps.List.Where(Function(A) A.ClassName = "Set").Select(Function(A) CType(A.ActionObject, clsActionSet)).ToList
        Assert.Equal(CInt(clsActionSet.SetActionOperationType.LowerCase), Sets(1).Operation)
        Dim TheIf = Steps.List.First(Function(A) A.ClassName = "If")
        Assert.Equal("[webchatstart]", TheIf.Condition.Lines(0).IsValue)
        Assert.Equal("", Steps.MissingVariablesMessage)
    End Sub

End Class
