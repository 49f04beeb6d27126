' Represents one flow-control step in an automation, chosen by LogicalType: If/Else/EndIf blocks,
' labels and go-to, loop control, return, end processing, and Select Case blocks. ClassName
' converts both ways between the type and a short keyword, and ClassDesc gives a longer display
' name. ActionDescription and LogicalTypeString render the step as themed markup, using condition
' lines supplied by the caller rather than stored here. A Case step keeps its value as a
' tab-separated string, which is split on demand into a cached list that is dropped whenever the
' value changes.
Imports ThinkAutomationCoreClasses.ThinkAutomation.clsConditionLine
Imports LiteDB
Imports Newtonsoft.Json

Public Class clsActionLogical
    ''' <summary>
    ''' Each member is one kind of flow step; ClassName, ClassDesc and LogicalTypeString all switch
    ''' on it.
    ''' </summary>
    <Flags>
    Public Enum LogicalTypeNo
        IfBlock = 1
        ElseBlock = 2
        EndIfBlock = 3
        EndProcessing = 4
        Label = 5
        GotoLabel = 6
        NextLoop = 7
        ExitLoop = 8
        ReturnValue = 9
        SelectCaseBlock = 10
        CaseBlock = 11
        EndSelectBlock = 12
        ContinueLoop = 13
    End Enum


