' Keeps named string variables in a concurrent dictionary keyed by the lower-cased name, while
' each entry keeps the name as first written. Most lookups apply RemoveEnclosings to the name
' first; the default indexer only lower-cases it. ReplaceFieldValues substitutes enclosed names
' inside text. TableData converts the whole set to and from one string of tab-separated name/value
' lines joined by ChrW(27), and its setter also drops variables absent from the new text.
Option Compare Text
Imports LiteDB
Imports Newtonsoft.Json

Public Class clsVariables
    ''' <summary>
    ''' Keys are lower-cased names, so "Total" and "TOTAL" share one entry, which keeps the Name it
    ''' was first added with.
    ''' </summary>
    Public Property Items As New System.Collections.Concurrent.ConcurrentDictionary(Of String, clsKeyValuePair)

    <JsonIgnore>
    <BsonIgnore>
    Public ReadOnly Property Count As Integer
        Get
            Return Items.Count
        End Get
    End Property

    <JsonIgnore>
    <BsonIgnore>
    Default Public ReadOnly Property VariableForName(Name As String) As clsKeyValuePair
        Get
            Try
                If Items.ContainsKey(Name.ToLower) Then
                    Dim NamedValue As clsKeyValuePair = Nothing
                    If Items.TryGetValue(Name.ToLower, NamedValue) Then
                        Return NamedValue
                    End If
                End If

                Return Nothing
            Catch
                Return Nothing
            End Try
        End Get
    End Property

    <JsonIgnore>
    <BsonIgnore>
    Public ReadOnly Property HasVariable(Name As String) As Boolean
        Get
            Try
                ' Unlike the indexer, RemoveEnclosings runs first, so both the bare and the
                ' enclosed form of a name report true.
                Name = Name.RemoveEnclosings
                If Items.ContainsKey(Name.ToLower) Then
                    Dim NamedValue As clsKeyValuePair = Nothing
                    If Items.TryGetValue(Name.ToLower, NamedValue) Then
                        Return True
                    End If
                End If

                Return False
            Catch
                Return False
            End Try
        End Get

    End Property

    Public Sub Clear()
        Items.Clear()
    End Sub

    Public ReadOnly Property NamesList(Optional IncludeEnclosings As Boolean = False) As List(Of String)
        Get
            Try
                Dim addString As String
                Dim tmpNames As New List(Of String)()
                ' Names come from the stored entries, are deduplicated as exact strings and
                ' sorted; with IncludeEnclosings each trimmed name is wrapped in
                ' ReplaceEncloseStart and ReplaceEncloseEnd.
                For Each item In Items
                    addString = item.Value.Name
                    If IncludeEnclosings Then addString = ReplaceEncloseStart & addString.Trim() & ReplaceEncloseEnd
                    If Not tmpNames.Contains(addString) Then
                        tmpNames.Add(addString)
                    End If
                Next

                tmpNames.Sort()
                Return tmpNames
            Catch
                SystemError("clsConstants.NamesList")
                Return New List(Of String)
            End Try

        End Get
    End Property
    Public Property Value(Name As String) As String
        Get
            Try
                Dim props As clsKeyValuePair = Nothing
                Name = Name.RemoveEnclosings

                ' A missing variable reads as an empty string, so callers cannot tell it apart
                ' from one set to "".
                If (Items.TryGetValue(Name.ToLower, props)) Then
                    Return props.Value
                End If

                Return ""
            Catch
                SystemError("clsVariables.Value.Get")
                Return ""
            End Try
        End Get
        Set
            Try
                ' Nothing is stored as an empty string; an existing entry keeps its original Name
                ' and only its value changes, otherwise a new entry is added under the lower-cased
                ' key.
                If value Is Nothing Then value = ""
                Name = Name.RemoveEnclosings

                Dim props As clsKeyValuePair = Nothing

                If (Items.TryGetValue(Name.ToLower, props)) Then
                    props.Value = value
                Else
                    props = New clsKeyValuePair
                    props.Name = Name
                    props.Value = value
                    Items.TryAdd(Name.ToLower, props)
                End If


            Catch
                SystemError("clsVariables.Value.Set")
            End Try
        End Set
    End Property

    Public ReadOnly Property ReplaceFieldValues(Data As String, Optional EncodeType As Integer = 0) As String
        Get
            Try
                If String.IsNullOrEmpty(Data) Then Return ""
                ' Empty input gives an empty string, and text that ContainsVariable rejects is
                ' returned untouched without scanning the variables.
                If Not Data.ContainsVariable Then Return Data

                For Each val As KeyValuePair(Of String, clsKeyValuePair) In Items

                    ' Each enclosed name is replaced by its value passed through
                    ' EncodeTo(EncodeType), and the loop stops once ContainsVariable finds no
                    ' marker left, so not every entry is always visited.
                    Data = Replace(Data, $"{ReplaceEncloseStart}{val.Value.Name}{ReplaceEncloseEnd}", val.Value.Value.EncodeTo(EncodeType))
                    If Not Data.ContainsVariable Then Return Data
                Next

                Return Data
            Catch
                SystemError("clsVariables.ReplaceFieldValues")
                Return Data
            End Try
        End Get
    End Property

    <JsonIgnore>
    <BsonIgnore>
    Public Property TableData() As String
        Get
            Try
                Dim sb As New Text.StringBuilder
                ' Entries are written in sorted key order, each via its own TableData and
                ' separated by ChrW(27), so two variables give item, separator, item, with no
                ' trailing separator.
                Dim keys As New List(Of String)
                For Each pair In Items
                    keys.Add(pair.Key)
                Next
                keys.Sort()

                Dim item As clsKeyValuePair
                For Each key In keys

                    item = VariableForName(key)
                    If item IsNot Nothing Then
                        If sb.Length > 0 Then
                            sb.Append(ChrW(27))
                        End If
                        sb.Append(item.TableData)
                    End If
                Next

                Return sb.ToString
            Catch
                SystemError("clsVariables.TableData")
                Return ""
            End Try

        End Get
        Set(value As String)
            Try
                ' Each ChrW(27)-separated line is split at its first tab. The trimmed text before
                ' the tab, after RemoveEnclosings, is the name; lines with no tab or an empty name
                ' are skipped. The rest is the value, with further tabs turned into two spaces and
                ' then trimmed, so "Total<tab>1<tab>2" sets Total to "1  2".
                Dim lines As List(Of String) = value.Split(ChrW(27)).ToList
                Dim addName As String
                Dim addValue As String
                Dim props As clsKeyValuePair
                Dim seenIt As New List(Of String)
                For Each line In lines
                    If line.Length > 0 Then
                        Dim pos As Integer = line.IndexOf(vbTab)
                        If pos <> -1 Then
                            addName = line.Substring(0, pos).Trim
                            addName = addName.RemoveEnclosings
                            If addName.Length > 0 Then
                                addValue = line.Substring(pos + 1).Replace(vbTab, "  ").Trim
                                props = VariableForName(addName)
                                If props IsNot Nothing Then
                                    props.Value = addValue
                                Else
                                    props = New clsKeyValuePair
                                    props.Name = addName
                                    props.Value = addValue
                                    Items.TryAdd(addName.ToLower, props)
                                End If
                                If Not seenIt.Contains(addName.ToLower) Then seenIt.Add(addName.ToLower)
                            End If
                        End If
                    End If
                Next

                'Remove entries that may have been deleted
                Dim toRemove As New List(Of String)
                ' Any variable whose key was not seen in the new text is removed, so assigning
                ' TableData replaces the whole set and an empty string clears it.
                For Each pair In Items
                    If Not seenIt.Contains(pair.Key) Then
                        toRemove.Add(pair.Key)
                    End If
                Next
                props = Nothing
                For Each remove In toRemove
                    Items.TryRemove(remove, props)
                Next
            Catch
                SystemError("clsVariables.TableData.Set")
            End Try
        End Set
    End Property


End Class
