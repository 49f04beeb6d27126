''' <summary>
''' Builds and sends one HTTP request at a time through Chilkat, gathering headers, query
''' parameters, form variables, form files, a body or an upload file before the call. Callers fill
''' that state through the Add methods and the table-data properties, then call SendRequest or
''' Download. Both use SplitURL to set Host, Port, SSL and Path, and CreateHttp to build a fresh
''' Chilkat.Http with proxy, credentials and timeouts. When the auth object is flagged AWS,
''' SendRequest hands the work to clsHttpRest instead. Failures are reduced to one message in
''' strLastError, and SendRequest clears the gathered request state on every exit while Download
''' does not.
''' </summary>
Public Class clsHttpRequest
    Dim strToken As String = ""
    Dim strContentType As String = ""
    Dim strAccept As String = ""
    Dim strPostBody As String = ""
    Dim strLastError As String = ""
    Dim strUploadFile As String = ""
    Dim strLastVerb As String = ""
    ''' <summary>
    ''' Set by SplitURL. For non-GET sends, SendRequest may append the query parameters to it, so
    ''' LastPath can show the query that was actually sent.
    ''' </summary>
    Dim Path As String = ""
    Dim Host As String = ""
    Dim SSL As Boolean
    ''' <summary>
    ''' Overwritten by SplitURL: 443 for https, 80 for http, or an explicit ":port". A URL with no
    ''' scheme keeps the previous value.
    ''' </summary>
    Dim Port As Integer = 80
    Dim blnDebug As Boolean
    ''' <summary>
    ''' These four lists stay Nothing until their first Add call, and DisconnectRest sets them back
    ''' to Nothing, so every reader checks for Nothing first.
    ''' </summary>
    Dim listHeaders As List(Of clsKeyValuePair)
    Dim listQueryStringParams As List(Of clsKeyValuePair)
    Dim listFormVars As List(Of clsKeyValuePair)
    Dim listFormFiles As List(Of clsKeyValuePair)
    ''' <summary>
    ''' Starts as a default instance. The constructor replaces it with one configured from the given
    ''' auth type, which ReadOnly permits inside New.
    ''' </summary>
    Private ReadOnly CKHttpAuth As New clsChilkatHttpAuth
    Property ConnectionTimeout As Integer = 30
    Property ReadTimeout As Integer = 30
    Property GetFromCache As Boolean
    ''' <summary>
    ''' Used as the cache fresh period only for GET requests, and only when GetFromCache is set and
    ''' this value is above zero.
    ''' </summary>
    Property GetFromCacheMinutes As Integer
    Property FollowRedirects As Boolean = True
    ''' <summary>
    ''' CreateHttp rebuilds this for each send or download. ExtractChilkatError reads its error
    ''' state after a failure.
    ''' </summary>
    Dim CK As Chilkat.Http
    ''' <summary>
    ''' Optional. When present, names and values are passed through ReplaceFieldNames, and errors
    ''' and skipped files are logged to it.
    ''' </summary>
    Dim EMessage As clsMessage

    ''' <summary>
    ''' With Auth Nothing, the default auth object from the field initializer is kept.
    ''' </summary>
    Public Sub New(ForMessage As clsMessage, Auth As clsAuthType)
        EMessage = ForMessage
        If Not Auth Is Nothing Then
            CKHttpAuth = New clsChilkatHttpAuth
            CKHttpAuth.SetFromAuthType(Auth, EMessage)
        End If
    End Sub

    ''' <summary>
    ''' Parses a Name|Value table and skips rows with an empty name. Each row goes through
    ''' Addheader, so a Content-Type row also sets the content type. Any exception is recorded by
    ''' RestError and not rethrown.
    ''' </summary>
    Public WriteOnly Property HeadersTableData As String
        Set(value As String)
            Try
                If Not String.IsNullOrEmpty(value) Then
                    Dim HeadersTable As New clsTableData("", "")
                    HeadersTable.FormatString = "Name|Value"
                    HeadersTable.TableString = value
                    Dim ItemName As String
                    For i As Integer = 0 To HeadersTable.RowCount - 1
                        ItemName = HeadersTable.RowColString(i, 0)
                        If ItemName.Length > 0 Then
                            Addheader(ItemName, HeadersTable.RowColString(i, 1))
                        End If
                    Next
                End If
            Catch
                RestError("HeadersTableData")
            End Try
        End Set
    End Property

    ''' <summary>
    ''' The third column, parsed by BoolFromString, decides whether a row's value is split on commas
    ''' into repeated parameters.
    ''' </summary>
    Public WriteOnly Property QueryStringTableData As String
        Set(value As String)
            Try
                If Not String.IsNullOrEmpty(value) Then
                    Dim queryStringTable As New clsTableData("", "")
                    queryStringTable.FormatString = "Name|Value|Repeating"
                    queryStringTable.TableString = value
                    Dim itemName As String
                    For i As Integer = 0 To queryStringTable.RowCount - 1
                        itemName = queryStringTable.RowColString(i, 0)
                        If itemName.Length > 0 Then
                            AddQueryStringParameter(itemName, queryStringTable.RowColString(i, 1), BoolFromString(queryStringTable.RowColString(i, 2)))
                        End If
                    Next
                End If
            Catch
                RestError("QueryStringTableData")
            End Try
        End Set
    End Property

    ''' <summary>
    ''' Only values are URL-encoded, names are appended as given. For example, pairs (q, "a b") and
    ''' (n, "1") give "?q=" plus the encoded value, then "&amp;n=1". With no parameters the result
    ''' is an empty string.
    ''' </summary>
    Public ReadOnly Property QueryString As String
        Get
            Dim s As New Text.StringBuilder()
            If Not listQueryStringParams Is Nothing AndAlso listQueryStringParams.Count > 0 Then
                For Each row As clsKeyValuePair In listQueryStringParams
                    If s.Length = 0 Then
                        s.Append("?")
                    Else
                        s.Append("&")
                    End If
                    s.Append(row.Name)
                    s.Append("=")
                    s.Append(row.Value.URLDataEncode)
                Next
            End If
            Return s.ToString()
        End Get
    End Property

    ''' <summary>
    ''' Rows whose Type is "File" become file uploads; every other row becomes a form variable
    ''' unless its name is empty. A file row with an empty name takes the file name from its path,
    ''' and a file that does not exist is logged and skipped rather than failing the request.
    ''' </summary>
    Public WriteOnly Property FormVariablesTableData As String
        Set(value As String)
            Try
                If Not String.IsNullOrEmpty(value) Then
                    Dim varTable As New clsTableData("", "")
                    varTable.FormatString = "Name|Value|Type"
                    varTable.TableString = value
                    Dim ItemName As String
                    For i As Integer = 0 To varTable.RowCount - 1
                        ItemName = varTable.RowColString(i, 0)
                        If varTable.RowColString(i, 2) <> "File" Then
                            If ItemName.Length > 0 Then
                                AddFormVariable(ItemName, varTable.RowColString(i, 1))
                            End If
                        Else
                            Dim strFile = varTable.RowColString(i, 1)
                            If Not EMessage Is Nothing Then
                                ' Substitution runs here so the existence check sees the real
                                ' path. AddFormFile then applies KeyValue, which substitutes once
                                ' more.
                                ItemName = EMessage.ReplaceFieldNames(ItemName, False)
                                strFile = EMessage.ReplaceFieldNames(strFile, False)
                            End If
                            If ItemName.Length = 0 Then
                                ItemName = strFile.NameFromPath
                            End If
                            If Not strFile.CheckFileExists Then
                                If Not EMessage Is Nothing Then
                                    EMessage.AddLog(String.Format("Could not add file {0} to HTTP Post. File does not exist.", strFile), True, False)
                                End If
                            Else
                                AddFormFile(ItemName, strFile)
                            End If
                        End If
                    Next
                End If
            Catch
                RestError("FormVariablesTableData")
            End Try
        End Set
    End Property

    ''' <summary>
    ''' Nothing is stored as an empty string, so CreateHttp's IsNullOrEmpty test skips the token.
    ''' </summary>
    Public Property AuthorizationToken As String
        Get
            Return strToken
        End Get
        Set(value As String)
            strToken = value
            If strToken Is Nothing Then
                strToken = ""
            End If
        End Set
    End Property

    Public Property ContentType As String
        Get
            Return strContentType
        End Get
        Set(value As String)
            strContentType = value.BlankStringIfNull
            ' Setting a JSON content type (case-insensitive) also fills Accept, but only while
            ' Accept is empty. Set Accept afterwards to override it; set it beforehand to keep it.
            If strContentType.ToLower = "application/json" AndAlso strAccept.Length = 0 Then
                strAccept = strContentType
            End If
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
            strPostBody = value.BlankStringIfNull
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

    Public Property DebugMode As Boolean
        Get
            Return blnDebug
        End Get
        Set(value As Boolean)
            blnDebug = value
        End Set
    End Property

    ''' <summary>
    ''' Field substitution through EMessage applies to both the name and the value. Without EMessage
    ''' both pass through unchanged.
    ''' </summary>
    Private ReadOnly Property KeyValue(strName As String, strValue As String) As clsKeyValuePair
        Get
            If Not EMessage Is Nothing Then
                Return New clsKeyValuePair(EMessage.ReplaceFieldNames(strName, False), EMessage.ReplaceFieldNames(strValue, False))
            Else
                Return New clsKeyValuePair(strName, strValue)
            End If
        End Get
    End Property

    Public Sub Addheader(HeaderName As String, HeaderValue As String)
        Try
            If listHeaders Is Nothing Then
                listHeaders = New List(Of clsKeyValuePair)
            End If
            listHeaders.Add(KeyValue(HeaderName, HeaderValue))
            ' Assigns the field directly, bypassing the ContentType setter, so Accept is not
            ' changed here. The raw header value is stored, while the list holds the substituted
            ' one.
            If HeaderName.ToLower = "content-type" Then
                strContentType = HeaderValue
            End If
        Catch
            RestError("AddHeader")
        End Try
    End Sub

    ''' <summary>
    ''' With CSVRepeating, the value is substituted first and then split on commas. Each piece is
    ''' added under the same name, so ("id", "1,2,3", True) adds three id entries; KeyValue then
    ''' substitutes each piece again.
    ''' </summary>
    Public Sub AddQueryStringParameter(ParameterName As String, ParameterValue As String, Optional CSVRepeating As Boolean = False)
        Try
            If listQueryStringParams Is Nothing Then
                listQueryStringParams = New List(Of clsKeyValuePair)
            End If
            If Not CSVRepeating Then
                listQueryStringParams.Add(KeyValue(ParameterName, ParameterValue))
            Else
                If Not EMessage Is Nothing Then
                    ParameterValue = EMessage.ReplaceFieldNames(ParameterValue, False)
                End If
                Dim il = ParameterValue.SplitCSVToList(False, ",")
                For Each s In il
                    listQueryStringParams.Add(KeyValue(ParameterName, s))
                Next
            End If
        Catch
            RestError("AddQueryStringParameter")
        End Try
    End Sub

    Public Sub AddFormVariable(ParameterName As String, ParameterValue As String)
        Try
            If listFormVars Is Nothing Then
                listFormVars = New List(Of clsKeyValuePair)
            End If
            listFormVars.Add(KeyValue(ParameterName, ParameterValue))
            ' Form-urlencoded is only a default and does not replace a content type already set. A
            ' later AddFormFile switches the type to multipart.
            If strContentType.Length = 0 Then
                strContentType = "application/x-www-form-urlencoded"
            End If
        Catch
            RestError("AddFormVariable")
        End Try
    End Sub

    Public Sub AddFormFile(ParameterName As String, FilePath As String)
        Try
            If listFormFiles Is Nothing Then
                listFormFiles = New List(Of clsKeyValuePair)
            End If
            listFormFiles.Add(KeyValue(ParameterName, FilePath))
            ' Any file upload forces multipart, replacing whatever content type was set earlier.
            strContentType = "multipart/form-data"
        Catch
            RestError("AddFormFile")
        End Try
    End Sub

    ''' <summary>
    ''' Returns Nothing when the URL has no host or cannot be parsed, when the Chilkat object cannot
    ''' be created, or when an exception is caught. Otherwise it returns a response whose Status is
    ''' either the HTTP code or, on failure, the connect fail reason.
    ''' </summary>
    Public Function SendRequest(ByVal Verb As String, ByVal RequestURL As String) As clsChilkatHttpResponse
        Try
            Dim strResponse As New clsChilkatHttpResponse
            ' The verb is uppercased and trimmed so the later comparisons such as "GET" and "POST"
            ' match, and an empty verb falls back to GET.
            Verb = Verb.ToUpper.Trim()
            If Verb.Length = 0 Then
                Verb = "GET"
            End If
            If Not SplitURL(RequestURL) Then
                Return Nothing
            End If
            strLastVerb = Verb
            ' The AWS path forwards only query parameters, headers, and either the upload file or
            ' the content type and body. Form variables and form files are not passed to
            ' clsHttpRest.
            If Not CKHttpAuth Is Nothing AndAlso CKHttpAuth.AWS Then
                Dim HttpRest As New clsHttpRest
                HttpRest.SetAWSAuth(CKHttpAuth)
                HttpRest.Verb = strLastVerb
                HttpRest.URL = RequestURL
                If Not listQueryStringParams Is Nothing Then
                    For Each s As clsKeyValuePair In listQueryStringParams
                        HttpRest.AddQueryStringParameter(s.Name, s.Value)
                    Next
                End If
                If Not listHeaders Is Nothing Then
                    For Each s As clsKeyValuePair In listHeaders
                        HttpRest.Addheader(s.Name, s.Value)
                    Next
                End If
                ' An upload file takes precedence over the body. Its content type is derived from
                ' the file by ContentTypeForFile, ignoring the ContentType property.
                If strUploadFile.Length > 0 Then
                    HttpRest.UploadFile = strUploadFile
                    HttpRest.ContentType = strUploadFile.ContentTypeForFile()
                Else
                    If ContentType.Length > 0 Then
                        HttpRest.ContentType = ContentType
                    End If
                    If PostBody.Length > 0 Then
                        HttpRest.PostBody = PostBody
                    End If
                End If
                strResponse.Response = HttpRest.SendRequest
                strResponse.Status = HttpRest.LastStatus
                If HttpRest.LastStatusSuccess Then
                    strResponse.StatusText = HttpRest.LastStatusText
                    strResponse.ContentType = HttpRest.ResponseHeader("Content-Type")
                    strResponse.LastHeaders = HttpRest.ResponseHeaders()
                    ' If the server sends no Content-Type, the request's content type is reported
                    ' instead.
                    If String.IsNullOrEmpty(strResponse.ContentType) Then
                        strResponse.ContentType = ContentType
                    End If
                Else
                    strResponse.RuntimeErrorText = HttpRest.LastError
                End If
                Return strResponse
            End If
            Dim Request As New Chilkat.HttpRequest
            ' A new Chilkat object is built for every send, so cookies held in memory (CookieDir
            ' "Memory") do not carry over between calls.
            CK = CreateHttp()
            If CK Is Nothing Then
                Return Nothing
            End If
            ' Uses And rather than AndAlso, so both flags are evaluated. The cache lives under
            ' DataPath\HttpCache and is both read and updated for this GET.
            If Verb = "GET" AndAlso (GetFromCache And GetFromCacheMinutes > 0) Then
                CK.AddCacheRoot(String.Format("{0}HttpCache\", LocalSettings.DataPath))
                CK.UpdateCache = True
                CK.FetchFromCache = True
                CK.FreshnessAlgorithm = 0
                CK.DefaultFreshPeriod = GetFromCacheMinutes
            End If
            ' For non-GET requests, except those to the sheets.googleapis.com host, the query
            ' parameters are folded into the path and the list is cleared, so the AddParam loop
            ' below adds nothing for them.
            If Verb <> "GET" And Host <> "sheets.googleapis.com" Then
                ' Or evaluates both sides. The path is rebuilt when there are parameters or the
                ' URL already carries a query; otherwise the full URL is used as is.
                If Not listQueryStringParams Is Nothing Or Path.Contains("?") Then
                    Dim s As New Text.StringBuilder()
                    If Not listQueryStringParams Is Nothing Then
                        For Each row As clsKeyValuePair In listQueryStringParams
                            If row.Name.Length > 0 Then
                                Dim strQSV = String.Format("{0}={1}", row.Name.URLDataEncode(), row.Value.URLDataEncode())
                                ' A pair already present in the path is not added twice. For
                                ' example, "/api?x=1" plus (x, 1) and (y, 2) becomes
                                ' "/api?x=1&y=2".
                                If Not Path.Contains(strQSV) Then
                                    s.Append(String.Format("&{0}", strQSV))
                                End If
                            End If
                        Next
                        listQueryStringParams.Clear()
                    End If
                    If s.Length > 0 Then
                        If Path.Contains("?") Then
                            Path &= s.ToString()
                        Else
                            ' With no existing query, Substring(1) drops the leading "&", so
                            ' "/api" plus (y, 2) becomes "/api?y=2".
                            Path &= String.Format("?{0}", s.ToString().Substring(1))
                        End If
                    End If
                    ' SplitURL can give a path such as "?x=1" for a URL with no slash after the
                    ' host. This line turns it into "/?x=1".
                    If Not Path.StartsWith("/") Then Path = "/" & Path
                    ' Only the path is set here. Host, port and TLS come from the SplitURL fields
                    ' passed to SynchronousRequest.
                    Request.Path = Path
                Else
                    Request.SetFromUrl(RequestURL)
                End If
            Else
                Request.SetFromUrl(RequestURL)
            End If
            Request.HttpVerb = Verb
            ' Accept is sent only for GET or a JSON content type, and only when non-empty.
            ' ContentType here may have been set by a Content-Type header through Addheader.
            If (Verb = "GET" Or ContentType = "application/json") AndAlso Accept.Length > 0 Then
                Request.AddHeader("Accept", Accept)
            End If
            If Not listHeaders Is Nothing Then
                For Each s As clsKeyValuePair In listHeaders
                    Request.AddHeader(s.Name, s.Value)
                Next
            End If
            ' For GET, and for the excluded host, the parameters are still in the list and are
            ' added here. For other non-GET requests the list was cleared above.
            If Not listQueryStringParams Is Nothing Then
                For Each s As clsKeyValuePair In listQueryStringParams
                    If s.Name.Length > 0 Then
                        Request.AddParam(s.Name, s.Value)
                    End If
                Next
            End If
            ' A body is attached only for POST, PUT and PATCH. An upload file excludes the body,
            ' the form variables and the form files.
            If Verb = "POST" Or Verb = "PUT" Or Verb = "PATCH" Then
                If strUploadFile.Length > 0 Then
                    'upload direct from Disk.
                    Request.StreamBodyFromFile(strUploadFile)
                    Request.ContentType = strUploadFile.ContentTypeForFile()
                Else
                    If ContentType.Length > 0 Then
                        Request.ContentType = ContentType
                    End If
                    If PostBody.Length > 0 Then
                        Request.LoadBodyFromString(PostBody, "utf-8")
                    End If
                    If Not listFormVars Is Nothing Then
                        For Each s As clsKeyValuePair In listFormVars
                            If s.Name.Length > 0 Then
                                Request.AddParam(s.Name, s.Value)
                            End If
                        Next
                    End If
                    If Not listFormFiles Is Nothing Then
                        For Each s As clsKeyValuePair In listFormFiles
                            If s.Name.Length > 0 Then
                                Request.AddFileForUpload(s.Name, s.Value)
                            End If
                        Next
                    End If
                End If
            End If
            Dim NewResponse As Chilkat.HttpResponse = CK.SynchronousRequest(Host, Port, SSL, Request)
            If CK.LastMethodSuccess Then
                strResponse.Status = NewResponse.StatusCode
                strResponse.StatusText = NewResponse.StatusText
                strResponse.ContentType = CK.LastContentType
                strResponse.LastHeaders = NewResponse.Header
                If String.IsNullOrEmpty(strResponse.ContentType) Then
                    strResponse.ContentType = ContentType
                End If
                ' ContentTypeText decides between a string body and binary data kept in a new
                ' BinData, so callers must check both Response and ResponseBinary.
                If ContentTypeText(strResponse.ContentType, "") Then
                    strResponse.Response = NewResponse.BodyStr
                Else
                    strResponse.ResponseBinData = New Chilkat.BinData
                    strResponse.ResponseBinary = NewResponse.GetBodyBd(strResponse.ResponseBinData)
                End If
            Else
                ExtractChilkatError()
                strResponse.RuntimeErrorText = strLastError
                ' On failure, Status carries Chilkat's connect fail reason instead of an HTTP
                ' status code.
                strResponse.Status = CK.ConnectFailReason
            End If
            Return strResponse
        Catch
            RestError("SendRequest")
            Return Nothing
        Finally
            ' Runs on every exit, including the AWS branch's early return. It clears headers,
            ' query parameters, form variables, form files, body, upload file and content type, so callers
            ' must set them again before each send. Accept is not reset.
            DisconnectRest()
        End Try
    End Function

    ''' <summary>
    ''' Reduces Chilkat's long LastErrorText to one message. A non-zero connect fail reason is
    ''' mapped first. Otherwise it looks in order for the markers "ConnectFailReason: ",
    ''' "SocketError: " and "readResponseHeader:", and falls back to the ExtractChilkatError string
    ''' extension.
    ''' </summary>
    Private Sub ExtractChilkatError()
        Try
            If CK.ConnectFailReason > 0 Then
                strLastError = ChilkatConnectFailReason(CK.ConnectFailReason)
            Else
                strLastError = CK.LastErrorText
                If blnDebug Then
                    ' In debug mode the full, untrimmed error text is written to a file under
                    ' DataPath before it is shortened.
                    strLastError.WriteTextFile(String.Format("{0}httpdebuglasterrortext.txt", LocalSettings.DataPath), False)
                End If
                Dim i As Integer = strLastError.IndexOf("ConnectFailReason: ")
                If i = -1 Then
                    i = strLastError.IndexOf("SocketError: ")
                End If
                If i = -1 Then
                    i = strLastError.IndexOf("readResponseHeader:")
                    If i <> -1 Then
                        ' A readResponseHeader block runs up to its closing "--readResponseHeader"
                        ' marker. The block is kept with the label removed and passed through
                        ' TrimInside, and the method returns early.
                        Dim j As Integer = strLastError.IndexOf("--readResponseHeader", i)
                        If j <> -1 Then
                            strLastError = strLastError.Substring(i, j - i)
                            strLastError = strLastError.Replace("readResponseHeader:", "")
                            strLastError = strLastError.TrimInside
                            Exit Sub
                        End If
                    End If
                End If
                ' From the marker, only the rest of that line is kept, then the text after its
                ' first colon. For example, "SocketError: Connection refused" becomes "Connection
                ' refused". A marker at index 0 falls to the fallback branch because the test is i
                ' > 0.
                If i > 0 Then
                    strLastError = strLastError.Substring(i).ExtractToEndOfLine()
                    i = strLastError.IndexOf(":")
                    If i > 0 Then
                        strLastError = strLastError.Substring(i + 1).Trim()
                    End If
                Else
                    strLastError = strLastError.ExtractChilkatError()
                End If
            End If
        Catch
            strLastError = "Unknown error"
        End Try
    End Sub

    ''' <summary>
    ''' Query parameters are appended to the URL itself, the first with "?" unless the URL already
    ''' has one, and headers are set on the Chilkat object. This method does not call
    ''' DisconnectRest, so the lists stay in place for the next call.
    ''' </summary>
    Public Function Download(ByVal URL As String, ByVal LocalPath As String) As Boolean
        Try
            CK = CreateHttp()
            If CK Is Nothing Then Return False
            If Not SplitURL(URL) Then
                Return False
            End If
            If Not listQueryStringParams Is Nothing Then
                Dim s As New Text.StringBuilder()
                For Each row As clsKeyValuePair In listQueryStringParams
                    If row.Name.Length > 0 Then
                        s.Append(String.Format("&{0}={1}", row.Name.URLDataEncode(), row.Value.URLDataEncode()))
                    End If
                Next
                If s.Length > 0 Then
                    If URL.Contains("?") Then
                        URL &= s.ToString()
                    Else
                        URL &= String.Format("?{0}", s.ToString().Substring(1))
                    End If
                End If
            End If
            If Not listHeaders Is Nothing Then
                For Each s As clsKeyValuePair In listHeaders
                    CK.SetRequestHeader(s.Name, s.Value)
                Next
            End If
            If CK.Download(URL, LocalPath) Then
                Return True
            Else
                ExtractChilkatError()
                Return False
            End If
        Catch
            strLastError = CK.LastErrorText.ExtractChilkatError()
            Return False
        End Try
    End Function

    Public ReadOnly Property LastError As String
        Get
            Return strLastError
        End Get
    End Property

    Public ReadOnly Property LastVerb As String
        Get
            Return strLastVerb
        End Get
    End Property

    ''' <summary>
    ''' Host from the most recent SplitURL, without the port.
    ''' </summary>
    Public ReadOnly Property LastHost As String
        Get
            Return Host
        End Get
    End Property

    Public ReadOnly Property LastPath As String
        Get
            Return Path
        End Get
    End Property

    ''' <summary>
    ''' Clears strLastError, applies the shared proxy settings, then non-AWS credentials. The
    ''' AuthorizationToken is applied last, so it replaces any OAuth token set from the auth object.
    ''' Returns Nothing with "Could not create http" if anything throws.
    ''' </summary>
    Private Function CreateHttp() As Chilkat.Http
        Try
            strLastError = ""
            Dim NewHttp As New Chilkat.Http
            LocalSettings.ChilkatFunctions.SetHttpProxy(NewHttp)
            If Not CKHttpAuth Is Nothing AndAlso Not CKHttpAuth.AWS Then
                Dim i As Integer = CKHttpAuth.UserName.IndexOf("\")
                If i <> -1 Then
                    NewHttp.LoginDomain = CKHttpAuth.UserName.Substring(0, i)
                    NewHttp.Login = CKHttpAuth.UserName.Substring(i + 1)
                Else
                    NewHttp.Login = CKHttpAuth.UserName
                End If
                NewHttp.Password = CKHttpAuth.Password
                If CKHttpAuth.DigestAuth Then
                    NewHttp.DigestAuth = True
                End If
                If CKHttpAuth.NtlmAuth Then
                    NewHttp.NtlmAuth = True
                End If
                If CKHttpAuth.Negotiate Then
                    NewHttp.NegotiateAuth = True
                End If
                If CKHttpAuth.OAuthToken.Length > 0 Then
                    NewHttp.AuthToken = CKHttpAuth.OAuthTokenWithoutBearer
                End If
                If CKHttpAuth.XeroTenantId.Length > 0 Then
                    ' Added to listHeaders rather than to the Chilkat object. SendRequest calls
                    ' this before its header loop, so the header is sent. Accept is forced to JSON
                    ' for the same call.
                    Addheader("Xero-Tenant-Id", CKHttpAuth.XeroTenantId)
                    Accept = "application/json"
                End If
            End If
            NewHttp.CookieDir = "Memory"
            NewHttp.UpdateCache = False
            NewHttp.AutoAddHostHeader = True
            NewHttp.UncommonOptions = "EnableTls13"
            NewHttp.FollowRedirects = FollowRedirects
            NewHttp.ConnectTimeout = ConnectionTimeout
            NewHttp.ReadTimeout = ReadTimeout
            NewHttp.SslProtocol = "TLS 1.1 or higher"
            If blnDebug Then
                NewHttp.SessionLogFilename = String.Format("{0}httpdebug.log", LocalSettings.DataPath)
            End If
            If Not String.IsNullOrEmpty(strToken) Then
                NewHttp.AuthToken = strToken
            End If
            Return NewHttp
        Catch
            strLastError = "Could not create http"
            Return Nothing
        End Try
    End Function

    Private Function SplitURL(URL As String) As Boolean
        Try
            If URL.ToLower.StartsWith("https://") Then
                SSL = True
                URL = URL.Substring(8)
                Port = 443
            ElseIf URL.ToLower.StartsWith("http://") Then
                URL = URL.Substring(7)
                SSL = False
                Port = 80
            End If
            Dim i As Integer = URL.IndexOf("/")
            If i > 0 Then
                Path = URL.Substring(i).Trim()
                URL = URL.Substring(0, i).Trim()
            Else
                i = URL.IndexOf("?")
                If i > 0 Then
                    Path = URL.Substring(i).Trim()
                    URL = URL.Substring(0, i).Trim()
                Else
                    Path = "/"
                End If
            End If
            Host = URL
            If Host.Length > 0 Then
                i = Host.IndexOf(":")
                If i <> -1 Then
                    ' IntFromString parses the text after the colon, which overrides the scheme's
                    ' default port.
                    Port = IntFromString(Host.Substring(i + 1))
                    Host = Host.Substring(0, i)
                End If
                Return True
            Else
                strLastError = "No host"
                Return False
            End If
        Catch
            strLastError = "Invalid URL"
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Called from SendRequest's Finally. It resets everything built for one request, but Accept,
    ''' the token, the auth settings and the timeouts survive to the next call.
    ''' </summary>
    Private Sub DisconnectRest()
        Try
            If Not listHeaders Is Nothing Then listHeaders = Nothing
            If Not listQueryStringParams Is Nothing Then listQueryStringParams = Nothing
            If Not listFormVars Is Nothing Then listFormVars = Nothing
            If Not listFormFiles Is Nothing Then listFormFiles = Nothing
            strPostBody = ""
            strUploadFile = ""
            strContentType = ""
        Catch

        End Try
    End Sub

    ''' <summary>
    ''' Reads Err.Description, so it must be called from inside the Catch block that caught the
    ''' exception. The message goes to strLastError, to the EMessage log when one exists, and to
    ''' SystemError.
    ''' </summary>
    Private Sub RestError(FromProc As String)
        strLastError = Err.Description
        If Not EMessage Is Nothing Then
            EMessage.AddLog(String.Format("{0} From {1}", strLastError, FromProc), True, False)
        End If
        SystemError(String.Format("clsHttpRequest.{0}", FromProc), strLastError)
    End Sub

End Class
