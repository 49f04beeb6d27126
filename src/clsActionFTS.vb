Imports Newtonsoft.Json
Imports LiteDB

Public Class clsActionFTS
	'Perform full text search and/or save a key/value to the database 
	' Operation = Set: Save a key Value  pair To the database
	' Operation = Get: Get a Value based on a key
	' Operation = Search: Do a full text search and return keys
	' Operation = Drop: Drops the FTS database
	Public Property _id As String
	Public Property ClassName As String = "FTS"
	Public Property ClassDesc As String = "Full Text Search"
	<JsonIgnore> <BsonIgnore>
	Public Property ClassGroup As String = "Data"

	Public Property SolutionBuiltIn As Boolean                      'Is the database solution built in or did we specify a path above
	Public Property SolutionName As String = ""                     'If solution built in, Database Name should equal solution name in order to search the correct path

	Private strDatabaseName As String = ""                          'Name of the database
	Public Property DatabaseName As String                          'Name of fts database
		Get
			Return strDatabaseName
		End Get
		Set(value As String)
			' Setting the same name keeps the cached connection string. Only a different name
			' clears it, and no other property does.
			If value <> strDatabaseName Then
				strDatabaseName = value
				'Force a rebuild of the connection string
				strConnectionString = ""
			End If
		End Set
	End Property
	Public Property Operation As String = "Set"                     'Operation - Set, Get, Delete, Search or Drop
	Public Property Key As String = ""                              'Key to save the text to
	Public Property Value As String = ""                            'Text to save to the database
	Public Property Limit As Integer = 1000                         'Maximum number of returns
	Public Property HardLimit As Boolean                            'If true, then limit is a hard limit - do not allow over 1000
	Public Property SearchReturn As Integer                         'Determines what is searched and returned - mimics preferences option
	Public Property SearchReturnAs As Integer                       'Return Type - 0 -Text , 1 - Json
	Public Property SearchHighlight As Boolean                      'Should we highlight the matches
	Public Property AssignTo As String = ""                         'Variable to assign to
	Public Property AssignCountTo As String = ""                    'Variable to assign the count of rows matched

	Private strMatchText As String = ""                             'Text to match
	Private strConnectionString As String = ""                      'Holds connection string until it needs to be rebuilt
	<JsonIgnore> <BsonIgnore>
	Public ReadOnly Property ActionDescriptionDatabaseName As String
		Get
			Dim strDBName As String
			' For a built-in solution the description shows the solution name, not
			' DatabaseName.
			If SolutionBuiltIn = False Then
				strDBName = DatabaseName
			Else
				strDBName = $"{SolutionName} (Solution)"
			End If
			Return strDBName
		End Get
	End Property

	<JsonIgnore> <BsonIgnore>
	Public ReadOnly Property ActionDescription As String
		Get
			Dim strDescription As String
			strDescription = MarkUp(Operation, "", False)
			' Drop leaves out the "In" word that the other operations get.
			If Operation = "Drop" Then
				strDescription &= MarkUp(ActionDescriptionDatabaseName, Theme.SyntaxColor.Param1, False)
			Else
				strDescription &= MarkUp("In", "", False) &
			MarkUp(ActionDescriptionDatabaseName, Theme.SyntaxColor.Param1, False)
			End If
			Select Case Operation
				Case "Set"
					'We're saving the key/pair
					strDescription &= MarkUp("Key", "", False) &
								MarkUp(Key, Theme.SyntaxColor.Param2, False) &
								MarkUp("=", "", False) &
								MarkUp(Value, Theme.SyntaxColor.Param2, False)
				Case "Get", "Delete"
					strDescription &= MarkUp("For Key", "", False) &
							MarkUp(Key, Theme.SyntaxColor.Param2, False) &
							MarkUpAssignTo(AssignTo, "Assign To")
				Case "Search"
					strDescription &= MarkUp("Search For", "", False)

					' Values other than 0, 1 or 2 add nothing to the description.
					Select Case SearchReturn
						Case 0
							strDescription &= MarkUp("Keys", "", False)
						Case 1
							strDescription &= MarkUp("Text", "", False)
						Case 2
							strDescription &= MarkUp("Keys And Text", "", False)
					End Select
					Select Case SearchReturnAs
						Case 0
							strDescription &= MarkUp("(Text)", "", False)
						Case 1
							strDescription &= MarkUp("(Json)", "", False)
					End Select

					' A Limit of zero or less leaves the limit out of the description.
					If Limit > 0 Then
						strDescription &= MarkUp("Limit", "", False) &
									MarkUp(Limit.ToString, Theme.SyntaxColor.Param3, False)
					End If

					strDescription &= MarkUp(Key, Theme.SyntaxColor.Param2, False) &
								MarkUpAssignTo(AssignTo, "Assign To")
				Case Else
					'Don't do anything
					strDescription &= MarkUpAssignTo(AssignTo, "Assign To")
			End Select
			Return strDescription
		End Get
	End Property

	Public Sub New()
		_id = UniqueKey
	End Sub

	<JsonIgnore> <BsonIgnore>
	Public ReadOnly Property ConnectionString As String

		Get
			' An empty string means the value must be rebuilt. FailIfMissing is added only if
			' NeedsCreating was read beforehand and returned true, and the cached text keeps
			' that choice until DatabaseName changes.
			If strConnectionString.Length = 0 Then
				strConnectionString = $"Provider=SQLite;Data Source={DatabasePath};Synchronous=Normal;Journal Mode=WAL;CacheSize=8000;Busy Timeout=5000;Min Pool Size=20;{IIf(blnNeedsCreating, "FailIfMissing=false;", "")}"
			End If
			Return strConnectionString
		End Get
	End Property

	Private blnNeedsCreating As Boolean
	<JsonIgnore> <BsonIgnore>
	Public ReadOnly Property NeedsCreating As Boolean
		Get
			' Reading this property also sets the flag that ConnectionString uses.
			If CheckFileExists(DatabasePath) Then
				blnNeedsCreating = False
			Else
				blnNeedsCreating = True
			End If
			Return blnNeedsCreating
		End Get
	End Property

	<JsonIgnore> <BsonIgnore>
	Public ReadOnly Property EmbeddedStorePath As String
		Get

			' DataPath is joined with no separator added, so it must end in one. Each read
			' makes sure the folder exists.
			Dim strDataFolder As String = $"{LocalSettings.DataPath}EmbeddedStore\"
			CheckDirectoryExistsOrCreate(strDataFolder, False)
			Return strDataFolder
		End Get
	End Property

	<JsonIgnore> <BsonIgnore>
	Public ReadOnly Property DatabasePath As String
		Get
			Return $"{EmbeddedStorePath}{AppendToEndIfCharMissing(DatabaseName, ".sqlite")}"
		End Get
	End Property

	<JsonIgnore> <BsonIgnore>
	Public ReadOnly Property MatchText As String
		Get
			Try
				' Built once per instance, so later changes to Key are not picked up. An empty
				' Key gives "", which is rebuilt on every read.
				If strMatchText.Length = 0 Then
					Dim lstString As List(Of String)
					Dim strKey As String

					strKey = Me.Key
					strKey = TrimInside(strKey)

					Dim blnQuoteDelimited As Boolean

					' A key already enclosed in single or double quotes skips word processing
					' and is treated as one phrase.
					blnQuoteDelimited = IsEnclosed(strKey, "'", "%")
					If blnQuoteDelimited = False Then blnQuoteDelimited = IsEnclosed(strKey, """", "%")

					' And, or and not become uppercase operators. Any other word that needs
					' quoting is wrapped in double quotes with inner quotes doubled, so a"b
					' becomes "a""b".
					If blnQuoteDelimited = False And OnlyContainsFTSCharacters(strKey) = False Then
						lstString = SplitToList(strKey, " ", False)
						Dim strItem As String
						Dim sb As New System.Text.StringBuilder
						For Each strItem In lstString
							Select Case strItem.ToLower
								Case "or", "not", "and"
									'Handle terms and wraps these as UPPERCASE because that's what the FTS engine likes
									strItem = strItem.ToUpper
								Case Else
									If OnlyContainsFTSCharacters(strItem) = False AndAlso IsEnclosed(strItem, """", "%") = False Then
										If strItem.Contains("""") Then strItem = strItem.Replace("""", """""")
										strItem = """" & strItem & """"
									End If
							End Select
							If sb.Length > 0 Then sb.Append(" ")
							sb.Append(strItem)
						Next
						strKey = sb.ToString
					End If
					' Outer single quotes are removed before the key is enclosed in quotes.
					If blnQuoteDelimited = True Then
						strKey = TrimStartAndEndIfEqualTo(strKey, "'")
						strKey = EncloseInQuotes(strKey)
					End If
					strMatchText = strKey
				End If
				Return strMatchText
			Catch
				' On failure the raw Key is returned and nothing is cached.
				Return Key
			End Try
		End Get
	End Property

	Overrides Function ToString() As String
		Return Newtonsoft.Json.JsonConvert.SerializeObject(Me, JsonSettings)
	End Function
	Function ToStringAsciiEncoded() As String
		' Uses the alternate serializer settings, unlike ToString.
		Return Newtonsoft.Json.JsonConvert.SerializeObject(Me, JsonSettingsCompresssedEncoded)
	End Function


End Class
