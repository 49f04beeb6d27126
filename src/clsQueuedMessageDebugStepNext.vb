' Carries a debug step-next request's ids and break line, and ToString turns it into JSON using
' the shared TGlobals.JsonSettingsCompressed settings.
Imports Newtonsoft.Json

Public Class clsQueuedMessageDebugStepNext
    Public Property SessionId As String
    Public Property StudioClientId As String
    Public Property MessageStoreId As String
    Public Property AutomationId As String
    Public Property BreakAtLine As Integer
    Public Property MessageProcessorClientId As String


    Public Overrides Function ToString() As String
        Return JsonConvert.SerializeObject(Me, TGlobals.JsonSettingsCompressed)
    End Function


End Class
