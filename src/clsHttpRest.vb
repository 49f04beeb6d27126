' Wraps a Chilkat Rest object so that a caller can configure a single HTTP request through
' properties and then send it. A caller sets URL, Verb, body, headers, query parameters and
' optional bearer or AWS credentials, then calls SendRequest or GetJsonObject. SendRequest builds
' a new Rest object, opens a socket to the host and port that SplitURL derived, sends the request
' and records the outcome in LastStatus, LastStatusText and LastError. It then disconnects and
' clears the queued headers and query parameters. Errors are caught throughout and reported
' through LastError rather than thrown.
Imports Chilkat
Imports Newtonsoft.Json.Linq
Imports System.Net

Public Class clsHttpRest
    Private strLastResult As String = ""
    Private strLastHttpError As String = ""
    ''' <summary>
    ''' Holds the HTTP status code after a send, Chilkat's ConnectFailReason when the connection
    ''' failed, -1 on other failures, or 0 before any send.
    ''' </summary>
    Private intHttpLastStatus As Integer
    Private strToken As String = ""
    Private strVerb As String = "GET"
    Private strURL As String = ""
    Private strContentType As String = ""
    Private strAccept As String = ""
    Private strPostBody As String = ""
    Private strLastStatusText As String = ""
    Private strUploadFile As String = ""

    ''' <summary>
    ''' Filled only by SplitURL when URL is assigned, and read by ConnectRest and the FullRequest
    ''' calls.
    ''' </summary>
    Private Host As String
    Private Path As String
    Private SSL As Boolean
    ''' <summary>
    ''' Keeps its last value when a later URL has neither a scheme nor an explicit port.
    ''' </summary>
    Private Port As Integer = 80

    ''' <summary>
    ''' Created on the first Add call and set back to Nothing by DisconnectRest after every send, so
    ''' each request must queue its own entries again.
    ''' </summary>
    Private listHeaders As List(Of clsKeyValuePair)
    Private listQueryStringParams As List(Of clsKeyValuePair)

    'AWS stuff
    Private strAWSAccessKey As String = ""
    Private strAWSSecretKey As String = ""
    Private strAWSRegion As String = ""
    Private strAWSServiceName As String = ""
    ' Notes for controlling timeout in seconds
    ' ResponseStatusCode above zero and ResponseStatusText blank when timeout
    Private intValidForMinutes As Integer = 60
    Private intIdleTimeoutSeconds As Integer = 60

    ''' <summary>
    ''' Replaced by a new instance on every SendRequest and kept after disconnect, so the response
    ''' header properties can read the last response.
    ''' </summary>
    Private CK As Chilkat.Rest

    ''' <summary>
    ''' Converted to milliseconds in CreateRest. Values above 2147483 overflow that multiplication,
    ''' which CreateRest catches, and the send fails with "Could not create rest".
    ''' </summary>
    Public Property IdleTimeoutSeconds As Integer
        Get
            Return intIdleTimeoutSeconds
        End Get
        Set(value As Integer)
            intIdleTimeoutSeconds = value
        End Set
    End Property

    Public Property URL As String
        Get
            Return strURL
        End Get
        Set(value As String)
            strURL = value
            If strURL Is Nothing Then strURL = ""
            ' Parsing happens here, so Host, Path, SSL and Port change immediately, not at send
            ' time.
            SplitURL(value)
        End Set
    End Property

    Public Property Verb As String
        Get
            Return strVerb
        End Get
        Set(value As String)
            strVerb = value
            If strVerb Is Nothing Then strVerb = ""
            strVerb = strVerb.ToUpper
            ' Anything other than these four verbs falls back to GET. For example, "patch" becomes
            ' "PATCH", matches no case and is stored as "GET".
            Select Case strVerb
                Case "GET", "POST", "DELETE", "PUT"
                    ' Ok.
                Case Else
                    strVerb = "GET"
            End Select
        End Set
    End Property

    Public Property AuthorizationToken As String
        Get
            Return strToken
        End Get
        Set(value As String)
            strToken = value
        End Set
    End Property

    ''' <summary>
    ''' AWS signing is applied in SendRequest only when the access key is non-empty. Region and
    ''' service are lowercased and trimmed before storing.
    ''' </summary>
    Public Sub SetAWSAuth(Auth As clsChilkatHttpAuth)
        If Auth Is Nothing = False Then
            strAWSAccessKey = Auth.AWSAccessKey
            strAWSSecretKey = Auth.AWSSecretKey
            strAWSRegion = Auth.AWSRegion.ToLower.Trim
            'for example us-east-1
            strAWSServiceName = Auth.AWSService.ToLower.Trim
            'for example s3
        End If
    End Sub

    Public Property ContentType As String
        Get
            Return strContentType
        End Get
        Set(value As String)
            strContentType = value.BlankStringIfNull
        End Set
    End Property

    Public Property Accept As String
        Get
            Return strAccept
        End Get
        Set(value As String)
            strAccept = value.BlankStringIfNull
        End Set
    End Property

    Public Property PostBody As String
        Get
            Return strPostBody
        End Get
        Set(value As String)
            strPostBody = value
            If strPostBody Is Nothing Then strPostBody = ""
        End Set
    End Property

    Public Property UploadFile As String
        Get
            Return strUploadFile
        End Get
        Set(value As String)
            strUploadFile = value.BlankStringIfNull
        End Set
    End Property

    ''' <summary>
    ''' Each row with a non-empty name is appended through Addheader, adding to any headers already
    ''' queued. Parse failures land in LastError.
    ''' </summary>
    Public WriteOnly Property HeadersTableData As String
        Set(value As String)
            Try
                If Not String.IsNullOrEmpty(value) Then
                    Dim TD As New clsTableData("", "")
                    TD.FormatString = "Name|Value"
                    TD.TableString = value
                    Dim strName As String
                    For intRow As Integer = 0 To TD.RowCount - 1
                        strName = TD.RowColString(intRow, 0)
                        If strName.Length > 0 Then
                            Addheader(strName, TD.RowColString(intRow, 1))
                        End If
                    Next
                End If

            Catch ex As Exception
                strLastHttpError = Err.Description
            End Try
        End Set
    End Property

    ''' <summary>
    ''' Works like HeadersTableData but queues query string parameters.
    ''' </summary>
    Public WriteOnly Property QueryStringTableData As String
        Set(value As String)
            Try
                If Not String.IsNullOrEmpty(value) Then
                    Dim TD As New clsTableData("", "")
                    TD.FormatString = "Name|Value"
                    TD.TableString = value
                    Dim strName As String
                    For intRow As Integer = 0 To TD.RowCount - 1
                        strName = TD.RowColString(intRow, 0)
                        If strName.Length > 0 Then
                            AddQueryStringParameter(strName, TD.RowColString(intRow, 1))
                        End If
                    Next
                End If

            Catch ex As Exception
                strLastHttpError = Err.Description
            End Try
        End Set
    End Property

    ''' <summary>
    ''' Duplicate names are kept as separate entries and are all passed to Chilkat in insertion
    ''' order.
    ''' </summary>
    Public Sub Addheader(HeaderName As String, HeaderValue As String)
        Try
            If listHeaders Is Nothing Then
                listHeaders = New List(Of clsKeyValuePair)
            End If
            listHeaders.Add(New clsKeyValuePair(HeaderName, HeaderValue))

        Catch ex As Exception
            strLastHttpError = Err.Description
        End Try
    End Sub

    Public Sub AddQueryStringParameter(ParameterName As String, ParameterValue As String)
        Try
            If listQueryStringParams Is Nothing Then
                listQueryStringParams = New List(Of clsKeyValuePair)
            End If
            listQueryStringParams.Add(New clsKeyValuePair(ParameterName, ParameterValue))

        Catch ex As Exception
            strLastHttpError = Err.Description
        End Try

    End Sub

    ''' <summary>
    ''' A fresh Rest object is built and connected for each request. A False result makes
    ''' SendRequest return an empty string, with the reason already in LastError.
    ''' </summary>
    Private Function SetUpRest() As Boolean
        Try
            ' Set up Chilkat
            CK = CreateRest()
            If CK Is Nothing Then Return False
            Return ConnectRest()

        Catch ex As Exception
            strLastHttpError = Err.Description
            Return False
        End Try
    End Function

    ''' <summary>
    ''' The token is stored in a field, so it carries over to later requests on this instance.
    ''' Accept is forced to JSON, and the response is parsed only when the status is in the 200 to
    ''' 208 range.
    ''' </summary>
    Public Function GetJsonObject(FromUrl As String, Optional Auth As String = "") As JsonObject
        Try

            Me.URL = FromUrl
            If Not String.IsNullOrEmpty(Auth) Then
                Me.AuthorizationToken = Auth
            End If
            Me.Accept = "application/json"
            strLastResult = Me.SendRequest()
            If Me.LastStatusSuccess = True Then
                Return LoadObject(strLastResult)
            End If

            strLastHttpError = $"Unable to read from {Me.URL} {Me.LastStatusText}"
            Return Nothing

        Catch ex As Exception
            strLastHttpError = $"Unable to read from {Me.URL}"
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Resets the status fields first, so values left from an earlier call never leak into this
    ''' result. The Finally block disconnects and clears queued headers and query parameters on
    ''' every path, including the early return.
    ''' </summary>
    Public Function SendRequest() As String
        Try
            strLastHttpError = ""
            strLastStatusText = ""
            intHttpLastStatus = 0

            If SetUpRest() = False Then Return ""

            ' Add AWS auth if required
            If strAWSAccessKey.Length > 0 Then
                ' Chilkat signs the request with these credentials. The values come from
                ' SetAWSAuth.
                Dim Auth As New Chilkat.AuthAws()
                Auth.AccessKey = strAWSAccessKey
                Auth.SecretKey = strAWSSecretKey
                Auth.Region = strAWSRegion
                'for example us-east-1
                Auth.ServiceName = strAWSServiceName
                'for example s3

                CK.SetAuthAws(Auth)

            End If

            Dim strResponseText As String = ""

            ' Add our own headers
            If Not listHeaders Is Nothing Then
                ' Entries with an empty name are skipped here as well as in the table-data
                ' setters.
                For Each item In listHeaders
                    If item.Name.Length > 0 Then
                        CK.AddHeader(item.Name, item.Value)
                    End If
                Next
            End If

            ' Add query string params
            If Not listQueryStringParams Is Nothing Then
                For Each item In listQueryStringParams
                    If item.Name.Length > 0 Then
                        CK.AddQueryParam(item.Name, item.Value)
                    End If
                Next
            End If

            If strAccept.Length > 0 Then
                CK.AddHeader("Accept", strAccept)
            End If

            ' Content-Type and a body are sent only for POST and PUT. GET and DELETE go out with
            ' no body.
            If strVerb = "POST" Or strVerb = "PUT" Then

                If strContentType.Length > 0 Then
                    CK.AddHeader("Content-Type", strContentType)
                End If

                ' An upload file takes precedence over PostBody. The file's raw bytes become the
                ' request body.
                If strUploadFile.Length > 0 Then
                    ' The file could be uploaded as the HTTP request body (not a multipart upload)
                    Dim fileData As New Chilkat.BinData()
                    Dim resp As New Chilkat.StringBuilder()
                    ' If the file cannot be loaded or the request fails, the response text stays
                    ' empty and the status is decided below from LastMethodSuccess.
                    If fileData.LoadFile(strUploadFile) AndAlso CK.FullRequestBd(strVerb, Path, fileData, resp) Then
                        strResponseText = resp.GetAsString()
                    End If
                Else

                    ' Path already contains any query text that was in the URL, because SplitURL
                    ' keeps everything after the first slash.
                    strResponseText = CK.FullRequestString(strVerb, Path, strPostBody)
                End If


            Else
                strResponseText = CK.FullRequestNoBody(strVerb, Path)
            End If

            ' A Nothing response means the request failed. The operation is reported as a timeout
            ' only when Chilkat's error text suggests raising IdleTimeoutMs and no status text
            ' arrived.
            If strResponseText Is Nothing Then
                If CK.LastErrorText.Contains("increasing IdleTimeoutMs") AndAlso String.IsNullOrEmpty(CK.ResponseStatusText) Then
                    strLastHttpError = "Timeout"
                    strLastStatusText = "Timeout"
                End If
                strResponseText = ""
            End If



            ' The HTTP status text is copied into LastError only for codes outside 200 to 208, so
            ' a successful call leaves LastError empty.
            If CK.LastMethodSuccess = True Then
                strLastStatusText = CK.ResponseStatusText
                intHttpLastStatus = CK.ResponseStatusCode
                If Me.LastStatusSuccess = False Then
                    If Not String.IsNullOrEmpty(CK.ResponseStatusText) Then
                        strLastHttpError = CK.ResponseStatusText
                    End If
                End If
            Else

                ' When the connection failed, the fail-reason number replaces the HTTP status in
                ' LastStatus.
                If CK.ConnectFailReason > 0 Then
                    intHttpLastStatus = CK.ConnectFailReason
                    strLastHttpError = CK.ConnectFailReason.ChilkatConnectFailReason
                Else
                    intHttpLastStatus = -1
                End If

            End If

            Return strResponseText

        Catch ex As Exception
            ' Any exception is reported as LastStatus -1 with an empty response.
            strLastHttpError = Err.Description
            intHttpLastStatus = -1
            Return ""
        Finally
            ' Clean up Chilkat
            DisconnectRest()

        End Try
    End Function

    ''' <summary>
    ''' Reads a single header from the most recent response, or returns "" before any request or on
    ''' error.
    ''' </summary>
    Default Public ReadOnly Property ResponseHeader(Name As String) As String
        Get
            Try
                If CK Is Nothing = False Then
                    Return CK.ResponseHdrByName(Name)
                End If
                Return ""
            Catch
                Return ""
            End Try
        End Get
    End Property

    Public ReadOnly Property ResponseHeaders As String
        Get
            Try
                If CK Is Nothing = False Then
                    Return CK.ResponseHeader
                End If
                Return ""
            Catch
                Return ""
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Returns Nothing for empty input, for unparseable JSON, or for a body that contains an
    ''' "error" object with a non-empty "message". That message becomes LastError even though the
    ''' HTTP status was a success.
    ''' </summary>
    Private Function LoadObject(Json As String) As JsonObject
        Try
            If Not String.IsNullOrEmpty(Json) Then

                Dim M = New Chilkat.JsonObject()
                If Not M.Load(Json) Then
                    strLastHttpError = "Invalid JSON"
                    Return Nothing
                End If

                Dim jErr = M.ObjectOf("error")
                If jErr Is Nothing = False Then
                    Dim strMsg = jErr.StringOf("message")
                    If Not String.IsNullOrEmpty(strMsg) Then
                        strLastHttpError = strMsg
                        Return Nothing
                    End If
                End If

                Return M
            End If

            strLastHttpError = "Nothing returned"
            Return Nothing

        Catch ex As Exception
            strLastHttpError = Err.Description
            Return Nothing
        End Try

    End Function

    Public ReadOnly Property LastStatus As Integer
        Get
            Return intHttpLastStatus
        End Get
    End Property

    Public ReadOnly Property LastStatusText As String
        Get
            Return strLastStatusText
        End Get
    End Property

    ''' <summary>
    ''' Only the 200 to 208 range counts as success. Redirects, connect-fail codes and -1 all return
    ''' False.
    ''' </summary>
    Public ReadOnly Property LastStatusSuccess As Boolean
        Get
            'https://httpstatuses.com/
            Select Case intHttpLastStatus
                Case 200 To 208
                    Return True
                Case Else
                    Return False
            End Select
        End Get
    End Property

    Public ReadOnly Property LastError As String
        Get
            Return strLastHttpError
        End Get
    End Property

    Public ReadOnly Property LastResult As String
        Get
            Return strLastResult
        End Get
    End Property

    Private Function SplitURL(URL As String) As Boolean
        Try
            ' URI decomposition function

            If URL.ToLower.StartsWith("https://") Then
                ' The scheme sets the default port before the explicit-port check, so a port
                ' written in the URL wins.
                SSL = True
                URL = URL.Substring(8)
                Port = 443
            ElseIf URL.ToLower.StartsWith("http://") Then
                URL = URL.Substring(7)
                SSL = False
                Port = 80
            End If

            ' Check for path
            Dim intPathPos As Integer = URL.IndexOf("/")
            ' When there is no slash after the host, the path defaults to "/".
            If intPathPos > 0 Then
                Path = URL.Substring(intPathPos)
                URL = URL.Substring(0, intPathPos)
            Else
                Path = "/"
            End If

            Host = URL
            If Host.Length > 0 Then
                ' Check for alt port
                intPathPos = Host.IndexOf(":")
                ' The explicit-port check looks at the host part only, because the path has
                ' already been cut off.
                If intPathPos <> -1 Then
                    Port = Host.Substring(intPathPos + 1).IntFromString
                    Host = Host.Substring(0, intPathPos)
                End If
                Return True
            Else
                strLastHttpError = "No host"
                Return False
            End If

        Catch ex As Exception
            strLastHttpError = "Invalid URL"
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns Nothing on failure. SetUpRest then aborts the send.
    ''' </summary>
    Private Function CreateRest() As Rest

        ' Set up Chilkat rest object
        Try
            Dim newRest As New Chilkat.Rest()

            ' Seconds to milliseconds
            newRest.IdleTimeoutMs = intIdleTimeoutSeconds * 1000

            ' The Authorization value is sent exactly as stored, so it must include any scheme
            ' prefix the server expects.
            If Not String.IsNullOrEmpty(strToken) Then
                newRest.Authorization = strToken
            End If

            Return newRest

        Catch
            strLastHttpError = "Could not create rest"
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Opens the TCP or TLS connection itself, with the proxy settings applied, and hands it to the
    ''' Rest object. Chilkat's fail-reason text is recorded on failure.
    ''' </summary>
    Private Function ConnectRest() As Boolean
        Try
            If CK Is Nothing = False Then
                Dim rest_connection_0 As New Chilkat.Socket
                TGlobals.LocalSettings.ChilkatFunctions.SetSocketProxy(rest_connection_0)
                ' 5000 is the connect timeout in milliseconds, separate from the idle timeout set
                ' in CreateRest.
                Dim success As Boolean = rest_connection_0.Connect(Host, Port, SSL, 5000)
                If (success = True) Then
                    ' The True argument lets Chilkat reconnect automatically if this socket drops.
                    CK.UseConnection(rest_connection_0, True)
                    Return True
                End If
                strLastHttpError = rest_connection_0.ConnectFailReason.ChilkatConnectFailReason
            End If
        Catch
            strLastHttpError = $"Could not connect to {Me.Host}"
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Runs after every send. It closes the connection, waiting at most 5000 ms, and drops queued
    ''' headers and query parameters, while keeping CK for the response header reads. Errors here
    ''' are ignored.
    ''' </summary>
    Private Sub DisconnectRest()
        Try
            If CK Is Nothing = False Then
                CK.Disconnect(5000)
            End If
            If listHeaders Is Nothing = False Then
                listHeaders = Nothing
            End If
            If listQueryStringParams Is Nothing = False Then
                listQueryStringParams = Nothing
            End If
        Catch

        End Try
    End Sub

    ''' <summary>
    ''' All settings start from the field initialisers. A URL must be assigned before sending so
    ''' that Host and Path are set.
    ''' </summary>
    Public Sub New()
    End Sub

End Class
