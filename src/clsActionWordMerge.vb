''' <summary>
''' Holds the settings for a Word merge step: which files to use, the output folder and file name,
''' an optional delete-after flag, field mapping text and a variable for the result.
''' ActionDescription starts from the file selection's own description, then adds the target path,
''' the delete flag and the assignment. ToString returns JSON.
''' </summary>
Public Class clsActionWordMerge
    Public Property _id As String
    Public Property ClassName As String
    Public Property ClassDesc As String

    <LiteDB.BsonIgnore>
    <Newtonsoft.Json.JsonIgnore>
    Public Property ClassGroup As String
    Public Property Files As clsActionFileSelection
    Public Property SaveAs As String
    Public Property FolderPath As String
    Public Property DeleteAfter As Boolean
    Public Property FieldMappings As String
    Public Property AssignTo As String
    Public Sub New()
        ClassName = "WordMerge"
        ClassDesc = "Word Merge"
        ClassGroup = "Documents"
        _id = TGlobals.UniqueKey
        Files = New clsActionFileSelection
        SaveAs = "" 'no default
        FolderPath = "" 'no default
        FieldMappings = ""
        AssignTo = "" ' no default
    End Sub
    <LiteDB.BsonIgnore>
    <Newtonsoft.Json.JsonIgnore>
    Public ReadOnly Property ActionDescription As String
        Get
            ' There is no Try block here, unlike the validation action, so a Files value of
            ' Nothing raises to the caller.
            Dim sReturn As String = Files.ActionDescription
            ' The path is shown as FolderPath passed through AppendBackSlashIfMissing, followed
            ' directly by SaveAs.
            sReturn &= TGlobals.MarkUp("To") & TGlobals.MarkUp(FolderPath.AppendBackSlashIfMissing & SaveAs, TGlobals.Theme.SyntaxColor.Param2)
            If DeleteAfter Then
                sReturn &= TGlobals.MarkUp("(Delete After)", TGlobals.Theme.SyntaxColor.Param3)
            End If

            sReturn &= TGlobals.MarkUpAssignTo(AssignTo)
            Return sReturn
        End Get
    End Property
    Public Overrides Function ToString() As String
        Return Newtonsoft.Json.JsonConvert.SerializeObject(Me, TGlobals.JsonSettings)
    End Function
End Class
