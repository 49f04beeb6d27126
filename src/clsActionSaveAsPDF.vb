''' <summary>
''' Holds the settings for turning the current message, a URL or an image into a PDF, and for page
''' layout, header and footer, saving, printing and deleting the file. ActionDescription picks one
''' render source in a fixed order of priority, then adds the save target, its flags and the
''' assignment target. By default the page size is Letter, the margin is 15, overwriting is on,
''' footer page numbers are on and the message is rendered. ToString serialises the object as JSON,
''' and the constructor gives it a fresh _id.
''' </summary>
Public Class clsActionSaveAsPDF

    Public Property _id As String
    Public Property ClassName As String = "SaveAsPDF"
    Public Property ClassDesc As String = "Save As PDF"
    <Newtonsoft.Json.JsonIgnore>
    <LiteDB.BsonIgnore>
    Public Property ClassGroup As String = "Documents"

    Public Property Header As String = ""
    Public Property Footer As String = ""
    Public Property HeaderHeight As Integer
    Public Property FooterHeight As Integer
    Public Property FooterPageNumbers As Boolean = True
    Public Property RenderMessage As Boolean = True
    Public Property RenderURL As Boolean
    Public Property RenderImage As Boolean
    Public Property RenderImageCentered As Boolean
    Public Property RenderImageInBox As Boolean
    Public Property URL As String = ""
    Public Property PageSize As String = "Letter"
    Public Property Landscape As Boolean
    Public Property SaveTo As String = ""
    Public Property FileName As String = ""
    Public Property AssignTo As String = ""
    Public Property Overwrite As Boolean = True
    Public Property Unique As Boolean
    Public Property PrintAfter As Boolean
    Public Property DeleteAfter As Boolean
    Public Property Printer As String = ""
    Public Property Password As String = ""
    Public Property Margin As Integer = 15
    Public Property TableOfContents As Boolean
    Public Property WrapHeaderFooter As Boolean


    <Newtonsoft.Json.JsonIgnore>
    <LiteDB.BsonIgnore>
    Public ReadOnly Property ActionDescription As String
        Get

            Dim _desc As String

            ' RenderImage is checked before RenderMessage. Because RenderMessage defaults to True,
            ' turning on RenderImage alone still shows "Render Image" with the URL. When both
            ' flags are false, only the URL is shown.
            If RenderImage Then
                _desc = TGlobals.MarkUp("Render Image") & TGlobals.MarkUp(URL, TGlobals.Theme.SyntaxColor.Param1)
            ElseIf RenderMessage Then
                _desc = TGlobals.MarkUp("Render Message")
            Else
                _desc = TGlobals.MarkUp(URL, TGlobals.Theme.SyntaxColor.Param1)
            End If

            ' The save segment appears if either SaveTo or FileName has text. The folder and file
            ' name are joined through AppendBackSlashIfMissing. The Overwrite and Unique tags are
            ' added independently, so both can show at once. IIf returns Object, which is why
            ' ToString is called on each result.
            If SaveTo.Length > 0 Or FileName.Length > 0 Then
                _desc = _desc & TGlobals.MarkUp("Save To") & TGlobals.MarkUp(ExtensionMethods.AppendBackSlashIfMissing(SaveTo) & FileName, TGlobals.Theme.SyntaxColor.Param2) & IIf(Overwrite, TGlobals.MarkUp("(Overwrite)", TGlobals.Theme.SyntaxColor.Param2), "").ToString & IIf(Unique, TGlobals.MarkUp("(Make Unique)", TGlobals.Theme.SyntaxColor.Param2), "").ToString
            End If
            ' The print tag is added last, after the save details, and in its own colour.
            If PrintAfter Then _desc = _desc & TGlobals.MarkUp("(Print)", TGlobals.Theme.SyntaxColor.Param3)

            ' MarkUpAssignTo formats the assignment target under the label "Assign To".
            _desc = _desc & TGlobals.MarkUpAssignTo(AssignTo, "Assign To")

            Return _desc

        End Get
    End Property


    Public Overrides Function ToString() As String
        Return Newtonsoft.Json.JsonConvert.SerializeObject(Me, TGlobals.JsonSettings)
    End Function

    Sub New()
        _id = TGlobals.UniqueKey
    End Sub

End Class
