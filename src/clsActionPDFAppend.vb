Imports Newtonsoft.Json
Imports LiteDB

''' <summary>
''' Settings for a step that merges Files, Content and FolderPath documents into PDFFile.
''' </summary>
Public Class clsActionPDFAppend

	Public Property _id As String                                                   'Friendly Name
	Public Property ClassName As String = "PDFAppend"                               'We store the class name because in the DB we may be storing various types of actions and we need to know which we should be de-serializing
	Public Property ClassDesc As String = "Append To PDF Document"                  'Store a description of the action
	<JsonIgnore> <BsonIgnore>
	Public Property ClassGroup As String = "Documents"                              'This is the group that the action appears in the designer (Not serialized)
	Public Property PDFFile As String = ""                                          'Variable or path to pdf document
	Public Property Files As clsActionFileSelection                                 'Datatable holding the file paths to merge into the existing pdf
	Public Property Content As String = ""                                          'Variable or content to create a document from and merge
	Public Property FolderPath As String = ""                                       'A folder path to a folder containing text or pdf documents which need to be merged into the existing PDF
	Public Property RenameTo As String = ""                                         'If a document is added based on content, we give it what name
	Public Property DeleteAfter As Boolean                                          'Should we delete the original file after it has been merged
	''' <summary>
	''' Unlike the other text properties this starts as Nothing, which ActionDescription passes
	''' on when unset.
	''' </summary>
	Public Property AssignTo As String

	Sub New()
		_id = UniqueKey
		' Created here so ActionDescription can call Files.ActionDescription on a new
		' instance.
		Files = New clsActionFileSelection
	End Sub

	<JsonIgnore> <BsonIgnore>
	Public ReadOnly Property ActionDescription As String
		Get
			' FolderPath, RenameTo and DeleteAfter do not appear in the description.
			Return MarkUp(Content, Theme.SyntaxColor.Param1, False) & Files.ActionDescription & MarkUp("To", "", False) & MarkUp(PDFFile, Theme.SyntaxColor.Param2, False) & MarkUpAssignTo(AssignTo, "Assign To")
		End Get
	End Property

	Public Overrides Function ToString() As String
		Return Newtonsoft.Json.JsonConvert.SerializeObject(Me, JsonSettings)
	End Function
End Class
