' Keeps the ordered list of steps for one automation and is the single place where steps are
' created, inserted, moved, deleted, copied and queried. Each step is a clsAction wrapper whose
' ActionObject is a typed settings object built by NewObject from a case-insensitive class name,
' or from the solution's custom-action library for unknown names. Every edit ends in
' RefreshLineNumbers, which renumbers Index from list position and clears the cached
' database-update lookups. SetSolution must run first, because NewObject, Create, GetCopy and most
' name lookups read ThisSolution and ThisAutomation. The remaining members scan the list to check
' block structure, collect names and report variables that are used but never created.
Imports Newtonsoft.Json.Linq

''' <summary>
''' ThisSolution and ThisAutomation are set only through SetSolution, and every lookup here that
''' reaches beyond the list itself goes through one of them.
''' </summary>
Public Class clsActions
    ''' <summary>
    ''' A step's position in this list is what Index, the 1-based line numbers and the block-nesting
    ''' checks are all read from. Editing the list directly skips the renumbering and the cache
    ''' reset that the methods below perform.
    ''' </summary>
    Property List As New List(Of clsAction)
    Property SolutionId As String = ""
    ''' <summary>
    ''' Stays an empty string until SetSolution is given an automation. A later call with Nothing
    ''' keeps the previous value.
    ''' </summary>
    Property AutomationId As String = ""
    Private ThisAutomation As clsAutomation
    Private ThisSolution As clsSolution

    ''' <summary>
    ''' Lazily filled by DatabaseUpdateAction and DatabasesToUpdate. SetSolution, Clear,
    ''' ClearAllButExtractedFields and RefreshLineNumbers set both to Nothing so the next read
    ''' rebuilds them from the current list.
    ''' </summary>
    Private DBUpdateAction As clsAction
    Private DBUpdateTables As clsActionsSQLUpdateTables

    ''' <summary>
    ''' Binds the collection to a solution and an optional automation. It also drops the cached
    ''' database-update results, because these depend on the automation's steps.
    ''' </summary>
    Public Sub SetSolution(ForOrg As clsSolution, ForAutomation As clsAutomation)
        ThisSolution = ForOrg
        ThisAutomation = ForAutomation
        ' No Try block guards this line, so passing Nothing for ForOrg raises an exception to the
        ' caller.
        SolutionId = ThisSolution._id
        If ThisAutomation IsNot Nothing Then AutomationId = ThisAutomation._id

        'reset the database update object
        DBUpdateTables = Nothing
        DBUpdateAction = Nothing
    End Sub
    Public Sub Clear()
        'clear the list and reset the databse update object
        List.Clear()
        DBUpdateTables = Nothing
        DBUpdateAction = Nothing
    End Sub
    ''' <summary>
    ''' Gives every step a distinct _id by keeping the first holder of an id and issuing a fresh
    ''' UniqueKey to each later duplicate. For example, ids a, b, a, a keep a and b; the third and
    ''' fourth steps each receive a new key. Each new key is also added to the seen list, so it
    ''' cannot clash with a later duplicate.
    ''' </summary>
    Public Sub DedupIds()
        'remove duplicate ids from the list (this affects some app store items)
        Dim Ids As New List(Of String)

        For Each A In List
            If Not Ids.Contains(A._id) Then
                Ids.Add(A._id)
            Else
                A._id = UniqueKey()
                ' ActionObject is typed Object, so its _id property is written through reflection.
                ' This keeps the object's own id equal to the wrapper's id, and GetCopy and
                ' GotoLabelLineNumber rely on those ids.
                A.ActionObject.GetType().GetProperty("_id").SetValue(A.ActionObject, A._id) 'to be complainnt
                Ids.Add(A._id)
            End If
        Next

    End Sub

    ''' <summary>
    ''' Keeps only steps whose ClassName is exactly "ExtractField", compared with case, and keeps
    ''' them in their original order. The kept steps keep their old Index values, because
    ''' RefreshLineNumbers is not called here.
    ''' </summary>
    Public Sub ClearAllButExtractedFields()
        Try
            'remove all but the extracted fields (this is used on existing automations if an external trigger is enabled)
            Dim L As New List(Of clsAction)
            Dim A As clsAction

            ' The kept steps are gathered into a separate list first. Removing items from List
            ' while a For Each is running over it would throw.
            For Each A In List
                If A.ClassName = "ExtractField" Then L.Add(A)
            Next

            List.Clear()
            For Each A In L
                List.Add(A)
            Next

            'reset the database update object
            DBUpdateTables = Nothing
            DBUpdateAction = Nothing
        Catch ex As Exception
            SystemError("clsActions.ClearAllButExtractedFields")
        End Try
    End Sub

    <Newtonsoft.Json.JsonIgnore>
    <LiteDB.BsonIgnore>
    Public ReadOnly Property AutomationParent() As clsAutomation
        Get
            Return ThisAutomation
        End Get
    End Property

    ''' <summary>
    ''' Appends the step, stores its validity on the step and renumbers. The step is returned even
    ''' when it is judged invalid; callers read IsValid and IsValidError on the step to find out.
    ''' Nothing is returned only if an exception was logged.
    ''' </summary>
    Public Function Add(ThisAction As clsAction) As clsAction
        Try
            List.Add(ThisAction)
            ' Validation runs before renumbering, so it sees the step's block levels as they stood
            ' when the step was appended.
            IsValid(ThisAction)
            RefreshLineNumbers()

            Return ThisAction

        Catch ex As Exception
            SystemError("clsActions.Add")
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Removes by reference, so only the first occurrence of this exact object goes. If the object
    ''' is absent the list is unchanged, but the steps are still renumbered and the caches are still
    ''' cleared.
    ''' </summary>
    Public Sub Delete(ThisAction As clsAction)
        Try
            List.Remove(ThisAction)
            RefreshLineNumbers()
        Catch ex As Exception
            SystemError("clsActions.Delete")
        End Try
    End Sub
    ''' <summary>
    ''' Deletes an opening block step together with everything up to its matching closer. If,
    ''' SelectCase and ForEach blocks lose their EndIf, EndSelect or NextLoop as well. A Case loses
    ''' only its own branch, up to the next sibling Case or the EndSelect. Any other class, or an id
    ''' that is not found, leaves the list untouched. If no closer is found, everything from the
    ''' block start to the end of the list is deleted.
    ''' </summary>
    Public Sub DeleteLogicalBlock(ThisAction As clsAction)
        Try
            Dim I As Integer = ActionIndexForID(ThisAction._id)
            If I = -1 Then Exit Sub

            Dim CloseActionName As String = ""
            Dim CloseAction2Name As String = ""

            ' Class names are compared in lower case, so "IF" and "if" both open an If block. For
            ' a Case, either a following Case or an EndSelect can end the branch.
            Select Case ThisAction.ClassName.ToLower
                Case "selectcase" : CloseActionName = "endselect"
                Case "if" : CloseActionName = "endif"
                Case "foreach" : CloseActionName = "nextloop"
                Case "case" : CloseActionName = "case" : CloseAction2Name = "endselect"
                Case Else : Exit Sub
            End Select

            'blocks of the same kind nested inside are skipped (a Case block skips nested Select blocks)
            Dim OpenName As String = ThisAction.ClassName.ToLower
            Dim NestCloseName As String = CloseActionName
            ' A Case branch can contain a whole nested Select block. Switching the nesting names
            ' to selectcase/endselect means a Case or EndSelect inside that nested block is
            ' skipped instead of ending the branch early.
            If CloseAction2Name.Length > 0 Then OpenName = "selectcase" : NestCloseName = "endselect"
            Dim Depth As Integer

            'get all actions in if, case or loop block
            Dim C As Integer

            Dim TheseActions As New List(Of clsAction)
            For Each A In List
                ' C tracks the list position. Collection starts at the block's first step and
                ' stops at the first step after it, outside nested blocks, whose name matches a
                ' close name. That step is included, except for a Case block.
                If C >= I Then
                    Dim N As String = A.ClassName.ToLower
                    ' Example: If, Set, If, EndIf, EndIf, Set, deleting from the first If. The
                    ' first If is added because C = I. Set is added. The inner If raises Depth to
                    ' 1 and is added. Its EndIf lowers Depth to 0 and is added. The next EndIf
                    ' matches at depth 0 and is added before the loop exits, so the final Set
                    ' survives.
                    If C > I Then
                        If N = OpenName Then
                            Depth += 1
                        ElseIf Depth > 0 Then
                            If N = NestCloseName Then Depth -= 1
                        ElseIf (N = CloseActionName) Or (N = CloseAction2Name) Then
                            ' For a Case branch the closer is not collected. The next Case or the
                            ' EndSelect belongs to a sibling branch or to the enclosing Select, so
                            ' it has to stay.
                            If CloseAction2Name.Length = 0 Then TheseActions.Add(A)
                            Exit For
                        End If
                    End If
                    TheseActions.Add(A)
                End If
                C += 1
            Next

            'remove all
            For Each A In TheseActions
                ' Each Delete renumbers the list as it runs. Removal is by reference, so the
                ' shifting positions do not affect which objects are removed.
                Delete(A)
            Next

            'refresh
            RefreshLineNumbers()
        Catch ex As Exception
            SystemError("clsActions.DeleteLogicalBlock")
        End Try
    End Sub
    ''' <summary>
    ''' Stores a validity flag and message on the step and returns the same flag. Blank class names
    ''' and missing ActionObjects fail first. Block-ending and loop-control steps then fail when the
    ''' matching block level on the step is zero. Labels fail inside any block. Other classes pass.
    ''' </summary>
    Private Function IsValid(ThisAction As clsAction) As Boolean
        Try
            If ThisAction.ClassName.Length = 0 Then
                ThisAction.IsValid = False
                ThisAction.IsValidError = "Class name is blank"
                Return False
            End If

            If ThisAction.ActionObject Is Nothing Then
                ThisAction.IsValid = False
                ThisAction.IsValidError = "ActionObject Not set"
                Return False
            End If

            Dim Valid As Boolean = True
            Dim ValidError As String = ""

            ' The block levels are only read here; nothing in this class sets them, so the result
            ' is only as current as those values on the step.
            Select Case ThisAction.ClassName.ToLower
                Case "else", "endif"
                    If ThisAction.IFBlockLevel = 0 Then Valid = False : ValidError = "Not currently in an If block"
                Case "nextloop", "exitloop", "continueloop"
                    If ThisAction.LoopBlockLevel = 0 Then Valid = False : ValidError = "Not currently in a For Each block"
                Case "case", "endselect"
                    If ThisAction.SelectBlockLevel = 0 Then Valid = False : ValidError = "Not currently in a Select Case block"
                Case "label"
                    ' Any non-zero If level counts as inside an If, but the loop and select levels
                    ' reject a label only when they are positive.
                    If (ThisAction.IFBlockLevel <> 0) Or (ThisAction.LoopBlockLevel > 0) Or (ThisAction.SelectBlockLevel > 0) Then Valid = False : ValidError = "Labels cannot be placed inside If, Select or For Each blocks"
            End Select

            ThisAction.IsValid = Valid
            ThisAction.IsValidError = ValidError
            Return ThisAction.IsValid

        Catch ex As Exception
            ' On an exception the flag and message stored on the step are left as they were.
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Exchanges the positions of two steps. Example: with a, b, c, d, Swap(a, c) gives c, b, a, d.
    ''' Returns False and changes nothing when either id is missing or both ids name the same step.
    ''' </summary>
    Public Function Swap(Id As String, WithId As String) As Boolean
        Try
            Dim FromIndex As Integer = ActionIndexForID(Id)
            If FromIndex <> -1 Then
                Dim ToIndex As Integer = ActionIndexForID(WithId)
                If (ToIndex <> -1) And (ToIndex <> FromIndex) Then
                    Dim A As clsAction = List(ToIndex)
                    List(ToIndex) = List(FromIndex)
                    List(FromIndex) = A

                    ' Both steps moved, so both are revalidated before the single renumbering.
                    IsValid(List(ToIndex))
                    IsValid(List(FromIndex))

                    RefreshLineNumbers()
                    Return True
                End If
            End If

            Return False
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Moves a step so that it lands just before the target step, or to the end of the list when
    ''' ToId is empty. Returns False only when the step to move is not found.
    ''' </summary>
    Public Function MoveAction(Id As String, ToId As String) As Boolean
        Try
            Dim FromIndex As Integer = ActionIndexForID(Id)
            ' The object is fetched before removal, because after RemoveAt the id can no longer be
            ' used to reach it.
            Dim A As clsAction = Item(Id)
            If FromIndex <> -1 Then
                If Not String.IsNullOrEmpty(ToId) Then
                    Dim ToIndex As Integer = ActionIndexForID(ToId)
                    ' When the target id is missing or equals the moving step's own id, nothing is
                    ' moved, but the step is still revalidated and True is returned.
                    If (ToIndex <> -1) And (ToIndex <> FromIndex) And ToIndex < Count Then
                        List.RemoveAt(FromIndex)
                        ' Removal shifts every later step down by one, so the target index is
                        ' looked up again. Example: a, b, c, d moving a to c. c moves from index 2
                        ' to 1, a is inserted at 1, and the result is b, a, c, d.
                        ToIndex = ActionIndexForID(ToId)
                        List.Insert(ToIndex, A)
                    End If
                Else
                    List.RemoveAt(FromIndex)
                    List.Add(A)
                End If
                IsValid(A)

                RefreshLineNumbers()
                Return True
            End If

            Return False
        Catch ex As Exception
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Inserts directly after the step with AfterID, or appends when that id is missing. The return
    ''' value is the new step's validity, or True when validation is skipped.
    ''' </summary>
    Public Function InsertAfter(ThisAction As clsAction, AfterID As String, Optional DontCheckValid As Boolean = False) As Boolean
        Try
            Dim I As Integer = ActionIndexForID(AfterID)
            If I <> -1 Then
                List.Insert(I + 1, ThisAction)
            Else
                List.Add(ThisAction)
            End If

            ' DontCheckValid skips renumbering as well as validation. A caller inserting several
            ' steps this way must call RefreshLineNumbers afterwards, or Index and the caches go
            ' stale.
            If DontCheckValid = False Then
                RefreshLineNumbers()
                Return IsValid(ThisAction)
            Else
                Return True
            End If
        Catch ex As Exception
            SystemError("clsActions.InsertAfter")
            Return False
        End Try
    End Function
    Public Function InsertBefore(ThisAction As clsAction, BeforeID As String) As Boolean
        Try
            Dim I As Integer = ActionIndexForID(BeforeID)
            ' A missing id gives -1 and the first step gives 0, and both take the Else branch. An
            ' unknown BeforeID therefore puts the step at the top instead of at the end.
            If I > 0 Then
                List.Insert(I, ThisAction)
            Else
                List.Insert(0, ThisAction)
            End If

            RefreshLineNumbers()
            Return IsValid(ThisAction)
        Catch ex As Exception
            SystemError("clsActions.InsertBefore")
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Sets Index to each step's 0-based position: the first step gets 0, the third gets 2. A
    ''' Nothing entry is skipped but still counted, so the steps after it keep indexes that match
    ''' their real positions.
    ''' </summary>
    Public Sub RefreshLineNumbers()
        Try
            Dim Index As Integer
            Dim A As clsAction

            For Each A In List
                If A IsNot Nothing Then A.Index = Index
                Index += 1
            Next

            'reset the database update object
            DBUpdateTables = Nothing
            ' Every structural edit ends here. Clearing at this point means DatabaseUpdateAction
            ' and DatabasesToUpdate never return results computed from an older arrangement of
            ' steps.
            DBUpdateAction = Nothing
        Catch ex As Exception
            SystemError("clsActions.RefreshLineNumbers")
        End Try
    End Sub
    <Newtonsoft.Json.JsonIgnore>
    <LiteDB.BsonIgnore>
    Public ReadOnly Property Count() As Integer
        Get
            Return List.Count
        End Get
    End Property
    ''' <summary>
    ''' Returns each distinct called automation id, sorted. When no Call step has a usable settings
    ''' object the result is Nothing rather than an empty list, so callers must test for Nothing.
    ''' </summary>
    <Newtonsoft.Json.JsonIgnore>
    <LiteDB.BsonIgnore>
    Public ReadOnly Property CalledAutomationIds As List(Of String)
        Get
            Try
                Dim L As List(Of String) = Nothing
                For Each A In List
                    If A.ClassName = "Call" Then
                        ' A Call step whose object is not of the expected type is passed over
                        ' instead of failing the whole scan.
                        Dim AA As clsActionCallAutomation = TryCast(A.ActionObject, clsActionCallAutomation)
                        If AA IsNot Nothing Then
                            If L Is Nothing Then L = New List(Of String)
                            If Not L.Contains(AA.AutomationId) Then L.Add(AA.AutomationId)
                        End If
                    End If
                Next
                If L IsNot Nothing Then L.Sort()
                Return L

            Catch ex As Exception
                Return Nothing
            End Try
        End Get
    End Property
    ''' <summary>
    ''' Lists the distinct class names in first-seen order, without sorting. With SeparateSetTypes,
    ''' Set and ForEach entries carry a qualifier so that, for example, Set steps doing different
    ''' operations appear as separate entries.
    ''' </summary>
    <Newtonsoft.Json.JsonIgnore>
    <LiteDB.BsonIgnore>
    Public ReadOnly Property UsedClassNames(Optional SeparateSetTypes As Boolean = False) As List(Of String)
        Get
            Try
                Dim L As New List(Of String)
                Dim C As String = ""
                For Each A In List
                    Select Case A.ClassName
                        Case "Set"
                            C = A.ClassName
                            If SeparateSetTypes Then
                                Dim AA As clsActionSet = TryCast(A.ActionObject, clsActionSet)
                                If (AA IsNot Nothing) AndAlso (AA.Operation > 0) Then
                                    ' Only the text after the first colon of the operation
                                    ' description is used. For a description "Assign: Value" the
                                    ' entry becomes "Set (Value)". Without a colon, the whole
                                    ' description is used.
                                    Dim UIText As String = AA.OperationDesc(AA.Operation)
                                    Dim I As Integer = UIText.IndexOf(":")
                                    If I > 0 Then UIText = UIText.Substring(I + 1).Trim
                                    C &= $" ({UIText})"
                                End If
                            End If
                        Case "ForEach"
                            C = A.ClassName
                            If SeparateSetTypes Then
                                Dim AA As clsActionForEach = TryCast(A.ActionObject, clsActionForEach)
                                ' Object types that contain the enclosing start marker get no
                                ' qualifier, so those loops share the plain "ForEach" entry.
                                If (AA IsNot Nothing) AndAlso (AA.ObjectType.IndexOf(ReplaceEncloseStart) = -1) Then
                                    C &= $" ({AA.ObjectType})"
                                End If
                            End If
                        Case "Custom"
                            Dim AA As clsActionCustom = TryCast(A.ActionObject, clsActionCustom)
                            ' Custom steps are listed under their library class name, which lets
                            ' two different custom actions show up separately.
                            If AA IsNot Nothing Then C = AA.CustomClassName
                        Case Else
                            C = A.ClassName
                    End Select
                    ' Empty names are dropped. An exact-text check keeps each name only once.
                    If (C.Length > 0) AndAlso (Not L.Contains(C)) Then L.Add(C)
                Next
                Return L

            Catch ex As Exception
                Return Nothing
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Builds a throwaway settings object for each requested class name only to read its ClassName,
    ''' description and group. Nothing is added to the list. Names NewObject cannot resolve are
    ''' logged there and left out of the result.
    ''' </summary>
    Public ReadOnly Property AvailableActions(ClassNames As List(Of String)) As List(Of clsActionAvailable)
        Get
            Try
                Dim L As New List(Of clsActionAvailable)

                For Each S As String In ClassNames
                    If S.Length > 0 Then
                        ' NewObject takes the name ByRef and may rewrite the loop variable to
                        ' "Custom". The result is read from the created object, not from S.
                        Dim O = NewObject(S)
                        If O IsNot Nothing Then
                            Dim A As New clsActionAvailable
                            A.ClassName = O.ClassName
                            A.ClassDesc = O.ClassDesc
                            A.ClassGroup = O.ClassGroup
                            L.Add(A)
                        End If
                    End If
                Next

                Return L
            Catch ex As Exception
                SystemError("clsActions.AvailableActions")
                Return Nothing
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Creates, binds and inserts a new step in a single call, despite being a property. The name
    ''' goes through NewObject ByRef, so a custom library class is stored with ClassName "Custom".
    ''' Nothing is returned when the class cannot be resolved.
    ''' </summary>
    Public ReadOnly Property Create(ClassName As String, Optional AfterId As String = "") As clsAction
        Get
            Dim ActionObject = NewObject(ClassName)
            If ActionObject IsNot Nothing Then
                Dim A As New clsAction
                A.SetSolution(ThisSolution, ThisAutomation)
                A.ClassName = ClassName
                A.ActionObject = ActionObject

                If AfterId.Length = 0 Then
                    Return Add(A)
                Else
                    ' When InsertAfter judges the new step invalid, Nothing is returned, although
                    ' the step has already been placed in the list.
                    If InsertAfter(A, AfterId, False) Then
                        Return A
                    Else
                        Return Nothing
                    End If
                End If
            Else
                Return Nothing
            End If
        End Get
    End Property
    ''' <summary>
    ''' If Create returns Nothing, reading ActionObject throws, and the failure is only logged. No
    ''' step is added in that case.
    ''' </summary>
    Public Sub AddComment(CommentText As String, Optional AfterId As String = "")
        Try
            Dim A As clsAction = Create("Comment", AfterId)
            Dim AA As clsActionComment = TryCast(A.ActionObject, clsActionComment)
            AA.Comment = CommentText
        Catch ex As Exception
            SystemError("clsActions.AddComment")
        End Try
    End Sub
    Public Sub AddReturn(ReturnValue As String, Optional AfterId As String = "")
        Try
            ' A "Return" step is built by NewObject as the shared logical settings type, which is
            ' why the cast is to clsActionLogical.
            Dim A As clsAction = Create("Return", AfterId)
            Dim AA As clsActionLogical = TryCast(A.ActionObject, clsActionLogical)
            AA.ReturnValue = ReturnValue
        Catch ex As Exception
            SystemError("clsActions.AddReturn")
        End Try
    End Sub
    Public Sub AddBlankVariable(Name As String, Optional AfterId As String = "")
        Try
            ' A variable is a Set step. Only its name is filled in, and every other setting keeps
            ' the defaults of a fresh object.
            Dim A As clsAction = Create("Set", AfterId)
            Dim AA As clsActionSet = TryCast(A.ActionObject, clsActionSet)
            AA.Name = Name
        Catch ex As Exception
            SystemError("clsActions.AddBlankVariable")
        End Try
    End Sub

    ''' <summary>
    ''' Builds and binds a step the same way as Create but does not insert it. Index stays unset
    ''' until the caller adds the step and the list is renumbered.
    ''' </summary>
    Public ReadOnly Property GetNew(ClassName As String) As clsAction
        Get
            Dim ActionObject = NewObject(ClassName)
            If ActionObject IsNot Nothing Then
                Dim A As New clsAction
                A.SetSolution(ThisSolution, ThisAutomation)
                A.ClassName = ClassName
                A.ActionObject = ActionObject
                Return A
            Else
                Return Nothing
            End If
        End Get
    End Property

    ''' <summary>
    ''' Makes an independent copy by rebuilding the settings object from the source object's
    ''' ToString text. That text goes to PopulateObject, so it has to be JSON for the settings to
    ''' carry over.
    ''' </summary>
    Public ReadOnly Property GetCopy(ThisAction As clsAction) As clsAction
        Get
            Try
                Dim ActionObject = NewObject(ThisAction.ClassName, ThisAction.ActionObject.ToString())
                If ActionObject IsNot Nothing Then
                    Dim A As New clsAction
                    ' The copy's settings take the new wrapper's fresh id. Copied steps therefore
                    ' never share an id with their source, which matters for Item, Swap and the
                    ' label lookups.
                    ActionObject._id = A._id
                    A.SetSolution(ThisSolution, ThisAutomation)
                    A.ClassName = ThisAction.ClassName
                    A.CanSchedule = ThisAction.CanSchedule
                    ' The creator name is cleared, while Condition is copied through its own
                    ' GetCopy so later edits to the original condition do not reach the copy.
                    A.CreatedByUsername = ""
                    A.ActionObject = ActionObject
                    A.Condition = ThisAction.Condition.GetCopy
                    A.Enabled = ThisAction.Enabled
                    Return A
                Else
                    Return Nothing
                End If
            Catch ex As Exception
                SystemError("clsActions.GetCopy")
                Return Nothing
            End Try
        End Get
    End Property
    ''' <summary>
    ''' Replaces the whole list with copies of another automation's steps. Steps that cannot be
    ''' copied are skipped, and the final renumbering also clears the cached database-update data.
    ''' </summary>
    Public Sub Copy(FromAutomation As clsAutomation)
        Try
            List.Clear()
            For Each A As clsAction In FromAutomation.ActionList.List
                Dim AA As clsAction = GetCopy(A)
                If AA IsNot Nothing Then List.Add(AA)
            Next
            RefreshLineNumbers()
        Catch ex As Exception
            SystemError("clsActions.Copy")
        End Try
    End Sub
    ''' <summary>
    ''' Rebinds every step to the current solution and automation, then rebuilds each ActionObject
    ''' as the typed class for its ClassName from the object's own ToString text. Returns False on
    ''' the first exception, and the steps after that point are left as they were.
    ''' </summary>
    Public Function SetObjects() As Boolean
        Try
            Dim S As String

            Dim I As Integer
            For Each A In List
                A.SetSolution(ThisSolution, ThisAutomation)
                If A.ActionObject IsNot Nothing Then S = A.ActionObject.ToString Else S = ""
                ' ClassName is passed ByRef, so VB copies NewObject's rewrite back into the
                ' property, and steps from the custom library end up named "Custom". An unresolved
                ' name leaves ActionObject as Nothing.
                A.ActionObject = NewObject(A.ClassName, S)
                ' Index is set to the same 0-based position that RefreshLineNumbers would give.
                ' The database-update caches are not cleared here.
                A.Index = I
                I += 1
            Next
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Factory mapping a class name to a fresh settings object and optionally filling it from JSON.
    ''' ClassName is ByRef: a name found only in the solution's custom-action library is rewritten
    ''' to "Custom" so the caller stores the generic class name. Unknown names are logged and give
    ''' Nothing.
    ''' </summary>
    Public Function NewObject(ByRef ClassName As String, Optional Json As String = "") As Object
        Try
            'create a new action object
            Dim C As clsActionCustom = Nothing

            ' Matching uses lower case, so any casing of a known name resolves to the same type.
            Select Case ClassName.ToLower
                Case "aidatabaselookup" : NewObject = New clsActionAIDatabaseLookup
                Case "attachments" : NewObject = New clsActionAttachments
                Case "azureblob" : NewObject = New clsActionAzureBlob
                Case "azurecosmos" : NewObject = New clsActionAzureCosmos
                Case "azurefile" : NewObject = New clsActionAzureFile
                Case "azurefilelink" : NewObject = New clsActionAzureFileLink
                Case "azureform" : NewObject = New clsActionAzureForm
                Case "azuretable" : NewObject = New clsActionAzureTable
                Case "azurequeue" : NewObject = New clsActionAzureQueue
                Case "browsercaps" : NewObject = New clsActionBrowserCaps
                Case "builtinknowledgestore" : NewObject = New clsActionBuiltInKnowledgeStore
                Case "builtinstore" : NewObject = New clsActionBuiltInStore
                Case "builtinstorefiles" : NewObject = New clsActionBuiltInStoreFiles
                Case "builtinstorekeyvalue" : NewObject = New clsActionBuiltInStoreKeyValue
                Case "call" : NewObject = New clsActionCallAutomation
                Case "cloudstorage" : NewObject = New clsActionCloudStorage
                Case "comment" : NewObject = New clsActionComment
                Case "counter" : NewObject = New clsActionCounter
                Case "crmget" : NewObject = New clsActionCRMGet
                Case "crmupdate" : NewObject = New clsActionCRMUpdate
                Case "crmquery" : NewObject = New clsActionCRMQuery
                Case "csv" : NewObject = New clsActionCSV
                Case "csvread" : NewObject = New clsActionCSVRead
                Case "csvparse" : NewObject = New clsActionCSVParse
                Case "csvtohtml" : NewObject = New clsActionCSVToHtml
                Case "compression" : NewObject = New clsActionCompression
                Case "custom" : NewObject = New clsActionCustom
                Case "databasebackup" : NewObject = New clsActionDatabaseBackup
                Case "databaselookup" : NewObject = New clsActionDatabaseLookup
                Case "databaseupdate" : NewObject = New clsActionDatabaseUpdate
                Case "databaseupdatemulti" : NewObject = New clsActionDatabaseUpdateMulti
                Case "databasecommand" : NewObject = New clsActionDatabaseCommand
                Case "databasemongo" : NewObject = New clsActionDatabaseMongo
                Case "databaselookupmongo" : NewObject = New clsActionDatabaseLookupMongo
                Case "databaseopenreader" : NewObject = New clsActionDatabaseOpenReader
                Case "databaseupdatecustom" : NewObject = New clsActionDatabaseUpdateCustom
                Case "dateops" : NewObject = New clsActionDateOps
                Case "deletescheduled" : NewObject = New clsActionDeleteScheduled
                Case "dns" : NewObject = New clsActionDNS
                Case "documentcreate" : NewObject = New clsActionDocumentCreate
                Case "documentconvert" : NewObject = New clsActionDocumentConvert
                Case "documenttotext" : NewObject = New clsActionDocumentToText
                Case "documentocr" : NewObject = New clsActionDocumentOCR
                Case "encryption" : NewObject = New clsActionEncryption
                Case "excel" : NewObject = New clsActionExcel
                Case "excellookup" : NewObject = New clsActionExcelLookup
                Case "extractfield" : NewObject = New clsActionExtractField
                Case "extractaddress" : NewObject = New clsActionExtractAddress
                Case "extractsignature" : NewObject = New clsActionExtractSignature
                Case "fileops" : NewObject = New clsActionFileOps
                Case "foreach" : NewObject = New clsActionForEach
                Case "forward" : NewObject = New clsActionForward
                Case "ftp" : NewObject = New clsActionFTP
                Case "ftpdownload" : NewObject = New clsActionFTPDownload
                Case "fts" : NewObject = New clsActionFTS
                Case "geoip" : NewObject = New clsActionGeoIP
                Case "getcountry" : NewObject = New clsActionGetCountry
                Case "hash" : NewObject = New clsActionHash
                Case "htmlwrapper" : NewObject = New clsActionHTMLWrapper
                Case "httpdownload" : NewObject = New clsActionHTTPDownload
                Case "httpget" : NewObject = New clsActionHTTPGet
                Case "httppost" : NewObject = New clsActionHTTPPost
                Case "httpcheckssl" : NewObject = New clsActionHTTPCheckSSL
                Case "httpsoap" : NewObject = New clsActionHTTPSoap
                Case "icalendar" : NewObject = New clsActionICalendar
                Case "json" : NewObject = New clsActionJSON
                Case "jsonget" : NewObject = New clsActionJSONGet
                Case "jsontohtml" : NewObject = New clsActionJSONToHtml
                Case "jsonupdate" : NewObject = New clsActionJSONUpdate
                Case "logical", "if", "else", "endif", "end", "label", "goto", "nextloop", "continueloop", "exitloop", "return", "selectcase", "case", "endselect", "dropmessage"
                    'is a local action We can re-set this all in one go as the data is the same

                    Dim L As New clsActionLogical
                    ' All logical steps share one settings type, and only LogicalType tells them
                    ' apart. "logical" and "dropmessage" match none of these cases and keep the
                    ' type's default LogicalType.
                    Select Case ClassName.ToLower
                        Case "if" : L.LogicalType = clsActionLogical.LogicalTypeNo.IfBlock
                        Case "else" : L.LogicalType = clsActionLogical.LogicalTypeNo.ElseBlock
                        Case "endif" : L.LogicalType = clsActionLogical.LogicalTypeNo.EndIfBlock
                        Case "end" : L.LogicalType = clsActionLogical.LogicalTypeNo.EndProcessing
                        Case "label" : L.LogicalType = clsActionLogical.LogicalTypeNo.Label
                        Case "goto" : L.LogicalType = clsActionLogical.LogicalTypeNo.GotoLabel
                        Case "nextloop" : L.LogicalType = clsActionLogical.LogicalTypeNo.NextLoop
                        Case "exitloop" : L.LogicalType = clsActionLogical.LogicalTypeNo.ExitLoop
                        Case "continueloop" : L.LogicalType = clsActionLogical.LogicalTypeNo.ContinueLoop
                        Case "return" : L.LogicalType = clsActionLogical.LogicalTypeNo.ReturnValue
                        Case "selectcase" : L.LogicalType = clsActionLogical.LogicalTypeNo.SelectCaseBlock
                        Case "case" : L.LogicalType = clsActionLogical.LogicalTypeNo.CaseBlock
                        Case "endselect" : L.LogicalType = clsActionLogical.LogicalTypeNo.EndSelectBlock
                    End Select

                    NewObject = L

                Case "listoperation" : NewObject = New clsActionListOperation
                Case "loglevel" : NewObject = New clsActionLogLevel
                Case "math" : NewObject = New clsActionMath
                Case "message" : NewObject = New clsActionMessage
                Case "messagestorefolder" : NewObject = New clsActionMessageStoreFolder
                Case "messagestoreoperation" : NewObject = New clsActionMessageStoreOperation
                Case "oauth" : NewObject = New clsActionOAuth
                Case "office365appointment" : NewObject = New clsActionOffice365Appointment
                Case "office365contact" : NewObject = New clsActionOffice365Contact
                Case "office365note" : NewObject = New clsActionOffice365Note
                Case "office365movemessage" : NewObject = New clsActionOffice365MoveMessage
                Case "office365getpresence" : NewObject = New clsActionOffice365GetPresence
                Case "office365updatemessage" : NewObject = New clsActionOffice365UpdateMessage
                Case "onerror" : NewObject = New clsActionOnError
                Case "openai" : NewObject = New clsActionOpenAI
                Case "outlookmsg" : NewObject = New clsActionOutlookMsg
                Case "passcode" : NewObject = New clsActionPassCode
                Case "ping" : NewObject = New clsActionPing
                Case "pdfappend" : NewObject = New clsActionPDFAppend
                Case "pdfconvert" : NewObject = New clsActionPDFConvert
                Case "pdfsign" : NewObject = New clsActionPDFSign
                Case "phonenumber" : NewObject = New clsActionPhoneNumber
                Case "powershell" : NewObject = New clsActionPowerShell
                Case "presentationconvert" : NewObject = New clsActionPresentationConvert
                Case "print" : NewObject = New clsActionPrint
                Case "replace" : NewObject = New clsActionReplace
                Case "report" : NewObject = New clsActionReport
                Case "run" : NewObject = New clsActionRun
                Case "script" : NewObject = New clsActionScript
                Case "saveaspdf" : NewObject = New clsActionSaveAsPDF
                Case "sendteamsmessage" : NewObject = New clsActionSendTeamsMessage
                Case "sentimentclassify" : NewObject = New clsActionSentimentClassify
                Case "sentimentget" : NewObject = New clsActionSentimentGet
                Case "sentimentlearn" : NewObject = New clsActionSentimentLearn
                Case "service" : NewObject = New clsActionService
                Case "set" : NewObject = New clsActionSet
                Case "setflag" : NewObject = New clsActionSetFlag
                Case "sharepointgetitem" : NewObject = New clsActionSharePointGetItem
                Case "sharepointputitem" : NewObject = New clsActionSharePointPutItem
                Case "sharepointupload" : NewObject = New clsActionSharePointUpload
                Case "slack" : NewObject = New clsActionSlack
                Case "ssh" : NewObject = New clsActionSSH
                Case "spider" : NewObject = New clsActionSpider
                Case "spreadsheet" : NewObject = New clsActionSpreadsheet
                Case "stringops" : NewObject = New clsActionStringOps
                Case "textfile" : NewObject = New clsActionTextFile
                Case "texttospeech" : NewObject = New clsActionTextToSpeech
                Case "tokenize" : NewObject = New clsActionTokenize
                Case "translate" : NewObject = New clsActionTranslate
                Case "translatedetect" : NewObject = New clsActionTranslateDetect
                Case "translatespeak" : NewObject = New clsActionTranslateSpeak
                Case "twiliocall" : NewObject = New clsActionTwilioCall
                Case "twiliosms" : NewObject = New clsActionTwilioSMS
                Case "twiliowait" : NewObject = New clsActionTwilioWait
                Case "twitter" : NewObject = New clsActionTwitter
                Case "validation" : NewObject = New clsActionValidation
                Case "vectordb" : NewObject = New clsActionVectorDB
                Case "waitforwebhook" : NewObject = New clsActionWaitForWebhook
                Case "webformredirect" : NewObject = New clsActionWebFormRedirect
                Case "webchatbutton" : NewObject = New clsActionWebChatButton
                Case "wordmerge" : NewObject = New clsActionWordMerge
                Case "xerocontact" : NewObject = New clsActionXeroContact
                Case Else
                    ' Any other name is looked up in the solution's custom actions, so
                    ' ThisSolution must already be set. Without it the exception is caught below
                    ' and Nothing is returned.
                    C = ThisSolution.CustomActions.ItemForClassName(ClassName)
                    If C IsNot Nothing Then
                        NewObject = New clsActionCustom
                        ClassName = "Custom"
                    Else
                        SystemError("clsActions.NewObject", $"No Object For: {ClassName}")
                        NewObject = Nothing
                    End If
            End Select

            If NewObject IsNot Nothing Then
                ' Stored JSON is written onto the fresh object. Settings missing from the JSON
                ' keep their constructor defaults, and an empty string leaves the object as
                ' constructed.
                If Json.Length > 0 Then Newtonsoft.Json.JsonConvert.PopulateObject(Json, NewObject)
                If C IsNot Nothing Then
                    ' The library entry is applied after the JSON has been populated, so it works
                    ' on an object that already holds the stored values.
                    TryCast(NewObject, clsActionCustom).SetFromLibrary(C, False, False)
                    NewObject = TryCast(NewObject, clsActionCustom)
                End If
            End If

            Return NewObject
        Catch ex As Exception
            SystemError("clsActions.Create")
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Compares only the totals of "If" and "EndIf" steps, case-sensitively. Order is not checked:
    ''' an EndIf placed before its If still gives a total of zero and True.
    ''' </summary>
    Public Function IFBlocksClosed() As Boolean
        Try
            Dim B As Integer = 0
            For Each A In List
                Select Case A.ClassName
                    Case "If" : B += 1
                    Case "EndIf" : B -= 1
                End Select
            Next

            If B = 0 Then Return True Else Return False
        Catch ex As Exception
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Balances "ForEach" against "NextLoop" by count alone, the same way IFBlocksClosed balances
    ''' If blocks, so the order of the steps is not checked.
    ''' </summary>
    Public Function LoopBlocksClosed() As Boolean
        Try
            Dim B As Integer = 0
            For Each A In List
                Select Case A.ClassName
                    Case "ForEach" : B += 1
                    Case "NextLoop" : B -= 1
                End Select
            Next

            If B = 0 Then Return True Else Return False
        Catch ex As Exception
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Returns an empty string when the loops pass, or else the message for the first problem
    ''' found. A data-reader-row loop must name an open data reader. Steps that wait, validate or
    ''' place calls cannot appear inside such a loop. An exception also yields an empty string.
    ''' </summary>
    Public Function ForEachLoopsValid() As String
        Try
            Dim InsideDataReaderRowNext As Boolean
            For Each A In List
                Select Case A.ClassName
                    Case "ForEach"
                        'make sure Data Reader name is correct
                        Dim AA As clsActionForEach = TryCast(A.ActionObject, clsActionForEach)
                        If AA.ObjectType = "Data Reader Row In" Then
                            InsideDataReaderRowNext = True
                            Dim DataReaderFound As Boolean = False
                            ' Reader names are compared trimmed and case-insensitively against
                            ' every DatabaseOpenReader step in the list, wherever that step sits,
                            ' not only the steps before the loop.
                            For Each DR As String In OpenDataReaderNames
                                If AA.DataIn.ToLower.Trim = DR.ToLower.Trim Then
                                    DataReaderFound = True
                                    Exit For
                                End If
                            Next
                            If Not DataReaderFound Then Return $"For Each {AA.ObjectType} has no data reader name {AA.DataIn}."
                        End If
                    ' Any NextLoop clears the flag, including one that closes an ordinary loop
                    ' nested inside the reader loop. Steps after it are then no longer checked.
                    Case "NextLoop" : InsideDataReaderRowNext = False
                    Case Else
                        If InsideDataReaderRowNext Then
                            Select Case A.ClassName
                                Case "WaitForWebhook", "Validation", "TwilioWait", "TwilioCall"
                                    Return $"{A.ClassDescription} actions cannot be inside a For..Each Data Reader Row block."
                                Case "TwilioSMS"
                                    Dim AA As clsActionTwilioSMS = TryCast(A.ActionObject, clsActionTwilioSMS)
                                    ' An SMS step is rejected only when it assigns its delivery
                                    ' status to a variable, because that requires waiting for the
                                    ' status.
                                    If AA.AssignStatusTo.Length > 0 Then Return $"{A.ClassDescription} actions cannot be inside a For..Each Data Reader Row block when waiting for SMS status."
                            End Select
                        End If
                End Select
            Next

            Return ""
        Catch ex As Exception
            Return ""
        End Try
    End Function

    Public Function MissingVariablesMessage() As String
        Try
            Dim L As List(Of clsKeyValuePair) = MissingVariables
            If L.Count > 0 Then
                Dim S As New Text.StringBuilder
                Dim M As clsKeyValuePair

                S.AppendLine("Warning:")
                For Each M In L
                    S.AppendLine($"{M.Value} is used on line {M.Name} but the variable has not been created.")
                Next

                Return S.ToString
            Else
                Return ""
            End If
        Catch ex As Exception
            Return ""
        End Try
    End Function
    ''' <summary>
    ''' Balances "SelectCase" against "EndSelect" by count alone, case-sensitively, in the same way
    ''' as the If and loop checks.
    ''' </summary>
    Public Function SelectBlocksClosed() As Boolean
        Try
            Dim B As Integer = 0
            For Each A In List
                Select Case A.ClassName
                    Case "SelectCase" : B += 1
                    Case "EndSelect" : B -= 1
                End Select
            Next

            If B = 0 Then Return True Else Return False
        Catch ex As Exception
            Return False
        End Try
    End Function
    ''' <summary>
    ''' For each If step, checks from the step after it that the block has at most one Else at its
    ''' own level. The first failing block stops the scan with False.
    ''' </summary>
    Public Function IFElseBlocksClosed() As Boolean
        Try
            Dim OK As Boolean = True

            For I As Integer = 0 To List.Count - 1
                If List(I).ClassName = "If" Then
                    OK = IfElseClosed(I + 1)
                    If OK = False Then Return False
                End If
            Next
            Return OK
        Catch ex As Exception
            Return False
        End Try
    End Function
    ''' <summary>
    ''' The level is taken from the step just after the If, and only steps at that level count.
    ''' Nested blocks at other levels cannot add Else steps or end the count early. Example: If,
    ''' Set, Else, Set, Else, EndIf at one level gives two Else steps and False.
    ''' </summary>
    Private Function IfElseClosed(N As Integer) As Boolean
        Try
            Dim OpenElse As Integer = 0
            Dim OldLevel As Integer = List(N).IFBlockLevel

            For I As Integer = N To List.Count - 1
                If List(I).IFBlockLevel = OldLevel Then
                    If List(I).ClassName = "Else" Then OpenElse += 1
                    If List(I).ClassName = "EndIf" Then Exit For
                End If
            Next

            Return OpenElse <= 1
        Catch ex As Exception
            ' This also covers an If that is the last step, where List(N) is out of range. The
            ' exception makes that case count as closed.
            Return True
        End Try
    End Function

    ''' <summary>
    ''' Finds the first Label step whose name matches, ignoring case. Only the argument is trimmed,
    ''' so a stored name with surrounding spaces does not match.
    ''' </summary>
    Public Function GotoLabelAction(LabelName As String) As clsAction
        Try
            LabelName = LabelName.Trim.ToLower
            For Each A In List
                If A.ClassName = "Label" Then
                    Dim Log As clsActionLogical = TryCast(A.ActionObject, clsActionLogical)
                    If Log.LabelName.ToLower = LabelName Then Return A
                End If
            Next

            Return Nothing
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Resolves a goto target to a 1-based line number. "#start" gives 1 and "#end" gives Count.
    ''' Otherwise it returns the LineNumber of the first matching label, passing over a label whose
    ''' settings _id equals Settings._id. If no label matches, the current line is returned, so the
    ''' goto stays where it is.
    ''' </summary>
    Public Function GotoLabelLineNumber(Settings As clsActionLogical, CurrentActionLineNumber As Integer) As Integer
        Try
            Dim ActionLineNumber As Integer

            'special labels '#start'or '#end'
            If Settings.LabelName.ToLower = "#start" Then Return 1
            If Settings.LabelName.ToLower = "#end" Then Return Count

            'find a specific label
            For Each A In List
                If A.ClassName = "Label" Then
                    Dim N As clsActionLogical = TryCast(A.ActionObject, clsActionLogical)

                    If N._id <> Settings._id Then
                        If N.LabelName.ToLower = Settings.LabelName.ToLower Then
                            Return A.LineNumber
                        End If
                    End If
                End If
            Next

            If ActionLineNumber > 0 Then
                Return ActionLineNumber
            Else
                Return CurrentActionLineNumber
            End If

        Catch ex As Exception
            SystemError("GotoLabel")
            Return CurrentActionLineNumber
        End Try
    End Function

    ''' <summary>
    ''' Linear search by exact _id that returns the first match. DedupIds is what keeps that match
    ''' unambiguous.
    ''' </summary>
    Default Public ReadOnly Property Item(Id As String) As clsAction
        Get
            Try
                For Each A In List
                    If A._id = Id Then Return A
                Next
                Return Nothing
            Catch ex As Exception
                SystemError("clsActons.ActionFromID")
                Return Nothing
            End Try
        End Get
    End Property
    ''' <summary>
    ''' Returns the 0-based list position, or -1 when the id is missing. For the third step it
    ''' returns 2, while ActionLineNumberFromID returns 3.
    ''' </summary>
    Public ReadOnly Property ActionIndexForID(ID As String) As Integer
        Get
            Try
                Dim I As Integer

                For Each A In List
                    If A._id = ID Then Return I
                    I += 1
                Next

                'no match
                Return -1
            Catch ex As Exception
                SystemError("clsActons.ActionIndexForID")
                Return -1
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Returns the 1-based line for the id, or 0 when no step has it.
    ''' </summary>
    Public ReadOnly Property ActionLineNumberFromID(ID As String) As Integer
        Get
            Try
                Dim I As Integer

                For Each A In List
                    I += 1
                    If A._id = ID Then Return I
                Next

                'no match
                Return 0
            Catch ex As Exception
                SystemError("clsActons.ActionLineNumberFromID")
                Return 0
            End Try
        End Get
    End Property


    Public ReadOnly Property ActionForLineNumber(LineNumber As Integer) As clsAction
        Get
            Try
                If (LineNumber > 0) And (LineNumber <= List.Count) Then
                    Return List.ElementAt(LineNumber - 1)
                Else
                    Return Nothing
                End If
            Catch ex As Exception
                SystemError("clsActons.ActionForLineNumber")
                Return Nothing
            End Try
        End Get
    End Property
    ''' <summary>
    ''' Returns the settings of the first ExtractField step whose name matches after trimming and
    ''' lower-casing both sides, or Nothing when none match.
    ''' </summary>
    Public ReadOnly Property ExtractFieldForName(FieldName As String) As clsActionExtractField
        Get
            Try
                FieldName = FieldName.ToLower.Trim

                For Each A In List
                    If A.ClassName = "ExtractField" Then
                        Dim E As clsActionExtractField = TryCast(A.ActionObject, clsActionExtractField)
                        If E IsNot Nothing Then
                            If E.Name.Trim.ToLower = FieldName Then Return E
                        End If
                    End If
                Next

                Return Nothing
            Catch ex As Exception
                SystemError("clsActions.ExtractFieldForName")
                Return Nothing
            End Try
        End Get
    End Property

    ''' <summary>
    ''' True when any ListOperation step has this name, compared trimmed and without regard to case.
    ''' </summary>
    Public ReadOnly Property HasListName(ListName As String) As Boolean
        Get
            Try
                ListName = ListName.ToLower.Trim

                For Each A As clsAction In List
                    If A.ClassName = "ListOperation" Then
                        Dim E As clsActionListOperation = TryCast(A.ActionObject, clsActionListOperation)
                        If E IsNot Nothing Then
                            If E.Name.Trim.ToLower = ListName Then Return True
                        End If
                    End If
                Next

                Return False

            Catch ex As Exception
                SystemError("clsActions.HasListName")
                Return False
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Walks backwards from the end and returns the nearest ExtractField that comes before the step
    ''' with this id. Example: EF1, Set, EF2, X, EF3 with X's id returns EF2. If the id is missing,
    ''' or no field precedes it, the result is Nothing.
    ''' </summary>
    Public ReadOnly Property ExtractFieldBeforeId(Id As String) As clsActionExtractField
        Get
            Try
                Dim OK As Boolean = False
                For I As Integer = List.Count - 1 To 0 Step -1
                    Dim A As clsAction = List(I)
                    If A._id = Id Then
                        OK = True
                    ElseIf OK AndAlso A.ClassName = "ExtractField" Then
                        Dim E As clsActionExtractField = TryCast(A.ActionObject, clsActionExtractField)
                        If E IsNot Nothing Then Return E
                    End If
                Next

                Return Nothing
            Catch ex As Exception
                SystemError("clsActions.ExtractFieldBeforeId")
                Return Nothing
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Works on the automation's step list rather than on List. The getter returns the first
    ''' non-empty helper message among extract fields reading from ForExtractFrom; an empty source
    ''' matches every field. Carriage returns are removed on the way out.
    ''' </summary>
    Public Property HelperMessage(Optional ForExtractFrom As String = "") As String
        Get
            Try
                ForExtractFrom = ForExtractFrom.ToLower
                Dim FoundFields As New List(Of clsActionExtractField)
                For Each A As clsAction In ThisAutomation.ActionList.List
                    If A.ClassName = "ExtractField" Then
                        Dim Field As clsActionExtractField = TryCast(A.ActionObject, clsActionExtractField)
                        If Field.ExtractFrom.ToLower = ForExtractFrom.ToLower Or ForExtractFrom.Length = 0 Then
                            If Not String.IsNullOrEmpty(Field.HelperMessage) Then
                                Return Field.HelperMessage.RemoveCR
                            End If
                        End If
                    End If
                Next
                Return ""
            Catch ex As Exception
                Return ""
            End Try
        End Get
        Set(value As String)
            ' The setter has no Try block, so a missing automation or a step with the wrong
            ' settings type raises an exception to the caller.
            ForExtractFrom = ForExtractFrom.ToLower
            Dim FoundFields As New List(Of clsActionExtractField)
            Dim A As clsAction
            Dim Field As clsActionExtractField
            Dim FirstSet As Boolean
            For Each A In ThisAutomation.ActionList.List
                If A.ClassName = "ExtractField" Then
                    Field = TryCast(A.ActionObject, clsActionExtractField)
                    If Field.ExtractFrom.ToLower = ForExtractFrom Or ForExtractFrom.Length = 0 Then
                        ' Only the first matching field keeps the message and every later match is
                        ' cleared. Exactly one field then carries it, which is the one the getter
                        ' finds.
                        If Not FirstSet Then
                            Field.HelperMessage = value.RemoveCR()
                            FirstSet = True
                        Else
                            Field.HelperMessage = ""
                        End If
                    End If
                End If
            Next
        End Set
    End Property

    ''' <summary>
    ''' Returns only enabled ExtractField steps, taken from the automation's step list.
    ''' DatabasesToUpdate relies on this, so disabled fields never take part in a database update.
    ''' </summary>
    <Newtonsoft.Json.JsonIgnore>
    <LiteDB.BsonIgnore>
    Public ReadOnly Property ExtractFields() As List(Of clsActionExtractField)
        'get all extracted fields in automation (only from enabled fields)
        Get
            Try
                Dim L As New List(Of clsActionExtractField)
                If ThisAutomation.ActionList IsNot Nothing Then
                    For Each A As clsAction In ThisAutomation.ActionList.List
                        If A.ClassName = "ExtractField" And A.Enabled Then
                            Dim Field As clsActionExtractField = TryCast(A.ActionObject, clsActionExtractField)
                            L.Add(Field)
                        End If
                    Next
                End If

                Return L
            Catch ex As Exception
                Return Nothing
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Counts positions among ExtractField steps only, not among all steps. Example: Set, EF "a",
    ''' Comment, EF "b" gives 1 for "b". A missing name gives -1.
    ''' </summary>
    Public ReadOnly Property ExtractFieldIndex(FieldName As String) As Integer
        Get
            Try
                Dim I As Integer
                FieldName = FieldName.ToLower.Trim

                For Each A In List
                    If A.ClassName = "ExtractField" Then
                        Dim E As clsActionExtractField = TryCast(A.ActionObject, clsActionExtractField)
                        If E IsNot Nothing Then
                            If E.Name.Trim.ToLower = FieldName Then Return I
                        End If
                        I += 1
                    End If
                Next

                Return -1
            Catch ex As Exception
                SystemError("clsActions.ExtractFieldIndex")
                Return Nothing
            End Try
        End Get
    End Property
    ''' <summary>
    ''' Returns the first Set step with this name, trimmed and compared without case. Later Set
    ''' steps with the same name are not considered.
    ''' </summary>
    Public ReadOnly Property VariableForName(VariableName As String) As clsActionSet
        Get
            Try
                VariableName = VariableName.ToLower.Trim

                For Each A In List
                    If A.ClassName = "Set" Then
                        Dim V As clsActionSet = TryCast(A.ActionObject, clsActionSet)
                        If V IsNot Nothing Then
                            If V.Name.Trim.ToLower = VariableName Then Return V
                        End If
                    End If
                Next

                Return Nothing
            Catch ex As Exception
                SystemError("clsActions.VariableForName")
                Return Nothing
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Collects trimmed, non-empty extract field names, optionally wrapped in the enclosing
    ''' markers. Duplicates are removed by exact text and the list is sorted.
    ''' </summary>
    Public ReadOnly Property ExtractedFieldNamesList(Optional AddEnclosings As Boolean = False) As List(Of String)
        Get
            Try
                Dim A As clsAction
                Dim L As New List(Of String)
                Dim S As String

                For Each A In List
                    Select Case A.ClassName
                        Case "ExtractField"
                            S = TryCast(A.ActionObject, clsActionExtractField).Name.Trim
                            If S.Length > 0 Then
                                If AddEnclosings Then S = ReplaceEncloseStart & S & ReplaceEncloseEnd
                                If Not L.Contains(S) Then L.Add(S)
                            End If

                    End Select
                Next

                L.Sort()
                Return L
            Catch ex As Exception
                SystemError("clsActions.ExtractedFieldNamesList")
                Return New List(Of String)
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Works like ExtractedFieldNamesList, but for the names of ListOperation steps.
    ''' </summary>
    Public ReadOnly Property ListNamesList(Optional AddEnclosings As Boolean = False) As List(Of String)
        Get
            Try
                Dim A As clsAction
                Dim L As New List(Of String)
                Dim S As String

                For Each A In List
                    Select Case A.ClassName
                        Case "ListOperation"
                            S = TryCast(A.ActionObject, clsActionListOperation).Name.Trim
                            If S.Length > 0 Then
                                If AddEnclosings Then S = ReplaceEncloseStart & S & ReplaceEncloseEnd
                                If Not L.Contains(S) Then L.Add(S)
                            End If

                    End Select
                Next

                L.Sort()
                Return L
            Catch ex As Exception
                SystemError("clsActions.ListNamesList")
                Return New List(Of String)
            End Try
        End Get
    End Property

    ''' <summary>
    ''' True when any extract field reads from the message-body token, compared without case,
    ''' whether or not that step is enabled.
    ''' </summary>
    <Newtonsoft.Json.JsonIgnore>
    <LiteDB.BsonIgnore>
    Public ReadOnly Property ExtractedFieldsUsed() As Boolean
        Get
            Try
                For Each A As clsAction In List
                    Select Case A.ClassName
                        Case "ExtractField"
                            Dim E As clsActionExtractField = TryCast(A.ActionObject, clsActionExtractField)
                            If E.ExtractFrom.ToLower = "%msg_body%" Then Return True
                    End Select
                Next
                Return False
            Catch ex As Exception
                Return False
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Returns the settings of the first Set step for each name, with names compared exactly and
    ''' untrimmed. When the list has no Set steps the result is Nothing rather than an empty list.
    ''' </summary>
    <Newtonsoft.Json.JsonIgnore>
    <LiteDB.BsonIgnore>
    Public ReadOnly Property VariablesList() As List(Of clsActionSet)
        Get
            Try
                Dim A As clsAction
                Dim L As List(Of clsActionSet) = Nothing
                Dim Names As List(Of String) = Nothing
                Dim V As clsActionSet

                For Each A In List
                    Select Case A.ClassName
                        Case "Set"
                            If L Is Nothing Then
                                L = New List(Of clsActionSet)
                                Names = New List(Of String)
                            End If
                            V = TryCast(A.ActionObject, clsActionSet)
                            If Not Names.Contains(V.Name) Then
                                L.Add(V)
                                Names.Add(V.Name)
                            End If
                    End Select
                Next

                Return L
            Catch ex As Exception
                SystemError("clsActions.VariablesList")
                Return Nothing
            End Try
        End Get
    End Property
    ''' <summary>
    ''' Collects Set names, optionally with extract field names and the solution's global names. The
    ''' combined list is sorted at the end.
    ''' </summary>
    Public ReadOnly Property VariableNamesList(Optional AddEnclosings As Boolean = False, Optional IncludeExtractedFields As Boolean = False, Optional OnlyGlobals As Boolean = False, Optional IncludeGlobals As Boolean = False) As List(Of String)
        Get
            Try
                Dim A As clsAction
                Dim L As New List(Of String)
                Dim S As String
                Dim V As clsActionSet

                For Each A In List
                    Select Case A.ClassName
                        Case "Set"
                            V = TryCast(A.ActionObject, clsActionSet)
                            S = V.Name.Trim
                            ' With OnlyGlobals, only Set steps marked global are listed. Extract
                            ' field names still follow IncludeExtractedFields alone.
                            If (S.Length > 0) AndAlso ((Not OnlyGlobals) Or (V.IsGlobal)) Then
                                If AddEnclosings Then S = $"{ReplaceEncloseStart}{S}{ReplaceEncloseEnd}"
                                If Not L.Contains(S) Then L.Add(S)
                            End If

                        Case "ExtractField"
                            If IncludeExtractedFields Then
                                S = TryCast(A.ActionObject, clsActionExtractField).Name.Trim
                                If S.Length > 0 Then
                                    If AddEnclosings Then S = $"{ReplaceEncloseStart}{S}{ReplaceEncloseEnd}"
                                    If Not L.Contains(S) Then L.Add(S)
                                End If
                            End If

                    End Select
                Next

                If IncludeGlobals Then
                    ' Global names come back already wrapped or plain, according to AddEnclosings,
                    ' and duplicates of action names are skipped.
                    For Each S In ThisSolution.GlobalVariableNamesList(AddEnclosings)
                        If Not L.Contains(S) Then L.Add(S)
                    Next
                End If

                L.Sort()
                Return L
            Catch ex As Exception
                SystemError("clsActions.VariableNamesList")
                Return New List(Of String)
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Scans each enabled step's condition and settings text for enclosed tokens that match no
    ''' known name. Each one is returned as a pair of its 1-based line and the token. Some settings
    ''' are blanked before the scan, so tokens inside them are never reported.
    ''' </summary>
    <Newtonsoft.Json.JsonIgnore>
    <LiteDB.BsonIgnore>
    Public ReadOnly Property MissingVariables() As List(Of clsKeyValuePair)
        'get all variable names that are used but might not possibly be created
        Get
            Try
                ' Asks for enclosed names, including built-ins, globals, constants and secrets,
                ' and only from enabled steps. Disabling the Set step that creates a variable
                ' therefore makes its later uses show up as missing.
                Dim VariableNamesList As List(Of String) = VariableNamesListAll(Nothing, True, True, True, False)

                'add reserved fields
                VariableNamesList.Add("%func%")
                VariableNamesList.Add("%ExtractedValue%")
                VariableNamesList.Add("%filename%")

                Dim A As clsAction
                Dim L As New List(Of clsKeyValuePair)
                Dim Line As Integer
                Dim VariableChars As System.Text.RegularExpressions.Regex
                ' Tokens are letters, digits, hyphens and underscores between the enclosing
                ' markers. The markers go into the pattern as they are, so any regex-special
                ' characters in them keep that meaning.
                VariableChars = New System.Text.RegularExpressions.Regex($"{ReplaceEncloseStart}[a-zA-Z0-9\-_]+{ReplaceEncloseEnd}")
                Dim Matches As System.Text.RegularExpressions.MatchCollection
                Dim Match As System.Text.RegularExpressions.Match
                Dim S As String = ""

                For Each A In List
                    'add line numbers
                    Line += 1

                    'get JSON string for condition and action
                    If A.Enabled Then
                        Select Case A.ClassName
                            ' Comment and Custom steps are never scanned, so tokens inside them
                            ' are never reported.
                            Case "Comment", "Custom"
                                S = ""
                            Case "ExtractField"
                                Try
                                    Dim EF As clsActionExtractField = Newtonsoft.Json.JsonConvert.DeserializeObject(Of clsActionExtractField)(A.ActionObject.ToString)
                                    ' The stored JSON is deserialized into a separate object, so
                                    ' blanking a field here leaves the real step untouched.
                                    EF.HelperMessage = ""
                                    S = A.Condition.Json & EF.ToString
                                Catch
                                    S = ""
                                End Try
                            Case "HTTPGet"
                                Try
                                    Dim EF As clsActionHTTPGet = Newtonsoft.Json.JsonConvert.DeserializeObject(Of clsActionHTTPGet)(A.ActionObject.ToString)
                                    EF.URL = ""
                                    S = A.Condition.Json & EF.ToString
                                Catch
                                    S = ""
                                End Try
                            Case "HTTPPost"
                                Try
                                    Dim E As clsActionHTTPPost = Newtonsoft.Json.JsonConvert.DeserializeObject(Of clsActionHTTPPost)(A.ActionObject.ToString)

                                    ' Which body fields are blanked depends on PostType: type 0
                                    ' clears the JSON and custom data, types 1, 2, 4 and 6 clear
                                    ' the form variables and custom data, and type 3 clears only
                                    ' the JSON. The URL is cleared for every type.
                                    Select Case E.PostType
                                        Case 0 'SOAP
                                            E.JSONData = ""
                                            E.CustomData = ""
                                        Case 1, 2, 4, 6 'form vars
                                            E.FormVariables = ""
                                            E.CustomData = ""
                                        Case 3 'json
                                            E.JSONData = ""
                                    End Select
                                    E.Url = ""
                                    S = A.Condition.Json & E.ToString
                                Catch
                                    S = ""
                                End Try
                            Case "DatabaseLookup"
                                Try
                                    Dim EF As clsActionDatabaseLookup = Newtonsoft.Json.JsonConvert.DeserializeObject(Of clsActionDatabaseLookup)(A.ActionObject.ToString)
                                    ' SQL that contains " like " is dropped from the scan
                                    ' altogether, so tokens in that statement are never reported.
                                    If EF.SQLSelectStatement.ContainsCaseInsensitive(" like ") Then
                                        'this may contain private data
                                        EF.SQLSelectStatement = ""
                                    End If
                                    S = A.Condition.Json & EF.ToString
                                Catch
                                    S = ""
                                End Try
                            Case "DatabaseCommand"
                                Try
                                    Dim EF As clsActionDatabaseCommand = Newtonsoft.Json.JsonConvert.DeserializeObject(Of clsActionDatabaseCommand)(A.ActionObject.ToString)
                                    If EF.SQL.ContainsCaseInsensitive(" like ") Then
                                        'this may contain private data
                                        EF.SQL = ""
                                    End If
                                    S = A.Condition.Json & EF.ToString
                                Catch
                                    S = ""
                                End Try
                            Case "DatabaseUpdateCustom"
                                Try
                                    Dim EF As clsActionDatabaseUpdateCustom = Newtonsoft.Json.JsonConvert.DeserializeObject(Of clsActionDatabaseUpdateCustom)(A.ActionObject.ToString)
                                    If EF.SQLSelect.ContainsCaseInsensitive(" like ") Then
                                        'this may contain private data
                                        EF.SQLSelect = ""
                                    End If
                                    S = A.Condition.Json & EF.ToString
                                Catch
                                    S = ""
                                End Try

                            Case Else
                                S = A.Condition.Json & A.ActionObject.ToString
                        End Select
                    Else
                        'set to empty as we are ignoring it
                        S = ""
                    End If

                    'get all variable names from json 
                    If S.Length > 0 Then
                        Matches = VariableChars.Matches(S)

                        If Matches IsNot Nothing Then
                            For Each Match In Matches
                                ' Three filters apply in turn: the fixed set of encoded tokens,
                                ' the known names compared without case, and tokens beginning
                                ' "%Settings-".
                                If Not IsBase64EncodedChar(Match.Value) Then
                                    If Not VariableNamesList.Contains(Match.Value, StringComparer.OrdinalIgnoreCase) Then
                                        If Not Match.Value.StartsWith("%Settings-") Then 'ignore dynamically extracted credentials
                                            ' Every occurrence is added, so a token used twice on
                                            ' one line, or on several lines, produces several
                                            ' entries.
                                            L.Add(New clsKeyValuePair(Line.ToString, Match.Value))
                                        End If
                                    End If
                                End If
                            Next
                        End If
                    End If
                Next

                Return L

            Catch ex As Exception
                Return New List(Of clsKeyValuePair)
            End Try

        End Get
    End Property

    ''' <summary>
    ''' Checks the matched token, ignoring case, against a fixed list of three-character percent
    ''' tokens. These can appear in stored text without being variable names, and MissingVariables
    ''' passes over them.
    ''' </summary>
    Private Function IsBase64EncodedChar(M As String) As Boolean
        Select Case M.ToLower
            Case "%2b%", "%2f%", "%3d%", "%20%", "%26%", "%40%", "%28%", "%29%", "%24%", "%2c%", "%3a%", "%3b%", "%3f%", "%22%", "%3c%", "%3e%", "%23%", "%7b%", "%7d%", "%7c%", "%5c%", "%5e%"
                Return True
            Case Else
                Return False
        End Select
    End Function

    ''' <summary>
    ''' Checks the solution's global names plainly, trimmed and compared without case.
    ''' </summary>
    Public ReadOnly Property HasGlobalVariableName(Name As String) As Boolean
        Get
            Try
                Name = Name.Trim.ToLower
                Dim NamesList As List(Of String) = ThisSolution.GlobalVariableNamesList(False)

                If NamesList IsNot Nothing Then
                    For Each V As String In NamesList
                        If V.Trim.ToLower = Name Then Return True
                    Next
                End If

                Return False
            Catch ex As Exception
                Return False
            End Try
        End Get
    End Property
    ''' <summary>
    ''' Builds the full set of names a step can refer to: action-created names first, sorted, then
    ''' globals, then, when IncludeBuiltInFields is set, solution constants, local constants, secret
    ''' names, built-in fields and fixed replacements. Everything after the sort is appended in
    ''' source order.
    ''' </summary>
    Public ReadOnly Property VariableNamesListAll(Globals As clsThinkAutomationLocalSettings, Optional IncludeBuiltInFields As Boolean = True, Optional AddEnclosings As Boolean = False, Optional ForMissingVarsCheck As Boolean = False, Optional IncludeLists As Boolean = False) As List(Of String)
        Get
            Try
                Dim A As clsAction
                Dim L As New List(Of String)
                Dim S As String

                'var should be enabled ForMissingVarsCheck is True

                For Each A In List
                    Select Case A.ClassName
                        Case "Set"
                            With TryCast(A.ActionObject, clsActionSet)
                                S = .Name.Trim
                                ' For normal use, global Set variables are left out here because
                                ' they come in with the solution globals below. For the
                                ' missing-variable check, every Set name counts, but only from
                                ' enabled steps.
                                If ((Not CBool(.IsGlobal)) Or (ForMissingVarsCheck)) AndAlso ((Not ForMissingVarsCheck) Or (A.Enabled)) AndAlso (S.Length > 0) Then
                                    If AddEnclosings Then S = ReplaceEncloseStart & S & ReplaceEncloseEnd
                                    If Not L.Contains(S) Then L.Add(S)
                                End If
                            End With
                        Case "ExtractField"
                            With TryCast(A.ActionObject, clsActionExtractField)
                                S = .Name.Trim
                                If (S.Length > 0) AndAlso ((Not ForMissingVarsCheck) Or (A.Enabled)) Then
                                    If AddEnclosings Then S = ReplaceEncloseStart & S & ReplaceEncloseEnd
                                    If Not L.Contains(S) Then L.Add(S)
                                End If
                            End With
                        Case "ListOperation"
                            If ForMissingVarsCheck Or (IncludeLists) Then
                                With TryCast(A.ActionObject, clsActionListOperation)
                                    S = .Name.Trim
                                    If (S.Length > 0) AndAlso ((Not ForMissingVarsCheck) Or (A.Enabled)) Then
                                        If AddEnclosings Then S = ReplaceEncloseStart & S & ReplaceEncloseEnd
                                        If Not L.Contains(S) Then L.Add(S)
                                    End If
                                End With
                            End If
                    End Select
                Next

                ' Only the action-created names are sorted. Names added after this point keep the
                ' order of their sources, so callers should not assume the whole list is sorted.
                L.Sort()

                'add global names
                For Each S In ThisSolution.GlobalVariableNamesList(AddEnclosings)
                    If Not L.Contains(S) Then L.Add(S)
                Next

                If IncludeBuiltInFields Then
                    'add built in variables and constants and credentials
                    For Each O In ThisSolution.Constants.Items
                        S = O.Value.Name.Trim
                        If AddEnclosings Then S = $"{ReplaceEncloseStart}{S}{ReplaceEncloseEnd}"
                        If Not L.Contains(S) Then L.Add(S)
                    Next
                    For Each O In LocalSettings.Settings.Constants.Items
                        S = O.Value.Name.Trim
                        If AddEnclosings Then S = $"{ReplaceEncloseStart}{S}{ReplaceEncloseEnd}"
                        If Not L.Contains(S) Then L.Add(S)
                    Next
                    ' Secret names are included only when local settings hold a secrets store, and
                    ' NamesList applies the enclosing itself.
                    If LocalSettings.Settings.Secrets IsNot Nothing Then
                        For Each S In LocalSettings.Settings.Secrets.NamesList(AddEnclosings)
                            If Not L.Contains(S) Then L.Add(S)
                        Next
                    End If
                    For Each S In BuiltInFields
                        If AddEnclosings Then S = $"{ReplaceEncloseStart}{S}{ReplaceEncloseEnd}"
                        If Not L.Contains(S) Then L.Add(S)
                    Next
                    For Each S In FixedFieldReplacements
                        If AddEnclosings Then S = $"{ReplaceEncloseStart}{S}{ReplaceEncloseEnd}"
                        If Not L.Contains(S) Then L.Add(S)
                    Next
                End If

                Return L
            Catch ex As Exception
                SystemError("clsActons.VariableNamesListAll")
                Return Nothing
            End Try
        End Get
    End Property
    ''' <summary>
    ''' Lists built-in fields, then fixed replacements, then, optionally, the solution's constants,
    ''' without sorting. Unlike VariableNamesListAll it adds no action names, globals or secrets.
    ''' </summary>
    Public ReadOnly Property VariableNamesBuiltInOnly(Globals As clsThinkAutomationLocalSettings, Optional AddEnclosings As Boolean = False, Optional IncludeConstants As Boolean = True) As List(Of String)
        'get all built in and constant names
        Get
            Try
                Dim L As New List(Of String)
                Dim S As String

                'add built in variables and constants and credentials
                For Each S In BuiltInFields
                    If AddEnclosings Then S = $"{ReplaceEncloseStart}{S}{ReplaceEncloseEnd}"
                    If Not L.Contains(S) Then L.Add(S)
                Next

                For Each S In FixedFieldReplacements
                    If AddEnclosings Then S = $"{ReplaceEncloseStart}{S}{ReplaceEncloseEnd}"
                    If Not L.Contains(S) Then L.Add(S)
                Next

                If IncludeConstants Then
                    For Each O In ThisSolution.Constants.Items
                        S = O.Value.Name.Trim
                        If AddEnclosings Then S = $"{ReplaceEncloseStart}{S}{ReplaceEncloseEnd}"
                        If Not L.Contains(S) Then L.Add(S)
                    Next
                End If

                Return L
            Catch ex As Exception
                SystemError("clsActons.VariableNamesBuiltInOnly")
                Return Nothing
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Returns the first enabled step whose class is "databaseupdate", compared without case, and
    ''' caches it in DBUpdateAction.
    ''' </summary>
    <Newtonsoft.Json.JsonIgnore>
    <LiteDB.BsonIgnore>
    Public ReadOnly Property DatabaseUpdateAction() As clsAction
        'find the databseupdate action in the actions (only one allowed)
        Get
            Try
                ' Only a found step is cached. When none exists the field stays Nothing and each
                ' read scans the list again. A cached step stays cached even if it is disabled
                ' later, until an edit clears the field.
                If DBUpdateAction Is Nothing Then
                    'find the action
                    For Each A In List
                        If (A.ClassName.ToLower = "databaseupdate") And (A.Enabled) Then
                            DBUpdateAction = A
                            Exit For
                        End If
                    Next
                End If

                Return DBUpdateAction
            Catch ex As Exception
                Return Nothing
            End Try
        End Get
    End Property

    <Newtonsoft.Json.JsonIgnore>
    <LiteDB.BsonIgnore>
    Public ReadOnly Property DatabaseUpdateEnabled() As Boolean
        'is data update enabled in the actions?
        Get
            If DatabaseUpdateAction Is Nothing Then Return True Else Return False
        End Get
    End Property


    ''' <summary>
    ''' Groups the enabled extract fields by their target table, for the first enabled
    ''' database-update step. The result is built once and reused until an edit clears it or Refresh
    ''' is True. When there is no update step, the result is Nothing.
    ''' </summary>
    Public ReadOnly Property DatabasesToUpdate(Optional Refresh As Boolean = False) As clsActionsSQLUpdateTables
        'Get a list of tables that are to be updated, extract data for each table, the fields that need updating and the table link parameters
        Get
            Try
                'get the update object
                If Refresh Then DBUpdateTables = Nothing
                If (DBUpdateTables Is Nothing) AndAlso (DatabaseUpdateAction IsNot Nothing) Then
                    'create the object
                    Dim UpdateSettings As clsActionDatabaseUpdate = TryCast(DatabaseUpdateAction.ActionObject, clsActionDatabaseUpdate)
                    If UpdateSettings IsNot Nothing Then
                        ' The grouping object is created with the database type from the update
                        ' step's connection.
                        DBUpdateTables = New clsActionsSQLUpdateTables(UpdateSettings.Connection.DBType)

                        'get all extract fields to the update object
                        For Each A In ExtractFields
                            ' Fields with an empty InsertInto are left out. Each other field is
                            ' added to the Fields of the entry the grouping object returns for its
                            ' table name.
                            If A.InsertInto.Length > 0 Then DBUpdateTables(A.InsertInto).Fields.Add(A)
                        Next
                    End If

                End If

                Return DBUpdateTables
            Catch ex As Exception
                SystemError("clsActions.DatabasesToUpdate")
                Return Nothing
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Collects the distinct non-empty names of the DatabaseOpenReader steps, in list order.
    ''' Duplicates are removed by exact, case-sensitive text.
    ''' </summary>
    <Newtonsoft.Json.JsonIgnore>
    <LiteDB.BsonIgnore>
    Public ReadOnly Property OpenDataReaderNames As List(Of String)
        Get
            Try
                Dim L As New List(Of String)

                For Each A In List
                    If A.ClassName = "DatabaseOpenReader" Then
                        Dim DR As clsActionDatabaseOpenReader = TryCast(A.ActionObject, clsActionDatabaseOpenReader)
                        If DR.Name.Length > 0 Then
                            If Not L.Contains(DR.Name) Then L.Add(DR.Name)
                        End If
                    End If
                Next

                Return L
            Catch ex As Exception
                SystemError("clsActions.OpenDataReaderNames")
                Return New List(Of String)
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Returns the account name of the first step, in list order, among the five account-bearing
    ''' storage step types that has one set. Returns an empty string when no such step has an
    ''' account name or when the scan fails.
    ''' </summary>
    <Newtonsoft.Json.JsonIgnore>
    <LiteDB.BsonIgnore>
    Public ReadOnly Property ExistingAzureAccountName() As String
        Get
            Try
                For Each A In List
                    Select Case A.ClassName
                        Case "AzureTable"
                            With TryCast(A.ActionObject, clsActionAzureTable)
                                If .Account.Length > 0 Then Return .Account
                            End With
                        Case "AzureQueue"
                            With TryCast(A.ActionObject, clsActionAzureQueue)
                                If .Account.Length > 0 Then Return .Account
                            End With
                        Case "AzureBlob"
                            With TryCast(A.ActionObject, clsActionAzureBlob)
                                If .Account.Length > 0 Then Return .Account
                            End With
                        Case "AzureFile"
                            With TryCast(A.ActionObject, clsActionAzureFile)
                                If .Account.Length > 0 Then Return .Account
                            End With
                        Case "AzureFileLink"
                            With TryCast(A.ActionObject, clsActionAzureFileLink)
                                If .Account.Length > 0 Then Return .Account
                            End With
                    End Select
                Next

                Return ""
            Catch ex As Exception
                Return ""
            End Try
        End Get
    End Property
    ''' <summary>
    ''' Returns the access key of the first step, in list order, among the same five storage step
    ''' types that has one set. It may come from a different step than ExistingAzureAccountName
    ''' returns.
    ''' </summary>
    <Newtonsoft.Json.JsonIgnore>
    <LiteDB.BsonIgnore>
    Public ReadOnly Property ExistingAzureAccessKey() As String
        Get
            Try
                For Each A In List
                    Select Case A.ClassName
                        Case "AzureTable"
                            With TryCast(A.ActionObject, clsActionAzureTable)
                                If .AccessKey.Length > 0 Then Return .AccessKey
                            End With
                        Case "AzureQueue"
                            With TryCast(A.ActionObject, clsActionAzureQueue)
                                If .AccessKey.Length > 0 Then Return .AccessKey
                            End With
                        Case "AzureBlob"
                            With TryCast(A.ActionObject, clsActionAzureBlob)
                                If .AccessKey.Length > 0 Then Return .AccessKey
                            End With
                        Case "AzureFile"
                            With TryCast(A.ActionObject, clsActionAzureFile)
                                If .AccessKey.Length > 0 Then Return .AccessKey
                            End With
                        Case "AzureFileLink"
                            With TryCast(A.ActionObject, clsActionAzureFileLink)
                                If .AccessKey.Length > 0 Then Return .AccessKey
                            End With
                    End Select
                Next

                Return ""
            Catch ex As Exception
                Return ""
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Returns the provider id of the first AI step that has AddContext turned off and a provider
    ''' set. Steps with AddContext turned on are passed over, and an empty string means no step
    ''' qualifies.
    ''' </summary>
    <Newtonsoft.Json.JsonIgnore>
    <LiteDB.BsonIgnore>
    Public ReadOnly Property AIProviderAI() As String
        'get the AI provider if openAI is being used
        Get
            Try
                For Each A In List
                    If A.ClassName = "OpenAI" Then
                        Dim AA As clsActionOpenAI = TryCast(A.ActionObject, clsActionOpenAI)
                        If (AA.AddContext = False) AndAlso (Not String.IsNullOrEmpty(AA.ProviderId)) Then
                            Return AA.ProviderId
                        End If
                    End If
                Next

                Return ""
            Catch ex As Exception
                Return ""
            End Try
        End Get
    End Property


    ''' <summary>
    ''' True when any Custom step's library id equals LibraryId. The comparison is exact and
    ''' case-sensitive.
    ''' </summary>
    Public ReadOnly Property UsesCustomActionLibraryId(LibraryId As String) As Boolean
        Get
            Try
                For Each A In List
                    If A.ClassName = "Custom" Then
                        Dim CA As clsActionCustom = TryCast(A.ActionObject, clsActionCustom)
                        If CA IsNot Nothing AndAlso CA.LibraryId = LibraryId Then Return True
                    End If
                Next

                Return False
            Catch ex As Exception
                Return False
            End Try
        End Get
    End Property
    ''' <summary>
    ''' For every Custom step from this library, clears the stored compiled script and resets the
    ''' compile-failed flag. Steps from other libraries are left untouched.
    ''' </summary>
    Public Sub CustomActionUpdated(LibraryId As String)
        Try
            For Each A In List
                If A.ClassName = "Custom" Then
                    Dim CA As clsActionCustom = TryCast(A.ActionObject, clsActionCustom)
                    If CA IsNot Nothing AndAlso CA.LibraryId = LibraryId Then
                        CA.CompiledScript = Nothing
                        CA.CompileFailed = False
                    End If
                End If
            Next
        Catch ex As Exception
            SystemError("clsActions.CustomActionUpdated")
        End Try
    End Sub

    ''' <summary>
    ''' False as soon as any Custom or Call step is found, and also when the scan fails, so an error
    ''' blocks sharing.
    ''' </summary>
    <Newtonsoft.Json.JsonIgnore>
    <LiteDB.BsonIgnore>
    Public ReadOnly Property CanShareInLibrary() As Boolean
        Get
            Try
                'can't share if there are any custom actions (or call)
                For Each A In List
                    If (A.ClassName = "Custom") Or (A.ClassName = "Call") Then Return False
                Next

                Return True
            Catch ex As Exception
                Return False
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Renders the steps as XAML markup: a StackPanel holding one Border per step, with each step's
    ''' description placed inside its Border.
    ''' </summary>
    <Newtonsoft.Json.JsonIgnore>
    <LiteDB.BsonIgnore>
    Public ReadOnly Property Xaml As String
        Get
            Try
                Dim S As New System.Text.StringBuilder
                Dim Indentation As Integer
                S.AppendLine("<StackPanel xmlns=""http://schemas.microsoft.com/winfx/2006/xaml/presentation"">")

                For Each A As clsAction In List
                    ' Each indentation level adds 10 units of left padding. A step at level 2 gets
                    ' a Padding of 20,0,0,0.
                    Indentation = A.IndentationLevel * 10
                    S.AppendLine($"<Border Padding=""{Indentation},0,0,0"">")
                    ' The description is inserted without escaping, so the markup is only well
                    ' formed when each description is valid XAML content.
                    S.AppendLine(A.ActionDescription)
                    S.AppendLine("</Border>")
                Next

                S.AppendLine("</StackPanel>")
                Return S.ToString

            Catch
                Return ""
            End Try
        End Get
    End Property
End Class
