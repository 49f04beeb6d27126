Imports ThinkAutomationCoreClasses.ThinkAutomation
Imports ThinkAutomationCoreClasses.Scripting
Imports Xunit

''' <summary>
''' The jobs that run on the Chilkat stand-in's JSON, CSV, XML and HTML classes, through the library's own
''' callers: HTML to Markdown and text, JSON and CSV to HTML and Markdown, Azure form results, the legacy
''' XML reader, message lists and the designer-script settings.
''' </summary>
Public Class ChilkatDataFormatTests

    Private Const PageHtml As String =
        "<html><head><title>Guide</title></head><body>" &
        "<nav><a href=""/home"">Menu link</a></nav>" &
        "<h2>Install</h2><p>Run the <b>setup</b> tool.</p>" &
        "<pre><code>dotnet build" & vbLf & "dotnet test</code></pre>" &
        "<table><thead><tr><th>Name</th><th>Size</th></tr></thead>" &
        "<tbody><tr><td>a.txt</td><td>12</td></tr><tr><td>b.txt</td><td>7</td></tr></tbody></table>" &
        "<footer>Copyright</footer></body></html>"

    <Fact>
    Public Sub ConvertsHtmlToMarkdownWithHeadingsCodeAndTables()
        Dim Converter As New clsHTMLToMarkdown With {.DropTags = "nav,footer", .HTML = PageHtml}
        Dim Md As String = Converter.Convert
        Assert.Contains("# Guide", Md)
        Assert.Contains("## Install", Md)
        Assert.Contains("Run the **setup** tool.", Md)
        ' The pre/code block keeps its two lines inside a fence.
        Assert.Matches("```\s+dotnet build\s+dotnet test\s+```", Md)
        ' The table becomes a grid table; the numeric column is right-aligned.
        Assert.Contains("| Name   | Size |", Md)
        Assert.Contains("+========+=====:+", Md)
        Assert.Contains("| b\.txt | 7    |", Md)
        ' Dropped tags leave nothing behind.
        Assert.DoesNotContain("Menu link", Md)
        Assert.DoesNotContain("Copyright", Md)
        ' Entities are decoded once, and mail links keep their own address.
        Assert.Equal("Tom & Jerry", New clsHTMLToMarkdown With {.HTML = "<html><body><p>Tom &amp; Jerry</p></body></html>"}.Convert)
        Assert.Contains("[mail](mailto:x@y.com)", New clsHTMLToMarkdown With {.BaseURL = "https://example.com", .HTML = "<html><body><p><a href=""mailto:x@y.com"">mail</a></p></body></html>"}.Convert)
    End Sub

    <Fact>
    Public Sub MarkdownConverterPassesJsonAndPlainTextThrough()
        Assert.Equal("{""a"":1}", New clsHTMLToMarkdown With {.HTML = "{""a"":1}"}.Convert)
        Assert.Equal("just words", New clsHTMLToMarkdown With {.HTML = "just words"}.Convert)
        Assert.Equal("", New clsHTMLToMarkdown().Convert)
    End Sub

    <Fact>
    Public Sub ConvertsHtmlToPlainTextWithChilkatSettings()
        Dim Converter As New clsHTMLToTextConverter With {
            .HTML = "<body><nav>Menu</nav><h1>Title</h1><p>See <a href=""https://example.org/doc"">the docs</a>.</p><hr><ul><li>one</li><li>two</li></ul></body>",
            .RightMargin = 40}
        Dim Text As String = Converter.PlainTextChilkat
        Assert.StartsWith("Title", Text)
        Assert.Contains("See the docs <https://example.org/doc>.", Text)
        ' A rule as wide as the margin is cut to 20 dashes.
        Assert.Contains(New String("-"c, 20), Text)
        Assert.DoesNotContain(New String("-"c, 21), Text)
        Assert.Contains("- one", Text)
        Assert.DoesNotContain("Menu", Text)

        Converter = New clsHTMLToTextConverter With {.HTML = "<p>See <a href=""https://example.org/doc"">the docs</a>.</p>", .IgnoreLinks = True}
        Assert.Equal("See the docs.", Converter.PlainTextChilkat)
    End Sub

    <Fact>
    Public Sub RendersJsonAsNestedHtmlTables()
        Dim Json As String = "{""firstName"":""Ann"",""created"":{""$date"":""2021-12-06T14:54:51Z""},""id"":{""$oid"":""abc123""},""tags"":[{""tagName"":""x""},{""tagName"":""y""}]}"
        Dim Conv As New clsJsonToHTML
        Dim Html As String = Conv(Json, True, "People", False)
        Assert.Contains("<h2>People</h2>", Html)
        ' Property names go through the camel-case splitter.
        Assert.Contains($"<b>{TGlobals.CamelCaseToWords("firstName")}</b>", Html)
        ' Single-member wrapper objects are shown as their value.
        Assert.Contains("abc123", Html)
        Assert.DoesNotContain("$oid", Html)
        Assert.DoesNotContain("$date", Html)
        Assert.Contains($"<th>{TGlobals.CamelCaseToWords("tagName")}</th>", Html)
        Assert.Contains("<td>y</td>", Html)
    End Sub

    <Fact>
    Public Sub TurnsCsvIntoMarkdownAndHtmlTables()
        Dim Conv As New clsJsonToHTML
        Dim Csv As String = "Report" & vbCrLf & "name,qty,note" & vbCrLf & "pen,2,""blue, fine""" & vbCrLf & "ink,10"
        Dim Md As String = Conv.MarkdownFromCSV(Csv)
        ' The one-field line stays free text above the table.
        Assert.StartsWith("Report", Md.TrimStart)
        Assert.Contains("| name | qty | note       |", Md)
        Assert.Contains("+======+====:+============+", Md)
        Assert.Contains("| pen  | 2   | blue, fine |", Md)
        ' The short row is padded to the widest one.
        Assert.Contains("| ink  | 10  |            |", Md)
        ' A table with only its header row is kept, with the free text around it.
        Dim HeaderOnly As String = Conv.MarkdownFromCSV("Intro" & vbCrLf & "name,qty" & vbCrLf & "After")
        Assert.Contains("| name | qty |", HeaderOnly)
        Assert.Contains("After", HeaderOnly)

        ' E-mail addresses and web addresses become links.
        Dim Html As String = Conv.HtmlTableFromCSV("Name,Email,Site" & vbCrLf & "Ann Smith,ann@acme.test,https://acme.test/a_b")
        Assert.Contains("<table>", Html)
        Assert.Contains("<td>Ann Smith</td>", Html)
        Assert.Contains("<td><a href=""mailto:ann@acme.test"">ann@acme.test</a></td>", Html)
        Assert.Contains("<td><a href=""https://acme.test/a_b"">https://acme.test/a_b</a></td>", Html)

        Dim Settings As New clsActionCSVToHtml With {.CSV = "name,qty" & vbCrLf & "pen,2", .UseBootStrap = True, .BootStrapColor = "Dark", .Title = "Stock"}
        Dim Page As String = Conv.HtmlTableFromCSVFormatted(Settings)
        Assert.Contains("<table id=""taMessages"" class=""table table-dark table-bordered caption-top"">", Page)
        Assert.Contains("<caption>Stock</caption>", Page)
        Assert.Contains("bootstrap.min.css", Page)
    End Sub

    Private Const AzureResult As String = "{""status"":""succeeded"",""analyzeResult"":{" &
        """readResults"":[{""page"":1,""angle"":0,""width"":8.5,""height"":11,""unit"":""inch"",""lines"":[" &
        "{""boundingBox"":[1.0,1.0,3,1,3,1.2,1,1.2],""text"":""INVOICE"",""words"":[{""text"":""INVOICE""}]}," &
        "{""boundingBox"":[5.0,1.0,7,1,7,1.2,5,1.2],""text"":""No 42"",""words"":[]}]}]," &
        """pageResults"":[{""page"":1,""tables"":[{""rows"":2,""columns"":2,""boundingBox"":[1,0.5,7,0.5,7,1,1,1],""cells"":[" &
        "{""rowIndex"":0,""columnIndex"":0,""text"":""Item"",""boundingBox"":[1,0.5,2,0.5,2,0.7,1,0.7],""elements"":[]}," &
        "{""rowIndex"":0,""columnIndex"":1,""text"":""Price"",""boundingBox"":[2,3,3,3,3,3.2,2,3.2]}," &
        "{""rowIndex"":1,""columnIndex"":0,""text"":""Pen"",""boundingBox"":[1,3.2,2,3.2,2,3.4,1,3.4]}," &
        "{""rowIndex"":1,""columnIndex"":1,""text"":""2.50"",""boundingBox"":[2,3.2,3,3.2,3,3.4,2,3.4]}]}]}]," &
        """documentResults"":[{""docType"":""prebuilt:receipt"",""fields"":{" &
        """MerchantName"":{""type"":""string"",""valueString"":""Acme"",""text"":""Acme Ltd"",""boundingBox"":[1,1],""page"":1,""confidence"":0.9}," &
        """TransactionDate"":{""type"":""date"",""valueDate"":""2021-03-04"",""text"":""4 Mar""}," &
        """Items"":{""type"":""array"",""valueArray"":[{""type"":""object"",""valueObject"":{" &
        """Name"":{""type"":""string"",""valueString"":""Pen""},""Quantity"":{""type"":""number"",""text"":""2""}}}]}}}]}}"

    <Fact>
    Public Sub LaysOutAzureFormResultsAsTextFieldsAndTrimmedJson()
        Dim Form As New clsActionAzureForm
        Dim Text As String = Form.Results(AzureResult)
        ' Lines land on a character grid: x 1.0 -> column 20, x 5.0 -> column 100, blank runs shrink to one space.
        Assert.Contains("INVOICE No 42", Text)
        Assert.Contains("| Item | Price |", Text)
        Assert.Contains("|------|-------|", Text)
        Assert.Contains("| Pen  | 2.50  |", Text)

        Dim Fields As String = Form.DocumentResults(AzureResult)
        Assert.Contains("MerchantName:".PadRight(25) & " Acme", Fields)
        Assert.Contains("TransactionDate:".PadRight(25) & " 2021-03-04", Fields)
        Assert.Contains("1: Name:  Pen, Quantity:  2", Fields)

        Dim Trimmed As String = Form.ResultsJson(AzureResult)
        Assert.DoesNotContain("boundingBox", Trimmed)
        Assert.DoesNotContain("""words""", Trimmed)
        Assert.DoesNotContain("""angle""", Trimmed)
        Assert.Contains("""text"": ""INVOICE""", Trimmed)
        Assert.Contains("""valueObject""", Trimmed)
        Assert.Contains("""valueDate"": ""2021-03-04""", Trimmed)

        Assert.Equal("Error: Invalid json", Form.Results("not json"))
        Assert.Equal("", Form.ResultsJson("[1,2]"))
    End Sub

    <Fact>
    Public Sub LegacyXmlRoundTripsEncodedValues()
        Dim Writer As New clsXML
        Writer.Append("Café & <Bar>", "Name")
        Writer.Append(42, "Count")
        Writer.Append(True, "Active")
        Writer.Append("a &lt; b", "Raw")
        Dim Xml As String = Writer.GetXML()
        ' Non-ASCII text is written as hex character references, markup characters as entities.
        Assert.Contains("<Name>Caf&#xE9; &amp; &lt;Bar&gt;</Name>", Xml)

        Dim Reader As New clsXML With {.XML = Xml}
        Dim Name As String = ""
        Dim Count As Integer
        Dim Active As Boolean
        Assert.True(Reader.Extract(Name, "Name"))
        Assert.Equal("Café & <Bar>", Name)
        Assert.True(Reader.Extract(Count, "Count"))
        Assert.Equal(42, Count)
        Assert.True(Reader.Extract(Active, "Active"))
        Assert.True(Active)
        ' Text that looks like an entity is decoded once, back to what was written.
        Dim Raw As String = ""
        Assert.True(Reader.Extract(Raw, "Raw"))
        Assert.Equal("a &lt; b", Raw)
        Assert.False(Reader.Extract(Name, "Missing"))
    End Sub

    <Fact>
    Public Sub RendersMessageListsInEveryFormat()
        Dim Holder As New clsMessageListsHolder
        Assert.True(Holder.Create("Colours", Nothing, "red" & vbCrLf & "[""teal"",""navy""]" & vbCrLf & "{""hex"":""#fff""}" & vbCrLf & "blue & green", 0, False))

        Dim Json As String = Holder.GetAll("colours", 1)
        Dim Parsed As Newtonsoft.Json.Linq.JArray = Newtonsoft.Json.Linq.JArray.Parse(Json)
        ' Array items are spliced in, objects kept whole, text quoted.
        Assert.Equal(5, Parsed.Count)
        Assert.Equal("red", CStr(Parsed(0)))
        Assert.Equal("navy", CStr(Parsed(2)))
        Assert.Equal("#fff", CStr(Parsed(3)("hex")))

        Assert.StartsWith("red" & Environment.NewLine & "[""teal"",""navy""]", Holder.GetAll("Colours", 0))
        Assert.Contains("<li>blue &amp; green</li>", Holder.GetAll("Colours", 4))
        Assert.StartsWith("<ol>", Holder.GetAll("Colours", 5))
        Dim Csv As String = Holder.GetAll("Colours", 3)
        Assert.Contains("blue & green", Csv)
        ' A one-column list has no multi-column rows, so the Markdown form is its lines.
        Dim Md As String = Holder.GetAll("Colours", 2)
        Assert.Contains("Colours", Md)
        Assert.Contains("blue & green", Md)
        Assert.Equal("", Holder.GetAll("Colours", 9))
        Assert.Equal("", Holder.GetAll("nope", 1))

        ' Number lists give JSON numbers, group separators dropped, and text that is no number is left out.
        Holder.Create("Nums", Nothing, "2,000" & vbCrLf & "1,250.00" & vbCrLf & "1.50" & vbCrLf & "x", 1, False)
        Assert.Equal("[2000,1250.00,1.50]", Holder.GetAll("Nums", 1).Replace(vbCrLf, "").Replace(" ", ""))
        ' Values inserted into an empty list are stored.
        Dim Row As New clsTableData With {.FormatString = "Item"}
        Row.TableString = "pear"
        Assert.True(Holder.Create("Fruit", Nothing, "", 0, True))
        Assert.True(Holder.Insert("Fruit", 1, Row))
        Assert.Equal(1, Holder.GetCount("Fruit"))
    End Sub

    <Fact>
    Public Sub DesignerSettingsBuildGridValuesAndKeyValueTables()
        Dim Settings As New customActionDesignerSettings(Nothing)
        Dim Json As String = Settings.GridColumnValues("Colour", True, New List(Of String) From {"Red", "", "Blue"})
        Dim Parsed = Newtonsoft.Json.Linq.JObject.Parse(Json)
        Assert.Equal("Colour", CStr(Parsed("ColumnName")))
        Assert.True(CBool(Parsed("IsEditable")))
        Assert.Equal({"Red", "Blue"}, Parsed("Values").Select(Function(v) CStr(v)).ToArray)
        Assert.Equal("", Settings.GridColumnValues("", False, New List(Of String)))
        Assert.Equal("", Settings.GridColumnValues("X", False, Nothing))

        Dim Table As New clsTableData("", "") With {.FormatString = "Item|Id"}
        Table.TableString = Settings.KeyValuePairs(New List(Of String) From {"Yes|Y", "No|N", "Nope|N"}, "N")
        Assert.Equal(2, Table.RowCount)
        Assert.Equal("No", Table.RowColString(1, 0))
        Assert.Equal("<Selected/>N", Table.RowColString(1, 1))

        ' A grid setting: its columns (Name, Type, Picker, Choices) make the format its value is read with.
        Dim Grid As New clsActionCustomSetting With {.Name = "Lines", .InputType = ActionSettingInputType.inputGrid,
            .GridColumns = $"Code{vbTab}Text{vbTab}True{ChrW(27)}Qty{vbTab}Int{vbTab}{vbTab}Each|Box",
            .Value = $"W1{vbTab}2{ChrW(27)}G9{vbTab}5{ChrW(27)}N3{vbTab}7"}
        Assert.Equal("%Code,Qty", Grid.GridColumnsCommaSeparated)
        Assert.Equal("Grid Edit (%Code,Qty)", Grid.InputTypeText)
        Assert.Equal("%Code,Text|Qty,Int", Grid.GridFormatString)
        Assert.Equal("Code,Text|Qty,Int", Grid.GridFormatString(True))
        Assert.Equal({"Code=", "Qty=Each|Box"}, Grid.GridColumnComboChoices)
        Dim Custom As New customActionDesignerSettings(New clsActionCustom With {.Settings = New List(Of clsActionCustomSetting) From {Grid}})
        Assert.Equal(3, Custom.GetGridRows("Lines"))
        Assert.Equal("7", Custom.GetGridRowColumnValue("Lines", 2, 1))
    End Sub

End Class
