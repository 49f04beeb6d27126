' Stores the settings for a JSON-to-HTML conversion action: the source JSON, the output options
' and the AssignTo target. ToString serializes these to JSON.
Option Strict Off
Imports Newtonsoft.Json

Public Class clsActionJSONToHtml
	Public Property _id As String
	Public Property ClassName As String
	Public Property ClassDesc As String
	<Newtonsoft.Json.JsonIgnore>
	<LiteDB.BsonIgnore>
	Public Property ClassGroup As String

	Public Property JSON As String
       Public Property FullHtml As Boolean
       Public Property UseDefaultCSS As Boolean
	Public Property CSS As String
	Public Property Title As String
       Public Property ConvertPropertyNames As Boolean
       Public Property AssignTo As String
	Public Sub New()			'default constructor
		ClassName = "JSONToHtml"
		ClassDesc = "Convert JSON To Html"
		ClassGroup = "Json"
           JSON = ""
           ' A new action defaults to full HTML, default CSS and converted property names.
           FullHtml = True
           UseDefaultCSS = True
           CSS = ""
           Title = ""
           ConvertPropertyNames = True
           AssignTo = ""
           _id = TGlobals.UniqueKey
       End Sub
	<Newtonsoft.Json.JsonIgnore>
	<LiteDB.BsonIgnore>
	Public ReadOnly Property ActionDescription() As String
		Get
			' The summary shows only the source and the target; the output options do not appear
			' in it.
			Return TGlobals.MarkUp(JSON, TGlobals.Theme.SyntaxColor.Param1) & TGlobals.MarkUpAssignTo(AssignTo)
		End Get

	End Property

	Public Overrides Function ToString() As String
		Return JsonConvert.SerializeObject(Me, TGlobals.JsonSettings)
	End Function
End Class
