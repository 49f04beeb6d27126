' Wraps one line of an automation script. It keeps the line's identity, enabled flag, condition
' and schedule, plus an embedded action object of the type named by ClassName, and renders that
' object as XAML markup for display. SetSolution attaches the owning solution and automation. The
' nesting properties walk the automation's ActionList from the top down to Index to work out
' indentation, the parent block and the ids of enclosing blocks. Custom actions are refreshed from
' the solution's CustomActions library before they are described. Block ids are cached per line,
' and the cache is cleared when Index or the solution changes.
Imports System.ComponentModel
Imports GemBox.Spreadsheet.ConditionalFormatting
Imports System.Security.Cryptography
Imports LiteDB

Public Class clsAction
    ''' UNIQUEID [NEVER UPDATE THIS]
    Public Property _id As String = ""
    ''' Name of the Class to Execute
    Public Property ClassName As String = ""
    '''<summary>True / False whether to execute</summary>
    Public Property Enabled As Boolean = True
    ''' Condition to check before executing
    Public Property Condition As clsConditionLines
    ''' Is schedulable
    Public Property CanSchedule As Boolean
    ''' Schedule data
    Public Property Schedule As clsActionScheduledExecution
    ''' Date this item was created
    Public Property CreatedDate As DateTime
    ''' User who created this item
    Public Property CreatedByUsername As String = ""
    ''' last date updated by user
    Public Property LastEditedDate As DateTime
    ''' last user to update this
    Public Property LastEditedByUsername As String = ""

    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    '' public readonly properties
    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''

    ''' Whether the class is known and can execute, otherwise it must be treated as a comment
    <Newtonsoft.Json.JsonIgnore()>
    Public Property IsValid As Boolean = True
    ''' if Isvalid is false, displays the reason
    <Newtonsoft.Json.JsonIgnore()>
    Public Property IsValidError As String = ""

    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    '' Properties for this module
    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    Private objAction As Object
    ''' <summary>
    ''' Set by SetSolution. Every nesting and block property reads ThisAutomation.ActionList.List.
    ''' Any property that reaches it before SetSolution has run falls into its Catch and returns its
    ''' empty or zero default.
    ''' </summary>
    Private ThisSolution As clsSolution
    Private ThisAutomation As clsAutomation
    ''' <summary>
    ''' Cached block ids, filled on demand by IFBlockID, LoopBlockID and SelectBlockID. An empty
    ''' string means "not yet computed", so these are reset whenever Index or the solution changes.
    ''' </summary>
    Private strIfBlockId As String = ""
    Private strLoopBlockId As String = ""
    Private strSelectBlockId As String = ""
    ''' <summary>
    ''' Backing field for Index, the zero-based position of this line in the automation's action
    ''' list.
    ''' </summary>
    Private intIndex As Integer

    ''' <summary>
    ''' Each new line gets a fresh unique key and a creator and date stamp. Condition starts as an
    ''' empty clsConditionLines rather than Nothing, and the rendering code passes it straight to
    ''' the markup helpers.
    ''' </summary>
    Public Sub New()
        _id = TGlobals.UniqueKey
        CreatedByUsername = TGlobals.CurrentUserName
        CreatedDate = Now
        LastEditedDate = Now
        Condition = New clsConditionLines
    End Sub

    ''' LOAD SOLUTION AND AUTOMATION
    Public Sub SetSolution(ForSolution As clsSolution, ForAutomation As clsAutomation)
        ThisSolution = ForSolution
        ThisAutomation = ForAutomation
        ' Block ids depend on which automation list the line belongs to, so a new solution or
        ' automation invalidates them.
        strIfBlockId = ""
        strLoopBlockId = ""
        strSelectBlockId = ""
    End Sub

    ' <summary>THE ACTION LINE NUMBER IN AN AUTOMATION - output as string for markup</summary>
    <Newtonsoft.Json.JsonIgnore(), BsonIgnore>
    Public Property Index As Integer
        Get
            Return intIndex
        End Get
        Set(value As Integer)
            intIndex = value
            ' update index based values
            strLoopBlockId = ""
            strIfBlockId = ""
            strSelectBlockId = ""
        End Set
    End Property
    '<summary>THE ACTION LINE NUMBER IN AN AUTOMATION - output as string for markup</summary>
    <Newtonsoft.Json.JsonIgnore(), BsonIgnore>
    Public ReadOnly Property LineNumber As Integer
        Get
            Return Index + 1
        End Get
    End Property

    ' <summary>THE ACTION DETAILS FULLY UPDATED AS XAML markup CODE</summary>
    <Newtonsoft.Json.JsonIgnore(), BsonIgnore>
    Public ReadOnly Property ActionDescription As String
        Get
            ' Builds the markup as a class-description prefix carrying the condition, then the
            ' action object's own ActionDescription, then a closing tag. It then moves the
            ' assign-to segment to the front, and on disabled lines it greys out each listed
            ' style. Returns "No Object" when no action object is attached, and "error" after
            ' logging any exception.
            Try
                If objAction IsNot Nothing Then
                    Dim strResult As String
                    If TypeOf objAction Is clsActionLogical Then
                        ' this is a line containing only an OR condition
                        Dim objLogical As clsActionLogical = DirectCast(objAction, clsActionLogical)
                        ' A clsActionLogical is called through its default member with the line's
                        ' Condition. Its result gets only a closing tag, with no class-description
                        ' prefix.
                        strResult = objLogical(Condition) & TGlobals.MarkUpEnd()
                    Else
                        ' anything else
                        Dim strDescription As String = GetPropValue(objAction, "ActionDescription")

                        ' Comment, Set and Call lines render with an empty class label. Custom
                        ' actions take both label and text from the library-refreshed object.
                        ' Every other class is prefixed with its own ClassDesc. This match ignores
                        ' case, unlike the exact "ForEach" test below.
                        Select Case ClassName.ToLower
                            Case "comment", "set", "call"
                                strResult = $"{TGlobals.MarkupClassDesc("", Condition)}{strDescription}{TGlobals.MarkUpEnd()}"
                            Case "custom"
                                strResult = CustomActionMarkup()
                            Case Else
                                Dim strClassDesc As String = GetPropValue(objAction, "ClassDesc")
                                strResult = $"{TGlobals.MarkupClassDesc(strClassDesc, Condition)}{strDescription}{TGlobals.MarkUpEnd()}"
                        End Select
                        ' ForEach text is restyled as a block keyword and keeps its assignment
                        ' where it is. Every other class has its assign-to segment moved by
                        ' ConvertAssignTo.
                        If ClassName = "ForEach" Then
                            strResult = strResult.Replace("SyntaxDescription", "SyntaxIfBlock")
                        Else
                            strResult = ConvertAssignTo(strResult)
                        End If
                    End If

                    ' Each style name is replaced on its own, so a style missing from this list
                    ' keeps its colour on a disabled line. Bold text is also turned to normal
                    ' weight.
                    If Enabled = False Then
                        strResult = SetDisabled(strResult, "SyntaxDescription")
                        strResult = SetDisabled(strResult, "SyntaxText")
                        strResult = SetDisabled(strResult, "SyntaxComment")
                        strResult = SetDisabled(strResult, "SyntaxParam1")
                        strResult = SetDisabled(strResult, "SyntaxParam2")
                        strResult = SetDisabled(strResult, "SyntaxParam3")
                        strResult = SetDisabled(strResult, "SyntaxAssignTo")
                        strResult = SetDisabled(strResult, "SyntaxIfBlock")
                        strResult = SetDisabled(strResult, "SyntaxIfOperator")
                        strResult = SetDisabled(strResult, "SyntaxIfVar")
                        strResult = SetDisabled(strResult, "SyntaxLabel")
                        strResult = strResult.Replace("ThemeSyntaxBold", "ThemeSyntaxNormal")
                    End If
                    Return strResult
                End If
                Return "No Object"
            Catch ex As Exception
                TGlobals.SystemError("clsAction.ActionDescription", "")
                Return "error"
            End Try
        End Get
    End Property
    ''' <summary>
    ''' Takes the last SyntaxAssignTo segment, written as "[label: variable]", and moves it just
    ''' before the first SyntaxDescription block, rewritten as "variable (label) =". Example:
    ''' "[Assign Response Time To: t]" becomes a medium-weight "t", then "(Assign Response Time)",
    ''' then "=", all ahead of the description text.
    ''' </summary>
    Private Function ConvertAssignTo(XAML As String) As String
        Try
            Const csAssignToToken As String = "<TextBlock Style=""{DynamicResource SyntaxAssignTo}"">["
            Const csAssignToEnd As String = "</TextBlock>"
            Dim strTemp, strAssignments, strLabel, strVariable, strreturn As String
            Dim index As Integer
            index = XAML.LastIndexOf(csAssignToToken)
            If index <> -1 Then
                ' The segment runs from the token up to the first closing TextBlock tag after it,
                ' and includes that tag.
                Dim endindex As Integer = XAML.IndexOf(csAssignToEnd, index)
                If endindex <> -1 Then
                    strAssignments = XAML.Substring(index, endindex - index + csAssignToEnd.Length)
                    ' String.Replace removes every copy of this exact segment text, not only the
                    ' last one.
                    strTemp = XAML.Replace(strAssignments, "")
                    index = strAssignments.IndexOf("[")
                    strAssignments = strAssignments.Substring(index + 1)
                    index = strAssignments.LastIndexOf("]")
                    strAssignments = strAssignments.Substring(0, index)
                    ' The last colon separates label from variable, so a label may contain colons
                    ' but the variable part cannot. Without a colon nothing is rewritten and the
                    ' original markup is returned, trimmed.
                    index = strAssignments.LastIndexOf(":")
                    If index <> -1 Then
                        Const csStartToken As String = "<TextBlock Style=""{DynamicResource SyntaxDescription}"">"
                        strLabel = strAssignments.Substring(0, index).Trim
                        strVariable = strAssignments.Substring(index + 1).Trim
                        ' Generic labels are dropped, so "[Assign To: x]" renders as just "x =". A
                        ' specific label loses a trailing " to" and is shown in parentheses.
                        If strLabel.ToLower = "assign to" Or strLabel.ToLower = "assign return value to" Then strLabel = ""
                        If strLabel.Length > 0 Then
                            If strLabel.ToLower.EndsWith(" to") Then strLabel = strLabel.Substring(0, strLabel.Length - 3)
                            strLabel = $"<TextBlock Style=""{{DynamicResource SyntaxAssignTo}}"">({strLabel})</TextBlock>"
                        End If
                        strAssignments = $"<TextBlock Style=""{{DynamicResource SyntaxAssignTo}}"" FontWeight=""{{DynamicResource ThemeSyntaxMedium}}"">{strVariable}</TextBlock>{strLabel}<TextBlock Style=""{{DynamicResource SyntaxDescription}}"">=</TextBlock>"
                        index = strTemp.IndexOf(csStartToken)
                        ' With no SyntaxDescription block there is nowhere to insert. The method
                        ' then returns the original markup with the segment still in its first
                        ' position.
                        If index <> -1 Then
                            strreturn = strTemp.Substring(0, index) & strAssignments & csStartToken & strTemp.Substring(index + csStartToken.Length)
                            Return strreturn.Trim
                        End If
                    End If
                End If
            End If
            Return XAML.Trim
        Catch ex As Exception
            ' Any failure while parsing returns the input exactly as given, without trimming.
            Return XAML
        End Try
    End Function


    '<summary>THE ACTION DETAILS FULLY UPDATED AS XAML markup CODE WITH LOG INFO</summary>
    <Newtonsoft.Json.JsonIgnore(), BsonIgnore>
    Public ReadOnly Property ActionDescriptionWithLogResult(LogData As List(Of clsMessageLogLine), WasUsed As Boolean) As String
        Get
            ' If the line was not reached (WasUsed False), renders the normal description fully
            ' greyed whatever Enabled says, and does not move the assign-to segment. If the line
            ' ran, replaces the description with the class label, a colon and the markup built
            ' from LogData.
            Dim strRaw As String
            If WasUsed = False Then
                Dim strDescription As String = GetPropValue(objAction, "ActionDescription")
                Dim strClassDesc As String
                Select Case ClassName.ToLower
                    Case "comment", "set", "call"
                        strRaw = TGlobals.MarkupClassDesc("", Condition) & strDescription.Trim & TGlobals.MarkUpEnd()
                    Case "custom"
                        strRaw = CustomActionMarkup()
                    Case Else
                        strClassDesc = GetPropValue(objAction, "ClassDesc")
                        strRaw = TGlobals.MarkupClassDesc(strClassDesc, Condition) & strDescription.Trim & TGlobals.MarkUpEnd()
                End Select
                If ClassName = "ForEach" Then
                    strRaw = strRaw.Replace("SyntaxDescription", "SyntaxIfBlock")
                End If
                strRaw = SetDisabled(strRaw, "SyntaxDescription")
                strRaw = SetDisabled(strRaw, "SyntaxText")
                strRaw = SetDisabled(strRaw, "SyntaxComment")
                strRaw = SetDisabled(strRaw, "SyntaxParam1")
                strRaw = SetDisabled(strRaw, "SyntaxParam2")
                strRaw = SetDisabled(strRaw, "SyntaxParam3")
                strRaw = SetDisabled(strRaw, "SyntaxAssignTo")
                strRaw = SetDisabled(strRaw, "SyntaxIfBlock")
                strRaw = SetDisabled(strRaw, "SyntaxIfOperator")
                strRaw = SetDisabled(strRaw, "SyntaxIfVar")
                strRaw = SetDisabled(strRaw, "SyntaxLabel")
                Return strRaw
            Else
                Dim classDesc As String
                If ClassName.ToLower <> "custom" Then
                    classDesc = GetPropValue(objAction, "ClassDesc")
                Else
                    ' Custom actions take their label from the library-refreshed object. If it
                    ' cannot be resolved, a fixed not-found text is used instead.
                    Dim objNewAction As clsActionCustom = CustomActionUpdatedFromLibraryId()

                    If objNewAction IsNot Nothing Then
                        classDesc = objNewAction.ClassDesc
                    Else
                        classDesc = "Custom Action Not Found"
                    End If
                End If

                Return $"{TGlobals.MarkupClassDesc($"{classDesc}:", Condition)}{TGlobals.MarkUpLog(LogData)}{TGlobals.MarkUpEnd()}"
            End If
        End Get
    End Property
    <Newtonsoft.Json.JsonIgnore(), BsonIgnore>
    Public ReadOnly Property CustomActionLibraryItem As clsActionCustom
        Get
            ' Returns the library entry whose id matches the embedded custom action's LibraryId.
            ' Returns Nothing when no solution is set, the class is not "custom", the object is
            ' not a clsActionCustom, or the lookup throws.
            Try
                If ThisSolution IsNot Nothing AndAlso ClassName.ToLower = "custom" Then
                    Dim objCustom As clsActionCustom = TryCast(objAction, clsActionCustom)
                    If objCustom IsNot Nothing Then
                        Return ThisSolution.CustomActions(objCustom.LibraryId)
                    End If
                End If
                Return Nothing
            Catch
                Return Nothing
            End Try
        End Get
    End Property

    ' append updated data from library if available
    <Newtonsoft.Json.JsonIgnore(), BsonIgnore>
    Public ReadOnly Property CustomActionUpdatedFromLibraryId As clsActionCustom
        Get
            ' Unlike CustomActionLibraryItem, this returns the line's own embedded object after
            ' SetFromLibrary has copied library data onto it. The embedded object is changed in
            ' place each time this is read. If the library has no entry, the object is returned
            ' unchanged.
            Try
                If ThisSolution IsNot Nothing AndAlso ClassName.ToLower = "custom" Then
                    Dim objCustom As clsActionCustom = TryCast(objAction, clsActionCustom)
                    If objCustom IsNot Nothing Then
                        Dim objLibrary As clsActionCustom = ThisSolution.CustomActions(objCustom.LibraryId)
                        If objLibrary IsNot Nothing Then
                            objCustom.SetFromLibrary(objLibrary, False, False)
                        End If
                        Return objCustom
                    End If
                End If
                Return Nothing
            Catch
                Return Nothing
            End Try
        End Get
    End Property
    ''' <summary>
    ''' Used by both description properties for custom lines. When the custom action cannot be
    ''' resolved, it shows a "CustomAction" prefix followed by "Not Found".
    ''' </summary>
    Private Function CustomActionMarkup() As String
        Try
            Dim objNewAction As clsActionCustom = CustomActionUpdatedFromLibraryId()
            If objNewAction IsNot Nothing Then
                Return $"{TGlobals.MarkupClassDesc(objNewAction.ClassDesc, Condition)}{objNewAction.ActionDescription}{TGlobals.MarkUpEnd()}"
            Else
                Return TGlobals.MarkupClassDesc("CustomAction", Condition) & TGlobals.MarkUp("Not Found", "", False) & TGlobals.MarkUpEnd()
            End If
        Catch
            Return "Custom Action Error"
        End Try
    End Function

    ''' <summary>
    ''' Plain text replacement of "DynamicResource &lt;style&gt;" across the whole markup, so every
    ''' element using that style changes at once.
    ''' </summary>
    Private Function SetDisabled(MarkUp As String, Style As String) As String
        Return MarkUp.Replace("DynamicResource " & Style, "DynamicResource SyntaxDisabled")
    End Function


    ''' <summary>The readonly group name</summary>
    <Newtonsoft.Json.JsonIgnore(), BsonIgnore>
    Public ReadOnly Property ClassGroup As String
        Get
            Try
                If objAction IsNot Nothing Then
                    ' Read by name through reflection, so any action class that exposes ClassGroup
                    ' works here. The result is empty when no object is attached.
                    Return GetPropValue(objAction, "ClassGroup")
                Else
                    Return ""
                End If
            Catch
                Return ""
            End Try
        End Get
    End Property

    ''' <summary>The readonly action description</summary>
    <Newtonsoft.Json.JsonIgnore(), BsonIgnore>
    Public ReadOnly Property ClassDescription As String
        Get
            Try
                If objAction IsNot Nothing Then
                    Return GetPropValue(objAction, "ClassDesc")
                Else
                    Return ""
                End If
            Catch
                Return ""
            End Try
        End Get
    End Property
    ''' <summary>
    ''' Looks up a property by name through reflection and converts it with CStr. A null source, a
    ''' missing property or a failed conversion all give an empty string.
    ''' </summary>
    Private Function GetPropValue(src As Object, propName As String) As String
        Try
            Return CStr(src.GetType().GetProperty(propName).GetValue(src, Nothing))
        Catch
            Return ""
        End Try
    End Function

    ''' <summary>The embedded Action instance object that will execute the action details</summary>
    Public Property ActionObject() As Object
        Get
            Return objAction
        End Get
        Set(ByVal value As Object)
            ' Assigning a new object copies this line's ClassName and _id onto it through late
            ' binding, so the embedded action shares the wrapper's identity. Assigning the same
            ' instance again changes nothing, and Nothing detaches the object. If the new object
            ' lacks those properties, objAction has already been replaced when the error is
            ' logged.
            Try
                If value IsNot Nothing Then
                    If value Is objAction Then
                        ' only update if different
                    Else
                        ' assign action
                        objAction = value
                        ' update these properties from the created class
                        objAction.ClassName = ClassName
                        objAction._id = _id ' <<< don't change _id
                    End If
                Else
                    objAction = Nothing
                End If
            Catch
                TGlobals.SystemError("clsAction.ActionObject", "")
            End Try
        End Set
    End Property


    ''' <summary>Any action that begins a block</summary>
    <Newtonsoft.Json.JsonIgnore(), BsonIgnore>
    Public ReadOnly Property IsBlockStart As Boolean
        Get
            ' Exact, case-sensitive match. Else and Case do not count as block starts here,
            ' although ParentId treats them as parents.
            Select Case ClassName
                Case "If", "ForEach", "SelectCase"
                    Return True
                Case Else
                    Return False
            End Select
        End Get
    End Property
    ''' <summary>Any action that ends a block</summary>
    <Newtonsoft.Json.JsonIgnore(), BsonIgnore>
    Public ReadOnly Property IsBlockEnd As Boolean
        Get
            Select Case Me.ClassName
                Case "EndIf", "NextLoop", "EndSelect"
                    Return True
                Case Else
                    Return False
            End Select
        End Get
    End Property


    ''' <summary>The unique ID of the ParentBlock (e.g if for endif)</summary>
    <Newtonsoft.Json.JsonIgnore(), BsonIgnore>
    Public ReadOnly Property ParentId As String
        Get
            ' Returns the _id of the line that opens the block around this one. Returns empty for
            ' the first line, for labels, for top-level lines and when nothing matches. EndIf,
            ' Else, EndSelect, Case and NextLoop look back for their opening keyword at the same
            ' indentation. Case returns that SelectCase's own id, while the others return the
            ' opener's ParentId. Any other line returns the nearest earlier, less-indented block
            ' start, Case or Else.
            Try
                If Me.Index = 0 Then
                    Return ""
                Else
                    If Me.ClassName = "Label" Then Return ""

                    Dim blnIsEnd As Boolean = Me.IsBlockEnd
                    ' get indentation
                    Dim IX As Integer
                    Dim strFindClass As String = ""
                    Dim intLevel As Integer = Me.IndentationLevel

                    If intLevel = 0 Then
                        Return ""
                    End If

                    Select Case Me.ClassName
                        Case "EndIf", "Else"
                            strFindClass = "If"
                        Case "EndSelect", "Case"
                            strFindClass = "SelectCase"
                        Case "NextLoop"
                            strFindClass = "ForEach"
                    End Select

                    ' Example with If, If, EndIf at indexes 0 to 2: the EndIf is at level 1 and
                    ' matches the inner If at index 1. It returns that If's ParentId, which is the
                    ' outer If's id. A top-level EndIf has level 0 and has already returned empty
                    ' above.
                    For IX = Me.Index - 1 To 0 Step -1
                        Dim trialLine As clsAction = ThisAutomation.ActionList.List(IX)
                        If strFindClass.Length > 0 Then
                            If strFindClass = trialLine.ClassName And trialLine.IndentationLevel = intLevel Then
                                If Me.ClassName = "Case" Then
                                    Return trialLine._id
                                Else
                                    Return trialLine.ParentId
                                End If
                            End If
                        Else
                            If trialLine.IndentationLevel < intLevel AndAlso
                                (trialLine.IsBlockStart Or trialLine.ClassName = "Case" Or trialLine.ClassName = "Else") Then
                                Return trialLine._id
                            End If
                        End If

                    Next
                    Return ""
                End If
            Catch ex As Exception
                Return ""
            End Try
        End Get
    End Property
    <Newtonsoft.Json.JsonIgnore(), BsonIgnore>
    Public ReadOnly Property IndentationLevel As Integer
        Get
            ' Counts block starts minus block ends over all earlier lines. It then steps back one
            ' for closing and middle keywords so they line up with their opener. Labels are always
            ' at level 0, and the result never drops below 0. Example: If, ForEach, Set puts the
            ' Set at level 2; a NextLoop after it gets 2 - 1 = 1.
            Try
                If Me.ClassName = "Label" Then Return 0
                If Me.Index = 0 Then
                    Return 0
                Else
                    Dim intLevel As Integer = 0
                    For i As Integer = 0 To Me.Index - 1
                        Select Case ThisAutomation.ActionList.List(i).ClassName
                            Case "If", "ForEach", "SelectCase"
                                intLevel += 1
                            Case "EndIf", "NextLoop", "EndSelect"
                                intLevel -= 1
                        End Select
                    Next
                    Select Case ClassName
                        Case "EndIf", "Else", "NextLoop", "Case", "Else", "EndSelect"
                            intLevel -= 1
                    End Select
                    If intLevel < 0 Then intLevel = 0
                    Return intLevel
                End If
            Catch ex As Exception
                Return 0
            End Try
        End Get
    End Property
    <Newtonsoft.Json.JsonIgnore(), BsonIgnore>
    Public ReadOnly Property IFBlockLevel As Integer
        Get
            ' Counts the If lines still open above this line, with each EndIf cancelling one.
            ' Loops and selects are ignored, and the line's own class is not adjusted for, so an
            ' EndIf still counts the If it closes.
            Try
                If Index < 1 Then
                    Return 0
                Else
                    ' do we know class or indentation
                    Dim intLevel As Integer = 0
                    For i As Integer = Index - 1 To 0 Step -1
                        Select Case ThisAutomation.ActionList.List(i).ClassName
                            Case "If"
                                intLevel += 1
                            Case "EndIf"
                                intLevel -= 1
                        End Select
                    Next
                    If intLevel < 0 Then intLevel = 0
                    Return intLevel
                End If
            Catch
                Return 0
            End Try

        End Get
    End Property

    ''' <summary>
    ''' Replays earlier lines with a stack. Each start class pushes its _id and each end class pops
    ''' one, and an end with an empty stack is ignored. What is left on top is the innermost open
    ''' block of that kind. ClassName is lowercased before matching, so callers pass lowercase
    ''' names. Example: If(a), If(b), EndIf, Set gives "a" for the Set.
    ''' </summary>
    Private ReadOnly Property BlockId(ByVal StartClassname As String, ByVal EndClassname As String) As String
        Get
            Try
                Dim stackBlock As New Stack(Of String)
                For i As Integer = 0 To Index - 1
                    Dim ID As String = ThisAutomation.ActionList.List(i)._id
                    Select Case ThisAutomation.ActionList.List(i).ClassName.ToLower
                        Case StartClassname
                            stackBlock.Push(ID)
                        Case EndClassname
                            If stackBlock.Count > 0 Then
                                stackBlock.Pop()
                            End If
                    End Select
                Next
                If stackBlock.Count > 0 Then
                    Return stackBlock.Pop
                Else
                    Return ""
                End If
            Catch
                Return ""
            End Try
        End Get
    End Property

    <Newtonsoft.Json.JsonIgnore(), BsonIgnore>
    Public ReadOnly Property IFBlockID As String
        Get
            Try
                ' An empty result cannot be told apart from "not computed", so a line outside any
                ' If rebuilds the stack on every read.
                If strIfBlockId.Length = 0 Then strIfBlockId = BlockId("if", "endif")
                Return strIfBlockId
            Catch
                Return ""
            End Try
        End Get
    End Property
    <Newtonsoft.Json.JsonIgnore(), BsonIgnore>
    Public ReadOnly Property LoopBlockID As String
        Get
            Try
                ' Same caching as IFBlockID, keyed on ForEach and NextLoop.
                If strLoopBlockId.Length = 0 Then strLoopBlockId = BlockId("foreach", "nextloop")
                Return strLoopBlockId
            Catch
                Return ""
            End Try
        End Get
    End Property
    <Newtonsoft.Json.JsonIgnore(), BsonIgnore>
    Public ReadOnly Property SelectBlockID As String
        Get
            Try
                ' Same caching as IFBlockID, keyed on SelectCase and EndSelect.
                If strSelectBlockId.Length = 0 Then strSelectBlockId = BlockId("selectcase", "endselect")
                Return strSelectBlockId
            Catch
                Return ""
            End Try
        End Get
    End Property


    ''' <summary>The loop block nesting level</summary>
    <Newtonsoft.Json.JsonIgnore(), BsonIgnore>
    Public ReadOnly Property LoopBlockLevel As Integer
        Get
            Try
                Dim intLevel As Integer = 0
                If Index < 1 Then
                    Return 0
                Else
                    ' Counts the ForEach lines still open above this line, using the same
                    ' balancing and floor at zero as IFBlockLevel.
                    For i As Integer = Index - 1 To 0 Step -1
                        Select Case ThisAutomation.ActionList.List(i).ClassName
                            Case "ForEach"
                                intLevel += 1
                            Case "NextLoop"
                                intLevel -= 1
                        End Select
                    Next
                    If intLevel < 0 Then intLevel = 0
                    Return intLevel
                End If
            Catch
                Return 0
            End Try
        End Get
    End Property

    ''' <summary>True if the loop starting at this line has a matching NextLoop</summary>
    <Newtonsoft.Json.JsonIgnore(), BsonIgnore>
    Public ReadOnly Property LoopBlockHasNextLoop As Boolean
        Get
            ' Scans forward from this line, counting ForEach against NextLoop, and stops when the
            ' count returns to zero or the list ends. On a ForEach line, its own ForEach makes the
            ' count 1 and the matching NextLoop brings it back to 0. On a line that is neither,
            ' the first step leaves the count at 0, so the result is True. An index outside the
            ' list lands in the Catch and gives False.
            Try
                Dim intLevel As Integer
                Dim indexForeach As Integer
                indexForeach = Index
                Do
                    Select Case ThisAutomation.ActionList.List(indexForeach).ClassName
                        Case "ForEach"
                            intLevel += 1
                        Case "NextLoop"
                            intLevel -= 1
                    End Select
                    indexForeach += 1
                Loop Until intLevel = 0 Or indexForeach > ThisAutomation.ActionList.List.Count - 1
                If intLevel = 0 Then Return True
                Return False
            Catch
            End Try
            Return False
        End Get
    End Property
    <Newtonsoft.Json.JsonIgnore(), BsonIgnore>
    Public ReadOnly Property SelectBlockLevel As Integer
        Get
            Try
                Dim intLevel As Integer = 0
                If Index < 1 Then
                    Return 0
                Else
                    ' Counts the SelectCase lines still open above this line, balanced by
                    ' EndSelect and floored at zero.
                    For i As Integer = Index - 1 To 0 Step -1
                        Select Case ThisAutomation.ActionList.List(i).ClassName
                            Case "SelectCase"
                                intLevel += 1
                            Case "EndSelect"
                                intLevel -= 1
                        End Select
                    Next
                    If intLevel < 0 Then intLevel = 0
                    Return intLevel
                End If
            Catch
            End Try
            Return 0
        End Get
    End Property

End Class
