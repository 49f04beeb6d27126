''' <summary>
''' One entry of the operator list: the operator and its display text.
''' </summary>
Public Class clsConditionOperatorType
    Public ReadOnly Property IsOperator As IsOperatorType
    Public ReadOnly Property Description As String

    Public Sub New(T As IsOperatorType, Text As String)
        IsOperator = T
        Description = Text
    End Sub
End Class
