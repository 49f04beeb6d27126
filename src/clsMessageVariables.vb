' Stores a message's named variables in a concurrent dictionary keyed by the lower-cased name,
' with the enclosing markers removed. It replaces variable placeholders in text with their values.
' ReplaceVariables covers the automation's non-global variables and needs the message given to the
' second constructor. ReplaceSolutionGlobals covers a solution's global variable names. Both read
' values through the Value property and return the input unchanged when they lack what they need.
Imports Newtonsoft.Json
Imports LiteDB

Public Class clsMessageVariables

    ''' <summary>
    ''' Keys are lower case. Each pair keeps the name as first written, minus enclosings, so later
    ''' sets with other casing update the same pair.
    ''' </summary>
    Private ReadOnly Items As Concurrent.ConcurrentDictionary(Of String, clsKeyValuePair)
    ''' <summary>
    ''' Stays Nothing with the parameterless constructor, and ReplaceVariables then returns its
    ''' input untouched.
    ''' </summary>
    Private EMessage As clsMessage

    Public Sub New()
        Items = New Concurrent.ConcurrentDictionary(Of String, clsKeyValuePair)
    End Sub

    Public Sub New(ForMessage As clsMessage)
        EMessage = ForMessage
        Items = New Concurrent.ConcurrentDictionary(Of String, clsKeyValuePair)
    End Sub

    <JsonIgnore()>
    <BsonIgnore()>
    Default Public ReadOnly Property HasName(Name As String) As Boolean
        Get
            Try
                If Items.ContainsKey(Name.ToLower) Then
                    Dim Value As clsKeyValuePair = Nothing
                    Return Items.TryGetValue(Name.ToLower(), Value)
                Else
                    Return False
                End If
            Catch
                Return False
            End Try
        End Get
    End Property

    Public Sub Clear()
        Items.Clear()
    End Sub

    ''' <summary>
    ''' Get and Set both strip the enclosing markers, so "[X]"-style and bare names address one
    ''' entry. An unknown name reads as an empty string.
    ''' </summary>
    Public Property Value(Name As String) As String
        Get
            Try
                Dim PairValue As clsKeyValuePair = Nothing
                Name = Name.RemoveEnclosings(ReplaceEncloseStart, ReplaceEncloseEnd)
                If Items.TryGetValue(Name.ToLower(), PairValue) Then
                    Return PairValue.Value
                Else
                    Return ""
                End If
            Catch
                SystemError("clsMessageVariables.Value.Get")
                Return ""
            End Try
        End Get
        Set(NewValue As String)
            Try
                ' Nothing is stored as an empty string, so the getter never returns Nothing.
                If NewValue Is Nothing Then NewValue = ""
                Name = Name.RemoveEnclosings(ReplaceEncloseStart, ReplaceEncloseEnd)
                Dim PairValue As clsKeyValuePair = Nothing
                If Items.TryGetValue(Name.ToLower(), PairValue) Then
                    PairValue.Value = NewValue
                Else
                    PairValue = New clsKeyValuePair With {.Name = Name, .Value = NewValue}
                    Items.TryAdd(Name.ToLower(), PairValue)
                End If
            Catch
                SystemError("clsMessageVariables.Value.Set")
            End Try
        End Set
    End Property

    ''' <summary>
    ''' Each name returned by GlobalVariableNamesList(True) is searched for as written. Empty names
    ''' are skipped, since an empty search string would match at position 0 of any text.
    ''' </summary>
    Public Function ReplaceSolutionGlobals(ForSolution As clsSolution, Data As String, Optional EncodeType As Integer = 0) As String
        Try
            If ForSolution Is Nothing Then Return Data
            If Data.ContainsVariable Then
                For Each GlobalVar In ForSolution.GlobalVariableNamesList(True)
                    'Replace any [Global.XXX] with the value
                    If GlobalVar.Length > 0 Then
                        If (Data.IndexOf(GlobalVar, StringComparison.OrdinalIgnoreCase) <> -1) Then
                            ' Value strips the enclosings from the name before the lookup, and all
                            ' occurrences are replaced without regard to case.
                            Data = Replace(Data, GlobalVar, Value(GlobalVar).EncodeTo(EncodeType), 1, -1, CompareMethod.Text)
                            If Not Data.ContainsVariable Then Exit For
                        End If
                    End If
                Next
            End If
            Return Data
        Catch
            Return Data
        End Try
    End Function

    Public Function ReplaceVariables(Data As String, Optional EncodeType As Integer = 0) As String
        Try
            If EMessage Is Nothing Then Return Data
            If EMessage.Automation Is Nothing Then Return Data

            For Each ThisVar In EMessage.Automation.VariablesList
                'Replace any variables with the variable name with the variable value
                If Not ThisVar.IsGlobal Then
                    ' The placeholder is both searched for and passed to Value, which strips the
                    ' enclosings back off for the lookup. Globals are left for
                    ' ReplaceSolutionGlobals.
                    If ThisVar.Name.Length > 0 Then
                        Dim FindVarName As String = $"{ReplaceEncloseStart}{ThisVar.Name}{ReplaceEncloseEnd}"
                        If Data.IndexOf(FindVarName, StringComparison.OrdinalIgnoreCase) <> -1 Then
                            Dim ThisVal As String = Value(FindVarName).EncodeTo(EncodeType)
                            Data = Replace(Data, FindVarName, ThisVal, 1, -1, CompareMethod.Text)
                            If Not Data.ContainsVariable Then Exit For
                        End If
                    End If
                End If
            Next
            Return Data
        Catch
            Return Data
        End Try
    End Function

End Class
