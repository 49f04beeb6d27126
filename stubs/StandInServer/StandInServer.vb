' Stand-in for the outside web services the library calls (an OpenAI-compatible AI API, Microsoft
' sign-in and Graph, Azure Form Recognizer and Cosmos DB, Twitter, NuGet, SendGrid and the vendor's
' licence and usage service): one HttpListener on 127.0.0.1 at a free port, answering each
' service's paths from the request and the files of its data folder (directory.json, tweets.json,
' packages.json). The code's hosts reach it through Chilkat's host map (HostMapSetting).
Imports System.Collections.Concurrent
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports Newtonsoft.Json.Linq

Namespace StandIn

    Public Class StandInServer
        Implements IDisposable

        Private listener As HttpListener
        Private ReadOnly services As New List(Of Service)

        ' The folder holding directory.json, tweets.json and packages.json.
        Public ReadOnly Property DataFolder As String
        ' SendGrid mail accepted by the server is written here, one .json file a message.
        Public ReadOnly Property MailFolder As String
        Public ReadOnly Property Port As Integer
        ' "METHOD /path?query" of every request, in order of arrival.
        Public ReadOnly Property Requests As New ConcurrentQueue(Of String)
        ' The next n requests to the AI API are answered 429 (rate limited, Retry-After 1 second).
        Public Property RateLimitNext As Integer

        Public Sub New(Optional dataFolder As String = Nothing, Optional mailFolder As String = Nothing)
            Me.DataFolder = If(dataFolder, Path.Combine(Path.GetDirectoryName(GetType(StandInServer).Assembly.Location), "StandInData"))
            Me.MailFolder = If(mailFolder, Path.Combine(Path.GetTempPath(), "StandInMail-" & Guid.NewGuid().ToString("N")))
            Dim identity As New MicrosoftIdentity(Me)
            services.Add(New LicenceService())
            services.Add(identity)
            services.Add(New GraphApi(Me, identity))
            services.Add(New FormRecognizer(Me))
            services.Add(New CosmosStore())
            services.Add(New TwitterApi(Me))
            services.Add(New NugetFeed(Me))
            services.Add(New SendGridMail(Me))
            services.Add(New OpenAiApi(Me))
        End Sub

        Public ReadOnly Property BaseUrl As String
            Get
                Return $"http://127.0.0.1:{Port}/"
            End Get
        End Property

        ' The value for CHILKAT_HOSTMAP that sends the given hosts to this server.
        Public Function HostMapSetting(ParamArray hosts As String()) As String
            Return String.Join(";", hosts.Select(Function(h) $"{h}=127.0.0.1:{Port}"))
        End Function

        ' Listens on 127.0.0.1 at a free port (or the given one).
        Public Sub Start(Optional fixedPort As Integer = 0)
            For attempt = 1 To 5
                Dim p = fixedPort
                If p = 0 Then
                    Dim probe As New TcpListener(IPAddress.Loopback, 0)
                    probe.Start()
                    p = DirectCast(probe.LocalEndpoint, IPEndPoint).Port
                    probe.Stop()
                End If
                Dim l As New HttpListener()
                l.Prefixes.Add($"http://127.0.0.1:{p}/")
                Try
                    l.Start()
                Catch ex As HttpListenerException When fixedPort = 0 AndAlso attempt < 5
                    Continue For
                End Try
                listener = l
                _Port = p
                Exit For
            Next
            Dim loopThread As New Threading.Thread(AddressOf Listen) With {.IsBackground = True, .Name = "StandInServer"}
            loopThread.Start()
        End Sub

        Private Sub Listen()
            While listener IsNot Nothing AndAlso listener.IsListening
                Dim context As HttpListenerContext
                Try
                    context = listener.GetContext()
                Catch
                    Exit While
                End Try
                Threading.ThreadPool.QueueUserWorkItem(Sub() Answer(context))
            End While
        End Sub

        Private Sub Answer(context As HttpListenerContext)
            Dim x As New Exchange(context)
            Requests.Enqueue($"{x.Method} {context.Request.Url.PathAndQuery}")
            Try
                If Not services.Any(Function(s) s.Handle(x)) Then
                    x.Reply(404, New JObject From {{"error", New JObject From {{"code", "NotFound"}, {"message", $"No route for {x.Method} {x.Path}"}}}})
                End If
            Catch ex As Exception
                Try
                    x.Reply(500, New JObject From {{"error", New JObject From {{"code", "internal_server_error"}, {"message", ex.Message}}}})
                Catch
                End Try
            End Try
        End Sub

        ' A JSON file of the data folder, or Nothing when it is missing.
        Friend Function ReadData(name As String) As JToken
            Dim file = Path.Combine(DataFolder, name)
            If Not IO.File.Exists(file) Then Return Nothing
            Return JToken.Parse(IO.File.ReadAllText(file))
        End Function

        Public Sub [Stop]()
            Dim l = listener
            listener = Nothing
            If l IsNot Nothing Then
                Try
                    l.Close()
                Catch
                End Try
            End If
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            [Stop]()
        End Sub
    End Class

    ' One service of the server: answers the requests it recognises and returns True for them.
    Friend MustInherit Class Service
        Friend MustOverride Function Handle(x As Exchange) As Boolean
    End Class

    ' One request and its answer.
    Friend Class Exchange
        Private ReadOnly context As HttpListenerContext
        Private bodyText As String
        Private bodyJson As JToken

        Friend ReadOnly Method As String
        Friend ReadOnly Path As String
        Friend ReadOnly Body As Byte()

        Friend Sub New(context As HttpListenerContext)
            Me.context = context
            Method = context.Request.HttpMethod.ToUpperInvariant()
            Path = Uri.UnescapeDataString(context.Request.Url.AbsolutePath)
            Using ms As New MemoryStream()
                If context.Request.HasEntityBody Then context.Request.InputStream.CopyTo(ms)
                Body = ms.ToArray()
            End Using
        End Sub

        Friend Function Query(name As String) As String
            Return If(context.Request.QueryString(name), "")
        End Function

        Friend Function Header(name As String) As String
            Return If(context.Request.Headers(name), "")
        End Function

        ' The bearer token of the Authorization header, else "".
        Friend ReadOnly Property Bearer As String
            Get
                Dim auth = Header("Authorization")
                Return If(auth.StartsWith("Bearer ", StringComparison.OrdinalIgnoreCase), auth.Substring(7).Trim(), "")
            End Get
        End Property

        ' Scheme, host and port the client addressed, e.g. "http://127.0.0.1:5000".
        Friend ReadOnly Property Origin As String
            Get
                Return context.Request.Url.GetLeftPart(UriPartial.Authority)
            End Get
        End Property

        Friend ReadOnly Property Text As String
            Get
                If bodyText Is Nothing Then bodyText = Encoding.UTF8.GetString(Body)
                Return bodyText
            End Get
        End Property

        ' The body as JSON; an empty JObject when it is not JSON.
        Friend ReadOnly Property Json As JToken
            Get
                If bodyJson Is Nothing Then
                    Try
                        bodyJson = If(JToken.Parse(Text), New JObject())
                    Catch
                        bodyJson = New JObject()
                    End Try
                End If
                Return bodyJson
            End Get
        End Property

        ' The body as form fields (application/x-www-form-urlencoded).
        Friend Function Form() As Specialized.NameValueCollection
            Return Web.HttpUtility.ParseQueryString(Text)
        End Function

        Friend Sub Reply(status As Integer, json As JToken, Optional headers As IDictionary(Of String, String) = Nothing)
            Reply(status, If(json Is Nothing, "", json.ToString(Newtonsoft.Json.Formatting.None)), "application/json; charset=utf-8", headers)
        End Sub

        Friend Sub Reply(status As Integer, text As String, contentType As String, Optional headers As IDictionary(Of String, String) = Nothing)
            Dim response = context.Response
            response.StatusCode = status
            If headers IsNot Nothing Then
                For Each h In headers
                    response.AddHeader(h.Key, h.Value)
                Next
            End If
            Dim bytes = Encoding.UTF8.GetBytes(If(text, ""))
            If bytes.Length > 0 Then response.ContentType = contentType
            response.ContentLength64 = bytes.Length
            response.OutputStream.Write(bytes, 0, bytes.Length)
            response.OutputStream.Close()
        End Sub
    End Class

End Namespace
