' Stand-in for the Twitter API v2 (2/users/by, 2/users/{id}/tweets, 2/users/{id}/mentions,
' 2/tweets/search/recent) over tweets.json ({"bearerToken", "users":[{"id","name","username"}],
' "tweets":[{"id","author_id","text","created_at","lang"}]}): newest first, with max_results,
' since_id and pagination_token (the id to continue below). Without "bearerToken" any bearer passes.
Imports Newtonsoft.Json.Linq

Namespace StandIn

    Friend Class TwitterApi
        Inherits Service

        Private ReadOnly server As StandInServer

        Friend Sub New(server As StandInServer)
            Me.server = server
        End Sub

        Friend Overrides Function Handle(x As Exchange) As Boolean
            If x.Method <> "GET" OrElse Not x.Path.StartsWith("/2/", StringComparison.Ordinal) Then Return False
            Dim data = If(TryCast(server.ReadData("tweets.json"), JObject), New JObject())
            Dim expected = CStr(data("bearerToken"))
            If x.Bearer.Length = 0 OrElse (Not String.IsNullOrEmpty(expected) AndAlso x.Bearer <> expected) Then
                x.Reply(401, New JObject From {{"title", "Unauthorized"}, {"type", "about:blank"}, {"status", 401}, {"detail", "Unauthorized"}})
                Return True
            End If
            Dim users = If(data("users"), New JArray()).OfType(Of JObject)().ToList()
            Dim tweets = If(data("tweets"), New JArray()).OfType(Of JObject)().OrderByDescending(Function(t) Long.Parse(CStr(t("id")))).ToList()
            Dim parts = x.Path.Substring(3).Split({"/"c}, StringSplitOptions.RemoveEmptyEntries)
            If parts.Length = 2 AndAlso parts(0) = "users" AndAlso parts(1) = "by" Then
                Dim names = x.Query("usernames").Split({","c}, StringSplitOptions.RemoveEmptyEntries).Select(Function(n) n.Trim()).ToList()
                Dim found = users.Where(Function(u) names.Contains(CStr(u("username")), StringComparer.OrdinalIgnoreCase)).ToList()
                Dim answer As New JObject()
                If found.Count > 0 Then answer("data") = New JArray(found)
                Dim missing = names.Where(Function(n) Not found.Any(Function(u) String.Equals(CStr(u("username")), n, StringComparison.OrdinalIgnoreCase))).ToList()
                If missing.Count > 0 Then
                    answer("errors") = New JArray(missing.Select(Function(n) New JObject From {{"value", n}, {"detail", $"Could not find user with usernames: [{n}]."}, {"title", "Not Found Error"}}))
                End If
                x.Reply(200, answer)
                Return True
            End If
            Dim selected As IEnumerable(Of JObject)
            If parts.Length = 3 AndAlso parts(0) = "users" AndAlso (parts(2) = "tweets" OrElse parts(2) = "mentions") Then
                Dim user = users.FirstOrDefault(Function(u) CStr(u("id")) = parts(1))
                If user Is Nothing Then
                    x.Reply(200, New JObject From {{"errors", New JArray(New JObject From {{"value", parts(1)}, {"detail", $"Could not find user with id: [{parts(1)}]."}, {"title", "Not Found Error"}})}})
                    Return True
                End If
                If parts(2) = "tweets" Then
                    selected = tweets.Where(Function(t) CStr(t("author_id")) = parts(1))
                Else
                    Dim mention = "@" & CStr(user("username"))
                    selected = tweets.Where(Function(t) CStr(t("text")).IndexOf(mention, StringComparison.OrdinalIgnoreCase) >= 0)
                End If
            ElseIf parts.Length = 3 AndAlso parts(0) = "tweets" AndAlso parts(1) = "search" AndAlso parts(2) = "recent" Then
                ' Operators ("-is:retweet", "lang:en") are not applied; every other word must occur.
                Dim terms = x.Query("query").Split({" "c}, StringSplitOptions.RemoveEmptyEntries).Where(Function(w) Not w.StartsWith("-") AndAlso Not w.Contains(":")).ToList()
                selected = tweets.Where(Function(t) terms.All(Function(w) CStr(t("text")).IndexOf(w, StringComparison.OrdinalIgnoreCase) >= 0))
            Else
                Return False
            End If
            Dim sinceId = x.Query("since_id"), pageToken = x.Query("pagination_token")
            If sinceId.Length > 0 Then selected = selected.Where(Function(t) Long.Parse(CStr(t("id"))) > Long.Parse(sinceId))
            If pageToken.Length > 0 Then selected = selected.Where(Function(t) Long.Parse(CStr(t("id"))) < Long.Parse(pageToken))
            Dim max = 10
            Integer.TryParse(x.Query("max_results"), max)
            Dim all = selected.ToList()
            Dim page = all.Take(Math.Max(max, 1)).ToList()
            Dim meta As New JObject From {{"result_count", page.Count}}
            Dim result As New JObject()
            If page.Count > 0 Then
                meta("newest_id") = page.First()("id")
                meta("oldest_id") = page.Last()("id")
                If all.Count > page.Count Then meta("next_token") = page.Last()("id")
                result("data") = New JArray(page)
                Dim authors = page.Select(Function(t) CStr(t("author_id"))).Distinct().ToList()
                result("includes") = New JObject From {{"users", New JArray(users.Where(Function(u) authors.Contains(CStr(u("id")))))}}
            End If
            result("meta") = meta
            x.Reply(200, result)
            Return True
        End Function
    End Class

End Namespace
