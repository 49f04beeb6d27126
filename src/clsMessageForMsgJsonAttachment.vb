''' <summary>
''' Data holder for one attachment: name, content type, size, related content ID and Base64 text;
''' the constructor sets every string to empty so none starts as Nothing.
''' </summary>
Public Class clsMessageForMsgJsonAttachment

    Public Sub New()
        Name = ""
        ContentType = ""
        RelatedContentID = ""
        strBase64 = ""
    End Sub

    Public Property Name As String
    Public Property ContentType As String
    Public Property Size As Integer
    Public Property RelatedContentID As String

    Private strBase64 As String
    Public Property Base64Data As String
        Get
            Return strBase64
        End Get
        Set(ByVal value As String)
            strBase64 = value
        End Set
    End Property

End Class
