' Holds the settings of an Azure Blob action in update or get mode and builds a marked-up
' description of them. The constructor sets a key and a new clsActionFileSelection, whose own
' ActionDescription is embedded in update mode. ToString serialises the properties to JSON.
Imports Newtonsoft.Json
Imports LiteDB
Public Class clsActionAzureBlob
    Public Property _id As String
    Public Property ClassName As String = "AzureBlob"
    Public Property ClassDesc As String = "Azure Blob"
    <JsonIgnore><BsonIgnore>
    Public Property ClassGroup As String = "Azure"
    Public Property AccessKey As String = ""
    Public Property Account As String = ""
    Public Property UseHTTPS As Boolean = True
    Public Property Container As String = ""
    Public Property Name As String = ""
    Public Property Data As String = ""
    Public Property Files As clsActionFileSelection
    Public Property AttachmentAppend As Boolean = True
    Public Property AssignFileURLS As String = ""
    Public Property AssignTo As String = ""
    Public Property AssignURLTo As String = ""
    Public Property Update As Boolean
    Public Property SaveToFile As String = ""
    Public Sub New()
        _id = UniqueKey
        Files = New clsActionFileSelection()
    End Sub
    <JsonIgnore><BsonIgnore>
    Public ReadOnly Property ActionDescription As String
        Get
            On Error Resume Next
            Dim AD As String = MarkUp("Account") & MarkUp(Account, Theme.SyntaxColor.Param1)
            ' The assignment text is built first but appended last, after the blob, the container
            ' and, in update mode, the file selection. In get mode SaveToFile picks the label:
            ' "out.txt" adds "Save To out.txt" and labels AssignTo "Assign Saved File To", while
            ' an empty SaveToFile shows AssignTo with the default label.
            Dim ADA As String = ""
            If Update Then
                ADA = MarkUpAssignTo(AssignFileURLS, "Assign File Urls To") & MarkUpAssignTo(AssignURLTo, "Assign Url To")
            Else
                If Me.SaveToFile.Length = 0 Then
                    ADA = MarkUpAssignTo(AssignTo)
                Else
                    ADA = MarkUp("Save To") & MarkUp(Me.SaveToFile, Theme.SyntaxColor.Param3)
                    ADA &= MarkUpAssignTo(AssignTo, "Assign Saved File To")
                End If
            End If
            AD &= MarkUp(IIf(Update, "Update", "Get").ToString()) & MarkUp("Blob") & MarkUp(Name, Theme.SyntaxColor.Param2) & MarkUp("In Container") & MarkUp(Container, Theme.SyntaxColor.Param2)
            If Update Then
                ' Files is set in the constructor but can later be replaced with Nothing, so it is
                ' checked before use.
                If Not Files Is Nothing Then
                    AD &= Files.ActionDescription
                End If
            End If
            AD &= ADA
            Return AD

        End Get
    End Property

    Public Overrides Function ToString() As String
        Return JsonConvert.SerializeObject(Me, JsonSettings)
    End Function

End Class
