Imports Newtonsoft.Json
Imports LiteDB

''' <summary>
''' Stored settings for one cloud storage step: Operation ("Upload", "Download", "Delete" or
''' "List") on Path in Container of the storage account the connection string names.
''' </summary>
Public Class clsActionCloudStorage
    Public Property _id As String
    Public Property ClassName As String = "CloudStorage"
    Public Property ClassDesc As String = "Cloud Storage"
    <JsonIgnore>
    <BsonIgnore>
    Public Property ClassGroup As String = "Web"

    Public Property Provider As String = ""
    Public Property ConnectionString As String = ""
    Public Property Container As String = ""
    Public Property Operation As String = "Upload"
    Public Property Files As clsActionFileSelection
    Public Property Path As String = ""
    Public Property SaveTo As String = ""
    Public Property AssignTo As String = ""

    Public Sub New()
        _id = TGlobals.UniqueKey
        Files = New clsActionFileSelection
    End Sub

    <JsonIgnore>
    <BsonIgnore>
    Public ReadOnly Property ActionDescription As String
        Get
            Dim strDescription As String = TGlobals.MarkUp(Provider, TGlobals.Theme.SyntaxColor.Param1) & TGlobals.MarkUp(Operation)
            Select Case Operation
                Case "Upload"
                    If Files IsNot Nothing Then strDescription &= Files.ActionDescription
                    strDescription &= TGlobals.MarkUp("To") & TGlobals.MarkUp($"{Container}/{Path}", TGlobals.Theme.SyntaxColor.Param2)
                Case "Download"
                    strDescription &= TGlobals.MarkUp($"{Container}/{Path}", TGlobals.Theme.SyntaxColor.Param2) & TGlobals.MarkUp("Save To") & TGlobals.MarkUp(SaveTo, TGlobals.Theme.SyntaxColor.Param3)
                Case Else
                    strDescription &= TGlobals.MarkUp($"{Container}/{Path}", TGlobals.Theme.SyntaxColor.Param2)
            End Select
            strDescription &= TGlobals.MarkUpAssignTo(AssignTo, "Assign To")
            Return strDescription
        End Get
    End Property

    Public Overrides Function ToString() As String
        Return JsonConvert.SerializeObject(Me, TGlobals.JsonSettings)
    End Function
End Class
