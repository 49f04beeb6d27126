' Stand-in for Azure Key Vault's secrets API (/secrets/{name}): PUT sets, GET reads and DELETE
' removes a secret of one store kept in memory for the life of the server. Only the bearer tokens
' that the stand-in's token endpoint issued are accepted.
Imports System.Collections.Concurrent
Imports System.Text.RegularExpressions
Imports Newtonsoft.Json.Linq

Namespace StandIn

    Friend Class KeyVault
        Inherits Service

        Private ReadOnly identity As MicrosoftIdentity
        Private ReadOnly secrets As New ConcurrentDictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        Private Shared ReadOnly SecretName As New Regex("^[0-9a-zA-Z-]{1,127}$")

        Friend Sub New(identity As MicrosoftIdentity)
            Me.identity = identity
        End Sub

        Friend Overrides Function Handle(x As Exchange) As Boolean
            If Not x.Path.StartsWith("/secrets/", StringComparison.OrdinalIgnoreCase) Then Return False
            If Not identity.IsIssued(x.Bearer) Then Return Fail(x, 401, "Unauthorized", "AKV10000: Request is missing a Bearer or PoP token.")
            Dim name = x.Path.Substring("/secrets/".Length).TrimEnd("/"c)
            If Not SecretName.IsMatch(name) Then Return Fail(x, 400, "BadParameter", "The request URI contains an invalid name: " & name)
            Dim id = $"{x.Origin}/secrets/{name}"
            Dim value As String = Nothing
            Select Case x.Method
                Case "PUT"
                    value = CStr(x.Json("value"))
                    If value Is Nothing Then Return Fail(x, 400, "BadParameter", "Property value is required.")
                    secrets(name) = value
                    x.Reply(200, New JObject From {{"value", value}, {"id", $"{id}/{Guid.NewGuid():N}"}, {"attributes", New JObject From {{"enabled", True}}}})
                Case "GET"
                    If Not secrets.TryGetValue(name, value) Then Return Fail(x, 404, "SecretNotFound", $"A secret with (name/id) {name} was not found in this key vault.")
                    x.Reply(200, New JObject From {{"value", value}, {"id", id}, {"attributes", New JObject From {{"enabled", True}}}})
                Case "DELETE"
                    If Not secrets.TryRemove(name, value) Then Return Fail(x, 404, "SecretNotFound", $"A secret with (name/id) {name} was not found in this key vault.")
                    x.Reply(200, New JObject From {{"id", id}, {"deletedDate", DateTimeOffset.UtcNow.ToUnixTimeSeconds()}})
                Case Else
                    Return Fail(x, 405, "MethodNotAllowed", $"{x.Method} is not allowed on a secret.")
            End Select
            Return True
        End Function

        Private Shared Function Fail(x As Exchange, status As Integer, code As String, message As String) As Boolean
            x.Reply(status, New JObject From {{"error", New JObject From {{"code", code}, {"message", message}}}})
            Return True
        End Function
    End Class

End Namespace
