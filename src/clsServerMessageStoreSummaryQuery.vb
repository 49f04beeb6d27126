' Describes a filter over the MessageStore table and carries totals for its results. SQLStatement
' builds a parameterized SELECT from whichever filters are set. FromId and ToId turn the date
' range into bounds on the string Id, and SearchTextWithPercents prepares the LIKE pattern. Call
' SetFromToDate before building the SQL so that a one-sided date range still applies.
Imports Newtonsoft.Json

Public Class clsServerMessageStoreSummaryQuery
	Public Property SolutionId As String = ""
	Public Property AutomationId As String = ""
	Public Property FromExecutionDate As DateTime
	Public Property ToExecutionDate As DateTime
	Public Property SearchText As String = ""
	Public Property Flag As Integer
	Public Property Success As Integer
	Public Property Failed As Integer
	Public Property Bytes As Long
	Public Property ExecuteMS As Long
	Public Property Automations As List(Of clsServerMessageStoreSummaryQueryItem)
	''' <summary>
	''' Lookup by automation id, kept out of JSON. Only the Automations list is serialized.
	''' </summary>
	<JsonIgnore()>
	Public Property AutomationsDict As Dictionary(Of String, clsServerMessageStoreSummaryQueryItem)
	<JsonIgnoreAttribute()>
	Public ReadOnly Property FromId As String
		Get
			' Pads the date's hex with zeros and cuts it to 24 characters, giving the smallest Id
			' for that date. ToId pads with f's to give the largest. Example: a hex prefix
			' "65a1b2c3" gives "65a1b2c3" followed by sixteen zeros.
			Return Truncate(DateAsUnixEpochHex(FromExecutionDate) & "00000000000000000000000", 24)
		End Get
	End Property
	<JsonIgnoreAttribute()>
	Public ReadOnly Property ToId As String
		Get
			Return Truncate(DateAsUnixEpochHex(ToExecutionDate) & "fffffffffffffffffffffffff", 24)
		End Get
	End Property
	<JsonIgnoreAttribute()>
	Public ReadOnly Property SQLStatement(DatabaseType As Integer) As String
		Get
			Dim SQLText As New System.Text.StringBuilder
			Dim SQLWhere As New System.Text.StringBuilder
			Dim TrueFalse As String

			SQLText.Append("SELECT MessageSize,AutomationId,AutomationSuccess,AutomationDate,AutomationExecutionTime ")
			SQLText.Append("FROM MessageStore ")

			If Not String.IsNullOrEmpty(SolutionId) Then
				SQLWhere.Append("SolutionId=@SolutionId")
			End If

			' A Flag of 0 means no flag filter.
			If Flag > 0 Then
				If SQLWhere.Length > 0 Then
					SQLWhere.Append(" AND ")
				End If
				SQLWhere.Append("MessageFlags=@Flag")
			End If

			If Not String.IsNullOrEmpty(AutomationId) Then
				If SQLWhere.Length > 0 Then
					SQLWhere.Append(" AND ")
				End If
				SQLWhere.Append("AutomationId=@AutomationId")
			End If

			If HasFromToDate Then
				If SQLWhere.Length > 0 Then
					SQLWhere.Append(" AND ")
				End If
				' Both bounds are exclusive, and Id is compared against them as a string.
				SQLWhere.Append("(Id > @FromId AND Id < @ToId)")
			End If

			If Not String.IsNullOrEmpty(SearchText) Then

				TrueFalse = "LIKE"
				' PostgreSQL's LIKE is case-sensitive, so ILIKE is used there. The same
				' @SearchText parameter is used for all four columns, and the caller binds every
				' named parameter.
				If DatabaseType = eDatabaseTypes.PostgreSQL Then
					TrueFalse = "ILIKE"
				End If

				If SQLWhere.Length > 0 Then
					SQLWhere.Append(" AND ")
				End If
				SQLWhere.Append($"(Subject {TrueFalse} @SearchText OR SentFrom {TrueFalse} @SearchText OR SentTo {TrueFalse} @SearchText OR AutomationReturnValue {TrueFalse} @SearchText)")
			End If

			If SQLWhere.Length > 0 Then SQLText.Append("WHERE " & SQLWhere.ToString)
			SQLText.Append(" ORDER BY Id")

			Return SQLText.ToString

		End Get
	End Property
	<JsonIgnoreAttribute()>
	Public ReadOnly Property SearchTextWithPercents As String
		Get
			Dim NewTerm As String
			Try
				NewTerm = SearchText.Trim

				' Adds a missing % at either end. Example: "abc" gives "%abc%", and "%abc" gives
				' "%abc%". Blank text gives "".
				If NewTerm.Length > 0 Then
					If Not NewTerm.StartsWith("%") Then
						NewTerm = "%" & NewTerm
					End If

					If Not NewTerm.EndsWith("%") Then
						NewTerm = NewTerm & "%"
					End If
				End If

				Return NewTerm
			Catch ex As Exception
				Return SearchText
			End Try
		End Get
	End Property
	<JsonIgnoreAttribute()>
	Public ReadOnly Property HasFromToDate As Boolean
		Get
			If FromExecutionDate <> Date.MinValue And ToExecutionDate <> Date.MinValue Then
				Return True
			Else
				Return False
			End If
		End Get
	End Property
	Public Sub SetFromToDate()
		Try
			' Fills the missing end of a one-sided range with a fixed far-past or far-future date,
			' so HasFromToDate becomes true. With neither date set, nothing changes.
			If FromExecutionDate <> DateTime.MinValue Or ToExecutionDate <> DateTime.MinValue Then
				If FromExecutionDate = DateTime.MinValue Then
					FromExecutionDate = New Date(1900, 1, 1)
				End If
				If ToExecutionDate = DateTime.MinValue Then
					ToExecutionDate = New Date(2100, 12, 31)
				End If
			End If
		Catch ex As Exception

		End Try
	End Sub
End Class
