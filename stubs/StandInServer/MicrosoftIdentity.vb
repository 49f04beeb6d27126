' Stand-in for the Microsoft identity platform's token endpoint (/{tenant}/oauth2/v2.0/token, or any
' POST path ending in /token): the client-credentials and refresh-token grants for the clients of
' directory.json ({"clients":[{"id","secret","refreshTokens":[...]}]}). It issues random access and
' refresh tokens and remembers them; Graph accepts only the access tokens issued here.
Imports System.Collections.Concurrent
Imports Newtonsoft.Json.Linq

Namespace StandIn

    Friend Class MicrosoftIdentity
        Inherits Service

        Private ReadOnly server As StandInServer
        Private ReadOnly accessTokens As New ConcurrentDictionary(Of String, String)
        Private ReadOnly refreshTokens As New ConcurrentDictionary(Of String, String)

        Friend Sub New(server As StandInServer)
            Me.server = server
        End Sub

        Friend Function IsIssued(accessToken As String) As Boolean
            Return Not String.IsNullOrEmpty(accessToken) AndAlso accessTokens.ContainsKey(accessToken)
        End Function

        Friend Overrides Function Handle(x As Exchange) As Boolean
            If x.Method <> "POST" OrElse Not x.Path.EndsWith("/token", StringComparison.OrdinalIgnoreCase) Then Return False
            Dim form = x.Form()
            Dim clientId = If(form("client_id"), "")
            Dim secret = form("client_secret")
            ' Client id and secret may come as HTTP Basic authentication instead.
            Dim auth = x.Header("Authorization")
            If auth.StartsWith("Basic ", StringComparison.OrdinalIgnoreCase) Then
                Dim pair = Text.Encoding.UTF8.GetString(Convert.FromBase64String(auth.Substring(6).Trim())).Split({":"c}, 2)
                clientId = Uri.UnescapeDataString(pair(0))
                secret = If(pair.Length > 1, Uri.UnescapeDataString(pair(1)), "")
            End If
            Dim directory = TryCast(server.ReadData("directory.json"), JObject)
            Dim client = directory?("clients")?.FirstOrDefault(Function(c) CStr(c("id")) = clientId)
            If client Is Nothing Then
                Fail(x, 400, "unauthorized_client", $"Application with identifier '{clientId}' was not found in the directory.")
                Return True
            End If
            Dim grant = If(form("grant_type"), "")
            Select Case grant
                Case "client_credentials"
                    If secret <> CStr(client("secret")) Then
                        Fail(x, 401, "invalid_client", "Invalid client secret provided.")
                        Return True
                    End If
                    Issue(x, clientId, form("scope"), False)
                Case "refresh_token"
                    If secret IsNot Nothing AndAlso secret <> CStr(client("secret")) Then
                        Fail(x, 401, "invalid_client", "Invalid client secret provided.")
                        Return True
                    End If
                    Dim token = If(form("refresh_token"), "")
                    Dim owner As String = Nothing
                    Dim listed = client("refreshTokens") IsNot Nothing AndAlso client("refreshTokens").Any(Function(t) CStr(t) = token)
                    If Not listed AndAlso Not (refreshTokens.TryGetValue(token, owner) AndAlso owner = clientId) Then
                        Fail(x, 400, "invalid_grant", "The provided refresh token is invalid or has expired.")
                        Return True
                    End If
                    Issue(x, clientId, form("scope"), True)
                Case Else
                    Fail(x, 400, "unsupported_grant_type", $"The grant type '{grant}' is not supported.")
            End Select
            Return True
        End Function

        Private Sub Issue(x As Exchange, clientId As String, scope As String, withRefresh As Boolean)
            Dim access = Guid.NewGuid().ToString("N") & Guid.NewGuid().ToString("N")
            accessTokens(access) = clientId
            Dim answer As New JObject From {{"token_type", "Bearer"}, {"scope", If(scope, "")}, {"expires_in", 3599}, {"ext_expires_in", 3599}, {"access_token", access}}
            If withRefresh Then
                Dim refresh = Guid.NewGuid().ToString("N")
                refreshTokens(refresh) = clientId
                answer("refresh_token") = refresh
            End If
            x.Reply(200, answer)
        End Sub

        Private Shared Sub Fail(x As Exchange, status As Integer, code As String, description As String)
            x.Reply(status, New JObject From {{"error", code}, {"error_description", description}})
        End Sub
    End Class

End Namespace
