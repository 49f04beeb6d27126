' Keeps a named collection of secrets and uses it to work on text. SecretForName finds a secret by
' a case-insensitive name. ReplaceFieldValues swaps enclosed secret names in text for encoded
' values. MaskSecrets hides any secret values in text behind asterisks. ValuesListJson exports
' name and server-side value pairs, and its setter updates matching secrets from such a list, then
' deletes every secret the list did not name. Add and Delete set Changed. Errors in each member
' are caught and reported through TGlobals.SystemError, so callers get a fallback value instead of
' an exception.
Imports ThinkAutomationCoreClasses.ThinkAutomationPlugin
Imports Newtonsoft.Json

Public Class clsSettingsSecrets
    ''' <summary>
    ''' List is the only member here without JsonIgnore. It starts out empty, so a newly built
    ''' instance can be used straight away.
    ''' </summary>
    Public Property List As List(Of clsSettingsSecret) = New List(Of clsSettingsSecret)

    <JsonIgnore>
    Public Property Changed As Boolean

    Public Sub Clear()

        If List IsNot Nothing Then
            List.Clear()
        Else
            ' This branch recreates the list if it was set to Nothing. Without it, Count and the
            ' loops below would throw. Clear does not set Changed.
            List = New List(Of clsSettingsSecret)
        End If

    End Sub

    <JsonIgnore>
    Public ReadOnly Property Count As Integer
        Get
            Return List.Count
        End Get
    End Property

    <JsonIgnore>
    Default Public ReadOnly Property SecretForName(Name As String) As clsSettingsSecret
        Get
            ' The first entry whose name matches ignoring case is returned, so "ApiKey" finds
            ' "APIKEY". If the lookup name or an entry's name is Nothing, the exception is caught
            ' and Nothing is returned.
            Try
                For Each C In List
                    If C.Name.ToLower = Name.ToLower Then
                        Return C
                    End If
                Next
                Return Nothing
            Catch
                Return Nothing
            End Try
        End Get
    End Property

    Public Sub Add(NewSecret As clsSettingsSecret)
        Try
            List.Add(NewSecret)
            Changed = True
        Catch
            TGlobals.SystemError("clsSettingsSecrets.Add", "")
        End Try
    End Sub

    Public Sub Delete(Name As String)

        Try

            ' The secret's own Delete runs before it is removed from List. Only the first
            ' case-insensitive match is removed on each call.
            Dim Secret As clsSettingsSecret = SecretForName(Name)
            If Secret IsNot Nothing Then
                Secret.Delete()
                List.Remove(Secret)
                Changed = True
            End If

        Catch
            TGlobals.SystemError("clsSettingsSecrets.Delete", "")
        End Try

    End Sub

    Public Sub New()

    End Sub

    Public ReadOnly Property ReplaceFieldValues(Data As String, Optional EncodeType As Integer = 0) As String
        Get
            Try
                If String.IsNullOrEmpty(Data) Then Return ""

                ' If the text has no variable markers, it is returned at once and the loop is
                ' skipped.
                If Data.ContainsVariable = False Then Return Data
                For Each Secret In List
                    ' For each secret, the text ReplaceEncloseStart + Name + ReplaceEncloseEnd is
                    ' replaced ignoring case by the value encoded with EncodeType. The loop stops
                    ' early once no variable is left.
                    Data = Replace(Data, String.Format("{0}{1}{2}", TGlobals.ReplaceEncloseStart, Secret.Name, TGlobals.ReplaceEncloseEnd), Secret.Value.EncodeTo(EncodeType), , , CompareMethod.Text)

                    If Data.ContainsVariable = False Then Exit For
                Next
                Return Data

            Catch
                TGlobals.SystemError("clsSettingsSecrets.ReplaceFieldValues", "")
                ' On failure, Data holds whatever replacements were made before the error.
                Return Data
            End Try
        End Get
    End Property

    Public ReadOnly Property MaskSecrets(Data As String) As String
        Get
            Try
                If String.IsNullOrEmpty(Data) Then Return ""
                For Each Key In List
                    Dim K = Key.Value
                    ' Every occurrence of the value is replaced ignoring case by asterisks of the
                    ' same length. For example, value "abc" turns "xABCy" into "x***y".
                    If Data.ContainsCaseInsensitive(K) = True Then
                        Dim Replacement As String = New String("*"c, K.Length)
                        Data = Replace(Data, K, Replacement, , , CompareMethod.Text)
                    End If
                Next
                Return Data
            Catch
                TGlobals.SystemError("clsSettingsSecrets.MaskSecrets", "")
                Return Data
            End Try
        End Get
    End Property
    Public ReadOnly Property NamesList(Optional IncludeEnclosings As Boolean = False) As List(Of String)
        Get
            Try

                Dim Result As New List(Of String)
                Dim A As String
                For Each S In List
                    A = S.Name
                    If IncludeEnclosings = True Then
                        ' Names are trimmed only when the enclosings are added. Duplicates are
                        ' dropped by a case-sensitive compare, then the result is sorted.
                        A = TGlobals.ReplaceEncloseStart & A.Trim & TGlobals.ReplaceEncloseEnd
                    End If
                    If Result.Contains(A) = False Then
                        Result.Add(A)
                    End If
                Next

                Result.Sort()
                Return Result

            Catch
                TGlobals.SystemError("clsSettingsSecrets.NamesList", "")
                Return New List(Of String)
            End Try
        End Get
    End Property


    <JsonIgnore>
    Public Property ValuesListJson As String
        Get
            Try
                Dim KVPList As New List(Of clsKeyValuePair)

                For Each S In List
                    ' Only Name and SecretServerSide are exported, one pair per secret.
                    KVPList.Add(New clsKeyValuePair(S.Name, S.SecretServerSide))
                Next
                Return JsonConvert.SerializeObject(KVPList, Formatting.None)

            Catch
                TGlobals.SystemError("clsSettingsSecrets.ValuesListJson", "")
                Return ""
            End Try

        End Get
        Set(NewValue As String)

            Try
                Dim L As List(Of clsKeyValuePair) = JsonConvert.DeserializeObject(Of List(Of clsKeyValuePair))(NewValue)
                If L IsNot Nothing Then
                    Dim SolvedSecrets As New List(Of String)

                    ' Names in the incoming JSON that match no existing secret are ignored, not
                    ' added.
                    For Each S In L
                        Dim CurrentSecret = SecretForName(S.Name)
                        If CurrentSecret IsNot Nothing Then
                            SolvedSecrets.Add(CurrentSecret.Name)
                            CurrentSecret.SecretServerSide = S.Value
                        End If
                    Next
                    ' delete anything in List that is not in SolvedSecrets
                    Dim DeleteNames As List(Of String) = Nothing

                    ' Names to remove are collected first, because Delete changes List and that
                    ' would break this For Each loop.
                    For Each S In List
                        If SolvedSecrets.Contains(S.Name) = False Then
                            If DeleteNames Is Nothing Then DeleteNames = New List(Of String)
                            DeleteNames.Add(S.Name)
                        End If
                    Next
                    If DeleteNames IsNot Nothing Then
                        For Each Key In DeleteNames
                            Delete(Key)
                        Next
                    End If
                End If

            Catch
                ' If the JSON cannot be parsed, the exception lands here before any secret is
                ' updated or deleted.
                TGlobals.SystemError("clsSettingsSecrets.ValuesListJson", "")
            End Try

        End Set
    End Property

End Class
