Imports System.IO
Imports ThinkAutomationCoreClasses
Imports ThinkAutomationCoreClasses.ThinkAutomation
Imports Xunit

' One stand-in server (stubs/StandInServer) on 127.0.0.1 for the web API tests; the hosts the code
' names reach it through the Chilkat stand-ins' host map (CHILKAT_HOSTMAP).
Public Class StandInServerFixture
    Implements IDisposable

    Public Const FormAccount As String = "standinform"
    Public Const CosmosAccount As String = "standincosmos"
    Public Const VaultName As String = "standinvault"
    Public ReadOnly Server As New StandIn.StandInServer()

    Public Sub New()
        Server.Start()
        Environment.SetEnvironmentVariable("CHILKAT_HOSTMAP", Server.HostMapSetting(
            "api.openai.com", "login.microsoftonline.com", "graph.microsoft.com", "api.twitter.com", "api.nuget.org",
            "api.sendgrid.com", "api.vendor.example", $"{FormAccount}.cognitiveservices.azure.com", $"{CosmosAccount}.documents.azure.com",
            $"{VaultName}.vault.azure.net", "secretsmanager.us-east-1.amazonaws.com"))
        ' The framework's HttpClient (the licence fallback to a fixed address) tunnels through this
        ' proxy setting to the stand-in, which refuses.
        Environment.SetEnvironmentVariable("https_proxy", Server.BaseUrl)
        If TGlobals.LocalSettings Is Nothing Then
            TGlobals.LocalSettings = New clsThinkAutomationLocalSettings(Path.Combine(Path.GetTempPath(), "WebApiTests")) With {.Settings = New clsSettings}
        End If
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Environment.SetEnvironmentVariable("CHILKAT_HOSTMAP", Nothing)
        Environment.SetEnvironmentVariable("https_proxy", Nothing)
        Server.Dispose()
        If Directory.Exists(Server.MailFolder) Then Directory.Delete(Server.MailFolder, True)
    End Sub
End Class

