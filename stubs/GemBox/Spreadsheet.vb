' Stand-in for GemBox.Spreadsheet (not served here): workbooks are read with ClosedXML (xlsx) and
' ExcelDataReader (xls, csv) into a plain cell model; saving writes the first worksheet as CSV or as
' an HTML table.
Imports System.IO
Imports System.Text
Imports ClosedXML.Excel
Imports ExcelDataReader

Namespace GemBox.Spreadsheet

    Public NotInheritable Class SpreadsheetInfo
        ''' <summary>Takes no key: the stand-in works the same without one.</summary>
        Public Shared Sub SetLicense(serialKey As String)
        End Sub
    End Class

    Public Enum CellValueType
        Null
        Int
        [Double]
        [String]
        Bool
        DateTime
        Unknown
    End Enum

    Public MustInherit Class LoadOptions
        Public Property Password As String
    End Class

    Public Class XlsxLoadOptions
        Inherits LoadOptions
    End Class

    Public Class XlsLoadOptions
        Inherits LoadOptions
    End Class

    Public MustInherit Class SaveOptions
        Public Shared ReadOnly Property CsvDefault As SaveOptions
            Get
                Return New CsvSaveOptions
            End Get
        End Property
    End Class

    Friend Class CsvSaveOptions
        Inherits SaveOptions
    End Class

    Public Class HtmlSaveOptions
        Inherits SaveOptions
        Public Property EmbedImages As Boolean
        Public Property WriteCellAddress As Boolean
        Public Property Encoding As Encoding = Encoding.UTF8
    End Class

    Public Class ExcelFile
        Public ReadOnly Property Worksheets As New List(Of ExcelWorksheet)

        Public Shared Function Load(path As String) As ExcelFile
            Using Stream As New FileStream(path, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
                Select Case IO.Path.GetExtension(path).ToLowerInvariant
                    Case ".xls"
                        Return Load(Stream, New XlsLoadOptions)
                    Case ".csv", ".txt"
                        Return LoadWithReader(ExcelReaderFactory.CreateCsvReader(Stream))
                    Case Else
                        Return Load(Stream, New XlsxLoadOptions)
                End Select
            End Using
        End Function

        Public Shared Function Load(path As String, options As LoadOptions) As ExcelFile
            Using Stream As New FileStream(path, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
                Return Load(Stream, options)
            End Using
        End Function

        Public Shared Function Load(stream As Stream, options As LoadOptions) As ExcelFile
            If TypeOf options Is XlsLoadOptions Then
                Dim Config As New ExcelReaderConfiguration With {.Password = options.Password}
                Return LoadWithReader(ExcelReaderFactory.CreateBinaryReader(stream, Config))
            End If
            Dim Result As New ExcelFile
            Using Book As New XLWorkbook(stream)
                For Each Sheet In Book.Worksheets
                    Dim NewSheet As New ExcelWorksheet(Sheet.Name)
                    For Each Cell In Sheet.CellsUsed()
                        Dim Value As Object = Nothing
                        Select Case Cell.DataType
                            Case XLDataType.Boolean
                                Value = Cell.GetBoolean()
                            Case XLDataType.Number
                                Value = Cell.GetDouble()
                            Case XLDataType.DateTime
                                Value = Cell.GetDateTime()
                            Case XLDataType.TimeSpan
                                Value = Cell.GetTimeSpan()
                            Case XLDataType.Text
                                Value = Cell.GetText()
                            Case XLDataType.Error
                                Value = Cell.Value.ToString()
                        End Select
                        NewSheet.SetValue(Cell.Address.RowNumber - 1, Cell.Address.ColumnNumber - 1, Value)
                    Next
                    Result.Worksheets.Add(NewSheet)
                Next
                ' Names are listed in the worksheet their cells are on, whether defined for the book
                ' or for the sheet.
                Dim Names As New List(Of IXLDefinedName)(Book.DefinedNames)
                For Each Sheet In Book.Worksheets
                    Names.AddRange(Sheet.DefinedNames)
                Next
                For Each Name In Names
                    For Each NameRange In Name.Ranges
                        Dim Target = Result.Worksheets.FirstOrDefault(Function(W) W.Name = NameRange.Worksheet.Name)
                        If Target Is Nothing Then Continue For
                        Dim First = NameRange.RangeAddress.FirstAddress
                        Dim Last = NameRange.RangeAddress.LastAddress
                        Target.NamedRanges.Add(New NamedRange(Name.Name, New CellRange(Target, First.RowNumber - 1, Last.RowNumber - 1, First.ColumnNumber - 1, Last.ColumnNumber - 1)))
                    Next
                Next
            End Using
            Return Result
        End Function

        Private Shared Function LoadWithReader(Reader As IExcelDataReader) As ExcelFile
            Dim Result As New ExcelFile
            Using Reader
                Do
                    Dim NewSheet As New ExcelWorksheet(Reader.Name)
                    Dim RowIndex As Integer = 0
                    While Reader.Read()
                        For ColumnIndex As Integer = 0 To Reader.FieldCount - 1
                            Dim Value As Object = Reader.GetValue(ColumnIndex)
                            If Value IsNot Nothing AndAlso Not (TypeOf Value Is String AndAlso CStr(Value).Length = 0) Then
                                NewSheet.SetValue(RowIndex, ColumnIndex, Value)
                            End If
                        Next
                        RowIndex += 1
                    End While
                    Result.Worksheets.Add(NewSheet)
                Loop While Reader.NextResult()
            End Using
            Return Result
        End Function

        Public Sub Save(stream As Stream, options As SaveOptions)
            Dim Sheet As ExcelWorksheet = Worksheets.FirstOrDefault
            Dim MaxRow As Integer = If(Sheet Is Nothing, 0, Sheet.Rows.Count)
            Dim MaxCol As Integer = If(Sheet Is Nothing, 0, Sheet.CalculateMaxUsedColumns)
            Dim Output As New StringBuilder
            Dim OutEncoding As Encoding = New UTF8Encoding(False)
            If TypeOf options Is HtmlSaveOptions Then
                OutEncoding = DirectCast(options, HtmlSaveOptions).Encoding
                Output.Append("<!DOCTYPE html>").Append(vbCrLf).Append("<html><head><meta charset=""").Append(OutEncoding.WebName).Append("""></head><body><table>").Append(vbCrLf)
                For RowIndex As Integer = 0 To MaxRow - 1
                    Output.Append("<tr>")
                    For ColumnIndex As Integer = 0 To MaxCol - 1
                        Output.Append("<td>").Append(Net.WebUtility.HtmlEncode(Sheet.Cells(RowIndex, ColumnIndex).Text)).Append("</td>")
                    Next
                    Output.Append("</tr>").Append(vbCrLf)
                Next
                Output.Append("</table></body></html>")
            Else
                For RowIndex As Integer = 0 To MaxRow - 1
                    Dim Fields As New List(Of String)
                    For ColumnIndex As Integer = 0 To MaxCol - 1
                        Dim Text As String = Sheet.Cells(RowIndex, ColumnIndex).Text
                        If Text.IndexOfAny({","c, """"c, ControlChars.Cr, ControlChars.Lf}) >= 0 Then Text = """" & Text.Replace("""", """""") & """"
                        Fields.Add(Text)
                    Next
                    Output.Append(String.Join(",", Fields)).Append(vbCrLf)
                Next
            End If
            Dim Bytes = OutEncoding.GetBytes(Output.ToString)
            stream.Write(Bytes, 0, Bytes.Length)
        End Sub
    End Class

    Public Class ExcelWorksheet
        Friend ReadOnly Values As New Dictionary(Of Tuple(Of Integer, Integer), Object)
        Private LastRow As Integer = -1
        Private LastColumn As Integer = -1

        Friend Sub New(SheetName As String)
            Name = SheetName
            Rows = New ExcelRowCollection(Me)
            Cells = New CellRange(Me, 0, 1048575, 0, 16383)
        End Sub

        Public Property Name As String
        Public ReadOnly Property Rows As ExcelRowCollection
        Public ReadOnly Property Cells As CellRange
        Public ReadOnly Property NamedRanges As New List(Of NamedRange)

        ''' <summary>One more than the index of the last column holding a value.</summary>
        Public Function CalculateMaxUsedColumns() As Integer
            Return LastColumn + 1
        End Function

        Friend ReadOnly Property RowCount As Integer
            Get
                Return LastRow + 1
            End Get
        End Property

        Friend Sub SetValue(Row As Integer, Column As Integer, Value As Object)
            ' Whole numbers are held as Int, as the component does for numbers that fit.
            If TypeOf Value Is Double Then
                Dim Number As Double = CDbl(Value)
                If Number = Math.Floor(Number) AndAlso Number >= Integer.MinValue AndAlso Number <= Integer.MaxValue Then Value = CInt(Number)
            End If
            Values(Tuple.Create(Row, Column)) = Value
            LastRow = Math.Max(LastRow, Row)
            LastColumn = Math.Max(LastColumn, Column)
        End Sub
    End Class

    Public Class ExcelRowCollection
        Private ReadOnly Sheet As ExcelWorksheet
        Friend Sub New(Owner As ExcelWorksheet)
            Sheet = Owner
        End Sub
        Public ReadOnly Property Count As Integer
            Get
                Return Sheet.RowCount
            End Get
        End Property
        ''' <summary>Any row of the sheet, with or without cells; an index past the last possible row (1,048,576 rows) throws.</summary>
        Default Public ReadOnly Property Item(index As Integer) As ExcelRow
            Get
                If index < 0 OrElse index >= 1048576 Then Throw New ArgumentOutOfRangeException(NameOf(index))
                Return New ExcelRow(Sheet, index)
            End Get
        End Property
    End Class

    Public Class ExcelRow
        Private ReadOnly Sheet As ExcelWorksheet
        Private ReadOnly Index As Integer
        Friend Sub New(Owner As ExcelWorksheet, RowIndex As Integer)
            Sheet = Owner
            Index = RowIndex
        End Sub
        ''' <summary>The cells of this row that hold a value, left to right.</summary>
        Public ReadOnly Property AllocatedCells As List(Of ExcelCell)
            Get
                Return Sheet.Values.Keys.Where(Function(K) K.Item1 = Index).Select(Function(K) K.Item2).OrderBy(Function(C) C).Select(Function(C) New ExcelCell(Sheet, Index, C)).ToList
            End Get
        End Property
    End Class

    Public Class ExcelColumn
        Friend Sub New(ColumnIndex As Integer)
            Dim Letters As String = ""
            Dim N As Integer = ColumnIndex + 1
            While N > 0
                Letters = ChrW(AscW("A"c) + (N - 1) Mod 26) & Letters
                N = (N - 1) \ 26
            End While
            Name = Letters
        End Sub
        Public ReadOnly Property Name As String
    End Class

    Public Class ExcelCell
        Private ReadOnly Sheet As ExcelWorksheet
        Private ReadOnly RowIndex As Integer
        Private ReadOnly ColumnIndex As Integer
        Friend Sub New(Owner As ExcelWorksheet, Row As Integer, ColumnNumber As Integer)
            Sheet = Owner
            RowIndex = Row
            ColumnIndex = ColumnNumber
        End Sub
        Public ReadOnly Property Value As Object
            Get
                Dim Result As Object = Nothing
                Sheet.Values.TryGetValue(Tuple.Create(RowIndex, ColumnIndex), Result)
                Return Result
            End Get
        End Property
        Public ReadOnly Property ValueType As CellValueType
            Get
                Dim V = Value
                If V Is Nothing Then Return CellValueType.Null
                If TypeOf V Is Boolean Then Return CellValueType.Bool
                If TypeOf V Is Integer Then Return CellValueType.Int
                If TypeOf V Is Double Then Return CellValueType.Double
                If TypeOf V Is String Then Return CellValueType.String
                If TypeOf V Is Date Then Return CellValueType.DateTime
                Return CellValueType.Unknown
            End Get
        End Property
        Public ReadOnly Property BoolValue As Boolean
            Get
                Return CBool(Value)
            End Get
        End Property
        Public ReadOnly Property IntValue As Integer
            Get
                Return CInt(Value)
            End Get
        End Property
        Public ReadOnly Property DoubleValue As Double
            Get
                Return CDbl(Value)
            End Get
        End Property
        Public ReadOnly Property DateTimeValue As Date
            Get
                Return CDate(Value)
            End Get
        End Property
        Public ReadOnly Property StringValue As String
            Get
                Return CStr(Value)
            End Get
        End Property
        Public ReadOnly Property Column As ExcelColumn
            Get
                Return New ExcelColumn(ColumnIndex)
            End Get
        End Property
        Friend ReadOnly Property Text As String
            Get
                Dim V = Value
                If V Is Nothing Then Return ""
                Return V.ToString
            End Get
        End Property
    End Class

    Public Class CellRange
        Private ReadOnly Sheet As ExcelWorksheet
        Friend Sub New(Owner As ExcelWorksheet, FirstRow As Integer, LastRow As Integer, FirstColumn As Integer, LastColumn As Integer)
            Sheet = Owner
            FirstRowIndex = FirstRow
            LastRowIndex = LastRow
            FirstColumnIndex = FirstColumn
            LastColumnIndex = LastColumn
        End Sub
        Public ReadOnly Property FirstRowIndex As Integer
        Public ReadOnly Property LastRowIndex As Integer
        Public ReadOnly Property FirstColumnIndex As Integer
        Public ReadOnly Property LastColumnIndex As Integer
        Public ReadOnly Property Count As Integer
            Get
                Return (LastRowIndex - FirstRowIndex + 1) * (LastColumnIndex - FirstColumnIndex + 1)
            End Get
        End Property
        ''' <summary>A cell by row and column relative to the range's top left cell.</summary>
        Default Public ReadOnly Property Item(relativeRow As Integer, relativeColumn As Integer) As ExcelCell
            Get
                Return New ExcelCell(Sheet, FirstRowIndex + relativeRow, FirstColumnIndex + relativeColumn)
            End Get
        End Property
        ''' <summary>A cell by its A1-style name.</summary>
        Default Public ReadOnly Property Item(name As String) As ExcelCell
            Get
                Dim Position = ParseCellName(name)
                Return New ExcelCell(Sheet, Position.Item1, Position.Item2)
            End Get
        End Property
        ''' <summary>A range by A1-style names such as "B2:D10" (or one cell name).</summary>
        Public Function GetSubrange(name As String) As CellRange
            Dim Parts = name.Split(":"c)
            Dim First = ParseCellName(Parts(0))
            Dim Last = ParseCellName(Parts(Parts.Length - 1))
            Return New CellRange(Sheet, Math.Min(First.Item1, Last.Item1), Math.Max(First.Item1, Last.Item1), Math.Min(First.Item2, Last.Item2), Math.Max(First.Item2, Last.Item2))
        End Function

        Private Shared Function ParseCellName(name As String) As Tuple(Of Integer, Integer)
            Dim Match = RegularExpressions.Regex.Match(name.Trim.Replace("$", ""), "^([A-Za-z]{1,3})([0-9]{1,7})$")
            If Not Match.Success Then Throw New ArgumentException($"Invalid cell name '{name}'.")
            Dim Column As Integer = 0
            For Each Letter As Char In Match.Groups(1).Value.ToUpperInvariant
                Column = Column * 26 + (AscW(Letter) - AscW("A"c) + 1)
            Next
            Dim Row As Integer = Integer.Parse(Match.Groups(2).Value)
            If Row < 1 Then Throw New ArgumentException($"Invalid cell name '{name}'.")
            Return Tuple.Create(Row - 1, Column - 1)
        End Function
    End Class

    Public Class NamedRange
        Friend Sub New(RangeName As String, CellsRange As CellRange)
            Name = RangeName
            Range = CellsRange
        End Sub
        Public ReadOnly Property Name As String
        Public ReadOnly Property Range As CellRange
    End Class

End Namespace
