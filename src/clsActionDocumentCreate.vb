''' <summary>
''' Holds the saved settings for an action that turns stored rich text into a document file of a
''' chosen format, saved under a folder and name. ToString serializes the instance to JSON with
''' Newtonsoft. The JsonIgnore and BsonIgnore attributes keep ClassGroup, ActionDescription and
''' RichTextBase64 out of both the JSON and the LiteDB document. ActionDescription builds a
''' colour-marked summary line from the settings, and RichTextBase64 is the read and write path for
''' the text kept in Rtf.
''' </summary>
Public Class clsActionDocumentCreate

    Public Property _id As String
    Public Property ClassName As String = "DocumentCreate"
    Public Property ClassDesc As String = "Create Document"
    <Newtonsoft.Json.JsonIgnore>
    <LiteDB.BsonIgnore>
    Public Property ClassGroup As String = "Documents"
    Public Property Name As String = ""
    Public Property Rtf As String = ""
    Public Property Format As String = "PDF" ' PDF, HTML, RichText, Word, MSG, EML
    Public Property SaveToFolder As String = ""
    Public Property SaveToName As String 'includes Extension
    Public Property AssignTo As String = ""
    Public Property DeleteAfter As Boolean
    Public Property MakeUnique As Boolean  'PDF
    Public Property PDFPassword As String = ""
    Public Property ExportHTMLInlineStyles As Boolean 'HTML
    Public Property ExportHTMLEmbedImages As Boolean 'HTML not including attachments

    Sub New()
        ' Each new instance gets its own key from UniqueKey when it is constructed.
        _id = UniqueKey()
    End Sub

    <Newtonsoft.Json.JsonIgnore>
    <LiteDB.BsonIgnore>
    Public ReadOnly Property ActionDescription() As String
        Get
            Return MarkUp(Name, Theme.SyntaxColor.Param1) &
                MarkUp("Save To") &
                MarkUp(AppendBackSlashIfMissing(SaveToFolder) & SaveToName, Theme.SyntaxColor.Param2) &
                MarkUp("As") &
                MarkUp(Format, Theme.SyntaxColor.Param2) &
                IIf(DeleteAfter, MarkUp("(Delete After)", Theme.SyntaxColor.Param3), "").ToString &
                MarkUpAssignTo(AssignTo, "Assign Saved Path To")
        End Get
    End Property

    <Newtonsoft.Json.JsonIgnore>
    <LiteDB.BsonIgnore>
    Public Property RichTextBase64() As String
        Get
            ' Base64 text never contains a backslash or a brace, so any Rtf holding either is
            ' taken as raw rich text and returned unchanged. Other text is decoded. For example,
            ' "{\rtf1 Hi}" comes back as is, while text written through the setter is stored
            ' encoded and decoded here.
            If Rtf.Contains("\") Or Rtf.Contains("{") Then Return Rtf Else Return Base64Decode(Rtf)
        End Get
        Set(ByVal value As String)
            Rtf = Base64Encode(value)
        End Set
    End Property

    Public Overrides Function ToString() As String
        Return Newtonsoft.Json.JsonConvert.SerializeObject(Me, JsonSettings)
    End Function

End Class
