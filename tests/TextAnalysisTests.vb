Imports System.IO
Imports ThinkAutomationCoreClasses
Imports ThinkAutomationCoreClasses.ThinkAutomation
Imports Xunit

' Text analysis of messages: tokens, summaries and concepts, the last reply, and signatures.
Public Class TextAnalysisTests

    Private Shared Function NewMessage(Body As String) As clsMessage
        If TGlobals.LocalSettings Is Nothing Then TGlobals.LocalSettings = New clsThinkAutomationLocalSettings(Path.GetTempPath()) With {.Settings = New clsSettings}
        Return New clsMessage(Nothing, New clsAutomation) With {.BodyPlainText = Body}
    End Function

    <Fact>
    Public Sub TokenizeCountsStemmedWordsWithoutCommonWordsOrNumbers()
        Dim t As New clsTokenizer With {
            .InputText = "The invoices were sent. Invoice 1234 is overdue, and the invoice total is wrong!",
            .Stem = True, .SortByCount = True, .IncludeCount = True, .IncludeNumbers = False}
        Dim Tokens = t.Tokenize
        ' "invoices" and "invoice" share the stem "invoic"; "the", "were", "is", "and" and 1234 are dropped.
        Assert.Equal("invoic 3", Tokens(0))
        Assert.Equal({"overdu 1", "sent 1", "total 1", "wrong 1"}, Tokens.Skip(1).OrderBy(Function(x) x).ToArray)
        Assert.Equal(5, t.LastTokenizeCount)
    End Sub

    <Fact>
    Public Sub WordCountCountsAllOrUniqueWords()
        Assert.Equal(5, New clsTokenizer With {.InputText = "The cat and THE hat."}.WordCount)
        Assert.Equal(4, New clsTokenizer With {.InputText = "The cat and THE hat."}.WordCount(True))
        Assert.Equal(0, New clsTokenizer().WordCount)
    End Sub

    <Fact>
    Public Sub SentenceModeReturnsTheSentenceWithTheRepeatedKeyword()
        ' Only keywords seen more than once score: "invoice" is twice in the second sentence.
        Dim t As New clsTokenizer With {
            .InputText = "Our invoice system failed today. The invoice total on the invoice was wrong. Lunch was nice.",
            .Sentences = True, .ReturnTop = 1, .SortByCount = True}
        Assert.Equal({"The invoice total on the invoice was wrong."}, t.Tokenize.ToArray)
    End Sub

    <Fact>
    Public Sub SummarizeKeepsTheBestSentencesInTextOrder()
        Dim Ops As New clsActionStringOps
        Dim Text As String = "Lunch is at noon. The server restarts every night. Backups run before the server restarts. " &
            "The server room is cold. Parking is free."
        ' 40 percent of five sentences is two; they come back in the order of the text.
        Assert.Equal("The server restarts every night. Backups run before the server restarts.", Ops.Summarize(Text, 40, 2))
        ' The sentence limit wins over the percent; a sentence without an end mark gets a period.
        Assert.Equal("The server room is cold.", Ops.Summarize("Lunch is at noon. The server room is cold", 100, 1, "en"))
        Assert.Equal("", Ops.Summarize(""))
    End Sub

    <Fact>
    Public Sub MessageConceptsAreItsMostFrequentWords()
        Dim Msg = NewMessage("The invoice for March is attached. Please pay the invoice by Friday. The invoice number is on page one.")
        Dim Concepts = Msg.Concepts.Split(" "c)
        Assert.Equal("invoice", Concepts(0))
        Assert.Contains("march", Concepts)
        Assert.DoesNotContain("the", Concepts)
        Assert.Equal(Msg.Concepts, Msg.Summary)

        ' Other languages have no concepts, and their summary is the digest.
        Msg.Language = "fr"
        Assert.Equal("", Msg.Concepts)
        Assert.Equal(Msg.Digest, Msg.Summary)
    End Sub

    <Fact>
    Public Sub LastReplyDropsTheQuotedMessage()
        Dim Msg = NewMessage(String.Join(vbCrLf, {"Yes, Friday works for me.", "", "Tom", "",
            "On Mon, 3 Mar 2025 at 10:00, Jane Smith <jane@example.com>", "wrote:", "> Can we meet on Friday?", "> Jane"}))
        Assert.Equal("Yes, Friday works for me." & vbCrLf & vbCrLf & "Tom", Msg.BodyPlainTextLastReply)
        Assert.DoesNotContain("Can we meet", Msg.Digest)

        ' Outlook's header block and a trailing block of quoted lines end the reply too.
        Msg = NewMessage(String.Join(vbLf, {"See the figures below.", "________________________________", "From: Jane Smith",
            "Sent: Monday, March 3, 2025", "To: Tom", "Subject: Figures", "", "Old text"}))
        Assert.Equal("See the figures below.", Msg.BodyPlainTextLastReply)
        Msg = NewMessage("Agreed." & vbLf & "> Shall we go ahead?" & vbLf & ">" & vbLf)
        Assert.Equal("Agreed.", Msg.BodyPlainTextLastReply)

        ' A forward keeps the whole text; new text after the quotation is the reply; "On ... wrote:" may wrap.
        Dim Forward As String = String.Join(vbLf, {"Please process the attached invoice.", "---------- Forwarded message ---------",
            "From: Ann Lee <ann@acme.test>", "Date: Mon, 3 Mar 2025", "Subject: Invoice", "To: ap@acme.test", "", "Invoice 5521."})
        Assert.Equal(Forward, NewMessage(Forward).BodyPlainTextLastReply)
        Dim Quote As String = "On 04/19/2011 07:10 AM, Ann Lee wrote:" & vbLf & ">" & vbLf & "> Test" & vbLf
        Assert.Equal("Test reply", NewMessage(Quote & "Test reply").BodyPlainTextLastReply)
        Assert.Equal("Test reply" & vbLf & "Regards, Ann", NewMessage("Test reply" & vbLf & Quote & "Regards, Ann").BodyPlainTextLastReply)
        Assert.Equal("Test reply", NewMessage(String.Join(vbLf, {"Test reply", "On Nov 30, 2011, at 12:47 PM, Somebody <",
            "x@somebody.domain.com>", "wrote:", "> Test"})).BodyPlainTextLastReply)
    End Sub

    <Fact>
    Public Sub SignatureStartsAfterTheSignOffAndGivesTheContactDetails()
        Dim Msg = NewMessage(String.Join(vbCrLf, {"Hi,", "", "Please find the report attached.", "", "Kind regards", "",
            "Jane Smith", "Sales Director", "Example Widgets Ltd", "10 High Street, London SW1A 1AA",
            "Tel: 01179460123", "Mobile: 07700 900123", "www.examplewidgets.com", "VAT Reg No: GB 123 4567 89", "Reg No: 01234567"}))
        Msg.Subject = "Report"
        Msg.From = New clsMessageRecipients("Jane Smith <jane.smith@examplewidgets.com>")
        Msg.ToAddress = New clsMessageRecipients("support@customer.org")

        Dim Sig = New clsSignatureParsing(Msg, New clsMessageSignatureParserText).Extract
        Assert.NotNull(Sig)
        ' "Kind regards" is the sign-off line, so the signature block starts below it.
        Assert.EndsWith("Kind regards", Sig.PreSignatureText.Trim)
        Assert.StartsWith("Jane Smith", Sig.Text)
        ' Labelled phones by their markers, in one run of digits or in groups; the UK post code by its pattern.
        Assert.Equal("01179460123", Sig.Phone)
        Assert.Equal("07700 900123", Sig.MobilePhone)
        Assert.Equal("SW1A 1AA", Sig.PostCode)
        Assert.Equal("United Kingdom", Sig.Country)
        Assert.Equal("www.examplewidgets.com", Sig.WebAddress)
        ' A VAT line gives the VAT number, not the company number.
        Assert.Equal("GB123456789", Sig.VatNumber)
        Assert.Equal("01234567", Sig.CompanyNumber)
        Assert.Equal("Jane Smith|Sales Director|Example Widgets Ltd", $"{Sig.Name}|{Sig.Title}|{Sig.Company}")

        ' A display name with a spaced dash holds the name, then the title.
        Msg = NewMessage(String.Join(vbCrLf, {"Hi,", "", "The drawings are attached.", "", "Regards", "", "Peter Clarke",
            "Northgate Engineering Ltd", "Tel: 0117 946 0123"}))
        Msg.From = New clsMessageRecipients("""Peter Clarke - Operations Manager"" <peter.clarke@northgate-eng.co.uk>")
        Msg.ToAddress = New clsMessageRecipients("support@customer.org")
        Sig = New clsSignatureParsing(Msg, New clsMessageSignatureParserText).Extract
        Assert.Equal("Peter Clarke|Operations Manager", $"{Sig.Name}|{Sig.Title}")
    End Sub

    <Fact>
    Public Sub AddressOnlyParsingGivesTheCompanyAndAddressLines()
        Dim Msg = NewMessage(String.Join(vbCrLf, {"Example Widgets Ltd", "10 High Street", "Camden", "London NW1 8AB", "United Kingdom"}))
        Dim Sig = New clsSignatureParsing(Msg, New clsMessageSignatureParserText).ExtractAddressOnly
        Assert.Equal("Example Widgets Ltd", Sig.Company)
        Assert.Equal({"10 High Street", "Camden", "London NW1 8AB"}, Sig.Address)
        Assert.Equal("NW1 8AB|United Kingdom", $"{Sig.PostCode}|{Sig.Country}")
        ' The normalized form moves the post code and country to their own lines.
        Assert.Equal(String.Join(Environment.NewLine, {"Example Widgets Ltd", "10 High Street", "Camden, London", "NW1 8AB", "United Kingdom", ""}), Sig.AddressNormalized)

        ' A last line naming the country keeps the parts its branch finds.
        Sig = New clsSignatureParsing(NewMessage(String.Join(vbCrLf, {"Lakeside Foods Inc.", "2200 Harbor Drive, Suite 300",
            "Chicago, IL 60616", "United States"})), New clsMessageSignatureParserText).ExtractAddressOnly
        Assert.Equal("60616|Illinois|IL", $"{Sig.PostCode}|{Sig.State}|{Sig.StateCode}")
        Sig = New clsSignatureParsing(NewMessage(String.Join(vbCrLf, {"Lakeside Foods Inc.", "100 King Street West",
            "Toronto, ON M5X 1A9", "Canada"})), New clsMessageSignatureParserText).ExtractAddressOnly
        Assert.Equal("M5X 1A9", Sig.PostCode)
        ' Parts after the country are not address lines.
        Sig = New clsSignatureParsing(NewMessage(String.Join(vbCrLf, {"Example Widgets Ltd", "10 High Street", "London",
            "United Kingdom", "Open Monday"})), New clsMessageSignatureParserText).ExtractAddressOnly
        Assert.Equal({"10 High Street", "London"}, Sig.Address)
    End Sub

End Class
