' Stand-in for Chilkat's HttpRequest (Chilkat .NET is not served here): the parts of one HTTP
' request (verb, path, headers, parameters, body, files to upload) that Http sends.
Imports System.IO
Imports System.Net.Http
Imports System.Text

Namespace Chilkat

    Public Class HttpRequest
        Friend ReadOnly Headers As New List(Of KeyValuePair(Of String, String))
        Friend ReadOnly Params As New List(Of KeyValuePair(Of String, String))
        Friend ReadOnly Files As New List(Of KeyValuePair(Of String, String))
        Private body As Byte()
        Private bodyFile As String = ""

        Public Property HttpVerb As String = "GET"
        Public Property Path As String = "/"
        Public Property ContentType As String = ""

        ' Takes the path and query of the URL.
        Public Sub SetFromUrl(url As String)
            Dim u As New Uri(url)
            Path = u.PathAndQuery
        End Sub

        Public Sub AddHeader(name As String, value As String)
            Headers.Add(New KeyValuePair(Of String, String)(name, value))
        End Sub

        Public Sub AddParam(name As String, value As String)
            Params.Add(New KeyValuePair(Of String, String)(name, If(value, "")))
        End Sub

        Public Function AddFileForUpload(name As String, filePath As String) As Boolean
            If Not File.Exists(filePath) Then Return False
            Files.Add(New KeyValuePair(Of String, String)(name, filePath))
            Return True
        End Function

        Public Function LoadBodyFromString(bodyStr As String, charset As String) As Boolean
            Try
                body = Encoding.GetEncoding(If(String.IsNullOrEmpty(charset), "utf-8", charset)).GetBytes(If(bodyStr, ""))
                Return True
            Catch
                Return False
            End Try
        End Function

        Public Function StreamBodyFromFile(filePath As String) As Boolean
            If Not File.Exists(filePath) Then Return False
            bodyFile = filePath
            Return True
        End Function

        Private Shared Function Encoded(pairs As IEnumerable(Of KeyValuePair(Of String, String))) As String
            Return String.Join("&", pairs.Select(Function(p) Uri.EscapeDataString(p.Key) & "=" & Uri.EscapeDataString(p.Value)))
        End Function

        ' The path with the parameters as query string, when they do not go into the body.
        Friend Function PathWithQuery(paramsInBody As Boolean) As String
            Dim p = If(String.IsNullOrEmpty(Path), "/", Path)
            If paramsInBody OrElse Params.Count = 0 Then Return p
            Return p & If(p.Contains("?"), "&", "?") & Encoded(Params)
        End Function

        ' Parameters go into the body for a body-carrying verb without another body.
        Friend ReadOnly Property ParamsInBody As Boolean
            Get
                Dim verb = HttpVerb.ToUpperInvariant()
                Return (verb = "POST" OrElse verb = "PUT" OrElse verb = "PATCH") AndAlso body Is Nothing AndAlso bodyFile.Length = 0 AndAlso (Params.Count > 0 OrElse Files.Count > 0)
            End Get
        End Property

        Friend Function BuildContent() As HttpContent
            Dim content As HttpContent = Nothing
            If bodyFile.Length > 0 Then
                content = New StreamContent(File.OpenRead(bodyFile))
            ElseIf body IsNot Nothing Then
                content = New ByteArrayContent(body)
            ElseIf ParamsInBody AndAlso Files.Count > 0 Then
                Dim form As New MultipartFormDataContent()
                For Each p In Params
                    form.Add(New StringContent(p.Value), p.Key)
                Next
                For Each f In Files
                    Dim fileContent As New ByteArrayContent(File.ReadAllBytes(f.Value))
                    fileContent.Headers.ContentType = New System.Net.Http.Headers.MediaTypeHeaderValue(MimeKit.MimeTypes.GetMimeType(f.Value))
                    form.Add(fileContent, f.Key, IO.Path.GetFileName(f.Value))
                Next
                Return form
            ElseIf ParamsInBody Then
                content = New StringContent(Encoded(Params), Encoding.UTF8)
                content.Headers.ContentType = New System.Net.Http.Headers.MediaTypeHeaderValue("application/x-www-form-urlencoded")
                Return content
            End If
            If content IsNot Nothing AndAlso Not String.IsNullOrEmpty(ContentType) Then
                content.Headers.ContentType = System.Net.Http.Headers.MediaTypeHeaderValue.Parse(ContentType)
            End If
            Return content
        End Function
    End Class

End Namespace
