' Holds a numbered flag with a description and hex color string.
Imports Newtonsoft.Json
Imports LiteDB

Public Class clsSettingsMessageStoreFlag
	Public Property Number As Integer
	Public Property Description As String = ""
	Public Property ColorHex As String
End Class
