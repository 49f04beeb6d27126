Imports ThinkAutomationCoreClasses
Imports ThinkAutomationCoreClasses.ThinkAutomation
Imports Xunit

' Message work on sources and a message's exports: source filters and status rows, persisted
' variables, the message JSON, For Each values and stored-message chunks.
Public Class MessageWorkSourceTests

    Private Shared Function Mime(From As String, Dated As String) As String
        Return String.Join(vbCrLf, {$"From: {From}", "To: sales@example.com", "Subject: Order", $"Date: {Dated}", "Message-ID: <m1@example.com>",
                                    "MIME-Version: 1.0", "Content-Type: text/plain", "", "Hello", ""})
    End Function

    Private Shared Function NewSource(Automation As clsAutomation) As clsMessageSource
        Dim Source As New clsMessageSource With {.Name = "Sales inbox", .Enabled = True, .MessageSourceType = MessageSourceType.SourceTypeEmailImap,
            .IMAP = New clsMessageSourceTypeImap With {.Server = "mail1", .Account = "sales"}, .AutomationId = Automation._id}
        Source.SetSolution(Automation.Solution)
        Return Source
    End Function

    <Fact>
    Public Sub SourceFiltersBySenderPatternAndDate()
        Dim Source = NewSource(MessageWorkFieldsTests.NewAutomation())
        Assert.False(Source.IsMessageRestricted("not mime"))
        ' Entries are separated by ";" or ",", with or without spaces after them.
        Source.RestrictToFromAddress = "*@example.com; Boss@Corp.com"
        Assert.False(Source.IsMessageRestricted(Mime("Ann <ann@example.com>", "Mon, 4 Mar 2024 10:00:00 +0000")))
        Assert.False(Source.IsMessageRestricted(Mime("boss@corp.com", "Mon, 4 Mar 2024 10:00:00 +0000")))
        Assert.True(Source.IsMessageRestricted(Mime("x@other.com", "Mon, 4 Mar 2024 10:00:00 +0000")))
        Source.RestrictToAfterDate = New Date(2024, 3, 1)
        Assert.True(Source.IsMessageRestricted(Mime("ann@example.com", "Thu, 1 Feb 2024 10:00:00 +0000")))
        Assert.False(Source.IsMessageRestricted(Mime("ann@example.com", "Mon, 4 Mar 2024 10:00:00 +0000")))
    End Sub

    <Fact>
    Public Sub SourceDescribesItselfForStatusAndTheApi()
        Dim Automation = MessageWorkFieldsTests.NewAutomation()
        Dim Source = NewSource(Automation)
        Assert.Equal("mail1 (sales)", Source.MessageSourceDescription)
        Source.Paused = True
        Dim Row As String = Source.StatusTableRow
        Assert.Contains("<td>Orders</td>", Row)
        Assert.Contains("<td>Sales inbox (Paused)</td>", Row)
        Assert.Contains("<td>Incoming</td>", Row)
        Assert.StartsWith("| Sales inbox (Paused) | ", Source.StatusTableMarkdown)
        Assert.EndsWith(" |", Source.StatusTableMarkdown)
        Assert.Contains("<td>Incoming</td>", Automation.StatusTableRow(12))

        Source.APIAllowedOrigins = "https://a.example;https://b.example"
        Source.WebForm = New clsMessageSourceTypeWebForm With {.AllowedOrigins = "https://c.example"}
        Dim Api = Newtonsoft.Json.Linq.JObject.Parse(Source.APIProperties)
        Assert.Equal(Source._id, CStr(Api("messagesourceid")))
        Assert.Equal("https://a.example,https://b.example,https://c.example", CStr(Api("origins")))
        Assert.StartsWith(TGlobals.LocalSettings.Settings.ServerUid & Source._id, CStr(Api("taid")))
        Assert.True(Source.APIPropertiesUsed)
    End Sub

    <Fact>
    Public Sub PersistedVariablesAreNormalisedToTheirType()
        Dim Var As New clsServerPersistedVariable With {.ParentId = "s1", .Name = "Total", .DataType = ExtractFieldType.TypeNumeric}
        Var.VariableValue = "12abc"
        Assert.Equal("12", Var.VariableValue)
        Assert.Equal("s1.Total", Var.Key)
        Var.DataType = ExtractFieldType.TypeBoolean
        Var.VariableValue = "yes"
        Assert.Equal("True", Var.VariableValue)
        Var.DataType = ExtractFieldType.TypeDate
        Var.VariableValue = "2024-03-04"
        Assert.Equal("2024-03-04 00:00:00", Var.VariableValue)
        Var.DataType = ExtractFieldType.TypeString
        Var.VariableValue = "  padded  "
        Assert.Equal("padded", Var.VariableValue)
    End Sub

    <Fact>
    Public Sub MessageJsonCarriesTheMessageFields()
        Dim Msg = MessageWorkFieldsTests.NewMessage(MessageWorkFieldsTests.NewAutomation(), "Body text")
        Msg.From = New clsMessageRecipients("Ann Lee <ann@example.com>")
        Msg.MessageStoreId = "store-1"
        Dim Json = Newtonsoft.Json.Linq.JObject.Parse(Msg.ReplaceFieldNames("%Msg_Json%"))
        Assert.Equal("Order 77", CStr(Json("Subject")))
        Assert.Equal("Body text", CStr(Json("BodyPlainText")))
        Assert.Equal("ann@example.com", CStr(Json("From")(0)("Email")))
        Assert.Equal("store-1", CStr(Json("MessageStoreId")))
    End Sub

    <Fact>
    Public Sub ForEachStepsThroughListsCsvAndJson()
        Dim Holder As New clsMessageForEachHolder With {.List = New List(Of String) From {"a", "b"}}
        Holder.NextIteration()
        Assert.Equal("a", Holder.IterationValue)
        Holder.NextIteration()
        Assert.True(Holder.HasNextInList)
        Assert.Equal("b", Holder.IterationValue)
        Holder.NextIteration()
        Assert.False(Holder.HasNextInList)

        Holder = New clsMessageForEachHolder With {.Data = "x, y ,z", .Iteration = 2}
        Assert.Equal("y", Holder.IterationValueCsv)

        Holder = New clsMessageForEachHolder With {.Data = "{""items"":[1,{""n"":2}]}", .DataJsonPath = "items", .Iteration = 2}
        Assert.Equal("", Holder.SetJson())
        Assert.Contains("""n"": 2", Holder.IterationValueJson.Value)
        Holder = New clsMessageForEachHolder With {.Data = "{""a"":1,""b"":""two""}", .Iteration = 2}
        Holder.SetJson()
        Assert.Equal("b", Holder.IterationValueJson.Name)
        Assert.Equal("two", Holder.IterationValueJson.Value)
        Assert.Contains("has no path", New clsMessageForEachHolder With {.Data = "{""a"":1}", .DataJsonPath = "x"}.SetJson())
        Assert.Contains("invalid", New clsMessageForEachHolder With {.Data = "[1,"}.SetJson())
    End Sub

    <Fact>
    Public Sub StoredMessageMimeSplitsIntoChunks()
        Dim Stored As New clsDBMessage(Nothing) With {.Mime = New String("x"c, 25)}
        Assert.Equal({10, 10, 5}, Stored.GetChunks(10).Select(Function(C) C.Length).ToArray)
        Assert.Empty(New clsDBMessage(Nothing) With {.Mime = ""}.GetChunks(10))
    End Sub

End Class