#Region "Properties"
    Public Property _id As String
    ''' <summary>
    ''' The getter falls back to "Logical" for values outside the enum. The setter lower-cases its
    ''' input, so "EndIf" or "ENDIF" both give EndIfBlock, whose getter returns "EndIf" again; an
    ''' unknown keyword leaves LogicalType as it was, and a Nothing value throws on ToLower.
    ''' </summary>
    Public Property ClassName As String
        Get
            Select Case LogicalType
                Case LogicalTypeNo.IfBlock : Return "If"
                Case LogicalTypeNo.ElseBlock : Return "Else"
                Case LogicalTypeNo.EndIfBlock : Return "EndIf"
                Case LogicalTypeNo.EndProcessing : Return "End"
                Case LogicalTypeNo.Label : Return "Label"
                Case LogicalTypeNo.GotoLabel : Return "GoTo"
                Case LogicalTypeNo.NextLoop : Return "NextLoop"
                Case LogicalTypeNo.ContinueLoop : Return "ContinueLoop"
                Case LogicalTypeNo.ExitLoop : Return "ExitLoop"
                Case LogicalTypeNo.ReturnValue : Return "Return"
                Case LogicalTypeNo.SelectCaseBlock : Return "SelectCase"
                Case LogicalTypeNo.CaseBlock : Return "Case"
                Case LogicalTypeNo.EndSelectBlock : Return "EndSelect"
            End Select
            Return "Logical"
        End Get
        Set(value As String)
            Select Case value.ToLower
                Case "if" : LogicalType = LogicalTypeNo.IfBlock
                Case "else" : LogicalType = LogicalTypeNo.ElseBlock
                Case "endif" : LogicalType = LogicalTypeNo.EndIfBlock
                Case "end" : LogicalType = LogicalTypeNo.EndProcessing
                Case "label" : LogicalType = LogicalTypeNo.Label
                Case "goto" : LogicalType = LogicalTypeNo.GotoLabel
                Case "nextloop" : LogicalType = LogicalTypeNo.NextLoop
                Case "continueloop" : LogicalType = LogicalTypeNo.ContinueLoop
                Case "exitloop" : LogicalType = LogicalTypeNo.ExitLoop
                Case "return" : LogicalType = LogicalTypeNo.ReturnValue
                Case "selectcase" : LogicalType = LogicalTypeNo.SelectCaseBlock
                Case "case" : LogicalType = LogicalTypeNo.CaseBlock
                Case "endselect" : LogicalType = LogicalTypeNo.EndSelectBlock
            End Select
        End Set
    End Property
    ''' <summary>
    ''' IfBlock has no case of its own, so it and any value outside the enum fall through to "If
    ''' Block".
    ''' </summary>
    Public ReadOnly Property ClassDesc As String
        Get
            Select Case LogicalType
                Case LogicalTypeNo.ElseBlock : Return "Else"
                Case LogicalTypeNo.EndIfBlock : Return "End If"
                Case LogicalTypeNo.EndProcessing : Return "End Processing"
                Case LogicalTypeNo.Label : Return "Label"
                Case LogicalTypeNo.GotoLabel : Return "Go To Label"
                Case LogicalTypeNo.NextLoop : Return "Next Loop"
                Case LogicalTypeNo.ContinueLoop : Return "Continue Loop"
                Case LogicalTypeNo.ExitLoop : Return "Exit Loop"
                Case LogicalTypeNo.ReturnValue : Return "Return"
                Case LogicalTypeNo.SelectCaseBlock : Return "Select Case"
                Case LogicalTypeNo.CaseBlock : Return "Case"
                Case LogicalTypeNo.EndSelectBlock : Return "End Select"
            End Select
            Return "If Block"
        End Get
    End Property

    <JsonIgnore()>
    <BsonIgnore()>
    Public Property ClassGroup As String = "Flow"


    ''' <summary>
    ''' A new instance is an If step until the type is changed here or through the ClassName setter.
    ''' </summary>
    Public Property LogicalType As LogicalTypeNo = LogicalTypeNo.IfBlock
    Public Property LabelName As String = ""

    '*******************************************************
    'BEGIN SELECT CASE VARIABLES
    '*******************************************************
    Public Property SelectCaseVar As String = ""
    ''' <summary>
    ''' Backing field for CaseValue; lstCaseValue caches its split form and is Nothing until
    ''' CaseValueList builds it.
    ''' </summary>
    Private strCaseValue As String = ""
    Private lstCaseValue As List(Of String)
    Public Property CaseValue As String
        Get
            Return strCaseValue
        End Get
        Set(value As String)
            ' The cache is cleared only on a real change, so assigning the same text keeps the
            ' built list. VB compares Nothing equal to an empty string, so assigning Nothing over
            ' "" changes nothing.
            If value <> strCaseValue Then
                strCaseValue = value
                lstCaseValue = Nothing
            End If
        End Set
    End Property
    ''' <summary>
    ''' Holds a short operator code such as "=", "?", "**" or "else", read by CaseOperatorText,
    ''' CaseOperatorType and CaseOperatorTypeUsesList.
    ''' </summary>
    Public Property CaseOperator As String = ""
    Public Property ReturnValue As String = ""
    ''' <summary>
    ''' Within this class the flag only adds a "(Dont Save With Message)" note to the Return
    ''' description.
    ''' </summary>
    Public Property ReturnValueDontSave As Boolean
    '*******************************************************
    'END SELECT CASE VARIABLES
    '*******************************************************
