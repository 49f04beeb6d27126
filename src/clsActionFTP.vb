Imports Newtonsoft.Json
Imports LiteDB

''' <summary>
''' Stored settings for one FTP or SFTP upload step, the counterpart of clsActionFTPDownload. Saved
''' as JSON and in LiteDB, and shown in the editor through ActionDescription.
''' </summary>
Public Class clsActionFTP
    Public Property _id As String
    Public Property ClassName As String = "FTP"
    Public Property ClassDesc As String = "FTP Upload"
    <JsonIgnore>
    <BsonIgnore>
    Public Property ClassGroup As String = "Web"

    Public Property SFTP As Boolean
    Public Property HostName As String = ""
    Public Property HostPort As Integer = 21
    Public Property UserName As String = ""
    Public Property Password As String = ""
    Public Property Passive As Boolean = True
    Public Property SecureMode As Integer
    Public Property Files As clsActionFileSelection
    Public Property RemoteDir As String = ""
    Public Property AssignTo As String = ""

    Public Sub New()
        _id = TGlobals.UniqueKey
        Files = New clsActionFileSelection
    End Sub

    <JsonIgnore>
    <BsonIgnore>
    Public ReadOnly Property ActionDescription As String
        Get
            Dim strDescription As String = ""
            If SFTP Then strDescription = TGlobals.MarkUp("SFTP", "", False)
            If Files IsNot Nothing Then strDescription &= Files.ActionDescription
            strDescription &= TGlobals.MarkUp("To", "", False) & TGlobals.MarkUp(RemoteDir, TGlobals.Theme.SyntaxColor.Param2)
            strDescription &= TGlobals.MarkUp("On", "", False) & TGlobals.MarkUp(HostName, TGlobals.Theme.SyntaxColor.Param1)
            strDescription &= TGlobals.MarkUpAssignTo(AssignTo, "Assign To")
            Return strDescription
        End Get
    End Property

    Public Overrides Function ToString() As String
        Return JsonConvert.SerializeObject(Me, TGlobals.JsonSettings)
    End Function
End Class
