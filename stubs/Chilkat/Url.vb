' Stand-in for Chilkat's Url (Chilkat .NET is not served here): the parts of a URL, parsed by the
' framework's System.Uri. A URL without a scheme (www.example.com/x) is read as http.
Namespace Chilkat

    Public Class Url
        ''' <summary>The host name, e.g. "www.example.com".</summary>
        Public ReadOnly Property Host As String = ""
        ''' <summary>The query without its leading "?", still URL-encoded.</summary>
        Public ReadOnly Property Query As String = ""
        ''' <summary>The path with the query, e.g. "/a/b?x=1".</summary>
        Public ReadOnly Property PathWithQueryParams As String = ""

        Public Function ParseUrl(Url As String) As Boolean
            If String.IsNullOrWhiteSpace(Url) Then Return False
            Url = Url.Trim
            If Not Url.Contains("://") Then Url = "http://" & Url
            Dim u As Uri = Nothing
            If Not Uri.TryCreate(Url, UriKind.Absolute, u) OrElse String.IsNullOrEmpty(u.Host) Then Return False
            _Host = u.Host
            _Query = u.Query.TrimStart("?"c)
            _PathWithQueryParams = u.PathAndQuery
            Return True
        End Function
    End Class

End Namespace
