' Stand-in for an OpenAI-compatible API (OpenAI, Azure OpenAI deployments, Grok, Gemini's OpenAI
' layer and an OptimaGPT server): chat/completions and responses, embeddings, moderations, models and
' OptimaGPT's optima/v1/capabilities and optima/v1/models. No model runs here; answers are computed
' from the request:
' - a chat answer is the sentence (without surrounding quotes) of the system and earlier messages
'   that shares most words with the last user message, else that message repeated; asked for JSON (chat's response_format,
'   the responses layout's text.format) it is wrapped as {"answer": ...};
' - an embedding is the text's words hashed into a normalised vector (shared words, similar vectors);
' - moderation flags the categories whose words (Categories) occur in the input;
' - usage counts a token per 4 characters.
' A key (Authorization: Bearer or api-key) is required; StandInServer.RateLimitNext gives 429s.
Imports System.Text.RegularExpressions
Imports Newtonsoft.Json.Linq

Namespace StandIn

    Friend Class OpenAiApi
        Inherits Service

        Private ReadOnly server As StandInServer
        Private Shared ReadOnly Words As New Regex("[\p{L}\p{N}]+")
        ' Chat models (context size) and the embedding model this server lists.
        Private Shared ReadOnly ChatModels As New Dictionary(Of String, Integer) From {{"gpt-4.1", 1047576}, {"gpt-4o-mini", 128000}}
        Private Const EmbeddingModel As String = "text-embedding-3-small"
        Private Const EmbeddingSize As Integer = 256
        Private Shared ReadOnly Categories As New Dictionary(Of String, String()) From {
            {"violence", {"kill", "murder", "shoot", "stab"}},
            {"hate", {"hate", "vermin"}},
            {"harassment", {"idiot", "stupid", "loser"}},
            {"self-harm", {"suicide"}}}

        Friend Sub New(server As StandInServer)
            Me.server = server
        End Sub

        Friend Overrides Function Handle(x As Exchange) As Boolean
            Dim route = Endpoint(x)
            If route Is Nothing Then Return False
            If x.Bearer.Length = 0 AndAlso x.Header("api-key").Length = 0 Then
                Fail(x, 401, "invalid_api_key", "You didn't provide an API key.")
                Return True
            End If
            If route <> "capabilities" AndAlso route <> "optima-models" AndAlso TakeRateLimit() Then
                x.Reply(429, New JObject From {{"error", New JObject From {{"code", "too_many_requests"}, {"message", "Rate limit reached. Please try again in 1s."}}}},
                        New Dictionary(Of String, String) From {{"Retry-After", "1"}})
                Return True
            End If
            Select Case route
                Case "chat" : Chat(x, CType(x.Json("messages"), JArray), False)
                Case "responses" : Chat(x, If(TryCast(x.Json("input"), JArray), New JArray(New JObject From {{"role", "user"}, {"content", x.Json("input")}})), True)
                Case "embeddings" : Embeddings(x)
                Case "moderations" : Moderations(x)
                Case "models"
                    Dim list As New JArray(ChatModels.Keys.Concat({EmbeddingModel}).Select(Function(m) New JObject From {{"id", m}, {"object", "model"}, {"created", 1700000000}, {"owned_by", "openai"}}))
                    x.Reply(200, New JObject From {{"object", "list"}, {"data", list}})
                Case "capabilities"
                    x.Reply(200, New JObject From {{"canChat", True}, {"canEmbed", True}})
                Case "optima-models"
                    x.Reply(200, New JObject From {
                        {"chat_models", New JArray(ChatModels.Select(Function(m) New JObject From {{"name", m.Key}, {"ctx_max", m.Value}}))},
                        {"embed_models", New JArray(New JObject From {{"name", EmbeddingModel}, {"dimensions", EmbeddingSize}})}})
            End Select
            Return True
        End Function

        ' The route a path names, by its ending, or Nothing.
        Private Shared Function Endpoint(x As Exchange) As String
            Dim p = x.Path.TrimEnd("/"c)
            If x.Method = "GET" Then
                If p.EndsWith("/optima/v1/capabilities") Then Return "capabilities"
                If p.EndsWith("/optima/v1/models") Then Return "optima-models"
                If p.EndsWith("/models") OrElse p.EndsWith("/openai/deployments") Then Return "models"
                Return Nothing
            End If
            If x.Method <> "POST" Then Return Nothing
            If p.EndsWith("/chat/completions") Then Return "chat"
            If p.EndsWith("/responses") Then Return "responses"
            If p.EndsWith("/embeddings") Then Return "embeddings"
            If p.EndsWith("/moderations") Then Return "moderations"
            Return Nothing
        End Function

        Private Function TakeRateLimit() As Boolean
            SyncLock server
                If server.RateLimitNext <= 0 Then Return False
                server.RateLimitNext -= 1
                Return True
            End SyncLock
        End Function

        Private Shared Sub Chat(x As Exchange, messages As JArray, responsesLayout As Boolean)
            If messages Is Nothing OrElse messages.Count = 0 Then
                Fail(x, 400, "invalid_request_error", "'messages' must contain at least one message.")
                Return
            End If
            Dim texts = messages.Select(Function(m) Tuple.Create(CStr(m("role")), ContentText(m("content")))).ToList()
            Dim lastUser = texts.LastOrDefault(Function(t) t.Item1 = "user")
            Dim question = If(lastUser?.Item2, "")
            Dim answer = BestSentence(question, texts.Where(Function(t) t IsNot lastUser).Select(Function(t) t.Item2))
            If answer.Length = 0 Then answer = question
            Dim format = CStr(x.Json.SelectToken(If(responsesLayout, "text.format.type", "response_format.type")))
            If format = "json_object" Then answer = New JObject From {{"answer", answer}}.ToString(Newtonsoft.Json.Formatting.None)
            Dim promptTokens = Tokens(String.Concat(texts.Select(Function(t) t.Item2)))
            Dim completionTokens = Tokens(answer)
            Dim model = If(CStr(x.Json("model")), "")
            If responsesLayout Then
                x.Reply(200, New JObject From {
                    {"id", "resp_" & Guid.NewGuid().ToString("N")}, {"object", "response"}, {"model", model}, {"status", "completed"},
                    {"output", New JArray(New JObject From {{"type", "message"}, {"role", "assistant"}, {"content", New JArray(New JObject From {{"type", "output_text"}, {"text", answer}})}})},
                    {"usage", New JObject From {{"input_tokens", promptTokens}, {"output_tokens", completionTokens}, {"total_tokens", promptTokens + completionTokens}}}})
            Else
                x.Reply(200, New JObject From {
                    {"id", "chatcmpl-" & Guid.NewGuid().ToString("N")}, {"object", "chat.completion"}, {"created", DateTimeOffset.UtcNow.ToUnixTimeSeconds()}, {"model", model},
                    {"choices", New JArray(New JObject From {{"index", 0}, {"message", New JObject From {{"role", "assistant"}, {"content", answer}}}, {"finish_reason", "stop"}})},
                    {"usage", New JObject From {{"prompt_tokens", promptTokens}, {"completion_tokens", completionTokens}, {"total_tokens", promptTokens + completionTokens}}}})
            End If
        End Sub

        ' Text of a message content: a string, or the text parts of an array of parts.
        Private Shared Function ContentText(content As JToken) As String
            If content Is Nothing Then Return ""
            If content.Type = JTokenType.Array Then
                Return String.Join(" ", content.Where(Function(p) p("text") IsNot Nothing).Select(Function(p) CStr(p("text"))))
            End If
            Return CStr(content)
        End Function

        ' The sentence of the texts sharing most words (of 3 letters or more) with the question, or "".
        Private Shared Function BestSentence(question As String, texts As IEnumerable(Of String)) As String
            Dim asked = WordSet(question)
            Dim best = "", bestScore = 0
            For Each t In texts
                For Each sentence In Regex.Split(t, "(?<=[.!?])\s+|\n+")
                    Dim score = WordSet(sentence).Where(Function(w) asked.Contains(w)).Count()
                    If score > bestScore Then
                        best = sentence.Trim().Trim(""""c, "'"c, " "c)
                        bestScore = score
                    End If
                Next
            Next
            Return best
        End Function

        Private Shared Function WordSet(text As String) As HashSet(Of String)
            Return New HashSet(Of String)(Words.Matches(If(text, "")).Cast(Of Match)().Select(Function(m) m.Value.ToLowerInvariant()).Where(Function(w) w.Length >= 3))
        End Function

        Private Shared Function Tokens(text As String) As Integer
            Return (If(text, "").Length + 3) \ 4
        End Function

        Private Shared Sub Embeddings(x As Exchange)
            Dim input = x.Json("input")
            Dim inputs = If(input IsNot Nothing AndAlso input.Type = JTokenType.Array, input.Select(Function(i) CStr(i)).ToList(), New List(Of String) From {CStr(input)})
            If inputs.Any(Function(i) String.IsNullOrEmpty(i)) Then
                Fail(x, 400, "invalid_request_error", "'input' cannot be empty.")
                Return
            End If
            Dim size = EmbeddingSize
            If x.Json("dimensions") IsNot Nothing AndAlso CInt(x.Json("dimensions")) > 0 Then size = CInt(x.Json("dimensions"))
            Dim data As New JArray(inputs.Select(Function(text, i) New JObject From {{"object", "embedding"}, {"index", i}, {"embedding", New JArray(Vector(text, size))}}))
            Dim used = inputs.Sum(Function(i) Tokens(i))
            x.Reply(200, New JObject From {{"object", "list"}, {"data", data}, {"model", If(CStr(x.Json("model")), EmbeddingModel)}, {"usage", New JObject From {{"prompt_tokens", used}, {"total_tokens", used}}}})
        End Sub

        ' Each word adds +1 or -1 at a position given by its FNV-1a hash; the vector is normalised.
        Private Shared Function Vector(text As String, size As Integer) As Double()
            Dim v(size - 1) As Double
            For Each m As Match In Words.Matches(text)
                Dim hash As UInteger = 2166136261UI
                For Each ch In m.Value.ToLowerInvariant()
                    hash = CUInt((CULng(hash Xor AscW(ch)) * 16777619UL) And &HFFFFFFFFUL)
                Next
                v(CInt(hash Mod CUInt(size))) += If((hash >> 31) = 0, 1.0, -1.0)
            Next
            Dim length = Math.Sqrt(v.Sum(Function(d) d * d))
            If length > 0 Then
                For i = 0 To size - 1
                    v(i) = Math.Round(v(i) / length, 6)
                Next
            End If
            Return v
        End Function

        Private Shared Sub Moderations(x As Exchange)
            Dim input = x.Json("input")
            Dim inputs = If(input IsNot Nothing AndAlso input.Type = JTokenType.Array, input.Select(Function(i) CStr(i)).ToList(), New List(Of String) From {CStr(input)})
            Dim results As New JArray()
            For Each item In inputs
                Dim seen = WordSet(item)
                Dim flags As New JObject(), scores As New JObject()
                For Each c In Categories
                    Dim hit = c.Value.Any(Function(w) seen.Contains(w))
                    flags(c.Key) = hit
                    scores(c.Key) = If(hit, 0.9, 0.0001)
                Next
                results.Add(New JObject From {{"flagged", flags.Properties().Any(Function(p) CBool(p.Value))}, {"categories", flags}, {"category_scores", scores}})
            Next
            x.Reply(200, New JObject From {{"id", "modr-" & Guid.NewGuid().ToString("N")}, {"model", "omni-moderation-latest"}, {"results", results}})
        End Sub

        Private Shared Sub Fail(x As Exchange, status As Integer, code As String, message As String)
            x.Reply(status, New JObject From {{"error", New JObject From {{"message", message}, {"type", code}, {"code", code}}}})
        End Sub
    End Class

End Namespace
