#Region "libs"

Imports System
Imports System.Collections.Generic
Imports System.Text
Imports System.Text.RegularExpressions

#End Region

''' <summary>
''' TA-specific string tokenizer
''' </summary>
Public Class clsTokenizer

#Region "Declarations"
    Public Property InputText As String = ""
    ''' <summary>
    ''' A count is appended only when UniqueWords is on.
    ''' </summary>
    Public Property IncludeCount As Boolean
    Public Property SortByCount As Boolean
    Public Property SortByWord As Boolean
    ''' <summary>
    ''' 0 or less returns every token.
    ''' </summary>
    Public Property ReturnTop As Integer
    Public Property IncludeNumbers As Boolean
    Public Property RemoveCommonWords As Boolean = True
    Public Property RemoveLinks As Boolean = False
    Public Property RemoveLinksQueryString As Boolean = False
    Public Property UniqueWords As Boolean = True
    Public Property Stem As Boolean
    Public Property MaxTokenLength As Integer
    Public Property Sentences As Boolean

    Private Emails As List(Of String)
    Private Links As List(Of String)

    Private intTokens As Integer

#End Region

    ''' <summary>
    ''' Returns the last number of tokens after calling Tokenize (can be result of Tokenize)
    ''' </summary>
    Public ReadOnly Property LastTokenizeCount As Integer
        Get
            ' This is set only when Tokenize finishes without error.
            Return intTokens
        End Get
    End Property

    ''' <summary>
    ''' Triggers a tokenize and returns a comma separated list
    ''' </summary>
    Public ReadOnly Property TokenizeToCommaSeparated As String
        Get
            Try

                ' This runs the full Tokenize, including its changes to InputText and, in
                ' sentence mode, to the settings.
                Dim tokens As List(Of String) = Me.Tokenize
                If tokens IsNot Nothing Then
                    Dim sb As New Text.StringBuilder
                    For Each token As String In tokens
                        ' With IncludeCount, each item is "word n", giving for example
                        ' "invoice 3,order 2".
                        If sb.Length > 0 Then sb.Append(",")
                        sb.Append(token)
                    Next
                    Return sb.ToString
                Else
                    Return ""
                End If

            Catch ex As Exception
                SystemError("clsTokenizer.TokenizeToCommaSeprated", "")
                Return ""
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Get a count without actually constructing and returning the tokens
    ''' We strictly check to see if each token is not a number between tokens
    ''' spaces. That is defacto, unless numbers are included
    ''' </summary>
    Public ReadOnly Property WordCount(Optional Unique As Boolean = False) As Integer
        Get
            Try

                ' Prepare rewrites InputText in place, so afterwards the property holds the
                ' cleaned, lowercased text. A later call processes that text again.
                If String.IsNullOrEmpty(InputText) Then Return 0

                'Cleans and prepares the input text
                Prepare()

                'First tokenization
                Dim Words As List(Of String) = FirstTokenize()
                ' This count has no link extraction, common-word removal or stemming. Links
                ' are split by Prepare into several words.
                If Unique = False Then
                    Return Words.Count
                Else
                    Dim uWords As New List(Of String)
                    For Each Word As String In Words
                        ' List.Contains makes this quadratic in the number of words.
                        If uWords.Contains(Word) = False Then uWords.Add(Word)
                    Next
                    Return uWords.Count
                End If

            Catch
                Return 0
            End Try
        End Get
    End Property

    ''' <summary>
    ''' First-pass tokenization only -- no stemming, and removal of common words (null doubles handled)
    ''' </summary>
    Private Function FirstTokenize() As List(Of String)

        Try

            'We split the input text by space(s) as found
            Dim Words As List(Of String) = InputText.Split(New Char() {" "c}).ToList
            ' Runs of spaces give empty entries, which the length check skips.
            Dim NewWords As New List(Of String)
            Dim KeepWord As Boolean
            Dim strWord As String
            Dim intX As Integer
            For Each strWord In Words

                'Leave out words that are zero length
                If strWord.Length > 0 Then

                    KeepWord = False
                    If Me.IncludeNumbers Then
                        KeepWord = True
                    Else
                        'Does strWord look like a number or date? If not, move ahead
                        If Not IsNumeric(strWord) And Not IsDate(strWord) Then
                            KeepWord = True
                        End If
                    End If

                    If KeepWord Then
                        ' A MaxTokenLength of 0 or less means no limit. Length is checked
                        ' before trailing dots are trimmed.
                        If MaxTokenLength > 0 Then
                            'Too long?
                            If strWord.Length > MaxTokenLength Then KeepWord = False
                        End If
                    End If

                    If KeepWord Then

                        'If we get to here, the word is OK

                        'This a repeating loop to remove all the scenarios
                        'like "pen...."
                        Do
                            ' Trailing dots are stripped one at a time, so "pen...." becomes
                            ' "pen". A lone "." ends the loop unchanged.
                            intX = strWord.Length
                            If strWord.EndsWith(".") Then
                                If strWord.Length > 1 Then
                                    strWord = strWord.Substring(0, intX - 1)
                                Else
                                    intX = 0
                                End If
                            Else
                                intX = 0
                            End If
                        Loop While intX <> 0

                        ' A token containing a run of dashes or equals signs is dropped whole.
                        If strWord.Contains("---") Or
                            strWord.Contains("===") Or
                            strWord.Contains("===") Then strWord = ""

                        If strWord.Length > 0 Then NewWords.Add(strWord)

                    End If

                End If

            Next 'strWord

            Return NewWords

        Catch

            ' Callers then fail on the For Each: WordCount returns 0 and Tokenize logs and
            ' returns Nothing.
            Return Nothing

        End Try

    End Function

    Public ReadOnly Property Tokenize As List(Of String)
        Get

            Try

                'Return simple word list or count of words per word instead?
                Dim ReturnCount As Boolean = IncludeCount

                ' Empty input returns Nothing rather than an empty list and leaves
                ' LastTokenizeCount unchanged.
                If String.IsNullOrEmpty(InputText) Then Return Nothing

                'Setup to return some sentences
                If Sentences Then
                    ' These overwrite the public settings and stay set on the instance after
                    ' the call. ReturnCount was read before this, so the caller's IncludeCount
                    ' still decides whether scores are shown. The tokens themselves are forced
                    ' into the "word count" form that GetTopSentences parses.
                    IncludeCount = True
                    IncludeNumbers = True
                    Stem = True
                    UniqueWords = True
                    RemoveCommonWords = True
                    ' This copy is taken before ExtractLinks and Prepare rewrite InputText,
                    ' because sentence splitting needs the original punctuation.
                    strInputTextRaw = InputText
                End If

                'Must be called before Prep else items will be corrupted
                ExtractLinks()

                'Cleans and prepares the input text
                Prepare()

                'Main stemmer class instance
                If Stem Then Stemmer = New clsStemmer

                'First tokenization
                Dim Words As List(Of String) = FirstTokenize()

                'Holding words for unique_count
                Dim ProcessedWords As New Dictionary(Of String, Integer)
                Dim FinalWords As New List(Of String)

                Dim strWord As String
                Dim commonWord As Boolean
                For Each strWord In Words

                    If RemoveCommonWords Then
                        commonWord = IsCommonWord(strWord)
                    Else
                        commonWord = False
                    End If

                    If Not commonWord Then

                        If Me.Stem Then
                            strWord = Stemmer.stemTerm(strWord)
                        End If

                        ' Counting happens after stemming, so words with the same stem share
                        ' one count.
                        If Me.UniqueWords Then
                            'Could be slow?
                            If ProcessedWords.ContainsKey(strWord) Then
                                ProcessedWords.Item(strWord) += 1 'Increment count
                            Else
                                ProcessedWords.Add(strWord, 1)
                            End If
                        Else
                            ' Without UniqueWords, duplicates are kept and IncludeCount never
                            ' adds a count.
                            FinalWords.Add(strWord)
                        End If

                    End If

                Next

                'Handle extracted links
                If Not RemoveLinks Then
                    ' E-mails are handled inside this same branch, so RemoveLinks drops them
                    ' too. ExtractLinks has already cut both out of the text either way.
                    If Links IsNot Nothing Then
                        For Each strWord In Links
                            If RemoveLinksQueryString Then
                                'Trim out querystring part from link?
                                Dim intPos As Integer = strWord.IndexOf("?")
                                ' A link starting with "?" has intPos 0 and is kept whole.
                                If intPos > 0 Then
                                    strWord = strWord.Substring(0, intPos)
                                End If
                            End If
                            If Me.UniqueWords Then
                                ' A link or e-mail already present keeps its existing count,
                                ' and a new one starts at 1.
                                If Not ProcessedWords.ContainsKey(strWord) Then
                                    ProcessedWords.Add(strWord, 1)
                                End If
                            Else
                                FinalWords.Add(strWord)
                            End If
                        Next
                    End If

                    'Handle extracted emails
                    If Emails IsNot Nothing Then
                        For Each strWord In Emails
                            If Me.UniqueWords Then
                                If Not ProcessedWords.ContainsKey(strWord) Then
                                    ProcessedWords.Add(strWord, 1)
                                End If
                            Else
                                FinalWords.Add(strWord)
                            End If
                        Next
                    End If

                End If

                ' Ordering by count needs UniqueWords. Without it, only SortByWord can apply.
                If Me.SortByCount And Me.UniqueWords Then
                    'This removes doubles of each word!!!
                    Dim tmpArray As New List(Of String)
                    For Each Word As KeyValuePair(Of String, Integer) In ProcessedWords
                        ' Each count is padded to six digits and put in front of its word, so
                        ' a plain string sort orders by count. For example, 12 and "invoice"
                        ' become "000012invoice". Counts must stay below 1,000,000 for the
                        ' fixed six-digit split below to hold.
                        tmpArray.Add(Word.Value.ToString("000000") & Word.Key)
                    Next
                    tmpArray.Sort()
                    Dim intX As Integer
                    ' Walking the ascending list backwards gives the highest count first.
                    ' Equal counts come out in reverse word order.
                    For intX = tmpArray.Count - 1 To 0 Step -1
                        ' Mid is 1-based: Mid(s, 7) is the word after the six digits and
                        ' Mid(s, 1, 6) is the count. CInt drops the zeros, so "000012invoice"
                        ' becomes "invoice 12".
                        FinalWords.Add(Mid(tmpArray(intX), 7) & IIf(Me.IncludeCount, " " & CInt(Mid(tmpArray(intX), 1, 6).ToString), "").ToString)
                    Next
                Else
                    If Me.UniqueWords Then
                        For Each Word As KeyValuePair(Of String, Integer) In ProcessedWords
                            FinalWords.Add(Word.Key & IIf(Me.IncludeCount, " " & Word.Value.ToString, "").ToString)
                        Next
                    End If

                    If Me.SortByWord Then FinalWords.Sort()
                End If

                'Return limited number of items?
                If Me.ReturnTop > 0 And Not Sentences Then
                    ' In sentence mode, ReturnTop limits sentences instead and is passed on as
                    ' topX.
                    If FinalWords.Count > Me.ReturnTop Then FinalWords.RemoveRange(Me.ReturnTop, FinalWords.Count - Me.ReturnTop)
                End If

                ' In sentence mode this is the keyword count, taken before the cap of 100, not
                ' the number of sentences returned.
                intTokens = FinalWords.Count

                'Get sentences
                If Sentences Then
                    'Let's not waste too much time!
                    If FinalWords.Count > 100 Then FinalWords.RemoveRange(100, FinalWords.Count - 100)
                    Return GetTopSentences(strInputTextRaw.SplitIntoSentences, FinalWords, ReturnTop, ReturnCount, SortByCount, SortByWord)
                Else
                    'Return result
                    Return FinalWords
                End If

            Catch
                SystemError("clsTokenizer.Tokenize", "")
                Return Nothing
            End Try

        End Get
    End Property

    Private strInputTextRaw As String = ""

    Private Stemmer As clsStemmer
    Public Function GetTopSentences(sentences As List(Of String), rawKeywords As List(Of String), topX As Integer, IncludeScore As Boolean, SortByCount As Boolean, SortByWord As Boolean) As List(Of String)

        Try

            If sentences Is Nothing Then Return New List(Of String)

            Dim totalSentences As Integer = sentences.Count
            Dim keywordFrequencies As New Dictionary(Of String, Double)
            Dim keywordIDF As New Dictionary(Of String, Double)

            ' Parse raw keywords and frequencies from rawKeywords
            Dim maxFreq As Double
            For Each word In rawKeywords
                ' Only entries of exactly "term count" are used. With plain words, nothing is
                ' parsed and every score stays 0.
                Dim wordParts As String() = word.Split(New Char() {" "c}, StringSplitOptions.RemoveEmptyEntries)
                If wordParts.Length = 2 Then
                    Dim term As String = wordParts(0)
                    Dim frequency As Double = wordParts(1).DblFromString
                    ' A repeated term throws here and the catch returns an empty list.
                    ' Tokenize in unique mode never produces repeats.
                    keywordFrequencies.Add(term, frequency)
                    ' maxFreq starts at 0, but only frequencies above 1 are scored below, so
                    ' the tf division always has maxFreq of 2 or more.
                    If frequency > maxFreq Then maxFreq = frequency
                End If
            Next

            Dim sentencesWithKeyword As Integer

            ' Calculate IDF for keywords
            For Each keyword As String In keywordFrequencies.Keys
                If Not String.IsNullOrEmpty(keyword) Then

                    sentencesWithKeyword = 0 'Reset

                    For Each sentence In sentences

                        ' Sentence words go through the same lowercasing, common-word removal
                        ' and stemming as the keywords, so they can match. Stemmer exists only
                        ' after Tokenize ran with Stem on. Without it this throws and the
                        ' catch returns an empty list.
                        If (From w In Regex.Split(sentence.ToLower, "\W+")
                            Where Not IsCommonWord(w)
                            Select Stemmer.stemTerm(w) Distinct).ToList().Contains(keyword) Then
                            'Sentence contains keyword
                            sentencesWithKeyword += 1
                        End If

                    Next
                    Dim idf As Double
                    If sentencesWithKeyword > 0 Then
                        ' Smoothed IDF never drops below 1. For example, with 10 sentences and
                        ' the keyword in 2: ln(11/3) + 1 ≈ 2.30. A keyword found in every
                        ' sentence scores exactly 1.
                        idf = Math.Log((1 + totalSentences) / (1 + sentencesWithKeyword)) + 1
                        keywordIDF(keyword) = idf
                    Else
                        'No sentences had the keyword in it
                        keywordIDF(keyword) = 0
                    End If
                End If
            Next

            ' Score the sentences using TF-IDF with smoothed frequency
            Dim sentenceScores As New List(Of clsTokenizerScoredSentence)
            For Each sentence In sentences
                Dim score As Double = 0.0
                Dim words As List(Of String) = (Regex.Split(sentence.ToLower(), "\W+")).ToList
                For Each word In words
                    If Not String.IsNullOrEmpty(word) AndAlso Not IsCommonWord(word) Then
                        word = Stemmer.stemTerm(word)
                        If keywordIDF.ContainsKey(word) AndAlso keywordFrequencies.ContainsKey(word) Then
                            If keywordFrequencies(word) > 1 Then 'Don't include single words in score
                                Dim frequency As Double = keywordFrequencies(word)
                                Dim idf As Double = keywordIDF(word)

                                'Smoothed TF component
                                Dim tf As Double = 0.5 + 0.5 * (frequency / maxFreq)
                                score += tf * idf
                            End If
                        End If

                    End If
                Next
                ' Normalize score by sentence length to avoid bias towards longer sentences
                score /= Math.Sqrt(words.Count)

                ' words.Count includes common words and empty pieces from leading or trailing
                ' punctuation. Regex.Split always returns at least one element, so the length
                ' division never divides by zero. For example, 2.0 over 4 words gives 1.0.
                sentenceScores.Add(New clsTokenizerScoredSentence() With {.Sentence = sentence, .Score = score})
            Next

            'Return list ordered by score or by sentence
            ' Order By is stable, so sentences with equal scores keep their order in the
            ' text.
            Dim ranked As List(Of clsTokenizerScoredSentence) = (From x In sentenceScores Distinct Order By x.Score Descending).ToList
            Dim result As New List(Of String)
            Dim lim As Integer
            ' Return the top sentences
            If topX <= 0 Then
                lim = ranked.Count
            Else
                lim = Math.Min(topX, ranked.Count)
            End If
            Dim topScored As List(Of clsTokenizerScoredSentence) = ranked.Take(lim).ToList
            If SortByCount Then
                sentenceScores = topScored
            ElseIf SortByWord Then
                sentenceScores = (From x In topScored Order By x.Sentence).ToList
            Else
                sentenceScores = sentenceScores.Intersect(topScored).ToList
            End If


            For i As Integer = 0 To lim - 1
                If IncludeScore Then
                    ' Scores print with two integer digits, so 1.5 shows as "01.50".
                    result.Add($"{sentenceScores(i).Score:00.00} {sentenceScores(i).Sentence}")
                Else
                    result.Add(sentenceScores(i).Sentence)
                End If
            Next
            Return result

        Catch
            SystemError("clsTokenizer.GetTopSentences", "")
            Return New List(Of String)
        End Try

    End Function

    Private Sub ExtractLinks()

        Dim strLink As String

        Try

            ' E-mail addresses are taken out before URLs, so URL extraction only sees what
            ' remains. Both must run before Prepare, which turns "/", ":", "?" and "=" into
            ' spaces.
            Emails = InputText.ExtractEmailAddressesToListFast(True)
            If Emails IsNot Nothing Then
                For Each strLink In Emails
                    InputText = InputText.ReplaceCaseInsensitive(strLink, " ")
                Next
            End If

            Links = InputText.ExtractURLSToList
            If Links IsNot Nothing Then
                ' Sorting and then reversing puts a link after any longer link that starts
                ' with it. The longer one is replaced first, so the shorter one cannot cut it
                ' in half.
                Links.Sort()
                Links.Reverse()
                For Each strLink In Links
                    InputText = InputText.ReplaceCaseInsensitive(strLink, " ")
                Next
            End If

        Catch
            SystemError("clsTokenizer.ExtractLinks", "")
        End Try

    End Sub

    Private Sub Prepare()

        Dim chrData() As Char

        Try

            'String is html?
            If ((InputText.IndexOf("<") <> -1) And (InputText.IndexOf(">") <> -1)) Then
                InputText = InputText.HTMLToPlainText(True, 300, "")
            End If

            'Simple trim -- better performance than with NewWords in FirstTokenize()
            'Keep case sensitive? -- Probably Only when comparing to exclusion list!!!
            InputText = InputText.ToLower.Trim

            'Replace only these as they are likely
            'to be "inline"
            InputText = InputText.Replace(vbCr, " ")
            InputText = InputText.Replace(vbTab, " ")

            If InputText.Length > 0 Then

                'Unicode quotes become single ansi quotes
                Call ReplaceUnicodeQuotes(InputText)

                'Some inline single and double quotes
                'We replace single and double with spaces
                Call RemoveQuotes(InputText, "'")
                ' RemoveQuotes only strips quotes at word edges. An apostrophe inside a word
                ' survives until the character filter deletes it, so "don't" becomes "dont".
                Call RemoveQuotes(InputText, "`")
                Call RemoveQuotes(InputText, Chr(34))

                'Remove all repeating characters. We can increase these in the function if required
                InputText = InputText.RemoveRepeatingCharacter("!")
                InputText = InputText.RemoveRepeatingCharacter("-")
                InputText = InputText.RemoveRepeatingCharacter("=")
                InputText = InputText.RemoveRepeatingCharacter(".")
                InputText = InputText.RemoveRepeatingCharacter(",")
                InputText = InputText.RemoveRepeatingCharacter("?")

                'Replace all other known inline features
                If InputText.Contains(vbCrLf) Then InputText = InputText.Replace(vbCrLf, " ")
                If InputText.Contains(vbLf) Then InputText = InputText.Replace(vbLf, " ")
                If InputText.Contains(vbCr) Then InputText = InputText.Replace(vbCr, " ")
                If InputText.Contains("&") Then InputText = InputText.Replace("&", " and ")

                'Remove all combinations of !?.
                If InputText.IndexOf("?!") <> -1 Then InputText = InputText.Replace("?!", "?")
                If InputText.IndexOf("!?") <> -1 Then InputText = InputText.Replace("!?", "?")
                If InputText.IndexOf(".!") <> -1 Then InputText = InputText.Replace(".!", "!")
                If InputText.IndexOf(".?") <> -1 Then InputText = InputText.Replace(".?", "?")
                If InputText.IndexOf("!.") <> -1 Then InputText = InputText.Replace("!.", "!")
                If InputText.IndexOf("?.") <> -1 Then InputText = InputText.Replace("?.", "?")

                'Apply character filter
                chrData = InputText.ToCharArray
                ' Any character not listed is deleted without a space, so text on either side
                ' of it joins. The "&" was already turned into " and " above so that it is not
                ' lost here.
                chrData = Array.FindAll(chrData, (Function(c) Char.IsLetterOrDigit(c) OrElse Char.IsWhiteSpace(c) OrElse c = "."c OrElse c = ";"c OrElse c = ":"c OrElse c = "\"c OrElse c = "/" OrElse c = ","c OrElse c = "!"c OrElse c = "?"c OrElse c = "-"c OrElse c = "="c OrElse c = "@"c))
                InputText = New String(chrData)

                'Remove all combinations of whitespace with punctuation
                If InputText.IndexOf(" .") <> -1 Then InputText = InputText.Replace(" .", ".")
                If InputText.IndexOf(" ! ") <> -1 Then InputText = InputText.Replace(" ! ", "! ")
                If InputText.IndexOf(" ? ") <> -1 Then InputText = InputText.Replace(" ? ", "? ")
                If InputText.IndexOf(" ?") <> -1 Then InputText = InputText.Replace(" ?", "?")
                If InputText.IndexOf(" !") <> -1 Then InputText = InputText.Replace(" !", "!")

                'Now replace all remaining with space
                If InputText.IndexOf(",") <> -1 Then InputText = InputText.Replace(",", " ")
                If InputText.IndexOf("?") <> -1 Then InputText = InputText.Replace("?", " ")
                If InputText.IndexOf("!") <> -1 Then InputText = InputText.Replace("!", " ")

                ' Only hyphens next to a space, or doubled, are removed. A hyphen inside a
                ' word such as "e-mail" stays in the token.
                If InputText.IndexOf("-") <> -1 Then InputText = InputText.Replace(" - ", " ")
                If InputText.IndexOf(" -") <> -1 Then InputText = InputText.Replace(" -", " ")
                If InputText.IndexOf("- ") <> -1 Then InputText = InputText.Replace("- ", " ")
                If InputText.IndexOf("--") <> -1 Then InputText = InputText.Replace("--", " ")

                If InputText.IndexOf("/") <> -1 Then InputText = InputText.Replace("/", " ")
                If InputText.IndexOf("\") <> -1 Then InputText = InputText.Replace("\", " ")
                If InputText.IndexOf(";") <> -1 Then InputText = InputText.Replace(";", " ")
                If InputText.IndexOf(":") <> -1 Then InputText = InputText.Replace(":", " ")
                If InputText.IndexOf("=") <> -1 Then InputText = InputText.Replace("=", " ")

                'Allow removing abbr
                InputText = InputText.Replace(".", " ")

                ' Every "." has already become a space, so "e.g." yields the tokens "e" and
                ' "g".
                If InputText.Length > 1 Then
                    'Silky smooth!! :-)
                    InputText = InputText.TrimInside
                End If

            End If

        Catch
            ' On failure, InputText keeps whatever partial cleaning was done before the error.
            SystemError("clsTokenizer.Prepare", "")
        End Try

    End Sub

    Private Function RemoveQuotes(ByRef Data As String, QuoteChar As String) As Boolean

        Try

            If Data.IndexOf(QuoteChar) <> -1 Then

                'Make sure that the quote char is not part of a word as a single character representing the word
                'and not an inline quote
                Data = Data.Replace(QuoteChar & " ", " ")
                Data = Data.Replace(" " & QuoteChar, " ")

                'Some quotation usage with other characters
                Data = Data.Replace(QuoteChar & "!", "!")
                Data = Data.Replace(QuoteChar & "?", "?")

            End If

            Return True

        Catch
            Return False
        End Try

    End Function

    Private Function ReplaceUnicodeQuotes(ByRef Data As String) As Boolean

        Try

            'One way: let's replace all unicode (3-byte quotes) with single ansi. (may not preserve exact format but Perfict for keywords!
            Data = Data.Replace(ChrW(&H2018), "'").
                Replace(ChrW(&H2019), "'").
                Replace(ChrW(&H201C), "'").
                Replace(ChrW(&H201D), "'")

            Return True

        Catch
            Return False
        End Try

    End Function

End Class
