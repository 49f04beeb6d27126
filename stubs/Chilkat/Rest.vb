' Stand-in for Chilkat's Rest (Chilkat .NET is not served here): requests to the server of a
' connected Socket (or Connect), sent by Http (HttpClient), with persistent headers and query
' parameters, an Authorization value and AWS Signature V4.
Imports System.Net.Http
Imports System.Text

Namespace Chilkat

    Public Class Rest
        Private ReadOnly headers As New List(Of KeyValuePair(Of String, String))
        Private ReadOnly queryParams As New List(Of KeyValuePair(Of String, String))
        Private connection As Socket
        Private aws As AuthAws
        Private response As HttpResponse

        ' The whole Authorization header value.
        Public Property Authorization As String = ""
        Public Property IdleTimeoutMs As Integer = 30000
        Public Property LastMethodSuccess As Boolean
        Public Property LastErrorText As String = ""
        Public Property ConnectFailReason As Integer

        Public Function Connect(hostname As String, port As Integer, tls As Boolean, autoReconnect As Boolean) As Boolean
            Dim sock As New Socket()
            If Not sock.Connect(hostname, port, tls, 30000) Then
                ConnectFailReason = sock.ConnectFailReason
                LastErrorText = sock.LastErrorText
                Return False
            End If
            Return UseConnection(sock, autoReconnect)
        End Function

        Public Function UseConnection(connection As Socket, autoReconnect As Boolean) As Boolean
            If connection Is Nothing OrElse Not connection.IsConnected Then Return False
            ' The requests go through HttpClient; the connected socket only showed the server is
            ' reachable, so it is closed and its server and proxy settings are kept.
            Me.connection = connection
            connection.Close()
            ConnectFailReason = 0
            Return True
        End Function

        Public Function Disconnect(maxWaitMs As Integer) As Boolean
            If connection IsNot Nothing Then connection.Close()
            Return True
        End Function

        Public Function AddHeader(name As String, value As String) As Boolean
            headers.RemoveAll(Function(h) String.Equals(h.Key, name, StringComparison.OrdinalIgnoreCase))
            headers.Add(New KeyValuePair(Of String, String)(name, If(value, "")))
            Return True
        End Function

        Public Function AddQueryParam(name As String, value As String) As Boolean
            queryParams.Add(New KeyValuePair(Of String, String)(name, If(value, "")))
            Return True
        End Function

        Public Function SetAuthAws(authProvider As AuthAws) As Boolean
            aws = authProvider
            Return True
        End Function

        Public Function FullRequestNoBody(httpVerb As String, uriPath As String) As String
            Return BodyOrNothing(Send(httpVerb, uriPath, Nothing, True))
        End Function

        Public Function FullRequestString(httpVerb As String, uriPath As String, bodyText As String) As String
            Dim payload = If(String.IsNullOrEmpty(bodyText), Nothing, Encoding.UTF8.GetBytes(bodyText))
            Return BodyOrNothing(Send(httpVerb, uriPath, payload, True))
        End Function

        ' The query parameters go as a form-urlencoded body.
        Public Function FullRequestFormUrlEncoded(httpVerb As String, uriPath As String) As String
            Dim form = String.Join("&", queryParams.Select(Function(p) Uri.EscapeDataString(p.Key) & "=" & Uri.EscapeDataString(p.Value)))
            AddHeader("Content-Type", "application/x-www-form-urlencoded")
            Return BodyOrNothing(Send(httpVerb, uriPath, Encoding.UTF8.GetBytes(form), False))
        End Function

        Public Function FullRequestBd(httpVerb As String, uriPath As String, binData As BinData, responseBody As StringBuilder) As Boolean
            Dim r = Send(httpVerb, uriPath, binData.GetBinary(), True)
            If r Is Nothing Then Return False
            responseBody.SetString(r.BodyStr)
            Return True
        End Function

        Public Function FullRequestSb(httpVerb As String, uriPath As String, requestBody As StringBuilder, responseBody As StringBuilder) As Boolean
            Dim r = Send(httpVerb, uriPath, Encoding.UTF8.GetBytes(If(requestBody.GetAsString(), "")), True)
            If r Is Nothing Then Return False
            responseBody.SetString(r.BodyStr)
            Return True
        End Function

        Public ReadOnly Property ResponseStatusCode As Integer
            Get
                Return If(response Is Nothing, 0, response.StatusCode)
            End Get
        End Property

        Public ReadOnly Property ResponseStatusText As String
            Get
                Return If(response Is Nothing, "", response.StatusText)
            End Get
        End Property

        Public ReadOnly Property ResponseHeader As String
            Get
                Return If(response Is Nothing, "", response.Header)
            End Get
        End Property

        Public Function ResponseHdrByName(name As String) As String
            Return If(response Is Nothing, "", response.HeaderValue(name))
        End Function

        Private Shared Function BodyOrNothing(r As HttpResponse) As String
            Return If(r Is Nothing, Nothing, r.BodyStr)
        End Function

        Private Function Send(verb As String, uriPath As String, payload As Byte(), queryInUrl As Boolean) As HttpResponse
            response = Nothing
            LastMethodSuccess = False
            LastErrorText = ""
            ConnectFailReason = 0
            If connection Is Nothing Then
                LastErrorText = "Not connected: no connection was established (Connect or UseConnection)."
                Return Nothing
            End If
            Dim scheme = If(connection.Tls, "https", "http")
            Dim builder As New UriBuilder(scheme, connection.RemoteHost, connection.RemotePort)
            Dim path = If(String.IsNullOrEmpty(uriPath), "/", uriPath)
            Dim query = ""
            Dim q = path.IndexOf("?"c)
            If q >= 0 Then
                query = path.Substring(q + 1)
                path = path.Substring(0, q)
            End If
            If queryInUrl AndAlso queryParams.Count > 0 Then
                Dim extra = String.Join("&", queryParams.Select(Function(p) Uri.EscapeDataString(p.Key) & "=" & Uri.EscapeDataString(p.Value)))
                query = If(query.Length > 0, query & "&" & extra, extra)
            End If
            builder.Path = path
            builder.Query = query
            Dim url = builder.Uri

            Dim all As New List(Of KeyValuePair(Of String, String))(headers)
            If Not String.IsNullOrEmpty(Authorization) Then all.Add(New KeyValuePair(Of String, String)("Authorization", Authorization))
            If aws IsNot Nothing Then
                Dim dict = all.GroupBy(Function(h) h.Key, StringComparer.OrdinalIgnoreCase).ToDictionary(Function(g) g.Key, Function(g) g.Last().Value, StringComparer.OrdinalIgnoreCase)
                For Each h In aws.Sign(verb, url, dict, payload, DateTime.UtcNow)
                    all.RemoveAll(Function(x) String.Equals(x.Key, h.Key, StringComparison.OrdinalIgnoreCase))
                    all.Add(h)
                Next
            End If
            Dim content As HttpContent = If(payload Is Nothing, Nothing, New ByteArrayContent(payload))
            Dim http As New Http With {
                .ConnectTimeout = 0,
                .ReadTimeout = Math.Max(IdleTimeoutMs \ 1000, 1),
                .ProxyDomain = connection.HttpProxyHostname,
                .ProxyPort = connection.HttpProxyPort,
                .ProxyLogin = connection.HttpProxyUsername,
                .ProxyPassword = connection.HttpProxyPassword}
            Dim r = http.Run(verb, url.AbsoluteUri, all, content, connection.RemoteHost)
            LastErrorText = http.LastErrorText
            If r Is Nothing Then
                ConnectFailReason = http.ConnectFailReason
                If LastErrorText.StartsWith("Timeout") Then LastErrorText &= " (consider increasing IdleTimeoutMs)"
                Return Nothing
            End If
            response = r
            LastMethodSuccess = True
            Return r
        End Function
    End Class

End Namespace
