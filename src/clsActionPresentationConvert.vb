' Holds the settings for converting the documents named by a file selection to another format, PDF
' by default, stored through LiteDB and serialised with Newtonsoft.Json. The constructor gives the
' action a unique key and a fresh file selection, which ActionDescription relies on as the first
' part of its marked-up summary, and ToString returns the JSON form.
Imports LiteDB
Imports Newtonsoft.Json

Public Class clsActionPresentationConvert

    Public Property _id As String


    Public Property ClassName As String = "PresentationConvert"
    Public Property ClassDesc As String = "Convert PowerPoint Document"
    <JsonIgnore, BsonIgnore>
    Public Property ClassGroup As String = "Documents"

    Public Property ConvertTo As String = "PDF"
    Public Property Files As clsActionFileSelection
    Public Property RenameTo As String = ""
    Public Property AssignTo As String = ""
    Public Property FolderPath As String = ""
    Public Property DeleteAfter As Boolean
    Public Property Resolution As String = "150"
    Public Property Color As Boolean = True
    Public Property SlideRange As String = ""
    Public Property MultiFrameImage As Boolean
    Public Property TiffCompression As String = ""
    Public Property Width As Integer
    Public Property Height As Integer

    <JsonIgnore, BsonIgnore>
    Public ReadOnly Property ActionDescription As String
        Get
            Dim strDescription As String

            ' Files must not be Nothing here, because the summary starts with the file selection's
            ' own description and then names the target format.
            strDescription = Files.ActionDescription &
                             TGlobals.MarkUp("To") &
                             TGlobals.MarkUp(ConvertTo, TGlobals.Theme.SyntaxColor.Param2)

            ' An empty FolderPath adds no save location to the summary.
            If FolderPath.Length > 0 Then
                strDescription &= TGlobals.MarkUp("Save In") & TGlobals.MarkUp(FolderPath, TGlobals.Theme.SyntaxColor.Param2)
            End If
            ' The delete flag is shown, in a third colour, only when it is set.
            If DeleteAfter = True Then strDescription &= TGlobals.MarkUp("(Delete After)", TGlobals.Theme.SyntaxColor.Param3)

            strDescription &= TGlobals.MarkUpAssignTo(AssignTo, "Assign To")

            Return strDescription
        End Get
    End Property

    Public Overrides Function ToString() As String
        Return JsonConvert.SerializeObject(Me, TGlobals.JsonSettings)
    End Function

    Public Sub New()

        _id = TGlobals.UniqueKey
        Files = New clsActionFileSelection

    End Sub

End Class
