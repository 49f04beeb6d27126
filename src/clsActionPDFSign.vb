' Holds the settings of an action that signs selected PDF files with a certificate, places a
' visible signature and saves the result, and builds a readable summary of them. The constructor
' sets defaults, a new key and an empty file selection, which ActionDescription relies on because
' it starts from Files.ActionDescription. ClassGroup and ActionDescription carry JsonIgnore and
' BsonIgnore, so ToString's JSON and LiteDB storage leave them out.
Imports LiteDB
Imports Newtonsoft.Json

Public Class clsActionPDFSign
    Public Property _id As String
    Public Property ClassName As String
    Public Property ClassDesc As String


    <JsonIgnore>
    <BsonIgnore>
    Public Property ClassGroup As String

    Public Property Files As clsActionFileSelection

    'Signing Certificate
    Public Property CertCommonName As String
    Public Property PFXFile As String
    Public Property PFXPassword As String
    Public Property TimeStampUrl As String
    Public Property ImagePathOrName As String
    Public Property ImageOpacity As Int32
    Public Property ImagePlacement As String
    Public Property Text1 As String
    Public Property Text2 As String
    Public Property Text3 As String

    Public Property Page As Int32
    Public Property PlacementX As String
    Public Property PlacementY As String
    Public Property RenameTo As String
    Public Property AssignTo As String
    Public Property FolderPath As String
    Public Property DeleteAfter As Boolean
    Public Property HideSignatureBox As Boolean

    Public Sub New()
        ClassName = "PDFSign"
        ClassDesc = "Sign PDF Document"
        ClassGroup = "Documents"
        CertCommonName = ""
        PFXFile = ""
        PFXPassword = ""
        TimeStampUrl = ""
        ImagePathOrName = "green-check-grey-circle"
        ImageOpacity = 40
        ImagePlacement = "left"
        Text1 = "Digitally signed by: cert_cn"
        Text2 = ""
        Text3 = ""
        PlacementX = "left"
        PlacementY = "top"
        RenameTo = ""
        AssignTo = ""
        FolderPath = ""
        _id = TGlobals.UniqueKey
        Files = New clsActionFileSelection()
    End Sub


    <JsonIgnore>
    <BsonIgnore>
    Public ReadOnly Property ActionDescription As String
        Get
            Dim sSigningInfo As String = Files.ActionDescription & MarkUp("With", "")


            ' A PFX file, when set, is what the summary names; CertCommonName is shown only when
            ' PFXFile is empty.
            If PFXFile.Length > 0 Then
                sSigningInfo &= MarkUp(PFXFile, Theme.SyntaxColor.Param2)
            Else
                sSigningInfo &= MarkUp(CertCommonName, Theme.SyntaxColor.Param2)
            End If


            ' IIf evaluates both branches, so the Delete After markup is built every time but kept
            ' only when DeleteAfter is true; ToString turns IIf's Object result back into a String
            ' before it is joined.
            sSigningInfo &= MarkUp("Save In", "") &
                           MarkUp(FolderPath, Theme.SyntaxColor.Param2) &
                           IIf(DeleteAfter, MarkUp("(Delete After)", Theme.SyntaxColor.Param3), "").ToString _
                           & MarkUpAssignTo(AssignTo, "Assign To")

            Return sSigningInfo

        End Get
    End Property

    Public Overrides Function ToString() As String
        Return JsonConvert.SerializeObject(Me, JsonSettings)
    End Function

End Class
