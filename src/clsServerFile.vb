' Holds a file's path, name and Base64 content, rendered as compact JSON by ToString.
Imports Newtonsoft.Json
Public Class clsServerFile

    Public Property Path As String
    Public Property Name As String
    Public Property Base64Content As String

    Public Overrides Function ToString() As String
        Return JsonConvert.SerializeObject(Me, TGlobals.JsonSettingsCompressed)
    End Function

End Class
