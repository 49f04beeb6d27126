' Sends requests to OpenAI-style AI services for chat completions, completions with an attached
' image or PDF, embeddings, moderation and model listing, and changes request shapes and auth
' headers by Provider.Provider. Conversation history and retrieved context live in the cache
' object given to the constructor, and every cache call passes ConversationId.
' AddContextToConversation feeds context into that cache, and Completion reads the cache to build
' its message list and stores the new exchange after a reply. Each POST is built by CreateRestPOST
' and sent inside a retry loop that sleeps on rate-limit or server-error codes.
' ExtractErrorMessage fills strLastError and strLastErrorCode, which callers read back through
' LastError. Set Provider, ConversationId, Prompt and the other properties before reading a result
' property, because the getters consume them and several getters rewrite them.
Imports System.Text
Imports Chilkat

Public Class clsHttpOpenAI

    ''' <summary>
    ''' Set by ExtractErrorMessage from the error.code or code member of a failed response, or
    ''' forced to too_many_requests when the message text mentions overloading or retrying. The
    ''' retry loops switch on its lower-cased value to decide between waiting and giving up. Only
    ''' the two completion getters clear it at their start.
    ''' </summary>
    Private strLastErrorCode As String = ""
    ''' <summary>
    ''' Holds the most recent failure text from any member. The completion getters clear it first,
    ''' but ClearContext, IsModerated, GetModels and GetEmbeddings only overwrite it, so after those
    ''' calls it can still hold text from an earlier failure.
    ''' </summary>
    Private strLastError As String = ""
    ''' <summary>
    ''' Filled from the usage block of the last parsed reply. The completion getters zero the prompt
    ''' and completion counters before sending, while GetEmbeddings overwrites only the prompt and
    ''' total counters, and only when the reply carries them.
    ''' </summary>
    Private intUsedPromptTokens As Integer
    Private intUsedCompletionTokens As Integer
    ''' <summary>
    ''' Read only by Completion, to decide when to prune the cached conversation;
    ''' LastUsageTotalTokens does not return it.
    ''' </summary>
    Private intUsedTotalTokens As Integer
    ''' <summary>
    ''' This is the fraction of Provider.Model.MaxTokens at which Completion prunes the cache. With
    ''' MaxTokens 8000 the threshold is 5600, so a reply whose usage.total_tokens is 5600 or more
    ''' triggers Cache.PruneOldest for the current conversation.
    ''' </summary>
    Private dblPrunePercentage As Double = 0.7
    ''' <summary>
    ''' Supplied by the constructor and never replaced. Every history and context read or write goes
    ''' through it, with ConversationId passed on each call.
    ''' </summary>
    Private ReadOnly Cache As clsHttpOpenAIConversationsCache
#Region "Properties..."

    Public Property Provider As clsSettingAIProvider
    ''' <summary>
    ''' Selects the cached conversation for every Cache call and also names the debug log file
    ''' written by WriteDebug; an empty id is passed to the cache as it is.
    ''' </summary>
    Public Property ConversationId As String = ""
    ''' <summary>
    ''' When true, both completion getters add an output instruction to SystemPrompt. They also
    ''' request a json_object response format, but only when Provider.SupportsJsonResponse is set.
    ''' </summary>
    Public Property JsonResponse As Boolean
    Public Property Temperature As Double
    Public Property SystemPrompt As String = ""
    ''' <summary>
    ''' Input for AddContextToConversation. It can be a JSON array of items with Title, Text, Tokens
    ''' and Similarity members, a single JSON object with Title, Text and Tokens, or plain text.
    ''' </summary>
    Public Property ContextToAdd As String = ""
    ''' <summary>
    ''' Rewritten in place by both completion getters (blank lines collapsed, whitespace and line
    ''' endings normalized), so reading it afterwards gives the cleaned text. IsModerated reads it
    ''' as it stands at that moment.
    ''' </summary>
    Public Property Prompt As String = ""
    ''' <summary>
    ''' Holds a URL or the path of a png, gif, jpg, jpeg, webp or pdf file for CompletionWithFile.
    ''' For an image read from disk, that getter replaces this value with a base64 data URL.
    ''' </summary>
    Public Property PromptFile As String = ""
    ''' <summary>
    ''' Passed to the cache with every added entry. When it is 0 or less, Completion does not store
    ''' the new exchange at all.
    ''' </summary>
    Public Property MaxPreviousChatLines As Integer = 100 '(default 100 lines)
    ''' <summary>
    ''' Caps every retry loop together with the fixed limit of 5: a loop stops once its failure
    ''' count exceeds either one. A value of 3 therefore allows up to four requests, and a value of
    ''' 10 still allows only six.
    ''' </summary>
    Public Property RateLimitRetries As Integer = 3
    ''' <summary>
    ''' GetEmbeddings replaces this with a new empty list once the input survives cleaning, then
    ''' fills it with the parsed vector values. It stays empty when that request fails.
    ''' </summary>
    Public Property LastEmbeddingVectors As List(Of Double)

#End Region
    ''' <summary>
    ''' The literal holds three double-quote characters. Completion wraps each cached context
    ''' article in it, so the articles stay apart inside one combined user message.
    ''' </summary>
    Private ReadOnly ArticleDelimiter As String = """"""""

    ''' <summary>
    ''' Nearly every member dereferences both the cache and the provider, so both must be set here
    ''' before any request is made.
    ''' </summary>
    Public Sub New(ThisCache As clsHttpOpenAIConversationsCache, ForProvider As clsSettingAIProvider)
        Cache = ThisCache
        Provider = ForProvider
    End Sub

    ''' <summary>
    ''' Returns whatever integer the cache's ClearContext gives for the current ConversationId, or 0
    ''' after recording the exception text. Err.Description is the Visual Basic runtime's message
    ''' for the caught exception.
    ''' </summary>
    Public Function ClearContext() As Integer
        Try
            Return Cache.ClearContext(ConversationId, False)
        Catch ex As Exception
            strLastError = Err.Description
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' This lookup and LastResponse below ask the cache about the current conversation. Each turns
    ''' any exception into an empty string without touching LastError.
    ''' </summary>
    Public ReadOnly Property LastQuestion As String
        Get
            Try
                Return Cache.GetLastUserTextForSearch(ConversationId)
            Catch ex As Exception
                Return ""
            End Try
        End Get
    End Property

    Public ReadOnly Property LastResponse As String
        Get
            Try
                Return Cache.GetLastResponseForSearch(ConversationId)
            Catch ex As Exception
                Return ""
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Returns how many items the cache accepted: 0 when ContextToAdd is empty or nothing was
    ''' added, and -1 after an exception. Required, MaxPreviousChatLines and the model's MaxTokens
    ''' are passed unchanged to every Cache.AddContext call.
    ''' </summary>
    Public Function AddContextToConversation(Optional Required As Boolean = False) As Integer
        Try
            If String.IsNullOrEmpty(ContextToAdd) Then
                Return 0
            End If
            Dim intReturn As Integer
            If ContextToAdd.IsJson Then
                Dim objJson As Chilkat.JsonObject
                Dim strContext As String
                ' Only a leading '[' selects the array form. Any other valid JSON is loaded as a
                ' single object, and if that load fails nothing is added and 0 is returned.
                If ContextToAdd.StartsWith("[") Then
                    'a json array of one or more items
                    Dim ja As New Chilkat.JsonArray
                    If ja.Load(ContextToAdd) AndAlso ja.Size > 0 Then
                        ' Item 0 is checked first. When its text holds the %stop% marker and its
                        ' Similarity is above 0.75, no item at all is added. For example,
                        ' Similarity 0.8 with %stop% returns 0, while 0.7 with %stop% still adds
                        ' the other items and skips only the marked one.
                        objJson = ja.ObjectAt(0)
                        strContext = objJson.StringOf("Text")
                        Dim dblSimilarity As Double = objJson.StringOf("Similarity").DblFromString()
                        Dim blnEnough As Boolean
                        If strContext.ContainsCaseInsensitive("%stop%") And dblSimilarity > 0.75 Then
                            blnEnough = True
                        End If
                        If blnEnough = False Then
                            ' Items are added from the last to the first, so item 0 reaches the
                            ' cache last. Any item whose text contains %stop% is skipped, and
                            ' intReturn counts only the items the cache accepted.
                            For intCtr As Integer = ja.Size - 1 To 0 Step -1
                                objJson = ja.ObjectAt(intCtr)
                                Dim strTitle As String = objJson.StringOf("Title")
                                strContext = objJson.StringOf("Text")
                                Dim intTokens As Integer = objJson.IntOf("Tokens")
                                'NOTE: we dont Emit the Json because we dont want the titles of the articles in the messages sent to OPenAI bot
                                If strContext.ContainsCaseInsensitive("%stop%") = False Then
                                    If Cache.AddContext(ConversationId, strTitle, strContext, intTokens, MaxPreviousChatLines, Provider.Model.MaxTokens, Required) Then
                                        intReturn += 1
                                    End If
                                End If
                            Next
                        End If
                    End If
                Else
                    'a json object containing single item
                    objJson = New Chilkat.JsonObject
                    If objJson.Load(ContextToAdd) Then
                        Dim strTitle As String = objJson.StringOf("Title")
                        strContext = objJson.StringOf("Text")
                        Dim intTokens As Integer = objJson.IntOf("Tokens")
                        'NOTE: we dont Emit the Json because we dont want the titles of the articles in the messages sent to OPenAI bot
                        If strContext.ContainsCaseInsensitive("%stop%") = False Then
                            If Cache.AddContext(ConversationId, strTitle, strContext, intTokens, MaxPreviousChatLines, Provider.Model.MaxTokens, Required) Then
                                intReturn = 1
                            End If
                        End If
                    End If
                End If
            Else
                'not json, just plain text
                ContextToAdd = ContextToAdd.TruncateWithElipses(25000)
                ' ContextToAdd has just been cut to the 25000 limit and keeps that shorter value.
                ' Tokens are estimated as one per three characters using integer division, so 9001
                ' characters count as 3000 tokens.
                Dim intTokens As Integer = ContextToAdd.Length \ 3
                ' The title comes from an MD5Hash of the text in square brackets, so identical
                ' plain text always gets the same title.
                Dim strTitle As String = $"[{ContextToAdd.MD5Hash("")}]"
                If Cache.AddContext(ConversationId, strTitle, ContextToAdd, intTokens, MaxPreviousChatLines, Provider.Model.MaxTokens, Required) Then
                    intReturn = 1
                End If
            End If
            Return intReturn
        Catch ex As Exception
            strLastError = Err.Description
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Returns an empty string when the prompt passes or when the check itself fails; otherwise it
    ''' returns a summary such as "Flagged: Hate Violence". Callers treat any non-empty result as a
    ''' refusal. Email addresses and URLs are blanked out before the text is sent, and a prompt made
    ''' only of them is not checked at all.
    ''' </summary>
    Public ReadOnly Property IsModerated As String
        Get
            Try
                'if not flagged as a violation then returns empty string (""),
                'else returns the reasons why it was flagged

                'check that prompt does not contain email address or URL's
                Dim strText As String = Prompt
                'check for emails
                Dim lstEmailAddresses As List(Of String) = strText.ExtractEmailAddressesToList(True)
                For Each strEmail As String In lstEmailAddresses
                    strText = strText.ReplaceCaseInsensitive(strEmail, " ")
                Next
                'check for URLs
                lstEmailAddresses = strText.ExtractURLSToList()
                ' The email list variable is reused here to hold the URLs. Each address or URL
                ' found is replaced case-insensitively with a space, and TrimInside is applied to
                ' what remains before the emptiness test.
                For Each strURL As String In lstEmailAddresses
                    strText = strText.ReplaceCaseInsensitive(strURL, " ")
                Next

                strText = strText.TrimInside()
                If strText.Length = 0 Then
                    'text was just URL's or emails - simply return blank to allow other functionality to continue
                    Return ""
                End If

                Dim builder As New Text.StringBuilder
                Dim blnSuccess As Boolean
                Dim blnUnsuccessful As Boolean
                Dim blnShouldRetry As Boolean
                Dim intRetryMinutes As Integer
                Dim intRateLimitHitCount As Integer
                Dim json As New Chilkat.JsonObject()
                ' The body carries only the input member. It is built once and emitted again on
                ' each retry.
                json.AddStringAt(-1, "input", strText)
                ' Each pass builds a fresh request. Any 2xx reply ends the loop, whether or not it
                ' parses, and a failure status retries only for too_many_requests or
                ' internal_server_error. With RateLimitRetries 3 and no Retry-After, the waits are
                ' 15, 25, 35 and 45 seconds, and the loop ends after the fourth failure, so a
                ' sleep also follows the last attempt.
                Do
                    Dim rest As clsHttpRest = CreateRestPOST(Provider.ModerationsEndPoint)
                    rest.PostBody = json.Emit()
                    Dim strResponse As String = rest.SendRequest()
                    If rest.LastStatusSuccess Then
                        If strResponse.Length > 0 Then
                            If strResponse.IsJson Then
                                Dim objJson As New Chilkat.JsonObject()
                                If objJson.Load(strResponse) Then
                                    blnSuccess = True
                                    ' Every category flag is read whether or not
                                    ' results[0].flagged is true, so a true category on its own
                                    ' still gives a non-empty result. Only the first result is
                                    ' inspected, and a reply without results is handled as an
                                    ' error body.
                                    If objJson.HasMember("results") Then
                                        If objJson.BoolOf("results[0].flagged") Then
                                            builder.Append("Flagged:")
                                        End If
                                        If objJson.BoolOf("results[0].categories.sexual") Then
                                            builder.Append(" Sexual")
                                        End If
                                        If objJson.BoolOf("results[0].categories.hate") Then
                                            builder.Append(" Hate")
                                        End If
                                        If objJson.BoolOf("results[0].categories.harassment") Then
                                            builder.Append(" Harassment")
                                        End If
                                        If objJson.BoolOf("results[0].categories.self-harm") Then
                                            builder.Append(" Self-harm")
                                        End If
                                        If objJson.BoolOf("results[0].categories.sexual/minors") Then
                                            builder.Append(" Sexual/minors")
                                        End If
                                        If objJson.BoolOf("results[0].categories.hate/threatening") Then
                                            builder.Append(" Hate/threatening")
                                        End If
                                        If objJson.BoolOf("results[0].categories.violence/graphic") Then
                                            builder.Append(" Violence/graphic")
                                        End If
                                        If objJson.BoolOf("results[0].categories.self-harm/intent") Then
                                            builder.Append(" Self-harm/intent")
                                        End If
                                        If objJson.BoolOf("results[0].categories.harassment/threatening") Then
                                            builder.Append(" Harassment/threatening")
                                        End If
                                        If objJson.BoolOf("results[0].categories.violence") Then
                                            builder.Append(" Violence")
                                        End If
                                    Else
                                        ExtractErrorMessage(strResponse)
                                        blnUnsuccessful = True
                                    End If
                                Else
                                    strLastError = "Invalid response"
                                    blnUnsuccessful = True
                                End If
                            Else
                                strLastError = strResponse
                                blnUnsuccessful = True
                            End If
                        Else
                            strLastError = rest.LastError
                            blnUnsuccessful = True
                        End If
                    Else
                        'some other error occurred
                        ExtractErrorMessage(strResponse)
                        Select Case strLastErrorCode.ToLower
                            Case "quota_exceeded"
                                'quota has been exceeded. No point retrying
                                blnShouldRetry = False
                            Case "too_many_requests", "internal_server_error"
                                'try again
                                blnShouldRetry = True
                                ' The Retry-After value comes through clsHttpRest's default member
                                ' and is used as seconds, because the sleep below multiplies it by
                                ' 1000. A value of 0 falls back to 15.
                                intRetryMinutes = rest("Retry-After").IntFromString()
                                If intRetryMinutes = 0 Then
                                    intRetryMinutes = 15 'default when not present in Http Response
                                End If
                            Case Else
                                'unknown error
                                blnShouldRetry = False
                        End Select
                        If blnShouldRetry Then
                            Dim intWait As Integer = intRetryMinutes
                            If intRateLimitHitCount > 0 Then
                                intWait += (10 * intRateLimitHitCount) '(+10 seconds because each time we hit a rate limit it looks like the minute gets reset)
                            End If
                            Threading.Thread.Sleep(intWait * 1000)
                        End If
                        ' The failure count rises even when no retry is planned; the loop ends
                        ' anyway in that case because blnShouldRetry is false.
                        intRateLimitHitCount += 1
                    End If
                Loop Until blnSuccess = True _
                    Or blnUnsuccessful = True _
                    Or blnShouldRetry = False _
                    Or intRateLimitHitCount > RateLimitRetries _
                    Or intRateLimitHitCount > 5 'Hard limit of 5 regardless of value set in properties

                Return builder.ToString()
            Catch ex As Exception
                strLastError = Err.Description
                Return ""
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Builds its own GET request instead of calling CreateRestPOST, so no idle timeout is set here
    ''' and there is no retry loop. Returns the sorted ids of models whose owned_by is openai,
    ''' openai-internal, xai or google. Returns Nothing when a 2xx reply cannot be read, and an
    ''' empty list when the HTTP status is a failure, because that branch records the error without
    ''' marking the call unsuccessful.
    ''' </summary>
    Public ReadOnly Property GetModels As List(Of String)
        Get
            Try
                Dim blnUnsuccessful As Boolean
                Dim rest As New clsHttpRest
                rest.Verb = "GET"
                rest.ContentType = "application/json" 'NOTE: does NOT have "; charset=UTF-8" on end
                'set the AuthorizationToken property to the secret key.
                'Alternately, this code could have been rest.Addheader("Authorization",Bearer token-value")
                'NOTE: With OpenAI, the expected heading is "Authorization: Bearer token" whereas AzureOpenAI requires "api-key: token" 
                If Provider.Provider = AIProviderType.Azure Then
                    rest.Addheader("api-key", Provider.Authorization)
                Else
                    rest.AuthorizationToken = Provider.Authorization
                End If
                rest.URL = Provider.ModelsEndPoint 'typically "https://api.openai.com/v1/models" OR for AzureOpenAI "https://<resource-name>.openai.azure.com/openai/deployments?api-version=<api>"
                Dim strResponse As String = rest.SendRequest()
                Dim lst As New List(Of String)
                If rest.LastStatusSuccess Then
                    If strResponse.Length > 0 Then
                        If strResponse.IsJson Then
                            Dim objJson As New Chilkat.JsonObject()
                            If objJson.Load(strResponse) Then
                                ' A reply without a data member is read as an error body; an empty
                                ' data array yields an empty list.
                                If objJson.HasMember("data") Then
                                    Dim jsonArray As Chilkat.JsonArray = objJson.ArrayOf("data")
                                    If jsonArray.Size > 0 Then
                                        For intCtr As Integer = 0 To jsonArray.Size - 1
                                            Dim objModel As Chilkat.JsonObject = jsonArray.ObjectAt(intCtr)
                                            Dim strOwnedBy As String = objModel.StringOf("owned_by")
                                            If strOwnedBy = "openai" Or strOwnedBy = "openai-internal" Or strOwnedBy = "xai" Or strOwnedBy = "google" Then
                                                lst.Add(objModel.StringOf("id"))
                                            End If
                                        Next
                                    End If
                                Else
                                    ExtractErrorMessage(strResponse)
                                    blnUnsuccessful = True
                                End If
                            Else
                                strLastError = "Invalid response"
                                blnUnsuccessful = True
                            End If
                        Else
                            strLastError = strResponse
                            blnUnsuccessful = True
                        End If
                    Else
                        strLastError = rest.LastError
                        blnUnsuccessful = True
                    End If
                Else
                    ExtractErrorMessage(strResponse)
                End If
                If blnUnsuccessful = False Then
                    lst.Sort()
                    Return lst
                Else
                    Return Nothing
                End If
            Catch ex As Exception
                strLastError = Err.Description
                Return Nothing
            End Try
        End Get
    End Property

    ''' <summary>
    ''' A default indexed property: instance(text) returns the embedding as comma-separated numbers
    ''' and refills LastEmbeddingVectors with the same values as Doubles. The Prompt parameter hides
    ''' the Prompt property, so the cleaning below changes only the local copy. Returns Nothing for
    ''' text that is empty after cleaning, for an empty vector, and after an exception; after a
    ''' failed request it returns the empty builder text.
    ''' </summary>
    Default Public ReadOnly Property GetEmbeddings(Prompt As String, Optional EMessage As clsMessage = Nothing) As String
        Get
            Try
                'This can be used for similarity and classification
                'NOTE: On error issues, we can optionally retry after x minutes
                'https://platform.openai.com/docs/api-reference/embeddings/create
                'https://learn.microsoft.com/en-us/azure/ai-services/openai/reference#embeddings

                Prompt = Prompt.RemoveRepeatedBlankLines().Trim()
                Prompt = Prompt.NormalizeWhiteSpace
                Prompt = Prompt.NormalizeLineEndingsLf()
                ' The length cap from Provider.EmbeddingsMaxTextLength is applied before the
                ' %stop% marker is removed, so the marker counts toward the limit.
                Prompt = Prompt.Truncate(Provider.EmbeddingsMaxTextLength)
                Prompt = Prompt.ReplaceCaseInsensitive("%stop%", "")
                If Prompt.Length = 0 Then
                    Return Nothing
                End If
                Dim json As New Chilkat.JsonObject()
                json.AddStringAt(-1, "input", Prompt)
                ' The body fields depend on the provider. OpenAI gets the model, plus dimensions
                ' only for model names containing "-3-" with a positive EmbeddingsSize. Gemini
                ' gets only the model. Azure never names a model and adds dimensions only when
                ' they are positive. Grok always sends dimensions, even 0. Any other provider
                ' sends the input alone.
                Select Case Provider.Provider
                    Case AIProviderType.OpenAI
                        json.AddStringAt(-1, "model", Provider.EmbeddingsModel)
                        If Provider.EmbeddingsModel.Contains("-3-") And Provider.EmbeddingsSize > 0 Then
                            json.AddIntAt(-1, "dimensions", Provider.EmbeddingsSize)
                        End If
                    Case AIProviderType.Gemini
                        json.AddStringAt(-1, "model", Provider.EmbeddingsModel)
                    Case AIProviderType.Azure
                        If Provider.EmbeddingsSize > 0 Then
                            json.AddIntAt(-1, "dimensions", Provider.EmbeddingsSize)
                        End If
                    Case AIProviderType.Grok
                        json.AddIntAt(-1, "dimensions", Provider.EmbeddingsSize)
                        'NOTE: only these models are supported by grok: 
                        'Embeddings always return float values
                        'grok-embedding-small-beta	v1-multimodal.1 - 2-v1	1024	8192
                        'grok-embedding-large-beta	v1-multimodal.1 - 2-v1	2048	8192
                        'grok-embedding-small	v1-multimodal.1 - 2-v1	1024	8192
                        'grok-embedding-large	v1-multimodal.1 - 2-v1	2048	8192
                End Select

                Dim builder As New Text.StringBuilder
                Dim blnSuccess As Boolean
                Dim blnUnsuccessful As Boolean
                Dim blnShouldRetry As Boolean
                ' This starting value is never used for a wait: only the retry branch sleeps, and
                ' that branch always reads Retry-After first and falls back to 15.
                Dim intRetryMinutes As Integer = 30
                Dim intRateLimitHitCount As Integer
                LastEmbeddingVectors = New List(Of Double)
                Do
                    Dim rest As clsHttpRest = CreateRestPOST(Provider.EmbeddingsEndPoint)
                    rest.PostBody = json.Emit()
                    Dim strResponse As String = rest.SendRequest()
                    If rest.LastStatusSuccess Then
                        If strResponse.Length > 0 Then
                            If strResponse.IsJson Then
                                Dim objJson As New Chilkat.JsonObject()
                                If objJson.Load(strResponse) Then
                                    blnSuccess = True
                                    If objJson.HasMember("usage.prompt_tokens") Then
                                        intUsedPromptTokens = objJson.IntOf("usage.prompt_tokens")
                                    End If
                                    If objJson.HasMember("usage.total_tokens") Then
                                        intUsedTotalTokens = objJson.IntOf("usage.total_tokens")
                                    End If
                                    If objJson.HasMember("data") Then
                                        Dim ja As Chilkat.JsonArray
                                        ' JsonTypeOf returns 4 for an array. A data array gives
                                        ' the vector at data[0].embedding, and a data object that
                                        ' holds embedding directly is also accepted.
                                        If objJson.JsonTypeOf("data") = 4 Then 'IS an array
                                            ja = objJson.ArrayOf("data[0].embedding")
                                        Else
                                            ja = objJson.ArrayOf("data.embedding")
                                        End If
                                        If ja.Size > 0 Then
                                            ' Each value is kept as its JSON text for the returned
                                            ' string and also parsed with the invariant culture
                                            ' for the list. A reply of [0.25,-1.5] therefore gives
                                            ' "0.25,-1.5" and the Doubles 0.25 and -1.5, whatever
                                            ' the machine's decimal separator.
                                            For intCtr As Integer = 0 To ja.Size - 1
                                                If builder.Length > 0 Then
                                                    builder.Append(",")
                                                End If
                                                Dim strVector As String = ja.StringAt(intCtr)
                                                builder.Append(strVector)
                                                LastEmbeddingVectors.Add(Double.Parse(strVector, System.Globalization.CultureInfo.InvariantCulture))
                                            Next
                                        Else
                                            ' An empty vector returns Nothing at once and leaves
                                            ' LastEmbeddingVectors empty.
                                            Return Nothing
                                        End If
                                    Else
                                        ExtractErrorMessage(strResponse)
                                        blnUnsuccessful = True
                                    End If
                                Else
                                    strLastError = "Invalid response"
                                    blnUnsuccessful = True
                                End If
                            Else
                                strLastError = strResponse
                                blnUnsuccessful = True
                            End If
                        Else
                            strLastError = rest.LastError
                            ' A 2xx reply with an empty body ends the loop with "No response" when
                            ' clsHttpRest reports no error text of its own.
                            If strLastError.Length = 0 Then
                                strLastError = "No response"
                            End If
                            blnUnsuccessful = True
                        End If
                    Else
#Region "Handle Success=False..."
                        ExtractErrorMessage(strResponse)
                        ' When the body yields no message, the text falls back to "No response"
                        ' here, whereas the completion getters fall back to the transport error
                        ' from clsHttpRest.
                        If strLastError.Length = 0 Then
                            strLastError = "No response"
                        End If
                        Select Case strLastErrorCode.ToLower
                            Case "quota_exceeded"
                                'quota has been exceeded. No point retrying
                                blnShouldRetry = False
                            Case "too_many_requests", "internal_server_error"
                                'try again
                                blnShouldRetry = True
                                intRetryMinutes = rest("Retry-After").IntFromString()
                                If intRetryMinutes = 0 Then
                                    intRetryMinutes = 15 'default when not present in Http Response
                                End If
                            Case Else
                                'unknown error
                                blnShouldRetry = False
                        End Select
#End Region
                        If blnShouldRetry Then
                            Dim intWait As Integer = intRetryMinutes
                            If intRateLimitHitCount > 0 Then
                                intWait += (10 * intRateLimitHitCount) '(+10 seconds because each time we hit a rate limit it looks like the minute gets reset)
                            End If
                            ' The optional EMessage receives a log line before each wait, so long
                            ' sleeps show up in the caller's log. Nothing is logged when it is
                            ' Nothing.
                            If EMessage IsNot Nothing Then
                                EMessage.AddLog($"{Provider.ProviderName} {strLastErrorCode}. Will wait and retry after {intWait} seconds", False, False)
                            End If
                            Threading.Thread.Sleep(intWait * 1000)
                        End If
                        intRateLimitHitCount += 1
                    End If
                Loop Until blnSuccess = True _
                    Or blnUnsuccessful = True _
                    Or blnShouldRetry = False _
                    Or intRateLimitHitCount > RateLimitRetries _
                    Or intRateLimitHitCount > 5 'Hard limit of 5 regardless of value set in properties

                Return builder.ToString()
            Catch ex As Exception
                strLastError = Err.Description
                Return Nothing
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Sends Prompt together with one image or PDF and returns the reply text, or an empty string
    ''' on failure with LastError set. A missing file, an unsupported extension or a moderation
    ''' refusal comes back as readable message text instead of an empty string. PDFs go to
    ''' Provider.ResponsesEndpoint in the input/input_file layout, and images and URLs go to
    ''' Provider.CompletionEndpoint as image_url parts. The conversation cache is neither read nor
    ''' written.
    ''' </summary>
    Public ReadOnly Property CompletionWithFile(Optional EMessage As clsMessage = Nothing, Optional WriteDebugLog As Boolean = False) As String
        Get
            Try
                'NOTE: On error issues, we can optionally retry after x minutes
                'https://platform.openai.com/docs/api-reference/chat/create
                'NOTE: if we want to optionally check for the function code, then check msg.Parameter "FunctionCode_Error=JSON Could not be recognized as a function call array

                strLastError = ""
                strLastErrorCode = ""
                intUsedCompletionTokens = 0
                intUsedPromptTokens = 0
                Dim strBase64PDF As String = ""
                Dim blnSendingPDFFile As Boolean

                Prompt = Prompt.RemoveRepeatedBlankLines().Trim()
                Prompt = Prompt.NormalizeWhiteSpace
                Prompt = Prompt.NormalizeLineEndingsLf()
                ' The prompt's length in characters is compared with
                ' Provider.AddContextDefaultMaxTokens. An over-long prompt sets LastError, while
                ' an empty prompt or an empty PromptFile returns an empty string without one.
                If Prompt.Length > Provider.AddContextDefaultMaxTokens Then
                    'too big
                    strLastError = "Prompt text too long."
                    Return ""
                ElseIf Prompt.Length = 0 Or PromptFile.Length = 0 Then
                    Return ""
                End If

                ' With JsonResponse set, a SystemPrompt of "Be brief" becomes "Be brief. Output
                ' Json Only.", one that already mentions json is kept as it is, and an empty one
                ' becomes "Output Json Only". The property itself changes, so the added text
                ' carries over into later calls.
                If JsonResponse Then
                    If SystemPrompt.Length = 0 Then
                        SystemPrompt = "Output Json Only"
                    Else
                        If Not SystemPrompt.ContainsCaseInsensitive("json") Then
                            SystemPrompt = SystemPrompt.AppendToEndIfCharMissing(".")
                            SystemPrompt &= " Output Json Only."
                        End If
                    End If
                End If

                'If we want to moderate the content for uncompliant text
                'cleaning the text - empty strings or json array with a single blank string element (e.g. "[""""]" ) can cause a server error

                If Not PromptFile.IsURL() Then
                    ' A URL is passed through unchanged and always takes the image path below,
                    ' whatever it points at. A local file must exist and is chosen by extension.
                    ' Images become a base64 data URL that replaces PromptFile. A PDF becomes a
                    ' separate data URL, so PromptFile still holds the path that supplies the
                    ' filename.
                    If PromptFile.IsFilePathThatExists Then
                        Select Case PromptFile.FileNameExtension.ToLower
                            Case "png", "gif", "jpg", "jpeg", "webp"
                                Dim strContentType As String = PromptFile.ContentTypeForFile
                                PromptFile = $"data:{strContentType};base64,{PromptFile.ReadFileToBase64()}"
                                'NOTE: PNG, JPEG (JPG), WEBP, and non-animated GIF are the only supported images formats
                            Case "pdf"
                                strBase64PDF = $"data:application/pdf;base64,{PromptFile.ReadFileToBase64}"
                                blnSendingPDFFile = True
                            Case Else
                                Return $"Invalid image type in {PromptFile}. Must be png,gif,jpg,jpeg,webp or pdf"
                        End Select
                    Else
                        Return $"{PromptFile} does not exist."
                    End If
                End If

                ' Unlike Completion, this getter runs moderation for every provider when
                ' Provider.Moderated is set, Azure and Optima included.
                If Provider.Moderated Then
                    Dim strModeration As String = IsModerated
                    If strModeration.Length > 0 Then
                        If EMessage IsNot Nothing Then EMessage.AddLog($"Failed {Provider.ProviderName} moderation: {strModeration}", False, False)
                        Return $"The text cannot be sent as it violates {Provider.ProviderName} Content Policy: {strModeration}"
                    End If
                End If

                Dim objRequest As New Chilkat.JsonObject
                Dim jsonMessagesArray As New Chilkat.JsonArray
                Dim objMessage As New Chilkat.JsonObject
                Dim strModel As String
                ' The model is fixed per provider here instead of being taken from Provider.Model.
                ' Azure is the exception and uses the deployment name; an unknown provider sends
                ' an empty model string.
                Select Case Provider.Provider
                    Case AIProviderType.OpenAI
                        strModel = "gpt-4.1"
                    Case AIProviderType.Azure
                        strModel = Provider.Model.Name 'NOTE: Is the name we gave the deployment in Azure when we DEPLOYED the particular model
                    Case AIProviderType.Grok
                        strModel = "grok-2-vision-1212" 'latest multimodal (accepts text and images) grok model
                    Case AIProviderType.Gemini
                        strModel = "gemini-2.0-flash"
                    Case Else
                        strModel = ""
                End Select
                objRequest.EmitCompact = False
                objRequest.AddStringAt(-1, "model", strModel.ToLower)
                If SystemPrompt.Length > 0 Then
                    'as of May 2024, System message functionality is not supported by AzureOpenAI New Chat Api 
                    objMessage.AddStringAt(-1, "role", "system")
                    objMessage.AddStringAt(-1, "content", SystemPrompt.Trim)
                    jsonMessagesArray.AddObjectCopyAt(-1, objMessage)
                End If
                'constructing the user prompt object using JSON objects mimick's ChatGPT portal's UI
                Dim jsonContentArray As New Chilkat.JsonArray
                Dim objPrompt As New Chilkat.JsonObject
                ' The text part is typed input_text for the Responses layout used with a PDF, and
                ' text for the chat layout. For a PDF the file part follows the text, while an
                ' image part is placed before the text.
                objPrompt.AddStringAt(-1, "type", If(blnSendingPDFFile = False, "text", "input_text")) 'note "input_text"  more of a responses thing (?)
                objPrompt.AddStringAt(-1, "text", Prompt)
                If blnSendingPDFFile Then
                    Dim objPDFFile As New Chilkat.JsonObject
                    objPDFFile.AddStringAt(-1, "type", "input_file")
                    objPDFFile.AddStringAt(-1, "filename", PromptFile.NameFromPath)
                    objPDFFile.AddStringAt(-1, "file_data", strBase64PDF)
                    jsonContentArray.AddObjectCopyAt(-1, objPrompt)
                    jsonContentArray.AddObjectCopyAt(-1, objPDFFile)
                Else
                    Dim objImage_Url As New Chilkat.JsonObject
                    objImage_Url.AddStringAt(-1, "url", PromptFile)
                    Dim objImage As New Chilkat.JsonObject
                    objImage.AddStringAt(-1, "type", "image_url")
                    objImage.AddObjectCopyAt(-1, "image_url", objImage_Url)
                    jsonContentArray.AddObjectCopyAt(-1, objImage)
                    jsonContentArray.AddObjectCopyAt(-1, objPrompt)
                End If
                objMessage = New Chilkat.JsonObject
                objMessage.AddStringAt(-1, "role", "user")
                objMessage.AddArrayCopyAt(-1, "content", jsonContentArray)
                jsonMessagesArray.AddObjectCopyAt(-1, objMessage)
                ' The messages array goes under "input" for a PDF request and under "messages"
                ' otherwise, matching the endpoint the loop below chooses.
                objRequest.AddArrayCopyAt(-1, If(blnSendingPDFFile = False, "messages", "input"), jsonMessagesArray)
                ' Temperature is sent only for image requests and only when it is above 0. It is
                ' written from its invariant-culture text, so a decimal comma cannot reach the
                ' JSON.
                If Temperature > 0 And blnSendingPDFFile = False Then
                    'https://platform.openai.com/docs/api-reference/chat/create
                    'Basically true randomness requires high temperature value else the same responses are provided.
                    objRequest.AddNumberAt(-1, "temperature", CDbl(Temperature).ToString(System.Globalization.CultureInfo.InvariantCulture))
                End If

                ' The format goes under "text.format" in the Responses layout used for a PDF, and
                ' under "response_format" for the chat completions endpoint used for an image.
                If JsonResponse AndAlso Provider.SupportsJsonResponse Then
                    Dim objFormatType As New Chilkat.JsonObject
                    objFormatType.AddStringAt(-1, "type", "json_object")

                    If blnSendingPDFFile Then
                        Dim objTextType As New Chilkat.JsonObject
                        objTextType.AddObjectCopyAt(-1, "format", objFormatType)
                        objRequest.AppendObjectCopy("text", objTextType)
                    Else
                        objRequest.AddObjectCopyAt(-1, "response_format", objFormatType)
                    End If
                End If

                Dim strReturn As String = ""
                Dim blnSuccess As Boolean
                Dim blnUnsuccessful As Boolean
                Dim blnShouldRetry As Boolean
                Dim intRetryMinutes As Integer = 30
                Dim intRateLimitHitCount As Integer
                ' The endpoint and the REST object are rebuilt on each pass, but the body stays
                ' the same. With RateLimitRetries 2 and no Retry-After, the waits are 30, 40 and
                ' 50 seconds, and the loop gives up after the third failure.
                Do
                    Dim strEndPoint As String = Provider.CompletionEndpoint
                    If blnSendingPDFFile Then
                        strEndPoint = Provider.ResponsesEndpoint
                    End If
                    Dim rest As clsHttpRest = CreateRestPOST(strEndPoint)
                    ' The OpenAI-Organization header is added only for the OpenAI provider and
                    ' only when an OrgKey is set.
                    If String.IsNullOrEmpty(Provider.OrgKey) = False AndAlso Provider.Provider = AIProviderType.OpenAI Then
                        rest.Addheader("OpenAI-Organization", Provider.OrgKey)
                    End If

                    rest.PostBody = objRequest.Emit()
                    ' With WriteDebugLog set, the full request body is appended to the
                    ' conversation's debug file before sending, including any base64 file data.
                    If WriteDebugLog Then
                        WriteDebug("Request:")
                        WriteDebug(rest.PostBody)
                        WriteDebug("")
                    End If
                    Dim strResponse As String = rest.SendRequest()
                    If rest.LastStatusSuccess Then
                        If strResponse.Length > 0 Then
                            If WriteDebugLog Then
                                WriteDebug("Response:")
                                WriteDebug(strResponse)
                                WriteDebug("")
                            End If
                            If strResponse.IsJson Then
                                Dim objJson As New Chilkat.JsonObject()
                                If objJson.Load(strResponse) Then
                                    ' Any parseable 2xx reply ends the loop. Usage is read from
                                    ' the chat-style prompt_tokens and completion_tokens names or
                                    ' the Responses-style input_tokens and output_tokens names,
                                    ' whichever is present.
                                    blnSuccess = True
                                    If objJson.HasMember("usage.prompt_tokens") Then
                                        intUsedPromptTokens = objJson.IntOf("usage.prompt_tokens")
                                    ElseIf objJson.HasMember("usage.input_tokens") Then
                                        intUsedPromptTokens = objJson.IntOf("usage.input_tokens")
                                    End If
                                    If objJson.HasMember("usage.completion_tokens") Then
                                        intUsedCompletionTokens = objJson.IntOf("usage.completion_tokens")
                                    ElseIf objJson.HasMember("usage.output_tokens") Then
                                        intUsedCompletionTokens = objJson.IntOf("usage.output_tokens")
                                    End If
                                    If objJson.HasMember("usage.total_tokens") Then
                                        intUsedTotalTokens = objJson.IntOf("usage.total_tokens")
                                    End If
                                    ' Chat replies carry the text in choices[0].message.content,
                                    ' and an empty choices array returns an empty string at once.
                                    ' Responses replies are read only from
                                    ' output[0].content[0].text, and a reply without it is handled
                                    ' as an error body.
                                    If blnSendingPDFFile = False Then
                                        If objJson.HasMember("choices") Then
                                            Dim jsonArray As Chilkat.JsonArray = objJson.ArrayOf("choices")
                                            If jsonArray.Size > 0 Then
                                                Dim objChoice As Chilkat.JsonObject = jsonArray.ObjectAt(0)
                                                strReturn = objChoice.StringOf("message.content")
                                            Else
                                                Return ""
                                            End If
                                        Else
                                            ExtractErrorMessage(strResponse)
                                            blnUnsuccessful = True
                                        End If
                                    Else
                                        If objJson.HasMember("output[0].content[0].text") Then
                                            strReturn = objJson.StringOf("output[0].content[0].text")
                                        Else
                                            ExtractErrorMessage(strResponse)
                                            blnUnsuccessful = True
                                        End If
                                    End If
                                Else
                                    strLastError = "Invalid response"
                                    blnUnsuccessful = True
                                End If
                            Else
                                strLastError = strResponse
                                blnUnsuccessful = True
                            End If
                        Else
                            strLastError = rest.LastError
                            blnUnsuccessful = True
                        End If
                    Else
#Region "Handle Success=False..."
                        If WriteDebugLog Then
                            WriteDebug($"Response Error: {rest.LastStatusText}")
                            WriteDebug(strResponse)
                            WriteDebug("")
                        End If
                        ExtractErrorMessage(strResponse)
                        ' If the error body gave no message, the transport error text from
                        ' clsHttpRest is used instead.
                        If String.IsNullOrEmpty(strLastError) Then strLastError = rest.LastError
                        Select Case strLastErrorCode.ToLower
                            Case "quota_exceeded"
                                'quota has been exceeded. No point retrying
                                blnShouldRetry = False
                            Case "too_many_requests", "internal_server_error"
                                'try again
                                blnShouldRetry = True
                                intRetryMinutes = rest("Retry-After").IntFromString()
                                If intRetryMinutes = 0 Then
                                    intRetryMinutes = 30 'default when not present in Http Response
                                End If
                            Case Else
                                'unknown error
                                blnShouldRetry = False
                        End Select
#End Region
                        If blnShouldRetry Then
                            Dim intWait As Integer = intRetryMinutes
                            If intRateLimitHitCount > 0 Then
                                intWait += (10 * intRateLimitHitCount) '(+10 seconds because each time we hit a rate limit it looks like the minute gets reset)
                            End If
                            If EMessage IsNot Nothing Then EMessage.AddLog($"{Provider.ProviderName} {strLastErrorCode}. Will wait and retry after {intWait} seconds", False, False)
                            If WriteDebugLog Then
                                WriteDebug($"Error {strLastErrorCode}. Waiting {intWait} to retry.")
                            End If
                            Threading.Thread.Sleep(intWait * 1000)
                        End If
                        intRateLimitHitCount += 1
                    End If
                Loop Until blnSuccess = True _
                    Or blnUnsuccessful = True _
                    Or blnShouldRetry = False _
                    Or intRateLimitHitCount > RateLimitRetries _
                    Or intRateLimitHitCount > 5 'Hard limit of 5 regardless of value set in properties

                Return strReturn
            Catch ex As Exception
                strLastError = Err.Description
                Return ""
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Sends Prompt with the system prompt and the cached history and context of ConversationId,
    ''' and returns the first choice's text. On success it stores the exchange back in the cache. An
    ''' empty result means an empty prompt, an over-long prompt or a failed request, and LastError
    ''' tells them apart; a moderation refusal returns explanatory text instead.
    ''' </summary>
    Public ReadOnly Property Completion(Optional EMessage As clsMessage = Nothing, Optional WriteDebugLog As Boolean = False) As String
        Get
            Try
                'NOTE: On error issues, we can optionally retry after x minutes
                'https://platform.openai.com/docs/api-reference/chat/create
                'NOTE: if we want to optionally check for the function code, then check msg.Parameter "FunctionCode_Error=JSON Could not be recognized as a function call array

                strLastError = ""
                strLastErrorCode = ""
                intUsedCompletionTokens = 0
                intUsedPromptTokens = 0

                Prompt = Prompt.RemoveRepeatedBlankLines().Trim()
                Prompt = Prompt.NormalizeWhiteSpace
                Prompt = Prompt.NormalizeLineEndingsLf()
                If Prompt.Length > Provider.AddContextDefaultMaxTokens Then
                    'too big
                    strLastError = "Prompt text too long."
                    Return ""
                ElseIf Prompt.Length = 0 Then
                    Return ""
                End If

                'If we want to moderate the content for uncompliant text
                'cleaning the text - empty strings or json array with a single blank string element (e.g. "[""""]" ) can cause a server error

                If Provider.Moderated And Provider.Provider <> AIProviderType.Optima And Provider.Provider <> AIProviderType.Azure Then
                    'NOTE: microsoft EndPoint we will not moderate for Azure as any error raised would be handled in
                    'the call itself. Also, Optima returns unexpected errors for this check
                    Dim strModeration As String = IsModerated
                    If strModeration.Length > 0 Then
                        If EMessage IsNot Nothing Then EMessage.AddLog($"Failed {Provider.DisplayName} moderation: {strModeration}", False, False)
                        Return $"The text cannot be sent as it violates content policy: {strModeration}"
                    End If
                End If

                Dim objRequest As New Chilkat.JsonObject
                Dim CachedMessages As List(Of clsHttpOpenAIConversationMessage) = Nothing
                Dim sbContext As New Text.StringBuilder

                objRequest.EmitCompact = False
                If Provider.Provider <> AIProviderType.Azure Then
                    'NOTE: Is the name we gave the deployment in Azure when we DEPLOYED the particular model (if we operating as Azure as opposed to OpenAI)
                    objRequest.AddStringAt(-1, "model", Provider.Model.Name.ToLower)
                End If

                ' The cache's default member is given the conversation id and the model's
                ' MaxTokens, and returns the stored entries. When it returns Nothing, only the
                ' system prompt and the current prompt are sent.
                CachedMessages = Cache(ConversationId, Provider.Model.MaxTokens)

                Dim jsonMessagesArray As New Chilkat.JsonArray

                ' This rewrites the SystemPrompt property itself: a system prompt that lacks the
                ' word "json" gets " Output Json Only." once.
                If JsonResponse Then
                    If SystemPrompt.Length = 0 Then
                        SystemPrompt = "Output Json Only"
                    Else
                        If Not SystemPrompt.ContainsCaseInsensitive("json") Then
                            SystemPrompt = SystemPrompt.AppendToEndIfCharMissing(".")
                            SystemPrompt &= " Output Json Only."
                        End If
                    End If
                End If

                If SystemPrompt.Length > 0 Then
                    'as of May 2024, System message functionality is not supported by AzureOpenAI New Chat Api 
                    Dim objJsonMessage As New Chilkat.JsonObject
                    objJsonMessage.AddStringAt(-1, "role", "system")
                    objJsonMessage.AddStringAt(-1, "content", SystemPrompt.Trim)
                    jsonMessagesArray.AddObjectCopyAt(-1, objJsonMessage)
                End If

                If JsonResponse AndAlso Provider.SupportsJsonResponse Then
                    Dim objResponseFormat As New Chilkat.JsonObject
                    objResponseFormat.AddStringAt(-1, "type", "json_object") 'supports string values "text" OR "json_object" (default value is "text")
                    objRequest.AddObjectCopyAt(-1, "response_format", objResponseFormat)
                End If

                ' Messages are sent in this order: the system prompt, one user message holding all
                ' context articles, each stored exchange as a user message followed by an
                ' assistant message, and then the current prompt. Context entries contribute only
                ' their response text, and empty parts are skipped.
                If CachedMessages IsNot Nothing Then
                    'We dont send the Prompt and Response in this method as we apply the chat history (ConversationId) instead
                    For Each oH As clsHttpOpenAIConversationMessage In CachedMessages
                        If oH.isContext AndAlso String.IsNullOrEmpty(oH.response) = False Then
                            ' The combined context starts with a blank line, and each article
                            ' follows on its own line wrapped in ArticleDelimiter. Two articles A
                            ' and B therefore give an empty line, then """A""", then """B""".
                            If sbContext.Length = 0 Then
                                sbContext.AppendLine()
                            End If
                            sbContext.AppendLine($"{ArticleDelimiter}{oH.response.Trim}{ArticleDelimiter}")
                        End If
                    Next
                    If sbContext.Length > 0 Then
                        'NOTE: this has to be added as the first user message before the other user and assistant messages
                        Dim objJsonMessage As New Chilkat.JsonObject
                        objJsonMessage.AddStringAt(-1, "role", "user")
                        objJsonMessage.AddStringAt(-1, "content", sbContext.ToString)
                        jsonMessagesArray.AddObjectCopyAt(-1, objJsonMessage)
                    End If
                    For Each oH As clsHttpOpenAIConversationMessage In CachedMessages
                        If oH.isContext = False Then
                            If String.IsNullOrEmpty(oH.message) = False Then
                                Dim objJsonMessage As New Chilkat.JsonObject
                                objJsonMessage.AddStringAt(-1, "role", "user")
                                objJsonMessage.AddStringAt(-1, "content", oH.message)
                                jsonMessagesArray.AddObjectCopyAt(-1, objJsonMessage)
                            End If
                            If String.IsNullOrEmpty(oH.response) = False Then
                                Dim objJsonUsageResponse As New Chilkat.JsonObject
                                objJsonUsageResponse.AddStringAt(-1, "role", "assistant")
                                objJsonUsageResponse.AddStringAt(-1, "content", oH.response)
                                jsonMessagesArray.AddObjectCopyAt(-1, objJsonUsageResponse)
                            End If
                        End If
                    Next
                End If
                Dim objJsonCurrentMessage As New Chilkat.JsonObject
                objJsonCurrentMessage.AddStringAt(-1, "role", "user")
                ' The current prompt is sent trimmed, after all history, so it is always the last
                ' message.
                objJsonCurrentMessage.AddStringAt(-1, "content", Prompt.Trim)
                jsonMessagesArray.AddObjectCopyAt(-1, objJsonCurrentMessage)

                objRequest.AddArrayCopyAt(-1, "messages", jsonMessagesArray)

                ' Temperature is left out for Optima and whenever it is 0 or less.
                If Temperature > 0 And Provider.Provider <> AIProviderType.Optima Then
                    'https://platform.openai.com/docs/api-reference/chat/create
                    'Basically true randomness requires high temperature value else the same responses are provided.
                    objRequest.AddNumberAt(-1, "temperature", CDbl(Temperature).ToString(System.Globalization.CultureInfo.InvariantCulture))
                End If

                Dim strReturn As String = ""
                Dim blnSuccess As Boolean
                Dim blnUnsuccessful As Boolean
                Dim blnShouldRetry As Boolean
                Dim intRetryMinutes As Integer = 30
                Dim intRateLimitHitCount As Integer
                Do
                    ' Unlike the image variant, this loop always posts to
                    ' Provider.CompletionEndpoint. It uses the same retry timing, with 30 seconds
                    ' as the fallback wait.
                    Dim rest As clsHttpRest = CreateRestPOST(Provider.CompletionEndpoint)
                    If String.IsNullOrEmpty(Provider.OrgKey) = False AndAlso Provider.Provider = AIProviderType.OpenAI Then
                        rest.Addheader("OpenAI-Organization", Provider.OrgKey)
                    End If
                    rest.PostBody = objRequest.Emit()
                    If WriteDebugLog Then
                        WriteDebug("Request:")
                        WriteDebug(rest.PostBody)
                        WriteDebug("")
                    End If
                    Dim strResponse As String = rest.SendRequest()
                    If rest.LastStatusSuccess Then
                        If strResponse.Length > 0 Then
                            If WriteDebugLog Then
                                WriteDebug("Response:")
                                WriteDebug(strResponse)
                                WriteDebug("")
                            End If
                            If strResponse.IsJson Then
                                Dim objJson As New Chilkat.JsonObject()
                                If objJson.Load(strResponse) Then
                                    blnSuccess = True
                                    If objJson.HasMember("usage.prompt_tokens") Then
                                        intUsedPromptTokens = objJson.IntOf("usage.prompt_tokens")
                                    End If
                                    If objJson.HasMember("usage.completion_tokens") Then
                                        intUsedCompletionTokens = objJson.IntOf("usage.completion_tokens")
                                    End If
                                    If objJson.HasMember("usage.total_tokens") Then
                                        intUsedTotalTokens = objJson.IntOf("usage.total_tokens")
                                        ' The check uses the total from this reply, which counts
                                        ' the whole history just sent. Pruning happens before the
                                        ' new exchange is stored, so a long conversation is
                                        ' trimmed once it passes 70 percent of MaxTokens.
                                        If intUsedTotalTokens >= (Provider.Model.MaxTokens * dblPrunePercentage) Then
                                            'its important to free up some tokens now
                                            Cache.PruneOldest(ConversationId)
                                        End If
                                    End If
                                    If objJson.HasMember("choices") Then
                                        Dim jsonArray As Chilkat.JsonArray = objJson.ArrayOf("choices")
                                        If jsonArray.Size > 0 Then
                                            Dim objChoice As Chilkat.JsonObject = jsonArray.ObjectAt(0)
                                            strReturn = objChoice.StringOf("message.content")
                                            ' The exchange is stored with this reply's prompt and
                                            ' completion token counts. The stored Prompt is the
                                            ' cleaned text, without the system prompt or context.
                                            If MaxPreviousChatLines > 0 Then
                                                Cache.Add(ConversationId, Prompt, strReturn, intUsedPromptTokens, intUsedCompletionTokens, MaxPreviousChatLines, Provider.Model.MaxTokens)
                                            End If
                                        Else
                                            ' An empty choices array returns at once, before the
                                            ' exchange can be cached.
                                            Return ""
                                        End If
                                    Else
                                        ExtractErrorMessage(strResponse)
                                        blnUnsuccessful = True
                                    End If
                                Else
                                    strLastError = "Invalid response"
                                    blnUnsuccessful = True
                                End If
                            Else
                                strLastError = strResponse
                                blnUnsuccessful = True
                            End If
                        Else
                            strLastError = rest.LastError
                            blnUnsuccessful = True
                        End If
                    Else
#Region "Handle Success=False..."
                        If WriteDebugLog Then
                            WriteDebug($"Response Error: {rest.LastStatusText}")
                            WriteDebug(strResponse)
                            WriteDebug("")
                        End If
                        ExtractErrorMessage(strResponse)
                        If String.IsNullOrEmpty(strLastError) Then strLastError = rest.LastError
                        Select Case strLastErrorCode.ToLower
                            Case "quota_exceeded"
                                'quota has been exceeded. No point retrying
                                blnShouldRetry = False
                            Case "too_many_requests", "internal_server_error"
                                'try again
                                blnShouldRetry = True
                                intRetryMinutes = rest("Retry-After").IntFromString()
                                If intRetryMinutes = 0 Then
                                    intRetryMinutes = 30 'default when not present in Http Response
                                End If
                            Case Else
                                'unknown error
                                blnShouldRetry = False
                        End Select
#End Region
                        If blnShouldRetry Then
                            Dim intWait As Integer = intRetryMinutes
                            If intRateLimitHitCount > 0 Then
                                intWait += (10 * intRateLimitHitCount) '(+10 seconds because each time we hit a rate limit it looks like the minute gets reset)
                            End If
                            If EMessage IsNot Nothing Then EMessage.AddLog($"{Provider.ProviderName} {strLastErrorCode}. Will wait and retry after {intWait} seconds", False, False)
                            If WriteDebugLog Then
                                WriteDebug($"Error {strLastErrorCode}. Waiting {intWait} to retry.")
                            End If
                            Threading.Thread.Sleep(intWait * 1000)
                        End If
                        intRateLimitHitCount += 1
                    End If
                Loop Until blnSuccess = True _
                    Or blnUnsuccessful = True _
                    Or blnShouldRetry = False _
                    Or intRateLimitHitCount > RateLimitRetries _
                    Or intRateLimitHitCount > 5 'Hard limit of 5 regardless of value set in properties

                Return strReturn
            Catch ex As Exception
                strLastError = Err.Description
                Return ""
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Every POST shares these settings: a JSON body in UTF-8, a 90 second idle timeout, and the
    ''' key sent as an api-key header for Azure or as the authorization token for all other
    ''' providers. The caller sets PostBody and sends. On an exception this returns Nothing after
    ''' recording the error.
    ''' </summary>
    Private Function CreateRestPOST(EndPoint As String) As clsHttpRest
        Try
            Dim rest As New clsHttpRest
            rest.Verb = "POST"
            rest.ContentType = "application/json; charset=UTF-8"
            rest.IdleTimeoutSeconds = 90
            'set the AuthorizationToken property to the secret key.
            'Alternately, this code could have been rest.Addheader("Authorization",Bearer token-value")
            'NOTE: With OpenAI, the expected heading is "Authorization: Bearer token" whereas AzureOpenAI requires "api-key: token" 
            If Provider.Provider = AIProviderType.Azure Then
                rest.Addheader("api-key", Provider.Authorization)
            Else
                rest.AuthorizationToken = Provider.Authorization
            End If
            rest.URL = EndPoint
            Return rest
        Catch ex As Exception
            strLastError = Err.Description
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Appends to a file in the ChatDebug folder under the data path, after
    ''' CheckDirectoryExistsOrCreate on that folder. The file name is ConversationId with invalid
    ''' file-name characters replaced by an underscore, followed by "log.log". An empty Text writes
    ''' a single space, and every exception is swallowed, so logging never stops a request.
    ''' </summary>
    Private Sub WriteDebug(Text As String)
        Try
            Dim strFileName As String = TGlobals.LocalSettings.DataPath & "ChatDebug\"
            strFileName.CheckDirectoryExistsOrCreate(False)
            strFileName &= ConversationId.RemoveInvalidFileNameChars("_", False, False) & "log.log"

            If String.IsNullOrEmpty(Text) = False Then
                Text.WriteTextFile(strFileName, True)
            Else
                Call " ".WriteTextFile(strFileName, True)
            End If
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Sets strLastErrorCode from error.code, or from a top-level code member. Sets strLastError
    ''' from error.message, or from error when that member is a plain string (JsonTypeOf 1). When
    ''' neither message form is found, or the body is not JSON, the whole body becomes strLastError.
    ''' In each branch, text mentioning "currently overloaded" or "you can retry" forces the code to
    ''' too_many_requests, which makes the retry loops wait and try again.
    ''' </summary>
    Private Sub ExtractErrorMessage(Response As String)
        Try
            'extracting the error message
            If Response.IsJson Then
                Dim objErrorTemp As Chilkat.JsonObject = New JsonObject
                If objErrorTemp.Load(Response) Then
                    ' When the body has no code member, the previous strLastErrorCode stays in
                    ' place; only the completion getters clear it beforehand.
                    If objErrorTemp.HasMember("error.code") Then
                        strLastErrorCode = objErrorTemp.StringOf("error.code")
                    ElseIf objErrorTemp.HasMember("code") Then
                        strLastErrorCode = objErrorTemp.StringOf("code")
                    End If
                    If objErrorTemp.HasMember("error.message") Then
                        strLastError = objErrorTemp.StringOf("error.message")
                        If strLastError.ContainsCaseInsensitive("currently overloaded") Or strLastError.ContainsCaseInsensitive("you can retry") Then strLastErrorCode = "too_many_requests"
                        Exit Sub
                    ElseIf objErrorTemp.JsonTypeOf("error") = 1 Then
                        strLastError = objErrorTemp.StringOf("error")
                        If strLastError.ContainsCaseInsensitive("currently overloaded") Or strLastError.ContainsCaseInsensitive("you can retry") Then strLastErrorCode = "too_many_requests"
                        Exit Sub
                    End If
                End If
            End If
            'some other error occured
            If Response IsNot Nothing Then
                strLastError = Response
                If strLastError.ContainsCaseInsensitive("currently overloaded") Or strLastError.ContainsCaseInsensitive("you can retry") Then strLastErrorCode = "too_many_requests"
            End If
        Catch ex As Exception
            strLastError = Err.Description
        End Try
    End Sub

#Region "Usage Optima..."

    ''' <summary>
    ''' Never returns Nothing; an unset message reads as an empty string.
    ''' </summary>
    Public ReadOnly Property LastError As String
        Get
            If String.IsNullOrEmpty(strLastError) = False Then
                Return strLastError
            Else
                Return ""
            End If
        End Get
    End Property

    Public ReadOnly Property LastUsagePromptTokens As Integer
        Get
            Return intUsedPromptTokens
        End Get
    End Property

    Public ReadOnly Property LastUsageCompletionTokens As Integer
        Get
            Return intUsedCompletionTokens
        End Get
    End Property

    ''' <summary>
    ''' Computed from the prompt and completion counters instead of intUsedTotalTokens.
    ''' GetEmbeddings updates only the prompt counter, so after it the completion part is whatever
    ''' the last completion call left.
    ''' </summary>
    Public ReadOnly Property LastUsageTotalTokens As Integer
        Get
            Return intUsedPromptTokens + intUsedCompletionTokens
        End Get
    End Property

#End Region

End Class
