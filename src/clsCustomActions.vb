' Keeps a thread-safe set of custom actions keyed by each action's _id, with lookups by id or by
' class name and derived views for groups and sorted display. Add and Remove use the dictionary's
' Try methods, so a duplicate id is refused rather than overwritten and a missing id is reported
' rather than thrown. Every derived property is excluded from LiteDB and Json, so only Items is
' persisted.
Imports System.Collections.Concurrent
Imports LiteDB
Imports Newtonsoft.Json

Public Class clsCustomActions
    ''' <summary>
    ''' ConcurrentDictionary lets callers add, remove and enumerate from several threads without
    ''' extra locking.
    ''' </summary>
    Public Property Items as New ConcurrentDictionary(Of String, clsActionCustom)

    Public Function Add(Action As clsActionCustom) As clsActionCustom
        Try
            ' TryAdd returns False when the id is already present, so the existing entry is kept
            ' and the caller gets Nothing.
            If Items.TryAdd(Action._id, Action) Then
                Return Action
            Else
                Return Nothing
            End If
        Catch ex As Exception
            ' Errors go to the global handler, and the caller sees Nothing just as for a
            ' duplicate.
            TGlobals.SystemError("clsCustomActions.Add", "")
            Return Nothing
        End Try
    End Function

    <BsonIgnore>
    <JsonIgnore>
    Public ReadOnly Property Count As Integer
        Get
            Return Items.Count
        End Get
    End Property

    Public Function Remove(id As String) As Boolean
        Try
            Dim _Action As clsActionCustom = Nothing
            ' The removed value is discarded; only whether the id was present matters.
            If Items.TryRemove(id, _Action) Then
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            TGlobals.SystemError("clsCustomActions.Remove", "")
            Return False
        End Try
    End Function

    Public Sub Clear()
        Items.Clear()
    End Sub

    <BsonIgnore>
    <JsonIgnore>
    Default Public ReadOnly Property Item(id As String) As clsActionCustom
        Get
            Try
                Dim _Action As clsActionCustom = Nothing
                ' A missing id yields Nothing instead of a KeyNotFoundException.
                If Items.TryGetValue(id, _Action) Then
                    Return _Action
                Else
                    Return Nothing
                End If
            Catch ex As Exception
                Return Nothing
            End Try
        End Get
    End Property
    <BsonIgnore>
    <JsonIgnore>
    Public ReadOnly Property ItemForClassName(ClassName As String) As clsActionCustom
        Get
            Try
                For Each KVP As KeyValuePair(Of String, clsActionCustom) In Items
                    ' Matching ignores case and surrounding spaces, so "MyAction " matches
                    ' "myaction". The first match in dictionary enumeration order wins, and that
                    ' order is not insertion order. A Nothing class name on either side throws
                    ' inside the loop and is caught, giving Nothing.
                    If KVP.Value.CustomClassName.ToLower.Trim = ClassName.ToLower.Trim Then
                        Return KVP.Value
                    End If
                Next
                Return Nothing
            Catch ex As Exception
                Return Nothing
            End Try
        End Get
    End Property
    <BsonIgnore>
    <JsonIgnore>
    Public ReadOnly Property IsCustomAction(ClassName As String) As Boolean
        Get
            Try
                For Each KVP As KeyValuePair(Of String, clsActionCustom) In Items
                    ' Same matching rule as ItemForClassName, but only reports whether any match
                    ' exists.
                    If KVP.Value.CustomClassName.ToLower.Trim = ClassName.ToLower.Trim Then
                        Return True
                    End If
                Next
                Return False
            Catch ex As Exception
                Return False
            End Try
        End Get
    End Property

    <BsonIgnore>
    <JsonIgnore>
    Public ReadOnly Property First As clsActionCustom
        Get
            Try
                If Items.Count > 0 Then
                    ' Dictionary enumeration order is not insertion order, so this is an arbitrary
                    ' entry, not the oldest.
                    Return Items.FirstOrDefault.Value
                Else
                    Return Nothing
                End If
            Catch ex As Exception
                Return Nothing
            End Try
        End Get
    End Property

    <BsonIgnore>
    <JsonIgnore>
    Public Readonly Property GroupsList As List(Of String)
        Get
            Dim _Return As New List(Of String)
            For Each KVP As KeyValuePair(Of String, clsActionCustom) In Items
                ' Contains compares case-sensitively, so "Mail" and "mail" become two groups;
                ' groups keep first-seen order.
                If Not _Return.Contains(KVP.Value.ClassGroup) Then
                    _Return.Add(KVP.Value.ClassGroup)
                End If
            Next
            Return _Return
        End Get
    End Property

    <BsonIgnore>
    <JsonIgnore>
    Public Readonly Property SortedList As List(Of clsActionCustom)
        Get
            Try
                Dim _List As List(Of clsActionCustom) = Items.Values.ToList
                ' Sorts a copy, leaving Items untouched; it uses clsActionCustom's own comparison,
                ' and if that comparison is missing, the Sort exception is caught and Nothing is
                ' returned.
                _List.Sort()
                Return _List
            Catch ex As Exception
                Return Nothing
            End Try
        End Get
    End Property

    Public Overrides Function ToString() As String
        Return Newtonsoft.Json.JsonConvert.SerializeObject(Me, TGlobals.JsonSettings)
    End Function
End Class
