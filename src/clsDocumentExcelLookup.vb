' Looks up values in an Excel workbook and returns each one paired with the variable it is
' assigned to, plus a log of what was read and what failed. The lookup property loads the workbook
' once and caches each sheet with its used row and column counts. It then walks the rows of the
' settings' field-assignment table; each row names a sheet, a cell, range or named range, and a
' variable. Ranges are turned into CSV text by GetRangeCSV, and single cells become text through
' CellValue. Errors that stop the whole lookup go into ErrorMessage, while per-row failures are
' logged and the loop carries on.
Imports System.Text

Public Class clsDocumentExcelLookupResults
    Public Property Log As List(Of String)
    Public Property Success As Boolean
    Public Property ErrorMessage As String = ""
    Public Property ReturnValues As List(Of clsKeyValuePair)
    Public Sub New()
        Log = New List(Of String)
        ReturnValues = New List(Of clsKeyValuePair)
    End Sub
    ''' <summary>
    ''' The "Error:" prefix is the marker ResultsPreview filters on, so messages logged with IsError
    ''' set are the only log lines that appear in the preview.
    ''' </summary>
    Public Sub AddLog(ByVal Message As String, Optional ByVal IsError As Boolean = False)
        If IsError Then
            Message = String.Format("Error:{0}", Message)
        End If
        Log.Add(Message)
    End Sub
    ''' <summary>
    ''' Builds the preview as one line per returned value, in assignment order, followed by the
    ''' error lines from the log; any exception gives an empty string instead.
    ''' </summary>
    Public ReadOnly Property ResultsPreview As String
        Get
            Try
                Dim oSB As New StringBuilder
                For Each oRes In ReturnValues
                    oSB.AppendLine(oRes.Value)
                Next
                For Each sLine As String In Log
                    If sLine.StartsWith("Error:") Then
                        oSB.AppendLine(sLine)
                    End If
                Next
                Return oSB.ToString
            Catch
                Return ""
            End Try
        End Get
    End Property
End Class


