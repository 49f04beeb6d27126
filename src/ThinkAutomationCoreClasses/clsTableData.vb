' Stores a table of string values as a list of row objects, with a column layout parsed from a
' pipe-separated format string and a name-to-column dictionary built alongside it. Text moves in
' and out through delimited strings: the whole table, one row or one column can be read or
' written, and every write goes through RowColString, which creates missing rows on demand. New
' rows take the current column definitions and column delimiter, so FormatString and the
' delimiters should be set before data is loaded. RowColData and the column's default-value
' properties turn stored strings into typed values according to each column's DataType.
Imports ThinkAutomationCoreClasses.ThinkAutomation
Namespace Global.ThinkAutomationCoreClasses
Namespace ThinkAutomation

Public Class clsTableData

    ''' <summary>
    ''' Row storage; each entry is indexed by column number through its default property.
    ''' </summary>
    Public Rows As List(Of clsTableDataColumnData)
    Public ColumnDefinitions As List(Of clsTableDataColumn)
    ''' <summary>
    ''' Keyed by clsTableDataColumn.Name, meaning the header with spaces turned into underscores;
    ''' the default dictionary comparer makes lookups case-sensitive.
    ''' </summary>
    Public ColumnFieldLookup As Dictionary(Of String, clsTableDataColumn)

    ''' <summary>
    ''' Default separators are the escape character between rows and a tab between fields.
    ''' </summary>
    Private strRowDelimiter As String = ChrW(27)
    Private strColDelimiter As String = vbTab

    Sub New(Optional RowDelimiter As String = "", Optional ColDelimiter As String = "")

        Try

            ' An empty argument keeps the default delimiter, so New() gives escape/tab separation.
            If RowDelimiter.Length > 0 Then
                strRowDelimiter = RowDelimiter
            End If

            If ColDelimiter.Length > 0 Then
                strColDelimiter = ColDelimiter
            End If

            Rows = New List(Of clsTableDataColumnData)
            ColumnDefinitions = New List(Of clsTableDataColumn)
            ColumnFieldLookup = New Dictionary(Of String, clsTableDataColumn)

        Catch ex As Exception
            SystemError("clsTableDataRowData.New")
        End Try

    End Sub

    Private strFormatString As String = ""
    ''' <summary>
    ''' Each non-blank segment reads as [align][%][!]Header[,type[(width)][=default]]; for example
    ''' "&lt;!Qty,int(5)=1" gives Align "&lt;", IsReadOnly True, Header "Qty", IntegerType,
    ''' MaxLength and Width 5, and DefaultValue "1".
    ''' </summary>
    Public Property FormatString() As String
        Get
            Return strFormatString
        End Get
        Set(value As String)

            Try

                strFormatString = value
                ' Setting the format discards the previous column layout and lookup, but existing
                ' Rows are left as they are.
                ColumnDefinitions = New List(Of clsTableDataColumn)
                ColumnFieldLookup = New Dictionary(Of String, clsTableDataColumn)

                If Not String.IsNullOrEmpty(value) Then

                    Dim objColumn As clsTableDataColumn
                    Dim strList As List(Of String) = value.Split("|"c).ToList

                    Dim strHeader As String = ""
                    Dim strAlign As String = ""

                    Dim strDefaultValue As String = ""
                    Dim intWidthIndex As Integer = 0
                    Dim intDefaultValueIndex As Integer = 0
                    Dim strWidth As String = ""
                    Dim strColumnDataType As String = ""
                    Dim intColumnIndex As Integer = 0

                    For Each strHeader In strList
                        ' Blank segments are skipped and take no column index, so "A||B" gives two
                        ' columns with indexes 0 and 1.
                        If strHeader.Trim.Length > 0 Then
                            objColumn = New clsTableDataColumn
                            ' The first character is read before trimming, so a segment starting
                            ' with a space gets no alignment.
                            strAlign = strHeader.Substring(0, 1)
                            Select Case strAlign
                                Case "<", ">", "^"
                                    strHeader = strHeader.Substring(1)
                                    objColumn.Align = strAlign
                            End Select
                            If strHeader.StartsWith("%") Or strHeader.StartsWith(ReplaceEncloseStart) Then
                                strHeader = strHeader.Substring(1)
                                objColumn.FieldSelector = True
                            End If
                            If strHeader.StartsWith("!") Then
                                strHeader = strHeader.Substring(1)
                                objColumn.IsReadOnly = True
                            End If
                            ' Only a comma after at least one header character begins the type
                            ' part; with no comma the column stays TextType with zero width and an
                            ' empty default.
                            intWidthIndex = strHeader.IndexOf(",")
                            If intWidthIndex > 0 Then
                                strDefaultValue = ""
                                strWidth = ""
                                ' The type part is lowercased before the default is cut from it,
                                ' so the default value is stored in lowercase as well.
                                strColumnDataType = strHeader.Substring(intWidthIndex + 1).Trim.ToLower
                                intDefaultValueIndex = strColumnDataType.IndexOf("=")
                                If intDefaultValueIndex > 0 Then
                                    strDefaultValue = strColumnDataType.Substring(intDefaultValueIndex + 1).Trim
                                    strColumnDataType = strColumnDataType.Substring(0, intDefaultValueIndex)
                                End If
                                ' For "int(5)" the "(" is at index 3, so strWidth becomes "5)",
                                ' the ")" is removed, and the type becomes "int".
                                intDefaultValueIndex = strColumnDataType.IndexOf("(")
                                If intDefaultValueIndex > 0 Then
                                    strWidth = strColumnDataType.Substring(intDefaultValueIndex + 1).Trim
                                    If strWidth.EndsWith(")") Then
                                        strWidth = strWidth.Substring(0, strWidth.Length - 1)
                                    End If
                                    strColumnDataType = strColumnDataType.Substring(0, intDefaultValueIndex).Trim
                                Else
                                    strWidth = ""
                                End If
                                strHeader = strHeader.Substring(0, intWidthIndex).Trim
                                ' An unrecognised type name matches no case and leaves the
                                ' column's initial TextType.
                                Select Case strColumnDataType
                                    Case "string", "text", ""
                                        objColumn.DataType = TableDataDataType.TextType
                                    Case "integer", "int"
                                        objColumn.DataType = TableDataDataType.IntegerType
                                    Case "decimal", "dec"
                                        objColumn.DataType = TableDataDataType.DecimalType
                                    Case "date", "datetime"
                                        objColumn.DataType = TableDataDataType.DateType
                                    Case "time"
                                        objColumn.DataType = TableDataDataType.TimeType
                                    Case "bool", "boolean"
                                        objColumn.DataType = TableDataDataType.BooleanType
                                    Case "memo"
                                        objColumn.DataType = TableDataDataType.MemoType
                                End Select
                                objColumn.DefaultValue = strDefaultValue
                                objColumn.MaxLength = IntFromString(strWidth)
                                objColumn.Width = objColumn.MaxLength
                            End If
                            ' Header must be set before Name is first read on the next lines,
                            ' because Name caches its value on first access.
                            objColumn.Header = strHeader
                            objColumn.ColumnIndex = intColumnIndex
                            ColumnDefinitions.Add(objColumn)
                            ' A duplicate name makes Add throw, which jumps to the handler and
                            ' leaves the columns after it unparsed.
                            ColumnFieldLookup.Add(objColumn.Name, objColumn)
                            intColumnIndex += 1

                        End If
                    Next

                End If

            Catch ex As Exception
                SystemError("clsTableData.FormatString")
            End Try

        End Set
    End Property

    Public Property ColumnDelimiter() As String
        Get
            Return strColDelimiter
        End Get
        Set(value As String)
            ' Null or empty values are ignored, so neither delimiter can be cleared.
            If Not String.IsNullOrEmpty(value) Then
                strColDelimiter = value
            End If
        End Set
    End Property

    Public Property RowDelimiter() As String
        Get
            Return strRowDelimiter
        End Get
        Set(value As String)
            If Not String.IsNullOrEmpty(value) Then
                strRowDelimiter = value
            End If
        End Set
    End Property

    ''' <summary>
    ''' Default property, so Me(name) looks up a column; spaces in the name are turned into
    ''' underscores so it can be matched against Name.
    ''' </summary>
    Default Public ReadOnly Property ColumnForFieldName(FieldName As String) As clsTableDataColumn
        Get
            Dim objColumn As clsTableDataColumn = Nothing
            If ColumnFieldLookup IsNot Nothing AndAlso ColumnFieldLookup.TryGetValue(FieldName.Replace(" ", "_"), objColumn) Then
                Return objColumn
            Else
                Return Nothing
            End If
        End Get
    End Property

    ''' <summary>
    ''' Get joins the non-empty row strings with the row delimiter; Set rebuilds Rows from such a
    ''' string.
    ''' </summary>
    Public Property TableString() As String
        Get
            Dim bdr As New Text.StringBuilder
            Dim strRow As String
            If Rows IsNot Nothing Then
                For Each row In Rows
                    strRow = row.RowString
                    ' Rows whose string is empty are left out, so a round trip through TableString
                    ' can drop rows and move later ones up.
                    If strRow.Length > 0 Then
                        If bdr.Length > 0 Then bdr.Append(strRowDelimiter)
                        bdr.Append(strRow)
                    End If
                Next
                Return bdr.ToString
            Else
                Return ""
            End If
        End Get
        Set(Table As String)

            ' Rows are replaced before parsing, so an empty or null value leaves the table with no
            ' rows.
            Rows = New List(Of clsTableDataColumnData)
            If Not String.IsNullOrEmpty(Table) Then
                Dim strRowList As List(Of String) = Split(Table, strRowDelimiter).ToList
                Dim strRow As String
                Dim strColList As List(Of String)
                Dim strField As String
                Dim intRow As Integer
                Dim intCol As Integer

                For Each strRow In strRowList
                    ' Empty row segments do not advance intRow, so "a<ESC><ESC>b" loads as rows 0
                    ' and 1.
                    If strRow.Length > 0 Then
                        strColList = Split(strRow, strColDelimiter).ToList
                        intCol = 0
                        For Each strField In strColList
                            ' Fields beyond the defined columns are ignored by RowColString, while
                            ' missing rows are created as needed.
                            Me.RowColString(intRow, intCol) = strField
                            intCol += 1
                        Next
                        intRow += 1
                    End If
                Next

            End If

        End Set
    End Property

    Public ReadOnly Property ColumnList(Column As Integer) As List(Of String)
        Get
            Try
                ' Out-of-range columns return Nothing rather than an empty list.
                If ColumnDefinitions IsNot Nothing AndAlso Column < ColumnDefinitions.Count Then
                    Dim strList As New List(Of String)
                    For Each objRow As clsTableDataColumnData In Rows
                        strList.Add(objRow(Column))
                    Next
                    Return strList
                End If
            Catch ex As Exception
            End Try
            Return Nothing
        End Get
    End Property

    Public ReadOnly Property ColumnList(ColumnName As String) As List(Of String)
        Get
            Try
                Dim objColumn As clsTableDataColumn = Me(ColumnName)
                If objColumn IsNot Nothing Then
                    Return ColumnList(objColumn.ColumnIndex)
                End If
            Catch ex As Exception
            End Try
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' Get joins one column's values from every row with the column delimiter; Set splits a value
    ''' the same way and writes row by row starting at row 0.
    ''' </summary>
    Public Property ColumnString(Column As Integer) As String
        Get
            If ColumnDefinitions IsNot Nothing AndAlso Column < ColumnDefinitions.Count Then
                Dim bdr As New Text.StringBuilder
                For Each objRow As clsTableDataColumnData In Rows
                    If bdr.Length > 0 Then bdr.Append(strColDelimiter)
                    bdr.Append(objRow(Column))
                Next
                Return bdr.ToString
            Else
                Return ""
            End If
        End Get
        Set(value As String)
            If ColumnDefinitions IsNot Nothing AndAlso Column < ColumnDefinitions.Count Then
                Dim strList As List(Of String) = Split(value, strColDelimiter).ToList
                Dim strField As String
                Dim intRow As Integer
                For Each strField In strList
                    ' Writing past the last row adds rows, so a value with more parts than there
                    ' are rows lengthens the table.
                    Me.RowColString(intRow, Column) = strField
                    intRow += 1
                Next
            End If
        End Set
    End Property

    Public ReadOnly Property ColumnString(ColumnName As String) As String
        Get
            Try
                Dim objColumn As clsTableDataColumn = Me(ColumnName)
                If objColumn IsNot Nothing Then
                    Return ColumnString(objColumn.ColumnIndex)
                End If
            Catch ex As Exception
            End Try
            Return ""
        End Get
    End Property

    ''' <summary>
    ''' Returns Nothing when the row does not exist.
    ''' </summary>
    Public ReadOnly Property RowList(Row As Integer) As List(Of String)
        Get
            If Rows IsNot Nothing AndAlso Row < Rows.Count Then
                Return Rows(Row).RowList
            Else
                Return Nothing
            End If
        End Get
    End Property

    Public Property RowString(Row As Integer) As String
        Get
            If Rows IsNot Nothing AndAlso Row < Rows.Count Then
                Return Rows(Row).RowString
            Else
                Return ""
            End If
        End Get
        Set(value As String)
            If Rows IsNot Nothing Then
                ' Each field is written through RowColString, so setting a row beyond the end adds
                ' blank rows up to it first.
                Dim strFieldList As List(Of String) = Split(value, strColDelimiter).ToList
                Dim strField As String
                Dim intCol As Integer
                For Each strField In strFieldList
                    Me.RowColString(Row, intCol) = strField
                    intCol += 1
                Next
            End If
        End Set
    End Property

    Public Property RowColString(Row As Integer, Column As Integer) As String
        Get
            Try
                ' Missing rows or columns read as an empty string instead of throwing.
                If Rows IsNot Nothing AndAlso Row < Rows.Count AndAlso Column < ColumnDefinitions.Count Then
                    Return Rows(Row)(Column)
                Else
                    Return ""
                End If
            Catch ex As Exception
            End Try
            Return ""
        End Get
        Set(value As String)
            Try
                If Rows IsNot Nothing Then
                    ' Adds rows until index Row exists; for example, setting row 3 on an empty
                    ' table creates rows 0 to 3.
                    Do While Row > Rows.Count - 1
                        Rows.Add(New clsTableDataColumnData(ColumnDefinitions, strColDelimiter))
                    Loop
                    ' Rows are still added when the column index is out of range, but no value is
                    ' written.
                    If Column < ColumnDefinitions.Count Then
                        Rows(Row)(Column) = value
                    End If
                End If
            Catch ex As Exception
                SystemError("clsTableDataRowData.RowColString")
            End Try
        End Set
    End Property

    Public Property RowColString(Row As Integer, ColumnName As String) As String
        Get
            Try
                If Rows IsNot Nothing Then
                    Dim objColumn As clsTableDataColumn = Me(ColumnName)
                    ' A name that matches no column reads as an empty string.
                    If objColumn IsNot Nothing AndAlso Row < Rows.Count AndAlso objColumn.ColumnIndex < ColumnDefinitions.Count Then
                        Return Rows(Row)(objColumn.ColumnIndex)
                    End If
                End If
            Catch ex As Exception
            End Try
            Return ""
        End Get
        Set(value As String)
            Try
                If Rows IsNot Nothing Then
                    Do While Row > Rows.Count - 1
                        Rows.Add(New clsTableDataColumnData(ColumnDefinitions, strColDelimiter))
                    Loop
                    ' The rows are grown before the name is checked, so an unknown name can still
                    ' lengthen the table.
                    Dim objColumn As clsTableDataColumn = Me(ColumnName)
                    If objColumn IsNot Nothing AndAlso objColumn.ColumnIndex < ColumnDefinitions.Count Then
                        Rows(Row)(objColumn.ColumnIndex) = value
                    End If
                End If
            Catch ex As Exception
                SystemError("clsTableDataRowData.RowColString")
            End Try
        End Set
    End Property

    Public Sub DeleteRow(Row As Integer)
        Try
            ' Indexes beyond the last row are ignored.
            If Rows IsNot Nothing AndAlso Row < Rows.Count Then
                Rows.RemoveAt(Row)
            End If
        Catch ex As Exception
            SystemError("clsTableDataRowData.DeleteRow")
        End Try
    End Sub

    Public Sub InsertRow(Row As Integer)
        Try
            ' Only inserts in front of an existing row; an index equal to RowCount does nothing,
            ' so rows are appended by writing through RowColString instead.
            If Rows IsNot Nothing AndAlso Row < Rows.Count Then
                Rows.Insert(Row, New clsTableDataColumnData(ColumnDefinitions, strColDelimiter))
            End If
        Catch ex As Exception
            SystemError("clsTableDataRowData.InsertRow")
        End Try
    End Sub

    Public ReadOnly Property ColCount() As Integer
        Get
            Return If(ColumnDefinitions Is Nothing, 0, ColumnDefinitions.Count)
        End Get
    End Property

    Public ReadOnly Property RowCount() As Integer
        Get
            Try
                If Rows IsNot Nothing Then
                    Return Rows.Count
                Else
                    Return 0
                End If
            Catch ex As Exception
            End Try
            Return 0
        End Get
    End Property

    Public ReadOnly Property RowColData(Row As Integer, Column As Integer) As Object
        Get
            Try
                Dim strValue As String = RowColString(Row, Column)
                ' A column index with no definition throws here, and the handler then makes the
                ' result Nothing.
                Select Case ColumnDefinitions(Column).DataType
                    Case TableDataDataType.BooleanType
                        Return BoolFromString(strValue)
                    ' Time columns are parsed with the same date conversion as date columns; memo
                    ' and text columns fall through and return the raw string.
                    Case TableDataDataType.DateType, TableDataDataType.TimeType
                        Return DateFromString(strValue)
                    Case TableDataDataType.DecimalType
                        Return DecimalFromString(strValue)
                    Case TableDataDataType.IntegerType
                        Return IntFromString(strValue)
                    Case Else
                        Return strValue
                End Select
            Catch ex As Exception
            End Try
            Return Nothing
        End Get
    End Property

    Public ReadOnly Property RowColData(Row As Integer, ColumnName As String) As Object
        Get
            Try
                Dim objColumn As clsTableDataColumn = Me(ColumnName)
                If objColumn IsNot Nothing Then
                    Return RowColData(Row, objColumn.ColumnIndex)
                End If
            Catch ex As Exception
            End Try
            Return Nothing
        End Get
    End Property

