' Holds the settings of an action that sends a document to the Azure Form Recognizer v2.1 REST API
' and turns the analysis into text or JSON. GetResults checks the credentials and the file, posts
' the file to the analyze URL chosen by Model, then polls the returned operation URL about once a
' second for up to a minute. By ReturnAs, a succeeded result goes to Results (page-shaped text
' built with clsTextMatrix, with tables from FormatCSV), to DocumentResults (field and value
' lines), to ResultsJson (the JSON without geometry), or back unchanged. GetResults and
' CheckConnection report failures as strings starting with "Error:" instead of throwing, and both
' send the key in the same Ocp-Apim-Subscription-Key header.
Imports System.Text
Imports ThinkAutomationCoreClasses

Public Class clsActionAzureForm
	Public Property _id As String
	Public Property ClassName As String
	Public Property ClassDesc As String
	''' <summary>
	''' Not written to JSON or LiteDB documents, so a loaded instance gets this value from the
	''' constructor.
	''' </summary>
	<Newtonsoft.Json.JsonIgnore()> <LiteDB.BsonIgnore()>
	Public Property ClassGroup As String
	Public Property AccessKey As String
	Public Property EndPoint As String
	Public Property File As String
	Public Property Model As String
	Public Property Locale As String
	Public Property Language As String
	Public Property Pages As String
	''' <summary>
	''' Picks the output of GetResults: 0 gives formatted text, 1 gives the trimmed JSON from
	''' ResultsJson, and any other value gives the raw JSON of the final poll.
	''' </summary>
	Public Property ReturnAs As Integer
	Public Property AssignTo As String

	Public Sub New()
		ClassName = "AzureForm"
		ClassDesc = "Azure Form Recognize"
		ClassGroup = "Azure"
		AccessKey = ""
		EndPoint = ""
		File = ""
		Model = "Layout"
		Locale = "en-US"
		Language = "en"
		Pages = ""
		AssignTo = ""
		' Each new instance gets its own key from TGlobals.UniqueKey; a deserialized instance has
		' this overwritten by the stored _id.
		_id = TGlobals.UniqueKey
	End Sub

	<Newtonsoft.Json.JsonIgnore()> <LiteDB.BsonIgnore()>
	Public ReadOnly Property ActionDescription As String
		Get
			' Any MarkUp call that fails is skipped, so the description may lack that part instead
			' of raising.
			On Error Resume Next
			ActionDescription = TGlobals.MarkUp("End Point", "", False) & TGlobals.MarkUp(EndPoint, "", False) & TGlobals.MarkUp(Model, TGlobals.Theme.SyntaxColor.Param1, False) & TGlobals.MarkUp(File, TGlobals.Theme.SyntaxColor.Param2, False) & TGlobals.MarkUpAssignTo(AssignTo, "Assign To")
		End Get
	End Property

	<Newtonsoft.Json.JsonIgnore()> <LiteDB.BsonIgnore()>
	Default Public ReadOnly Property URL(Name As String, ByVal sLanguage As String, ByVal sLocale As String, ByVal sPages As String) As String
		Get
			If Not Name.StartsWith("https://") Then Name = $"https://{Name.ToLower.Trim}.cognitiveservices.azure.com/"
			' The whole URL is lowercased and given a trailing slash, so a full endpoint with or
			' without a final "/" joins the same way.
			Dim sURL As String = $"{Name.ToLower.Trim.AppendForwardSlashIfMissing}formrecognizer/v2.1/"
			Select Case Model.ToLower
				Case "layout"
					' With sLanguage "en" and sPages "1-3" the result ends in
					' "layout/analyze?language=en&Pages=1-3"; an empty sPages omits the Pages
					' parameter.
					sURL &= $"layout/analyze?language={sLanguage}{IIf(sPages.Length > 0, $"&Pages={sPages}", "")}"
				Case "invoice"
					sURL &= "prebuilt/invoice/analyze?includeTextDetails=true"
				Case "businesscard"
					sURL &= $"prebuilt/businessCard/analyze?includeTextDetails=true&locale={sLocale}"
				Case "receipt"
					sURL &= $"prebuilt/receipt/analyze?includeTextDetails=true&locale={sLocale}"
				Case "iddocument"
					' A Model value matching none of these cases leaves the URL at the bare
					' "formrecognizer/v2.1/" base.
					sURL &= "prebuilt/idDocument/analyze"
			End Select
			Return sURL
		End Get
	End Property

	Public ReadOnly Property URLGetModels(Name As String) As String
		Get
			If Not Name.StartsWith("https://") Then Name = $"https://{Name.ToLower.Trim}.cognitiveservices.azure.com/"
			Return $"{Name.ToLower.Trim.AppendForwardSlashIfMissing}formrecognizer/v2.1/custom/models?op=full"
		End Get
	End Property

	Public Function CheckConnection(AzureAccount As String, AzureKey As String) As String
		Try
			' Or evaluates both sides, so a Nothing account or key raises inside the Try and comes
			' back as an "Error:" string from the Catch.
			If AzureAccount.Length = 0 Or AzureKey.Length = 0 Then Return "Error: No Azure credentials"
			Dim Http As New clsHttpRest
			' The custom-models listing serves as the test request; only its success status is
			' checked, and the body is not read.
			Http.URL = URLGetModels(AzureAccount)
			Http.Addheader("Ocp-Apim-Subscription-Key", AzureKey)
			Http.SendRequest()
			If Http.LastStatusSuccess Then
				Return "Connected successfully"
			Else
				Return $"Error: Could not connect: {Http.LastError}"
			End If
		Catch : Return $"Error: {Err.Description}" : End Try
	End Function


	Public Function GetResults(AzureAccount As String, AzureKey As String, FilePath As String, Language As String, Locale As String, Pages As String) As String
		Try
			If AzureAccount.Length = 0 Or AzureKey.Length = 0 Then Return "Error: No Azure credentials"
			Dim Http As New clsHttpRest

			' The empty branch is the pass case: only a non-empty path to an existing file reaches
			' the upload below.
			If FilePath.Length > 0 Then
				If FilePath.CheckFileExists Then

				Else
					Return $"Error: Could not analyze {FilePath}. File does not exist"
				End If
			Else
				Return $"Error: No file to analyze"
			End If

			' The analyze route comes from the Model property, while language, locale and pages
			' come from the arguments.
			Http.URL = URL(AzureAccount, Language, Locale, Pages)
			Http.Addheader("Ocp-Apim-Subscription-Key", AzureKey)
			Http.Verb = "POST"
			Http.ContentType = FilePath.FileNameMimeType
			Http.UploadFile = FilePath

			Http.SendRequest()
			If Http.LastStatusSuccess Then
				' Analyze is asynchronous in this API: the POST answers with an Operation-Location
				' URL, and the result is fetched from there.
				Dim sResultsURL As String = Http("Operation-Location")
				Dim sStatus As String = ""
				Dim sReturnData As String = ""
				If sResultsURL.Length > 0 Then
					' The first poll waits one second, giving the service time to start.
					Threading.Thread.Sleep(1000)
					Dim j As Chilkat.JsonObject
					' The one-minute deadline starts after the initial wait and bounds the total
					' polling time.
					Dim dtTimeout As Date = Now.AddMinutes(1)
					Do
						Dim HttpResults As New clsHttpRest
						HttpResults.URL = sResultsURL
						HttpResults.Addheader("Ocp-Apim-Subscription-Key", AzureKey)
						' Each poll uses a fresh request object carrying only the key header, and
						' the response body is kept for the formatting step.
						sReturnData = HttpResults.SendRequest
						j = New Chilkat.JsonObject
						If j.Load(sReturnData) Then
							sStatus = j.StringOf("status").ToLower
							Select Case sStatus
								' Only these two in-progress states add a one-second pause before
								' the next poll.
								Case "notstarted", "running"
									Threading.Thread.Sleep(1000)
							End Select
						Else
							' This exact text is one of the loop's stop conditions and is also
							' reported in the error message below.
							sStatus = "Invalid json returned"
						End If
					Loop Until sStatus = "succeeded" Or sStatus = "failed" Or sStatus = "Invalid json returned" Or Now > dtTimeout
					If sStatus = "succeeded" Then
						Select Case ReturnAs
							Case 0
								Select Case Model.ToLower
									Case "layout" : Return Results(sReturnData)
									Case "invoice" : Return Results(sReturnData)
									' Business cards and receipts are listed as named fields, so
									' they use DocumentResults; every other model gets the
									' positional page layout.
									Case "businesscard" : Return DocumentResults(sReturnData)
									Case "receipt" : Return DocumentResults(sReturnData)
									Case "iddocument" : Return Results(sReturnData)
									Case Else : Return Results(sReturnData)
								End Select
							Case 1
								Return ResultsJson(sReturnData)
							Case Else
								Return sReturnData
						End Select
					End If
					' A status that is not "succeeded" is reported as is, for example "Error:
					' Analyze Failed: failed", unless the deadline has passed, in which case it
					' becomes "Timeout".
					If Now > dtTimeout Then sStatus = "Timeout"
					Return $"Error: Analyze Failed: {sStatus}"
				Else
					Return $"Error: No results returned"
				End If
			Else
				Return $"Error: Could not connect: {Http.LastError}"
			End If
		Catch : Return $"Error: Analyze Failed: {Err.Description}" : End Try
	End Function


	''' <summary>
	''' Removes geometry, appearance and per-word detail from the analysis JSON while keeping its
	''' structure, then returns it indented; unreadable JSON gives "".
	''' </summary>
	Public ReadOnly Property ResultsJson(Json As String) As String
		Get
			Try
				Dim j As New Chilkat.JsonObject
				If j.Load(Json) Then
					Dim JsonOut As New StringBuilder
					Dim i As Integer
					' Each of the three sections is optional; a missing one is skipped and the
					' others are still trimmed.
					Dim jArrayReadResults As Chilkat.JsonArray = j.ArrayOf("analyzeResult.readResults")
					If jArrayReadResults IsNot Nothing Then
						For i = 0 To jArrayReadResults.Size - 1
							Dim jPage As Chilkat.JsonObject = jArrayReadResults.ObjectAt(i)
							If jPage IsNot Nothing Then
								jPage.Delete("angle")
								jPage.Delete("width")
								jPage.Delete("height")
								jPage.Delete("unit")
								Dim jLines As Chilkat.JsonArray = jPage.ArrayOf("lines")
								For ii = 0 To jLines.Size - 1
									Dim jLine As Chilkat.JsonObject = jLines.ObjectAt(ii)
									jLine.Delete("boundingBox")
									jLine.Delete("appearance")
									jLine.Delete("words")
								Next
							End If
						Next
					End If
					Dim jArrayPageResults As Chilkat.JsonArray = j.ArrayOf("analyzeResult.pageResults")
					If jArrayPageResults IsNot Nothing Then
						For i = 0 To jArrayPageResults.Size - 1
							Dim jPage As Chilkat.JsonObject = jArrayPageResults.ObjectAt(i)
							If jPage IsNot Nothing Then
								Dim jTables As Chilkat.JsonArray = jPage.ArrayOf("tables")
								For ii = 0 To jTables.Size - 1
									Dim jTable As Chilkat.JsonObject = jTables.ObjectAt(ii)
									Dim jCells As Chilkat.JsonArray = jTable.ArrayOf("cells")
									For iii = 0 To jCells.Size - 1
										Dim jCell As Chilkat.JsonObject = jCells.ObjectAt(iii)
										jCell.Delete("boundingBox")
										jCell.Delete("elements")
									Next
									jTable.Delete("boundingBox")
								Next
							End If
						Next
					End If
					Dim jArrayDocumentResults As Chilkat.JsonArray = j.ArrayOf("analyzeResult.documentResults")
					If jArrayDocumentResults IsNot Nothing Then
						For i = 0 To jArrayDocumentResults.Size - 1
							' For array fields the listed keys are removed from every element; for
							' other fields they are removed from the field itself, and all
							' remaining members stay.
							Dim jFields As Chilkat.JsonObject = jArrayDocumentResults.ObjectAt(i).ObjectOf("fields")
							If jFields IsNot Nothing Then
								For ii = 0 To jFields.Size - 1
									Dim jField As Chilkat.JsonObject = jFields.ObjectAt(ii)
									If jField IsNot Nothing Then
										Dim jValueArray As Chilkat.JsonArray = jField.ArrayOf("valueArray")
										If jValueArray IsNot Nothing Then
											For iii = 0 To jValueArray.Size - 1
												Dim jValueObject As Chilkat.JsonObject = jValueArray.ObjectAt(iii)
												If jValueObject IsNot Nothing Then
													jValueObject.Delete("valueString")
													jValueObject.Delete("boundingBox")
													jValueObject.Delete("page")
													jValueObject.Delete("confidence")
													jValueObject.Delete("elements")
												End If
											Next
										Else
											jField.Delete("valueString")
											jField.Delete("boundingBox")
											jField.Delete("page")
											jField.Delete("confidence")
											jField.Delete("elements")
										End If
									End If
								Next
							End If
						Next
					End If
					' Non-compact output puts each member on its own line.
					j.EmitCompact = False
					Return j.Emit()
				Else
					Return ""
				End If
			Catch : TGlobals.SystemError("clsActionAzureForm.ResultsJson", "") : Return "" : End Try
		End Get
	End Property


	''' <summary>
	''' Lists the recognized fields of each document as text lines, with a blank line after each
	''' document; JSON without documentResults falls back to Results.
	''' </summary>
	Public ReadOnly Property DocumentResults(Json As String) As String
		Get
			Try
				Dim j As New Chilkat.JsonObject
				' Unlike the other failure paths here, invalid JSON returns an error text rather
				' than "".
				If Not j.Load(Json) Then Return "Error: Invalid json"

				Dim jA As Chilkat.JsonArray = j.ArrayOf("analyzeResult.documentResults")
				If jA Is Nothing Then Return Results(Json)

				Dim sJSONText As New StringBuilder
				Dim i, ii, iii As Integer
				For i = 0 To jA.Size - 1
					Dim jFields As Chilkat.JsonObject = jA.ObjectAt(i).ObjectOf("fields")
					If jFields Is Nothing Then Continue For
					For ii = 0 To jFields.Size - 1
						Dim jField As Chilkat.JsonObject = jFields.ObjectAt(ii)
						If jField IsNot Nothing Then
							Dim sFieldName As String = jFields.NameAt(ii)
							Dim sType As String = jField.StringOf("type")
							Dim jValueArray As Chilkat.JsonArray = jField.ArrayOf("valueArray")
							If jValueArray IsNot Nothing Then
								' An "array" field such as line items is printed as numbered rows,
								' one per element, for example "1: Name: Apple, Quantity: 2", with
								' each element's sub-fields joined by commas.
								If sType = "array" Then
									sJSONText.AppendLine("")
									Dim sSubText As New StringBuilder
									For iii = 0 To jValueArray.Size - 1
										' Each element's sub-fields are read from its valueObject,
										' and their names replace sFieldName while the row is
										' built.
										Dim jValueObject As Chilkat.JsonObject = jValueArray.ObjectAt(iii).ObjectOf("valueObject")
										Dim iLine As Integer = iii + 1
										sSubText.Append($"{iLine.ToString}: ")
										For iv = 0 To jValueObject.Size - 1
											Dim jV As Chilkat.JsonObject = jValueObject.ObjectAt(iv)
											sFieldName = jValueObject.NameAt(iv)
											If iv > 0 Then sSubText.Append(", ")
											sSubText.Append(JsonText(jV, sFieldName, True))
										Next
										sSubText.AppendLine()
									Next
									sJSONText.AppendLine(sSubText.ToString)
								Else
									' A valueArray on a field of any other type prints one line
									' per element, each under the field's own name.
									For iii = 0 To jValueArray.Size - 1
										Dim jV As Chilkat.JsonObject = jValueArray.ObjectAt(iii)
										If jV Is Nothing Then Continue For
										sJSONText.AppendLine(JsonText(jV, sFieldName))
									Next
								End If
							Else
								sJSONText.AppendLine(JsonText(jField, sFieldName))
							End If
						End If
					Next
					' An empty field still adds an empty line here, because JsonText returns ""
					' for it.
					sJSONText.AppendLine("")
				Next
				Return sJSONText.ToString
			Catch : Return "" : End Try
		End Get
	End Property


	''' <summary>
	''' Formats one field as "Name: value" or returns "" when no value is found; padding lines the
	''' values up in a column.
	''' </summary>
	Private Function JsonText(J As Chilkat.JsonObject, FieldName As String, Optional NoPadding As Boolean = False) As String
		Try
			Dim sValue As String = ""
			Dim sType As String = J.StringOf("type")
			' A field without a type is treated as a string, so its valueString or text is used.
			If String.IsNullOrEmpty(sType) Then sType = "string"
			Select Case sType
				Case "date" : sValue = J.StringOf("valueDate")
				Case "time" : sValue = J.StringOf("valueTime")
				Case Else
					' valueString wins over text; a field that has neither yields "" and no line.
					If J.HasMember("valueString") Then
						sValue = J.StringOf("valueString")
					ElseIf J.HasMember("text") Then
						sValue = J.StringOf("text")
					End If
			End Select
			If sValue.Length > 0 Then
				Dim sFieldNameOut As String = $"{FieldName}: "
				' "Total: " is padded to 25 characters and a space is then added, so values start
				' at column 26; without padding, "Qty" and "2" give "Qty:  2".
				If Not NoPadding Then sFieldNameOut = sFieldNameOut.PadRight(25)
				Return $"{sFieldNameOut} {sValue}"
			Else
				Return ""
			End If
		Catch : Return "" : End Try
	End Function


	''' <summary>
	''' Lays text pieces onto a character grid by row and column; Page then renders the grid with
	''' runs of blank columns collapsed.
	''' </summary>
	Private Class clsTextMatrix
		Private Lines As New List(Of String)
		Private Rows As Integer
		Private Cols As Integer
		''' <summary>
		''' Pieces are appended, never overwritten: when the row already reaches past Col, the new
		''' text follows the existing text after one space.
		''' </summary>
		Default Public WriteOnly Property Text(Row As Integer, Col As Integer) As String
			Set(Value As String)
				Try

					If Row >= Lines.Count Then
						Rows = Row
						' The loop adds enough rows for Lines(Row) to exist: with 2 lines and Row
						' 5 it adds 4, for indexes 2 to 5.
						For i As Integer = Lines.Count To Rows
							Lines.Add("")
						Next
					End If
					' Cols tracks the widest line seen; Page pads every line to
					' this width.
					If Col + Value.Length > Cols Then
						Cols = Col + Value.Length
					End If
					Dim sLine As String = Lines(Row)
					' Padding only widens a short row; if the row already has 5 characters and Col
					' is 3, "abc" lands after them as "Hello abc".
					If sLine.Length < Col Then
						sLine = sLine.PadRight(Col)
					End If
					' At column 0 no separator is added, so text placed there joins directly onto
					' the row's existing text.
					If Col > 0 Then
						If Not sLine.EndsWith(" ") Then sLine &= " "
					End If
					sLine &= Value
					' The row can end past Col plus the text length once the text has been pushed
					' right, so the width is checked again on the real row.
					If sLine.Length > Cols Then Cols = sLine.Length
					Lines(Row) = sLine

				Catch : End Try
			End Set
		End Property
		''' <summary>
		''' Rendering keeps the first blank column of each run and drops the rest, so "ab   cd"
		''' becomes "ab cd"; a column that is blank in every row at position 0 is dropped too.
		''' </summary>
		Public ReadOnly Property Page As String
			Get
				Try

					Dim sText As New StringBuilder
					Dim sPage As New StringBuilder
					Dim EmptyCols As New List(Of Integer)
					Rows = Lines.Count - 1
					For i As Integer = 0 To Rows
						' Padding to Cols + 1 keeps every Substring(Col, 1) below within the row
						' for Col up to Cols.
						Lines(i) = Lines(i).PadRight(Cols + 1)
					Next
					For Col As Integer = 0 To Cols
						Dim EmptyCol As Boolean = True
						For Row As Integer = 0 To Rows
							' A blank column counts as empty only if the column to its left is
							' blank in every row as well, so one space stays between text pieces.
							If Col > 0 Then
								If Lines(Row).Substring(Col - 1, 1) <> " " Then
									EmptyCol = False
									Exit For
								End If
							End If
							If Lines(Row).Substring(Col, 1) <> " " Then
								EmptyCol = False
								Exit For
							End If
						Next
						If EmptyCol Then EmptyCols.Add(Col)
					Next
					' With no rows, Rows is -1 and the page comes out as "".
					For Row As Integer = 0 To Rows
						sText.Clear()
						For Col As Integer = 0 To Cols
							If EmptyCols.Contains(Col) Then Continue For
							sText.Append(Lines(Row).Substring(Col, 1))
						Next
						sPage.AppendLine(sText.ToString)
					Next
					Return sPage.ToString
				Catch : Return "" : End Try
			End Get
		End Property
	End Class

	''' <summary>
	''' Rebuilds each page as plain text that keeps the approximate positions of the recognized
	''' lines, then inserts each table as a pipe table near its top edge; failures are logged and
	''' give "".
	''' </summary>
	Public ReadOnly Property Results(Json As String) As String
		Get
			Try
				Dim PageData As New List(Of StringBuilder)
				Dim i As Integer
				Dim j As New Chilkat.JsonObject
				Dim AppCoordinates As Boolean
				Dim jLines As Chilkat.JsonArray
				Dim dX, dY As Double
				Dim iRow, iCol As Integer
				Dim sText As String
				Dim iPage, iMaxTopPixel As Integer
				Dim Matrix As New List(Of clsTextMatrix)

				If Not j.Load(Json) Then Return "Error: Invalid json"
				Dim jArrayReadResults As Chilkat.JsonArray = j.ArrayOf("analyzeResult.readResults")
				' The read results are placed first, and the table pass below refers back to this
				' array's page units.
				For i = 0 To jArrayReadResults.Size - 1
					Dim jPage As Chilkat.JsonObject = jArrayReadResults.ObjectAt(i)
					iPage = jPage.IntOf("page")
					' The page's unit decides how coordinates are scaled to rows and columns
					' below.
					If jPage.StringOf("unit") = "pixel" Then AppCoordinates = True Else AppCoordinates = False
					' One builder and one matrix are added for each new page number, and iPage
					' then becomes the zero-based index into them.
					If PageData.Count < iPage Then PageData.Add(New StringBuilder)
					If Matrix.Count < iPage Then Matrix.Add(New clsTextMatrix)
					iPage -= 1
					jLines = jPage.ArrayOf("lines")
					For ii = 0 To If(jLines Is Nothing, -1, jLines.Size - 1)
						If Not Json.Contains($"#/readResults/{i}/lines/{ii}/") Then   'Skip lines that the results refer to by path
							Dim jLine As Chilkat.JsonObject = jLines.ObjectAt(ii)
							Dim jBox As Chilkat.JsonArray = jLine.ArrayOf("boundingBox")
							' The first two numbers of the bounding box are the x and y of its
							' first point, used here as the line's position.
							dX = jBox.StringAt(0).DblFromString
							dY = jBox.StringAt(1).DblFromString
							' Non-pixel units scale x by 20 and y by 12. For x 1.23 and y 2.5 this
							' gives 24.6, rounded to 25, which stays 25 on the grid of 5; the row
							' is 30.
							If Not AppCoordinates Then
								dX = dX * 20
								dY = dY * 12
								dX = Math.Round(dX, 0, MidpointRounding.AwayFromZero)
								dY = Math.Round(dY, 0, MidpointRounding.AwayFromZero)

								'Round off numbers to nearest whole 5

								dX = Math.Round(dX / 5) * 5

							Else		'Use pixel coordinates
								' In pixels, x 1000 gives 12.5, rounded to 13, then 15 on the grid
								' of 5; y 480 gives row 6.
								dX = dX / 80
								dY = dY / 80
								dX = Math.Round(dX, 0, MidpointRounding.AwayFromZero)
								dY = Math.Round(dY, 0, MidpointRounding.AwayFromZero)

								'Round off numbers to nearest whole 5

								dX = Math.Round(dX / 5) * 5

							End If
							' The grid of 5 makes nearby lines share a column start, so rows with
							' slightly different indents line up.
							iRow = CInt(dY)
							iCol = CInt(dX)
							sText = jLine.StringOf("text")
							'Add text at a specific row/column and build a page of results
							Matrix(iPage)(iRow, iCol) = sText
						End If
					Next
					' The page is rendered only after all its lines have been placed, because Page
					' measures column widths over the whole grid.
					PageData(iPage).Append(Matrix(iPage).Page)
				Next

				'
				'Deal with tables
				'
				Dim jArrayPageResults As Chilkat.JsonArray = j.ArrayOf("analyzeResult.pageResults")
				If jArrayPageResults IsNot Nothing Then
					For i = 0 To jArrayPageResults.Size - 1
						Dim jPage As Chilkat.JsonObject = jArrayPageResults.ObjectAt(i)
						iPage = jPage.IntOf("page")
						Dim jTables As Chilkat.JsonArray = jPage.ArrayOf("tables")
						iPage -= 1
						For ii = 0 To jTables.Size - 1
							Dim jTable As Chilkat.JsonObject = jTables.ObjectAt(ii)
							Dim jCells As Chilkat.JsonArray = jTable.ArrayOf("cells")
							Dim jCSV As New Chilkat.Csv
							' The cells go into a Csv by their row and column indexes, so their
							' order in the JSON does not matter.
							For iii = 0 To jCells.Size - 1
								Dim jCell As Chilkat.JsonObject = jCells.ObjectAt(iii)
								iRow = jCell.IntOf("rowIndex")
								iCol = jCell.IntOf("columnIndex")
								sText = jCell.StringOf("text")
								jCSV.SetCell(iRow, iCol, sText)
								' The table's vertical position comes only from its top-left cell,
								' scaled with the same factors as the text, so it matches a
								' rendered row number.
								If iRow = 0 And iCol = 0 Then
									dY = jCell.ArrayOf("boundingBox").StringAt(1).DblFromString
									' The unit is taken from the read result at the same page
									' index, so the two arrays are expected to line up page by
									' page.
									If jArrayReadResults.ObjectAt(iPage).StringOf("unit") = "pixel" Then dY = dY / 80 Else dY = dY * 12
									dY = Math.Round(dY, 0, MidpointRounding.AwayFromZero)
									iMaxTopPixel = CInt(dY)
								End If
							Next
							Dim sCSV As String = FormatCSV(jCSV)
							' A position of 0 is handled like an unknown position, so that table
							' is appended after the page text instead of at the top.
							If iMaxTopPixel > 0 Then 'Insert the table in the right location
								Dim lStrings As List(Of String) = PageData(iPage).ToString.StringLinesToList
								PageData(iPage).Clear()
								For iLine As Integer = 0 To lStrings.Count - 1
									' The table goes before the existing line at the computed row,
									' for example before the fifth line when the row is 4.
									If iLine = iMaxTopPixel Then PageData(iPage).AppendLine(sCSV)
									PageData(iPage).AppendLine(lStrings(iLine))
								Next
								' A table below the page's last text line follows the text.
								If iMaxTopPixel >= lStrings.Count Then PageData(iPage).AppendLine(sCSV)
							Else
								PageData(iPage).AppendLine(sCSV)
							End If
						Next
					Next
				End If

				Dim sText1 As New StringBuilder
				For Each sb In PageData
					sText1.AppendLine(sb.ToString)
				Next
				' Each page's text is followed by an extra line break before repeated blank lines
				' are reduced.
				Return sText1.ToString.RemoveRepeatedBlankLines
			Catch : TGlobals.SystemError("clsActionAzureForm.Results", "") : Return "" : End Try
		End Get
	End Property

	''' <summary>
	''' Renders a Csv as a pipe table with each column padded to its longest cell, a dash rule under
	''' the first row, and a blank line before and after; failures are logged and give "".
	''' </summary>
	Private Function FormatCSV(CSV As Chilkat.Csv) As String
		Try
			Dim sCell As String
			Dim iLen As Integer
			Dim ColWidth As New Dictionary(Of Integer, Integer)
			Dim iRow, iCol As Integer

			Dim sbCSV As New StringBuilder
			Dim sbRow As New StringBuilder
			sbCSV.AppendLine("")

			'Get col widths
			Dim bContainsText As Boolean
			' Widths are set per column index across all rows, so rows with fewer columns still
			' line up.
			For iRow = 0 To CSV.NumRows - 1
				For iCol = 0 To CSV.GetNumCols(iRow) - 1
					sCell = CSV.GetCell(iRow, iCol).StripQuotes
					If ColWidth.ContainsKey(iCol) Then
						iLen = ColWidth(iCol)
						If sCell.Length > iLen Then ColWidth(iCol) = sCell.Length
					Else
						ColWidth.Add(iCol, sCell.Length)
					End If
				Next
			Next

			'Compose table
			For iRow = 0 To CSV.NumRows - 1
				sbRow.Clear()
				' Cells with "Item","Qty" over "Apple","10" give widths 5 and 3, producing "| Item
				' | Qty | " and "| Apple | 10  | ".
				sbRow.Append("| ")
				bContainsText = False
				For iCol = 0 To CSV.GetNumCols(iRow) - 1
					sCell = CSV.GetCell(iRow, iCol).StripQuotes
					' A row whose cells are all empty is dropped below, together with the dash
					' rule when that row is the first one.
					If sCell.Length > 0 Then bContainsText = True
					If ColWidth.ContainsKey(iCol) Then
						iLen = ColWidth(iCol)
						If sCell.Length < iLen Then sCell = sCell.PadRight(iLen)
					End If
					sbRow.Append(sCell & " | ")
				Next
				sbRow.Append(Environment.NewLine)
				' The dash rule has two more dashes than the width of each column, for the spaces
				' around a cell: "|-------|-----|" for widths 5 and 3.
				If iRow = 0 Then
					sbRow.Append("|")
					For iCol = 0 To CSV.GetNumCols(0) - 1
						sCell = CSV.GetCell(0, iCol).StripQuotes
						If ColWidth.ContainsKey(iCol) Then
							iLen = ColWidth(iCol)
						Else
							iLen = sCell.Length
						End If
						' The dashes are counted from the column widths, so the rule matches the
						' padded cells above it.
						sbRow.Append(New String("-"c, iLen + 2) & "|")
					Next
					sbRow.Append(Environment.NewLine)
				End If
				' The rule sits in the same buffer as the first row, so both are written or both
				' are skipped.
				If bContainsText Then sbCSV.Append(sbRow.ToString)
			Next
			sbCSV.AppendLine("")
			Return sbCSV.ToString
		Catch : TGlobals.SystemError("clsActionAzureForm.FormatCSV", "") : Return "" : End Try
	End Function

	''' <summary>
	''' Serializes the action with TGlobals.JsonSettings; the properties marked JsonIgnore are left
	''' out of the text.
	''' </summary>
	Public Overrides Function ToString() As String
		Return Newtonsoft.Json.JsonConvert.SerializeObject(Me, TGlobals.JsonSettings)
	End Function
End Class
