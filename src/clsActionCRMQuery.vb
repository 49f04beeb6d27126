' Adds query settings to the shared CRM action: the columns to select, an order, a row limit, a
' return format, whether CSV output gets headers, and targets for the result and its count.
' ActionDescription renders a SQL-like summary from these and the inherited Host, CRMEntityName
' and ConditionLines, in the order host, SELECT, FROM, WHERE, LIMIT, then the assignment. ToString
' serializes the whole object to JSON with the shared settings.
Imports Newtonsoft.Json
Public Class clsActionCRMQuery
    Inherits clsCRMAction

    Public Property SelectColumns As String = ""
    Public Property OrderBy As String = ""
    ''' <summary>
    ''' Defaults to one row; zero or less leaves LIMIT out of the description.
    ''' </summary>
    Public Property MaxRows As Integer = 1
    Public Property ReturnAs As Integer
    Public Property AddCSVHeaders As Boolean
    Public Property AssignTo As String = ""
    Public Property AssignCountTo As String = ""
    ''' <summary>
    ''' Replaces the empty ClassName and ClassDesc set by the base class.
    ''' </summary>
    Sub New()
        ClassName = "CRMQuery"
        ClassDesc = "Query CRM Entities"
    End Sub
    <JsonIgnore, LiteDB.BsonIgnoreAttribute>
    Public ReadOnly Property SelectColumnsString As String
        Get
            ' An empty column list reads as "*", meaning every column.
            Dim strColumns As String = If(SelectColumns.Length = 0, "*", SelectColumns)
            Return strColumns
        End Get
    End Property

    <JsonIgnore, LiteDB.BsonIgnoreAttribute>
    Public ReadOnly Property ActionDescription As String
        Get
            ' Runtime errors resume at the next statement, so a partly built description can still
            ' be returned.
            On Error Resume Next
            Dim strAction As String = TGlobals.MarkUp(Host, TGlobals.Theme.SyntaxColor.Param1)
            strAction &= $"{TGlobals.MarkUp("SELECT")}{TGlobals.MarkUp(SelectColumnsString, TGlobals.Theme.SyntaxColor.Param2)}{TGlobals.MarkUp("FROM")}{TGlobals.MarkUp(CRMEntityName, TGlobals.Theme.SyntaxColor.Param2)}"
            If ConditionLines.Count > 0 Then
                Dim line As clsCRMConditionLine
                Dim strCriteria As String = ""
                For Each line In ConditionLines
                    ' AND goes before every condition but the first, so two lines render as "a = 1
                    ' AND b = 2".
                    If strCriteria.Length > 0 Then strCriteria &= TGlobals.MarkUp("AND")
                    strCriteria &= TGlobals.MarkUp(line.Field.TrimToBacket, TGlobals.Theme.SyntaxColor.IfBlock) & TGlobals.MarkUp(line.SelectedOperator, TGlobals.Theme.SyntaxColor.IfOperator) & TGlobals.MarkUp(line.FieldValue, TGlobals.Theme.SyntaxColor.IfVar)
                Next
                ' WHERE is prepended only after the loop and only when some criteria text was
                ' produced.
                If strCriteria.Length > 0 Then strCriteria = TGlobals.MarkUp("WHERE") & strCriteria
                strAction &= strCriteria
            End If

            ' MaxRows 50 appends "LIMIT 50".
            If MaxRows > 0 Then strAction &= TGlobals.MarkUp($"LIMIT {MaxRows}", TGlobals.Theme.SyntaxColor.Param2)
            strAction &= TGlobals.MarkUpAssignTo(AssignTo)

            Return strAction
        End Get
    End Property

    Public Overrides Function ToString() As String
        Return JsonConvert.SerializeObject(Me, TGlobals.JsonSettings)
    End Function
End Class
