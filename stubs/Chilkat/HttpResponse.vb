' Stand-in for Chilkat's HttpResponse (Chilkat .NET is not served here): status, headers and body
' of one HTTP response received by Http.
Imports System.Net.Http
Imports System.Text

Namespace Chilkat

    Public Class HttpResponse
        Friend Property Body As Byte() = New Byte() {}
        Friend Property ContentType As String = ""

        Public Property StatusCode As Integer
        Public Property StatusText As String = ""
        ' All header lines, "Name: value" each ending in CRLF.
        Public Property Header As String = ""

        Friend Shared Function FromMessage(response As HttpResponseMessage) As HttpResponse
            Dim r As New HttpResponse()
            r.StatusCode = CInt(response.StatusCode)
            r.StatusText = If(response.ReasonPhrase, "")
            Dim sb As New System.Text.StringBuilder()
            Dim all = response.Headers.AsEnumerable()
            If response.Content IsNot Nothing Then all = all.Concat(response.Content.Headers)
            For Each h In all
                For Each v In h.Value
                    sb.Append(h.Key).Append(": ").Append(v).Append(vbCrLf)
                Next
            Next
            r.Header = sb.ToString()
            If response.Content IsNot Nothing Then
                r.Body = response.Content.ReadAsByteArrayAsync().GetAwaiter().GetResult()
                If response.Content.Headers.ContentType IsNot Nothing Then r.ContentType = response.Content.Headers.ContentType.ToString()
            End If
            Return r
        End Function

        ' The value of the first header of that name, or "".
        Friend Function HeaderValue(name As String) As String
            For Each line In Header.Split({vbCrLf}, StringSplitOptions.RemoveEmptyEntries)
                Dim i = line.IndexOf(":"c)
                If i > 0 AndAlso String.Equals(line.Substring(0, i).Trim(), name, StringComparison.OrdinalIgnoreCase) Then Return line.Substring(i + 1).Trim()
            Next
            Return ""
        End Function

        ' The body as text in the charset the Content-Type names (UTF-8 without one).
        Public ReadOnly Property BodyStr As String
            Get
                Dim enc As Encoding = Encoding.UTF8
                Try
                    Dim ct = System.Net.Http.Headers.MediaTypeHeaderValue.Parse(ContentType)
                    If Not String.IsNullOrEmpty(ct.CharSet) Then enc = Encoding.GetEncoding(ct.CharSet.Trim(""""c))
                Catch
                End Try
                Return enc.GetString(Body)
            End Get
        End Property

        Public Function GetBodyBd(binData As BinData) As Boolean
            If binData Is Nothing Then Return False
            Return binData.LoadBinary(Body)
        End Function
    End Class

End Namespace
