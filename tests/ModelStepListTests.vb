Imports ThinkAutomationCoreClasses.ThinkAutomation
Imports Xunit

''' <summary>
''' Step lists of an automation: editing, the step factory, block checks, nesting and the designer
''' views built from them.
''' </summary>
Public Class ModelStepListTests

    Public Sub New()
        ' The variable lists read the server settings of this instance.
        If TGlobals.LocalSettings Is Nothing Then
            TGlobals.LocalSettings = New clsThinkAutomationLocalSettings(IO.Path.Combine(IO.Path.GetTempPath(), "ModelTests")) With {.Settings = New clsSettings}
        End If
    End Sub

    Private Shared Function NewAutomation() As clsAutomation
        Dim Solution As New clsSolution With {.Name = "Tests"}
        Dim Automation As clsAutomation = Solution.Automations.CreateDefault
        Automation.Name = "Steps"
        Return Automation
    End Function

    Private Shared Sub AddStep(Steps As clsActions, ClassName As String)
        Assert.NotNull(Steps.Create(ClassName))
    End Sub

    Private Shared Function ClassNames(Steps As clsActions) As String
        Return String.Join(",", Steps.List.Select(Function(A) A.ClassName))
    End Function

    <Fact>
    Public Sub EditsTheStepListAndKeepsLineNumbers()
        Dim Steps = NewAutomation().ActionList
        Dim A = Steps.Create("Comment")
        Dim B = Steps.Create("Set")
        Dim C = Steps.Create("Counter")
        Dim D = Steps.Create("Hash")
        Assert.Equal("Comment,Set,Counter,Hash", ClassNames(Steps))

        ' The moved step lands just before the target.
        Assert.True(Steps.MoveAction(A._id, C._id))
        Assert.Equal("Set,Comment,Counter,Hash", ClassNames(Steps))
        Assert.Equal(1, A.Index)

        Assert.False(Steps.Swap(B._id, B._id))
        Assert.True(Steps.Swap(B._id, D._id))
        Assert.Equal("Hash,Comment,Counter,Set", ClassNames(Steps))

        ' An unknown id inserts at the top (InsertBefore) or at the end (InsertAfter).
        Dim E = Steps.GetNew("Math")
        Assert.True(Steps.InsertBefore(E, "nope"))
        Dim F = Steps.GetNew("Ping")
        Assert.True(Steps.InsertAfter(F, A._id))
        Assert.Equal("Math,Hash,Comment,Ping,Counter,Set", ClassNames(Steps))
        Assert.Same(F, Steps(F._id))
        Assert.Equal(4, Steps.ActionLineNumberFromID(F._id))

        Steps.Delete(E)
        Assert.Equal(0, D.Index)
        Assert.Equal(5, Steps.Count)
    End Sub

    <Fact>
    Public Sub DeletesAWholeBlockAndChecksBlocks()
        Dim Steps = NewAutomation().ActionList
        Steps.AddComment("start")
        Dim TheIf = Steps.Create("If")
        AddStep(Steps, "If")
        AddStep(Steps, "EndIf")
        AddStep(Steps, "Set")
        AddStep(Steps, "Else")
        AddStep(Steps, "Set")
        AddStep(Steps, "EndIf")
        Steps.AddReturn("done")
        Assert.True(Steps.IFBlocksClosed)
        Assert.True(Steps.IFElseBlocksClosed)

        ' A closer outside its block is marked invalid.
        Dim Stray = Steps.Create("NextLoop")
        Assert.False(Stray.IsValid)
        Assert.Equal("Not currently in a For Each block", Stray.IsValidError)
        Assert.False(Steps.LoopBlocksClosed)
        Steps.Delete(Stray)
        Assert.True(Steps.LoopBlocksClosed)

        AddStep(Steps, "SelectCase")
        Assert.False(Steps.SelectBlocksClosed)
        AddStep(Steps, "EndSelect")
        Assert.True(Steps.SelectBlocksClosed)

        Steps.DeleteLogicalBlock(TheIf)
        Assert.Equal("Comment,Return,SelectCase,EndSelect", ClassNames(Steps))

        ' A Case block goes up to the next Case; a second Else right after If fails the check.
        Dim TheCase = Steps.Create("Case")
        AddStep(Steps, "Set")
        AddStep(Steps, "Case")
        Steps.DeleteLogicalBlock(TheCase)
        Assert.Equal("Comment,Return,SelectCase,EndSelect,Case", ClassNames(Steps))
        AddStep(Steps, "If")
        AddStep(Steps, "Else")
        AddStep(Steps, "Else")
        AddStep(Steps, "EndIf")
        Assert.False(Steps.IFElseBlocksClosed)
    End Sub

    <Fact>
    Public Sub NestsStepsUnderTheirBlocks()
        Dim Steps = NewAutomation().ActionList
        Dim TheIf = Steps.Create("If")
        Dim TheLoop = Steps.Create("ForEach")
        Dim Inner = Steps.Create("Set")
        Dim TheNext = Steps.Create("NextLoop")
        Dim TheEnd = Steps.Create("EndIf")

        Assert.Equal(2, Inner.IndentationLevel)
        Assert.Equal(1, TheNext.IndentationLevel)
        Assert.Equal(0, TheEnd.IndentationLevel)
        Assert.Equal(TheLoop._id, Inner.ParentId)
        ' A closer belongs to the parent of the block it closes.
        Assert.Equal(TheIf._id, TheNext.ParentId)
        Assert.Equal("", TheEnd.ParentId)

        ' The designer indents each level by 10.
        Dim Xaml = Steps.Xaml
        Assert.StartsWith("<StackPanel", Xaml)
        Assert.Contains("<Border Padding=""20,0,0,0"">", Xaml)
    End Sub

    ''' <summary>The stored form of a step: a Send Email step writes its schedule time as computed at that moment.</summary>
    Private Shared Function Stored(Json As String) As String
        Dim Obj = Newtonsoft.Json.Linq.JObject.Parse(Json)
        Obj.Remove("ScheduledDateUtc")
        Return Obj.ToString
    End Function

    <Fact>
    Public Sub FactoryBuildsEveryStepAndRestoresItFromJson()
        Dim Steps = NewAutomation().ActionList
        Dim Names As String() = {"aidatabaselookup", "attachments", "azureblob", "azurecosmos", "azurefile", "azurefilelink", "azureform", "azuretable", "azurequeue", "browsercaps", "builtinknowledgestore", "builtinstore", "builtinstorefiles", "builtinstorekeyvalue", "call", "cloudstorage", "comment", "counter", "crmget", "crmupdate", "crmquery", "csv", "csvread", "csvparse", "csvtohtml", "compression", "custom", "databasebackup", "databaselookup", "databaseupdate", "databaseupdatemulti", "databasecommand", "databasemongo", "databaselookupmongo", "databaseopenreader", "databaseupdatecustom", "dateops", "deletescheduled", "dns", "documentcreate", "documentconvert", "documenttotext", "documentocr", "encryption", "excel", "excellookup", "extractfield", "extractaddress", "extractsignature", "fileops", "foreach", "forward", "ftp", "ftpdownload", "fts", "geoip", "getcountry", "hash", "htmlwrapper", "httpdownload", "httpget", "httppost", "httpcheckssl", "httpsoap", "icalendar", "json", "jsonget", "jsontohtml", "jsonupdate", "logical", "if", "else", "endif", "end", "label", "goto", "nextloop", "exitloop", "continueloop", "return", "selectcase", "case", "endselect", "dropmessage", "listoperation", "loglevel", "math", "message", "messagestorefolder", "messagestoreoperation", "oauth", "office365appointment", "office365contact", "office365note", "office365movemessage", "office365getpresence", "office365updatemessage", "onerror", "openai", "outlookmsg", "passcode", "ping", "pdfappend", "pdfconvert", "pdfsign", "phonenumber", "powershell", "presentationconvert", "print", "replace", "report", "run", "script", "saveaspdf", "sendteamsmessage", "sentimentclassify", "sentimentget", "sentimentlearn", "service", "set", "setflag", "sharepointgetitem", "sharepointputitem", "sharepointupload", "slack", "ssh", "spider", "spreadsheet", "stringops", "textfile", "texttospeech", "tokenize", "translate", "translatedetect", "translatespeak", "twiliocall", "twiliosms", "twiliowait", "twitter", "validation", "vectordb", "waitforwebhook", "webformredirect", "webchatbutton", "wordmerge", "xerocontact"}
        Dim Failed As New List(Of String)
        For Each Name As String In Names
            Dim ClassName As String = Name
            Dim Built = Steps.NewObject(ClassName)
            If Built Is Nothing Then Failed.Add(Name) : Continue For
            Dim Json As String = Stored(Built.ToString)
            Dim Again = Steps.NewObject(ClassName, Json)
            If Again Is Nothing OrElse Stored(Again.ToString) <> Json Then Failed.Add(Name & " (json)")
        Next
        Assert.Empty(Failed)
        ' An unknown name gives Nothing (it is not a custom action of the solution either).
        Assert.Null(Steps.NewObject("NoSuchStep"))
    End Sub

    <Fact>
    Public Sub ReloadsStepObjectsFromTheAutomationJson()
        Dim Automation = NewAutomation()
        Dim TheSet = CType(Automation.ActionList.Create("Set").ActionObject, clsActionSet)
        TheSet.Name = "Total"
        TheSet.Value = "5"
        Dim TheIf = Automation.ActionList.Create("If")
        TheIf.Condition.Add(New clsConditionLine With {.IfValue = "%Total%", .IsOperator = IsOperatorType.GreaterThan, .IsValue = "3"})
        AddStep(Automation.ActionList, "EndIf")
        Dim Loaded = Newtonsoft.Json.JsonConvert.DeserializeObject(Of clsAutomation)(Automation.ToString)
        Loaded.SetSolution(New clsSolution)
        Assert.Equal(3, Loaded.ActionList.Count)
        Dim LoadedSet = Assert.IsType(Of clsActionSet)(Loaded.ActionList.List(0).ActionObject)
        Assert.Equal("Total", LoadedSet.Name)
        Assert.IsType(Of clsActionLogical)(Loaded.ActionList.List(1).ActionObject)
        Dim Line = Assert.Single(Loaded.ActionList.List(1).Condition.Lines)
        Assert.Equal(IsOperatorType.GreaterThan, Line.IsOperator)
        Assert.Equal(2, Loaded.ActionList.List(2).Index)
    End Sub

    <Fact>
    Public Sub CopiesStepsWithNewIdsAndOwnConditions()
        Dim Automation = NewAutomation()
        Dim TheIf = Automation.ActionList.Create("If")
        TheIf.Condition.Add(New clsConditionLine With {.IfValue = "%a%", .IsValue = "b"})
        AddStep(Automation.ActionList, "EndIf")
        Dim Copy = Automation.GetCopy
        Assert.Equal(2, Copy.ActionList.Count)
        Dim CopiedIf = Copy.ActionList.List(0)
        Assert.NotEqual(TheIf._id, CopiedIf._id)
        Assert.Equal(CopiedIf._id, CopiedIf.ActionObject._id)
        ' The condition is a copy: changing it leaves the original as it was.
        CopiedIf.Condition.Lines(0).IsValue = "changed"
        Assert.Equal("b", TheIf.Condition.Lines(0).IsValue)
    End Sub

    <Fact>
    Public Sub ReportsVariablesUsedBeforeTheyAreCreated()
        Dim Steps = NewAutomation().ActionList
        Dim Known = CType(Steps.Create("Set").ActionObject, clsActionSet)
        Known.Name = "Known"
        Known.Value = "1"
        Dim User = CType(Steps.Create("Set").ActionObject, clsActionSet)
        User.Name = "Other"
        User.Value = "%Known% and %Unknown%"

        Dim Missing = Steps.MissingVariables
        Dim Item = Assert.Single(Missing)
        Assert.Equal("%Unknown%", Item.Value)
        Assert.Contains("%Unknown% is used on line", Steps.MissingVariablesMessage)
        Assert.Contains("Known", Steps.VariableNamesList())
    End Sub

    <Fact>
    Public Sub RejectsStepsThatWaitInsideADataReaderLoop()
        Dim Steps = NewAutomation().ActionList
        Dim TheLoop = CType(Steps.Create("ForEach").ActionObject, clsActionForEach)
        TheLoop.ObjectType = "Data Reader Row In"
        TheLoop.DataIn = "Orders"
        AddStep(Steps, "NextLoop")
        Assert.Equal("For Each Data Reader Row In has no data reader name Orders.", Steps.ForEachLoopsValid)
    End Sub

    <Fact>
    Public Sub ShowsConditionsInTheDesignerViews()
        Dim Automation = NewAutomation()
        Dim TheIf = Automation.ActionList.Create("If")
        TheIf.Condition.Add(New clsConditionLine With {.IfValue = "%Extension%", .IsOperator = IsOperatorType.ContainsOneOf, .IsValue = "pdf" & vbTab & "doc"})
        TheIf.Condition.Add(New clsConditionLine With {.IfValue = "%Name%", .IsOperator = IsOperatorType.IsNotBlank})
        Dim Inner = CType(Automation.ActionList.Create("Comment").ActionObject, clsActionComment)
        Inner.Comment = "inside"
        AddStep(Automation.ActionList, "EndIf")
        Dim Empty = Automation.ActionList.Create("If")
        AddStep(Automation.ActionList, "EndIf")
        Dim Text = Automation.PlainText
        Assert.Contains("If %Extension% Contains One Of pdf, doc And %Name% Is Not Blank", Text)
        Assert.Contains("If (No Condition)", Text)
        Assert.Contains("End If", Text)

        Dim Html = Automation.Html
        Assert.Contains("margin-left:10px;", Html)
        Assert.DoesNotContain("<TextBlock", Html)

        ' An End Processing step shows its condition before the verb.
        Dim EndStep = Automation.ActionList.Create("End")
        EndStep.Condition.Add(New clsConditionLine With {.IfValue = "%x%", .IsValue = "1"})
        Dim Logical = CType(EndStep.ActionObject, clsActionLogical)
        Dim Markup = Logical.LogicalTypeString(EndStep.Condition)
        Assert.True(Markup.IndexOf(">If<") < Markup.IndexOf("End Processing"))
        Assert.Contains(">=<", Markup)
    End Sub

    <Fact>
    Public Sub DetailedDesignerViewNamesSourcesCallersAndSteps()
        Dim Automation = NewAutomation()
        AddStep(Automation.ActionList, "Comment")
        Dim Source As New clsMessageSource With {.Name = "Inbox & Web", .AutomationId = Automation._id}
        Automation.Solution.MessageSources.Add(Source)
        Dim Office As New clsSolution With {.Name = "Office"}
        Dim Caller = Office.Automations.CreateDefault
        Caller.Name = "Remote"
        CType(Caller.ActionList.Create("Call").ActionObject, clsActionCallAutomation).AutomationId = Automation._id
        Dim Solutions As New clsSolutions
        Solutions.Add(Automation.Solution)
        Solutions.Add(Office)
        Dim Xaml = Automation.XamlDetailed(Solutions)
        ' Its sources, its callers (another solution's by solution and name), its own name and count, then its steps.
        Assert.Contains("<TextBlock FontWeight=""Bold"" Margin=""5,0,0,0"">Inbox &amp; Web</TextBlock>", Xaml)
        Assert.Contains("<TextBlock FontWeight=""Bold"">Office: Remote</TextBlock>", Xaml)
        Assert.Contains("<TextBlock FontWeight=""Bold"">Steps: 1 Actions</TextBlock>", Xaml)
        Assert.Contains(Automation.ActionList.Xaml, Xaml)
        Assert.Equal(4, Xml.Linq.XElement.Parse(Xaml).Elements.Count)
    End Sub

End Class
