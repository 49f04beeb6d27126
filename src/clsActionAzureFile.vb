' Holds the settings of an Azure File share action that uploads a file selection or downloads
' named files, and builds a marked-up description of the chosen mode. The constructor sets a key
' and a new clsActionFileSelection for UploadFiles, and ToString serialises the properties to
' JSON.
Imports Newtonsoft.Json
Imports LiteDB
Public Class clsActionAzureFile
    Public Property _id As String
    Public Property ClassName As String = "AzureFile"
    Public Property ClassDesc As String = "Azure File"
    <JsonIgnore><BsonIgnore>
    Public Property ClassGroup As String = "Azure"
    Public Property AccessKey As String = ""
    Public Property Account As String = ""
    Public Property Share As String = ""
    ''' <summary>
    ''' Defaults to the share root, which the description shows as the upload target.
    ''' </summary>
    Public Property Folder As String = "/"
    Public Property FolderCreate As Boolean
    Public Property Upload As Boolean
    Public Property UploadFiles As clsActionFileSelection
    Public Property DownloadFiles As String = ""
    Public Property DownloadFilesSaveTo As String = ""
    Public Property AssignTo As String = ""
    Public Sub New()
        _id = UniqueKey
        UploadFiles = New clsActionFileSelection()
    End Sub
    <JsonIgnore><BsonIgnore>
    Public ReadOnly Property ActionDescription As String
        Get
            On Error Resume Next
            Dim AD As String = MarkUp("Account") & MarkUp(Me.Account, Theme.SyntaxColor.Param1)
            AD &= MarkUp("Share") & MarkUp(Me.Share, Theme.SyntaxColor.Param2)
            If Upload Then
                ' The Upload flag picks both the branch and the label for AssignTo: "Assign Azure
                ' Path To" after an upload, and "Assign Saved Path To" after a download to
                ' DownloadFilesSaveTo.
                AD &= MarkUp("Upload") & UploadFiles.ActionDescription & MarkUp("To") & MarkUp(Folder, Theme.SyntaxColor.Param2)
                AD &= MarkUpAssignTo(AssignTo, "Assign Azure Path To")
            Else
                AD &= MarkUp("Download") & MarkUp(DownloadFiles, Theme.SyntaxColor.Param2) & MarkUp("To") & MarkUp(DownloadFilesSaveTo, Theme.SyntaxColor.Param2)
                AD &= MarkUpAssignTo(AssignTo, "Assign Saved Path To")
            End If

            Return AD

        End Get
    End Property
    Public Overrides Function ToString() As String
        Return JsonConvert.SerializeObject(Me, JsonSettings)
    End Function
End Class
