''' <summary>
''' Holds the settings for an action that updates an Excel workbook. It can update cells, add a new
''' row, or insert CSV data into a worksheet. ActionDescription picks one of these three modes to
''' describe and can add the worksheet name, the CSV source and the insert position. The attributes
''' keep ClassGroup and ActionDescription out of the JSON from ToString and out of the LiteDB
''' document.
''' </summary>
Public Class clsActionExcel

    Public Property _id As String
    Public Property ClassName As String = "Excel"
    Public Property ClassDesc As String = "Update Excel File"
    <Newtonsoft.Json.JsonIgnore>
    <LiteDB.BsonIgnore>
    Public Property ClassGroup As String = "Data"
    Public Property FileName As String = ""
    Public Property WorkSheetName As String = ""
    Public Property CellTable As String = ""
    Public Property UpdateCells As Boolean
    Public Property InsertCSV As Boolean
    Public Property CSVInsertAt As String = "" 'LastRow
    Public Property CSVData As String = ""
    Public Property CSVHeaders As Boolean
    Public Property CSVInsertHeaders As Boolean
    Public Property CSVShiftDown As Boolean
    Public Property DontUseExtractedFields As Boolean
    Public Property AddRowTable As String = ""
    Public Property AssignRowTo As String = ""
    Public Property Recalculate As Boolean
    Public Property Password As String = ""

    Sub New()
        _id = UniqueKey()
    End Sub

    <Newtonsoft.Json.JsonIgnore>
    <LiteDB.BsonIgnore>
    Public ReadOnly Property ActionDescription() As String
        Get
            ' If a property read here is Nothing, its .Length call raises an error. Execution then
            ' moves to the next statement, so that part of the summary is left out and the rest is
            ' still built.
            On Error Resume Next
            Dim result As String = MarkUp(FileName, Theme.SyntaxColor.Param1)
            If WorkSheetName.Length > 0 Then result += MarkUp("WorkSheet") & MarkUp(WorkSheetName, Theme.SyntaxColor.Param1)
            ' The flags are checked in order. UpdateCells wins even when InsertCSV is also set,
            ' and a row is added only when neither flag is set.
            If UpdateCells Then
                result += MarkUp("Update Cells", Theme.SyntaxColor.Param2)
            ElseIf InsertCSV = False Then
                result += MarkUp("Add New Row", Theme.SyntaxColor.Param2)
                ' The wording is negated, so extracted fields are noted unless
                ' DontUseExtractedFields is True.
                If DontUseExtractedFields = False Then result += MarkUp("(Using Extracted Fields)", Theme.SyntaxColor.Param3)
            Else
                ' An empty CSVInsertAt is shown as "End". For example, "" shows At End, while "B5"
                ' shows At B5.
                result += MarkUp("Insert CSV Data", Theme.SyntaxColor.Param2) & MarkUp(CSVData, Theme.SyntaxColor.Param3) & MarkUp("At") & MarkUp(IIf(CSVInsertAt.Length > 0, CSVInsertAt, "End").ToString, Theme.SyntaxColor.Param3)
            End If
            result += MarkUpAssignTo(AssignRowTo, "Assign Row Number")
            Return result
        End Get
    End Property

    Public Overrides Function ToString() As String
        Return Newtonsoft.Json.JsonConvert.SerializeObject(Me, JsonSettings)
    End Function

End Class
