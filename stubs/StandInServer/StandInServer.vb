' Stand-in for the outside web services the library calls (an OpenAI-compatible AI API, Microsoft
' sign-in and Graph, Azure Form Recognizer, Cosmos DB and Key Vault, AWS Secrets Manager, Twitter,
' NuGet, SendGrid and the vendor's licence and usage service): one small HTTP/1.1 listener (TcpListener: Mono's HttpListener hangs
' once a code-page encoding provider is registered in the process) on 127.0.0.1 at a free port, answering each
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

        Private listener As TcpListener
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
            Me.DataFolder = If(dataFolder, Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "StandInData"))
            Me.MailFolder = If(mailFolder, Path.Combine(Path.GetTempPath(), "StandInMail-" & Guid.NewGuid().ToString("N")))
            Dim identity As New MicrosoftIdentity(Me)
            services.Add(New LicenceService())
            services.Add(identity)
            services.Add(New GraphApi(Me, identity))
            services.Add(New FormRecognizer(Me))
            services.Add(New CosmosStore())
            services.Add(New KeyVault(identity))
            services.Add(New SecretsManager(Me))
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
            listener = New TcpListener(IPAddress.Loopback, fixedPort)
            listener.Start()
            _Port = DirectCast(listener.LocalEndpoint, IPEndPoint).Port
            Dim loopThread As New Threading.Thread(AddressOf Listen) With {.IsBackground = True, .Name = "StandInServer"}
            loopThread.Start()
        End Sub

        Private Sub Listen()
            While listener IsNot Nothing
                Dim client As TcpClient
                Try
                    client = listener.AcceptTcpClient()
                Catch
                    Exit While
                End Try
                Threading.ThreadPool.QueueUserWorkItem(Sub() Answer(client))
            End While
        End Sub

        ' One request a connection: the answer closes it.
        Private Sub Answer(client As TcpClient)
            Using client
                Dim x As Exchange
                Try
                    x = New Exchange(client.GetStream())
                Catch
                    Return
                End Try
                Requests.Enqueue($"{x.Method} {x.Target}")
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
            End Using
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
                    l.Stop()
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
        Private ReadOnly stream As Stream
        Private ReadOnly headers As New Specialized.NameValueCollection(StringComparer.OrdinalIgnoreCase)
        Private ReadOnly queryString As Specialized.NameValueCollection
        Private bodyText As String
        Private bodyJson As JToken

        Friend ReadOnly Method As String
        Friend ReadOnly Path As String
        ' The request target as sent: path and query.
        Friend ReadOnly Target As String
        Friend ReadOnly Body As Byte()

        ' Reads the request line, the headers and a Content-Length or chunked body.
        Friend Sub New(stream As Stream)
            Me.stream = stream
            Dim parts = ReadLine().Split(" "c)
            Method = parts(0).ToUpperInvariant()
            Target = parts(1)
            Dim q = Target.IndexOf("?"c)
            Path = Uri.UnescapeDataString(If(q < 0, Target, Target.Substring(0, q)))
            queryString = Web.HttpUtility.ParseQueryString(If(q < 0, "", Target.Substring(q + 1)))
            Do
                Dim line = ReadLine()
                If line.Length = 0 Then Exit Do
                Dim colon = line.IndexOf(":"c)
                If colon > 0 Then headers.Add(line.Substring(0, colon).Trim(), line.Substring(colon + 1).Trim())
            Loop
            Using ms As New MemoryStream()
                If Header("Transfer-Encoding").Equals("chunked", StringComparison.OrdinalIgnoreCase) Then
                    Do
                        Dim size = Convert.ToInt32(ReadLine().Split(";"c)(0).Trim(), 16)
                        If size = 0 Then Exit Do
                        ms.Write(ReadBytes(size), 0, size)
                        ReadLine()
                    Loop
                Else
                    Dim length As Integer
                    If Integer.TryParse(Header("Content-Length"), length) AndAlso length > 0 Then ms.Write(ReadBytes(length), 0, length)
                End If
                Body = ms.ToArray()
            End Using
        End Sub

        Private Function ReadLine() As String
            Dim bytes As New List(Of Byte)
            Do
                Dim b = stream.ReadByte()
                If b < 0 Then
                    If bytes.Count = 0 Then Throw New EndOfStreamException()
                    Exit Do
                End If
                If b = 10 Then Exit Do
                If b <> 13 Then bytes.Add(CByte(b))
            Loop
            Return Encoding.UTF8.GetString(bytes.ToArray())
        End Function

        Private Function ReadBytes(count As Integer) As Byte()
            Dim buffer(count - 1) As Byte
            Dim read = 0
            While read < count
                Dim n = stream.Read(buffer, read, count - read)
                If n <= 0 Then Throw New EndOfStreamException()
                read += n
            End While
            Return buffer
        End Function

        Friend Function Query(name As String) As String
            Return If(queryString(name), "")
        End Function

        Friend Function Header(name As String) As String
            Return If(headers(name), "")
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
                Return "http://" & Header("Host")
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
            Dim bytes = Encoding.UTF8.GetBytes(If(text, ""))
            Dim head As New StringBuilder($"HTTP/1.1 {status} {Web.HttpWorkerRequest.GetStatusDescription(status)}" & vbCrLf)
            If headers IsNot Nothing Then
                For Each h In headers
                    head.Append($"{h.Key}: {h.Value}" & vbCrLf)
                Next
            End If
            If bytes.Length > 0 Then head.Append($"Content-Type: {contentType}" & vbCrLf)
            head.Append($"Content-Length: {bytes.Length}" & vbCrLf & "Connection: close" & vbCrLf & vbCrLf)
            Dim headBytes = Encoding.ASCII.GetBytes(head.ToString())
            stream.Write(headBytes, 0, headBytes.Length)
            stream.Write(bytes, 0, bytes.Length)
            stream.Flush()
        End Sub
    End Class

End Namespace
