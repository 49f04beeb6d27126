Imports LiteDB
Imports Newtonsoft.Json
Imports System.Web
Imports System.Web.UI

Public Class clsSettingAIProvider
    Public Property Id As String
    Public Property Name As String = ""
    Public Property APIKeyEnc As String = ""
    Public Property OrgKeyEnc As String = ""
    Public Property Models As List(Of clsSettingsAIModel)
    Public Property Model As clsSettingsAIModel
    Public Property Temperature As Decimal = 0
    Public Property EmbeddingsModel As String = "text-embedding-3-small"
    Public Property EmbeddingsSize As Integer = 768
    Public Property DeploymentEndpoint As String = ""
    Public Property DeploymentEmbeddingsEndpoint As String = ""
    Public Property OptimaEndpoint As String = ""
    Public Property OptimaUsingEmbeddings As Boolean
    Public Property DefaultMaxTokens As Integer = 128000
    Public Property Moderated As Boolean
    Public Property IsDefault As Boolean
    Private strLastError As String = ""
    Private _Provider As AIProviderType
    Public Property Provider As AIProviderType
        Get
            Return _Provider
        End Get
        Set(value As AIProviderType)
            ' Assigning the current value does nothing, so re-saving an unchanged provider keeps
            ' edited models. For the same reason, an object whose provider stays at the enum's
            ' default member never gets SetDefaults through this setter.
            If value <> _Provider Then
                _Provider = value
                SetDefaults()
            End If
        End Set
    End Property
    Public Sub New()
        MyBase.New()
        Id = UniqueKey
    End Sub
    ''' <summary>
    ''' OpenAI, Grok and Gemini replace Models outright, discarding any added models, and set Model
    ''' to the provider default. Optima keeps an existing list. Azure empties the list but leaves
    ''' Model and DefaultMaxTokens unchanged.
    ''' </summary>
    Public Sub SetDefaults()
        Select Case _Provider
            Case AIProviderType.Optima
                Name = "OptimaGPT"
                DefaultMaxTokens = 4096
                If Models Is Nothing Then
                    Models = New List(Of clsSettingsAIModel)
                End If
            Case AIProviderType.OpenAI
                Name = "OpenAI"
                Models = New List(Of clsSettingsAIModel)
                Model = OpenAIDefaultModel
                Models.Add(Model)
                DefaultMaxTokens = 1047576
                EmbeddingsSize = 768
                EmbeddingsModel = "text-embedding-3-small"
                Dim AIModel As New clsSettingsAIModel
                AIModel.Name = "gpt-4.1"
                AIModel.MaxTokens = 1047576
                Models.Add(AIModel)
                AIModel = New clsSettingsAIModel
                AIModel.Name = "gpt-4.1-mini"
                AIModel.MaxTokens = 1047576
                Models.Add(AIModel)
                AIModel = New clsSettingsAIModel
                AIModel.Name = "gpt-4o"
                AIModel.MaxTokens = 128000
                Models.Add(AIModel)
                AIModel = New clsSettingsAIModel
                AIModel.Name = "gpt-3.5-turbo-16k"
                AIModel.MaxTokens = 16385
                Models.Add(AIModel)
                AIModel = New clsSettingsAIModel
                AIModel.Name = "gpt-3.5-turbo"
                AIModel.MaxTokens = 16385
                Models.Add(AIModel)
            Case AIProviderType.Azure
                Name = "Azure"
                Models = New List(Of clsSettingsAIModel)
            Case AIProviderType.Grok
                Name = "Grok"
                Models = New List(Of clsSettingsAIModel)
                Model = GrokAIDefaultModel
                ' The default model is added as the same instance held in Model, so edits to one
                ' show in the other.
                Models.Add(Model)
                DefaultMaxTokens = 131072
                Dim AIModel As New clsSettingsAIModel
                AIModel.Name = "grok-3"
                ' Reads DefaultMaxTokens, so it must stay after the assignment above.
                AIModel.MaxTokens = DefaultMaxTokens
                Models.Add(AIModel)
            Case AIProviderType.Gemini
                Name = "Gemini"
                Models = New List(Of clsSettingsAIModel)
                Model = GeminiDefaultModel
                Models.Add(Model)
                DefaultMaxTokens = 1048576
                EmbeddingsSize = 768
                EmbeddingsModel = "text-embedding-004"
                Dim AIModel As New clsSettingsAIModel
                AIModel.Name = "gemini-2.0-flash"
                AIModel.MaxTokens = DefaultMaxTokens
                Models.Add(AIModel)
        End Select
    End Sub
    <JsonIgnore> Public ReadOnly Property UsingEmbeddings As Boolean
        Get
            Select Case Provider
                Case AIProviderType.OpenAI
                    Return True
                Case AIProviderType.Azure
                    ' Azure embeddings only work when a separate embeddings deployment URL is set.
                    If Not String.IsNullOrEmpty(DeploymentEmbeddingsEndpoint) Then
                        Return True
                    Else
                        Return False
                    End If
                Case AIProviderType.Optima
                    Return OptimaUsingEmbeddings
                Case AIProviderType.Gemini
                    Return True
                Case Else
                    Return False
            End Select
        End Get
    End Property
    <JsonIgnore> Public ReadOnly Property ActionDescription As String
        Get
            Try
                Dim res As String = MarkUp("Using", "", False)
                res += MarkUp(DisplayName, "", True)
                If Moderated And UsesModeration Then
                    res += MarkUp("(Moderated)", Theme.SyntaxColor.Param3, False)
                End If
                Return res
            Catch
                Return ""
            End Try
        End Get
    End Property
    <JsonIgnore> Public ReadOnly Property EmbeddingsDescription As String
        Get
            Dim res = $"{EmbeddingsModel} ({EmbeddingsSize} dimensions)"
            If Provider = AIProviderType.Optima AndAlso (Not OptimaUsingEmbeddings _
                Or String.IsNullOrEmpty(EmbeddingsModel) _
                Or EmbeddingsSize = 0) Then
                res = "Not configured for embeddings"
            End If
            Return res
        End Get
    End Property
    <JsonIgnore> Public ReadOnly Property DisplayName As String
        Get
            Dim res As String
            If Not String.IsNullOrEmpty(Name) Then
                ' Example: Name "Support bot" with OpenAI and gpt-4.1-mini gives "Support bot
                ' (OpenAI) [gpt-4.1-mini]". A default Grok setup shows "Grok (xAI) [grok-3-mini]",
                ' because ProviderName is "xAI".
                If Name <> ProviderName Then
                    res = $"{Name} ({ProviderName})"
                Else
                    res = ProviderName
                End If
            Else
                res = ProviderName
            End If
            Select Case Provider
                Case AIProviderType.Optima, AIProviderType.OpenAI, AIProviderType.Grok, AIProviderType.Gemini
                    If Me.Model IsNot Nothing Then
                        res += $" [{Me.Model.Name}]"
                    End If
            End Select
            Return res
        End Get
    End Property
    <JsonIgnore> Public ReadOnly Property ProviderName As String
        Get
            Select Case Provider
                Case AIProviderType.OpenAI
                    Return "OpenAI"
                Case AIProviderType.Azure
                    Return "Azure"
                Case AIProviderType.Optima
                    Return "Optima"
                Case AIProviderType.Grok
                    Return "xAI"
                Case AIProviderType.Gemini
                    Return "Gemini"
                Case Else
                    Return ""
            End Select
        End Get
    End Property
    <JsonIgnore> Public ReadOnly Property Authorization As String
        Get
            Select Case Provider
                Case AIProviderType.Azure
                    ' Azure receives the bare key without the Bearer prefix.
                    Return APIKey
                Case Else
                    Return $"Bearer {APIKey}"
            End Select
        End Get
    End Property
    <JsonIgnore> Public ReadOnly Property UsesModeration As Boolean
        Get
            If Provider = AIProviderType.OpenAI Or Provider = AIProviderType.Grok Or Provider = AIProviderType.Gemini Then
                Return True
            End If
            Return False
        End Get
    End Property
    <JsonIgnore> Public ReadOnly Property SupportsJsonResponse As Boolean
        Get
            ' Azure and Gemini always return True. For other providers the model name must match
            ' one of these exactly, including case, so Optima and Grok models return False.
            If Provider = AIProviderType.Azure Or Provider = AIProviderType.Gemini Then Return True
            Select Case Model.Name
                Case "gpt-3.5-turbo-1106",
                     "gpt-4-1106-preview",
                     "gpt-4-turbo",
                     "gpt-4o",
                     "gpt-4o-mini",
                     "gpt-4.1",
                     "gpt-4.1-mini"
                    Return True
            End Select
            Return False
        End Get
    End Property
    <JsonIgnore> Public ReadOnly Property CompletionEndpoint As String
        Get
            ' Azure uses its single deployment URL for completions, responses, moderations and
            ' models alike.
            If Provider = AIProviderType.Azure Then
                Return DeploymentEndpoint
            Else
                ' EndPoint always ends in "/" for non-Azure providers, so the path is appended
                ' directly.
                Return $"{EndPoint}chat/completions"
            End If
        End Get
    End Property
    <JsonIgnore> Public ReadOnly Property ResponsesEndpoint As String
        Get
            If Provider = AIProviderType.Azure Then
                Return DeploymentEndpoint
            Else
                Return $"{EndPoint}responses"
            End If
        End Get
    End Property
    <JsonIgnore> Public ReadOnly Property EmbeddingsEndPoint As String
        Get
            If Provider = AIProviderType.Azure Then
                Return DeploymentEmbeddingsEndpoint
            Else
                Return $"{EndPoint}embeddings"
            End If
        End Get
    End Property
    <JsonIgnore> Public ReadOnly Property ModerationsEndPoint As String
        Get
            If Provider = AIProviderType.Azure Then
                Return DeploymentEndpoint
            Else
                Return $"{EndPoint}moderations"
            End If
        End Get
    End Property
    <JsonIgnore> Public ReadOnly Property ModelsEndPoint As String
        Get
            If Provider = AIProviderType.Azure Then
                Return DeploymentEndpoint
            Else
                Return $"{EndPoint}models"
            End If
        End Get
    End Property
    <JsonIgnore> Public ReadOnly Property EndPoint As String
        Get
            Select Case Provider
                Case AIProviderType.Optima
                    Return OptimaGPTEndPointURL
                Case AIProviderType.Grok
                    Return "https://api.x.ai/v1/"
                Case AIProviderType.Azure
                    Return DeploymentEndpoint
                Case AIProviderType.Gemini
                    Return "https://generativelanguage.googleapis.com/v1beta/openai/"
                Case Else
                    Return "https://api.openai.com/v1/"
            End Select
        End Get
    End Property
    ''' <summary>
    ''' Only APIKeyEnc is persisted; this plain-text view is ignored by both LiteDB and JSON.
    ''' </summary>
    <BsonIgnore> <JsonIgnore> Public Property APIKey As String
        Get
            Return APIKeyEnc.DecryptStringFromBase64
        End Get
        Set(value As String)
            APIKeyEnc = value.EncryptStringToBase64
        End Set
    End Property
    <BsonIgnore> <JsonIgnore> Public Property OrgKey As String
        Get
            Return OrgKeyEnc.DecryptStringFromBase64
        End Get
        Set(value As String)
            OrgKeyEnc = value.EncryptStringToBase64
        End Set
    End Property
    <JsonIgnore> Public ReadOnly Property OptimaEnabled As Boolean
        Get
            ' For Optima, EndPoint is built with a localhost fallback, so the stored key is the
            ' deciding test.
            If Provider = AIProviderType.Optima And
                Not String.IsNullOrEmpty(EndPoint) And
                Not String.IsNullOrEmpty(APIKeyEnc) Then Return True
            Return False
        End Get
    End Property
    ''' <summary>
    ''' This is the class's default indexed property and it changes Models, e.g. provider("name",
    ''' 4096). A case-insensitive duplicate returns False. If Models is Nothing the Add throws and
    ''' the Catch returns False.
    ''' </summary>
    <JsonIgnore> Default Public ReadOnly Property AddModel(Name As String, MaxTokens As Integer) As Boolean
        Get
            Try
                If Models IsNot Nothing Then
                    For Each AModel In Models
                        If AModel.Name.ToLower = Name.ToLower Then Return False
                    Next
                End If
                Dim data As New clsSettingsAIModel
                data.Name = Name
                data.MaxTokens = MaxTokens
                Models.Add(data)
                Return True
            Catch
                Return False
            End Try
        End Get
    End Property
    ''' <summary>
    ''' Sets the context size of the listed model with this name (ignoring case), and of the
    ''' selected Model when it has that name. True only when a size changed, so callers know to
    ''' save; a name not in Models changes nothing.
    ''' </summary>
    Public Function ModelSetContextSize(Name As String, MaxTokens As Integer) As Boolean
        Dim Changed As Boolean
        If Models IsNot Nothing Then
            For Each AModel In Models
                If String.Equals(AModel.Name, Name, StringComparison.OrdinalIgnoreCase) AndAlso AModel.MaxTokens <> MaxTokens Then
                    AModel.MaxTokens = MaxTokens
                    Changed = True
                End If
            Next
        End If
        If Model IsNot Nothing AndAlso String.Equals(Model.Name, Name, StringComparison.OrdinalIgnoreCase) AndAlso Model.MaxTokens <> MaxTokens Then
            Model.MaxTokens = MaxTokens
            Changed = True
        End If
        Return Changed
    End Function
    ''' <summary>
    ''' The name match is case-insensitive. An unknown name on OpenAI, Grok or Gemini returns the
    ''' provider default model rather than the requested name, and appends it to Models if absent. Other
    ''' providers get a new 128000-token model with the requested name that is not added to the
    ''' list.
    ''' </summary>
    Public ReadOnly Property ModelForName(Name As String) As clsSettingsAIModel
        Get
            Try
                If Models IsNot Nothing Then
                    For Each AModel In Models
                        If AModel.Name.ToLower = Name.ToLower Then Return AModel
                    Next
                End If
                Select Case Provider
                    Case AIProviderType.OpenAI
                        Dim data = OpenAIDefaultModel
                        If Not Models.Exists(Function(m) m.Name.ToLower = data.Name.ToLower) Then Models.Add(data)
                        Return data
                    Case AIProviderType.Grok
                        Dim data = GrokAIDefaultModel
                        If Not Models.Exists(Function(m) m.Name.ToLower = data.Name.ToLower) Then Models.Add(data)
                        Return data
                    Case AIProviderType.Gemini
                        Dim data = GeminiDefaultModel
                        If Not Models.Exists(Function(m) m.Name.ToLower = data.Name.ToLower) Then Models.Add(data)
                        Return data
                    Case Else
                        Dim data As New clsSettingsAIModel
                        data.Name = Name
                        data.MaxTokens = 128000
                        Return data
                End Select
            Catch
                Return Nothing
            End Try
        End Get
    End Property
    <JsonIgnore> Public ReadOnly Property OpenAIDefaultModel As clsSettingsAIModel
        Get
            Dim data As New clsSettingsAIModel
            data.Name = "gpt-4.1-mini"
            data.MaxTokens = 1047576
            Return data
        End Get
    End Property
    <JsonIgnore> Public ReadOnly Property GrokAIDefaultModel As clsSettingsAIModel
        Get
            Dim data As New clsSettingsAIModel
            data.Name = "grok-3-mini"
            data.MaxTokens = 131072
            Return data
        End Get
    End Property
    <JsonIgnore> Public ReadOnly Property GeminiDefaultModel As clsSettingsAIModel
        Get
            Dim data As New clsSettingsAIModel
            data.Name = "gemini-2.0-flash-lite"
            data.MaxTokens = 1048576
            Return data
        End Get
    End Property
    <JsonIgnore> <BsonIgnore> Public ReadOnly Property EmbeddingsDefaultThreshold As Double
        Get
            ' Both 768 and 1024 dimensions map to 0.3, 1536 maps to 0.35, and any other size maps
            ' to 0.25.
            Select Case EmbeddingsSize
                Case Is = 768, 1024
                    Return 0.3
                Case Is = 1536
                    Return 0.35
                Case Else
                    Return 0.25
            End Select
        End Get
    End Property
    <JsonIgnore> <BsonIgnore> Public ReadOnly Property EmbeddingsMaxTextLength As Integer
        Get
            Select Case Provider
                Case AIProviderType.OpenAI, AIProviderType.Azure
                    Return 20000
                Case AIProviderType.Gemini
                    Return 6000
                Case AIProviderType.Grok
                    ' Grok is never reported as using embeddings, so zero length is returned.
                    Return 0
                Case AIProviderType.Optima
                    If Model IsNot Nothing Then
                        ' Example: a 4096-token Optima model allows 12288 characters.
                        Return Model.MaxTokens * 3
                    End If
                    Return 6000
                Case Else
                    Return 0
            End Select
        End Get
    End Property
    ''' <summary>
    ''' Uses integer division: 1047576 gives 349192, 128000 gives 42666, and 16385 gives 8192. With
    ''' no model the result is 16384.
    ''' </summary>
    <JsonIgnore> <BsonIgnore> Public ReadOnly Property AddContextDefaultMaxTokens As Integer
        Get
            If Model IsNot Nothing Then
                If Model.MaxTokens > 100000 Then
                    Return Model.MaxTokens \ 3
                Else
                    Return Model.MaxTokens \ 2
                End If
            End If
            Return 16384
        End Get
    End Property
    Public ReadOnly Property ModelMaxTokens(Name As String) As Integer
        Get
            Try
                If String.IsNullOrEmpty(Name) Then Return DefaultMaxTokens
                If Models IsNot Nothing Then
                    ' Both sides are lowered, and the requested name is also trimmed.
                    Name = Name.ToLower.Trim
                    For Each AModel In Models
                        If AModel.Name.ToLower = Name Then Return AModel.MaxTokens
                    Next
                End If
                Return DefaultMaxTokens
            Catch
                ' Nothing in an Integer property yields 0.
                Return Nothing
            End Try
        End Get
    End Property
    <JsonIgnore> Public ReadOnly Property OptimaGPTEndPointURL As String
        Get
            Try
                Dim res As String = OptimaEndpoint
                If String.IsNullOrEmpty(res) Then res = "localhost"
                res = res.TrimStartIfEqualTo("//")
                If Not res.StartsWith("http") Then res = $"https://{res}"
                If Not res.Substring(9).Contains(":") Then res = $"{res}:8443"
                res = res.AppendForwardSlashIfMissing
                If Not res.EndsWith("/v1/") Then res += "v1/"
                Return res
            Catch
                Return ""
            End Try
        End Get
    End Property
    Public Function VerifyOptima() As String
        Try
            If Provider <> AIProviderType.Optima Then Return "Provider is not Optima"
            Dim CheckEndPoint As String = OptimaGPTEndPointURL.TrimEndIfEqualTo("/v1/")
            CheckEndPoint += "/optima/v1/capabilities"
            Dim auth As clsChilkatHttpAuth = Nothing
            If Not String.IsNullOrEmpty(APIKey) Then
                auth = New clsChilkatHttpAuth
                auth.OAuthToken = APIKey
            End If
            Dim res = LocalSettings.ChilkatFunctions.HTTPGetPage(CheckEndPoint, auth, "")
            If res.Success Then
                Dim apires = res.Response
                If apires.IsJson Then
                    Dim json As New Chilkat.JsonObject
                    If json.Load(apires) Then
                        ' This value can still be switched to True by GetOptimaModels just below,
                        ' when the server lists an embedding model.
                        OptimaUsingEmbeddings = json.BoolOf("canEmbed")
                        If Not json.BoolOf("canChat") Then Return "This OptimaGPT server is not configured."
                        ' GetOptimaModels clears Models before requesting, so if the request fails
                        ' the list is left empty and the model check below returns the
                        ' invalid-model message.
                        GetOptimaModels()
                        Dim ok As Boolean = False
                        If Models IsNot Nothing Then
                            For Each item In Models
                                ' Unlike the other lookups in this class, this match is
                                ' case-sensitive.
                                If item.Name = Model.Name Then
                                    ok = True
                                    Exit For
                                End If
                            Next
                        End If
                        If Not ok Then Return "Invalid OptimaGPT model specified."
                    End If
                End If
                ' An empty string means success; a reply that is not JSON or will not load also
                ' lands here.
                Return ""
            Else
                Return $"Error connecting to OptimaGPT Server on {CheckEndPoint}: {res.ErrorText}"
            End If
        Catch
            Return $"Error connecting to OptimaGPT Server: {Err.Description}"
        End Try
    End Function
    Public Function GetOptimaModels() As Boolean
        Try
            If Models Is Nothing Then
                Models = New List(Of clsSettingsAIModel)
            Else
                ' The list is emptied before the request is made, so any failure below leaves no
                ' models at all.
                Models.Clear()
            End If
            Dim CheckEndPoint As String = OptimaGPTEndPointURL.TrimEndIfEqualTo("/v1/")
            CheckEndPoint += "/optima/v1/models"
            Dim auth As clsChilkatHttpAuth = Nothing
            If Not String.IsNullOrEmpty(APIKey) Then
                auth = New clsChilkatHttpAuth
                auth.OAuthToken = APIKey
            End If
            Dim res = LocalSettings.ChilkatFunctions.HTTPGetPage(CheckEndPoint, auth, "")
            If res.Success Then
                Dim apires = res.Response
                If apires.IsJson Then
                    Dim json As New Chilkat.JsonObject
                    If json.Load(apires) Then
                        Dim jarr As Chilkat.JsonArray = json.ArrayOf("chat_models")
                        If jarr IsNot Nothing AndAlso jarr.Size > 0 Then
                            Dim jobj As Chilkat.JsonObject
                            Dim jmodel As clsSettingsAIModel
                            For i = 0 To jarr.Size - 1
                                jobj = jarr.ObjectAt(i)
                                jmodel = New clsSettingsAIModel()
                                jmodel.Name = jobj.StringOf("name")
                                jmodel.MaxTokens = jobj.IntOf("ctx_max")
                                ' Entries with a missing or zero ctx_max are dropped.
                                If jmodel.MaxTokens > 0 Then
                                    Models.Add(jmodel)
                                End If
                            Next
                        End If
                        jarr = json.ArrayOf("embed_models")
                        If jarr IsNot Nothing AndAlso jarr.Size > 0 Then
                            ' Only the first embedding model is used; its dimensions replace
                            ' EmbeddingsSize.
                            Dim jEmbed As Chilkat.JsonObject = jarr.ObjectAt(0)
                            Me.EmbeddingsModel = jEmbed.StringOf("name")
                            Me.EmbeddingsSize = jEmbed.IntOf("dimensions")
                            If Not String.IsNullOrEmpty(EmbeddingsModel) And EmbeddingsSize > 0 Then
                                OptimaUsingEmbeddings = True
                            End If
                        End If
                    End If
                End If
                If Models.Count > 0 Then
                    Return True
                Else
                    ' strLastError is only ever written on failure, so after a success it may
                    ' still hold an earlier message.
                    strLastError = "No models configured."
                    Return False
                End If
            Else
                strLastError = $"Error connecting to OptimaGPT on {CheckEndPoint}: {res.ErrorText}"
                Return False
            End If
        Catch
            strLastError = Err.Description
            Return False
        End Try
    End Function
    <JsonIgnore> Public ReadOnly Property LastError() As String
        Get
            Return strLastError
        End Get
    End Property
End Class
''' <summary>
''' One selectable model and its context size in tokens; ToString gives, for example, "gpt-4o (Max
''' Tokens 128000)".
''' </summary>
Public Class clsSettingsAIModel
    Public Sub New()
        MyBase.New()
    End Sub
    Public Property Name As String = ""
    Public Property MaxTokens As Integer
    Public Overrides Function ToString() As String
        Return $"{Name} (Max Tokens {MaxTokens})"
    End Function
End Class
