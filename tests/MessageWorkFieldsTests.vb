Imports System.IO
Imports ThinkAutomationCoreClasses
Imports ThinkAutomationCoreClasses.ThinkAutomation
Imports Xunit

' Message work on fields: extraction, placeholder substitution and conditions.
Public Class MessageWorkFieldsTests

    Friend Shared Sub EnsureSettings()
        If TGlobals.LocalSettings Is Nothing Then TGlobals.LocalSettings = New clsThinkAutomationLocalSettings(Path.Combine(Path.GetTempPath(), "MessageWork"))
        If TGlobals.LocalSettings.Settings Is Nothing Then TGlobals.LocalSettings.Settings = New clsSettings
    End Sub

    Friend Shared Function NewAutomation() As clsAutomation
        EnsureSettings()
        Dim Solution As New clsSolution With {.Name = "Orders"}
        Dim Automation As clsAutomation = Solution.Automations.CreateDefault
        Automation.Name = "Incoming"
        Return Automation
    End Function

    Friend Shared Function NewMessage(Automation As clsAutomation, Optional Body As String = "") As clsMessage
        Return New clsMessage(Nothing, Automation) With {.BodyPlainText = Body, .Subject = "Order 77"}
    End Function

    Private Shared Function AddField(Automation As clsAutomation, Name As String) As clsActionExtractField
        Dim Field = CType(Automation.ActionList.Create("ExtractField").ActionObject, clsActionExtractField)
        Field.Name = Name
        Return Field
    End Function

    <Fact>
    Public Sub ExtractsFieldsAfterLookForToTheirTerminators()
        Dim Automation = NewAutomation()
        Dim OrderNo = AddField(Automation, "OrderNo")
        OrderNo.LookFor = "Order number:"
        OrderNo.FieldType = ExtractFieldType.TypeInteger
        Dim Customer = AddField(Automation, "Customer")
        Customer.LookFor = "Customer:"
        Customer.ChangeCase = eTextCase.Proper
        Dim Total = AddField(Automation, "Total")
        Total.LookFor = "Total:"
        Total.FieldType = ExtractFieldType.TypeDecimal
        Total.FieldTypeDecimalPlaces = 2
        Dim Note = AddField(Automation, "Note")
        Note.LookFor = "Note"
        Note.ThenLookFor = ":"
        Note.Until_EndOfLine = False
        Note.Until_TheseWords = True
        Note.UntilTheseWords = "END"
        Dim Amount = AddField(Automation, "Amount")
        Amount.LookFor = "<amount>"
        Amount.Until_EndOfLine = False
        Amount.Until_EndTag = True
        Dim Code = AddField(Automation, "Code")
        Code.LookFor = "Code "
        Code.Until_EndOfLine = False
        Code.Until_ThisMany = True
        Code.UntilThisManyChars = 3
        Code.ChangeCase = eTextCase.Upper
        Dim Missing = AddField(Automation, "Missing")
        Missing.LookFor = "Nowhere:"
        Missing.DefaultValue = "none for %Msg_Subject%"

        Dim Msg = NewMessage(Automation, String.Join(vbCrLf, {"Order Number: 12345", "Customer:   john smith  ",
            "Total: 1234.567", "Note: call back END of note", "<amount>42</amount>", "Code   ab12x"}))
        Dim Extract = Function(F As clsActionExtractField) Msg.FieldExtractor.ExtractField(F).Value
        Assert.Equal("12345", Extract(OrderNo))
        Assert.Equal("John Smith", Extract(Customer))
        Assert.Equal("1234.57", Extract(Total))
        ' ThenLookFor is searched after LookFor; the words end the value, which is then trimmed.
        Assert.Equal("call back", Extract(Note))
        Assert.Equal("42", Extract(Amount))
        ' A fixed count skips the blanks in front.
        Assert.Equal("AB1", Extract(Code))
        ' A default is used when nothing is found, with its own placeholders replaced.
        Assert.Equal("none for Order 77", Extract(Missing))
        ' The values are kept on the message and replace their placeholders.
        Assert.Equal("12345/John Smith", Msg.ReplaceFieldNames("%OrderNo%/%Customer%"))
        ' Their JSON export types each value by its field type.
        Dim Exported = Newtonsoft.Json.Linq.JObject.Parse(Msg.ExtractedFields.Json)
        Assert.Equal(Newtonsoft.Json.Linq.JTokenType.Integer, Exported("OrderNo").Type)
        Assert.Equal(1234.57D, CDec(Exported("Total")))
        Assert.Equal("John Smith", CStr(Exported("Customer")))
        ' After a removal the export still holds every other field.
        Assert.True(Msg.ExtractedFields.Remove("Note"))
        Dim Trimmed = Newtonsoft.Json.Linq.JObject.Parse(Msg.ExtractedFields.Json)
        Assert.Null(Trimmed("Note"))
        Assert.Equal("42", CStr(Trimmed("Amount")))

        ' A terminator found after the start ends the value there; a count past the end takes what is left.
        Dim Ref = AddField(Automation, "Ref")
        Ref.LookFor = "Ref:"
        Ref.Until_EndOfLine = False
        Ref.Until_TheseWords = True
        Ref.UntilTheseWords = ":"
        Dim Pin = AddField(Automation, "Pin")
        Pin.LookFor = "Pin "
        Pin.Until_EndOfLine = False
        Pin.Until_ThisMany = True
        Pin.UntilThisManyChars = 10
        Dim Msg2 = NewMessage(Automation, "Ref: 123: rest" & vbCrLf & "Pin ab")
        Assert.Equal("123", Msg2.FieldExtractor.ExtractField(Ref).Value)
        Assert.Equal("ab", Msg2.FieldExtractor.ExtractField(Pin).Value)
    End Sub

    <Fact>
    Public Sub ExtractsLinesAndColumnsBuiltInFieldsAndJsonPaths()
        Dim Automation = NewAutomation()
        Dim Range = AddField(Automation, "Range")
        Range.ExtractRange = True
        Range.ExtractRangePosition = "3,2,8,3"
        Dim Subject = AddField(Automation, "Subj")
        Subject.ExtractBuiltIn = True
        Subject.ExtractBuiltInField = "%Msg_Subject%"
        Dim City = AddField(Automation, "City")
        City.ExtractJson = True
        City.ExtractJsonPath = "customer.address.city"
        Dim Second = AddField(Automation, "SecondItem")
        Second.ExtractJson = True
        Second.ExtractJsonPath = "items[1].sku"
        Dim Msg = NewMessage(Automation, "line one" & vbCrLf & "  ABCDEFGHIJ" & vbCrLf & "  abc" & vbCrLf & "last")
        ' Columns 3 up to (not including) 8 of lines 2 and 3, each trimmed.
        Assert.Equal("ABCDE" & Environment.NewLine & "abc", Msg.FieldExtractor.ExtractField(Range).Value)
        Assert.Equal("Order 77", Msg.FieldExtractor.ExtractField(Subject).Value)
        ' A rename to a folder keeps the original name with its extension.
        Assert.Equal("a.pdf", Msg.ReplaceFieldNamesFileName("a.pdf", "C:\out\"))
        ' The line count stays right on every read, not only the first.
        Assert.Equal(4, Msg.BodyLinesCount)
        Assert.Equal(4, Msg.BodyLinesCount)

        Msg.BodyPlainText = "{""customer"":{""address"":{""city"":""Leeds""}},""items"":[{""sku"":""A1""},{""sku"":""B2""}]}"
        Assert.Equal("Leeds", Msg.FieldExtractor.ExtractField(City).Value)
        Assert.Equal("B2", Msg.FieldExtractor.ExtractField(Second).Value)
    End Sub

    <Fact>
    Public Sub ValidationSetsTheDefaultOrCancels()
        Dim Automation = NewAutomation()
        Dim Qty = AddField(Automation, "Qty")
        Qty.LookFor = "Qty:"
        Qty.FieldType = ExtractFieldType.TypeNumeric
        Qty.Validate = True
        Qty.ValidateOption = 1
        Qty.ValidateLow = 1
        Qty.ValidateHigh = 10
        Qty.DefaultValue = "1"
        Dim Colour = AddField(Automation, "Colour")
        Colour.LookFor = "Colour:"
        Colour.Validate = True
        Colour.ValidateOption = 2
        Colour.ValidateList = "red" & vbTab & "blue"
        Colour.ValidateAction = 1
        Dim Msg = NewMessage(Automation, "Qty: 25" & vbCrLf & "Colour: green")
        ' Out of range: the default replaces the value.
        Assert.Equal("1", Msg.FieldExtractor.ExtractField(Qty).Value)
        ' Not in the list with the cancel action: the value stays and the field cancels.
        Dim Result = Msg.FieldExtractor.ExtractField(Colour)
        Assert.Equal("green", Result.Value)
        Assert.True(Result.CancelAutomation)
    End Sub

    <Fact>
    Public Sub SelectionPointsFollowTheHelperMessage()
        Dim Automation = NewAutomation()
        Dim Name = AddField(Automation, "Name")
        Name.LookFor = "Name:"
        Dim Phone = AddField(Automation, "Phone")
        Phone.LookFor = "Phone:"
        Dim Parser As New clsFieldParsing(Automation)
        Dim Helper As String = "Name: Ann Lee" & vbCrLf & "Phone: 0113 496 0000"
        Assert.True(Parser.RefreshSelectionPoints(Helper))
        Assert.Equal("Ann Lee", Helper.Substring(Name.SelectionStart, Name.SelectionLength))
        Assert.Equal("0113 496 0000", Helper.Substring(Phone.SelectionStart, Phone.SelectionLength))
        Assert.True(Phone.SelectionChanged)
        ' Nothing moved, so a second pass reports no change.
        Assert.False(Parser.RefreshSelectionPoints(Helper))
    End Sub

    <Fact>
    Public Sub ReplacesInlineFunctionsFixedValuesAndMessageFields()
        Dim Automation = NewAutomation()
        Dim Msg = NewMessage(Automation, "hello world")
        Assert.Equal("HELLO WORLD", Msg.ReplaceFieldNames("%func%:toupper(%Msg_Body%)"))
        ' Functions nest; the innermost runs first and parameters follow the first comma.
        Assert.Equal("WOR", Msg.ReplaceFieldNames("%func%:toupper(%func%:substring(%Msg_Body%,6,3))"))
        Assert.Equal("[b]", Msg.ReplaceFieldNames("[%func%:line(a%CRLF%b, 2)]"))
        Assert.Equal(Now.Year.ToString & "-", Msg.ReplaceFieldNames("%Year%-"))
        Assert.Equal("Incoming in Orders", Msg.ReplaceFieldNames("%AutomationName% in %SolutionName%"))
        Assert.Equal("8", Msg.ReplaceFieldNames("%func%:length(%Msg_Subject%)"))
        ' Unknown placeholders stay.
        Assert.Equal("%nothing%", Msg.ReplaceFieldNames("%nothing%"))
    End Sub

    <Fact>
    Public Sub ReplacesVariablesListsConstantsAndSecretsWithEncoding()
        Dim Automation = NewAutomation()
        Dim TheSet = CType(Automation.ActionList.Create("Set").ActionObject, clsActionSet)
        TheSet.Name = "Customer"
        Automation.Solution.Constants.Value("Region") = "North & East"
        TGlobals.LocalSettings.Settings.Secrets.Add(New clsSettingsSecret With {.Name = "MsgWorkKey", .Value = "k'9"})
        Dim Msg = NewMessage(Automation)
        Msg.Variables.Value("Customer") = "O'Brien <Ltd>"
        Msg.Lists = New clsMessageListsHolder
        Msg.Lists.Create("Names", Nothing, "Ann" & vbCrLf & "Bob", 0, False)
        Dim Replace As New clsFieldReplacements(Msg)
        Assert.Equal("O'Brien <Ltd> / North & East / k'9", Replace("%Customer% / %Region% / %MsgWorkKey%"))
        Assert.Equal("<b>O&#39;Brien &lt;Ltd&gt;</b> North &amp; East", Replace("<b>%Customer%</b> %Region%", False, True))
        Assert.Equal("{""c"":""O'Brien <Ltd>""}", Replace("{""c"":""%Customer%""}", False, False, False, True))
        Assert.Equal("'O''Brien <Ltd>' 'k''9'", Replace("'%Customer%' '%MsgWorkKey%'", False, False, False, False, True))
        Assert.Contains("Ann", Replace("%Names%"))
        Assert.Contains("Bob", Replace("%Names%"))
        ' /*only*/ replaces the variables and leaves the rest.
        Assert.Equal("O'Brien <Ltd> %Region%", Replace("/*only*/%Customer% %Region%"))
        ' The message picks the encoding from the text: HTML here.
        Assert.Equal("<p>O&#39;Brien &lt;Ltd&gt;</p>", Msg.ReplaceFieldNames("<p>%Customer%</p>"))
    End Sub

    <Fact>
    Public Sub ConditionsCompareAsNumbersDatesOrText()
        Dim Msg = NewMessage(NewAutomation(), "Invoice 22 attached")
        Dim Check = Function(IfValue As String, Op As IsOperatorType, IsValue As String) Msg.CheckThisCondition(New clsConditionLine With {.IfValue = IfValue, .IsOperator = Op, .IsValue = IsValue})
        ' "9" < "10" as numbers although not as text.
        Assert.True(Check("9", IsOperatorType.LessThan, "10"), "'9', IsOperatorType.LessThan, '10'")
        ' Decimal numbers compare as numbers, not as dates such as 5 December.
        Assert.True(Check("12.5", IsOperatorType.GreaterThanOrEqual, "12.5"), "'12.5' >= '12.5'")
        Assert.True(Check("7.25", IsOperatorType.GreaterThan, "7.1"), "'7.25' > '7.1'")
        Assert.True(Check("Apple", IsOperatorType.EqualTo, "APPLE"), "'Apple', IsOperatorType.EqualTo, 'APPLE'")
        Assert.False(Check("Apple", IsOperatorType.NotEqualTo, "Apple"), "'Apple', IsOperatorType.NotEqualTo, 'Apple'")
        Assert.True(Check("2024-03-01", IsOperatorType.GreaterThan, "2024-02-28"), "'2024-03-01', IsOperatorType.GreaterThan, '2024-02-28'")
        Assert.True(Check("2024-03-01 10:00", IsOperatorType.DateOnlyEqualTo, "2024-03-01 23:00"), "'2024-03-01 10:00', IsOperatorType.DateOnlyEqualTo, '2024-03-01 23:00'")
        Assert.True(Check("2024-03-01 10:30", IsOperatorType.HourGreaterThan, "9"), "'2024-03-01 10:30', IsOperatorType.HourGreaterThan, '9'")
        Assert.True(Check("%Msg_Body%", IsOperatorType.Contains, "invoice"), "'%Msg_Body%', IsOperatorType.Contains, 'invoice'")
        Assert.True(Check("%Msg_Body%", IsOperatorType.ContainsRegex, "\d+"), "'%Msg_Body%', IsOperatorType.ContainsRegex, '\d+'")
        ' Wildcards match anywhere in the text, as the plain text does.
        Assert.True(Check("%Msg_Body%", IsOperatorType.Contains, "invoice ??"), "'%Msg_Body%' contains 'invoice ??'")
        Assert.False(Check("%Msg_Body%", IsOperatorType.DoesNotContain, "22 att*"), "'%Msg_Body%' does not contain '22 att*'")
        Assert.True(Check("%Msg_Body%", IsOperatorType.StartsWith, "inv"), "'%Msg_Body%', IsOperatorType.StartsWith, 'inv'")
        Assert.True(Check("%Msg_Body%", IsOperatorType.LengthEqualTo, "19"), "'%Msg_Body%', IsOperatorType.LengthEqualTo, '19'")
        Assert.True(Check("  ", IsOperatorType.IsBlank, ""), "'  ', IsOperatorType.IsBlank, ''")
        Assert.True(Check("1250", IsOperatorType.IsNumeric, ""), "1250 is numeric")
        Assert.True(Check("ann@example.com", IsOperatorType.ContainsValidEmailAddress, ""), "'ann@example.com', IsOperatorType.ContainsValidEmailAddress, ''")
        ' A bracketed list item is a whole word: "inv" is not found in "Invoice".
        Assert.False(Check("%Msg_Body%", IsOperatorType.ContainsOneOf, "[inv]" & vbTab & "[paid]"), "'%Msg_Body%', IsOperatorType.ContainsOneOf, '[inv]' & vbTab & '[paid]'")
        Assert.True(Check("%Msg_Body%", IsOperatorType.ContainsOneOf, "[invoice]" & vbTab & "[paid]"), "'%Msg_Body%', IsOperatorType.ContainsOneOf, '[invoice]' & vbTab & '[paid]'")
        Assert.False(Check("%Msg_Body%", IsOperatorType.ContainsAllOf, "invoice" & vbTab & "paid"), "'%Msg_Body%', IsOperatorType.ContainsAllOf, 'invoice' & vbTab & 'paid'")
        ' Every operator of the catalogue has its display text.
        Dim Types As New clsConditionOperatorTypes
        Assert.Equal(30, Types.List.Count)
        Assert.All(Types.List, Sub(T) Assert.False(String.IsNullOrEmpty(Types(T.IsOperator).Description)))
    End Sub

    <Fact>
    Public Sub SelectCaseFindsTheFirstMatchingCase()
        Dim Automation = NewAutomation()
        Dim Steps = Automation.ActionList
        Dim TheSelect = Steps.Create("SelectCase")
        CType(TheSelect.ActionObject, clsActionLogical).SelectCaseVar = "%Msg_Subject%"
        Dim CaseA = Steps.Create("Case")
        CType(CaseA.ActionObject, clsActionLogical).CaseOperator = "s?"
        CType(CaseA.ActionObject, clsActionLogical).CaseValue = "Invoice"
        Assert.NotNull(Steps.Create("Comment"))
        Dim CaseB = Steps.Create("Case")
        CType(CaseB.ActionObject, clsActionLogical).CaseOperator = "?"
        CType(CaseB.ActionObject, clsActionLogical).CaseValue = "77"
        Dim CaseElse = Steps.Create("Case")
        CType(CaseElse.ActionObject, clsActionLogical).CaseOperator = "else"
        Dim TheEnd = Steps.Create("EndSelect")
        Dim Msg = NewMessage(Automation)
        Assert.Equal(Steps.ActionLineNumberFromID(CaseB._id), Msg.FindSelectCaseMatch(TheSelect))
        Msg.Subject = "Hello"
        Assert.Equal(Steps.ActionLineNumberFromID(CaseElse._id), Msg.FindSelectCaseMatch(TheSelect))
    End Sub

End Class
