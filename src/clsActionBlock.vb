''' <summary>
''' EndClass defaults to empty, while Id and ClassName start as Nothing.
''' </summary>
Public Class clsActionBlock
    Public Id As String
    Public ClassName As String
    Public EndClass As String = ""
End Class
