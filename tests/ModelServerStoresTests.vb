Imports System.IO
Imports ThinkAutomationCoreClasses.ThinkAutomation
Imports Xunit

''' <summary>
''' The server's small stores: OAuth providers, friendly API paths, message counts and the file log.
''' </summary>
Public Class ModelServerStoresTests

    Public Sub New()
        If TGlobals.LocalSettings Is Nothing Then
            TGlobals.LocalSettings = New clsThinkAutomationLocalSettings(Path.Combine(Path.GetTempPath(), "ModelTests")) With {.Settings = New clsSettings}
        End If
    End Sub

    Private Shared Function NewFolder() As String
        Dim Folder = Path.Combine(Path.GetTempPath(), $"ta-stores-{Guid.NewGuid:N}") & Path.DirectorySeparatorChar
        Directory.CreateDirectory(Folder)
        Return Folder
    End Function

    <Fact>
    Public Sub FindsOAuthProvidersByTypeAndNameAndBuildsScopes()
        ' The provider database opens with the stored (hidden) password; these are the lookups.
        Dim Folder = NewFolder()
        Dim Providers As New clsOAuthProviders(Folder)
        Assert.StartsWith($"Filename={Folder}MetaOAuthProviders.db;password=", Providers.ConnectionString)
        Dim JsonFile = Path.Combine(Folder, "provider.json")
        File.WriteAllText(JsonFile, "")
        Assert.False(Providers.AddNewProvider(JsonFile))

        Dim Acme = Newtonsoft.Json.JsonConvert.DeserializeObject(Of clsOAuthProvider)("{""ProviderType"":""Acme"",""Name"":""Acme Cloud"",""ScopesDefault"":[""read""]}")
        Providers.Items.Add(Acme)
        Assert.Same(Acme, Providers("ACME"))
        Assert.Same(Acme, Providers.ProviderForName("acme", "acme cloud"))
        Assert.Same(Acme, Providers.ProviderForId(Acme._id))
        ' An unknown type gives a new Generic provider.
        Assert.Equal("Generic", Providers("other").ProviderType)
        Assert.Equal({"Generic", "Acme"}, Providers.ProviderTypesList)
        ' Scopes are joined by the provider's separator (a space) without repeats.
        Assert.Equal("read write", Acme.Scope("Read;write"))
    End Sub

    <Fact>
    Public Sub MapsFriendlyApiPathsAndSavesThem()
        Dim Key = "Shop" & Guid.NewGuid.ToString("N")
        Dim Paths As New clsServerAPIPaths(True)
        Assert.Null(Paths.Add("", "source1", Key))
        Dim Added = Paths.Add("instance1", "source1", $" /{Key}\Orders/ ")
        Assert.Equal($"{Key.ToLower}/orders", Added.Path)
        Assert.Equal("addmessage?taid=source1", Added.TAPath)
        Assert.Same(Added, Paths($"{Key.ToUpper}/ORDERS"))
        Paths.Add("instance1", "source2", $"{Key}/forms", "form")
        Paths.Save()

        Dim Reloaded As New clsServerAPIPaths(True)
        Assert.Equal("source1", Reloaded($"{Key}/orders").MessageSourceId)
        Assert.Equal("addmessage?taid=source1", Reloaded($"{Key}/orders").TAPath)
        Assert.Equal("form", Reloaded($"{Key}/forms").PageName)
        Reloaded.DeleteMessageSource("source1")
        Assert.Null(Reloaded($"{Key}/orders"))
        Assert.NotNull(Reloaded($"{Key}/forms"))
    End Sub

    <Fact>
    Public Sub CountsMessagesPerAutomationAndFolder()
        Dim Counts As New clsServerMessageCounts
        Counts.Increment("a1", "inbox")
        Counts.Increment("a1", "inbox")
        Counts.Increment("a1", Nothing)
        Counts.Count("a2", "inbox") = 5
        Counts.Move("a1", "done", "inbox", 1)
        Assert.Equal(1, Counts.Count("a1", "inbox"))
        Assert.Equal(1, Counts.Count("a1", "done"))
        Assert.Equal(3, Counts("a1"))
        Assert.Equal(8, Counts.Total)

        ' Folder counts list changed folders once; the automation-level entry is never listed.
        Dim Changed = Counts.FolderCounts("a1")
        Assert.Equal(2, Changed.Count)
        Assert.Null(Counts.FolderCounts("a1"))
        Assert.Equal(2, Counts.FolderCounts("a1", True).Count)

        Counts.Subtract("a2", "inbox", 9)
        Assert.Equal(0, Counts.Count("a2", "inbox"))
        Counts.Delete("a1", "done")
        Assert.Equal(0, Counts.Count("a1", "done"))
    End Sub

    <Fact>
    Public Sub WritesTheLogAndReadsItBackFromADate()
        Dim Folder = NewFolder()
        Dim Log As New clsLogging(Folder)
        Log.LogFileName = "ERRORS"
        Assert.Equal("ERRORS.LOG", Log.LogFileName)
        Dim Before = Date.Now.AddSeconds(-1)
        Assert.True(Log.AddToLog("  first entry  "))
        Assert.True(Log.AddToLog("second entry"))
        Log.FlushLog()
        Assert.True(Log.LogFileSize > 0)
        Dim Text = Log.GetLogFromDate(Before)
        Assert.Contains(" first entry" & vbLf, Text)
        Assert.Contains(" second entry", Text)
        Assert.Equal("", Log.GetLogFromDate(Date.Now.AddMinutes(5)))

        Assert.True(Log.AddToDebugLog("debugging"))
        Assert.True(Log.ClearLogs)
        Assert.False(File.Exists(Path.Combine(Folder, "ERRORS.LOG")))
        Assert.False(File.Exists(Path.Combine(Folder, "DEBUG.LOG")))
        Assert.Single(Directory.GetFiles(Folder, "PSL_*.log"))
    End Sub

End Class
