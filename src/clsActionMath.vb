' Stores the settings for a math action: a formula and the AssignTo target. ActionDescription
' shows both, and ToString serializes the object to JSON.
Option Strict Off
Imports Newtonsoft.Json

Public Class clsActionMath
	Public Property _id As String
	Public Property ClassName As String
	Public Property ClassDesc As String
	<Newtonsoft.Json.JsonIgnore>
	<LiteDB.BsonIgnore>
	Public Property ClassGroup As String

	Public Property AssignTo As String
	Public Property Formula As String
	Public Sub New()			'default constructor
		ClassName = "Math"
		ClassDesc = "Math"
		ClassGroup = "General"
           AssignTo = ""
           Formula = ""
           _id = TGlobals.UniqueKey
       End Sub
       <Newtonsoft.Json.JsonIgnore>
       <LiteDB.BsonIgnore>
       Public ReadOnly Property ActionDescription() As String
           Get
               ' The formula is shown as written, followed by the assignment target.
               Return TGlobals.MarkUp(Formula, TGlobals.Theme.SyntaxColor.Param1) & TGlobals.MarkUpAssignTo(AssignTo)
           End Get

       End Property

       Public Overrides Function ToString() As String
           Return JsonConvert.SerializeObject(Me, TGlobals.JsonSettings)
       End Function
   End Class
