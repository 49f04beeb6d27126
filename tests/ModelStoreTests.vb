Imports System.IO
Imports LiteDB
Imports Newtonsoft.Json
Imports ThinkAutomationCoreClasses.ThinkAutomation
Imports Xunit

''' <summary>
''' Solutions, automations, message sources and users kept in LiteDB files and as JSON, the
''' registries that hold them, solution copies, packages and solution folders.
''' </summary>
Public Class ModelStoreTests

    Public Sub New()
        If TGlobals.LocalSettings Is Nothing Then
            TGlobals.LocalSettings = New clsThinkAutomationLocalSettings(Path.Combine(Path.GetTempPath(), "ModelTests")) With {.Settings = New clsSettings}
        End If
    End Sub

    Private Shared Function NewFile(Extension As String) As String
        Return Path.Combine(Path.GetTempPath(), $"ta-model-{Guid.NewGuid:N}.{Extension}")
    End Function

    ''' <summary>A solution with one automation (a Set step) and one source that runs it.</summary>
    Private Shared Function NewSolution(Name As String) As clsSolution
        Dim Solution As New clsSolution With {.Name = Name}
        Dim Automation = Solution.Automations.CreateDefault
        Automation.Name = "Orders"
        Dim TheSet = CType(Automation.ActionList.Create("Set").ActionObject, clsActionSet)
        TheSet.Name = "Total"
        TheSet.Value = "5"
        Dim Source As New clsMessageSource With {.Name = "Inbox", .AutomationId = Automation._id}
        Source.SetSolution(Solution)
        Solution.MessageSources.Add(Source)
        Return Solution
    End Function

    Private Shared Function AddCall(Solution As clsSolution, Name As String, CalledId As String) As clsAutomation
        Dim Caller = Solution.Automations.CreateDefault
        Caller.Name = Name
        CType(Caller.ActionList.Create("Call").ActionObject, clsActionCallAutomation).AutomationId = CalledId
        Return Caller
    End Function

    <Fact>
    Public Sub SavesAndLoadsTheMetaDataInLiteDB()
        Dim Solution = NewSolution("Shop")
        Dim Automation = Solution.Automations.First
        Dim Source = Solution.MessageSources.First
        Dim User As New clsUsers
        Dim Ann = User.Create("ann")
        Ann.SetSolution(Solution)
        Dim File = NewFile("db")

        Assert.True(Solution.Save(File))
        Assert.True(Automation.Save(File))
        Assert.True(Source.Save(File))
        Assert.True(Ann.Save(File))
        ' A second save updates the same record.
        Solution.ContactName = "Bob"
        Assert.True(Solution.Save(File))
        ' User names are unique in the file.
        Assert.False(New clsUser With {.UserName = "ann"}.Save(File))

        Using db As New LiteDatabase(File)
            Dim LoadedSolution = Assert.Single(db.GetCollection(Of clsSolution)("Solutions").FindAll)
            Assert.Equal(Solution._id, LoadedSolution._id)
            Assert.Equal("Bob", LoadedSolution.ContactName)

            Dim LoadedAutomation = db.GetCollection(Of clsAutomation)("Automations").FindById(Automation._id)
            LoadedAutomation.SetSolution(LoadedSolution)
            Assert.Equal("Total", Assert.IsType(Of clsActionSet)(Assert.Single(LoadedAutomation.ActionList.List).ActionObject).Name)

            Dim LoadedSource = Assert.Single(db.GetCollection(Of clsMessageSource)("MessageSources").Find(Query.EQ("SolutionId", Solution._id)))
            Assert.Equal(Automation._id, LoadedSource.AutomationId)

            Dim LoadedUser = Assert.Single(db.GetCollection(Of clsUser)("Users").FindAll)
            Assert.Equal("ann", LoadedUser.UserName)
            Assert.Equal(Solution._id, Assert.Single(LoadedUser.SolutionIds))
        End Using

        ' The JSON forms carry the same data.
        Dim FromJson = JsonConvert.DeserializeObject(Of clsAutomation)(Automation.ToString)
        FromJson.SetSolution(Solution)
        Assert.Equal(Automation.ToString, FromJson.ToString)
        Assert.Equal(Source.ToString, JsonConvert.DeserializeObject(Of clsMessageSource)(Source.ToString).ToString)
        Assert.Equal("Bob", JsonConvert.DeserializeObject(Of clsSolution)(Solution.ToString).ContactName)
    End Sub

    <Fact>
    Public Sub UsersAreUniqueByNameAndLimitedToTheirSolutions()
        Dim Users As New clsUsers
        Dim Ann = Users.Create("ann")
        Assert.NotNull(Ann)
        Assert.Null(Users.Create("ann"))
        Assert.Null(Users.Create(""))
        Assert.Same(Ann, Users.UserForUsername("ann"))
        Assert.Null(Users.UserForUsername("ANN"))

        Dim Mine As New clsSolution
        Dim Other As New clsSolution
        Dim Library As New clsSolution With {.IsLibrary = True}
        ' No solutions listed means no restriction.
        Assert.True(Ann.HasAccessToSolution(Other))
        Ann.SetSolution(Mine)
        Assert.True(Ann.HasAccessToSolution(Mine))
        Assert.False(Ann.HasAccessToSolution(Other))
        Assert.True(Ann.HasAccessToSolution(Library))
        Assert.False(Ann.HasAccessToSolution(Nothing))
        Ann.Rights.Administrator = True
        Assert.True(Ann.HasAccessToSolution(Other))
    End Sub

    <Fact>
    Public Sub AuthDataStaysTheSameUntilThePasswordChanges()
        Dim User As New clsUser With {.UserName = "bob", .Password = "secret"}
        Dim First = User.AuthDataToHash
        Assert.StartsWith("secretbob", First)
        Assert.Same(First, User.AuthDataToHash)
        Assert.True(User.AuthenticationExpires > Date.UtcNow.AddDays(6))
        User.Password = "other"
        Assert.StartsWith("otherbob", User.AuthDataToHash)
    End Sub

    <Fact>
    Public Sub RegistriesFindItemsAcrossSolutions()
        Dim Solutions As New clsSolutions
        Dim Shop = NewSolution("Shop")
        Dim Office = NewSolution("Office")
        Assert.Same(Shop, Solutions.Add(Shop))
        Assert.Null(Solutions.Add(Shop))
        Solutions.Add(Office)
        Solutions.Add(New clsSolution With {.Name = "Lib", .IsLibrary = True})

        Dim OfficeAutomation = Office.Automations.First
        Assert.Same(OfficeAutomation, Solutions.FindAutomation(OfficeAutomation._id))
        Assert.Same(Office.MessageSources.First, Solutions.FindMessageSource(Office.MessageSources.First._id))
        ' Found ids are cached; removing a solution drops the cache.
        Assert.True(Solutions.Remove(Office._id))
        Assert.Null(Solutions.FindAutomation(OfficeAutomation._id))

        Assert.Same(Shop, Solutions.SolutionForName(" SHOP "))
        Assert.Null(Solutions.SolutionForName("shop", Shop._id))
        Assert.Equal("1 solution (1 automation) (1 message source)", Solutions.CountText)

        ' Automations are listed by name.
        Dim Alpha = Shop.Automations.CreateDefault
        Alpha.Name = "Alpha"
        Assert.Equal({"Alpha", "Orders"}, Shop.Automations.SortedList.Select(Function(A) A.Name))
        Assert.Null(Shop.Automations.Add(Alpha))
        Assert.Null(Shop.Automations("missing"))
        Assert.True(Shop.Automations.Remove(Alpha._id))
        Assert.False(Shop.Automations.Remove(Alpha._id))
    End Sub

    <Fact>
    Public Sub CopiesASolutionWithNewIdsAndRelinksCalls()
        Dim Solution = NewSolution("Shop")
        Dim Orders = Solution.Automations.First
        AddCall(Solution, "Caller", Orders._id)
        Dim Copy = Solution.CreateCopy
        Assert.NotEqual(Solution._id, Copy._id)
        Assert.Equal("Shop", Copy.Name)

        Dim CopiedOrders = Copy.Automations.Items.Values.Single(Function(A) A.Name = "Orders")
        Dim CopiedCaller = Copy.Automations.Items.Values.Single(Function(A) A.Name = "Caller")
        Assert.NotEqual(Orders._id, CopiedOrders._id)
        Assert.Equal(CopiedOrders._id, CType(CopiedCaller.ActionList.List(0).ActionObject, clsActionCallAutomation).AutomationId)
        Dim CopiedSource = Copy.MessageSources.First
        Assert.NotEqual(Solution.MessageSources.First._id, CopiedSource._id)
        Assert.Equal(CopiedOrders._id, CopiedSource.AutomationId)
        Assert.Same(Copy, CopiedSource.Solution)

        ' Lookups over the copy.
        Assert.Equal("Caller", Copy.CalledAutomationNames(CopiedOrders))
        Assert.True(Copy.IsCalledAutomation(CopiedOrders))
        Assert.False(Copy.IsCalledAutomation(CopiedCaller))
        Assert.Equal(CopiedOrders._id, Assert.Single(Copy.CalledAutomationIds))
    End Sub

    <Fact>
    Public Sub NamesCallersAcrossSolutionsAndCopiesAnAutomation()
        Dim Solutions As New clsSolutions
        Dim Shop = NewSolution("Shop")
        Dim Office = NewSolution("Office")
        Solutions.Add(Shop)
        Solutions.Add(Office)
        Dim Orders = Shop.Automations.First
        AddCall(Shop, "Local", Orders._id)
        AddCall(Office, "Remote", Orders._id).Enabled = False
        Dim Names = Orders.CalledByAutomationNames(Solutions)
        Assert.Equal(2, Names.Count)
        Assert.Contains("Local", Names)
        Assert.Contains("Office: Remote (Disabled)", Names)

        Dim Copy = Orders.GetCopy
        Assert.Equal("Orders", Copy.Name)
        Assert.NotEqual(Orders._id, Copy._id)
        Assert.Equal(1, Copy.ActionList.Count)
        Assert.NotEqual(Orders.ActionList.List(0)._id, Copy.ActionList.List(0)._id)

        ' Each automation has its own temp folder under the local temp path.
        Assert.StartsWith(TGlobals.LocalSettings.TempPath, Orders.TempPath)
        Assert.Contains(Orders._id, Orders.TempPath)
        Assert.True(Directory.Exists(Orders.TempPath))
        Assert.NotEqual(Orders.TempPath, Copy.TempPath)
        Assert.True(Orders.DeleteTempPath)
    End Sub

    <Fact>
    Public Sub ExportsAndImportsASolutionPackageWithItsCustomActions()
        Dim Solution = NewSolution("Packaged")
        Dim Library As New clsCustomActions
        Dim Used As New clsActionCustom With {.CustomClassName = "Greeter", .ClassDesc = "Greet"}
        Used.Settings.Add(New clsActionCustomSetting With {.Name = "Who", .Label = "Who"})
        Library.Add(Used)
        Library.Add(New clsActionCustom With {.CustomClassName = "Unused"})
        Solution.CustomActions = Library
        Dim Step1 = Solution.Automations.First.ActionList.Create("greeter")
        Assert.Equal("Custom", Step1.ClassName)
        Assert.Equal(Used._id, CType(Step1.ActionObject, clsActionCustom).LibraryId)

        Dim File = NewFile("tapkg")
        Dim Packager As New clsMetaPackager
        Assert.True(Packager.Export(Solution, Library, File), Packager.LastError)
        Dim Loaded = New clsMetaPackager().Import(File)
        Assert.NotNull(Loaded)
        Assert.Equal(Solution._id, Loaded._id)
        Assert.Equal(1, Loaded.MessageSources.Count)
        Dim LoadedAutomation = Loaded.Automations.First
        Assert.Equal(2, LoadedAutomation.ActionList.Count)
        Assert.Same(Loaded, LoadedAutomation.Solution)
        Dim Actions = New clsMetaPackager().ImportCustomActions(File)
        Assert.Equal("Greeter", Assert.Single(Actions.Items.Values).CustomClassName)

        Assert.Null(New clsMetaPackager().Import(File & ".missing"))
    End Sub

    <Fact>
    Public Sub KeepsSolutionDocumentsInANamedFolder()
        Dim Solution As New clsSolution With {.Name = "Docs " & Guid.NewGuid.ToString("N")}
        Dim Root = Solution.DocumentRoot
        Assert.StartsWith(TGlobals.LocalSettings.DataPath, Root)
        Assert.True(Directory.Exists(Root))

        ' Virtual paths start with a drive and map below the root, and back.
        Dim Drive = DriveFromPath(Root)
        Assert.Equal($"{Root}In\Old\", Solution.DocumentRootFromVirtualPath("A:\In\Old"))
        Assert.Equal(Root, Solution.DocumentRootFromVirtualPath(""))
        Assert.Equal($"{Drive}In\", Solution.DocumentRootVirtualPath($"{Root}In"))
        Assert.Equal(Drive, Solution.DocumentRootVirtualPath(Root.ToUpper))
        ' A sub-folder's virtual path maps back to the same folder.
        Assert.Equal($"{Root}In\Old\", Solution.DocumentRootFromVirtualPath(Solution.DocumentRootVirtualPath($"{Root}In\Old")))

        Dim NewName = "Renamed" & Guid.NewGuid.ToString("N")
        Assert.True(Solution.RenameDocumentRoot(NewName))
        Assert.False(Directory.Exists(Root))
        Solution.Name = NewName
        Solution.ClearForReload()
        Dim Moved = Solution.DocumentRoot
        Assert.Equal($"{TGlobals.LocalSettings.DataPath}{NewName}\", Moved)
        Assert.True(Directory.Exists(Moved))
        Assert.True(Solution.DeleteDocumentRoot)
        Assert.False(Directory.Exists(Moved))

        Assert.False(New clsSolution With {.Name = " Temp "}.NameIsValid)
    End Sub

    <Fact>
    Public Sub SummarisesTheSolutionAndDescribesItsApi()
        Dim Solution = NewSolution("Shop")
        Dim Second = Solution.Automations.CreateDefault
        Second.Name = "Busy"
        Second.ProcessInfo.MessagesToday = 9
        Dim Summary = Solution.SummaryMarkdown
        Assert.Contains("### Message Sources", Summary)
        Assert.Contains("| Inbox (Disabled) | API | Orders |", Summary)
        ' The busiest automation comes first.
        Dim Automations = Summary.Substring(Summary.IndexOf("### Automations"))
        Assert.True(Automations.IndexOf("| Busy ") < Automations.IndexOf("| Orders "))

        Dim Api = Newtonsoft.Json.Linq.JObject.Parse(Solution.OpenAPIJson)
        Assert.Equal("3.1.0", Api("openapi").ToString)
        Assert.Equal("Shop", Api("info")("title").ToString)
        Assert.Equal(2, Api("servers").Count)
        Assert.Equal(TGlobals.LocalSettings.LocalApiURL(True), Api("servers")(1)("url").ToString)
    End Sub

End Class
