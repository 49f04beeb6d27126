Imports ThinkAutomationCoreClasses.ThinkAutomation
Imports Xunit

' The library's own classes driven through the extension methods they rest on.
Public Class ExtensionCallersTests

    <Fact>
    Public Sub TableDataReadsTypedColumnsAndRoundTrips()
        Dim tbl As New clsTableData
        tbl.FormatString = "Item|Qty,int(5)=1|Price,dec|Due,date|Paid,bool"
        Dim strTable As String = $"Widget{vbTab}12{vbTab}3.50{vbTab}2024-02-01{vbTab}yes{ChrW(27)}Bolt{vbTab}many{vbTab}{vbTab}soon{vbTab}0"
        tbl.TableString = strTable

        Assert.Equal(12, Assert.IsType(Of Integer)(tbl.RowColData(0, 1)))
        Assert.Equal(3.5D, Assert.IsType(Of Decimal)(tbl.RowColData(0, 2)))
        Assert.Equal(New Date(2024, 2, 1), Assert.IsType(Of Date)(tbl.RowColData(0, "Due")))
        Assert.True(Assert.IsType(Of Boolean)(tbl.RowColData(0, 4)))
        ' Text that does not parse reads as the type's default.
        Assert.Equal(0, CInt(tbl.RowColData(1, 1)))
        Assert.Equal(0D, CDec(tbl.RowColData(1, 2)))
        Assert.Equal(Date.MinValue, CDate(tbl.RowColData(1, 3)))
        Assert.False(CBool(tbl.RowColData(1, 4)))
        ' Width and default come from the format string.
        Assert.Equal(5, tbl.ColumnDefinitions(1).MaxLength)
        Assert.Equal(1, CInt(tbl.ColumnDefinitions(1).DefaultValueObject))
        ' Typed cells are stored in their fixed formats, so the text comes back normalised.
        Dim strNormal As String = $"Widget{vbTab}12{vbTab}3.50{vbTab}2024-02-01 00:00:00{vbTab}True{ChrW(27)}Bolt{vbTab}0{vbTab}0{vbTab}0001-01-01 00:00:00{vbTab}False"
        Assert.Equal(strNormal, tbl.TableString)
        tbl.TableString = strNormal
        Assert.Equal(strNormal, tbl.TableString)
    End Sub

    <Fact>
    Public Sub VariablesReplacePlaceholdersEncodedForTheTarget()
        Dim vars As New clsVariables
        vars.Value("%Customer%") = "O'Brien <Ltd>"
        Assert.True(vars.HasVariable("customer"))
        Assert.Equal("O'Brien <Ltd>", vars.Value("CUSTOMER"))

        Assert.Equal("Dear O'Brien <Ltd>", vars.ReplaceFieldValues("Dear %customer%"))
        Assert.Equal("<p>O&#39;Brien &lt;Ltd&gt;</p>", vars.ReplaceFieldValues("<p>%Customer%</p>", 1))
        vars.Value("Note") = "He said ""hi""" & vbLf
        Assert.Equal("{""n"":""He said \""hi\""\n""}", vars.ReplaceFieldValues("{""n"":""%note%""}", 3))
        Assert.Equal("WHERE n='O''Brien <Ltd>'", vars.ReplaceFieldValues("WHERE n='%Customer%'", 4))
        ' Text without a placeholder, and unknown placeholders, stay as they are.
        Assert.Equal("50% off", vars.ReplaceFieldValues("50% off"))
        Assert.Equal("%other%", vars.ReplaceFieldValues("%other%"))
    End Sub

    <Fact>
    Public Sub SecretsReplaceAndMaskIgnoringCase()
        Dim secrets As New clsSettingsSecrets
        secrets.Add(New clsSettingsSecret With {.Name = "ApiKey", .Value = "Abc'123"})
        Assert.Equal("key=Abc'123", secrets.ReplaceFieldValues("key=%apikey%"))
        Assert.Equal("key='Abc''123'", secrets.ReplaceFieldValues("key='%APIKEY%'", 4))
        Assert.Equal("no placeholder", secrets.ReplaceFieldValues("no placeholder"))
        ' The mask has the secret's length and matches any casing of it.
        Assert.Equal("log: ******* and *******", secrets.MaskSecrets("log: abc'123 and Abc'123"))
    End Sub

    <Fact>
    Public Sub StringSecureKeepsOnlyCiphertextAndRoundTrips()
        Dim secure As New clsStringSecure
        secure.SecureValue = "p@ss word"
        Assert.NotEqual("p@ss word", secure.SecureValue)
        Assert.Equal("p@ss word", secure.StringValue)

        ' Each encryption uses a fresh IV, so the same text never gives the same ciphertext.
        Dim other As New clsStringSecure
        other.SecureValue = "p@ss word"
        Assert.NotEqual(secure.SecureValue, other.SecureValue)
        Assert.Equal("p@ss word", other.StringValue)

        ' Its JSON reads back to the same ciphertext and text.
        Dim copy = Newtonsoft.Json.JsonConvert.DeserializeObject(Of clsStringSecure)(secure.ToString())
        Assert.Equal(secure.SecureValue, copy.SecureValue)
        Assert.Equal("p@ss word", copy.StringValue)
    End Sub

    <Fact>
    Public Sub SettingsCredentialsAreStoredEncrypted()
        Dim settings As New clsSettings
        settings.SMTPServerPassword = "smtp secret"
        Assert.NotEqual("", settings.SMTPServerPasswordEnc)
        Assert.DoesNotContain("smtp secret", settings.SMTPServerPasswordEnc)
        Assert.Equal("smtp secret", settings.SMTPServerPassword)
        ' Stored text that was not encrypted with the program's key reads as no password.
        settings.SMTPServerPasswordEnc = "bm90IGEgc2VjcmV0IHZhbHVlIGF0IGFsbA=="
        Assert.Equal("", settings.SMTPServerPassword)
        settings.SMTPServerPasswordEnc = "not base64!"
        Assert.Equal("", settings.SMTPServerPassword)
        settings.SMTPServerPassword = ""
        Assert.Equal("", settings.SMTPServerPasswordEnc)
    End Sub

    <Fact>
    Public Sub ScheduleDayTimeInsideUsesParsedTimes()
        Dim day As New clsScheduleDay
        day.StartTime = "09:00"
        day.EndTime = "5:00 PM"
        Assert.True(day.TimeInside(New TimeSpan(9, 0, 0)))
        Assert.True(day.TimeInside(New TimeSpan(17, 0, 0)))
        Assert.False(day.TimeInside(New TimeSpan(17, 0, 1)))
        Assert.False(day.TimeInside(New TimeSpan(8, 59, 59)))
        ' Text that is not a time reads as midnight, so the day ends at 00:00.
        day.EndTime = "later"
        Assert.False(day.TimeInside(New TimeSpan(9, 0, 0)))
        day.EndTime = "17:00"
        day.WorkingDay = False
        Assert.False(day.TimeInside(New TimeSpan(12, 0, 0)))
    End Sub

    <Fact>
    Public Sub IPAddressFunctionsPickThePublicForwardedAddress()
        Dim ip As New clsIPAddressFunctions
        Assert.Equal("203.0.113.7", ip.XForwardedForExtractIPV4("10.0.0.1, 192.168.1.4, 203.0.113.7, 198.51.100.2"))
        Assert.Equal("", ip.XForwardedForExtractIPV4("172.16.5.5"))
        Assert.Equal("198.51.100.2", ip.XForwardedForExtractIPV4("198.51.100.2"))
        Assert.True(ip.IsInternalIP("127.0.0.1"))
        Assert.True(ip.IsInternalIP("172.31.255.1"))
        Assert.False(ip.IsInternalIP("172.32.0.1"))
        Assert.False(ip.IsInternalIP("not an ip"))
        Assert.Equal(16909060L, ip.IPToLong("1.2.3.4"))
        Assert.Equal("C0A8010A", ip.IPTOHex("192.168.1.10"))
    End Sub

    <Fact>
    Public Sub RecipientsParseNamesQuotesAndBareAddresses()
        Dim rec As New clsMessageRecipients("Ann Smith <Ann@Example.com>; ""Doe, John"" <john@example.com>, Sales Team, mailto:bob@example.com")
        Assert.Equal(4, rec.Count)
        Assert.Equal("Ann Smith", rec.Items(0).Name)
        Assert.Equal("Ann@Example.com", rec.Items(0).Email)
        Assert.Equal("Doe, John", rec.Items(1).Name)
        Assert.Equal("john@example.com", rec.Items(1).Email)
        Assert.Equal("Sales Team", rec.Items(2).Name)
        Assert.Equal("", rec.Items(2).Email)
        Assert.Equal("bob@example.com", rec.Items(3).Email)
        Assert.Equal("Ann@Example.com,john@example.com,,bob@example.com", rec.EmailAddresses)
        Assert.Same(rec.Items(1), rec("JOHN@"))
        Assert.True(rec.Items(0).IsValidEmailAddress)
        Assert.False(rec.Items(2).IsValidEmailAddress)
        ' The joined list reads back as the same recipients.
        Dim Again As New clsMessageRecipients(rec.Data)
        Assert.Equal(4, Again.Count)
        Assert.Equal("Doe, John", Again.Items(1).Name)
    End Sub

    <Fact>
    Public Sub ConversationIdIgnoresOrderCaseAndReplyPrefixes()
        Dim a As New clsMessageRecipients("ann@example.com, Bob <BOB@example.com>")
        Dim b As New clsMessageRecipients("bob@example.com; ann@example.com; ann@example.com")
        Dim id As String = a.ConversationId("sol1", "Budget")
        Assert.Matches("^[0-9a-f]{40}$", id)
        Assert.Equal(id, b.ConversationId("sol1", "RE: FW: Budget"))
        Assert.NotEqual(id, b.ConversationId("sol2", "Budget"))
        Assert.NotEqual(id, b.ConversationId("sol1", "Budget 2"))
    End Sub

End Class
