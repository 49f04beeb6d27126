' Holds the settings for converting PDF files to another format, PNG by default, with resolution,
' colour, page range and TIFF options. The constructor assigns a new id and a fresh
' clsActionFileSelection, so Files is set before ActionDescription reads it. ActionDescription
' chains the file selection's own description, the target format, an optional folder, a delete
' note and the assign-to text.
Imports Newtonsoft.Json
Imports LiteDB

Public Class clsActionPDFConvert

    Public Property _id As String
    Public Property ClassName As String = "PDFConvert"
    Public Property ClassDesc As String = "Convert PDF Document"
    <JsonIgnore>
    <BsonIgnore>
    Public Property ClassGroup As String = "Documents"
    Public Property ConvertTo As String = "PNG"
    Public Property Files As clsActionFileSelection
    Public Property RenameTo As String = ""
    Public Property AssignTo As String = ""
    Public Property FolderPath As String = ""
    Public Property DeleteAfter As Boolean
    Public Property Resolution As String = "300"
    Public Property Color As Boolean = True
    Public Property PageRange As String = ""
    Public Property MultiFrameImage As Boolean
    Public Property TiffCompression As String = ""

    Public Property Width As Integer
    Public Property Height As Integer

    Public Sub New()
        _id = TGlobals.UniqueKey
        Files = New clsActionFileSelection
    End Sub

    <JsonIgnore>
    <BsonIgnore>
    Public ReadOnly Property ActionDescription() As String
        Get
            Dim result As String = Files.ActionDescription & TGlobals.MarkUp("To", "", False) & TGlobals.MarkUp(Me.ConvertTo, TGlobals.Theme.SyntaxColor.Param2, False)

            ' An empty FolderPath adds no "Save In" fragment.
            If Me.FolderPath.Length > 0 Then result &= TGlobals.MarkUp("Save In", "", False) & TGlobals.MarkUp(Me.FolderPath, TGlobals.Theme.SyntaxColor.Param2, False)
            If Me.DeleteAfter Then result &= TGlobals.MarkUp("(Delete After)", TGlobals.Theme.SyntaxColor.Param3, False)

            result &= TGlobals.MarkUpAssignTo(Me.AssignTo, "Assign To")

            Return result
        End Get
    End Property

    Public Overrides Function ToString() As String
        Return JsonConvert.SerializeObject(Me, TGlobals.JsonSettings)
    End Function

End Class