#End Region

    Sub New()
        _id = UniqueKey()
    End Sub

    ''' <summary>
    ''' Default indexed property, so step(conditions) yields the panel start markup followed by
    ''' LogicalTypeString for the same conditions.
    ''' </summary>
    <JsonIgnore()>
    <BsonIgnore()>
    Default Public ReadOnly Property ActionDescription(Condition As clsConditionLines) As String
        Get
            Return Theme.StartPanel & LogicalTypeString(Condition)
        End Get
    End Property

    Public ReadOnly Property LogicalTypeString(Condition As clsConditionLines) As String
        Get
            ' Any exception while building markup is reported through SystemError and the step
            ' renders as an empty string.
            Try
                Select Case LogicalType
                    Case LogicalTypeNo.IfBlock
                        ' An If step with no condition object renders nothing; one with an empty
                        ' line list uses NoConditionMarkUp instead of the condition text.
                        If Condition Is Nothing Then
                            Return ""
                        Else
                            If (Condition.Lines.Count = 0) Then
                                Return Condition.NoConditionMarkUp
                            Else
                                Return Condition.ConditionMarkUp
                            End If
                        End If
                    Case LogicalTypeNo.ElseBlock
                        Return MarkUp("Else", Theme.SyntaxColor.IfBlock, False)
                    Case LogicalTypeNo.EndIfBlock
                        Return MarkUp("End If", Theme.SyntaxColor.IfBlock, False)
                    Case LogicalTypeNo.EndProcessing
                        ' End Processing, Go To, Exit Loop and Return put the condition markup in
                        ' front when conditions are passed, so the step reads as a guarded action.
                        Return If(Condition IsNot Nothing, Condition.ConditionMarkUp, "") & MarkUp("End Processing", Theme.SyntaxColor.IfBlock, False)
                    Case LogicalTypeNo.Label
                        Return MarkUp(LabelName & ":", Theme.SyntaxColor.Label, False)
                    Case LogicalTypeNo.GotoLabel
                        Return If(Condition IsNot Nothing, Condition.ConditionMarkUp, "") & MarkUp("Go To", "", False) & MarkUpUnQuoted(LabelName, Theme.SyntaxColor.Label, True)
                    Case LogicalTypeNo.NextLoop
                        Return MarkUp("Next Loop", Theme.SyntaxColor.IfBlock, False)
                    Case LogicalTypeNo.ContinueLoop
                        Return MarkUp("Continue Loop", Theme.SyntaxColor.IfBlock, False)
                    Case LogicalTypeNo.ExitLoop
                        Return If(Condition IsNot Nothing, Condition.ConditionMarkUp, "") & MarkUp("Exit Loop", Theme.SyntaxColor.IfBlock, False)
                    Case LogicalTypeNo.ReturnValue
                        ' IIf returns Object, hence the ToString calls. The quoted value appears
                        ' only when ReturnValue is non-empty, and the don't-save note only when
                        ' ReturnValueDontSave is set.
                        Return If(Condition IsNot Nothing, Condition.ConditionMarkUp, "") &
      MarkUp("Return", Theme.SyntaxColor.IfBlock, False) & IIf(ReturnValue.Length > 0, MarkUpQuoted(ReturnValue, Theme.SyntaxColor.IfVar, True), "").ToString &
      IIf(ReturnValueDontSave, MarkUp("(Dont Save With Message)", Theme.SyntaxColor.Param2, False), "").ToString
                    Case LogicalTypeNo.SelectCaseBlock
                        Return MarkUp("Select Case", Theme.SyntaxColor.IfBlock, False) & MarkUpQuoted(SelectCaseVar, Theme.SyntaxColor.IfVar, False)
                    Case LogicalTypeNo.CaseBlock
                        ' Multi-value operators show CaseValueList joined by CSVFromList; every
                        ' other operator shows CaseValue quoted. For example, "*?" with the values
                        ' "a" and "b" separated by a tab gives "Case Contains One Of" followed by
                        ' the joined list.
                        Dim strCase = MarkUp("Case", Theme.SyntaxColor.IfBlock, False) & MarkUp(CaseOperatorText, Theme.SyntaxColor.IfOperator, False)
                        If Not CaseOperatorTypeUsesList Then
                            strCase &= MarkUpQuoted(CaseValue, Theme.SyntaxColor.IfVar, False)
                        Else
                            strCase &= MarkUp(CaseValueCSV, Theme.SyntaxColor.IfVar, False)
                        End If
                        Return strCase
                    Case LogicalTypeNo.EndSelectBlock
                        Return MarkUp("End Select", Theme.SyntaxColor.IfBlock, False)
                    Case Else
                        Return ""
                End Select
            Catch
                SystemError("clsActionLogical.LogicalTypeString", "")
                Return ""
            End Try

        End Get
    End Property

