' Stand-in for Independentsoft's Email.Mime and Msg (not served here): the MIME message is parsed with
' MimeKit and written as an Outlook .msg file with MsgKit.
Imports System.IO

Namespace Independentsoft.Email.Mime

    Public Class Message
        Friend ReadOnly Mime As MimeKit.MimeMessage

        Public Sub New(buffer As Byte())
            Mime = MimeKit.MimeMessage.Load(New MemoryStream(buffer))
        End Sub
    End Class

End Namespace

Namespace Independentsoft.Msg

    Public Class Message
        Private ReadOnly Source As Independentsoft.Email.Mime.Message

        Public Sub New(message As Independentsoft.Email.Mime.Message)
            Source = message
        End Sub

        Public Sub Save(filePath As String)
            Using MimeStream As New MemoryStream, Output As New FileStream(filePath, FileMode.Create, FileAccess.Write)
                Source.Mime.WriteTo(MimeStream)
                MimeStream.Position = 0
                MsgKit.Converter.ConvertEmlToMsg(MimeStream, Output)
            End Using
        End Sub
    End Class

End Namespace
