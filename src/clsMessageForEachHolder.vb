' Carries the state of one For Each loop: a one-based Iteration counter and the source being
' walked, which may be a string List, CSV text in Data, or JSON parsed from Data. The caller
' advances with NextIteration and reads the current element through IterationValue,
' IterationValueCsv or IterationValueJson, whichever matches the source. SetJson has to run before
' IterationValueJson, because it fills JsonObject or JsonArray from Data and DataJsonPath. The
' parsed Chilkat objects are left out of JSON serialization, so a deserialized holder needs
' SetJson called again.
Imports Newtonsoft.Json

Public Class clsMessageForEachHolder

    Public Property ID As String
    ''' <summary>
    ''' One-based, so 1 points at the first element. A new holder starts at 0, so NextIteration is
    ''' called before the first read.
    ''' </summary>
    Public Property Iteration As Integer
    Public Property List As List(Of String)
    Public Property Count As Integer
    Public Property Data As String
    Public Property DataIsJson As Boolean
    Public Property DataJsonPath As String
    Public Property DataReaderAction As clsActionDatabaseOpenReader

    <JsonIgnore>
    Public Property JsonObject As Chilkat.JsonObject
    <JsonIgnore>
    Public Property JsonArray As Chilkat.JsonArray

    Public Sub New()
        ID = ""
        Data = ""
        DataJsonPath = ""
        List = New List(Of String)
    End Sub

    ''' <summary>
    ''' Increments first and then returns the new value, so the first call gives 1.
    ''' </summary>
    Public Function NextIteration() As Integer
        Iteration += 1
        Return Iteration
    End Function

    <JsonIgnore>
    Public ReadOnly Property HasNextInList As Boolean
        Get
            Try
                If List IsNot Nothing Then
                    ' Iterations 1 to List.Count are in range. An Iteration of 0 also passes this
                    ' test.
                    If Iteration <= List.Count Then
                        Return True
                    Else
                        Return False
                    End If
                Else
                    Return False
                End If
            Catch ex As Exception
                Return False
            End Try
        End Get
    End Property

    <JsonIgnore>
    Public ReadOnly Property IterationValue As String
        Get
            Try
                If List IsNot Nothing Then
                    If Iteration <= List.Count Then
                        ' Turns the one-based Iteration into a zero-based list index.
                        Return List(Iteration - 1)
                    Else
                        Return ""
                    End If
                Else
                    Return ""
                End If
            Catch ex As Exception
                Return ""
            End Try
        End Get
    End Property

    <JsonIgnore>
    Public ReadOnly Property IterationValueCsv As String
        Get
            Try
                If Data.Length > 0 Then
                    ' Data is parsed again on every call. Only the first row is read, and
                    ' Iteration picks the column, so Iteration 2 gives the second cell.
                    Dim tCSV As New Chilkat.Csv
                    tCSV.AutoTrim = True
                    If tCSV.LoadFromString(Data) Then
                        ' An Iteration past the last column falls through to "".
                        If tCSV.NumColumns >= Iteration Then
                            Return tCSV.GetCell(0, Iteration - 1)
                        End If
                    End If
                End If
                Return ""
            Catch ex As Exception
                Return ""
            End Try
        End Get
    End Property

    <JsonIgnore>
    Public ReadOnly Property IterationValueJson As clsKeyValuePair
        Get
            Try
                If JsonArray IsNot Nothing Then
                    ' Array elements have no names, so only Value is set.
                    Dim tPair As New clsKeyValuePair
                    If Iteration <= JsonArray.Size Then
                        ' Type 3 is read with ObjectAt and type 4 with ArrayAt, so nested objects
                        ' and arrays come back as indented JSON text. Any other element is read as
                        ' a string.
                        Select Case JsonArray.TypeAt(Iteration - 1)
                            Case 3
                                Dim tObject As Chilkat.JsonObject = JsonArray.ObjectAt(Iteration - 1)
                                tObject.EmitCompact = False
                                tPair.Value = tObject.Emit
                            Case 4
                                Dim tArray As Chilkat.JsonArray = JsonArray.ArrayAt(Iteration - 1)
                                tArray.EmitCompact = False
                                tPair.Value = tArray.Emit
                            Case Else
                                tPair.Value = JsonArray.StringAt(Iteration - 1)
                        End Select
                        Return tPair
                    End If

                ElseIf JsonObject IsNot Nothing Then
                    Dim tPair As New clsKeyValuePair
                    If Iteration <= JsonObject.Size Then
                        ' For an object source, Iteration walks the members by position and
                        ' returns each member's name together with its value.
                        tPair.Name = JsonObject.NameAt(Iteration - 1)
                        If String.IsNullOrEmpty(tPair.Name) Then tPair.Name = ""
                        Select Case JsonObject.TypeAt(Iteration - 1)
                            Case 3
                                Dim tObject As Chilkat.JsonObject = JsonObject.ObjectAt(Iteration - 1)
                                tObject.EmitCompact = False
                                tPair.Value = tObject.Emit
                            Case 4
                                Dim tArray As Chilkat.JsonArray = JsonObject.ArrayAt(Iteration - 1)
                                tArray.EmitCompact = False
                                tPair.Value = tArray.Emit
                            Case Else
                                tPair.Value = JsonObject.StringAt(Iteration - 1)
                        End Select
                        Return tPair
                    End If
                End If
                ' Reached when neither source is set or Iteration is past Size.
                Return Nothing
            Catch ex As Exception
                Return Nothing
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Returns "" on success and an error message otherwise, for the caller to report.
    ''' </summary>
    Public Function SetJson() As String
        Try
            ' Clears any earlier parse so values from a previous source cannot be read.
            JsonObject = Nothing
            JsonArray = Nothing
            ' A top-level array is loaded directly only when no member path is given. Otherwise
            ' Data must parse as an object.
            If DataJsonPath.Length = 0 And Data.StartsWith("[") Then
                JsonArray = New Chilkat.JsonArray()
                If JsonArray.Load(Data) = False Then
                    Return "For Each Json in. Json array is invalid."
                End If
            Else
                JsonObject = New Chilkat.JsonObject()
                If JsonObject.Load(Data) Then
                    If DataJsonPath.Length > 0 Then
                        If JsonObject.HasMember(DataJsonPath) Then
                            ' A path to an object replaces JsonObject with that sub-object. A path
                            ' to an array moves it into JsonArray and clears JsonObject, which is
                            ' why IterationValueJson checks JsonArray first.
                            Select Case JsonObject.JsonTypeOf(DataJsonPath)
                                Case 3
                                    JsonObject = JsonObject.ObjectOf(DataJsonPath)
                                Case 4
                                    JsonArray = JsonObject.ArrayOf(DataJsonPath)
                                    JsonObject = Nothing
                                Case Else
                                    JsonObject = Nothing
                                    Return $"For Each Json member path at {DataJsonPath} is not an object or array"
                            End Select
                        Else
                            JsonObject = Nothing
                            Return $"For Each Json Member has no path {DataJsonPath}"
                        End If
                    End If
                Else
                    JsonObject = Nothing
                    Return "For Each Json in. Json is invalid."
                End If
            End If
            Return ""
        Catch ex As Exception
            ' Err.Description carries the message of the caught exception.
            Return $"For Each Json In. Error setting Json {Err.Description}"
        End Try
    End Function

End Class
