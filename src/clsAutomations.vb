' Keeps two thread-safe keyed collections for a solution, one of automations and one of message
' sources, plus a plain record of a solution's ids. Each collection stores its items in a
' ConcurrentDictionary keyed by the item's _id. Call SetSolution before CreateDefault so that new
' automations are bound to the solution. Add, Remove and lookups do not throw: they return Nothing
' or False, and Add, Remove and ClearStats also report exceptions through SystemError. The
' computed views are marked JsonIgnore and BsonIgnore so that Newtonsoft.Json and LiteDB skip them
' when serializing.
Imports Newtonsoft.Json
Imports LiteDB


Public Class clsAutomations
    ''' <summary>
    ''' Keyed by each automation's _id, so Add rejects a duplicate id instead of overwriting the
    ''' existing entry.
    ''' </summary>
    Public Property Items As System.Collections.Concurrent.ConcurrentDictionary(Of String, clsAutomation)
    Public Property SolutionId As String = ""

    ''' <summary>
    ''' Stays Nothing until SetSolution is called, and SetSolution reads _id from its argument, so
    ''' passing Nothing to it throws.
    ''' </summary>
    Private ThisSolution As clsSolution

    Public Sub New()
        Items = New System.Collections.Concurrent.ConcurrentDictionary(Of String, clsAutomation)
    End Sub


    Public Sub SetSolution(ForOrg As clsSolution)
        ThisSolution = ForOrg
        ' Copies the id into the serializable SolutionId property.
        SolutionId = ThisSolution._id

    End Sub

    <Newtonsoft.Json.JsonIgnore>
    <LiteDB.BsonIgnore>
    Public ReadOnly Property CreateDefault As clsAutomation
        Get
            Dim NewProcess As New clsAutomation
            ' Depends on SetSolution having been called first, otherwise the new automation is
            ' bound to Nothing.
            NewProcess.SetSolution(ThisSolution)

            Dim NewAction As New clsAction
            NewAction.ClassName = "Comment"

            ' Returns whatever Add returns, so an _id that is already present yields Nothing
            ' rather than the new automation.
            Return Add(NewProcess)
        End Get
    End Property

    <Newtonsoft.Json.JsonIgnore>
    <LiteDB.BsonIgnore>
    Public ReadOnly Property SortedList As List(Of clsAutomation)
        Get
            Try
                Dim Ordered As New List(Of String)
                If Items.Count > 0 Then
                    Dim ThisItem As clsAutomation
                    For Each MyKey As KeyValuePair(Of String, clsAutomation) In Items
                        ' Builds "Name<TAB>_id" keys so that sorting orders items by name, and by
                        ' id where names are equal; for example "Alpha\tb2" sorts before
                        ' "Beta\ta1".
                        Ordered.Add(MyKey.Value.Name & vbTab & MyKey.Value._id)
                    Next

                    ' Uses the default culture-aware string comparison, not ordinal order.
                    Ordered.Sort()

                    Dim ReturnList As New List(Of clsAutomation)
                    Dim KeyLoc As Integer
                    Dim Key As String

                    For Each OKey As String In Ordered
                        ' IndexOf finds the first tab, so a name that contains a tab gives a wrong
                        ' key, the lookup returns Nothing and that item is left out of the list.
                        KeyLoc = OKey.IndexOf(vbTab)
                        Key = OKey.Substring(KeyLoc + 1)
                        ' An item removed by another thread since the snapshot was taken also
                        ' comes back as Nothing and is skipped.
                        ThisItem = Me(Key)
                        If ThisItem IsNot Nothing Then ReturnList.Add(ThisItem)
                    Next

                    Return ReturnList
                Else
                    Return New List(Of clsAutomation)
                End If
            Catch
                ' Any failure produces an empty list rather than an exception.
                Return New List(Of clsAutomation)
            End Try

        End Get
    End Property

    Public Function Add(Automation As clsAutomation) As clsAutomation
        Try
            ' TryAdd is atomic, so if two threads add the same _id at once only one entry is
            ' stored and the other caller gets Nothing.
            If Items.TryAdd(Automation._id, Automation) Then
                Return Automation

            Else
                Return Nothing
            End If
        Catch ex As Exception
            SystemError("clsAutomations.Add", "")
            Return Nothing
        End Try

    End Function

    <Newtonsoft.Json.JsonIgnore>
    <LiteDB.BsonIgnore>
    Public ReadOnly Property Count As Integer
        Get
            Return Items.Count
        End Get
    End Property

    Public Function Remove(id As String) As Boolean
        Try
            Dim ThisValue As clsAutomation = Nothing
            ' The removed item is discarded; the result only tells whether the id was present.
            If Items.TryRemove(id, ThisValue) Then
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            SystemError("clsAutomations.Remove", "")
            Return False
        End Try
    End Function

    Public Sub Clear()
        Items.Clear()
    End Sub

    Public Sub ClearStats()
        Try
            ' Enumerating a ConcurrentDictionary does not throw when it is modified concurrently,
            ' so items added during the loop may or may not have their stats cleared.
            For Each AKey As KeyValuePair(Of String, clsAutomation) In Items
                AKey.Value.ProcessInfo.Clear()
            Next

        Catch ex As Exception
            SystemError("clsAutomations.ClearStats", "")
        End Try
    End Sub

    <Newtonsoft.Json.JsonIgnore>
    <LiteDB.BsonIgnore>
    Default Public ReadOnly Property Item(id As String) As clsAutomation
        Get
            'Returns nothing if the object is not found
            Try
                Dim ThisValue As clsAutomation = Nothing
                ' A Nothing id makes TryGetValue throw, and the Catch turns that into Nothing.
                If Items.TryGetValue(id, ThisValue) Then
                    Return ThisValue
                Else
                    Return Nothing
                End If
            Catch
                Return Nothing
            End Try

        End Get
    End Property

    <Newtonsoft.Json.JsonIgnore>
    <LiteDB.BsonIgnore>
    Public ReadOnly Property First As clsAutomation
        Get
            Try
                If Items.Count > 0 Then
                    ' Dictionary enumeration order is not defined, so this returns an arbitrary
                    ' item, unlike clsMessageSources.First, which orders by _id.
                    Return Items.FirstOrDefault.Value
                Else
                    Return Nothing
                End If
            Catch ex As Exception
                Return Nothing
            End Try
        End Get
    End Property

    Public Overrides Function ToString() As String
        Return JsonConvert.SerializeObject(Me, TGlobals.JsonSettings)
    End Function

