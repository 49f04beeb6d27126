''' <summary>
''' Holds message store, source and automation ids plus debug settings, and ToString serialises them
''' as JSON with JsonSettingsCompressed.
''' </summary>
Public Class clsQueuedMessage

    Public Property MessageStoreId As String = ""
    Public Property MessageSourceId As String = ""
    Public Property AutomationId As String = ""
    Public Property Debug As Integer
    Public Property DebugClientId As String


    Public Overrides Function ToString() As String
        Return Newtonsoft.Json.JsonConvert.SerializeObject(Me, JsonSettingsCompressed)
    End Function
End Class
