' Holds per-day statistics for queued messages and the result of validating one queued message.
' clsQueuedMessagesStatsMeta groups a list of stats under a new unique key and the UTC date it was
' created, and finds entries by automation or message source id. clsQueuedMessageValidated is
' first filled from a validation request by SetVariablesFromRequest, which copies ids, for-each
' loop state and variables. SetSurveyFields then merges another result's variables into it by
' normalized name, and ToString turns the object into compact JSON.
Imports Newtonsoft.Json
Imports LiteDB
Imports ThinkAutomationCoreClasses
Public Class clsQueuedMessagesStatsMeta
    Public Property _id As String
    Public Property Dated As Date
    Public Property Stats As List(Of clsQueuedMessagesStats)
    Public Sub New()
        _id = UniqueKey()
        ' Only the date part of the UTC time is kept, so at UTC+2 a record made at 01:00 local
        ' time carries the previous day's date.
        Dated = Now().ToUniversalTime.Date
    End Sub
    ''' <summary>
    ''' Default indexer, so callers can write meta(id). It returns the first entry whose
    ''' AutomationId matches exactly and case-sensitively, or Nothing when Stats is Nothing, nothing
    ''' matches or an error occurs.
    ''' </summary>
    <JsonIgnore>
    <BsonIgnore>
    Default ReadOnly Property StatsForAutomationId(Id As String) As clsQueuedMessagesStats
        Get
            Try
                If Stats IsNot Nothing Then
                    For Each sStat In Stats
                        If sStat.AutomationId = Id Then Return sStat
                    Next
                End If
                Return Nothing
            Catch
                Return Nothing
            End Try
        End Get
    End Property
    ''' <summary>
    ''' Same linear search as the indexer, keyed on MessageSourceId instead.
    ''' </summary>
    <JsonIgnore>
    ReadOnly Property StatsForMessageSourceId(Id As String) As clsQueuedMessagesStats
        Get
            Try
                If Stats IsNot Nothing Then
                    For Each sStat In Stats
                        If sStat.MessageSourceId = Id Then Return sStat
                    Next
                End If
                Return Nothing
            Catch
                Return Nothing
            End Try
        End Get
    End Property

End Class

Public Class clsQueuedMessageValidated
    Public Property MessageStoreId As String
    Public Property AutomationId As String
    Public Property ActionId As String

    Public Property Result As Boolean
    Public Property Expired As Boolean
    Public Property Variables As List(Of clsKeyValuePair)
    Public Property ForEachList As List(Of clsMessageForEachHolder)
    ''' <summary>
    ''' An incoming variable overwrites the value of an existing variable with the same normalized
    ''' name and is otherwise appended. A Nothing or empty source list leaves this object unchanged.
    ''' </summary>
    Public Sub SetSurveyFields(ThisResult As clsQueuedMessageValidated)
        Try
            If ThisResult.Variables IsNot Nothing AndAlso ThisResult.Variables.Count > 0 Then
                ' The list must exist before ExistingVariable runs, because that lookup loops over
                ' Variables.
                If Me.Variables Is Nothing Then Me.Variables = New List(Of clsKeyValuePair)
                For Each ResultVariable In ThisResult.Variables
                    Dim avar As clsKeyValuePair = Me.ExistingVariable(ResultVariable.Name)
                    If avar IsNot Nothing Then
                        avar.Value = ResultVariable.Value
                    Else
                        Dim nVar = New clsKeyValuePair(ResultVariable.Name, ResultVariable.Value)
                        Me.Variables.Add(nVar)
                    End If
                Next
            End If
        Catch ex As Exception
            SystemError("clsQueuedMessageValidated.SetSurveyFields", "")
        End Try
    End Sub
    Private ReadOnly Property ExistingVariable(Name As String) As clsKeyValuePair
        Get
            Try
                ' Names are trimmed, lowercased and stripped of their enclosing markers on both
                ' sides, so " Total " and "total" match. Any error returns Nothing, which makes
                ' SetSurveyFields append a new variable.
                Name = Name.Trim.ToLower.RemoveEnclosings(ReplaceEncloseStart, ReplaceEncloseEnd)
                For Each avar In Variables
                    If avar.Name.Trim.ToLower.RemoveEnclosings(ReplaceEncloseStart, ReplaceEncloseEnd) = Name Then Return avar
                Next
                Return Nothing
            Catch
                Return Nothing
            End Try
        End Get
    End Property
    Public Sub SetVariablesFromRequest(ThisValidation As clsQueuedMessageValidationRequest)
        Try
            Me.MessageStoreId = ThisValidation.MessageStoreId
            Me.AutomationId = ThisValidation.AutomationId
            Me.ActionId = ThisValidation.ActionId
            ' ForEachList is replaced by new holders built field by field, with each List copied
            ' item by item. A missing or empty request list keeps the current ForEachList.
            If ThisValidation.ForEachList IsNot Nothing AndAlso ThisValidation.ForEachList.Count > 0 Then
                Me.ForEachList = New List(Of clsMessageForEachHolder)
                For Each RequestForEach In ThisValidation.ForEachList
                    Dim nfe = New clsMessageForEachHolder
                    nfe.Count = RequestForEach.Count
                    nfe.ID = RequestForEach.ID
                    nfe.Iteration = RequestForEach.Iteration
                    nfe.Data = RequestForEach.Data
                    nfe.DataIsJson = RequestForEach.DataIsJson
                    nfe.DataJsonPath = RequestForEach.DataJsonPath
                    For Each ListItem In RequestForEach.List
                        nfe.List.Add(ListItem)
                    Next
                    Me.ForEachList.Add(nfe)
                Next
            End If
            ' Request variables are appended without any name matching, unlike the merge in
            ' SetSurveyFields.
            If ThisValidation.Variables IsNot Nothing AndAlso ThisValidation.Variables.Count > 0 Then
                If Me.Variables Is Nothing Then Me.Variables = New List(Of clsKeyValuePair)
                For Each RequestVariable In ThisValidation.Variables
                    Dim nfe = New clsKeyValuePair(RequestVariable.Name, RequestVariable.Value)
                    Me.Variables.Add(RequestVariable)
                Next
            End If
        Catch
            SystemError("clsQueuedMessageValidate.SetVariablesFromRequest", "")
        End Try
    End Sub
    Public Overrides Function ToString() As String
        ' The object is serialized with the shared JsonSettingsCompressed settings.
        Return JsonConvert.SerializeObject(Me, JsonSettingsCompressed)
    End Function
End Class
