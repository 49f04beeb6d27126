' Holds the settings of a SharePoint file upload: the files to send, the destination (a document
' library path or a list item), an optional target name, a field-to-variable assignment and a
' nested connection object. Its summary shows the file selection, then the destination, then the
' connection.
Imports Newtonsoft.Json

Public Class clsActionSharePointUpload
    Public Property _id As String
    Public Property ClassName As String = "SharePointUpload"
    Public Property ClassDesc As String = "SharePoint Upload"
    <JsonIgnore>
    <LiteDB.BsonIgnore>
    Public Property ClassGroup As String = "SharePoint"

    Public Property Service As clsActionSharePointService
    Public Property Files As clsActionFileSelection 'file to send

    Public Property ListName As String = ""
    Public Property ListId As String = ""
    Public Property ItemIdField As String = ""  'idfield to put this file into

    Public Property SaveToUrl As String = ""    'urlpath to send this file to (@Shared Documents/Folder/etc)

    ''' <summary>
    ''' RenameTo and FieldAssignTo have no initializer, so they stay Nothing until they are set or
    ''' loaded.
    ''' </summary>
    Public Property RenameTo As String 'target name (can be populated too - defaults to itemname.fileextension)
    Public Property FieldAssignTo As String 'idfield|:= varname

    Public Sub New()
        _id = TGlobals.UniqueKey
        ' Both nested objects are created here because ActionDescription reads Files and Service
        ' without checking for Nothing.
        Service = New clsActionSharePointService
        Files = New clsActionFileSelection
    End Sub
    <JsonIgnore>
    <LiteDB.BsonIgnore>
    Public ReadOnly Property ActionDescription As String
        Get
            Dim strTextTemp As String = Files.ActionDescription

            ' A non-empty SaveToUrl takes precedence over ListName. Only when SaveToUrl is "" does
            ' the text show "Save To List" followed by ListName.
            If SaveToUrl.Length > 0 Then
                strTextTemp &= TGlobals.MarkUp("Save To Document Library", "", False) & TGlobals.MarkUp(SaveToUrl, TGlobals.Theme.SyntaxColor.Param2, False)
            Else
                strTextTemp &= TGlobals.MarkUp("Save To List", "", False) & TGlobals.MarkUp(ListName, TGlobals.Theme.SyntaxColor.Param2, False)
            End If
            strTextTemp &= Service.ActionDescription
            Return strTextTemp
        End Get
    End Property

    Public Overrides Function ToString() As String
        Return JsonConvert.SerializeObject(Me, TGlobals.JsonSettings)
    End Function
End Class
