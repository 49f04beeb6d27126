' Holds the settings of an "Ask AI" action, stored as a database document and as JSON, and renders
' them as marked-up text for display. The provider is kept twice: as a persisted id, and as a
' settings object that is looked up from the local settings on first read and dropped whenever the
' id changes. ActionDescription reads most of the public properties and picks a wording for adding
' context, clearing or prompting; every variant ends with the assignment target.
Imports System.ComponentModel
Imports Newtonsoft.Json
Imports LiteDB
Imports System.Web.UI
Imports Talon

Public Class clsActionOpenAI

    ' _id is a common property for db
    Public Property _id As String
    Public Property ClassName As String
    Public Property ClassDesc As String
    ''' <summary>
    ''' Both the database mapper and JSON skip this property, so its value is not stored and comes
    ''' from the constructor.
    ''' </summary>
    <BsonIgnore()>
    <JsonIgnore()>
    Public Property ClassGroup As String
    ''' <summary>
    ''' Backing field for ProviderId. It is the persisted form of the provider, while ThisProvider
    ''' only caches the object the id resolves to.
    ''' </summary>
    Private strProviderId As String = ""
    Public Property ProviderId As String
        Get
            Return strProviderId
        End Get
        Set(value As String)
            ' Only a real change drops the cached provider, so the next read of Provider looks the
            ' new id up again; assigning the same id keeps the cache.
            If value <> strProviderId Then
                strProviderId = value
                ThisProvider = Nothing

            End If
        End Set
    End Property
    Public Property ConversationId As String
    Public Property SystemPrompt As String
    Public Property Prompt As String
    Public Property PromptImage As String
    Public Property MaxPreviousChatLines As Integer
    Public Property JsonResponse As Boolean
    Public Property RateLimitRetries As Integer
    Public Property Temperature As Decimal
    Public Property AddContext As Boolean
    Public Property ClearContext As Boolean
    Public Property AddContextFromKB As Boolean
    Public Property AddContextFromVectorDatabase As Boolean
    Public Property AddContextFromFTS As Boolean
    Public Property AddContextText As String
    Public Property AddContextTextRequired As Boolean
    Public Property AddContextForSearch As String
    Public Property AddContextCollectionName As String
    Public Property AddContextReturnTop As Integer
    Public Property AddContextMaxTokens As Integer
    Public Property AddContextSearchSimilartyThreshold As Double
    Public Property AddContextSearchAssignTopTitleTo As String
    Public Property AddContextSearchAssignTopTagTo As String
    Public Property AutoCompressConversation As Boolean
    Public Property AssignTo As String
    Public Property AssignUsageTokensTo As String
    Public Property AIType As AIProviderType
    Public Property APIKey As String
    Public Property OrgKey As String
    Public Property Model As String
    Public Property MaxTokens As Integer

    Private strLastError As String = ""

    ''' <summary>
    ''' The Provider getter fills this cache lazily and the ProviderId setter clears it; as a
    ''' private field it is not persisted.
    ''' </summary>
    Private ThisProvider As clsSettingAIProvider

    Public Sub New()
        ClassName = "OpenAI"
        ClassDesc = "Ask AI"
        ClassGroup = "AI"
        ConversationId = "%Msg_ConversationId%"
        SystemPrompt = ""
        Prompt = ""
        PromptImage = ""
        MaxPreviousChatLines = 50
        RateLimitRetries = 2
        Temperature = 0
        AddContextText = ""
        AddContextForSearch = ""
        AddContextCollectionName = ""
        AddContextReturnTop = 10
        AddContextMaxTokens = 32768
        AddContextSearchSimilartyThreshold = 0.2
        AddContextSearchAssignTopTitleTo = ""
        AddContextSearchAssignTopTagTo = ""
        AutoCompressConversation = False
        AssignTo = ""
        AssignUsageTokensTo = ""
        APIKey = ""
        OrgKey = ""
        Model = "gpt-4o-mini"
        MaxTokens = 128000


        _id = UniqueKey
        ' This later assignment overrides the 0 set above, so new actions start at a temperature
        ' of 0.5.
        Temperature = 0.5


    End Sub

    <BsonIgnore()>
    <JsonIgnore()>
    Public Property Provider As clsSettingAIProvider
        Get

            ' The id is resolved against the provider table in the local settings only when
            ' nothing is cached, so later reads reuse the same object until ProviderId changes.
            If ThisProvider Is Nothing Then
                ThisProvider = LocalSettings.Settings.AIProviders(ProviderId)
            End If
            Return ThisProvider
        End Get
        Set(value As clsSettingAIProvider)
            If value IsNot Nothing Then
                ' The object is cached before the id is set, and the ProviderId setter clears the
                ' cache if the Id differs. For example, with current id "a" and a value whose Id
                ' is "b", ThisProvider ends empty, ProviderId is "b", and the next read fetches
                ' "b" from the local settings.
                ThisProvider = value
                ProviderId = value.Id
            Else
                ' Setting Nothing stores an empty id, which clears the cache only when the id was
                ' not already empty.
                ProviderId = ""
            End If
        End Set
    End Property

    <BsonIgnore()>
    <JsonIgnore()>
    Public ReadOnly Property ActionDescription As String
        Get
            Dim strDescr As String = ""

            ' With AddContext set, the first true source decides the wording, checked in the order
            ' knowledge store, vector database, full text; if none is set, the literal context
            ' text is shown instead.
            If AddContext

                strDescr = MarkUp("Add Context", "", False)
                If AddContextFromKB Then
                    strDescr &= String.Format("{0}{1}{2}", MarkUp("From Knowledge Store", "", False), MarkUp($"{AddContextCollectionName}", Theme.SyntaxColor.Param1, False), MarkUp("Search", "", False))
                    strDescr &= MarkUp(AddContextForSearch, Theme.SyntaxColor.Param2, False) & MarkUp("Return", "", False) & MarkUp(AddContextReturnTop.ToString, Theme.SyntaxColor.Param3, False) & MarkUp("Most Relevant", "", False)
                    strDescr &= MarkUpAssignTo(AddContextSearchAssignTopTitleTo, "Assign Top Title To")
                    ' Only the knowledge store wording also reports where the top tag is assigned.
                    strDescr &= MarkUpAssignTo(AddContextSearchAssignTopTagTo, "Assign Top Tag To")
                ElseIf AddContextFromVectorDatabase Then
                    strDescr &= String.Format("{0}{1}{2}", MarkUp("From Vector Database", "", False), MarkUp($"{AddContextCollectionName}", Theme.SyntaxColor.Param1, False), MarkUp("Search", "", False))
                    strDescr &= MarkUp(AddContextForSearch, Theme.SyntaxColor.Param2, False) & MarkUp("Return", "", False) & MarkUp(AddContextReturnTop.ToString, Theme.SyntaxColor.Param3, False) & MarkUp("Most Relevant", "", False)
                    strDescr &= MarkUpAssignTo(AddContextSearchAssignTopTitleTo, "Assign Top Title To")
                ElseIf AddContextFromFTS Then
                    strDescr &= String.Format("{0}{1}{2}", MarkUp("From Full Text", "", False), MarkUp($"{AddContextCollectionName}", Theme.SyntaxColor.Param1, False), MarkUp("Search", "", False))
                    strDescr &= MarkUp(AddContextForSearch, Theme.SyntaxColor.Param2, False) & MarkUp("Return", "", False) & MarkUp(AddContextReturnTop.ToString, Theme.SyntaxColor.Param3, False) & MarkUp("Most Relevant", "", False)
                    strDescr &= MarkUpAssignTo(AddContextSearchAssignTopTitleTo, "Assign Top Title To")
                Else
                    strDescr &= MarkUp(AddContextText, Theme.SyntaxColor.Param1, False)
                    If AddContextTextRequired Then strDescr &= MarkUp("(Required)", Theme.SyntaxColor.Param3, False)
                End If
                ' In this branch the conversation is always named, even when ConversationId is
                ' empty.
                strDescr &= MarkUp("To Conversation", "", False) & MarkUp(ConversationId, Theme.SyntaxColor.Param3, False)

            Else

                ' Without ClearContext, the description lists the prompt, the provider's own
                ' description or a missing-provider notice, the attached file and the Json flag;
                ' with it, only Clear is shown.
                If Not ClearContext Then

                    strDescr &= MarkUp("Say", "", False) & MarkUp(Prompt, Theme.SyntaxColor.Param1, False)
                    If Provider IsNot Nothing Then
                        strDescr &= Provider.ActionDescription
                    Else
                        strDescr &= MarkUp("NO AI PROVIDER", "", False)
                    End If

                    If Not String.IsNullOrEmpty(PromptImage) Then
                        strDescr &= MarkUpUnQuoted("With File", "", False) & MarkUp(PromptImage, Theme.SyntaxColor.Param1, False)
                    End If
                    If JsonResponse Then strDescr &= MarkUp("(As Json)", Theme.SyntaxColor.Param3, False)
                Else
                    strDescr = MarkUp("Clear", "", False)
                End If
                ' Here the conversation is named only when the id is non-empty.
                If Not String.IsNullOrEmpty(ConversationId) Then strDescr &= MarkUp("Conversation", "", False) & MarkUp(ConversationId, Theme.SyntaxColor.Param3, False)


            End If

            ' Every variant ends with the assignment target, rendered by MarkUpAssignTo.
            strDescr &= MarkUpAssignTo(AssignTo, "Assign To")
            Return strDescr
        End Get
    End Property

    ''' <summary>
    ''' Serializes the action to JSON with the shared JsonSettings; the JsonIgnore properties
    ''' ClassGroup, Provider and ActionDescription are left out.
    ''' </summary>
    Public Overrides Function ToString() As String
        Return JsonConvert.SerializeObject(Me, JsonSettings)
    End Function
End Class
