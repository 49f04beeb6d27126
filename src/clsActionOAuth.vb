''' <summary>
''' Holds an OAuth token and the settings of an OAuth sign-in action, and renews that token when it
''' is near expiry. clsActionOAuth.RefreshToken either runs a refresh-token grant through
''' Chilkat.OAuth2 or, in Microsoft app-only mode, posts a client_credentials request with
''' Chilkat.Http. Either path hands the response to TokenReceived, which writes into the shared
''' Token object. RefreshToken must store the solution in ThisSolution before any SolutionReplace
''' call, so that %-style constants in the endpoints, client id, secret and scope get expanded. The
''' outcome text of each refresh goes to strRefreshLastError and is read back through
''' RefreshTokenLastError.
''' </summary>
Public Class clsAuthOAuthToken
    Public Property access_token As String
    Public Property token_type As String
    Public Property expires_in As Integer
    Public Property refresh_token As String
    Public Property scope As String
    ''' <summary>
    ''' Starts as the UTC time at which the object was constructed.
    ''' </summary>
    Public Property created As DateTime = Now.ToUniversalTime
    Public Property lastrefresh As DateTime
    ''' <summary>
    ''' Kept in UTC; TokenReceived sets it to the receive time plus expires_in seconds.
    ''' </summary>
    Public Property expires_on As DateTime
    Public Property token_endpoint As String
    Public Property msapp_access As Boolean
    Public Property user_name As String
    Public Property user_displayName As String
    Public Property redirecturlparams As String
    <Newtonsoft.Json.JsonIgnore>
    Public ReadOnly Property Authorization As String
        Get
            ' For example, token_type "Bearer" with access_token "abc" gives "Bearer abc". A token
            ' with no type is returned bare, and an empty token gives "".
            If Not String.IsNullOrEmpty(token_type) And Not String.IsNullOrEmpty(access_token) Then Return String.Format("{0} {1}", token_type, access_token)
            If Not String.IsNullOrEmpty(access_token) Then Return access_token
            Return ""
        End Get
    End Property
    <Newtonsoft.Json.JsonIgnore>
    Public ReadOnly Property MSUserURL As String
        Get
            ' The user name is URL-encoded and used as a path segment. When it is empty, the
            ' relative path "me" is used instead.
            If Not String.IsNullOrEmpty(user_name) Then
                Return String.Format("users/{0}", user_name.URLEncode)
            Else
                Return "me"
            End If
        End Get
    End Property
    <Newtonsoft.Json.JsonIgnore>
    Public ReadOnly Property AuthorizationAndRedirectParametersJson As String
        Get
            ' Builds a JSON object that starts with the Authorization value, followed by one
            ' string per Name|Value row of redirecturlparams. Names are trimmed but values are
            ' kept as given. Any exception gives "" rather than partial JSON.
            Try
                Dim json As Chilkat.JsonObject
                json = New Chilkat.JsonObject()
                json.AddStringAt(-1, "Authorization", Authorization)
                With New clsTableData
                    .FormatString = "Name|Value"
                    .TableString = redirecturlparams
                    For intRow = 0 To .RowCount - 1
                        Dim strPropertyName As String, strPropertyValue As String
                        strPropertyName = .RowColString(intRow, 0).Trim
                        strPropertyValue = .RowColString(intRow, 1)
                        json.AddStringAt(-1, strPropertyName, strPropertyValue)
                    Next
                End With
                Return json.Emit()
            Catch
                Return ""
            End Try
        End Get
    End Property
    <Newtonsoft.Json.JsonIgnore>
    Public ReadOnly Property XeroAuthorizationAndTenantJson As String
        Get
            Try
                Dim json As Chilkat.JsonObject
                json = New Chilkat.JsonObject()
                json.AddStringAt(-1, "Authorization", Authorization)
                ' In this object user_name carries the tenant id; a null name is sent as a blank
                ' string.
                json.AddStringAt(-1, "Xero-Tenant-Id", user_name.BlankStringIfNull)
                Return json.Emit()
            Catch
                Return ""
            End Try
        End Get
    End Property
    <Newtonsoft.Json.JsonIgnore>
    Public ReadOnly Property HasToken As Boolean
        Get
            If Not String.IsNullOrEmpty(access_token) Then Return True
            Return False
        End Get
    End Property
    <Newtonsoft.Json.JsonIgnore>
    Public ReadOnly Property NeedsRefresh As Boolean
        Get
            ' Zero expires_in means no lifetime is known, so no refresh is asked for, and an empty
            ' access token has nothing to refresh. An unset expires_on (DateTime default) forces a
            ' refresh. Otherwise the token counts as due 10 seconds early. For example, with
            ' expires_on 12:00:00 UTC and now 11:59:51, 12:00:01 >= 12:00:00 gives True.
            If expires_in = 0 Then Return False
            If String.IsNullOrEmpty(access_token) Then Return False
            If Not expires_on = Nothing Then
                Dim dtmNow As DateTime
                ' Converted to UTC because expires_on is stored in UTC.
                dtmNow = Now
                dtmNow = dtmNow.ToUniversalTime
                Return If(dtmNow.AddSeconds(10) >= expires_on, True, False)
            Else
                Return True
            End If
        End Get
    End Property
    Overrides Function ToString() As String
        ' Serializes with the shared JSON settings; the computed JsonIgnore properties above are
        ' left out.
        Return Newtonsoft.Json.JsonConvert.SerializeObject(Me, TGlobals.JsonSettings)
    End Function
