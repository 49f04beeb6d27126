' Stand-in for Chilkat's Mht (Chilkat .NET is not served here): turns an HTML page into an e-mail
' (MIME) whose local and data: images travel as related items, on MimeKit. Remote (http) images
' stay links.
Imports System.IO
Imports System.Text
Imports System.Text.RegularExpressions
Imports MimeKit
Imports MimeKit.Utils

Namespace Chilkat

    Public Class Mht
        Private Shared ReadOnly ImgSrc As New Regex("(<img\b[^>]*?\bsrc\s*=\s*[""'])([^""']+)([""'])", RegexOptions.IgnoreCase Or RegexOptions.Compiled)

        ' True: images are referred to as cid: parts; False: by Content-Location.
        Public Property UseCids As Boolean
        Public Property LastMethodSuccess As Boolean

        ' No unlock code is taken; the class works without one.
        Public Function UnlockComponent(unlockCode As String) As Boolean
            Return False
        End Function

        ' The MIME of an .mht file as it is, or of an .htm(l) file made into an e-mail.
        Public Function GetEML(fileOrUrl As String) As String
            LastMethodSuccess = False
            Try
                If Not File.Exists(fileOrUrl) Then Return Nothing
                Dim text = File.ReadAllText(fileOrUrl)
                Dim ext = Path.GetExtension(fileOrUrl).ToLowerInvariant()
                If ext = ".mht" OrElse ext = ".mhtml" OrElse ext = ".eml" Then
                    LastMethodSuccess = True
                    Return text
                End If
                Dim result = Build(text, Path.GetDirectoryName(Path.GetFullPath(fileOrUrl)))
                LastMethodSuccess = result IsNot Nothing
                Return result
            Catch
                Return Nothing
            End Try
        End Function

        Public Function HtmlToEML(htmlText As String) As String
            LastMethodSuccess = False
            Try
                Dim result = Build(If(htmlText, ""), Directory.GetCurrentDirectory())
                LastMethodSuccess = result IsNot Nothing
                Return result
            Catch
                Return Nothing
            End Try
        End Function

        Private Function Build(html As String, baseDir As String) As String
            Dim resources As New List(Of MimePart)
            Dim refs As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
            html = ImgSrc.Replace(html,
                Function(m As Match) As String
                    Dim src = m.Groups(2).Value
                    Dim reference As String = Nothing
                    If Not refs.TryGetValue(src, reference) Then
                        Dim part = LoadImage(src, baseDir)
                        If part Is Nothing Then Return m.Value
                        If UseCids Then
                            part.ContentId = MimeUtils.GenerateMessageId()
                            reference = "cid:" & part.ContentId
                        Else
                            part.ContentLocation = New Uri(src, UriKind.RelativeOrAbsolute)
                            reference = src
                        End If
                        resources.Add(part)
                        refs(src) = reference
                    End If
                    Return m.Groups(1).Value & reference & m.Groups(3).Value
                End Function)
            Dim htmlPart As New TextPart("html")
            htmlPart.SetText("utf-8", html)
            Dim message As New MimeMessage()
            If resources.Count = 0 Then
                message.Body = htmlPart
            Else
                Dim rel As New MultipartRelated()
                rel.Add(htmlPart)
                For Each r In resources
                    rel.Add(r)
                Next
                message.Body = rel
            End If
            message.Prepare(EncodingConstraint.SevenBit)
            Using ms As New MemoryStream()
                message.WriteTo(Email.MimeFormat, ms)
                Return Encoding.UTF8.GetString(ms.ToArray())
            End Using
        End Function

        ' A part for a data: URI or a local file; Nothing for anything else.
        Private Shared Function LoadImage(src As String, baseDir As String) As MimePart
            Dim data As Byte(), contentType As String, name As String
            If src.StartsWith("data:", StringComparison.OrdinalIgnoreCase) Then
                Dim comma = src.IndexOf(","c)
                Dim meta = src.Substring(5, comma - 5)
                If Not meta.EndsWith(";base64", StringComparison.OrdinalIgnoreCase) Then Return Nothing
                contentType = meta.Substring(0, meta.Length - 7)
                data = Convert.FromBase64String(src.Substring(comma + 1))
                Dim ext As String = Nothing
                name = If(MimeTypes.TryGetExtension(contentType, ext), "image" & ext, "image.dat")
            Else
                Dim localPath As String
                Dim uri As Uri = Nothing
                If Uri.TryCreate(src, UriKind.Absolute, uri) Then
                    If Not uri.IsFile Then Return Nothing
                    localPath = uri.LocalPath
                Else
                    localPath = Path.Combine(baseDir, Uri.UnescapeDataString(src).Replace("/"c, Path.DirectorySeparatorChar))
                End If
                If Not File.Exists(localPath) Then Return Nothing
                data = File.ReadAllBytes(localPath)
                contentType = MimeTypes.GetMimeType(localPath)
                name = Path.GetFileName(localPath)
            End If
            Dim part As New MimePart(MimeKit.ContentType.Parse(contentType))
            part.Content = New MimeContent(New MemoryStream(data))
            part.ContentDisposition = New ContentDisposition(ContentDisposition.Inline)
            part.ContentTransferEncoding = ContentEncoding.Base64
            part.FileName = name
            Return part
        End Function
    End Class

End Namespace