Public Class clsDocumentExcelLookup
    ''' <summary>
    ''' Caches each worksheet with its used-column count and its row count, so every assignment row
    ''' can reuse them for the {last} substitution and for clipping ranges without recalculating.
    ''' </summary>
    Private Class clsExcelSheetHolder
        Public Property Sheet As GemBox.Spreadsheet.ExcelWorksheet
        Public Property MaxCols As Integer
        Public Property MaxRows As Integer
    End Class
    ''' <summary>
    ''' Returns a results object in every case: file, load and unexpected errors set ErrorMessage
    ''' and return early, while per-row problems only add log entries.
    ''' </summary>
    Default Public ReadOnly Property Lookup(ByVal Settings As clsActionExcelLookup) As clsDocumentExcelLookupResults
        Get
            Dim oRes As New clsDocumentExcelLookupResults()
            Try
                Dim sFileName As String = PrepareFileName(Settings.ExcelFile, "_", False, False)
                If sFileName.Length = 0 Then
                    oRes.ErrorMessage = "Cannot lookup from Excel. No Excel file specified."
                    Return oRes
                Else
                    ' A name with no extension is treated as .xlsx, so "Prices" is looked up as
                    ' "Prices.xlsx".
                    If FileNameExtension(sFileName).Length = 0 Then
                        sFileName &= ".xlsx"
                    End If
                End If
                If Not CheckFileExists(sFileName) Then
                    oRes.ErrorMessage = String.Format("Cannot lookup from Excel. File {0} does not exist or access is denied.", sFileName)
                    Return oRes
                End If
                GemBox.Spreadsheet.SpreadsheetInfo.SetLicense("YOUR-GEMBOX-SPREADSHEET-LICENSE-KEY")
                Dim sFileOnly As String = NameFromPath(sFileName)
                Dim oDoc As GemBox.Spreadsheet.ExcelFile = Nothing
                Dim oSheet As GemBox.Spreadsheet.ExcelWorksheet = Nothing
                Try
                    ' Only an extension equal to "xlsx" or "xls" passes the settings password; any
                    ' other value, including different casing, goes to the default loader without
                    ' a password.
                    Select Case FileNameExtension(sFileName)
                        Case "xlsx"
                            oDoc = GemBox.Spreadsheet.ExcelFile.Load(sFileName, New GemBox.Spreadsheet.XlsxLoadOptions With {.Password = Settings.Password})
                        Case "xls"
                            oDoc = GemBox.Spreadsheet.ExcelFile.Load(sFileName, New GemBox.Spreadsheet.XlsLoadOptions With {.Password = Settings.Password})
                        Case Else
                            oDoc = GemBox.Spreadsheet.ExcelFile.Load(sFileName)
                    End Select
                Catch
                    oRes.ErrorMessage = String.Format("Could not read Excel file {0}: {1}", sFileName, Err.Description)
                    Return oRes
                End Try
                If oDoc Is Nothing Then
                    oRes.ErrorMessage = String.Format("Error:Could not read Excel file {0}", sFileName)
                    Return oRes
                End If
                Dim oExcelSheets As New Dictionary(Of String, clsExcelSheetHolder)
                ' A workbook with no worksheets makes FirstOrDefault return Nothing, so reading
                ' Name throws and the outer Catch reports the error.
                Dim sFirstSheet As String = oDoc.Worksheets.FirstOrDefault.Name
                Dim oCurrentSheet As clsExcelSheetHolder = Nothing
                For Each oSheet In oDoc.Worksheets
                    oCurrentSheet = New clsExcelSheetHolder
                    oCurrentSheet.Sheet = oSheet
                    oCurrentSheet.MaxCols = oSheet.CalculateMaxUsedColumns()
                    oCurrentSheet.MaxRows = oSheet.Rows.Count
                    ' Keys use the dictionary's default case-sensitive comparer, so a sheet named
                    ' in the assignments must match the worksheet name's case exactly.
                    oExcelSheets.Add(oSheet.Name, oCurrentSheet)
                Next
                Dim oTable As New clsTableData("", "")
                Dim sLookupSheet As String
                Dim sLookupCellRange As String
                Dim sAssignmentVariable As String
                Dim sReturnStringResult As String = ""
                ' Each row of FieldAssignments is read as three columns: sheet name, cell or range
                ' reference, and the variable that receives the value.
                oTable.FormatString = "Sheet|Cell|Assign"
                oTable.TableString = Settings.FieldAssignments
                For i As Integer = 0 To oTable.RowCount - 1
                    sLookupSheet = oTable.RowColString(i, 0)
                    sLookupCellRange = oTable.RowColString(i, 1)
                    sAssignmentVariable = oTable.RowColString(i, 2)
                    sReturnStringResult = ""
                    ' A blank sheet column falls back to the workbook's first worksheet.
                    If sLookupSheet.Trim.Length = 0 Then
                        sLookupSheet = sFirstSheet
                    End If
                    ' When the sheet is not found, an error is logged and no return value is
                    ' added, so ReturnValues can hold fewer entries than there are assignment
                    ' rows.
                    If oExcelSheets.TryGetValue(sLookupSheet, oCurrentSheet) Then
                        oSheet = oCurrentSheet.Sheet
                        If oSheet IsNot Nothing Then
                            Dim bIsNamedRange As Boolean = False
                            oRes.AddLog(String.Format("Excel lookup from {0} {1} {2}", sFileOnly, sLookupSheet, sLookupCellRange))
                            If sLookupCellRange.Contains(":") Then
                                'Range
                                Try
                                    ' "{last}" is replaced, in any casing, by the sheet's row
                                    ' count; with 10 rows, "A2:C{last}" becomes "A2:C10".
                                    sLookupCellRange = sLookupCellRange.ReplaceCaseInsensitive("{last}", oCurrentSheet.MaxRows.ToString)
                                    Dim oRange As GemBox.Spreadsheet.CellRange = oSheet.Cells.GetSubrange(sLookupCellRange)
                                    If oRange IsNot Nothing Then
                                        sReturnStringResult = GetRangeCSV(oRange, oCurrentSheet.MaxRows, oCurrentSheet.MaxCols, Settings.CompressCSV)
                                        ' Success is set by any row that succeeds and is never
                                        ' reset, so it can be True even when other rows failed.
                                        oRes.Success = True
                                    End If
                                Catch
                                    oRes.AddLog(String.Format("Excel lookup failed. Could not find range {0}", sLookupCellRange), True)
                                End Try
                            Else
                                'Named range?
                                For Each oNamedRange As GemBox.Spreadsheet.NamedRange In oSheet.NamedRanges
                                    If oNamedRange.Name.ToLower = sLookupCellRange.ToLower Then
                                        sReturnStringResult = GetRangeCSV(oNamedRange.Range, oCurrentSheet.MaxRows, oCurrentSheet.MaxCols, Settings.CompressCSV)
                                        oRes.Success = True
                                        bIsNamedRange = True
                                        Exit For
                                    End If
                                Next
                                If Not bIsNamedRange Then
                                    Try
                                        sReturnStringResult = CellValue(oSheet.Cells(sLookupCellRange))
                                        oRes.Success = True
                                    Catch
                                        oRes.AddLog(String.Format("Excel lookup failed. Could not find cell {0}", sLookupCellRange), True)
                                    End Try
                                End If
                            End If
                            ' A value is added for every row whose sheet was found, including
                            ' failed lookups, which return an empty string.
                            oRes.ReturnValues.Add(New clsKeyValuePair(sAssignmentVariable, sReturnStringResult))
                        End If
                    Else
                        oRes.AddLog(String.Format("Excel lookup failed. No Worksheet {0}", sLookupSheet), True)
                    End If
                Next
                oExcelSheets.Clear()
                oExcelSheets = Nothing
                oDoc = Nothing
            Catch
                oRes.ErrorMessage = Err.Description
            End Try
            Return oRes
        End Get
    End Property
    ''' <summary>
    ''' Turns a cell range into CSV text, limited to the sheet's used rows and columns; when
    ''' Compress is set, rows and columns with no content are removed first.
    ''' </summary>
    Private Function GetRangeCSV(ByVal Range As GemBox.Spreadsheet.CellRange, ByVal MaxRows As Integer, ByVal MaxCols As Integer, ByVal Compress As Boolean) As String
        Try
            If Range Is Nothing Then Return ""
            If Range.Count = 0 Then Return ""
            ' A one-cell range returns its plain value without any CSV quoting.
            If Range.Count = 1 Then
                Return CellValue(Range(0, 0))
            End If
            Dim i As Integer
            Dim oCell As GemBox.Spreadsheet.ExcelCell
            Dim sCellValue As String
            Dim iCol As Integer
            Dim iRow As Integer
            Dim iMaxRow As Integer = Range.LastRowIndex
            Dim iMaxCol As Integer = Range.LastColumnIndex
            Dim bIsEmptyCol As Boolean
            Dim lIsEmptyRows As New List(Of Integer)
            Dim oIsEmptyCols As New Dictionary(Of Integer, Boolean)
            Dim oCSV As New Chilkat.Csv
            oCSV.HasColumnNames = False
            oCSV.AutoTrim = True

            ' Clipping keeps whole-column ranges from running past used data; with MaxRows 10, a
            ' range ending at row 1000 stops at index 9.
            If iMaxRow > MaxRows - 1 Then iMaxRow = MaxRows - 1
            If iMaxCol > MaxCols - 1 Then iMaxCol = MaxCols - 1

            For iRow = Range.FirstRowIndex To iMaxRow
                bIsEmptyCol = True
                For iCol = Range.FirstColumnIndex To iMaxCol
                    ' The CSV is indexed relative to the range, so the range's first cell is CSV
                    ' row 0, column 0.
                    i = iRow - Range.FirstRowIndex
                    Dim iColTrimmed As Integer = iCol - Range.FirstColumnIndex
                    oCell = Range(i, iColTrimmed)
                    If oCell IsNot Nothing Then
                        sCellValue = CellValue(oCell)
                        ' oIsEmptyCols actually collects the relative indexes of columns that have
                        ' at least one non-empty value, while bIsEmptyCol stays True only if the
                        ' whole row is empty.
                        If Compress Then
                            If Not String.IsNullOrEmpty(sCellValue) Then
                                bIsEmptyCol = False
                                If Not oIsEmptyCols.ContainsKey(iColTrimmed) Then oIsEmptyCols.Add(iColTrimmed, True)
                            End If
                        End If
                        oCSV.SetCell(i, iColTrimmed, sCellValue)
                    End If
                Next
                If Compress Then
                    If bIsEmptyCol Then
                        lIsEmptyRows.Add(i)
                    End If
                End If
            Next
            If Compress Then
                If lIsEmptyRows.Count > 0 Then
                    ' Empty rows were recorded in ascending order, so deleting from the end keeps
                    ' the remaining indexes valid.
                    For iRow = lIsEmptyRows.Count - 1 To 0 Step -1
                        oCSV.DeleteRow(lIsEmptyRows(iRow))
                    Next
                End If
                ' lRowsWithContent holds the columns missing from oIsEmptyCols, which are the
                ' columns without any content, and these are the ones deleted.
                Dim lRowsWithContent As New List(Of Integer)
                For iCol = 0 To oCSV.NumColumns - 1
                    If Not oIsEmptyCols.ContainsKey(iCol) Then
                        lRowsWithContent.Add(iCol)
                    End If
                Next
                If lRowsWithContent.Count > 0 Then
                    lRowsWithContent.Sort()
                    ' Columns are deleted from the highest index down for the same reason, and the
                    ' row deletions above do not shift column indexes.
                    For iCol = lRowsWithContent.Count - 1 To 0 Step -1
                        oCSV.DeleteColumn(lRowsWithContent(iCol))
                    Next
                End If
            End If
            ' Trim removes the line break that follows the last CSV row.
            Return oCSV.SaveToString.Trim
        Catch
            Return ""
        End Try
    End Function
    ''' <summary>
    ''' Converts one cell's value to text by its value type; empty, unknown and any other types, as
    ''' well as any exception, all give an empty string.
    ''' </summary>
    Private Function CellValue(ByVal ThisCell As GemBox.Spreadsheet.ExcelCell) As String
        Try
            Select Case ThisCell.ValueType
                Case GemBox.Spreadsheet.CellValueType.Bool
                    Return ThisCell.BoolValue.ToString
                Case GemBox.Spreadsheet.CellValueType.Int
                    Return ThisCell.IntValue.ToString
                Case GemBox.Spreadsheet.CellValueType.Double
                    Return ThisCell.DoubleValue.ToString
                Case GemBox.Spreadsheet.CellValueType.DateTime
                    Dim o As Date = ThisCell.DateTimeValue
                    ' A time part that is not exactly midnight selects the date-and-time format,
                    ' and a midnight value is written as a date only.
                    If o.Hour > 0 Or o.Minute > 0 Or o.Second > 0 Then
                        Return o.DateAndTimeStringSQLFormat()
                    Else
                        Return o.DateStringSQLFormat()
                    End If
                Case GemBox.Spreadsheet.CellValueType.Null
                    Return ""
                Case GemBox.Spreadsheet.CellValueType.Unknown
                    Return ""
                Case GemBox.Spreadsheet.CellValueType.String
                    Return ThisCell.StringValue
                Case Else
                    Return ""
            End Select
        Catch
            Return ""
        End Try
    End Function
End Class
