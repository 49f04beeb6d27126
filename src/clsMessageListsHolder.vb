' Keeps named lists of values for a message, held in a concurrent dictionary keyed by the
' lower-cased name, so "Items" and "ITEMS" refer to one list. Create makes or resets a list.
' Append, Insert and Delete change one, and the getters read it back as raw text, JSON, a Markdown
' table, CSV or HTML. ReplaceLists substitutes each list's text into a string wherever its
' enclosed name appears. Most methods catch every exception and report failure through the return
' value and LastError instead of throwing.
Imports System.Text
Imports Newtonsoft.Json

Public Class clsMessageListsHolder
    ''' <summary>
    ''' Each value is an action holder that owns its items, value type and uniqueness flag. Every
    ''' key is lower case, because each public entry point lowers the name before use.
    ''' </summary>
    Private ReadOnly Lists As Concurrent.ConcurrentDictionary(Of String, clsMessageListActionHolder)

    ''' <summary>
    ''' Set by a failing call from the list's own error or the caught exception. Success never
    ''' clears it, so it can hold an error from an earlier call.
    ''' </summary>
    Public Property LastError As String = ""

    Public Sub New()
        Lists = New Concurrent.ConcurrentDictionary(Of String, clsMessageListActionHolder)
    End Sub

    ''' <summary>
    ''' Reuses an existing list by clearing it, so the type and Unique flag given here apply only
    ''' when the list is new. Returns False with LastError set if the values or the extra lines
    ''' cannot be added.
    ''' </summary>
    Public Function Create(Name As String, WithValues As clsTableData, WithLines As String, WithType As Integer, Unique As Boolean) As Boolean
        Try
            Name = Name.ToLower
            Dim ThisList As clsMessageListActionHolder = GetList(Name)
            If ThisList Is Nothing Then
                ThisList = New clsMessageListActionHolder(WithType, Unique)
                ' If another thread added the same name since the lookup above, GetOrAdd returns
                ' that list instead. The new holder is then discarded and the values go into the
                ' other thread's list.
                ThisList = Lists.GetOrAdd(Name, ThisList)
            Else
                ThisList.Clear()
            End If

            ' OrElse short-circuits, so AppendLines runs only after the table values were
            ' accepted. A null or empty WithLines counts as success without being passed on.
            If Not ThisList.Append(WithValues) OrElse (Not String.IsNullOrEmpty(WithLines) AndAlso Not ThisList.AppendLines(WithLines)) Then
                LastError = ThisList.LastError
                Return False
            End If
            Return True
        Catch
            LastError = Err.Description
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Unlike Create, a missing list is not created: the call returns False and LastError is left
    ''' unchanged.
    ''' </summary>
    Public Function Append(Name As String, WithValues As clsTableData, WithLines As String) As Boolean
        Try
            Name = Name.ToLower
            Dim ThisList As clsMessageListActionHolder = GetList(Name)
            If ThisList IsNot Nothing Then
                If ThisList.Append(WithValues) Then
                    If String.IsNullOrEmpty(WithLines) OrElse ThisList.AppendLines(WithLines) Then
                        Return True
                    Else
                        LastError = ThisList.LastError
                        Return False
                    End If
                Else
                    LastError = ThisList.LastError
                    Return False
                End If
            Else
                Return False
            End If
        Catch
            LastError = Err.Description
            Return False
        End Try
    End Function

    ''' <summary>
    ''' A missing list is treated as success (True), whereas Append reports False for the same case.
    ''' Index is passed straight to the holder, which decides what positions are valid.
    ''' </summary>
    Public Function Insert(Name As String, Index As Integer, WithValues As clsTableData) As Boolean
        Try
            Name = Name.ToLower
            Dim ThisList As clsMessageListActionHolder = GetList(Name)
            If ThisList IsNot Nothing Then
                If ThisList.Insert(WithValues, Index) Then
                    Return True
                Else
                    LastError = ThisList.LastError
                    Return False
                End If
            Else
                Return True
            End If
        Catch
            LastError = Err.Description
            Return False
        End Try
    End Function

    ''' <summary>
    ''' As with Insert, deleting from a list that does not exist returns True.
    ''' </summary>
    Public Function Delete(Name As String, Index As Integer) As Boolean
        Try
            Name = Name.ToLower
            Dim ThisList As clsMessageListActionHolder = GetList(Name)
            If ThisList IsNot Nothing Then
                If ThisList.Delete(Index) Then
                    Return True
                Else
                    LastError = ThisList.LastError
                    Return False
                End If
            Else
                Return True
            End If
        Catch
            LastError = Err.Description
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns 0 both for a missing list and on error; only the error case sets LastError.
    ''' </summary>
    Public Function GetCount(Name As String) As Integer
        Try
            Name = Name.ToLower
            Dim ThisList As clsMessageListActionHolder = GetList(Name)
            If ThisList IsNot Nothing Then
                Return ThisList.Count
            Else
                Return 0
            End If
        Catch
            LastError = Err.Description
            Return 0
        End Try
    End Function

    Public Function GetItem(Name As String, Index As Integer) As String
        Try
            Name = Name.ToLower
            Dim ThisList As clsMessageListActionHolder = GetList(Name)
            If ThisList IsNot Nothing Then
                Return ThisList.GetItem(Index)
            Else
                Return ""
            End If
        Catch
            LastError = Err.Description
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Default indexer, so holder("name") returns that list's items, or a new empty list when the
    ''' name is unknown.
    ''' </summary>
    Default Public ReadOnly Property GetAllList(Name As String) As List(Of String)
        Get
            Try
                Name = Name.ToLower
                Dim ThisList As clsMessageListActionHolder = GetList(Name)
                If ThisList IsNot Nothing Then
                    Return ThisList.GetAll
                Else
                    Return New List(Of String)
                End If
            Catch
                LastError = Err.Description
                Return New List(Of String)
            End Try
        End Get
    End Property

    ''' <summary>
    ''' ReturnAs picks the format: 0 plain lines, 1 JSON array, 2 Markdown table, 3 CSV, 4 an HTML
    ''' bullet list, 5 an HTML numbered list. Any other value, or a missing list, gives an empty
    ''' string.
    ''' </summary>
    Public Function GetAll(Name As String, ReturnAs As Integer) As String
        Try
            Name = Name.ToLower
            Dim ThisList As clsMessageListActionHolder = GetList(Name)
            If ThisList IsNot Nothing Then
                Dim ITems As List(Of String) = ThisList.GetAll
                Select Case ReturnAs
                    Case 0
                        Dim str As New StringBuilder
                        For Each item In ITems
                            ' AppendLine follows every item with a line break, including the last
                            ' one.
                            str.AppendLine(item)
                        Next
                        Return str.ToString
                    Case 1
                        Dim JSONArray As New Chilkat.JsonArray
                        For Each item In ITems
                            ' Items that are already JSON are merged into the result. An array's
                            ' elements are added one by one, so items "a" and "[1,2]" give
                            ' ["a",1,2].
                            If item.IsJson Then
                                If item.StartsWith("[") Then
                                    Dim NewJsonArr As New Chilkat.JsonArray
                                    If NewJsonArr.Load(item) Then
                                        JSONArray.AppendArrayItems(NewJsonArr)
                                    End If
                                Else
                                    Dim NewJson As New Chilkat.JsonObject
                                    If NewJson.Load(item) Then
                                        JSONArray.AddObjectCopyAt(-1, NewJson)
                                    End If
                                End If
                            Else
                                ' Plain items are typed by the list's ValueType: 0 string, 1
                                ' number from the trimmed text, 2 a date reformatted to the JSON
                                ' date text. Any other ValueType drops the item.
                                Select Case ThisList.ValueType
                                    Case 0
                                        JSONArray.AddStringAt(-1, item)
                                    Case 1
                                        JSONArray.AddNumberAt(-1, item.Trim)
                                    Case 2
                                        JSONArray.AddStringAt(-1, item.DateFromString.DateAndTimeStringJsonFormat)
                                End Select
                            End If
                        Next
                        ' False makes Emit produce indented, multi-line JSON instead of a single
                        ' line.
                        JSONArray.EmitCompact = False
                        Return JSONArray.Emit()
                    Case 2
                        ' Builds a one-column CSV whose header is the list name turned into words.
                        ' The Markdown converter then renders that CSV as a table.
                        Dim JSON As New Chilkat.Csv
                        JSON.HasColumnNames = True
                        JSON.SetColumnName(0, Name.ToTitleCase.CamelCaseToWords)
                        Dim c As Integer = 0
                        For Each item In ITems
                            ' With HasColumnNames set, row 0 is the first data row, so c runs 0,
                            ' 1, 2… matching the item order.
                            JSON.SetCell(c, 0, item)
                            c += 1
                        Next
                        Return New clsJsonToHTML().MarkdownFromCSV(JSON.SaveToString, False)
                    Case 3
                        Return ITems.CSVFromList()
                    Case 4
                        Dim str As New StringBuilder
                        str.AppendLine("<ul>")
                        For Each item In ITems
                            ' Each item is HTML-encoded, so markup characters in values appear as
                            ' text rather than tags.
                            str.AppendLine($"  <li>{item.HTMLEncode}</li>")
                        Next
                        str.AppendLine("</ul>")
                        Return str.ToString
                    Case 5
                        Dim str As New StringBuilder
                        str.AppendLine("<ol>")
                        For Each item In ITems
                            str.AppendLine($"  <li>{item.HTMLEncode}</li>")
                        Next
                        str.AppendLine("</ol>")
                        Return str.ToString
                    Case Else
                        Return ""
                End Select
            Else
                Return ""
            End If
        Catch
            LastError = Err.Description
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Name is not lowered here, but GetList lowers it, so the lookup still matches. A missing list
    ''' returns False without setting LastError.
    ''' </summary>
    Public Function SortAsc(Name As String) As Boolean
        Try
            Dim ThisList As clsMessageListActionHolder = GetList(Name)
            If ThisList IsNot Nothing Then
                If ThisList.SortAsc Then
                    Return True
                Else
                    LastError = ThisList.LastError
                    Return False
                End If
            Else
                Return False
            End If
        Catch
            LastError = Err.Description
            Return False
        End Try
    End Function

    Public Function SortDec(Name As String) As Boolean
        Try
            Dim ThisList As clsMessageListActionHolder = GetList(Name)
            If ThisList IsNot Nothing Then
                If ThisList.SortDec Then
                    Return True
                Else
                    LastError = ThisList.LastError
                    Return False
                End If
            Else
                Return False
            End If
        Catch
            LastError = Err.Description
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns whatever the holder's Search returns. A missing list or an error also gives 0, so a
    ''' 0 result alone does not show whether the list exists.
    ''' </summary>
    Public Function ListSearch(Name As String, Value As String) As Integer
        Try
            Dim ThisList As clsMessageListActionHolder = GetList(Name)
            If ThisList IsNot Nothing Then
                Return ThisList.Search(Value)
            Else
                Return 0
            End If
        Catch
            LastError = Err.Description
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' Same count as GetCount, but an exception only yields 0 and does not touch LastError.
    ''' </summary>
    Public ReadOnly Property ListCount(Name As String) As Integer
        Get
            Try
                Name = Name.ToLower
                Dim List = GetList(Name)
                If List IsNot Nothing Then
                    Return List.Count
                Else
                    Return 0
                End If
            Catch
                Return 0
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Only checks for the key; an existing but empty list still counts as existing.
    ''' </summary>
    Public ReadOnly Property ListExists(Name As String) As Boolean
        Get
            Try
                Name = Name.ToLower
                Return Lists.ContainsKey(Name)
            Catch
                Return False
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Single lookup used by every operation. It returns Nothing both for an unknown name and on
    ''' error, and callers treat the two cases alike.
    ''' </summary>
    Private ReadOnly Property GetList(Name As String) As clsMessageListActionHolder
        Get
            Try
                Name = Name.ToLower
                Dim ThisCollection As clsMessageListActionHolder = Nothing
                If Lists.TryGetValue(Name, ThisCollection) Then
                    Return ThisCollection
                Else
                    Return Nothing
                End If
            Catch
                Return Nothing
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Placeholders are the list name wrapped in ReplaceEncloseStart/ReplaceEncloseEnd. Matching
    ''' ignores case, so any casing of the name in Data is replaced even though keys are lower case.
    ''' Because Data is reassigned as it goes, an exception returns the text with the replacements
    ''' made so far.
    ''' </summary>
    Public Function ReplaceLists(Data As String, Optional EncodeType As Integer = 0) As String
        Try
            Dim dataTest As String
            For Each Pair In Lists
                dataTest = $"{ReplaceEncloseStart}{Pair.Key}{ReplaceEncloseEnd}"
                If Data.IndexOf(dataTest, StringComparison.OrdinalIgnoreCase) <> -1 Then
                    ' Start 1 and count -1 replace every occurrence, and CompareMethod.Text makes
                    ' the match case-insensitive. The list text is encoded with EncodeType before
                    ' insertion.
                    Data = Replace(Data, dataTest, Pair.Value.GetAllAsString.EncodeTo(EncodeType), 1, -1, CompareMethod.Text)
                    ' Stops scanning the remaining lists once no variable marker is left in the
                    ' text.
                    If Not Data.ContainsVariable Then Exit For
                End If
            Next
            Return Data
        Catch
            Return Data
        End Try
    End Function

    ''' <summary>
    ''' Names each entry "List.&lt;name&gt;" with its full text. On error it returns Nothing, not an
    ''' empty list.
    ''' </summary>
    Public ReadOnly Property GetAllForDebug As List(Of clsKeyValuePair)
        Get
            Try
                Dim Result As New List(Of clsKeyValuePair)
                For Each Pair In Lists
                    Result.Add(New clsKeyValuePair($"List.{Pair.Key}", Pair.Value.GetAllAsString))
                Next
                Return Result
            Catch
                Return Nothing
            End Try
        End Get
    End Property

    Public Overrides Function ToString() As String
        Return JsonConvert.SerializeObject(Me, JsonSettings)
    End Function

End Class
