' Keeps the list of configured AI providers and answers lookups over it: by id, API key or
' provider type, plus which provider is the default and which one serves embeddings. The default
' and embeddings choices are worked out lazily from the list and cached in two private fields.
' Clear, ResetDefaults, Add and Delete each empty both caches so the next read rescans the list.
' The lookup properties are marked to be skipped by JSON and LiteDB serialization, and failures in
' most members are reported through SystemError rather than thrown.
Imports Newtonsoft.Json
Imports LiteDB

Public Class clsSettingsAIProviders
    Public Property List As New List(Of clsSettingAIProvider)
    Private EmbeddingsProvider As clsSettingAIProvider
    Private DefaultProvider As clsSettingAIProvider
    Public Sub Clear()
        ' List has a public setter, so it may be Nothing here; it is then replaced with a fresh
        ' empty list instead of being cleared.
        If List IsNot Nothing Then
            List.Clear()
        Else
            List = New List(Of clsSettingAIProvider)
        End If
        EmbeddingsProvider = Nothing
        DefaultProvider = Nothing
    End Sub
    Public Sub ResetDefaults()
        EmbeddingsProvider = Nothing
        DefaultProvider = Nothing
    End Sub
    Public Sub Add(NewProvider As clsSettingAIProvider)
        Try
            If NewProvider IsNot Nothing Then
                ' Adding a provider flagged as default demotes every existing one, so at most one
                ' default flag is introduced by this call.
                If NewProvider.IsDefault Then
                    For Each item In List
                        item.IsDefault = False
                    Next
                End If
                List.Add(NewProvider)
                ' Both caches are reset even for a non-default provider, because the embeddings
                ' fallback scan may now pick the new entry.
                EmbeddingsProvider = Nothing
                DefaultProvider = Nothing
            End If
        Catch
            SystemError("clsSettingsAIProviders.Add", "")
        End Try
    End Sub
    Public Sub Delete(Id As String)
        Try
            For Each provider In List
                If provider.Id = Id Then
                    Dim bWasDefault = provider.isDefault
                    ' Removing during For Each is only workable because Exit For leaves the loop
                    ' straight after, before the enumerator moves on.
                    List.Remove(provider)
                    If bWasDefault AndAlso List.Count > 0 Then
                        ' Promotes the first remaining entry so a default still exists; deleting
                        ' the default at index 0 of three makes the former index 1 the default.
                        List.Item(0).isDefault = True
                    End If
                    Exit For
                End If
            Next
            EmbeddingsProvider = Nothing
            DefaultProvider = Nothing
        Catch
            SystemError("clsSettingsAIProviders.Delete", "")
        End Try
    End Sub
    ' Sub if set default, we need to clear previous default. 
    Public Sub ClearDefault()
        Try
            ' Only the flags change here; the cached default and embeddings providers stay, so
            ' ResetDefaults must follow if later reads should reflect this.
            For Each provider In List
                provider.isDefault = False
            Next
        Catch
            'do nothing
        End Try
    End Sub
    <JsonIgnore()>
    <BsonIgnore>
    Public ReadOnly Property Count As Integer
        Get
            Return List.Count
        End Get
    End Property
    <JsonIgnore()>
    <BsonIgnore>
    Public ReadOnly Property AIProviderDefault As clsSettingAIProvider
        Get
            Try
                ' The first flagged item wins; with none flagged the first entry is used, and with
                ' an empty list Nothing is returned and nothing cached, so the next read rescans.
                If DefaultProvider Is Nothing Then
                    For Each item In List
                        If item.IsDefault Then
                            DefaultProvider = item
                            Exit For
                        End If
                    Next
                    If DefaultProvider Is Nothing AndAlso List.Count > 0 Then DefaultProvider = List.First
                End If
                Return DefaultProvider
            Catch
                SystemError("clsSettingsAIProviders.Add", "")
                Return Nothing
            End Try
        End Get
    End Property
    <JsonIgnore()>
    <BsonIgnore>
    Public ReadOnly Property AIProviderDefaultAPIKey As String
        Get
            Dim provider = AIProviderDefault
            If provider IsNot Nothing Then
                Return provider.APIKey
            Else
                ' Callers get an empty string rather than Nothing when there is no provider at
                ' all.
                Return ""
            End If
        End Get
    End Property

    <JsonIgnore()>
    <BsonIgnore>
    Default Public ReadOnly Property AIProviderForId(Id As String) As clsSettingAIProvider
        Get
            ' As the Default property, the collection can be indexed as settings(id); the scan
            ' returns the first matching Id, or Nothing.
            Try
                For Each provider In List
                    If provider.Id = Id Then
                        Return provider
                    End If
                Next
                Return Nothing
            Catch
                SystemError("clsSettingsAIProviders.AIProviderForId", "")
                Return Nothing
            End Try
        End Get
    End Property
    <JsonIgnore()>
    <BsonIgnore>
    Public ReadOnly Property AIProviderForAPIKey(Key As String) As clsSettingAIProvider
        Get
            Try
                For Each provider In List
                    ' VB string equality treats Nothing and "" as equal, so an empty Key matches a
                    ' provider whose APIKey is Nothing.
                    If provider.APIKey = Key Then
                        Return provider
                    End If
                Next
                Return Nothing
            Catch
                SystemError("clsSettingsAIProviders.AIProviderForAPIKey", "")
                Return Nothing
            End Try
        End Get
    End Property
    <JsonIgnore()>
    <BsonIgnore>
    Public ReadOnly Property AIProviderForType(ForProviderType As AIProviderType) As clsSettingAIProvider
        Get
            Try
                For Each provider In List
                    ' Returns the first provider of the given type; later entries of the same type
                    ' are never reached through this lookup.
                    If provider.Provider = ForProviderType Then
                        Return provider
                    End If
                Next
                Return Nothing
            Catch
                SystemError("clsSettingsAIProviders.AIProviderForType", "")
                Return Nothing
            End Try
        End Get
    End Property
    <JsonIgnore()>
    <BsonIgnore>
    Public ReadOnly Property EmbeddingsDefaultThreshold() As Double
        Get
            ' Falls back to 0.5 when no provider is using embeddings.
            If AIProviderForEmbeddings IsNot Nothing Then Return AIProviderForEmbeddings.EmbeddingsDefaultThreshold Else Return 0.5
        End Get
    End Property
    <JsonIgnore()>
    <BsonIgnore>
    Public ReadOnly Property AddContextDefaultMaxTokens() As Integer
        Get
            ' Falls back to 32768 when the list is empty.
            If AIProviderDefault IsNot Nothing Then Return AIProviderDefault.AddContextDefaultMaxTokens Else Return 32768
        End Get
    End Property

    <JsonIgnore()>
    <BsonIgnore>
    Public ReadOnly Property AIProviderForEmbeddings As clsSettingAIProvider
        Get
            Try
                If EmbeddingsProvider Is Nothing Then
                    For Each item In List
                        ' First choice is a provider that is both the default and using
                        ' embeddings.
                        If item.UsingEmbeddings AndAlso item.IsDefault Then
                            EmbeddingsProvider = item
                            Exit For
                        End If
                    Next
                    ' No default - use any provider that has embeddings
                    If EmbeddingsProvider Is Nothing Then
                        For Each item In List
                            ' With no Exit For, the fallback keeps the last embeddings-capable
                            ' provider: with A and C using embeddings and B as default without
                            ' them, C is chosen.
                            If item.UsingEmbeddings Then EmbeddingsProvider = item
                        Next
                    End If
                End If
                Return EmbeddingsProvider
            Catch
                SystemError("clsSettingsAIProviders.AIProvidersForEmbeddings", "")
                Return Nothing
            End Try
        End Get
    End Property
    ' prev provider for embeddings, does is match current for embeddings
    ReadOnly Property AIProviderForEmbeddingsChanged(Prev As clsSettingAIProvider) As Boolean
        Get
            Try
                Dim current = AIProviderForEmbeddings
                ' Also returns False, via the final line, when a previous provider existed but
                ' none is now using embeddings.
                If Prev Is Nothing And current Is Nothing Then Return False
                If current IsNot Nothing Then
                    If Prev Is Nothing Then Return True
                    ' Only EmbeddingsSize or provider type count as a change; a different entry
                    ' with the same size and type is treated as unchanged.
                    If current.EmbeddingsSize <> Prev.EmbeddingsSize Or current.Provider <> Prev.Provider Then Return True
                End If
                Return False
            Catch
                SystemError("clsSettingsAIProviders.AIProviderForEmbeddingsChanged", "")
                Return False
            End Try
        End Get
    End Property
End Class
