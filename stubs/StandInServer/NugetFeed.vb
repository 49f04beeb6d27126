' Stand-in for a NuGet v3 feed: the service index (v3/index.json) naming the search service, and the
' search (v3/search?q=&skip=&take=&prerelease=) over packages.json, a list of search-result entries
' ({"id","version","description","totalDownloads","versions":[{"version","downloads"}],"packageTypes"}).
' Matching is on id, description and tags, case-insensitive, most downloaded first.
Imports Newtonsoft.Json.Linq

Namespace StandIn

    Friend Class NugetFeed
        Inherits Service

        Private ReadOnly server As StandInServer

        Friend Sub New(server As StandInServer)
            Me.server = server
        End Sub

        Friend Overrides Function Handle(x As Exchange) As Boolean
            If x.Method <> "GET" Then Return False
            If x.Path = "/v3/index.json" Then
                x.Reply(200, New JObject From {
                    {"version", "3.0.0"},
                    {"resources", New JArray(New JObject From {{"@id", $"{x.Origin}/v3/search"}, {"@type", "SearchQueryService"}, {"comment", "Query endpoint of the NuGet Search service"}})}})
                Return True
            End If
            If x.Path <> "/v3/search" Then Return False
            Dim q = x.Query("q").Trim()
            Dim prerelease = String.Equals(x.Query("prerelease"), "true", StringComparison.OrdinalIgnoreCase)
            Dim skip = 0, take = 20
            Integer.TryParse(x.Query("skip"), skip)
            If x.Query("take").Length > 0 Then Integer.TryParse(x.Query("take"), take)
            Dim packages = If(server.ReadData("packages.json"), New JArray()).OfType(Of JObject)()
            Dim matches = packages.Where(Function(p) (prerelease OrElse Not CStr(p("version")).Contains("-")) AndAlso
                                             (q.Length = 0 OrElse {CStr(p("id")), CStr(p("description")), String.Join(" ", If(p("tags"), New JArray()).Select(Function(t) CStr(t)))}.Any(Function(s) s IsNot Nothing AndAlso s.IndexOf(q, StringComparison.OrdinalIgnoreCase) >= 0))).
                                   OrderByDescending(Function(p) CLng(If(p("totalDownloads"), 0))).ToList()
            x.Reply(200, New JObject From {{"totalHits", matches.Count}, {"data", New JArray(matches.Skip(skip).Take(take))}})
            Return True
        End Function
    End Class

End Namespace
