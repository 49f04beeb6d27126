''' <summary>
''' Plain result holder: an error flag, a message and a return value.
''' </summary>
Public Class clsPowerShellResult
    Public Property IsError As Boolean
    Public Property Message As String
    Public Property ReturnValue As String
End Class
