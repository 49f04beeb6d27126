' Stand-in for Chilkat's Http (Chilkat .NET is not served here): HTTP requests on the framework's
' HttpClient, with Basic, Digest, NTLM, Negotiate and bearer authentication, an HTTP proxy, a
' file cache for GET responses and an optional session log.
Imports System.IO
Imports System.Net
Imports System.Net.Http
Imports System.Security.Cryptography
Imports System.Text

Namespace Chilkat

    Public Class Http
        Private ReadOnly requestHeaders As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        Private ReadOnly cookies As New CookieContainer()
        Private cacheRoot As String = ""

        Public Property Login As String = ""
        Public Property LoginDomain As String = ""
        Public Property Password As String = ""
        Public Property DigestAuth As Boolean
        Public Property NtlmAuth As Boolean
        Public Property NegotiateAuth As Boolean
        ' Sent as "Authorization: Bearer <token>".
        Public Property AuthToken As String = ""
        Public Property ProxyDomain As String = ""
        Public Property ProxyPort As Integer
        Public Property ProxyLogin As String = ""
        Public Property ProxyPassword As String = ""
        ' A SOCKS proxy is not available to HttpClient: requests fail with a note in LastErrorText.
        Public Property SocksHostname As String = ""
        Public Property SocksPort As Integer
        Public Property SocksUsername As String = ""
        Public Property SocksPassword As String = ""
        Public Property SocksVersion As Integer = 5
        Public Property FollowRedirects As Boolean = True
        ' Seconds.
        Public Property ConnectTimeout As Integer = 30
        Public Property ReadTimeout As Integer = 20
        Public Property AutoAddHostHeader As Boolean = True
        ' "Memory" keeps cookies for the life of the object.
        Public Property CookieDir As String = ""
        Public Property SslProtocol As String = ""
        Public Property UncommonOptions As String = ""
        Public Property SessionLogFilename As String = ""
        Public Property UpdateCache As Boolean
        Public Property FetchFromCache As Boolean
        ' 0: a cached page is fresh for DefaultFreshPeriod minutes.
        Public Property FreshnessAlgorithm As Integer
        Public Property DefaultFreshPeriod As Integer = 600

        Public Property LastMethodSuccess As Boolean
        Public Property LastErrorText As String = ""
        Public Property LastContentType As String = ""
        Public Property ConnectFailReason As Integer

        Public Sub AddCacheRoot(dir As String)
            cacheRoot = dir
        End Sub

        Public Sub SetRequestHeader(headerFieldName As String, headerFieldValue As String)
            requestHeaders(headerFieldName) = headerFieldValue
        End Sub

        Public Function SynchronousRequest(domain As String, port As Integer, ssl As Boolean, request As HttpRequest) As HttpResponse
            Dim scheme = If(ssl, "https", "http")
            Dim url = $"{scheme}://{domain}:{port}{request.PathWithQuery(request.ParamsInBody)}"
            Return Run(request.HttpVerb, url, request.Headers, request.BuildContent(), domain)
        End Function

        Public Function PostUrlEncoded(url As String, request As HttpRequest) As HttpResponse
            request.HttpVerb = "POST"
            Dim content As New StringContent(String.Join("&", request.Params.Select(Function(p) Uri.EscapeDataString(p.Key) & "=" & Uri.EscapeDataString(p.Value))), Encoding.UTF8)
            content.Headers.ContentType = New System.Net.Http.Headers.MediaTypeHeaderValue("application/x-www-form-urlencoded")
            Return Run("POST", url, request.Headers, content, HostOf(url))
        End Function

        ' Saves the body of a successful (2xx) GET to the file.
        Public Function Download(url As String, localFilePath As String) As Boolean
            Dim response = Run("GET", url, Nothing, Nothing, HostOf(url))
            If response Is Nothing Then Return False
            If response.StatusCode < 200 OrElse response.StatusCode > 299 Then
                LastErrorText = $"Response status code: {response.StatusCode} {response.StatusText}"
                Return False
            End If
            Try
                File.WriteAllBytes(localFilePath, response.Body)
                Return True
            Catch ex As Exception
                LastErrorText = ex.ToString()
                Return False
            End Try
        End Function

        Private Shared Function HostOf(url As String) As String
            Dim u As Uri = Nothing
            Return If(Uri.TryCreate(url, UriKind.Absolute, u), u.Host, "")
        End Function

        ' Sends one request; Nothing (LastMethodSuccess False) when no response came.
        Friend Function Run(verb As String, url As String, headers As IEnumerable(Of KeyValuePair(Of String, String)), content As HttpContent, host As String) As HttpResponse
            LastMethodSuccess = False
            LastErrorText = ""
            ConnectFailReason = 0
            url = HostMap.MapUrl(url)
            If Not String.IsNullOrEmpty(SocksHostname) Then
                LastErrorText = "HTTP requests through a SOCKS proxy are not supported; use an HTTP (tunnelling) proxy."
                Return Nothing
            End If
            Dim isGet = String.Equals(verb, "GET", StringComparison.OrdinalIgnoreCase)
            Dim cacheFile = If(isGet AndAlso cacheRoot.Length > 0, CachePath(url), "")
            If cacheFile.Length > 0 AndAlso FetchFromCache Then
                Dim cached = ReadCache(cacheFile)
                If cached IsNot Nothing Then
                    LastContentType = cached.ContentType
                    LastMethodSuccess = True
                    Return cached
                End If
            End If
            Try
                Using handler = MakeHandler(), client As New HttpClient(handler)
                    Dim total = Math.Max(ConnectTimeout, 0) + Math.Max(ReadTimeout, 0)
                    If total > 0 Then client.Timeout = TimeSpan.FromSeconds(total)
                    Dim message As New HttpRequestMessage(New HttpMethod(verb.ToUpperInvariant()), url)
                    message.Content = content
                    ' Like Chilkat, the body follows the headers at once (no "Expect: 100-continue").
                    message.Headers.ExpectContinue = False
                    If Not String.IsNullOrEmpty(AuthToken) Then
                        message.Headers.TryAddWithoutValidation("Authorization", "Bearer " & AuthToken)
                    ElseIf Not String.IsNullOrEmpty(Login) AndAlso Not (DigestAuth OrElse NtlmAuth OrElse NegotiateAuth) Then
                        message.Headers.TryAddWithoutValidation("Authorization", "Basic " & Convert.ToBase64String(Encoding.UTF8.GetBytes($"{Login}:{Password}")))
                    End If
                    Dim all = requestHeaders.AsEnumerable()
                    If headers IsNot Nothing Then all = all.Concat(headers)
                    For Each h In all
                        If h.Key.StartsWith("Content-", StringComparison.OrdinalIgnoreCase) Then
                            If message.Content IsNot Nothing Then
                                message.Content.Headers.Remove(h.Key)
                                message.Content.Headers.TryAddWithoutValidation(h.Key, h.Value)
                            End If
                        Else
                            message.Headers.Remove(h.Key)
                            message.Headers.TryAddWithoutValidation(h.Key, h.Value)
                        End If
                    Next
                    Log($"{message.Method} {url}")
                    ' Sent and read on the thread pool, away from the caller's synchronization
                    ' context (a busy one, e.g. a test runner's, would hold up the continuations).
                    Dim response = Task.Run(Function()
                                                Using answer = client.SendAsync(message).GetAwaiter().GetResult()
                                                    Return HttpResponse.FromMessage(answer)
                                                End Using
                                            End Function).GetAwaiter().GetResult()
                    Log($"{response.StatusCode} {response.StatusText}")
                    LastContentType = response.ContentType
                    LastMethodSuccess = True
                    If cacheFile.Length > 0 AndAlso UpdateCache AndAlso response.StatusCode = 200 Then WriteCache(cacheFile, response)
                    Return response
                End Using
            Catch ex As Exception
                Dim inner = ex
                While inner.InnerException IsNot Nothing
                    inner = inner.InnerException
                End While
                If TypeOf ex Is TaskCanceledException Then
                    ConnectFailReason = 0
                    LastErrorText = $"Timeout: no response within {ConnectTimeout + ReadTimeout} seconds"
                Else
                    ConnectFailReason = If(TypeOf inner Is IOException AndAlso Not TypeOf inner Is Sockets.SocketException, 0, FailReason(ex, host))
                    LastErrorText = $"{inner.GetType().Name}: {inner.Message}"
                End If
                Log(LastErrorText)
                Return Nothing
            End Try
        End Function

        Private Function MakeHandler() As HttpClientHandler
            Dim handler As New HttpClientHandler()
            handler.AllowAutoRedirect = FollowRedirects
            handler.AutomaticDecompression = DecompressionMethods.GZip Or DecompressionMethods.Deflate
            handler.UseCookies = True
            handler.CookieContainer = cookies
            Try
                handler.ServerCertificateCustomValidationCallback = Function(m, c, ch, e) True
            Catch
                ' A platform without the callback keeps its own checks.
            End Try
            If Not String.IsNullOrEmpty(ProxyDomain) Then
                Dim proxy As New WebProxy(ProxyDomain, If(ProxyPort > 0, ProxyPort, 8080))
                If Not String.IsNullOrEmpty(ProxyLogin) Then proxy.Credentials = New NetworkCredential(ProxyLogin, ProxyPassword)
                handler.Proxy = proxy
                handler.UseProxy = True
            Else
                handler.UseProxy = False
            End If
            If Not String.IsNullOrEmpty(Login) AndAlso (DigestAuth OrElse NtlmAuth OrElse NegotiateAuth) Then
                handler.Credentials = New NetworkCredential(Login, Password, LoginDomain)
            End If
            Return handler
        End Function

        Private Sub Log(line As String)
            If String.IsNullOrEmpty(SessionLogFilename) Then Exit Sub
            Try
                File.AppendAllText(SessionLogFilename, $"{DateTime.Now:yyyy-MM-dd HH:mm:ss} {line}{vbCrLf}")
            Catch
            End Try
        End Sub

        ' ---- GET cache: one file per URL holding content type, headers and body ----

        Private Function CachePath(url As String) As String
            Using sha = SHA1.Create()
                Dim hash = BitConverter.ToString(sha.ComputeHash(Encoding.UTF8.GetBytes(url))).Replace("-", "")
                Return Path.Combine(cacheRoot.Replace("\"c, Path.DirectorySeparatorChar), hash & ".cache")
            End Using
        End Function

        Private Function ReadCache(file As String) As HttpResponse
            Try
                If Not IO.File.Exists(file) Then Return Nothing
                If FreshnessAlgorithm = 0 AndAlso IO.File.GetLastWriteTimeUtc(file).AddMinutes(DefaultFreshPeriod) < DateTime.UtcNow Then Return Nothing
                Using reader As New BinaryReader(IO.File.OpenRead(file))
                    Dim r As New HttpResponse With {.StatusCode = 200, .StatusText = "OK"}
                    r.ContentType = reader.ReadString()
                    r.Header = reader.ReadString()
                    r.Body = reader.ReadBytes(reader.ReadInt32())
                    Return r
                End Using
            Catch
                Return Nothing
            End Try
        End Function

        Private Sub WriteCache(file As String, response As HttpResponse)
            Try
                Directory.CreateDirectory(Path.GetDirectoryName(file))
                Using writer As New BinaryWriter(IO.File.Create(file))
                    writer.Write(response.ContentType)
                    writer.Write(response.Header)
                    writer.Write(response.Body.Length)
                    writer.Write(response.Body)
                End Using
            Catch
            End Try
        End Sub
    End Class

End Namespace