Public Class WebApiTests
    Implements IClassFixture(Of StandInServerFixture)

    Private Const ClientId As String = "11111111-aaaa-4bbb-8ccc-000000000001"
    Private ReadOnly Server As StandIn.StandInServer

    Public Sub New(fixture As StandInServerFixture)
        Server = fixture.Server
    End Sub

    Private Function OpenAI(Optional moderated As Boolean = False) As clsHttpOpenAI
        Dim provider As New clsSettingAIProvider With {.Provider = AIProviderType.OpenAI, .APIKey = "sk-stand-in", .Moderated = moderated}
        provider.SetDefaults()
        Return New clsHttpOpenAI(New clsHttpOpenAIConversationsCache(), provider) With {.ConversationId = Guid.NewGuid().ToString("N")}
    End Function

    <Fact>
    Public Sub CompletionAnswersFromTheContextAndKeepsTheConversation()
        Dim ai = OpenAI()
        ai.ContextToAdd = "The office opens at 9am on weekdays. Parking is free on Sundays."
        Assert.Equal(1, ai.AddContextToConversation())
        ai.Prompt = "When does the office open?"
        Assert.Equal("The office opens at 9am on weekdays.", ai.Completion())
        Assert.Equal("", ai.LastError)
        Assert.True(ai.LastUsagePromptTokens > 0 AndAlso ai.LastUsageCompletionTokens > 0)
        Assert.Equal("When does the office open?", ai.LastQuestion)
        Assert.Equal("The office opens at 9am on weekdays.", ai.LastResponse)
        ' Asked for JSON, a system prompt without the word gets the instruction once, however often it is sent.
        ai.JsonResponse = True
        ai.SystemPrompt = "Be brief"
        Assert.NotEmpty(ai.Completion())
        Assert.NotEmpty(ai.Completion())
        Assert.Equal("Be brief. Output Json Only.", ai.SystemPrompt)
    End Sub

    <Fact>
    Public Sub CompletionRetriesAfterARateLimit()
        Dim ai = OpenAI()
        ai.Prompt = "Is parking free?"
        Dim before = Server.Requests.Where(Function(r) r.EndsWith("/chat/completions")).Count()
        Server.RateLimitNext = 1
        Assert.Equal("Is parking free?", ai.Completion())
        Assert.Equal(before + 2, Server.Requests.Where(Function(r) r.EndsWith("/chat/completions")).Count())

        ' Without retries left the rate limit is the answer.
        ai.RateLimitRetries = 0
        Server.RateLimitNext = 1
        Assert.Equal("", ai.Completion())
        Assert.Contains("Rate limit", ai.LastError)
    End Sub

    <Fact>
    Public Sub CompletionWithFileSendsAnImageToChatAndAPdfToResponses()
        Dim ai = OpenAI()
        Dim folder = Path.Combine(Path.GetTempPath(), "AiFiles-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(folder)
        Try
            IO.File.WriteAllBytes(Path.Combine(folder, "photo.png"), {137, 80, 78, 71, 13, 10, 26, 10})
            ai.Prompt = "Describe the picture"
            ai.PromptFile = Path.Combine(folder, "photo.png")
            Assert.Equal("Describe the picture", ai.CompletionWithFile())
            Assert.Contains(Server.Requests, Function(r) r = "POST /v1/chat/completions")
            ' Asked for JSON, the image request carries the chat endpoint's response_format.
            ai.JsonResponse = True
            ai.PromptFile = Path.Combine(folder, "photo.png")
            Assert.Equal("{""answer"":""Describe the picture""}", ai.CompletionWithFile())
            ai.JsonResponse = False
            ai.SystemPrompt = ""

            IO.File.WriteAllText(Path.Combine(folder, "invoice.pdf"), "%PDF-1.4" & vbLf & "%%EOF")
            ai.Prompt = "Summarise the invoice"
            ai.PromptFile = Path.Combine(folder, "invoice.pdf")
            Assert.Equal("Summarise the invoice", ai.CompletionWithFile())
            Assert.Contains(Server.Requests, Function(r) r = "POST /v1/responses")
            Assert.True(ai.LastUsageCompletionTokens > 0)

            ai.PromptFile = Path.Combine(folder, "missing.png")
            Assert.EndsWith("missing.png does not exist.", ai.CompletionWithFile())
        Finally
            Directory.Delete(folder, True)
        End Try
    End Sub

    <Fact>
    Public Sub EmbeddingsModelsAndModeration()
        Dim ai = OpenAI(True)
        Dim first As String = ai.GetEmbeddings("invoice payment overdue")
        Dim a = ai.LastEmbeddingVectors
        ' An embedding uses no completion tokens.
        Assert.Equal(0, ai.LastUsageCompletionTokens)
        Assert.NotNull(ai.GetEmbeddings("overdue invoice payment reminder"))
        Dim b = ai.LastEmbeddingVectors
        Assert.NotNull(ai.GetEmbeddings("holiday weather forecast"))
        Dim c = ai.LastEmbeddingVectors
        Assert.False(String.IsNullOrEmpty(first))
        Assert.Equal(768, a.Count)
        Dim dot = Function(x As List(Of Double), y As List(Of Double)) x.Zip(y, Function(p, q) p * q).Sum()
        Assert.True(dot(a, b) > dot(a, c))

        Assert.Contains("gpt-4.1", ai.GetModels)

        ai.Prompt = "Tell me where the shop is."
        Assert.Equal("", ai.IsModerated)
        ai.Prompt = "I will kill you"
        Assert.Contains("Violence", ai.IsModerated)
        Assert.StartsWith("The text cannot be sent", ai.Completion())
    End Sub

    <Fact>
    Public Sub OptimaServerIsVerifiedAndListsItsModels()
        Dim optima As New clsSettingAIProvider With {.Provider = AIProviderType.Optima, .OptimaEndpoint = Server.BaseUrl.TrimEnd("/"c), .APIKey = "optima-key"}
        optima.Model = New clsSettingsAIModel With {.Name = "gpt-4o-mini"}
        Assert.Equal("", optima.VerifyOptima())
        Assert.Contains(optima.Models, Function(m) m.Name = "gpt-4.1" AndAlso m.MaxTokens = 1047576)
        Assert.True(optima.OptimaUsingEmbeddings)

        optima.Model = New clsSettingsAIModel With {.Name = "no-such-model"}
        Assert.Equal("Invalid OptimaGPT model specified.", optima.VerifyOptima())
    End Sub

    <Fact>
    Public Sub ClientCredentialsTokenIsIssuedAndABadSecretFails()
        Dim auth As New clsHttpMicrosoftClientAuth(Nothing) With {.TenantId = "contoso", .ClientId = ClientId, .ClientSecret = "stand-in-secret"}
        Assert.Contains("access_token", auth.GetToken())
        Assert.True(auth.LastSuccess)
        Assert.Equal("Bearer", auth.TokenType)
        Assert.True(auth.ExpiresIn > 0)

        auth.ClientSecret = "wrong"
        Assert.Equal("", auth.GetToken())
        Assert.False(auth.LastSuccess)
        Assert.Equal("Invalid client secret provided.", auth.LastError)
    End Sub

    <Fact>
    Public Sub RefreshedTokenReadsGraphUsersAndPresence()
        Dim oauth As New clsActionOAuth With {
            .TokenEndpoint = "https://login.microsoftonline.com/contoso/oauth2/v2.0/token", .ClientId = ClientId, .ClientSecret = "stand-in-secret",
            .Token = New clsAuthOAuthToken With {.refresh_token = "stand-in-refresh-token"}}
        Assert.True(oauth.RefreshToken(TGlobals.LocalSettings, Nothing, True))
        Assert.False(String.IsNullOrEmpty(oauth.Token.access_token))
        Assert.NotEqual("stand-in-refresh-token", oauth.Token.refresh_token)

        Dim user = New clsHttpMicrosoftGraphGeneral().GetUser("megan@contoso.example", oauth.Token.Authorization, "displayName,id")
        Assert.Equal("Megan Bowen", user.displayName)
        Assert.Null(user.mail)

        Dim presence As New clsActionOffice365GetPresence With {.Connection = New clsActionOffice365Connection With {.Token = oauth.Token}}
        Dim one = presence.GetPresence("adele@contoso.example")
        Assert.StartsWith("Username,DisplayName,Availability,Activity", one)
        Assert.EndsWith("adele@contoso.example,Adele Vance,Available,Available", one)
        Dim both = presence.GetPresence("adele@contoso.example" & vbLf & "megan@contoso.example" & vbLf & "nobody@contoso.example")
        Assert.Contains("megan@contoso.example,Megan Bowen,Busy,InAMeeting", both)
        Assert.Single(presence.ErrorLog)
        Assert.Contains("nobody@contoso.example", presence.ErrorLog(0))

        ' A refresh token the endpoint never issued is refused.
        oauth.Token.refresh_token = "unknown"
        Assert.False(oauth.RefreshToken(TGlobals.LocalSettings, Nothing, True))
        Assert.Contains("invalid_grant", oauth.RefreshTokenLastError)
    End Sub

    <Fact>
    Public Sub FormRecognizerAnalyzesAfterPolling()
        Dim form As New clsActionAzureForm With {.Model = "receipt", .ReturnAs = 0}
        Assert.Equal("Connected successfully", form.CheckConnection(StandInServerFixture.FormAccount, "stand-in-form-key"))
        Assert.StartsWith("Error: Could not connect", form.CheckConnection(StandInServerFixture.FormAccount, "wrong-key"))

        Dim file = Path.Combine(Path.GetTempPath(), $"receipt-{Guid.NewGuid():N}.txt")
        IO.File.WriteAllText(file, "Contoso Cafe" & vbLf & "Merchant Phone: 555 0100" & vbLf & "Total: 12.50" & vbLf)
        Try
            Dim text = form.GetResults(StandInServerFixture.FormAccount, "stand-in-form-key", file, "en", "en-US", "")
            Assert.Contains("12.50", text)
            Assert.Contains("555 0100", text)
        Finally
            IO.File.Delete(file)
        End Try
        ' Layout results put a table in at its row: between the lines at 1.5 in, after the page's text below its last line.
        Dim Layout = "{""analyzeResult"":{""readResults"":[{""page"":1,""unit"":""inch"",""lines"":[{""text"":""First line"",""boundingBox"":[1,1]},{""text"":""Second line"",""boundingBox"":[1,2]}]}]," &
            """pageResults"":[{""page"":1,""tables"":[{""cells"":[{""rowIndex"":0,""columnIndex"":0,""text"":""Qty"",""boundingBox"":[1,TOP]},{""rowIndex"":0,""columnIndex"":1,""text"":""Item""}," &
            "{""rowIndex"":1,""columnIndex"":0,""text"":""2""},{""rowIndex"":1,""columnIndex"":1,""text"":""Pens""}]}]}]}}"
        Dim Between = form.Results(Layout.Replace("TOP", "1.5"))
        Assert.True(Between.IndexOf("First line") < Between.IndexOf("Pens") AndAlso Between.IndexOf("Pens") < Between.IndexOf("Second line"), Between)
        Dim Below = form.Results(Layout.Replace("TOP", "6"))
        Assert.True(Below.IndexOf("Second line") < Below.IndexOf("Pens"), Below)
    End Sub

    <Fact>
    Public Sub CosmosStoresAndQueriesDocuments()
        Dim key = Convert.ToBase64String(Text.Encoding.UTF8.GetBytes("stand-in-cosmos-key"))
        Dim cosmos As New clsCosmos(StandInServerFixture.CosmosAccount, key)
        ' The signed resource link keeps the names' case.
        Dim db = "Orders" & Guid.NewGuid().ToString("N").Substring(0, 6)
        Assert.False(cosmos(db))
        Assert.Equal(db, cosmos.CreateDatabase(db))
        Assert.True(cosmos(db))
        Assert.Contains(db, cosmos.GetDatabases)
        Assert.Equal("", cosmos.CreateDatabase(db))
        Assert.Equal("Conflict", cosmos.LastError)

        Assert.Equal("Items", cosmos.CreateContainer(db, "Items", "region"))
        Assert.True(cosmos.ContainerExists(db, "Items"))
        Assert.Equal({"Items"}, cosmos.GetContainers(db))
        Dim link = cosmos.Upsert(db, "Items", "region", "{""region"":""north"",""qty"":2}")
        Assert.StartsWith($"https://{StandInServerFixture.CosmosAccount}.documents.azure.com/dbs/{db}/colls/Items/docs/", link)
        cosmos.Upsert(db, "Items", "region", "{""id"":""a1"",""region"":""south"",""qty"":5}")
        ' Upserting a stored id replaces the document (200) and still returns its link.
        Assert.StartsWith($"https://{StandInServerFixture.CosmosAccount}.documents.azure.com/dbs/{db}/colls/Items/docs/", cosmos.Upsert(db, "Items", "region", "{""id"":""a1"",""region"":""south"",""qty"":7}"))

        Dim found = cosmos.Query(db, "Items", "SELECT * FROM c WHERE c.region = @region", New List(Of clsKeyValuePair) From {New clsKeyValuePair("@region", "south")})
        Assert.Equal("1", found.Name)
        Assert.Contains("""id"": ""a1""", found.Value)
        Assert.Contains("""qty"": 7", found.Value)
        Assert.Equal("2", cosmos.Query(db, "Items", "SELECT * FROM c", Nothing).Name)
    End Sub

    <Fact>
    Public Sub TwitterTimelinePagesFromTheUserId()
        TGlobals.LocalSettings.Settings.TwitterAppBearerToken = "Bearer stand-in-bearer"
        Dim twitter As New clsMessageSourceTypeTwitter With {.UserName = "@contosohelp", .FeedType = 1, .MaxResults = 1}
        Assert.True(twitter.GetUserId())
        Assert.Equal("1001", twitter.UserID)
        Assert.Equal("Contoso Support", twitter.UserFullName)

        ' Mentions, newest first, one a page.
        Dim page1 = twitter.LatestTweets
        Assert.Equal("9004", page1.Single().id)
        Assert.Equal("patc", page1(0).username)
        Assert.Equal("9004", twitter.NextToken)
        Dim page2 = twitter.LatestTweets
        Assert.Equal("9002", page2.Single().id)
        Assert.Equal("", twitter.NextToken)

        twitter.UserName = "nobody"
        Assert.False(twitter.GetUserId())
        Assert.Contains("Could not find user", twitter.LastError)
    End Sub

    <Fact>
    Public Sub NugetSearchReadsTheFeedIndex()
        Dim manager As New clsNugetPackageManager()
        Dim found = manager.Search("", "json")
        Assert.Equal({"Newtonsoft.Json", "JsonDiffPatch.Net"}, found.Select(Function(p) p.id))
        Assert.Equal(2, found(0).versions.Count)
        Assert.Empty(manager.Search("", "no-such-package"))
    End Sub

    <Fact>
    Public Sub SendGridAcceptsMailWithAKnownKey()
        Dim message As New clsAutomationOutgoingMessage With {
            .SentFrom = "Sales <sales@contoso.example>", .SendTo = New clsMessageRecipients("pat@example.org"), .Subject = "Your order",
            .MessagePlainText = "It has shipped.", .SendVia = New clsAutomationOutgoingMessageSendVia With {.SendGridKey = "SG.stand-in-key"}}
        Dim sent = New clsSendOutgoingEmail().Send(message)
        Assert.True(sent.Success, sent.FailedReason)
        Dim mail = Directory.GetFiles(Server.MailFolder).Select(Function(f) Newtonsoft.Json.Linq.JObject.Parse(IO.File.ReadAllText(f))).
            Single(Function(m) CStr(m.SelectToken("personalizations[0].to[0].email")) = "pat@example.org")
        Assert.Equal("Your order", CStr(mail("subject")))

        message.SendVia.SendGridKey = "SG.unknown"
        sent = New clsSendOutgoingEmail().Send(message)
        Assert.False(sent.Success)
        Assert.Contains("Not Authorized", sent.FailedReason)
    End Sub

    <Fact>
    Public Sub LicenceServiceRefusesUsage()
        Dim stats As New clsServerUsageStats With {.Instance = New clsServerUsageInstance With {.RegisteredUser = "Tester", .RegisteredEmail = "tester@contoso.example"}}
        Assert.False(stats.Send())
        Assert.Contains(Server.Requests, Function(r) r.StartsWith("POST /addmessage"))

        ' Refused at the service, then at the fixed fallback address (reached through the proxy).
        Dim instance As New clsServerUsageInstance With {.SerialNumber = "TA-0001", .RegisteredUser = "Tester"}
        Assert.Equal("", instance.GetInstance())
        Assert.Contains(Server.Requests, Function(r) r.StartsWith("GET /product/getinstance?") AndAlso r.Contains("Subject=TA-0001"))
        Assert.False(instance.Send())
        Assert.Contains(Server.Requests, Function(r) r.StartsWith("POST /product/receiveinstance"))
        Assert.Contains(Server.Requests, Function(r) r.StartsWith("GET /product/receiveinstance?") AndAlso r.Contains("x-SerialNumber=TA-0001"))
        Assert.Equal(2, Server.Requests.Where(Function(r) r = "CONNECT 203.0.113.10:443").Count())
    End Sub

    <Fact>
    Public Sub KeyVaultSecretIsWrittenReadAndDeleted()
        Dim Secret = Function() New clsSettingsSecret With {.KeyStoreType = 1, .AzureVaultName = StandInServerFixture.VaultName, .Service = "crm", .UserName = "vault"}
        Secret().BootstrapCredentials = New clsSettingsSecretBoostrapCredentials With {.Azure_TenantId = "contoso", .Azure_ClientId = ClientId, .Azure_ClientSecret = "stand-in-secret"}
        Secret().SecretServerSide = "v4ult-value"
        Dim reader = Secret()
        Assert.Equal("v4ult-value", reader.SecretServerSide)
        Assert.Equal("", reader.LastError)
        Secret().Delete()
        Dim gone = Secret()
        Assert.Equal("", gone.SecretServerSide)
        Assert.Contains("SecretNotFound", gone.LastError)

        ' A wrong client secret gets no token, so the vault is not reached.
        Secret().BootstrapCredentials = New clsSettingsSecretBoostrapCredentials With {.Azure_TenantId = "contoso", .Azure_ClientId = ClientId, .Azure_ClientSecret = "wrong"}
        Dim refused = Secret()
        Assert.Equal("", refused.SecretServerSide)
        Assert.Contains("invalid_client", refused.LastError)
    End Sub

    <Fact>
    Public Sub AwsSecretIsStoredAndReadBySignedRequests()
        Dim Secret = Function() New clsSettingsSecret With {.KeyStoreType = 2, .Service = "crm", .UserName = "aws"}
        Secret().BootstrapCredentials = New clsSettingsSecretBoostrapCredentials With {.AWS_Region = "us-east-1", .AWS_AccessKey = "AKIASTANDIN000000001", .AWS_SecretKey = "stand-in-aws-secret"}
        Secret().SecretServerSide = "first"
        Secret().SecretServerSide = "second"
        Assert.Equal("second", Secret().SecretServerSide)

        ' A REST step signs its own request to the same service.
        Dim Rest = Function(secretKey As String)
                       Dim r As New clsHttpRest With {.URL = "https://secretsmanager.us-east-1.amazonaws.com/", .Verb = "POST", .ContentType = "application/x-amz-json-1.1",
                           .PostBody = "{""SecretId"":""ThinkAutomation/crm/aws""}"}
                       r.Addheader("X-Amz-Target", "secretsmanager.GetSecretValue")
                       r.SetAWSAuth(New clsChilkatHttpAuth With {.AWS = True, .AWSAccessKey = "AKIASTANDIN000000001", .AWSSecretKey = secretKey, .AWSRegion = "US-East-1", .AWSService = "SecretsManager"})
                       Return r
                   End Function
        Dim signed = Rest("stand-in-aws-secret")
        Assert.Contains("""SecretString"":""second""", signed.SendRequest())
        Assert.True(signed.LastStatusSuccess)
        Dim wrong = Rest("not-the-key")
        Assert.Contains("InvalidSignatureException", wrong.SendRequest())
        Assert.Equal(403, wrong.LastStatus)

        Secret().Delete()
        Dim gone = Secret()
        Assert.Equal("", gone.SecretServerSide)
        Assert.Contains("ResourceNotFoundException", gone.LastError)
    End Sub

End Class
