''' <summary>
''' Plain data holder: three public string fields, no logic, initially Nothing.
''' </summary>
Public Class clsActionAvailable
    Public ClassName As String
    Public ClassDesc As String
    Public ClassGroup As String
End Class
