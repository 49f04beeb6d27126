' A stored knowledge record whose text is turned into keywords, embeddings, a token count and a
' bucket label. AppendText builds Text and TextLength. Tokenize then works from ContentToEmbed: it
' runs the tokenizer, calls the configured embeddings provider, and sets Bucket from the resulting
' keywords. When ExcludeCount is set and a provider exists, it first reads and later fills
' KnowledgeStoreSearchItemCache under a SHA1 hash of that content. LastError is reset at the start
' of every Tokenize call.
Imports LiteDB
Imports Newtonsoft.Json

Public Class clsKnowledgeStoreItem

    Public Property _id As String
    Public Property Bucket As String
    Public Property Text As String
    Public Property Tag As String
    Public Property Embeddings As String
    Public Property Keywords As String
    Public Property Dated As Date
    Public Property Tokens As Integer
    Public Property TextLength As Integer
    Private strLastError As String = ""

    <BsonIgnore>
    <JsonIgnore>
    Public ReadOnly Property LastError As String
        Get
            Return strLastError
        End Get
    End Property

    Public Sub New()
        Dated = Now.ToUniversalTime
    End Sub

    Public Overrides Function ToString() As String
        Return JsonConvert.SerializeObject(Me, TGlobals.JsonSettings)
    End Function

    ''' <summary>
    ''' Empty input is ignored. HTML containing a body tag is converted to plain text, and new text
    ''' is separated from existing text by a blank line, so "A " plus "B" gives "A", a blank line,
    ''' then "B".
    ''' </summary>
    Public Sub AppendText(AppendText As String)
        Try

            If Not String.IsNullOrEmpty(AppendText) Then
                If ExtensionMethods.IsHtml(AppendText) AndAlso ExtensionMethods.ContainsTag(AppendText, "body") Then
                    AppendText = ExtensionMethods.HTMLToPlainText(AppendText, True, 300, "")
                End If
                AppendText = ExtensionMethods.TrimStartIfEqualToRepeat(AppendText, "#")
                AppendText = ExtensionMethods.TrimEndIfEqualToRepeat(AppendText, "-")
                AppendText = AppendText.Trim

                If Not String.IsNullOrEmpty(Text) Then
                    Text = String.Format("{0}{1}{2}{3}", Text.Trim, vbCrLf, vbCrLf, AppendText)
                Else
                    Text = AppendText
                End If
                TextLength = Text.Length
            End If

        Catch ex As Exception
            TGlobals.SystemError("clsKnowledgeStoreItem.AppendText", "")
        End Try
    End Sub

    ''' <summary>
    ''' ExcludeCount both removes counts from the keywords and enables the hash cache, and it does
    ''' so only when an embeddings provider is configured.
    ''' </summary>
    Public Sub Tokenize(Optional ExcludeCount As Boolean = False)
        Dim EmbeddingsProvider As clsSettingAIProvider
        Dim strContent As String
        Dim boolVectorize As Boolean
        Try

            strLastError = ""
            EmbeddingsProvider = TGlobals.LocalSettings.Settings.AIProviders.AIProviderForEmbeddings
            strContent = ContentToEmbed
            If Not EmbeddingsProvider Is Nothing Then boolVectorize = True

            Dim lstKeywords As List(Of String)
            If ExcludeCount And boolVectorize Then
                Dim ci As clsKnowledgeStoreSearchCacheItem = KnowledgeStoreSearchItemCache.Item(ExtensionMethods.SHA1Hash(strContent, ""))
                If Not ci Is Nothing Then
                    Embeddings = ci.Embeddings
                    Keywords = ci.Keywords
                    Tokens = ci.Tokens
                    Bucket = ci.Bucket
                    ' The method returns early only when the cached embeddings are non-empty.
                    ' Otherwise it falls through and recomputes, overwriting the fields copied
                    ' from the cache.
                    If Not String.IsNullOrEmpty(Embeddings) AndAlso Embeddings.Count > 0 Then Exit Sub
                End If
            End If

            Dim tkn As New clsTokenizer With {
                .RemoveCommonWords = True,
                .RemoveLinks = True,
                .Stem = True,
                .IncludeNumbers = False,
                .IncludeCount = Not ExcludeCount,
                .ReturnTop = 50,
                .SortByCount = True,
                .InputText = strContent}
            lstKeywords = tkn.Tokenize
            Keywords = String.Join(",", lstKeywords)
            ' These are reset before the provider call, so a failed call leaves Tokens at 0 and
            ' Embeddings as an empty string.
            Tokens = 0
            Embeddings = ""

            If boolVectorize Then
                Dim vec As New clsHttpOpenAI(Nothing, EmbeddingsProvider)
                Embeddings = vec(strContent, Nothing)
                If Embeddings Is Nothing Then Embeddings = ""
                ' On error, LastError records the provider's display name with the message, and
                ' Tokens stays 0.
                If vec.LastError.Length > 0 Then
                    strLastError = String.Format("{0} error: {1}", EmbeddingsProvider.DisplayName, vec.LastError)
                Else
                    Tokens = vec.LastUsagePromptTokens
                End If
            End If

            ' Bucket is derived from the Keywords just set above.
            Bucket = BucketText

            ' Only non-empty embeddings are cached, under the same hash used for the lookup.
            If (ExcludeCount And boolVectorize) AndAlso Not String.IsNullOrEmpty(Embeddings) Then
                KnowledgeStoreSearchItemCache.Update(ExtensionMethods.SHA1Hash(strContent, ""), Me)
            End If

        Catch ex As Exception
            TGlobals.SystemError("clsKnowledgeStoreItem.Tokenize", "")
        End Try
    End Sub

    ''' <summary>
    ''' Puts _id as a first line unless Text already starts with it, ignoring case, or _id begins
    ''' with "[". For example, _id "Intro" with Text "Body" gives "Intro", "Body" and a trailing
    ''' line break. With no Text, _id is returned as is.
    ''' </summary>
    <BsonIgnore>
    <JsonIgnore>
    Public ReadOnly Property ContentToEmbed As String
        Get
            Try

                If Not String.IsNullOrEmpty(Text) Then
                    If Not _id Is Nothing Then
                        If Not Text.ToLower.StartsWith(_id.ToLower) And Not _id.StartsWith("[") Then
                            Return String.Format("{0}{1}{2}{3}", _id, vbCrLf, Text, vbCrLf)
                        End If
                        Return String.Format("{0}", Text)
                    End If
                    Return String.Format("{0}", Text)
                End If

                Return _id
            Catch ex As Exception
                Return Text
            End Try
        End Get
    End Property

    <BsonIgnore>
    <JsonIgnore>
    Public ReadOnly Property TotalTokens As Integer
        Get
            Try
                If Tokens > 0 Then Return Tokens
                ' With no reported token count, the estimate is about four characters per token,
                ' so 1000 characters gives 250.
                Return TextLength \ 4
            Catch ex As Exception
                Return 0
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Takes the first ten keywords at most, in stored order, trimming each with TrimTo at a space.
    ''' Numeric words and URLs are skipped, and the rest are joined with spaces.
    ''' </summary>
    <BsonIgnore>
    <JsonIgnore>
    Public ReadOnly Property BucketText As String
        Get
            Try

                Dim lstKeywords As List(Of String) = ExtensionMethods.SplitToList(Keywords, ",", False)
                Dim intCount As Integer = lstKeywords.Count
                If intCount > 0 Then
                    Dim intTake As Integer = 10
                    Dim i As Integer
                    Dim strWord As String
                    Dim sb As New System.Text.StringBuilder
                    If intCount < intTake Then intTake = intCount
                    For i = 1 To intTake
                        strWord = ExtensionMethods.TrimTo(lstKeywords(i - 1), " ")
                        If Not IsNumeric(strWord) And Not ExtensionMethods.IsUrl(strWord) Then
                            If sb.Length > 0 Then sb.Append(" ")
                            sb.Append(strWord)
                        End If
                    Next
                    Return sb.ToString
                End If

                Return ""
            Catch ex As Exception
                Return ""
            End Try
        End Get
    End Property

End Class
