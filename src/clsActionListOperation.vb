' Holds the settings of one list action and turns them into a marked-up, one-line summary for
' display. The stored fields are plain values that are saved as JSON and LiteDB documents.
' ActionDescription reads the Operation code and picks which of those fields to show. It builds
' the text through the helper properties OperationName, OfTypeText, IndexText, ReturnAsText and
' AddValueMarkup. Those helpers carry JsonIgnore and BsonIgnore, so they are rebuilt on each read
' and never saved.
Imports Newtonsoft.Json

Public Class clsActionListOperation
	Property _id As String

	Property ClassName As String = "ListOperation"
	Property ClassDesc As String = "List Operation"
	<JsonIgnore>
	<LiteDB.BsonIgnore>
	Property ClassGroup As String = "General"

	Property Name As String = ""
	''' <summary>
	''' Integer code that OperationName maps to a verb (0 Create up to 9 Search For) and that
	''' ActionDescription uses to choose the trailing parameters.
	''' </summary>
	Property Operation As Integer
	Property OfType As Integer
	Property Unique As Boolean
	Property AddValue As String = ""
	Property LoadWith As String = ""
	Property ReturnAs As Integer
	Property Index As String = ""
	Property SearchText As String = ""
	Property AssignTo As String = ""

	Sub New()
		_id = UniqueKey
	End Sub

	<JsonIgnore>
	<LiteDB.BsonIgnore>
	ReadOnly Property ActionDescription As String
		Get
			' Every summary starts with the list Name in the Param1 colour followed by the verb.
			' For example, Name "Items" with Operation 1 and AddValue "a" & ChrW(27) & "b" gives
			' "Items Append a,b".
			Dim strMessage As String = MarkUpUnQuoted(Name, Theme.SyntaxColor.Param1, False) & MarkUp(OperationName, "", False)

			Select Case Operation
				' Create lists the Unique flag, the element type, and then either or both of the
				' initial value and the LoadWith source.
				Case 0
					If Unique Then
						strMessage &= MarkUp("Unique", "", False)
					End If
					strMessage &= MarkUp($"(Of {OfTypeText})", "", False)
					If AddValue.Length > 0 Then
						' The empty Catch drops only the "With value" part when marking it up
						' fails, so the rest of the summary is still returned.
						Try
							strMessage &= MarkUp("With", "", False) & MarkUp(AddValueMarkup, Theme.SyntaxColor.Param2, False)
						Catch
						End Try
					End If
					If LoadWith.Length > 0 Then
						strMessage &= MarkUp("With", "", False) & MarkUp(LoadWith, Theme.SyntaxColor.Param2, False)
					End If
				Case 1
					strMessage &= MarkUp(AddValueMarkup, Theme.SyntaxColor.Param2, False)
				Case 2
					' Insert colours the index with Param3, because Param2 is already used for the
					' inserted value.
					strMessage &= MarkUp(AddValueMarkup, Theme.SyntaxColor.Param2, False) & MarkUp("At", "", False) & MarkUp(IndexText, Theme.SyntaxColor.Param3, False)
				Case 3
					strMessage &= MarkUp("At", "", False) & MarkUp(IndexText, Theme.SyntaxColor.Param2, False)
				Case 4
					strMessage &= MarkUp("At", "", False) & MarkUp(IndexText, Theme.SyntaxColor.Param2, False) & MarkUpAssignTo(AssignTo, "Assign To")
				Case 5
					' ReturnAsText starts with a space, so ReturnAs 3 reads "Assign CSV To" and
					' ReturnAs 0 reads "Assign To".
					strMessage &= MarkUpAssignTo(AssignTo, $"Assign{ReturnAsText} To")
				Case 6
					strMessage &= MarkUpAssignTo(AssignTo, "Assign To")
				Case 9
					strMessage &= MarkUp(SearchText, Theme.SyntaxColor.Param2, False) & MarkUpAssignTo(AssignTo, "Assign Index To")
			End Select

			Return strMessage
		End Get
	End Property

	<JsonIgnore>
	<LiteDB.BsonIgnore>
	ReadOnly Property IndexText As String
		Get
			' A null or empty Index is shown as "First".
			If Not String.IsNullOrEmpty(Index) Then
				Return Index
			Else
				Return "First"
			End If
		End Get
	End Property

	<JsonIgnore>
	<LiteDB.BsonIgnore>
	Private ReadOnly Property AddValueMarkup As String
		Get
			If Not String.IsNullOrEmpty(AddValue) Then
				' ChrW(27) separates multiple values inside AddValue and is shown to the user as a
				' comma.
				Return AddValue.Replace(ChrW(27), ",")
			Else
				Return ""
			End If
		End Get
	End Property

	<JsonIgnore>
	<LiteDB.BsonIgnore>
	ReadOnly Property ReturnAsText As String
		Get
			Select Case ReturnAs
				Case 1
					Return " Json Array"
				Case 2
					Return " Markdown Table"
				Case 3
					Return " CSV"
				Case 4
					Return " HTML List"
				Case 5
					Return " HTML Ordered List"
				Case Else
					Return ""
			End Select
		End Get
	End Property

	<JsonIgnore>
	<LiteDB.BsonIgnore>
	ReadOnly Property OperationName As String
		Get
			Select Case Operation
				Case 0
					Return "Create"
				Case 1
					Return "Append"
				Case 2
					Return "Insert"
				Case 3
					Return "Delete"
				Case 4
					Return "Get Item"
				Case 5
					Return "Get All"
				Case 6
					Return "Get Count"
				Case 7
					Return "Sort Ascending"
				Case 8
					Return "Sort Descending"
				Case 9
					Return "Search For"
				Case Else
					Return ""
			End Select
		End Get
	End Property

	<JsonIgnore>
	<LiteDB.BsonIgnore>
	ReadOnly Property OfTypeText As String
		Get
			Select Case OfType
				Case 0
					Return "Text"
				Case 1
					Return "Number"
				Case 2
					Return "Date"
				Case Else
					Return ""
			End Select
		End Get
	End Property

	''' <summary>
	''' Serialises with the shared JsonSettings; every property marked JsonIgnore is left out of the
	''' output.
	''' </summary>
	Public Overrides Function ToString() As String
		Return JsonConvert.SerializeObject(Me, JsonSettings)
	End Function

End Class
