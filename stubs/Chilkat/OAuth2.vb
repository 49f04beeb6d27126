' Stand-in for Chilkat's OAuth2 (Chilkat .NET is not served here): the refresh-token grant against
' the token endpoint, sent by Http (HttpClient) through the proxy of the given Socket.
Imports System.Net.Http
Imports System.Text
Imports Newtonsoft.Json.Linq

Namespace Chilkat

    Public Class OAuth2
        Private ReadOnly tokenParams As New List(Of KeyValuePair(Of String, String))
        Private connection As Socket

        Public Property AuthorizationEndpoint As String = ""
        Public Property TokenEndpoint As String = ""
        Public Property ClientId As String = ""
        Public Property ClientSecret As String = ""
        Public Property Scope As String = ""
        Public Property CodeChallenge As Boolean
        ' True: client id and secret go as HTTP Basic authentication, not in the body.
        Public Property UseBasicAuth As Boolean
        Public Property ListenPort As Integer
        Public Property RefreshToken As String = ""
        Public Property AccessToken As String = ""
        Public Property TokenType As String = ""
        Public Property AccessTokenResponse As String = ""
        Public Property LastErrorText As String = ""

        Public Function UseConnection(sock As Socket) As Boolean
            connection = sock
            Return True
        End Function

        Public Function AddTokenQueryParam(name As String, value As String) As Boolean
            tokenParams.Add(New KeyValuePair(Of String, String)(name, If(value, "")))
            Return True
        End Function

        Public Sub SleepMs(millisec As Integer)
            Threading.Thread.Sleep(millisec)
        End Sub

        ' True when the token endpoint answered with an access token; AccessToken, RefreshToken
        ' (when a new one came), TokenType and AccessTokenResponse then hold the answer.
        Public Function RefreshAccessToken() As Boolean
            LastErrorText = ""
            AccessTokenResponse = ""
            Dim form As New List(Of KeyValuePair(Of String, String)) From {
                New KeyValuePair(Of String, String)("grant_type", "refresh_token"),
                New KeyValuePair(Of String, String)("refresh_token", RefreshToken)}
            If Not UseBasicAuth Then
                form.Add(New KeyValuePair(Of String, String)("client_id", ClientId))
                If Not String.IsNullOrEmpty(ClientSecret) Then form.Add(New KeyValuePair(Of String, String)("client_secret", ClientSecret))
            End If
            If Not String.IsNullOrEmpty(Scope) Then form.Add(New KeyValuePair(Of String, String)("scope", Scope))
            form.AddRange(tokenParams)
            Dim http As New Http()
            If connection IsNot Nothing Then
                http.ProxyDomain = connection.HttpProxyHostname
                http.ProxyPort = connection.HttpProxyPort
                http.ProxyLogin = connection.HttpProxyUsername
                http.ProxyPassword = connection.HttpProxyPassword
            End If
            Dim headers As New List(Of KeyValuePair(Of String, String)) From {New KeyValuePair(Of String, String)("Accept", "application/json")}
            If UseBasicAuth Then
                headers.Add(New KeyValuePair(Of String, String)("Authorization", "Basic " & Convert.ToBase64String(Encoding.UTF8.GetBytes($"{Uri.EscapeDataString(ClientId)}:{Uri.EscapeDataString(ClientSecret)}"))))
            End If
            Dim response = http.Run("POST", TokenEndpoint, headers, New FormUrlEncodedContent(form), "")
            If response Is Nothing Then
                LastErrorText = http.LastErrorText
                Return False
            End If
            AccessTokenResponse = response.BodyStr
            Try
                Dim json = JObject.Parse(AccessTokenResponse)
                Dim token = CStr(json("access_token"))
                If response.StatusCode >= 200 AndAlso response.StatusCode < 300 AndAlso Not String.IsNullOrEmpty(token) Then
                    AccessToken = token
                    If Not String.IsNullOrEmpty(CStr(json("refresh_token"))) Then RefreshToken = CStr(json("refresh_token"))
                    TokenType = If(CStr(json("token_type")), "")
                    Return True
                End If
            Catch
            End Try
            LastErrorText = $"Token endpoint answered {response.StatusCode} {response.StatusText}: {AccessTokenResponse}"
            Return False
        End Function
    End Class

End Namespace
