Imports System.Text.RegularExpressions

Namespace Global.ThinkAutomationTextSummarizer

    ''' <summary>Text handed to the summarizer as it is.</summary>
    Public Class DirectTextContentProvider
        Public ReadOnly Property Content As String

        Public Sub New(Text As String)
            Content = If(Text, "")
        End Sub
    End Class

    Public Class SummarizerArguments
        ''' <summary>Share of the sentences to keep; 0 or less sets no share limit.</summary>
        Public Property MaxSummarySizeInPercent As Integer = 10
        ''' <summary>Most sentences to keep; 0 or less sets no count limit.</summary>
        Public Property MaxSummarySentences As Integer = 5
        ''' <summary>"en" (or empty) removes English stop words; other languages count every word.</summary>
        Public Property Language As String = "en"
    End Class

    Public Class SummarizedDocument
        ''' <summary>The chosen sentences, in the order of the text.</summary>
        Public Property Sentences As New List(Of String)
        ''' <summary>The most frequent words, most frequent first.</summary>
        Public Property Concepts As New List(Of String)
    End Class

    ''' <summary>
    ''' Extractive summarizer: words are counted without stop words, each sentence scores the sum of
    ''' its words' counts, and the best sentences are kept up to the percent and sentence limits
    ''' (always at least one).
    ''' </summary>
    Public Class Summarizer

        Private Const ConceptCount As Integer = 10
        ''' <summary>The English stop words are the common words of the signature parser.</summary>
        Private Shared ReadOnly StopWords As New ThinkAutomationCoreClasses.ThinkAutomation.clsMessageSignatureParserText

        Public Shared Function Summarize(contentProvider As DirectTextContentProvider, summarizerArguments As SummarizerArguments) As SummarizedDocument
            Dim Result As New SummarizedDocument
            If summarizerArguments Is Nothing Then summarizerArguments = New SummarizerArguments
            Dim Text As String = If(contentProvider Is Nothing, "", contentProvider.Content)

            ' Sentences end at . ! or ? followed by white space, or at a line break.
            Dim Sentences As New List(Of String)
            For Each Part In Regex.Split(Text, "(?<=[.!?])\s+|[\r\n]+")
                If Part.Trim.Length > 0 Then Sentences.Add(Part.Trim)
            Next
            If Sentences.Count = 0 Then Return Result

            Dim English As Boolean = String.IsNullOrEmpty(summarizerArguments.Language) OrElse
                summarizerArguments.Language.StartsWith("en", StringComparison.OrdinalIgnoreCase)

            Dim Counts As New Dictionary(Of String, Integer)
            Dim Order As New List(Of String)
            Dim SentenceWords As New List(Of List(Of String))
            For Each Sentence In Sentences
                Dim Words As New List(Of String)
                For Each m As Match In Regex.Matches(Sentence.ToLowerInvariant, "[\p{L}][\p{L}\p{N}'-]*")
                    Dim Word As String = m.Value.TrimEnd("'"c, "-"c)
                    If Word.Length < 2 OrElse (English AndAlso StopWords.IsCommonWord(Word)) Then Continue For
                    Words.Add(Word)
                    If Counts.ContainsKey(Word) Then
                        Counts(Word) += 1
                    Else
                        Counts.Add(Word, 1)
                        Order.Add(Word)
                    End If
                Next
                SentenceWords.Add(Words)
            Next

            ' Most frequent first; equal counts keep the order of first appearance.
            Result.Concepts = Order.OrderByDescending(Function(w) Counts(w)).Take(ConceptCount).ToList

            Dim Keep As Integer = Sentences.Count
            If summarizerArguments.MaxSummarySizeInPercent > 0 Then
                Keep = CInt(Math.Ceiling(Sentences.Count * summarizerArguments.MaxSummarySizeInPercent / 100.0))
            End If
            If summarizerArguments.MaxSummarySentences > 0 Then Keep = Math.Min(Keep, summarizerArguments.MaxSummarySentences)
            Keep = Math.Max(1, Math.Min(Keep, Sentences.Count))

            ' Best scores first; equal scores keep the earlier sentence.
            Dim Chosen = Enumerable.Range(0, Sentences.Count).
                OrderByDescending(Function(i) SentenceWords(i).Sum(Function(w) Counts(w))).
                Take(Keep).OrderBy(Function(i) i)
            For Each i In Chosen
                Result.Sentences.Add(Sentences(i))
            Next
            Return Result
        End Function

    End Class

End Namespace