End Class

Public Class clsMessageSources
    Public Property Items As System.Collections.Concurrent.ConcurrentDictionary(Of String, clsMessageSource)
    Public Property SolutionId As String = ""

    Private ThisSolution As clsSolution


    Public Sub New()
        Items = New System.Collections.Concurrent.ConcurrentDictionary(Of String, clsMessageSource)
    End Sub

    Public Sub SetSolution(ForOrg As clsSolution)
        ThisSolution = ForOrg
        SolutionId = ThisSolution._id
    End Sub

    Public Function Add(ThisItem As clsMessageSource) As clsMessageSource
        Try
            ' Fails for an _id that is already present, which leaves the existing source in place.
            If Items.TryAdd(ThisItem._id, ThisItem) Then
                Return ThisItem
            Else
                'Most likely the Id is incorrect
                Return Nothing
            End If
        Catch ex As Exception
            SystemError("clsMessageSources.Add", "")
            Return Nothing
        End Try
    End Function

    <Newtonsoft.Json.JsonIgnore>
    <LiteDB.BsonIgnore>
    Public ReadOnly Property Count As Integer
        Get
            Return Items.Count
        End Get
    End Property

    <Newtonsoft.Json.JsonIgnore>
    <LiteDB.BsonIgnore>
    Public ReadOnly Property CountActive(Optional NotId As String = "") As Integer
        Get
            'Thread Safe

            Try
                Dim ReturnValue As Integer

                For Each MyKey As KeyValuePair(Of String, clsMessageSource) In Items

                    ' An empty NotId counts every active source; otherwise the source with that id
                    ' is excluded, so with three active sources where one has _id "abc", NotId
                    ' "abc" returns 2.
                    If String.IsNullOrEmpty(NotId) Or Not MyKey.Value._id = NotId Then
                        If MyKey.Value.IsActive Then ReturnValue += 1
                    End If
                Next

                Return ReturnValue
            Catch ex As Exception
                ' On failure this falls back to the total count, which includes inactive sources.
                Return Items.Count
            End Try

        End Get
    End Property

    Public Function Remove(id As String) As Boolean
        'Thread Safe

        Try
            Dim ThisValue As clsMessageSource = Nothing
            If Items.TryRemove(id, ThisValue) Then
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            SystemError("clsMessageSources.Remove", "")
            Return False
        End Try
    End Function

    Public Sub Clear()
        'Thread Safe
        Items.Clear()
    End Sub

    Public Sub ClearStats()
        Try
            For Each AKey As KeyValuePair(Of String, clsMessageSource) In Items
                AKey.Value.ProcessInfo.Clear()
            Next

        Catch ex As Exception
            SystemError("clsMessageSources.ClearStats", "")
        End Try
    End Sub

    <Newtonsoft.Json.JsonIgnore>
    <LiteDB.BsonIgnore>
    Public ReadOnly Property First As clsMessageSource
        'Returns nothing if the object is not found
        Get
            Try
                If Items.Count > 0 Then
                    ' Ordering by _id makes the result deterministic; with ids "b" and "a", "a" is
                    ' returned, but every call sorts all entries.
                    Return Items.OrderBy(Function(x) x.Value._id).First.Value
                Else
                    Return Nothing
                End If
            Catch
                Return Nothing
            End Try

        End Get
    End Property

    ''' <summary>
    ''' Not declared Default, so callers must write .Item(id) instead of indexing the collection
    ''' directly.
    ''' </summary>
    Public ReadOnly Property Item(Id As String) As clsMessageSource
        'Returns nothing if the object is not found
        Get
            Try
                Dim ReturnValue As clsMessageSource = Nothing
                If Items.TryGetValue(Id, ReturnValue) Then
                    Return ReturnValue
                Else
                    Return Nothing
                End If
            Catch
                Return Nothing
            End Try
        End Get
    End Property

    Public Overrides Function ToString() As String
        Return JsonConvert.SerializeObject(Me, TGlobals.JsonSettings)
    End Function

End Class

''' <summary>
''' Pairs a solution's id and name with the ids of its message sources and automations; both lists
''' start empty rather than Nothing.
''' </summary>
Public Class clsSolutionIds

    Public SolutionId As String
    Public SolutionName As String
    Public MessageSourceIds As List(Of String) = New List(Of String)
    Public AutomationIds As List(Of String) = New List(Of String)

End Class