#Region "Select Case"
    <JsonIgnore()>
    <BsonIgnore()>
    Public ReadOnly Property CaseOperatorText As String
        Get
            ' Errors are suppressed here, and an operator code with no matching case leaves the
            ' getter returning Nothing.
            On Error Resume Next
            Select Case CaseOperator.ToLower
                Case "="
                    Return "= "
                ' Comparison symbols are echoed back with a trailing space to separate them from
                ' the value that follows.
                Case "<", ">", "<>", "<=", ">="
                    Return CaseOperator & " "
                Case "?"
                    Return "Contains "
                Case "!?"
                    Return "Does Not Contain "
                Case "**"
                    Return "Contains All Of"
                Case "*?"
                    Return "Contains One Of"
                Case "s?"
                    Return "Starts With"
                Case "e?"
                    Return "Ends With"
                ' Lower-casing lets "Else" or "ELSE" match as well; this label has a leading space
                ' instead of a trailing one.
                Case "else"
                    Return " Else"
            End Select
        End Get
    End Property

    ''' <summary>
    ''' Maps the operator code to the IsOperatorType used by condition lines. Unknown codes and
    ''' "else" both fall back to EqualTo, and there is no error handling, so a Nothing operator
    ''' throws.
    ''' </summary>
    <JsonIgnore()>
    <BsonIgnore()>
    Public ReadOnly Property CaseOperatorType As IsOperatorType
        Get
            Select Case CaseOperator.ToLower
                Case "="
                    Return IsOperatorType.EqualTo
                Case "<"
                    Return IsOperatorType.LessThan
                Case ">"
                    Return IsOperatorType.GreaterThan
                Case "<>"
                    Return IsOperatorType.NotEqualTo
                Case "<="
                    Return IsOperatorType.LessThanOrEqual
                Case ">="
                    Return IsOperatorType.GreaterThanOrEqual
                Case "?"
                    Return IsOperatorType.Contains
                Case "!?"
                    Return IsOperatorType.DoesNotContain
                Case "**"
                    Return IsOperatorType.ContainsAllOf
                Case "*?"
                    Return IsOperatorType.ContainsOneOf
                Case "s?"
                    Return IsOperatorType.StartsWith
                Case "e?"
                    Return IsOperatorType.EndsWith
                Case Else
                    Return IsOperatorType.EqualTo
            End Select
        End Get
    End Property

    ''' <summary>
    ''' Built on the first read by splitting CaseValue on tab characters and kept until the
    ''' CaseValue setter clears it. The same list instance is returned on every read, so changes
    ''' made by a caller persist in the cache.
    ''' </summary>
    <JsonIgnore()>
    <BsonIgnore()>
    Public ReadOnly Property CaseValueList As List(Of String)
        Get
            If lstCaseValue Is Nothing Then
                lstCaseValue = CaseValue.SplitToList(vbTab, False)
            End If
            Return lstCaseValue
        End Get
    End Property

    <JsonIgnore()>
    <BsonIgnore()>
    Public ReadOnly Property CaseValueCSV As String
        Get
            ' Any failure while building or joining the list renders as an empty string.
            Try
                Return CaseValueList.CSVFromList("")
            Catch
                Return ""
            End Try
        End Get
    End Property

    <JsonIgnore()>
    <BsonIgnore()>
    Public ReadOnly Property CaseOperatorTypeUsesList As Boolean
        Get
            ' Only "**" (ContainsAllOf) and "*?" (ContainsOneOf) treat CaseValue as a list;
            ' LogicalTypeString uses this to choose the joined form over the quoted single value.
            Select Case CaseOperator.ToLower
                Case "**", "*?"
                    Return True
                Case Else
                    Return False
            End Select
        End Get
    End Property

#End Region

    ''' <summary>
    ''' Serializes with the shared JsonSettings; members marked JsonIgnore, such as ClassGroup,
    ''' ActionDescription and the case-value helpers, are left out.
    ''' </summary>
    Public Overrides Function ToString() As String
        Return JsonConvert.SerializeObject(Me, JsonSettings)
    End Function

End Class
