Imports System.IO
Imports System.Xml.Linq
Imports ThinkAutomationCoreClasses
Imports ThinkAutomationCoreClasses.ThinkAutomation
Imports Xunit

Public Class GlobalsTests

    Private Shared Function NewDataFolder() As String
        Return Path.Combine(Path.GetTempPath(), "ta-globals-" & Guid.NewGuid.ToString("N"))
    End Function

    ''' <summary>A step row as clsAction builds it: panel, class description, step markup, end.</summary>
    Private Shared Function ParseRow(ClassDesc As String, Description As String) As XElement
        Return XElement.Parse(TGlobals.MarkupClassDesc(ClassDesc, Nothing) & Description & TGlobals.MarkUpEnd())
    End Function

    <Fact>
    Public Sub ActionDescriptionsAreWellFormedXaml()
        Dim attachments As New clsActionAttachments With {.Mask = "*.pdf & <b>", .SaveTo = "C:\Out", .AssignTo = "%Saved%", .Overwrite = True}
        Dim row As XElement = ParseRow(attachments.ClassDesc, attachments.ActionDescription)
        Dim ns As XNamespace = "http://schemas.microsoft.com/winfx/2006/xaml/presentation"
        Dim blocks = row.Elements(ns + "TextBlock").ToList
        ' The class description opens the row in the description style; text comes back unescaped.
        Assert.Equal("{DynamicResource SyntaxDescription}", blocks(0).Attribute("Style").Value)
        Assert.Contains(blocks, Function(b) b.Value = "*.pdf & <b>")
        ' The assign-to part has the "[Label: variable]" form clsAction moves to the front.
        Assert.Contains(blocks, Function(b) b.Value = "[Assign To: %Saved%]" AndAlso b.Attribute("Style").Value = "{DynamicResource SyntaxAssignTo}")

        Dim comment As New clsActionComment With {.Comment = "check <this> & that", .DontShowInLog = False}
        Assert.Equal("// check <this> & that (Log)", String.Join(" ", ParseRow("", comment.ActionDescription).Elements.Select(Function(e) e.Value)))

        ' Flow-control steps carry their own panel start.
        Dim logical As New clsActionLogical With {.LogicalType = clsActionLogical.LogicalTypeNo.GotoLabel, .LabelName = "Done"}
        Dim gotoRow As XElement = XElement.Parse(logical(Nothing) & TGlobals.MarkUpEnd())
        Assert.Equal("{DynamicResource ThemeSyntaxBold}", gotoRow.Elements.Last.Attribute("FontWeight").Value)
    End Sub

    <Fact>
    Public Sub EmptyPartsAddNoMarkup()
        Assert.Equal("", TGlobals.MarkUp(""))
        Assert.Equal("", TGlobals.MarkUpAssignTo(""))
        Assert.Equal("", TGlobals.MarkUpSchedule(New clsActionScheduledExecution))
    End Sub

    <Fact>
    Public Sub SettingsLoaderWritesDefaultsAndMigratesOnLoad()
        Dim local As New clsThinkAutomationLocalSettings(NewDataFolder())
        Dim loader As New clsSettingsLoader(local)
        ' The first load has no file: defaults, a new instance id, and the file written.
        Dim settings As clsSettings = loader.Load
        Assert.NotNull(settings)
        Assert.True(File.Exists(loader.SettingsFile))
        Assert.False(String.IsNullOrEmpty(settings._id))
        Assert.Equal("Admin", settings.DefaultUserName)
        ' The default e-mail style reaches the page the library makes: the test e-mail carries it inline.
        Dim previous = TGlobals.LocalSettings
        local.Settings = settings
        TGlobals.LocalSettings = local
        Try
            Dim body As String = New clsAutomationOutgoingMessage().TestEmailBody
            Assert.Matches("<body style=""[^""]*font-family", body)
            Assert.Matches("<h2[^>]* style=""[^""]*border-bottom", body)
        Finally
            TGlobals.LocalSettings = previous
        End Try

        ' Zero values from JSON fall back to the defaults; a legacy OpenAI key becomes a provider.
        Dim other As New clsSettingsLoader(New clsThinkAutomationLocalSettings(NewDataFolder()))
        other.SetFromJson("{""MaxProcessorTasks"":0,""EmailServerPort"":0,""OpenAIKeyEnc"":""abc""}")
        Dim migrated As clsSettings = other.Load
        Assert.Equal(8, migrated.MaxProcessorTasks)
        Assert.Equal(25, migrated.EmailServerPort)
        Assert.Equal(1, migrated.AIProviders.Count)
        ' Init always starts again from the defaults.
        Assert.Equal(0, other.Init.AIProviders.Count)

        settings.MaxProcessorTasks = 3
        Assert.True(loader.Save(settings))
        Dim reread As clsSettings = New clsSettingsLoader(local).Load
        Assert.Equal(3, reread.MaxProcessorTasks)
        Assert.Equal(settings._id, reread._id)

        ' A plain default password is hashed once with a new salt, and both are kept on later loads.
        reread.DefaultPassword = "Secret123"
        reread.DefaultUserSalt = ""
        Assert.True(loader.Save(reread))
        Dim hashed As clsSettings = New clsSettingsLoader(local).Load
        Assert.NotEqual("", hashed.DefaultUserSalt)
        Assert.Equal(New clsHashPassword().HashPassword("Secret123", hashed.DefaultUserSalt), hashed.DefaultPassword)
        Dim again As clsSettings = New clsSettingsLoader(local).Load
        Assert.Equal(hashed.DefaultPassword, again.DefaultPassword)
        Assert.Equal(hashed.DefaultUserSalt, again.DefaultUserSalt)
    End Sub

    <Fact>
    Public Sub WhiteListBlackListAndMaintenanceRules()
        Dim settings As New clsSettings
        settings.WhiteListIPAddresses = "10.*;192.168.1.5"
        Assert.True(settings.InWhiteList("10.1.2.3"))
        Assert.True(settings.InWhiteList("192.168.1.5"))
        Assert.True(settings.InWhiteList("127.0.0.1"))
        Assert.False(settings.InWhiteList("192.168.1.6"))
        Assert.False(settings.InWhiteList("110.0.0.1"))

        ' Loopback and a bare "*" are never blacklisted.
        settings.BlackListIPAddresses = "127.0.0.1;*;8.8.*"
        Assert.False(settings.InBlackList("127.0.0.1"))
        Assert.True(settings.InBlackList("8.8.4.4"))
        Assert.False(settings.InBlackList("9.9.9.9"))

        Dim now As Date = Date.Now
        settings.DailyMaintenanceTime = $"{now.AddMinutes(5):HH:mm}:00,{now:HH:mm}:00"
        Assert.True(settings.TimeForDailyMaintenance OrElse Date.Now.Minute <> now.Minute)
        settings.DailyMaintenanceTime = $"{now.AddHours(2):HH:mm}:00"
        Assert.False(settings.TimeForDailyMaintenance)
    End Sub

    <Fact>
    Public Sub RegistryKeepsValuesAndRegistrationStaysEmpty()
        Dim reg As New clsThinkAutomationRegistry
        Assert.True(reg.CreateRoots())
        Dim key As String = "GlobalsTest" & Guid.NewGuid.ToString("N")
        Dim writer As New clsThinkAutomationRegistry
        writer.StringValue(key) = "v1"
        Assert.Equal("v1", New clsThinkAutomationRegistry().StringValue(key))
        Assert.Equal("fallback", New clsThinkAutomationRegistry().StringValue(key & "x", "fallback"))

        ' No registration is stored: the edition checks stay in force.
        Dim local As New clsThinkAutomationLocalSettings(NewDataFolder())
        Assert.False(local.RegisteredProEdition)
        Assert.False(local.RegisteredCommunityEdition)
        Assert.False(local.RegisteredSerialSeldelioSoftware)
    End Sub

    <Fact>
    Public Sub PerformanceCountersRefresh()
        Dim counters As New clsServerPerformanceCounters
        Assert.True(counters.IsActive)
        ' One busy thread for a second: the CPU share matches the process's own processor time.
        Dim proc = Process.GetCurrentProcess
        Dim before = proc.TotalProcessorTime
        Dim clock = Stopwatch.StartNew
        Dim spinner As New Threading.Thread(Sub()
                                                Dim busy = Stopwatch.StartNew
                                                Do While busy.ElapsedMilliseconds < 1000
                                                Loop
                                            End Sub)
        spinner.Start()
        spinner.Join()
        counters.Refresh()
        proc.Refresh()
        Dim share = (proc.TotalProcessorTime - before).TotalMilliseconds / clock.ElapsedMilliseconds / Environment.ProcessorCount * 100
        Assert.InRange(counters.CPUPercent, share * 0.7, share * 1.3)
        Assert.True(counters.MemoryUsage > 0)
    End Sub

    <Fact>
    Public Sub TimeZonesByNameAndOffset()
        Dim tz As New clsTimeZone
        Assert.Equal(0, tz.GetTimeZoneBaseUtcOffsetMins("UTC"))
        ' Windows ids unknown to the system come from the TimeZones resource.
        Assert.Equal(330, tz.GetTimeZoneBaseUtcOffsetMins("Sri Lanka Standard Time"))
        ' The base offset leaves daylight saving out, whatever the date; one of the two is always in it.
        Assert.Equal(-480, tz.GetTimeZoneBaseUtcOffsetMins("America/Los_Angeles"))
        Assert.Equal(600, tz.GetTimeZoneBaseUtcOffsetMins("Australia/Sydney"))
        Assert.NotEqual("", tz.GetTimeZoneFromUtcOffsetMins(345))
    End Sub

    <Fact>
    Public Sub TextFilterMasksProfanityAndCardNumbers()
        Dim filter As New clsTextFilter
        Assert.True(filter.IsBadWord("Sh1t"))
        Assert.False(filter.IsBadWord("shipment"))
        Dim masked As String = filter.ProfanityRemove("what the fuck is this")
        Assert.Equal("what the fuck is this".Length, masked.Length)
        Assert.DoesNotContain("fuck", masked)
        ' A run of spaced single digits before the card does not stop the search.
        Assert.Equal("ref 1 2 3 4 5 6 7 8 then 4111 **** **** ****", filter.CreditCardRemove("ref 1 2 3 4 5 6 7 8 then 4111 1111 1111 1111"))
    End Sub

    <Fact>
    Public Sub SqlReservedWordsAreEnclosed()
        ' clsDatabaseSchemaTable encloses a column name only when it needs it or is a reserved word.
        Dim table As New clsDatabaseSchemaTable With {.Name = "Orders"}
        table.Columns.Add(New clsDatabaseSchemaColumn With {.Name = "Select", .DataType = "Int32"})
        table.Columns.Add(New clsDatabaseSchemaColumn With {.Name = "CustomerName", .DataType = "Int32"})
        Dim sql As String = table.CreateStatement(DatabaseType.MySQL)
        Assert.Contains("`Select`", sql)
        Assert.DoesNotContain("`CustomerName`", sql)
    End Sub

End Class
