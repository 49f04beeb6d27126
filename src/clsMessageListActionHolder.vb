' Keeps an ordered list of strings with optional duplicate rejection, storing each value in an
' encoded form chosen by ValueType so that a plain string sort orders numbers or dates correctly.
' Values are encoded by FormattedValue on the way in and decoded by RawValue on the way out, and
' Search compares against the encoded form. Public positions start at 1 and are clamped by
' IndexNumber. Every operation catches its own errors, records the message in LastError and
' signals failure through its return value.
Imports System.Text
Imports System.Collections.Concurrent
Public Class clsMessageListActionHolder
    ''' <summary>
    ''' Set from Err.Description in each Catch and never cleared on success, so it holds the most
    ''' recent failure only.
    ''' </summary>
    Private strLastError As String = ""
    Public Sub New(WithType As Integer, IsUnique As Boolean)
        Unique = IsUnique
        ThisList = New List(Of String)
        ' When Unique is set, ThisDict holds exactly the encoded strings in ThisList. Both are
        ' public properties, so code that changes one directly must keep the other matching.
        ThisDict = New ConcurrentDictionary(Of String, Boolean)
        ValueType = WithType
    End Sub
    Public Property ThisList As List(Of String)
    Public Property ThisDict As ConcurrentDictionary(Of String, Boolean)
    Public Property ValueType As Integer
    Public Property Unique As Boolean 'whether list is unique
    ''' <summary>
    ''' Gives -1 only when ThisList is Nothing and reading it throws.
    ''' </summary>
    Public ReadOnly Property Count As Integer
        Get
            Try
                Return ThisList.Count
            Catch ex As Exception
                strLastError = Err.Description
                Return -1
            End Try
        End Get
    End Property
    ''' <summary>
    ''' Takes column 0 of every row. Uniqueness is checked on the encoded value, so with ValueType 1
    ''' the inputs "42" and " 42" encode to different strings and are both kept. A null WithValues
    ''' adds nothing and still returns True.
    ''' </summary>
    Public Function Append(WithValues As clsTableData) As Boolean
        Try
            If WithValues IsNot Nothing Then
                Dim MyValue As String
                For i As Integer = 0 To WithValues.RowCount - 1
                    MyValue = FormattedValue(WithValues.RowColString(i, 0))
                    If Unique = True Then
                        If ThisDict.ContainsKey(MyValue) = False Then
                            ThisDict.TryAdd(MyValue, True)
                            ThisList.Add(MyValue)
                        End If
                    Else
                        ThisList.Add(MyValue)
                    End If
                Next
            End If
            Return True
        Catch ex As Exception
            strLastError = Err.Description
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Each line from SplitToListCrLf is encoded and de-duplicated exactly as in Append.
    ''' </summary>
    Public Function AppendLines(Data As String) As Boolean
        Try
            Dim MyList As List(Of String) = Data.SplitToListCrLf
            Dim MyValue As String
            For Each DataValue In MyList
                MyValue = FormattedValue(DataValue)
                If Unique = True Then
                    If ThisDict.ContainsKey(MyValue) = False Then
                        ThisDict.TryAdd(MyValue, True)
                        ThisList.Add(MyValue)
                    End If
                Else
                    ThisList.Add(MyValue)
                End If
            Next
            Return True
        Catch ex As Exception
            strLastError = Err.Description
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Collects the whole batch first and inserts it with one InsertRange, so rows keep their
    ''' order. With Count 3, Index 2 inserts before the current second item, while Index 9 clamps to
    ''' position 2, which is before the last item and not after it. On an empty list IndexNumber
    ''' yields -1, and Math.Max turns that into 0.
    ''' </summary>
    Public Function Insert(WithValues As clsTableData, Index As Integer) As Boolean
        Try
            If WithValues IsNot Nothing Then
                Index = Math.Max(IndexNumber(Index), 0)
                Dim MyValue As String
                Dim MyList As New List(Of String)
                For i As Integer = 0 To WithValues.RowCount - 1
                    MyValue = FormattedValue(WithValues.RowColString(i, 0))
                    If Unique = True Then
                        If ThisDict.ContainsKey(MyValue) = False Then
                            ThisDict.TryAdd(MyValue, True)
                            MyList.Add(MyValue)
                        End If
                    Else
                        MyList.Add(MyValue)
                    End If
                Next
                ThisList.InsertRange(Index, MyList)
            End If
            Return True
        Catch ex As Exception
            strLastError = Err.Description
            Return False
        End Try
    End Function
    ''' <summary>
    ''' The dictionary entry is removed using the stored encoded string before that string leaves
    ''' the list. On an empty list the indexer throws, so the method returns False.
    ''' </summary>
    Public Function Delete(Index As Integer) As Boolean
        Try
            Index = IndexNumber(Index)
            If Unique = True Then
                Dim MyValue As Boolean
                ThisDict.TryRemove(ThisList(Index), MyValue)
            End If
            ThisList.RemoveAt(Index)
            Return True
        Catch ex As Exception
            strLastError = Err.Description
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Index 0 or below, or greater than Count, yields an empty string. Index equal to Count reads
    ''' the last item.
    ''' </summary>
    Public Function GetItem(Index As Integer) As String
        Try
            If Index < 0 Then Return ""
            If Index > Count Then Return ""
            Index = IndexNumber(Index)
            Dim MyItem As String = ThisList(Index)


            Return RawValue(MyItem)
        Catch ex As Exception
            strLastError = Err.Description
            Return ""
        End Try

    End Function
    ''' <summary>
    ''' Converts a 1-based position to a 0-based one and clamps it. With Count 4: 2 gives 1, 4 gives
    ''' 3, 9 gives 3, and 0 gives 0. With Count 0, any positive Index gives -1.
    ''' </summary>
    Private ReadOnly Property IndexNumber(Index As Integer) As Integer
        Get
            If Index <= 0 Then
                Return 0
            ElseIf Index >= Count Then
                Return Count - 1
            Else
                Return Index - 1
            End If
        End Get
    End Property
    ''' <summary>
    ''' Sorting works on the encoded strings. With ValueType 1, "9" is stored as "000000000009" plus
    ''' the tab and value, so it sorts before "10".
    ''' </summary>
    Public Function SortAsc() As Boolean
        Try
            ThisList.Sort()
            Return True

        Catch ex As Exception
            strLastError = Err.Description
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Sorts ascending, then reverses the list to get descending order.
    ''' </summary>
    Public Function SortDec() As Boolean
        Try
            ThisList.Sort()
            ThisList.Reverse()
            Return True
        Catch ex As Exception
            strLastError = Err.Description
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Returns the 1-based position of the first entry that matches after trimming and lowercasing.
    ''' It returns 0 both when nothing matches and when an error occurs.
    ''' </summary>
    Public Function Search(Value As String) As Integer
        Try
            Value = FormattedValue(Value.Trim.ToLower)
            Dim LineNum As Integer
            For Each LineValue In ThisList
                LineNum += 1
                If LineValue.Trim.ToLower = Value Then
                    Return LineNum
                End If
            Next
            Return 0
        Catch ex As Exception
            strLastError = Err.Description
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' Returns decoded values in list order, or Nothing on error.
    ''' </summary>
    Public Function GetAll() As List(Of String)
        Try
            Dim MyList As New List(Of String)
            For i As Integer = 0 To ThisList.Count - 1
                MyList.Add(RawValue(ThisList.Item(i)))
            Next
            Return MyList
        Catch ex As Exception
            strLastError = Err.Description
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' AppendLine adds a line break after every value, including the last one.
    ''' </summary>
    Public Function GetAllAsString() As String
        Try
            Dim StrOut As New StringBuilder
            For i As Integer = 0 To ThisList.Count - 1
                StrOut.AppendLine(RawValue(ThisList.Item(i)))
            Next
            Return StrOut.ToString
        Catch ex As Exception
            strLastError = Err.Description
            Return ""
        End Try
    End Function
    ''' <summary>
    ''' Clearing the dictionary as well stops values that were removed here from blocking later
    ''' unique appends.
    ''' </summary>
    Public Sub Clear()
        Try
            ThisList.Clear()
            If ThisDict IsNot Nothing Then ThisDict.Clear()

        Catch
        End Try

    End Sub
    'helper functions
    Public ReadOnly Property LastError As String
        Get
            Return strLastError
        End Get
    End Property
    ''' <summary>
    ''' Null becomes an empty string first. ValueType 1 prefixes the trimmed value left-padded with
    ''' zeros to 12 characters, so "42" is stored as "000000000042", a tab, then "42". ValueType 2
    ''' prefixes the date parsed by DateFromString and formatted by DateAndTimeStringSQLFormat. Any
    ''' other type stores the value unchanged.
    ''' </summary>
    Private Function FormattedValue(Value As String) As String
        Try
            If String.IsNullOrEmpty(Value) = True Then Value = ""
            Select Case ValueType
                Case 1
                    Dim strSortKey As String = Value.Trim.PadLeft(12, "0"c)
                    Return $"{strSortKey}{vbTab}{Value}"
                Case 2
                    Return $"{ExtensionMethods.DateFromString(Value).DateAndTimeStringSQLFormat}{vbTab}{Value}"
                Case Else
                    Return Value
            End Select

        Catch ex As Exception
            strLastError = Err.Description
            Return ""
        End Try
    End Function
    ''' <summary>
    ''' For types 1 and 2, the stored text is passed through TrimAfter with the tab separator that
    ''' FormattedValue inserted. Other types are returned as stored.
    ''' </summary>
    Private Function RawValue(Value As String) As String
        Try
            If String.IsNullOrEmpty(Value) = True Then Return ""
            Select Case ValueType
                Case 1, 2
                    Return Value.TrimAfter(vbTab)
                Case Else
                    Return Value
            End Select

        Catch ex As Exception
            strLastError = Err.Description
            Return ""
        End Try
    End Function
End Class
