''' <summary>
''' Reads one row of a worksheet and returns, for each cell in it, a column name, the cell's value
''' type name and its value as text. The sheet is chosen by name or by 1-based position, or the
''' first sheet is used when no name is given. With a HeaderRow, the first row from there on that
''' has cells provides the column names, and the next row with cells supplies the data. Without one,
''' names come from the Excel column letters, and CellNames can limit which columns are returned.
''' </summary>
Public Class clsDocumentExcelReadColumns
    Default Public ReadOnly Property ReadColumns(ByVal FilePath As String, ByVal WorkSheetName As String, Optional ByVal HeaderRow As Integer = 0, Optional ByVal ReadFromCells As Boolean = False, Optional ByVal CellNames As List(Of String) = Nothing) As List(Of Tuple(Of String, String, String))
        Get
            'Header row is first line of headings (Start at Row 1 - don't set as "0" unless first line is a data row)
            'Returns Column name, Type, First Data row
            Try
                Dim oRes As New List(Of Tuple(Of String, String, String))
                GemBox.Spreadsheet.SpreadsheetInfo.SetLicense("YOUR-GEMBOX-SPREADSHEET-LICENSE-KEY")
                Dim oDoc As GemBox.Spreadsheet.ExcelFile = Nothing
                Try
                    oDoc = GemBox.Spreadsheet.ExcelFile.Load(FilePath)
                Catch
                    ' A load failure returns a one-item list tagged "Error" carrying the message,
                    ' while other failures below return Nothing.
                    oRes.Add(New Tuple(Of String, String, String)("Error", String.Format("Cannot read excel file {0}: {1}", FilePath, Err.Description), ""))
                    Return oRes
                End Try
                Dim oSheet As GemBox.Spreadsheet.ExcelWorksheet = Nothing
                Dim nCurrentSheet As Integer
                If oDoc Is Nothing Then Return Nothing
                If WorkSheetName.Length > 0 Then
                    For Each oThisSheet As GemBox.Spreadsheet.ExcelWorksheet In oDoc.Worksheets
                        nCurrentSheet += 1
                        If BlankStringIfNull(oThisSheet.Name).ToLower.Trim = WorkSheetName.ToLower.Trim Then
                            oSheet = oThisSheet
                            Exit For
                        ElseIf IsNumeric(WorkSheetName) Then
                            If IntFromString(WorkSheetName) = nCurrentSheet Then
                                oSheet = oThisSheet
                                Exit For
                            End If
                        End If
                    Next
                    If oSheet Is Nothing Then Return Nothing
                Else
                    oSheet = oDoc.Worksheets.FirstOrDefault
                    If oSheet Is Nothing Then Return Nothing
                End If

                Dim iMaxColumns As Integer = oSheet.CalculateMaxUsedColumns()
                Dim iMaxRows As Integer = oSheet.Rows.Count
                Dim oRow As GemBox.Spreadsheet.ExcelRow = Nothing
                Dim oCell As GemBox.Spreadsheet.ExcelCell = Nothing
                Dim nRow As Integer
                Dim nColumnsFound As Integer
                Dim sColumn As String
                Dim lHeadings As List(Of String)
                Dim sColumnValue As String

                ' The names are normalized in the caller's own list: lower-cased, and plain
                ' numbers turned into "Column" names, so "3" becomes "Column3".
                If ReadFromCells And CellNames IsNot Nothing Then 'Make sure cell names are known by Row# 
                    For nHead As Integer = 0 To CellNames.Count - 1
                        Dim sHead As String = CellNames(nHead).Trim.ToLower
                        If IsNumeric(sHead) Then
                            sHead = String.Format("Column{0}", sHead.Trim)
                        End If
                        CellNames(nHead) = sHead
                    Next
                End If

                lHeadings = New List(Of String)
                If oSheet.Rows.Count > 0 Then 'Add data processing
                    If HeaderRow > 0 Then
                        'Columns From Text (HeaderRows > 0)
                        nRow = HeaderRow - 1
                        Do
                            oRow = oSheet.Rows(nRow)
                            ' A heading row must have at least one allocated cell and no more than
                            ' the sheet's used-column count.
                            If oRow IsNot Nothing AndAlso oRow.AllocatedCells IsNot Nothing AndAlso (oRow.AllocatedCells.Count <= iMaxColumns And oRow.AllocatedCells.Count > 0) Then
                                For Each oCell In oRow.AllocatedCells
                                    nColumnsFound += 1
                                    sColumn = BlankStringIfNull(If(oCell.Value Is Nothing, "", oCell.Value.ToString)).Trim
                                    ' Spaces become underscores, so "Unit Price" yields the name
                                    ' "Unit_Price".
                                    sColumn = sColumn.Replace(" ", "_")
                                    lHeadings.Add(sColumn)
                                Next
                            End If
                            nRow += 1
                        Loop While nColumnsFound <= 0 AndAlso nRow < iMaxRows
                    End If
                    ' The counter must restart at zero, because the heading loop already counted
                    ' cells; without the reset, heading lookups would be offset and the data loop
                    ' would stop after one row.
                    nColumnsFound = 0
                    Do
                        oRow = oSheet.Rows(nRow)
                        If oRow IsNot Nothing AndAlso oRow.AllocatedCells IsNot Nothing AndAlso oRow.AllocatedCells.Count > 0 Then
                            For Each oCell In oRow.AllocatedCells
                                If oCell.Value IsNot Nothing Then
                                    sColumnValue = oCell.Value.ToString
                                Else
                                    sColumnValue = ""
                                End If
                                nColumnsFound += 1
                                ' Headings are matched by the cell's position in the row, not by
                                ' its column letter; past the last heading, the name becomes
                                ' "Column" plus the column name, such as "ColumnC", or "Column"
                                ' plus the position.
                                If lHeadings.Count >= nColumnsFound Then
                                    sColumn = lHeadings(nColumnsFound - 1) ' Default header row if set
                                ElseIf Not String.IsNullOrEmpty(oCell.Column.Name) Then
                                    sColumn = String.Format("Column{0}", oCell.Column.Name.Trim)
                                Else
                                    sColumn = ""
                                End If
                                If sColumn.Length = 0 Then
                                    sColumn = String.Format("Column{0}", nColumnsFound)
                                End If
                                If ReadFromCells AndAlso CellNames IsNot Nothing Then
                                    ' Cells are counted even when filtered out, so a data row
                                    ' whose names all miss CellNames still ends the loop and the
                                    ' result is an empty list.
                                    If CellNames.Contains(sColumn.ToLower) Then
                                        'Add column name or use default sequential 
                                        oRes.Add(New Tuple(Of String, String, String)(sColumn, oCell.ValueType.ToString, sColumnValue))
                                    End If
                                Else
                                    oRes.Add(New Tuple(Of String, String, String)(sColumn, oCell.ValueType.ToString, sColumnValue))
                                End If
                            Next
                        End If
                        nRow += 1
                    Loop While nColumnsFound <= 0 AndAlso nRow < iMaxRows
                    ' No heading or data row before the last used row gives Nothing.
                    If nColumnsFound <= 0 Then Return Nothing
                End If
                Return oRes
            Catch
                Return Nothing
            End Try
        End Get
    End Property
End Class
