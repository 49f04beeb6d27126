''' <summary>
''' Connection settings for a POP3 mail source, with SSL on and port 995 by default, and an option
''' to delete processed mail.
''' </summary>
Public Class clsMessageSourceTypePop3
    Public Property Server As String = ""
    Public Property UserName As String = ""
    Public Property PassWord As String = ""
    Public Property Port As Integer = 995
    Public Property DeleteProcessed As Boolean
    Public Property SSL As Boolean = True
End Class