End Class

''' <summary>
''' Describes one column parsed from FormatString: its header, data type, width, alignment, default
''' and flags.
''' </summary>
Public Class clsTableDataColumn
    Public Property Header As String = ""
    Public Property DataType As TableDataDataType = TableDataDataType.TextType
    ''' <summary>
    ''' Set from the number in parentheses in the type part; it stays 0 when no width is given.
    ''' </summary>
    Public Property MaxLength As Integer
    Public Property FieldSelector As Boolean
    Public Property Width As Integer
    ''' <summary>
    ''' Zero-based position of the column in ColumnDefinitions and in each row.
    ''' </summary>
    Public Property ColumnIndex As Integer
    Public Property Align As String = ""
    Public Property DefaultValue As String = ""
    Public Property IsReadOnly As Boolean

    ''' <summary>
    ''' Caches the derived name; once it has been read, later changes to Header do not alter it.
    ''' </summary>
    Dim strName As String = ""
    Public ReadOnly Property Name As String
        Get
            If strName.Length = 0 Then
                strName = Header.Replace(" ", "_")
            End If
            Return strName
        End Get
    End Property

    ''' <summary>
    ''' Normalises the default by parsing it and formatting it again for its type; dates use
    ''' "yyyy-MM-dd HH:mm:ss", while time, memo and text defaults are returned unchanged.
    ''' </summary>
    Public ReadOnly Property DefaultValueString() As String
        Get
            Try
                Select Case DataType
                    Case TableDataDataType.BooleanType
                        Return BoolFromString(DefaultValue).ToString
                    Case TableDataDataType.DateType
                        Return DateFromString(DefaultValue).ToString("yyyy-MM-dd HH:mm:ss")
                    Case TableDataDataType.DecimalType
                        Return DecimalFromString(DefaultValue).ToString
                    Case TableDataDataType.IntegerType
                        Return IntFromString(DefaultValue).ToString
                    Case Else
                        Return DefaultValue
                End Select
            Catch ex As Exception
            End Try
            Return ""
        End Get
    End Property

    ''' <summary>
    ''' Same conversions as DefaultValueString, but returns the typed value and has no exception
    ''' handler, so a failing conversion reaches the caller.
    ''' </summary>
    Public ReadOnly Property DefaultValueObject() As Object
        Get
            Select Case DataType
                Case TableDataDataType.BooleanType
                    Return BoolFromString(DefaultValue)
                Case TableDataDataType.DateType
                    Return DateFromString(DefaultValue)
                Case TableDataDataType.DecimalType
                    Return DecimalFromString(DefaultValue)
                Case TableDataDataType.IntegerType
                    Return IntFromString(DefaultValue)
                Case Else
                    Return DefaultValue
            End Select
        End Get
    End Property

End Class

End Namespace
End Namespace