End Class
Public Class clsActionOAuth
    Public Property _id As String
    Public Property ClassName As String = "OAuth"
    Public Property ClassDesc As String = "OAuth SignIn"
    <Newtonsoft.Json.JsonIgnore, LiteDB.BsonIgnore> Public Property ClassGroup As String = "Web"
    Public Property Name As String = ""
    Public Property OAuthType As String = "Generic"
    Public Property Endpoint As String = ""
    Public Property TokenEndpoint As String = ""
    Public Property ClientId As String = ""
    Public Property ClientSecret As String = ""
    Public Property Scope As String = ""
    Public Property ListenPort As Integer
    Public Property CodeChallenge As Boolean
    Public Property BasicAuth As Boolean
    Public Property MicrosoftAppOnly As Boolean
    Public Property MicrosoftAppOnlyUsername As String = ""
    ''' <summary>
    ''' AuthQueryParams and TokenQueryParams are Name|Value table strings parsed by clsTableData.
    ''' </summary>
    Public Property AuthQueryParams As String = ""
    Public Property TokenQueryParams As String = ""
    ''' <summary>
    ''' Persisted along with the action, so a signed-in token survives serialization.
    ''' </summary>
    Public Property Token As clsAuthOAuthToken
    Public Property AssignTo As String = ""
    Public Property AssignRedirectParams As String = ""
    <Newtonsoft.Json.JsonIgnore, LiteDB.BsonIgnore>
    Public ReadOnly Property ActionDescription As String
        Get
            Dim str As String = TGlobals.MarkUp(Name, TGlobals.Theme.SyntaxColor.Param1, False)
            If OAuthType = "Generic" Then str &= TGlobals.MarkUp(Endpoint, TGlobals.Theme.SyntaxColor.Param2, False)
            If Token IsNot Nothing Then
                If Not String.IsNullOrEmpty(Token.access_token) Then
                    ' Labels the display name "Company" for Xero and "User" otherwise. When a
                    ' token exists but has no display name, nothing is appended.
                    If Not String.IsNullOrEmpty(Token.user_displayName) Then str &= TGlobals.MarkUp(IIf(OAuthType = "Xero", "Company", "User").ToString, "", False) & TGlobals.MarkUp(Token.user_displayName, TGlobals.Theme.SyntaxColor.Param3, False)
                Else
                    str &= TGlobals.MarkUp("Not signed in", TGlobals.Theme.SyntaxColor.Param3, False)
                End If
            Else
                str &= TGlobals.MarkUp("Not signed in", TGlobals.Theme.SyntaxColor.Param3, False)
            End If
            str = str & TGlobals.MarkUpAssignTo(AssignTo, "Assign To")
            Return str
        End Get
    End Property
    <Newtonsoft.Json.JsonIgnore, LiteDB.BsonIgnore>
    Public ReadOnly Property Authorization As String
        Get
            If Token IsNot Nothing Then
                Return Token.Authorization
            Else
                Return ""
            End If
        End Get
    End Property
    Public Sub New()
        ' A fresh action gets a new unique key and an empty token object. Deserialized data may
        ' still leave Token as Nothing, which RefreshToken checks for.
        _id = TGlobals.UniqueKey
        Token = New ThinkAutomation.clsAuthOAuthToken
    End Sub
    <Newtonsoft.Json.JsonIgnore, LiteDB.BsonIgnore>
    Public ReadOnly Property RefreshTokenLastError As String
        Get
            Return strRefreshLastError
        End Get
    End Property
    ''' <summary>
    ''' Holds the last refresh outcome: "" on success or when no refresh was needed.
    ''' </summary>
    Private strRefreshLastError As String = ""
    ''' <summary>
    ''' Set by RefreshToken and read by SolutionReplace; while it is Nothing, values pass through
    ''' unexpanded.
    ''' </summary>
    Private ThisSolution As clsSolution
    ''' <summary>
    ''' Returns True without any network call when the token is not due, unless Force is set. The
    ''' return value says whether a usable token was obtained; details of a failure are left in
    ''' strRefreshLastError.
    ''' </summary>
    Public Function RefreshToken(ByVal Globals As clsThinkAutomationLocalSettings, ByVal Solution As clsSolution, Optional ByVal Force As Boolean = False) As Boolean
        Try
            If Token Is Nothing Then
                strRefreshLastError = "No token"
                Return False
            End If
            If Token.NeedsRefresh Or Force Then
                ' App-only mode fetches a new token from client credentials, so it needs no
                ' refresh token.
                If String.IsNullOrEmpty(Token.refresh_token) And MicrosoftAppOnly = False Then
                    strRefreshLastError = "No refresh token"
                    Return False
                End If
                ' Must come before the first SolutionReplace call below.
                ThisSolution = Solution
                Dim tryCount As Integer
                Dim IsDoneTrying As Boolean
                Dim DoesRefreshTokenWork As Boolean
                ' tryCount is checked after it is incremented, so at most six attempts run. Only
                ' failures that ShouldRetry accepts lead to another attempt, after a one-second
                ' pause. If all six are retryable failures, DoesRefreshTokenWork stays False.
                Do
                    tryCount += 1
                    If MicrosoftAppOnly = False Then
                        ' A new OAuth2 object and socket are built on each attempt, with the
                        ' configured proxy applied before use.
                        Dim CK As New Chilkat.OAuth2
                        Dim objSocket As New Chilkat.Socket
                        Globals.ChilkatFunctions.SetSocketProxy(objSocket)
                        With CK
                            .UseConnection(objSocket)
                            .AuthorizationEndpoint = SolutionReplace(Me.Endpoint)
                            .TokenEndpoint = SolutionReplace(Me.TokenEndpoint)
                            .ClientId = SolutionReplace(Me.ClientId)
                            .ClientSecret = SolutionReplace(Me.ClientSecret)
                            ' The stored refresh token is used as-is, without constant expansion.
                            .RefreshToken = Token.refresh_token
                            .Scope = SolutionReplace(Me.Scope)
                            .CodeChallenge = Me.CodeChallenge
                            .UseBasicAuth = Me.BasicAuth
                            .ListenPort = Me.ListenPort
                            If String.IsNullOrEmpty(Me.TokenQueryParams) = False Then
                                With New clsTableData
                                    .FormatString = "Name|Value"
                                    .TableString = Me.TokenQueryParams
                                    For intRow = 0 To .RowCount - 1
                                        ' Rows with an empty name are skipped. Only the value goes
                                        ' through constant expansion, not the name.
                                        If .RowColString(intRow, 0).Length > 0 Then CK.AddTokenQueryParam(.RowColString(intRow, 0), SolutionReplace(.RowColString(intRow, 1)))
                                    Next
                                End With
                            End If
                            ' On success TokenReceived copies the new token, type, lifetime and
                            ' scope from CK into Token.
                            If .RefreshAccessToken Then
                                strRefreshLastError = ""
                                TokenReceived(CK)
                                IsDoneTrying = True
                                DoesRefreshTokenWork = True
                            Else
                                ' Prefers error fields parsed from the token endpoint's JSON body,
                                ' then falls back to Chilkat's own error text.
                                strRefreshLastError = ExtractErrorResponse(CK)
                                If strRefreshLastError.Length = 0 Then strRefreshLastError = .LastErrorText.ExtractChilkatError
                                If ShouldRetry(strRefreshLastError) = False Then
                                    IsDoneTrying = True
                                    DoesRefreshTokenWork = False
                                Else
                                    .SleepMs(1000)
                                End If
                            End If
                        End With
                    Else
                        Dim objHttp As New Chilkat.Http
                        Globals.ChilkatFunctions.SetHttpProxy(objHttp)
                        Dim objRequest As New Chilkat.HttpRequest
                        objRequest.AddParam("client_secret", SolutionReplace(Me.ClientSecret))
                        objRequest.AddParam("client_id", SolutionReplace(Me.ClientId))
                        ' Uses the fixed Graph .default scope; the action's Scope setting is not
                        ' sent in this branch.
                        objRequest.AddParam("scope", "https://graph.microsoft.com/.default")
                        objRequest.AddParam("grant_type", "client_credentials")
                        Dim objResponse As Chilkat.HttpResponse = objHttp.PostUrlEncoded(SolutionReplace(Me.TokenEndpoint), objRequest)
                        ' Counts as success only when the call succeeded, a response exists and
                        ' the status is 2xx.
                        If objHttp.LastMethodSuccess AndAlso objResponse IsNot Nothing AndAlso objResponse.StatusCode >= 200 AndAlso objResponse.StatusCode < 300 Then
                            strRefreshLastError = ""
                            TokenReceived(Nothing, objResponse.BodyStr)
                            IsDoneTrying = True
                            DoesRefreshTokenWork = True
                        Else
                            ' Error text precedence: JSON error fields from the body, then "status
                            ' statustext", then Chilkat's LastErrorText extract.
                            strRefreshLastError = ExtractErrorResponse(Nothing, If(objResponse Is Nothing, "", objResponse.BodyStr))
                            If strRefreshLastError.Length = 0 AndAlso objResponse IsNot Nothing Then strRefreshLastError = $"{objResponse.StatusCode} {objResponse.StatusText}".Trim
                            If strRefreshLastError.Length = 0 Then strRefreshLastError = objHttp.LastErrorText.ExtractChilkatError
                            If ShouldRetry(strRefreshLastError) = False Then
                                IsDoneTrying = True
                                DoesRefreshTokenWork = False
                            Else
                                Threading.Thread.Sleep(1000)
                            End If
                        End If
                    End If
                Loop Until IsDoneTrying Or tryCount > 5
                Return DoesRefreshTokenWork
            Else
                strRefreshLastError = ""
                Return True
            End If
        Catch
            ' Any exception ends the refresh with False and records the runtime error description.
            strRefreshLastError = Err.Description
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Only strings that contain "%" are passed to ReplaceSolutionConstants, and the result is
    ''' trimmed. Without a solution, on exception, or for a null Value, the input comes back
    ''' unchanged.
    ''' </summary>
    Private Function SolutionReplace(ByVal Value As String) As String
        Try
            If Not ThisSolution Is Nothing AndAlso Value.Contains("%") Then
                Return ThisSolution.ReplaceSolutionConstants(Value).Trim
            Else
                Return Value
            End If
        Catch
            Return Value
        End Try
    End Function
    ''' <summary>
    ''' Case-insensitive substring test. "HTTP 503 Service Unavailable" gives True, while
    ''' "invalid_grant" gives False, as does a null response through the Catch.
    ''' </summary>
    Private Function ShouldRetry(ByVal Response As String) As Boolean
        Try
            Response = Response.ToLower
            If Response.Contains("503") Or Response.Contains("service unavailable") Or Response.Contains("temporarily") Then
                Return True
            Else
                Return False
            End If
        Catch
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Reads the response held by CK when one is given, otherwise the Json argument. Only top-level
    ''' fields are scanned.
    ''' </summary>
    Private Function ExtractErrorResponse(ByVal CK As Chilkat.OAuth2, Optional ByVal Json As String = "") As String
        Try
            Dim Response As String
            If CK IsNot Nothing Then
                Response = CK.AccessTokenResponse
            Else
                Response = Json
            End If
            Dim ErrorMessage As String = ""
            If Not String.IsNullOrEmpty(Response) AndAlso Response.IsJson Then
                With New Chilkat.JsonObject
                    If .Load(Response) Then
                        Dim str As String = ""
                        Dim strField As String = ""
                        For index = 0 To .Size - 1
                            ' Names are lowercased and stripped of "_" and "-", so
                            ' "error_description", "Error-Description" and "errordescription" all
                            ' match the same case.
                            strField = .NameAt(index).ToLower
                            If Not String.IsNullOrEmpty(strField) Then
                                strField = strField.Replace("_", "")
                                strField = strField.Replace("-", "")
                                Select Case strField
                                    Case "code", "status", "statuscode", "error", "errordescription", "errormessage", "message", "errornumber", "errortype", "type", "errortext", "details", "description"
                                        ' Each match after the first is separated from earlier
                                        ' text by a space, after AppendToEndIfCharMissing(".") is
                                        ' applied. For
                                        ' {"error":"invalid_grant","error_description":"Token
                                        ' expired"}, both values appear in field order.
                                        If ErrorMessage.Length > 0 Then ErrorMessage = String.Format("{0} ", ErrorMessage.AppendToEndIfCharMissing("."))
                                        ' Only the first line of each field value is kept.
                                        str = .StringAt(index).ExtractToEndOfLine
                                        If Not String.IsNullOrEmpty(str) Then ErrorMessage &= str
                                End Select
                            End If
                        Next
                    End If
                End With
            End If
            Return ErrorMessage
        Catch
            Return ""
        End Try
    End Function
    ''' <summary>
    ''' Works in two modes. With CK it reads the OAuth2 response; with CK as Nothing it parses the
    ''' raw JSON body from the client-credentials request. Token is changed only when the response
    ''' loads as JSON.
    ''' </summary>
    Private Sub TokenReceived(ByVal CK As Chilkat.OAuth2, Optional ByVal JSON As String = "")
        Try
            Dim AccessTokenResponse As String
            Dim jResponse As Chilkat.JsonObject
            jResponse = New Chilkat.JsonObject
            If CK IsNot Nothing Then
                AccessTokenResponse = CK.AccessTokenResponse.BlankStringIfNull
                If AccessTokenResponse.Length > 0 Then
                    If jResponse.Load(AccessTokenResponse) = True Then
                        Dim strScope As String = jResponse.StringOf("scope")
                        ' Falls back to the scope that was requested when the response does not
                        ' echo one.
                        If String.IsNullOrEmpty(strScope) Then strScope = CK.Scope
                        If Token Is Nothing Then Token = New clsAuthOAuthToken
                        Token.access_token = CK.AccessToken.BlankStringIfNull
                        ' An existing refresh token is kept when the response carries none, so
                        ' later refreshes can still use it. A null value is normalised to "".
                        If Not String.IsNullOrEmpty(CK.RefreshToken) Then Token.refresh_token = CK.RefreshToken
                        If String.IsNullOrEmpty(Token.refresh_token) Then Token.refresh_token = ""
                        Token.token_type = CK.TokenType
                        Token.expires_in = ExtensionMethods.IntFromString(jResponse.StringOf("expires_in"))
                        ' For example, expires_in 3600 received at 10:00 UTC gives expires_on
                        ' 11:00 UTC. When expires_in parses to 0, NeedsRefresh later reports
                        ' False.
                        Token.expires_on = Now.ToUniversalTime.AddSeconds(Token.expires_in)
                        Token.scope = strScope
                        Token.token_endpoint = CK.TokenEndpoint
                        Token.lastrefresh = Now.ToUniversalTime
                    End If
                End If
            Else
                If jResponse.Load(JSON) = True Then
                    ' Client-credentials tokens carry no refresh token; msapp_access marks how
                    ' this one was obtained.
                    Token.refresh_token = ""
                    Token.access_token = jResponse.StringOf("access_token")
                    Token.token_type = jResponse.StringOf("token_type")
                    Token.expires_in = ExtensionMethods.IntFromString(jResponse.StringOf("expires_in"))
                    Token.expires_on = Now.ToUniversalTime.AddSeconds(Token.expires_in)
                    Token.token_endpoint = Me.TokenEndpoint
                    Token.lastrefresh = Now.ToUniversalTime
                    Token.msapp_access = True
                End If
            End If
        Catch ex As Exception
            ' Any failure text is tagged with the method name so it can be told apart from a token
            ' endpoint error.
            strRefreshLastError = String.Format("{0} TokenReceived", Err.Description)
        End Try
    End Sub
    Overrides Function ToString() As String
        Return Newtonsoft.Json.JsonConvert.SerializeObject(Me, TGlobals.JsonSettings)
    End Function
    Public Function JsonEncrypted() As String
        ' Same JSON as ToString, including ClientSecret and Token, passed through
        ' EncryptStringToBase64.
        Return Newtonsoft.Json.JsonConvert.SerializeObject(Me, TGlobals.JsonSettings).EncryptStringToBase64
    End Function
End Class
