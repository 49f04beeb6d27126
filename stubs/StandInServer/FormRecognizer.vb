' Stand-in for Azure Form Recognizer v2.1 (formrecognizer/v2.1/custom/models, .../layout/analyze,
' .../prebuilt/{model}/analyze and the analyzeResults polled from Operation-Location). It reads no
' images: the uploaded document is taken as text. Each line becomes a read line, lines with tabs
' become the cells of a table, and for the prebuilt models "Name: value" lines become fields. The
' first poll answers "running", the next "succeeded". Keys: directory.json "subscriptionKeys".
Imports System.Collections.Concurrent
Imports Newtonsoft.Json.Linq

Namespace StandIn

    Friend Class FormRecognizer
        Inherits Service

        Private Const Root As String = "/formrecognizer/v2.1/"
        Private ReadOnly server As StandInServer
        ' Result id -> (polls so far, result).
        Private ReadOnly results As New ConcurrentDictionary(Of String, Tuple(Of Integer, JObject))

        Friend Sub New(server As StandInServer)
            Me.server = server
        End Sub

        Friend Overrides Function Handle(x As Exchange) As Boolean
            If Not x.Path.StartsWith(Root, StringComparison.OrdinalIgnoreCase) Then Return False
            Dim keys = TryCast(server.ReadData("directory.json"), JObject)?("subscriptionKeys")
            If keys Is Nothing OrElse Not keys.Any(Function(k) CStr(k) = x.Header("Ocp-Apim-Subscription-Key")) Then
                x.Reply(401, New JObject From {{"error", New JObject From {{"code", "401"}, {"message", "Access denied due to invalid subscription key or wrong API endpoint."}}}})
                Return True
            End If
            Dim rest = x.Path.Substring(Root.Length)
            If x.Method = "GET" AndAlso rest = "custom/models" Then
                x.Reply(200, New JObject From {{"summary", New JObject From {{"count", 0}, {"limit", 5000}}}, {"modelList", New JArray()}})
            ElseIf x.Method = "POST" AndAlso rest.EndsWith("/analyze") Then
                Dim model = rest.Substring(0, rest.Length - "/analyze".Length)
                Dim id = Guid.NewGuid().ToString()
                results(id) = Tuple.Create(0, Analyze(model, x.Text))
                x.Reply(202, CType(Nothing, JToken), New Dictionary(Of String, String) From {{"Operation-Location", $"{x.Origin}{Root}{model}/analyzeResults/{id}"}})
            ElseIf x.Method = "GET" AndAlso rest.Contains("/analyzeResults/") Then
                Dim id = rest.Substring(rest.LastIndexOf("/"c) + 1)
                Dim entry As Tuple(Of Integer, JObject) = Nothing
                If Not results.TryGetValue(id, entry) Then
                    x.Reply(404, New JObject From {{"error", New JObject From {{"code", "1003"}, {"message", "Result not found."}}}})
                    Return True
                End If
                results(id) = Tuple.Create(entry.Item1 + 1, entry.Item2)
                Dim now = DateTime.UtcNow.ToString("yyyy-MM-ddTHH:mm:ssZ")
                Dim answer As New JObject From {{"status", If(entry.Item1 = 0, "running", "succeeded")}, {"createdDateTime", now}, {"lastUpdatedDateTime", now}}
                If entry.Item1 > 0 Then answer("analyzeResult") = entry.Item2
                x.Reply(200, answer)
            Else
                Return False
            End If
            Return True
        End Function

        Private Shared Function Analyze(model As String, text As String) As JObject
            Dim lines = text.Replace(vbCrLf, vbLf).Split({vbLf(0)}, StringSplitOptions.None).Where(Function(l) l.Trim().Length > 0).ToList()
            Dim readLines As New JArray()
            Dim cells As New JArray()
            Dim fields As New JObject()
            Dim row = 0, columns = 0
            For i = 0 To lines.Count - 1
                Dim y = 1 + i * 0.25
                Dim box As New JArray(1.0, y, 7.0, y, 7.0, y + 0.2, 1.0, y + 0.2)
                Dim line = lines(i).Trim()
                readLines.Add(New JObject From {{"text", line.Replace(vbTab, " ")}, {"boundingBox", box}})
                If line.Contains(vbTab) Then
                    Dim values = line.Split(vbTab(0))
                    For c = 0 To values.Length - 1
                        cells.Add(New JObject From {{"rowIndex", row}, {"columnIndex", c}, {"text", values(c).Trim()}, {"boundingBox", New JArray(1.0 + c, y, 2.0 + c, y, 2.0 + c, y + 0.2, 1.0 + c, y + 0.2)}})
                    Next
                    columns = Math.Max(columns, values.Length)
                    row += 1
                End If
                Dim colon = line.IndexOf(":"c)
                If model.StartsWith("prebuilt/") AndAlso colon > 0 Then
                    Dim name = line.Substring(0, colon).Replace(" ", "")
                    Dim value = line.Substring(colon + 1).Trim()
                    fields(name) = New JObject From {{"type", "string"}, {"valueString", value}, {"text", value}, {"page", 1}, {"confidence", 1.0}, {"boundingBox", box}}
                End If
            Next
            Dim tables As New JArray()
            If row > 0 Then tables.Add(New JObject From {{"rows", row}, {"columns", columns}, {"cells", cells}})
            Dim result As New JObject From {
                {"version", "2.1.0"},
                {"readResults", New JArray(New JObject From {{"page", 1}, {"angle", 0}, {"width", 8.5}, {"height", 11}, {"unit", "inch"}, {"lines", readLines}})},
                {"pageResults", New JArray(New JObject From {{"page", 1}, {"tables", tables}})}}
            If model.StartsWith("prebuilt/") Then
                result("documentResults") = New JArray(New JObject From {{"docType", model.Replace("/", ":")}, {"pageRange", New JArray(1, 1)}, {"fields", fields}})
            End If
            Return result
        End Function
    End Class

End Namespace
