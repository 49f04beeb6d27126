Imports ThinkAutomationCoreClasses.ThinkAutomation
Imports ThinkAutomationCoreClasses.WorkflowMethods
Imports ThinkAutomationCoreClasses.ExtensionMethods
Imports Chilkat
Imports System
Imports System.IO
Imports System.Collections.Generic
Imports System.Text

Namespace Global.ThinkAutomationCoreClasses.Scripting
    ''' <summary>
    ''' run script to perform http via helpers
    ''' </summary>
    Public Class helpersHttp

        Private strLastHttpError As String = ""
        Private intHttpLastStatus As Integer
        Private strToken As String = ""
        Private strXeroTenant As String = ""

        Private strVerb As String = "GET"
        Private strURL As String = ""
        Private strContentType As String = ""
        Private strAccept As String = ""
        Private strPostBody As String = ""
        Private strLastStatusText As String = ""

        Private strAWSAccessKey As String = ""
        Private strAWSSecretKey As String = ""
        Private strAWSRegion As String = ""
        Private strAWSServiceName As String = ""

        ''' <summary>
        ''' URL of request
        ''' </summary>
        Property URL As String
            Get
                Return strURL
            End Get
            Set(value As String)
                strURL = value
                If strURL Is Nothing Then strURL = ""
                ' SplitURL gets the raw value. Nothing makes it fail and record "Invalid URL"
                ' while URL reads back as "", and Host, Path, Port and SSL keep their earlier
                ' values.
                SplitURL(value)
            End Set
        End Property

        ''' <summary>
        ''' http method to use
        ''' </summary>
        Property Verb As String
            Get
                Return strVerb
            End Get
            Set(value As String)
                strVerb = value
                If strVerb Is Nothing Then strVerb = ""
                strVerb = strVerb.ToUpper
                ' Only GET, POST, DELETE, PUT and PATCH are kept. Anything else, including
                ' Nothing, "", HEAD or OPTIONS, becomes GET. The check runs after upper-casing, so
                ' "post" is accepted.
                Select Case strVerb
                    Case "GET"
                    Case "POST"
                    Case "DELETE"
                    Case "PUT"
                    Case "PATCH"
                    Case Else
                        strVerb = "GET"
                End Select
            End Set
        End Property

        ''' <summary>
        ''' Authorization header value to use
        ''' </summary>
        ''' <value>String or json object containing token and/or xero-tenant-id keys</value>
        Property AuthorizationToken As String
            Get
                Return strToken
            End Get
            Set(value As String)
                Try
                    If value Is Nothing Then value = ""
                    ' A JSON value only overwrites the keys it contains. Without a token key the
                    ' earlier token stays, and without xero-tenant-id the earlier tenant stays.
                    ' Key names match in any case, and a later duplicate key wins.
                    If value.IsJson Then
                        Dim json As New Chilkat.JsonObject
                        json.Load(value)
                        For i As Integer = 0 To json.Size - 1
                            Select Case BlankStringIfNull(json.NameAt(i)).ToLower
                                Case "token", "authorization", "auth", "authorizationtoken"
                                    strToken = BlankStringIfNull(json.StringAt(i))
                                Case "xero-tenant-id"
                                    ' This goes through the property rather than the field, so
                                    ' Accept also defaults to application/json when it is empty.
                                    XeroTenantId = BlankStringIfNull(json.StringAt(i))
                            End Select
                        Next
                    Else
                        'plain text token
                        strToken = value
                        ' A plain token always clears any tenant id set earlier, so set
                        ' XeroTenantId after the token when both are needed.
                        strXeroTenant = ""
                    End If
                Catch
                    ' Any exception while reading the value clears both the token and the tenant
                    ' id.
                    strToken = ""
                    strXeroTenant = ""
                End Try
            End Set
        End Property

        ''' <summary>
        ''' use xero-tenant-od value to append using api / core (if not specified in json)
        ''' </summary>
        Property XeroTenantId As String
            Get
                Return strXeroTenant
            End Get
            Set(value As String)
                strXeroTenant = BlankStringIfNull(value)
                ' Accept is only filled when it is empty, so an Accept set earlier is kept and one
                ' set afterwards overrides this default. While the tenant id is non-empty it is
                ' sent as the Xero-Tenant-Id header on every request.
                If strAccept.Length = 0 Then strAccept = "application/json"
            End Set
        End Property

        ''' <summary>
        ''' http content type header (optional)
        ''' </summary>
        Property ContentType As String
            Get
                Return strContentType
            End Get
            Set(value As String)
                strContentType = BlankStringIfNull(value)
            End Set
        End Property

        ''' <summary>
        ''' http accept header (optional)
        ''' </summary>
        Property Accept As String
            Get
                Return strAccept
            End Get
            Set(value As String)
                strAccept = BlankStringIfNull(value)
            End Set
        End Property

        ''' <summary>
        ''' body to post for POST / PUT / PATCH
        ''' </summary>
        ''' <returns></returns>
        Public Property PostBody() As String
            Get
                Return strPostBody
            End Get
            Set(value As String)
                strPostBody = value
                If strPostBody Is Nothing Then strPostBody = ""
            End Set
        End Property

        Private Host As String = ""
        Private Path As String = ""
        Private SSL As Boolean
        Private Port As Integer = 80

        Private listHeaders As List(Of clsKeyValuePair)
        Private listQueryStringParams As List(Of clsKeyValuePair)
        Private listFormParams As List(Of clsKeyValuePair)

        ''' <summary>
        ''' add a header value
        ''' </summary>
        ''' <param name="HeaderName"></param>
        ''' <param name="HeaderValue"></param>
        Sub AddHeader(HeaderName As String, HeaderValue As String)
            Try
                If listHeaders Is Nothing Then listHeaders = New List(Of clsKeyValuePair)
                listHeaders.Add(New clsKeyValuePair(HeaderName, HeaderValue))
            Catch
                ' Errors while adding are only recorded in LastError, and the next SendRequest
                ' clears LastError before sending.
                strLastHttpError = Err.Description
            End Try
        End Sub

        ''' <summary>
        ''' add query string parameter
        ''' </summary>
        ''' <param name="ParameterName"></param>
        ''' <param name="ParameterValue"></param>
        Sub AddQueryStringParameter(ParameterName As String, ParameterValue As String)
            Try
                If listQueryStringParams Is Nothing Then listQueryStringParams = New List(Of clsKeyValuePair)
                listQueryStringParams.Add(New clsKeyValuePair(ParameterName, ParameterValue))
            Catch
                strLastHttpError = Err.Description
            End Try
        End Sub

        ''' <summary>
        ''' ass form parameter for post request
        ''' </summary>
        ''' <param name="Name"></param>
        ''' <param name="Value"></param>
        Sub AddFormParameter(Name As String, Value As String)
            Try
                If listFormParams Is Nothing Then listFormParams = New List(Of clsKeyValuePair)
                listFormParams.Add(New clsKeyValuePair(Name, Value))
            Catch
                strLastHttpError = Err.Description
            End Try
        End Sub

        ''' <summary>
        ''' add AWS auth for sigv4
        ''' </summary>
        Sub AddAWSAuth(AWSAccessKey As String, AWSSecretKey As String, AWSRegion As String, AWSServiceName As String)
            Try
                ' These values stay for every later request from this object. Pass empty keys to
                ' stop signing.
                strAWSAccessKey = AWSAccessKey
                strAWSSecretKey = AWSSecretKey
                strAWSRegion = AWSRegion
                strAWSServiceName = AWSServiceName
            Catch

            End Try
        End Sub

        'chilkat request
        Private CK As Chilkat.Rest

        ''' <summary>
        ''' sets up the chilkat environment ready to use
        ''' </summary>
        ''' <returns></returns>
        Private Function SetUpRest() As Boolean
            Try
                CK = CreateRest()
                If CK Is Nothing Then Return False
                Return ConnectRest()
            Catch
                strLastHttpError = Err.Description
                Return False
            End Try
        End Function

        ''' <summary>
        ''' send the request
        ''' </summary>
        ''' <returns></returns>
        Public Function SendRequest() As String
            Try

                strLastHttpError = ""
                strLastStatusText = ""
                intHttpLastStatus = 0

                ' A new Chilkat.Rest is built and connected on each send, so AWS signing and
                ' headers must be applied after this call. If the socket connect returns False
                ' without throwing, this returns "" with LastStatus 0 and LastError empty.
                If Not SetUpRest() Then Return ""

                ' Signing is applied only when both keys are non-empty. Region and ServiceName are
                ' passed as given.
                If strAWSAccessKey.Length > 0 And strAWSSecretKey.Length > 0 Then
                    Dim auth As New Chilkat.AuthAws
                    auth.AccessKey = strAWSAccessKey
                    auth.SecretKey = strAWSSecretKey
                    auth.Region = strAWSRegion
                    auth.ServiceName = strAWSServiceName
                    CK.SetAuthAws(auth)
                End If

                Dim url_result As String = ""

                'add headers
                If listHeaders IsNot Nothing Then
                    For Each hdr As clsKeyValuePair In listHeaders
                        If hdr.Name.Length > 0 Then CK.AddHeader(hdr.Name, hdr.Value)
                    Next
                End If

                'add query string parameters
                If listQueryStringParams IsNot Nothing Then
                    For Each qsp As clsKeyValuePair In listQueryStringParams
                        If qsp.Name.Length > 0 Then CK.AddQueryParam(qsp.Name, qsp.Value)

                    Next
                End If

                Dim forPostForm As Boolean = False
                'add form post parameters
                If listFormParams IsNot Nothing Then
                    For Each fp As clsKeyValuePair In listFormParams
                        ' Form fields go through AddQueryParam, the same call used for
                        ' query-string parameters. On a POST, PUT or PATCH, one non-empty form
                        ' name switches the request to FullRequestFormUrlEncoded, which sends the
                        ' collected parameters as an urlencoded body and ignores PostBody and
                        ' ContentType. On GET or DELETE the form fields end up in the URL like
                        ' query parameters.
                        If fp.Name.Length > 0 Then CK.AddQueryParam(fp.Name, fp.Value) : forPostForm = True
                    Next
                End If

                If strAccept.Length > 0 Then CK.AddHeader("Accept", strAccept)

                'if token and xero-tenant-id specified then we need to use core api
                'xero use 'Xero-Tenant-Id'
                If strXeroTenant.Length > 0 Then CK.AddHeader("Xero-Tenant-Id", strXeroTenant)

                'ok and finally make the request
                If Me.strVerb = "POST" Or Me.strVerb = "PUT" Or Me.strVerb = "PATCH" Then
                    If forPostForm Then
                        url_result = CK.FullRequestFormUrlEncoded(strVerb, Path)
                    Else
                        ' Content-Type is only sent with a raw body request. The form branch and
                        ' the no-body verbs never send it.
                        If strContentType.Length > 0 Then CK.AddHeader("Content-Type", strContentType)
                        url_result = CK.FullRequestString(strVerb, Path, strPostBody)
                    End If
                Else
                    url_result = CK.FullRequestNoBody(strVerb, Path)
                End If
                ' LastMethodSuccess is true whenever a response arrived, whatever its status code.
                ' It is false only when the request itself could not be completed.
                If CK.LastMethodSuccess Then
                    strLastStatusText = CK.ResponseStatusText 'eg 404 not found
                    intHttpLastStatus = CK.ResponseStatusCode 'eg 404
                    ' A status outside 200 to 208 still returns its response body from
                    ' SendRequest. Only LastStatus and LastError show the failure.
                    If Not LastStatusSuccess Then strLastHttpError = CK.ResponseStatusText 'set the error message
                Else
                    ' ConnectFailReason is stored in LastStatus as it is, so a positive LastStatus
                    ' here is a Chilkat fail reason, not an HTTP code.
                    If CK.ConnectFailReason > 0 Then
                        'we have a failure to connect
                        intHttpLastStatus = CK.ConnectFailReason
                        strLastHttpError = CK.ConnectFailReason.ChilkatConnectFailReason
                    Else
                        ' The request failed without a connect fail reason, such as a timeout. -1
                        ' keeps LastStatus out of the HTTP range, and LastError stays empty on
                        ' this path.
                        intHttpLastStatus = -1 'set a negative status as a timeout/failure to connect
                    End If
                End If
                Return url_result
            Catch
                strLastHttpError = Err.Description
                intHttpLastStatus = -1 'set a negative status as a timeout/failure to connect
                Return ""
            Finally   'ensure to disconnect and dispose the REST connection
                ' This runs on every path, including the early Return when setup fails. The
                ' connection is closed and the parameter lists are reset even when nothing was
                ' sent.
                DisconnectRest()
            End Try
        End Function

        ''' <summary>
        ''' last http status
        ''' </summary>
        ''' <returns></returns>
        ReadOnly Property LastStatus As Integer
            Get
                Return intHttpLastStatus
            End Get
        End Property

        ''' <summary>
        ''' last status text
        ''' </summary>
        ReadOnly Property LastStatusText As String
            Get
                Return strLastStatusText
            End Get
        End Property

        ''' <summary>
        ''' last status was success
        ''' </summary>
        ''' <returns></returns>
        ReadOnly Property LastStatusSuccess As Boolean
            Get
                ' Only 200 to 208 count as success. Redirects, 209 to 299 and the -1 set by
                ' SendRequest are all failures.
                Select Case intHttpLastStatus
                    Case 200, 201, 202, 203, 204, 205, 206, 207, 208
                        Return True
                End Select
                Return False
            End Get
        End Property

        ''' <summary>
        ''' last error string (really is best to check the status value to report back rather than this)
        ''' </summary>
        Public ReadOnly Property LastError As String
            Get
                Return strLastHttpError
            End Get
        End Property

        ''' <summary>
        ''' current value used
        ''' </summary>
        ''' <returns></returns>
        ReadOnly Property ProxyServer As String
            Get
                ' The proxy properties read the global settings on each access, so they show the
                ' current values, not those used by an earlier request.
                Return TGlobals.LocalSettings.Settings.HTTPProxyServer
            End Get
        End Property

        ''' <summary>
        ''' current value used
        ''' </summary>
        ''' <returns></returns>
        ReadOnly Property ProxyPort As Integer
            Get
                Return TGlobals.LocalSettings.Settings.HTTPProxyPort
            End Get
        End Property

        ''' <summary>
        '''current value used
        ''' </summary>
        ''' <returns></returns>
        ReadOnly Property ProxyUsername As String
            Get
                Return TGlobals.LocalSettings.Settings.HTTPProxyUser
            End Get
        End Property

        ''' <summary>
        ''' current value used
        ''' </summary>
        ''' <returns></returns>
        ReadOnly Property ProxyPassword As String
            Get
                Return TGlobals.LocalSettings.Settings.HTTPProxyPassword
            End Get
        End Property

        ''' <summary>
        ''' current value used
        ''' </summary>
        ''' <returns></returns>
        ReadOnly Property ProxyServerType As String
            Get
                ' Any proxy type not listed here reads as "none".
                Select Case TGlobals.LocalSettings.Settings.HTTPProxyType
                    Case SettingsProxyType.Socks4
                        Return "socks4"
                    Case SettingsProxyType.Socks5
                        Return "socks5"
                    Case SettingsProxyType.Tunnelling
                        Return "tunnelling"
                    Case SettingsProxyType.Windows
                        Return "windows"
                    Case Else
                        Return "none"
                End Select
            End Get
        End Property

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
                'strip off any path
                Dim intPos As Integer = URL.IndexOf("/")
                ' The test is > 0, not >= 0, so a value starting with "/" is kept whole as Host
                ' with an empty Path.
                If intPos > 0 Then
                    Path = URL.Substring(intPos)
                    URL = URL.Substring(0, intPos)
                Else
                    Path = ""
                End If
                Host = URL
                If Host.Length > 0 Then
                    ' extract port
                    intPos = Host.IndexOf(":")
                    If intPos <> -1 Then
                        Port = Host.Substring(intPos + 1).IntFromString
                        Host = Host.Substring(0, intPos)
                    End If
                    Return True
                Else
                    strLastHttpError = "No host"
                    Return False
                End If
            Catch
                strLastHttpError = "Invalid URL"
                Return False
            End Try
        End Function

        Private Function CreateRest() As Chilkat.Rest
            Try
                Dim rest As New Chilkat.Rest
                ' The 60000 ms (60 s) idle timeout limits how long a read may wait for data. The
                ' connect timeout is separate: 5000 ms in ConnectRest.
                rest.IdleTimeoutMs = 60000
                If Not String.IsNullOrEmpty(strToken) Then
                    ' The token becomes the whole Authorization header value, so it must include
                    ' any scheme prefix such as "Bearer ".
                    rest.Authorization = strToken
                End If
                Return rest
            Catch
                strLastHttpError = "Could not create rest"
                Return Nothing
            End Try
        End Function

        Private Function ConnectRest() As Boolean
            Try
                If CK IsNot Nothing Then
                    Dim sock As New Chilkat.Socket()
                    TGlobals.LocalSettings.ChilkatFunctions.SetSocketProxy(sock)
                    ' The connect uses a 5000 ms timeout and the proxy from the local settings.
                    ' The True passed to UseConnection lets Chilkat reconnect automatically.
                    If sock.Connect(Host, Port, SSL, 5000) = True Then
                        CK.UseConnection(sock, True)
                        Return True
                    End If
                End If
            Catch
                strLastHttpError = String.Format("Could not connect to {0}", Host)
                Return False
            End Try
        End Function

        Private Sub DisconnectRest()
            Try
                If CK IsNot Nothing Then
                    CK.Disconnect(5000)
                End If
                ' Headers, query parameters and form parameters are cleared after every send,
                ' whether it succeeded or not, so they must be added again before each
                ' SendRequest. URL, Verb, token, tenant, PostBody and the AWS keys stay set and
                ' are reused.
                If listHeaders IsNot Nothing Then listHeaders = Nothing
                If listQueryStringParams IsNot Nothing Then listQueryStringParams = Nothing
                If listFormParams IsNot Nothing Then listFormParams = Nothing

            Catch

            End Try
        End Sub
    End Class

    ''' <summary>
    ''' class for MarkDown helpers
    ''' </summary>
    Public Class helpersMarkdown

        ''' <summary>
        ''' create HTML from MarkDown
        ''' </summary>
        ''' <param name="MarkDown">string to convert</param>
        ''' <returns>html string</returns>
        Public Function HTML_FromMarkDown(MarkDown As String) As String
            Try
                Dim Converter As New clsMarkDownToHTML
                ' Any converter exception returns "", so an empty result can mean empty input or a
                ' failure.
                Return Converter.HTMLFromMarkDown(MarkDown)
            Catch
                Return ""
            End Try
        End Function

        ''' <summary>
        ''' generate full page html
        ''' </summary>
        ''' <param name="MarkDown">string to convert</param>
        ''' <param name="Title">page title to use</param>
        ''' <param name="AddDefaultStyles">add basic styles</param>
        ''' <returns>html string</returns>
        Public Function HTML_FullFromMarkDown(MarkDown As String, Title As String, AddDefaultStyles As Boolean) As String
            Try
                Dim Converter As New clsMarkDownToHTML
                ' As above, any exception gives "".
                Return Converter(MarkDown, Title, AddDefaultStyles)
            Catch
                Return ""
            End Try
        End Function

    End Class

    ''' <summary>
    ''' common functions helper class
    ''' </summary>
    Public Class helpersCommon

        ''' <summary>
        ''' convert string that is in html format and remove tags and decode to just text
        ''' </summary>
        ''' <param name="HTML">html string</param>
        ''' <returns>plain text string</returns>
        Public Function HTML_ToPlainText(HTML As String) As String
            Return HTML.HTMLToPlainText
        End Function

        ''' <summary>
        ''' encode html string
        ''' </summary>
        ''' <param name="Text">html text to encode</param>
        ''' <returns>the encoded html text</returns>
        Public Function HTML_Encode(Text As String) As String
            Return Text.HTMLEncode
        End Function

        ''' <summary>
        ''' decode html string
        ''' </summary>
        ''' <param name="Text">html text to decode</param>
        ''' <returns></returns>
        Public Function HTML_Decode(Text As String) As String
            Return Text.HTMLDecode
        End Function

        ''' <summary>
        ''' url encode string
        ''' </summary>
        ''' <param name="Text">string to encode</param>
        ''' <returns>a url encoded string</returns>
        Public Function URL_Encode(Text As String) As String
            Return Text.URLEncode
        End Function

        ''' <summary>
        ''' decode url encoded string
        ''' </summary>
        ''' <param name="Text">string to decode</param>
        ''' <returns>decoded string</returns>
        Public Function URL_Decode(Text As String) As String
            Return Text.URLDecode
        End Function

        ''' <summary>
        ''' encode string to base64 string
        ''' </summary>
        ''' <param name="Text">string to encode</param>
        ''' <returns>base64 encoded string</returns>
        Public Function Base64_Encode(Text As String) As String
            Return Text.Base64Encode
        End Function

        ''' <summary>
        ''' decode a base64 encoded string
        ''' </summary>
        ''' <param name="Text">base64 string to decode</param>
        ''' <returns>original string</returns>
        Public Function Base64_Decode(Text As String) As String
            Return Text.Base64Decode
        End Function

        ''' <summary>
        ''' remove all white space replacing with single space
        ''' </summary>
        ''' <param name="Text">string to change</param>
        ''' <returns>changed string</returns>
        Public Function Text_NormalizeWhiteSpace(Text As String) As String
            Return Text.NormalizeWhiteSpace
        End Function

        ''' <summary>
        ''' convert unicode characters to their similar ascii letter representation (here removes all other unicode characters)
        ''' </summary>
        ''' <param name="Text">string to change</param>
        ''' <returns>changed string</returns>
        Public Function Text_NormalizeUnicode(Text As String) As String
            Return Text.NormalizeUnicodeText
        End Function

        ''' <summary>
        ''' remove any white space found inside a string and trim start and end of string
        ''' </summary>
        ''' <param name="Text">string to change</param>
        ''' <returns>changed string</returns>
        Public Function Text_TrimInside(Text As String) As String
            Return Text.TrimInside
        End Function

        ''' <summary>
        ''' read text file to string
        ''' </summary>
        ''' <param name="Path">file name to read from</param>
        ''' <returns>file load as string</returns>
        Public Function Text_ReadFromTextFile(Path As String) As String
            Return Path.ReadFileToString
        End Function

        ''' <summary>
        ''' return json value string
        ''' </summary>
        ''' <param name="Json">json to query</param>
        ''' <param name="Path">path to element to get value of</param>
        ''' <returns>value as string</returns>
        Public Function Json_StringOf(Json As String, Path As String) As String
            Try
                Dim jsonUse As New Chilkat.JsonObject

                ' Path is a Chilkat JSON path such as "a.b[0].c". "" comes back when the JSON does
                ' not load, the path is missing or the value is empty, so these cases look the
                ' same.
                If jsonUse.Load(Json) Then
                    If jsonUse.HasMember(Path) Then
                        Return jsonUse.StringOf(Path)
                    End If
                End If
                Return ""
            Catch
                Return ""
            End Try
        End Function

        ''' <summary>
        ''' returns the GemBox spreadsheet license
        ''' </summary>
        ''' <returns>key string</returns>
        Public Function licenseGemBoxSpreadsheet() As String
            Return "YOUR_GEMBOX_SPREADSHEET_LICENSE_KEY"
        End Function

        ''' <summary>
        ''' returns the GemBox document license
        ''' </summary>
        ''' <returns>key string</returns>
        Public Function licenseGemBoxDocument() As String
            Return "YOUR_GEMBOX_DOCUMENT_LICENSE_KEY"
        End Function

        ''' <summary>
        ''' returns the GemBox PDF license
        ''' </summary>
        ''' <returns>key string</returns>
        Public Function licenseGemBoxPDF() As String
            Return "YOUR_GEMBOX_PDF_LICENSE_KEY"
        End Function

        ''' <summary>
        ''' returns the GemBox email license
        ''' </summary>
        ''' <returns>key string</returns>
        Public Function licenseGemBoxEmail() As String
            Return "YOUR_GEMBOX_EMAIL_LICENSE_KEY"
        End Function

        ''' <summary>
        ''' returns the GemBox Presentation license
        ''' </summary>
        ''' <returns>key string</returns>
        Public Function licenseGemBoxPresentation() As String
            Return "YOUR_GEMBOX_PRESENTATION_LICENSE_KEY"
        End Function

        ''' <summary>
        ''' returns the NSoftware IPWorks runtime license
        ''' </summary>
        ''' <returns>key string</returns>
        Public Function licenseNSoftwareIPWorks() As String
            Return "YOUR_NSOFTWARE_IPWORKS_RUNTIME_LICENSE"
        End Function

        ''' <summary>
        ''' returns the NSoftware for Cloud Developers runtime license
        ''' </summary>
        ''' <returns>key string</returns>
        Public Function licenseNSoftwareCloud() As String
            Return "YOUR_NSOFTWARE_CLOUD_RUNTIME_LICENSE"
        End Function

        ''' <summary>
        ''' returns the NSoftware for Azure developers runtime license
        ''' </summary>
        ''' <returns>key string</returns>
        Public Function licenseNSoftwareAzure() As String
            Return "YOUR_NSOFTWARE_AZURE_RUNTIME_LICENSE"
        End Function

    End Class

    ''' <summary>
    ''' Action settings obtain the action values in a calculate
    ''' </summary>
    ''' <notes>
    ''' square bracket notation is used e.g. [@1][1] is 1st action, then 2nd grid data row, 1st column
    ''' Only GridRowColValue is indexed, rather than using @1.rowcount
    ''' Use Settings("name") then used the returned actionSetting class members, referencing the property instead if required GridRowColValuewhich has a [row][column] form
    ''' Settings(1) can also be used instead although the action order may vary.
    ''' </notes>
    Public Class actionSettings
        ''' <summary>
        ''' internal representation of the action settings as name (in lower case), actionsetting value.
        ''' </summary>
        Private ReadOnly Items As New Dictionary(Of String, actionSetting)

        ''' <summary>
        ''' add a value
        ''' </summary>
        ''' <param name="Name">name of setting</param>
        ''' <param name="Value">value of setting</param>
        ''' <param name="IsGrid">is the action setting a grid setting?</param>
        ''' <param name="GridFormatString">if a grid what is the format string of the grid?</param>
        Public Sub Add(Name As String, Value As String, Optional IsGrid As Boolean = False, Optional GridFormatString As String = "")
            Try
                ' Names are lower-cased and trimmed on both add and lookup, so "Name " and "name"
                ' refer to the same setting.
                Name = Name.ToLower.Trim
                ' The first value added for a name wins, and later Adds with the same name are
                ' ignored without notice. A Nothing name throws, the exception is swallowed and
                ' nothing is added.
                If Items.ContainsKey(Name) = False Then
                    'just add the one value
                    Dim setting As New actionSetting
                    setting.Name = Name
                    setting.Value = Value
                    setting.IsGrid = IsGrid
                    setting.GridFormatString = GridFormatString
                    Items.Add(Name, setting)
                Else
                    'This is meant to only have one instance of a particular name not duplicates
                End If
            Catch
            End Try
        End Sub

        ''' <summary>
        ''' return a specific setting's value by its name
        ''' non existing names return ""
        ''' </summary>
        ''' <param name="Name">name of setting</param>
        ''' <returns>value of setting</returns>
        Public Function value(Name As String) As String
            Try
                Name = Name.ToLower.Trim
                If Items.ContainsKey(Name) Then
                    Return Items(Name).Value
                Else
                    Return ""
                End If
            Catch
                Return ""
            End Try
        End Function

        ''' <summary>
        ''' returns a settings value as an integer
        ''' </summary>
        ''' <param name="Name">the name of the setting to get the value of</param>
        ''' <returns>the setting value as an integer value or 0 if not found</returns>
        Public Function valueInteger(Name As String) As Integer
            Try
                Name = Name.ToLower.Trim
                If Items.ContainsKey(Name) Then
                    Return Items(Name).Value.IntFromString
                Else
                    ' A missing name gives 0, the same as a stored zero.
                    Return 0
                End If
            Catch
                Return 0
            End Try
        End Function

        ''' <summary>
        ''' returns a settings value as a date
        ''' </summary>
        ''' <param name="Name">the name of the setting to get the value of</param>
        ''' <returns>a datetime.daetime.min value if no date can be established from the setting value</returns>
        Public Function valueDate(Name As String) As DateTime
            Try
                Name = Name.ToLower.Trim
                If Items.ContainsKey(Name) Then
                    Return Items(Name).Value.DateFromString
                Else
                    ' Nothing for a DateTime is DateTime.MinValue, which is what a missing setting
                    ' returns.
                    Return Nothing
                End If
            Catch
                Return Nothing
            End Try
        End Function

        ''' <summary>
        ''' returns a settings value as a boolean based on value of > 0 or >we can trust the value to be, false if no value or  a non numeric string
        ''' </summary>
        ''' <param name="Name">the name of the setting to get the value of</param>
        ''' <returns>truen if value is numeric and greater than 0, false if value is 0 or not numeric</returns>
        Public Function valueBoolean(Name As String) As Boolean
            Try
                Name = Name.ToLower.Trim
                If Items.ContainsKey(Name) Then
                    Return Items(Name).Value.BoolFromString
                Else
                    ' A missing name reads as False, the same as a stored false value.
                    Return False
                End If
            Catch
                Return False
            End Try
        End Function

        ''' <summary>
        ''' return the count of a table set of rows for a grid value
        ''' </summary>
        ''' <param name="Name">name of setting</param>
        ''' <returns>row count of action grid setting</returns>
        Public Function tableDataRows(Name As String) As Integer
            Try
                Name = Name.ToLower.Trim
                If Items.ContainsKey(Name) Then
                    With Items(Name)
                        ' Non-grid settings report 0 rows even though a table object exists for
                        ' them.
                        If .IsGrid Then
                            Return .GridRows
                        Else
                            Return 0
                        End If
                    End With
                Else
                    Return 0
                End If
            Catch
                Return 0
            End Try
        End Function

        ''' <summary>
        ''' return a column value from a grid/tabledata setting by name, row and column (note these are 1n indexed based, not zero)
        ''' </summary>
        ''' <param name="Name">name of the setting</param>
        ''' <param name="Row">row within value</param>
        ''' <param name="Column">column within row</param>
        ''' <returns></returns>
        Public Function tableDataRowColumnValue(Name As String, Row As Integer, Column As Integer) As String
            Try
                Name = Name.ToLower.Trim
                If Items.ContainsKey(Name) Then
                    With Items(Name)
                        If .IsGrid Then
                            Return .GridRowColValue(Row, Column)
                        Else
                            Return ""
                        End If
                    End With
                Else
                    Return ""
                End If
            Catch
                Return ""
            End Try
        End Function

        ''' <summary>
        ''' actionSettings helper class
        ''' only supply value and the case where IsGrid is true the GridFormatString
        ''' populate grid rows, columns and values when evaluated
        ''' </summary>
        Private Class actionSetting
            Public Property Name As String
            Public Property IsGrid As Boolean

            ''' <summary>
            ''' format string to split into columns
            ''' required for IsGrid action values 
            ''' </summary>
            ''' <returns></returns>
            Public Property GridFormatString As String
                Get
                    Return strFormatString
                End Get
                Set(value As String)
                    Try
                        strFormatString = value
                        ' The table is rebuilt every time the format is set, and the current value
                        ' is loaded into it. Add always assigns this, even "", so every setting
                        ' gets a table. The outer IsGrid checks decide whether rows and columns
                        ' are read.
                        tableData = New clsTableData("", "")
                        tableData.FormatString = strFormatString
                        tableData.TableString = strValue
                    Catch

                    End Try
                End Set
            End Property
            Private strFormatString As String = ""
            Private tableData As clsTableData
            Private strValue As String = ""

            ''' <summary>
            ''' set or get the value string
            ''' </summary>
            ''' <returns></returns>
            Public Property Value As String
                Get
                    Return strValue
                End Get
                Set(value As String)
                    strValue = value
                    ' This keeps the table in step when the value changes after the format. Before
                    ' a format is set there is no table and the value is only stored. Because of
                    ' this, the order of Value and GridFormatString in Add does not change the
                    ' result.
                    If tableData IsNot Nothing Then tableData.TableString = strValue
                End Set
            End Property

            ''' <summary>
            ''' return row count for action value if IsGrid is true
            ''' </summary>
            ''' <returns></returns>
            ReadOnly Property GridRows As Integer
                Get
                    Try
                        If tableData IsNot Nothing Then
                            Return tableData.RowCount
                        Else
                            Return 0
                        End If
                    Catch
                        Return 0
                    End Try
                End Get
            End Property

            ''' <summary>
            ''' returns the column count for the grid
            ''' </summary>
            ''' <returns>number of columns defined in format string</returns>
            ReadOnly Property GridCols As Integer
                Get
                    Try
                        If tableData IsNot Nothing Then
                            ' The column count comes from the format string definitions, not from
                            ' the value data.
                            Return tableData.ColumnDefinitions.Count
                        Else
                            Return 0
                        End If
                    Catch
                        Return 0
                    End Try
                End Get
            End Property

            ''' <summary>
            ''' returns the value at the column and row requested of a grid
            ''' </summary>
            ''' <param name="Row">requested row</param>
            ''' <param name="Column">requested column</param>
            ''' <returns>column value at row</returns>
            Default ReadOnly Property GridRowColValue(Row As Integer, Column As Integer) As String
                Get
                    Try
                        If tableData IsNot Nothing Then
                            ' Row and Column pass to RowColString unchanged. Any read that throws
                            ' returns "".
                            Return tableData.RowColString(Row, Column)
                        Else
                            Return ""
                        End If
                    Catch
                        Return ""
                    End Try
                End Get
            End Property

        End Class

    End Class

End Namespace
