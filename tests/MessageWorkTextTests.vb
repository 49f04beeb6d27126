Imports System.IO
Imports ThinkAutomationCoreClasses
Imports ThinkAutomationCoreClasses.ThinkAutomation
Imports Xunit

' Message work on text: HTML to text, regular expressions, dates, pass codes, Markdown, JSON diffs,
' help contents, CSS inlining and wrapped pages.
Public Class MessageWorkTextTests

    Public Sub New()
        MessageWorkFieldsTests.EnsureSettings()
    End Sub

    <Fact>
    Public Sub HtmlToTextDropsNavigationAndKeepsListsAndLinks()
        Dim Converter As New clsHTMLToTextConverter With {.IgnoreLinks = True,
            .HTML = "<html><body><nav>Home | About</nav><h2>Returns</h2><p>Send it <a href=""https://example.com/r"">here</a>.</p>" &
                    "<ul><li>Unused</li><li>Within 30 days</li></ul><footer>Copyright</footer></body></html>"}
        Dim Text As String = Converter.PlainText
        Assert.DoesNotContain("Home", Text)
        Assert.DoesNotContain("Copyright", Text)
        Assert.Contains("Send it here.", Text)
        Assert.DoesNotContain("example.com", Text)
        Assert.Contains("- Within 30 days", Text)
    End Sub

    <Fact>
    Public Sub RegexMatchesAndReplacesFirstOrAll()
        Dim Ops As New clsActionStringOps
        Assert.Equal("1" & Environment.NewLine & "22", Ops.RegexMatches("\d+", "a1b22", False, True))
        Assert.Equal("INV-7", Ops.RegexMatches("inv-\d", "see INV-7 and inv-8", True, False))
        Assert.Equal("", Ops.RegexMatches("x", "abc", False, False))
        ' Group references and parser markers work in the replacement.
        Assert.Equal("b-a" & vbCrLf & "cd", Ops.RegexReplace("(a)(b)", "abcd", "$2-$1<CRLF>", False, False))
        Assert.Equal("x x x", Ops.RegexReplace("\d", "1 2 3", "x", False, True))
        Assert.Equal("x 2 3", Ops.RegexReplace("\d", "1 2 3", "x", False, False))
        ' A bad pattern leaves the text as it was.
        Assert.Equal("abc", Ops.RegexReplace("(", "abc", "x", False, True))
    End Sub

    <Fact>
    Public Sub DateOperationsParseAddMeasureAndSplit()
        Dim Ops As New clsActionDateOps With {.OperationType = 4, .GetFrom = "2024-01-31 10:00", .Amount = "1", .Interval = "months", .Format = "yyyy-MM-dd"}
        Ops.Execute()
        Assert.Equal("2024-02-29", Ops.AssignResult)
        Ops = New clsActionDateOps With {.OperationType = 5, .GetFrom = "2024-03-01", .Amount = "2", .Interval = "weeks", .Format = "yyyy-MM-dd"}
        Ops.Execute()
        Assert.Equal("2024-02-16", Ops.AssignResult)
        Ops = New clsActionDateOps With {.OperationType = 3, .GetFrom = "2024-03-01 08:00", .GetTo = "2024-03-01 11:30", .Interval = "minutes", .IntervalFormat = 1}
        Ops.Execute()
        Assert.Equal("3h 30m", Ops.AssignResult)
        Ops = New clsActionDateOps With {.OperationType = 0, .GetFrom = "03/04/2024", .Locale = "en-GB", .LocaleTo = "en-US", .Format = "short date"}
        Ops.Execute()
        Assert.Equal("4/3/2024", Ops.AssignResult)
        Ops = New clsActionDateOps With {.OperationType = 7, .GetFrom = "2024-01-01 00:00:00", .Utc = True}
        Ops.Execute()
        Assert.Equal("1704067200", Ops.AssignResult)
        Ops = New clsActionDateOps With {.OperationType = 9, .GetFrom = "2024-07-15"}
        Ops.Execute()
        Assert.Equal("7", Ops.AssignResult)
        ' Text that is no date gives "0" for a part.
        Ops = New clsActionDateOps With {.OperationType = 8, .GetFrom = "soon"}
        Ops.Execute()
        Assert.Equal("0", Ops.AssignResult)
    End Sub

    <Fact>
    Public Sub PassCodesUseTheChosenCharacters()
        Dim Code As String = New clsActionPassCode With {.CharType = 1, .CharNumb = 12}.Create
        Assert.Matches("^[a-zA-Z0-9]{12}$", Code)
        ' No character repeats the one before it.
        Assert.All(Enumerable.Range(1, 11), Sub(i) Assert.NotEqual(Code(i - 1), Code(i)))
        Assert.Matches("^[0-9]{6}$", New clsActionPassCode With {.CharType = 3}.Create)
        Assert.Matches("^[a-z]{8}$", New clsActionPassCode With {.CharType = 0, .CharNumb = 8, .IncludeUpper = False}.Create)
        Assert.Matches("^[A-Z][a-z]+[0-9]{4}$", New clsActionPassCode With {.CharType = 4, .CharNumb = 4}.Create)
        ' A type outside 0-5 has no characters and gives "" (on a task, so a hang fails the test).
        Dim Unknown = Threading.Tasks.Task.Run(Function() New clsActionPassCode With {.CharType = 9, .CharNumb = 4}.Create)
        Assert.True(Unknown.Wait(5000))
        Assert.Equal("", Unknown.Result)
    End Sub

    <Fact>
    Public Sub MarkdownBecomesHtmlWithScriptsKept()
        Dim MD As New clsMarkDownToHTML
        Dim Html As String = MD.HTMLFromMarkDown("# Title" & vbCrLf & "Some **bold** text" & vbCrLf & "<script>var a = '**x**';</script>")
        Assert.Contains("<h1", Html)
        Assert.Contains("<strong>bold</strong>", Html)
        Assert.Contains("<script>var a = '**x**';</script>", Html)
        Assert.Equal("<a target=""_blank"" href=""https://example.com"">link</a>", MD.HTMLFromMarkDown("[link](https://example.com)", True, False, True).Trim)
        Dim Page As String = MD("Hello", "Tom & Jerry")
        Assert.Contains("<title>Tom &amp; Jerry</title>", Page)
        Assert.Contains("Hello", Page)
    End Sub

    <Fact>
    Public Sub JsonDiffPatchesBackToThePreviousVersion()
        Dim Diff As New clsJsonDiff
        Dim Previous As String = "{""name"":""Orders"",""steps"":3}"
        Dim Current As String = "{""name"":""Orders"",""steps"":4}"
        Dim Patch As String = Diff.JsonDiff(Current, Previous)
        Assert.Contains("steps", Patch)
        Assert.Equal(3, CInt(Newtonsoft.Json.Linq.JObject.Parse(Diff.JsonPatched(Current, Patch))("steps")))
        Assert.Equal("", Diff.JsonDiff(Current, Current))

        Dim Automation = MessageWorkFieldsTests.NewAutomation()
        Dim Before = Automation.GetCopy
        Automation.Name = "Renamed"
        Dim AutoPatch As String = Diff(Automation, Before)
        Assert.Contains("Renamed", AutoPatch)
        Assert.Contains("""Name"":""Incoming""", Diff.AutomationRevertedJson(Automation, AutoPatch).Replace(" ", ""))
    End Sub

    <Fact>
    Public Sub HelpContentsGiveATopicWithItsSubtopics()
        Dim HelpFile As String = Path.Combine(Path.GetTempPath(), "MessageWork-Help_File.md")
        File.WriteAllText(HelpFile, String.Join(vbCrLf, {"# Actions", "All actions.", "## Send Email", "Sends mail.", "```", "# not a heading", "```",
            "### Attachments", "Adds files.", "## Set Variable", "Sets a value."}))
        Dim Contents As New clsMarkdownContents(HelpFile)
        Contents.Load()
        Assert.Equal("MessageWork Help File", Contents.RootTitle)
        Dim Section As String = Contents.ContentForAndBelowHeading("send email")
        Assert.Contains("Sends mail.", Section)
        Assert.Contains("# not a heading", Section)
        Assert.Contains("### Attachments" & Environment.NewLine & "Adds files.", Section)
        Assert.DoesNotContain("Sets a value", Section)
        Assert.Equal("Actions: Send Email", Contents(Contents.TopicForHeading("Attachments")))
        Assert.Equal("", Contents.ContentForAndBelowHeading("Nothing"))
    End Sub

    <Fact>
    Public Sub CssIsMovedInlineAndWrappedPagesUseIt()
        Dim Inline As New clsHTMLCSSInline
        Dim Html As String = Inline("<html><head><style>p.note { color: red; }</style></head><body><p class=""note"">Hi</p></body></html>")
        Assert.Matches("<p class=""note"" style=""color: ?red", Html)
        Assert.Equal("plain text", Inline("plain text"))

        Dim Wrapper As New clsActionHTMLWrapper With {.TextToWrap = "Your **order** shipped", .Title = "Order & Co", .ConvertToInlineStyles = True}
        Dim Page As String = Wrapper.HTML
        Assert.Contains("<title>Order &amp; Co</title>", Page)
        Assert.Contains("<strong>order</strong>", Page)
        Assert.DoesNotContain("<style", Page.Substring(Page.IndexOf("<body", StringComparison.OrdinalIgnoreCase)))
    End Sub

End Class
