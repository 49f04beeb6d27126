' Stand-in for Chilkat's Csv (Chilkat .NET is not served here): a grid of text cells read from and written
' to CSV text. Fields holding the delimiter, a double quote or a line break are quoted, quotes doubled.
' With HasColumnNames the first record holds the column names and rows count from the record after it.
' Missing cells read as "".

Namespace Chilkat

    Public Class Csv
        Private ReadOnly Names As New List(Of String)
        Private ReadOnly Rows As New List(Of List(Of String))

        Public Property HasColumnNames As Boolean = False
        ''' <summary>Trims whitespace from both ends of the cells and names read back.</summary>
        Public Property AutoTrim As Boolean = False
        ''' <summary>CRLF record ends when saving; LF when False.</summary>
        Public Property Crlf As Boolean = True
        Public Property Delimiter As String = ","

        Private ReadOnly Property DelimChar As Char
            Get
                Return If(String.IsNullOrEmpty(Delimiter), ","c, Delimiter(0))
            End Get
        End Property

        Public ReadOnly Property NumRows As Integer
            Get
                Return Rows.Count
            End Get
        End Property

        ''' <summary>The number of columns of the first record: the names when there are any, else row 0.</summary>
        Public ReadOnly Property NumColumns As Integer
            Get
                If HasColumnNames AndAlso Names.Count > 0 Then Return Names.Count
                Return If(Rows.Count > 0, Rows(0).Count, 0)
            End Get
        End Property

        Public Function GetNumCols(Row As Integer) As Integer
            If Row < 0 OrElse Row >= Rows.Count Then Return -1
            Return Rows(Row).Count
        End Function

        Private Function Read(Value As String) As String
            If Value Is Nothing Then Return ""
            Return If(AutoTrim, Value.Trim, Value)
        End Function

        Public Function GetCell(Row As Integer, Col As Integer) As String
            If Row < 0 OrElse Row >= Rows.Count OrElse Col < 0 OrElse Col >= Rows(Row).Count Then Return ""
            Return Read(Rows(Row)(Col))
        End Function

        Public Function SetCell(Row As Integer, Col As Integer, Content As String) As Boolean
            If Row < 0 OrElse Col < 0 Then Return False
            Do While Rows.Count <= Row
                Rows.Add(New List(Of String))
            Loop
            Dim r As List(Of String) = Rows(Row)
            Do While r.Count <= Col
                r.Add("")
            Loop
            r(Col) = If(Content, "")
            Return True
        End Function

        Public Function GetColumnName(Index As Integer) As String
            If Index < 0 OrElse Index >= Names.Count Then Return ""
            Return Read(Names(Index))
        End Function

        Public Function SetColumnName(Index As Integer, ColumnName As String) As Boolean
            If Index < 0 Then Return False
            Do While Names.Count <= Index
                Names.Add("")
            Loop
            Names(Index) = If(ColumnName, "")
            Return True
        End Function

        Public Function DeleteRow(Index As Integer) As Boolean
            If Index < 0 OrElse Index >= Rows.Count Then Return False
            Rows.RemoveAt(Index)
            Return True
        End Function

        Public Function DeleteColumn(Index As Integer) As Boolean
            If Index < 0 Then Return False
            Dim found As Boolean
            If Index < Names.Count Then Names.RemoveAt(Index) : found = True
            For Each r As List(Of String) In Rows
                If Index < r.Count Then r.RemoveAt(Index) : found = True
            Next
            Return found
        End Function

        ''' <summary>Replaces the content with the records of the text. Empty records are skipped.</summary>
        Public Function LoadFromString(CsvData As String) As Boolean
            If CsvData Is Nothing Then Return False
            Names.Clear()
            Rows.Clear()
            Dim d As Char = DelimChar
            Dim records As New List(Of List(Of String))
            Dim record As New List(Of String)
            Dim field As New System.Text.StringBuilder
            Dim inQuotes As Boolean
            Dim fieldStarted As Boolean
            Dim i As Integer = 0
            Dim n As Integer = CsvData.Length
            Do While i < n
                Dim c As Char = CsvData(i)
                If inQuotes Then
                    If c = """"c Then
                        If i + 1 < n AndAlso CsvData(i + 1) = """"c Then
                            field.Append(""""c)
                            i += 1
                        Else
                            inQuotes = False
                        End If
                    Else
                        field.Append(c)
                    End If
                ElseIf c = """"c AndAlso field.ToString.Trim.Length = 0 Then
                    ' A quote opening the field (spaces before it are dropped) starts quoted text.
                    field.Clear()
                    inQuotes = True
                    fieldStarted = True
                ElseIf c = d Then
                    record.Add(field.ToString)
                    field.Clear()
                    fieldStarted = True
                ElseIf c = ControlChars.Cr OrElse c = ControlChars.Lf Then
                    If c = ControlChars.Cr AndAlso i + 1 < n AndAlso CsvData(i + 1) = ControlChars.Lf Then i += 1
                    If fieldStarted OrElse field.Length > 0 Then
                        record.Add(field.ToString)
                        records.Add(record)
                    End If
                    record = New List(Of String)
                    field.Clear()
                    fieldStarted = False
                Else
                    field.Append(c)
                End If
                i += 1
            Loop
            If fieldStarted OrElse field.Length > 0 Then
                record.Add(field.ToString)
                records.Add(record)
            End If
            For Each r As List(Of String) In records
                If HasColumnNames AndAlso Names.Count = 0 AndAlso Rows.Count = 0 Then
                    Names.AddRange(r)
                Else
                    Rows.Add(r)
                End If
            Next
            Return True
        End Function

        Public Function SaveToString() As String
            Dim sb As New System.Text.StringBuilder
            Dim eol As String = If(Crlf, vbCrLf, vbLf)
            If HasColumnNames AndAlso Names.Count > 0 Then sb.Append(Record(Names)).Append(eol)
            For Each r As List(Of String) In Rows
                sb.Append(Record(r)).Append(eol)
            Next
            Return sb.ToString
        End Function

        Private Function Record(Fields As List(Of String)) As String
            Dim d As Char = DelimChar
            Dim parts As New List(Of String)
            For Each f As String In Fields
                If f.IndexOfAny({d, """"c, ControlChars.Cr, ControlChars.Lf}) <> -1 Then
                    parts.Add("""" & f.Replace("""", """""") & """")
                Else
                    parts.Add(f)
                End If
            Next
            Return String.Join(d, parts)
        End Function
    End Class

End Namespace
