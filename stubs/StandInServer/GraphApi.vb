' Stand-in for Microsoft Graph's users and presence (/v1.0/users/{id or userPrincipalName},
' /v1.0/users/{id}/presence, /v1.0/communications/getPresencesByUserId) over the users of
' directory.json; each user carries its Graph fields plus "availability" and "activity".
' Requests need an access token issued by the token endpoint (MicrosoftIdentity).
Imports Newtonsoft.Json.Linq

Namespace StandIn

    Friend Class GraphApi
        Inherits Service

        Private ReadOnly server As StandInServer
        Private ReadOnly identity As MicrosoftIdentity
        Private Shared ReadOnly PresenceFields As String() = {"availability", "activity"}

        Friend Sub New(server As StandInServer, identity As MicrosoftIdentity)
            Me.server = server
            Me.identity = identity
        End Sub

        Friend Overrides Function Handle(x As Exchange) As Boolean
            If Not x.Path.StartsWith("/v1.0/", StringComparison.OrdinalIgnoreCase) Then Return False
            If Not identity.IsIssued(x.Bearer) Then
                Fail(x, 401, "InvalidAuthenticationToken", "Access token is empty or not valid.")
                Return True
            End If
            Dim parts = x.Path.Substring(6).Split({"/"c}, StringSplitOptions.RemoveEmptyEntries)
            Dim users = If(TryCast(server.ReadData("directory.json"), JObject)?("users"), New JArray()).OfType(Of JObject)().ToList()
            If x.Method = "POST" AndAlso parts.Length = 2 AndAlso parts(0) = "communications" AndAlso parts(1) = "getPresencesByUserId" Then
                Dim ids = If(x.Json("ids"), New JArray()).Select(Function(i) CStr(i)).ToList()
                Dim value As New JArray(users.Where(Function(u) ids.Contains(CStr(u("id")))).Select(Function(u) Presence(u)))
                x.Reply(200, New JObject From {{"value", value}})
                Return True
            End If
            If x.Method <> "GET" OrElse parts.Length < 2 OrElse parts(0) <> "users" OrElse parts.Length > 3 Then Return False
            Dim key = parts(1)
            Dim user = users.FirstOrDefault(Function(u) String.Equals(CStr(u("id")), key, StringComparison.OrdinalIgnoreCase) OrElse
                                                String.Equals(CStr(u("userPrincipalName")), key, StringComparison.OrdinalIgnoreCase))
            If user Is Nothing Then
                Fail(x, 404, "Request_ResourceNotFound", $"Resource '{key}' does not exist or one of its queried reference-property objects are not present.")
                Return True
            End If
            If parts.Length = 3 Then
                If parts(2) <> "presence" Then Return False
                x.Reply(200, Presence(user))
                Return True
            End If
            Dim answer As New JObject From {{"@odata.context", $"{x.Origin}/v1.0/$metadata#users/$entity"}}
            Dim selected = x.Query("$select").Split({","c}, StringSplitOptions.RemoveEmptyEntries).Select(Function(s) s.Trim()).ToList()
            For Each p In user.Properties()
                If PresenceFields.Contains(p.Name) Then Continue For
                If selected.Count = 0 OrElse selected.Contains(p.Name, StringComparer.OrdinalIgnoreCase) Then answer(p.Name) = p.Value
            Next
            x.Reply(200, answer)
            Return True
        End Function

        Private Shared Function Presence(user As JObject) As JObject
            Return New JObject From {{"id", user("id")}, {"availability", If(user("availability"), "PresenceUnknown")}, {"activity", If(user("activity"), "PresenceUnknown")}}
        End Function

        Private Shared Sub Fail(x As Exchange, status As Integer, code As String, message As String)
            x.Reply(status, New JObject From {{"error", New JObject From {{"code", code}, {"message", message}}}})
        End Sub
    End Class

End Namespace
