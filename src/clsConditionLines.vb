Imports LiteDB
Imports Newtonsoft.Json

''' <summary>
''' The condition of one step. A step runs only when every line passes, so the designer joins the
''' lines with "And". An empty list means no condition.
''' </summary>
Public Class clsConditionLines
    Public Property Lines As New List(Of clsConditionLine)

    Public Sub Add(Line As clsConditionLine)
        Lines.Add(Line)
    End Sub

    ''' <summary>
    ''' The lines as JSON. clsActions prefixes a step's settings with it to compare steps.
    ''' </summary>
    <JsonIgnore, BsonIgnore>
    Public ReadOnly Property Json As String
        Get
            Return JsonConvert.SerializeObject(Lines, TGlobals.JsonSettings)
        End Get
    End Property

    ''' <summary>
    ''' A deep copy made through the JSON form, so changing the copy leaves this one as it is.
    ''' </summary>
    Public Function GetCopy() As clsConditionLines
        Dim Copy As New clsConditionLines
        Dim CopiedLines = JsonConvert.DeserializeObject(Of List(Of clsConditionLine))(Json)
        If CopiedLines IsNot Nothing Then Copy.Lines = CopiedLines
        Return Copy
    End Function

    ''' <summary>
    ''' Designer markup such as: If %a% = "b" And %c% Is Blank. Empty when there are no lines, so
    ''' a step without a condition shows only its own text.
    ''' </summary>
    <JsonIgnore, BsonIgnore>
    Public ReadOnly Property ConditionMarkUp As String
        Get
            If Lines Is Nothing OrElse Lines.Count = 0 Then Return ""
            Dim Result As String = TGlobals.MarkUp("If", TGlobals.Theme.SyntaxColor.IfBlock, False)
            Dim First As Boolean = True
            For Each Line As clsConditionLine In Lines
                If Not First Then Result &= TGlobals.MarkUp("And", TGlobals.Theme.SyntaxColor.IfBlock, False)
                First = False
                Result &= TGlobals.MarkUpQuoted(Line.IfValue, TGlobals.Theme.SyntaxColor.IfVar, False)
                Result &= TGlobals.MarkUp(Line(Line.IsOperator), TGlobals.Theme.SyntaxColor.IfOperator, False)
                If Line.UsesList Then
                    Result &= TGlobals.MarkUp(String.Join(", ", Line.IsValueList), TGlobals.Theme.SyntaxColor.IfVar, False)
                ElseIf Line.OperatorNeedsValue Then
                    Result &= TGlobals.MarkUpQuoted(Line.IsValue, TGlobals.Theme.SyntaxColor.IfVar, False)
                End If
            Next
            Return Result
        End Get
    End Property

    ''' <summary>
    ''' Shown for an If step whose condition has no lines yet.
    ''' </summary>
    <JsonIgnore, BsonIgnore>
    Public ReadOnly Property NoConditionMarkUp As String
        Get
            Return TGlobals.MarkUp("If", TGlobals.Theme.SyntaxColor.IfBlock, False) & TGlobals.MarkUp("(No Condition)", TGlobals.Theme.SyntaxColor.IfOperator, False)
        End Get
    End Property
End Class
