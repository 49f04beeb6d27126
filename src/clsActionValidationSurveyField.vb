' Describes one field of a survey or validation form, covering its prompt, input limits,
' validation rule, visibility and target variable. Value holds the entered data and is kept out of
' JSON. The derived properties turn the settings into display text and a file-accept list.
Imports Newtonsoft.Json

Public Class clsActionValidationSurveyField
	Public Property FieldName As String = ""
	Public Property FieldType As String = "Text"
	Public Property Enabled As Boolean = True
	Public Property Prompt As String = ""
	Public Property PromptLocation As Integer
	Public Property HelpText As String = ""
	Public Property Length As Integer = 1000
	Public Property Lines As Integer = 1
	Public Property ChangeCase As Integer
	Public Property Mask As String = ""
	Public Property DefaultValue As String = ""
	Public Property Validate As Boolean
	Public Property ValidateType As Integer
	Public Property ValidateLow As Decimal
	Public Property ValidateHigh As Decimal
	Public Property ValidateList As String = ""
	Public Property ValidateListType As Integer
	Public Property VisibilityHiddenOnLoad As Boolean
	Public Property VisibilityTable As String = ""
	Public Property VisibilityConditional As Boolean
	Public Property AssignTo As String = ""
	<JsonIgnore>
	Public Property Value As String = "" '-- Field Value

	<JsonIgnore>
	<LiteDB.BsonIgnore>
	Public ReadOnly Property RequiredText As String
		Get
			If Validate Then
				' Only types 0–3 give text, and any other type yields "". For example,
				' Validate=True, ValidateType=1, ValidateLow=1 and ValidateHigh=10 gives "1-10".
				Select Case ValidateType
					Case 0
						Return "Required"
					Case 1
						Return $"{ValidateLow}-{ValidateHigh}"
					Case 2
						Return "Required Email"
					Case 3
						Return "Required List"
				End Select
			End If
			Return ""
		End Get
	End Property

	<JsonIgnore>
	<LiteDB.BsonIgnore>
	Public ReadOnly Property FileAcceptList As String
		Get
			Try
				Dim lstAccept = Mask.SplitToList(",", True)
				Dim sb As New Text.StringBuilder

				For Each sItem In lstAccept
					If sb.Length > 0 Then sb.Append(",")

					If Not sItem.Contains("/") Then
						sItem = $".{sItem.TrimStartIfEqualTo(".")}"
					End If

					sb.Append(sItem)

				Next

				Return sb.ToString()
			Catch
				' Any exception while building the list yields an empty accept list instead of
				' propagating.
				Return ""
			End Try
		End Get
	End Property

	<JsonIgnore>
	<LiteDB.BsonIgnore>
	Public ReadOnly Property ActionDescription As String
		Get
			Dim sRet As String = $"{MarkUpUnQuoted(FieldName, Theme.SyntaxColor.Param1)}" &
				$"{MarkUpUnQuoted($"({FieldType})", Theme.SyntaxColor.Param2)}"

			If Prompt.Length > 0 Then sRet &= $"{MarkUp("=")}{MarkUp(Prompt, Theme.SyntaxColor.Param3)}"

			' A rule with no text, such as Validate off or an unknown type, adds no parenthesised
			' suffix.
			If RequiredText.Length > 0 Then sRet &= $"{MarkUpUnQuoted($"({RequiredText})", Theme.SyntaxColor.Param3)}"

			Return sRet

		End Get
	End Property

	Public Function Clone() As clsActionValidationSurveyField
		' The copy is shallow, but every property is a String or a value type, so the clone shares
		' no mutable state with the original.
		Return DirectCast(MemberwiseClone(), clsActionValidationSurveyField)

	End Function
End Class
