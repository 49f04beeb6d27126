' Stores the settings for an address-extraction action: the source in ExtractFrom, the name each
' address part is assigned to, and AssignAddress, which is shown separately. A part whose
' assignment is an empty string is left out of the summary. ActionDescription builds a marked-up
' summary from the current values, and ToString serializes the object to JSON with the shared
' settings. ClassGroup and ActionDescription are skipped by both JSON and LiteDB, so ClassGroup
' always comes from the constructor.
Option Strict Off
Imports Newtonsoft.Json

Public Class clsActionExtractAddress
	Public Property _id As String
	Public Property ClassName As String
	Public Property ClassDesc As String
	<Newtonsoft.Json.JsonIgnore>
	<LiteDB.BsonIgnore>
	Public Property ClassGroup As String
	Public Property ExtractFrom As String
	Public Property AssignCompany As String
	Public Property AssignLine1 As String
	Public Property AssignLine2 As String
	Public Property AssignState As String
	Public Property AssignPostCode As String
	Public Property AssignCountry As String
	Public Property AssignAddress As String
       ''' <summary>
       ''' Every string starts as "" so the Length checks in ActionDescription work on a fresh
       ''' instance.
       ''' </summary>
       Public Sub New()			'default constructor
		ClassName = "ExtractAddress"
		ClassDesc = "Extract Address Parts"
		ClassGroup = "General"
		ExtractFrom = ""
		AssignCompany = ""
		AssignLine1 = ""
		AssignLine2 = ""
		AssignState = ""
		AssignPostCode = ""
		AssignCountry = ""
		AssignAddress = ""
		' Each new instance gets its own key; a deserialized one replaces it with the stored
		' value.
		_id = TGlobals.UniqueKey
	End Sub
	<Newtonsoft.Json.JsonIgnore>
	<LiteDB.BsonIgnore>
	Public ReadOnly Property ActionDescription() As String
		Get

			Dim desc As String = TGlobals.MarkUp("From") & TGlobals.MarkUp(ExtractFrom, TGlobals.Theme.SyntaxColor.Param1)

			Dim sb As New System.Text.StringBuilder
			' Each non-empty assignment adds "target=Part", with commas only between entries; for
			' example, AssignCompany "co" and AssignState "st" give "co=Company,st=State".
			If AssignCompany.Length > 0 Then
				sb.Append($"{AssignCompany}=Company")
			End If
			If AssignLine1.Length > 0 Then
				If sb.Length > 0 Then sb.Append(",")
				sb.Append($"{AssignLine1}=Line1")
			End If
			If AssignLine2.Length > 0 Then
				If sb.Length > 0 Then sb.Append(",")
				sb.Append($"{AssignLine2}=Line2")
			End If
			If AssignState.Length > 0 Then
				If sb.Length > 0 Then sb.Append(",")
				sb.Append($"{AssignState}=State")
			End If
			If AssignPostCode.Length > 0 Then
				If sb.Length > 0 Then sb.Append(",")
				sb.Append($"{AssignPostCode}=PostCode")
			End If
			If AssignCountry.Length > 0 Then
				If sb.Length > 0 Then sb.Append(",")
				sb.Append($"{AssignCountry}=Country")
			End If

			desc += TGlobals.MarkUp(sb.ToString, TGlobals.Theme.SyntaxColor.AssignToColor)
			' AssignAddress is not part of the comma list and is appended through MarkUpAssignTo
			' instead.
			desc += TGlobals.MarkUpAssignTo(AssignAddress)


			Return desc
		End Get

	End Property

	Public Overrides Function ToString() As String
		Return JsonConvert.SerializeObject(Me, TGlobals.JsonSettings)
	End Function
End Class
