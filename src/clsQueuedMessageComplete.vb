''' <summary>
''' Holds a message store id, automation id, success flag, last error, return value, elapsed count,
''' flag and folder id, which ToString serialises as JSON with JsonSettingsCompressed.
''' </summary>
Public Class clsQueuedMessageComplete
    Public Property MessageStoreId As String = ""
    Public Property AutomationId As String = ""
    Public Property Success As Boolean
    Public Property LastError As String = ""
    Public Property ReturnValue As String = ""
    Public Property Elapsed As Long
    Public Property Flag As Integer
    Public Property FolderId As String = ""
    Public Overrides Function ToString() As String
        Return Newtonsoft.Json.JsonConvert.SerializeObject(Me, JsonSettingsCompressed)
    End Function
End Class
