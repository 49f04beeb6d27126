''' <summary>
''' Masks profanity and payment card numbers inside free text, always returning a string and falling
''' back to the input when anything throws. ProfanityRemove splits the text into words, checks each
''' through the default IsBadWord property and hands hits to ReplaceBadWord. CreditCardRemove walks
''' the text with FindCreditCard, keeps only candidates that ValidCreditCard accepts, and masks them
''' with MaskCreditCard. The word list is loaded lazily on the first IsBadWord call and then kept in
''' ProfanityList for the life of the instance.
''' </summary>
Public Class clsTextFilter

    ''' <summary>
    ''' Characters that may sit just before or after a match for ReplaceBadWord to treat it as a
    ''' whole word; unlike WordSeparators it also holds punctuation such as "!", "?", ",", ".", "-",
    ''' ";" and ":".
    ''' </summary>
    Private ReadOnly WordDelimeters As New List(Of String)(New String() {" ", "(", ")", "<", ">", "!", "?", ",", ".", "[", "]", "{", "}", "@", "%", "$", "=", "+", "-", "_", "|", "\", "/", ";", ":", "*", "&", "'", """"})

    ''' <summary>
    ''' Characters that end a word in ProfanityRemove. "!" is absent, so it stays inside a word and
    ''' IsBadWord can read it as a letter; "-" and "." are absent too, so hyphenated or dotted runs
    ''' stay one word.
    ''' </summary>
    Private ReadOnly WordSeparators As New List(Of String)(New String() {" ", "(", ")", "<", ">", "[", "]", "{", "}", "@", "%", "$", "=", "+", "_", "|", "\", "/", "*", "&", "'", """"})

    ''' <summary>
    ''' Line feed and carriage return are added to both lists so that line breaks split words and
    ''' bound matches like spaces do.
    ''' </summary>
    Public Sub New()
        WordSeparators.Add(vbLf)
        WordSeparators.Add(vbCr)

        WordDelimeters.Add(vbLf)
        WordDelimeters.Add(vbCr)

    End Sub


    Public Function ProfanityRemove(Text As String) As String
        Try

            ' Text shorter than four characters is returned unchanged; a Nothing Text throws here
            ' and the Catch returns it as is.
            If Text.Length < 4 Then Return Text

            Dim Word As String = ""
            ' ReplaceBadWord keeps the length of Text unchanged, so i still points at the same
            ' character after Text is rewritten inside the loop.
            For i As Integer = 0 To Text.Length - 1
                If WordSeparators.Contains(Text.Substring(i, 1)) Then
                    Word = Word.TrimWordDelimiters()
                    If Me.IsBadWord(Word) Then
                        Text = ReplaceBadWord(Text, Word)
                    End If
                    Word = ""
                Else
                    Word &= Text.Substring(i, 1)
                End If
            Next
            ' The last word has no trailing separator, so it is checked here after the loop.
            If Word.Length > 0 Then
                Word = Word.TrimWordDelimiters()
                If Me.IsBadWord(Word) Then
                    Text = ReplaceBadWord(Text, Word)
                End If
            End If

            Return Text
        Catch
            Return Text
        End Try
    End Function

    ''' <summary>
    ''' Built on the first IsBadWord call, keyed by lower-case word with its length as the value.
    ''' </summary>
    Private ProfanityList As Dictionary(Of String, Integer)
    ''' <summary>
    ''' Contains badword list we strip out
    ''' </summary>
    Default Public ReadOnly Property IsBadWord(Word As String) As Boolean
        Get
            Try
                ' Each listed word is trimmed and lower-cased, and a hyphenated entry also adds
                ' its hyphen-free form, so both "a-b" and "ab" match; duplicates are skipped to
                ' avoid Add throwing.
                If Me.ProfanityList Is Nothing Then
                    ProfanityList = New Dictionary(Of String, Integer)
                    For Each BadWord As String In My.Resources.ProfanityWords.SplitToListCrLf(False)
                        BadWord = BadWord.Trim.ToLower
                        If Not ProfanityList.ContainsKey(BadWord) Then ProfanityList.Add(BadWord, BadWord.Length)
                        If BadWord.Contains("-") Then
                            Dim BadWord2 As String = BadWord.Replace("-", "")
                            If Not ProfanityList.ContainsKey(BadWord2) Then ProfanityList.Add(BadWord2, BadWord2.Length)
                        End If
                    Next
                End If

                Word = Word.Trim.ToLower
                If ProfanityList.ContainsKey(Word) Then Return True
                ' Look-alike substitution runs only for words holding digits or "!". The first
                ' pass reads 1 and ! as "l", so "h3ll0" becomes "hello"; the second pass reads
                ' them as "i", so "sh1p" becomes "ship".
                If Word.ContainsNumbers Or Word.Contains("!") Then
                    Dim Word2 As String = Word.Replace("0", "o")
                    Word2 = Word2.Replace("1", "l")
                    Word2 = Word2.Replace("5", "s")
                    Word2 = Word2.Replace("3", "e")
                    Word2 = Word2.Replace("!", "l")
                    If ProfanityList.ContainsKey(Word2) Then Return True

                    If Word.Contains("1") Or Word.Contains("!") Then
                        Word2 = Word.Replace("0", "o")
                        Word2 = Word2.Replace("1", "i")
                        Word2 = Word2.Replace("5", "s")
                        Word2 = Word2.Replace("3", "e")
                        Word2 = Word2.Replace("!", "i")
                        If ProfanityList.ContainsKey(Word2) Then Return True
                    End If

                End If

                Return False
            Catch
                Return False
            End Try
        End Get
    End Property

    Private Function ReplaceBadWord(Text As String, BadWord As String) As String
        Try

            ' The search ignores case, so an upper-case or mixed-case occurrence in Text is found
            ' even though IsBadWord compared a lower-cased form.
            Dim Loc As Integer = Text.IndexOf(BadWord, 0, StringComparison.OrdinalIgnoreCase)
            If Loc = -1 Then Return Text
            Dim FoundBefore As Boolean
            Dim FoundAfter As Boolean
            Dim Count As Integer
            Do
                FoundBefore = False
                FoundAfter = False

                ' A match counts only when it is bounded by a delimiter or by the start or end of
                ' Text on both sides, so the same letters inside a longer word are left alone.
                If Loc > 0 Then
                    If WordDelimeters.Contains(Text.Substring(Loc - 1, 1)) Then
                        FoundBefore = True
                    End If
                Else
                    FoundBefore = True
                End If

                If (Loc + BadWord.Length) < Text.Length Then
                    If WordDelimeters.Contains(Text.Substring(Loc + BadWord.Length, 1)) Then
                        FoundAfter = True
                    End If
                Else
                    FoundAfter = True
                End If

                If FoundBefore And FoundAfter Then
                    ' The first letter is kept and the rest becomes stars of equal count: "darn"
                    ' at Loc 5 keeps Text up to index 5, adds "***" and resumes at index 9.
                    Dim s As String = StrDup(BadWord.Length - 1, "*")
                    Text = Text.Substring(0, Loc + 1) & s & Text.Substring(Loc + BadWord.Length)
                End If
                ' The search resumes one past the previous match, and Count stops the loop after
                ' 101 passes.
                Loc = Text.IndexOf(BadWord, Loc + 1, StringComparison.OrdinalIgnoreCase)
                Count += 1
            Loop Until Loc = -1 Or Count > 100
            Return Text
        Catch
            Return Text
        End Try
    End Function

    Public Function CreditCardRemove(Text As String) As String
        Try

            ' Fourteen characters is the shortest run FindCreditCard will accept, so shorter text
            ' is returned unchanged.
            If Text.Length < 14 Then Return Text
            Dim CC As String = FindCreditCard(Text, 0)
            Dim counter As Integer
            If CC.Length > 0 Then
                Do
                    ' The end of the candidate is taken before masking, so the next search starts
                    ' past it.
                    Dim Start As Integer = Text.IndexOf(CC) + CC.Length
                    ' String.Replace masks every copy of the candidate in Text, not just the
                    ' first; counter caps the loop at 21 candidates.
                    If ValidCreditCard(CC) Then Text = Text.Replace(CC, MaskCreditCard(CC))
                    CC = FindCreditCard(Text, Start + 1)
                    counter += 1
                Loop Until CC.Length = 0 Or counter > 20
            End If
            Return Text
        Catch
            Return Text
        End Try
    End Function

    Private Function MaskCreditCard(CC As String) As String
        Try
            ' The first four characters stay visible and every later digit becomes "*", with
            ' separators kept: "4111 2222 3333 4444" gives "4111 **** **** ****".
            Dim first4 As String = CC.Substring(0, 4)
            CC = CC.Substring(4)
            For i As Integer = 0 To 9
                CC = CC.Replace(i.ToString, "*")
            Next
            Return first4 & CC
        Catch
            Return CC
        End Try

    End Function

    ''' <summary>
    ''' Returns the first run that starts with a digit and continues with digits or the separators
    ''' space, "-", "." and "_", trimmed of outer spaces, or "" when none is found.
    ''' </summary>
    Private Function FindCreditCard(Text As String, Optional StartAt As Integer = 0) As String
        Try
            Dim cc As String = ""
            Dim InSequence As Boolean

            For i As Integer = StartAt To Text.Length - 1
                Dim [cchar] As String = Text.Substring(i, 1)
                Select Case [cchar]
                    Case " ", "-", ".", "_"
                        If InSequence Then cc += [cchar]
                    Case "1", "2", "3", "4", "5", "6", "7", "8", "9", "0"
                        InSequence = True
                        cc += [cchar]
                    Case Else
                        ' A run of 13 characters or fewer ends the scan and is returned as is;
                        ' ValidCreditCard then rejects it by length, and the caller searches again
                        ' after it.
                        If InSequence Then
                            If cc.Length > 13 AndAlso TrimCreditCard(cc).Length < 14 Then
                                cc = ""
                                InSequence = False
                            Else
                                Exit For
                            End If
                        End If
                End Select
            Next
            ' A run of 14 or more characters holding fewer than 14 digits is skipped and the search
            ' goes on; if it is the last run, the result comes back empty.
            If cc.Length > 13 Then
                If TrimCreditCard(cc).Length < 14 Then cc = ""
            End If
            Return cc.Trim
        Catch
            Return ""
        End Try

    End Function
    ''' <summary>
    ''' Strips the separator characters FindCreditCard allows so that only digits are left to count.
    ''' </summary>
    Private Function TrimCreditCard(CC As String) As String
        Try
            Return CC.Replace(".", "").Replace(" ", "").Replace("-", "").Replace(".", "").Replace("_", "").Trim
        Catch
            Return ""
        End Try

    End Function
    ''' <summary>
    ''' Onluy masks if they are a valid credit card
    ''' </summary>
    Public ReadOnly Property ValidCreditCard(CC As String) As Boolean
        Get
            Try
                CC = TrimCreditCard(CC)
                Dim len As Integer = CC.Length
                ' Only 12 to 19 digits are considered, which also keeps the six-character
                ' Substring below in range.
                If len < 12 Or len > 19 Then Return False

                ' The leading 2, 3, 4 and 6 characters are read as integers by IntFromString, and
                ' each prefix table below is tried in turn.
                Dim First2 As Integer = CC.Substring(0, 2).IntFromString
                Dim First3 As Integer = CC.Substring(0, 3).IntFromString
                Dim First4 As Integer = CC.Substring(0, 4).IntFromString
                Dim First6 As Integer = CC.Substring(0, 6).IntFromString

                ' Within a Select Case only the first matching Case runs; if its length test
                ' fails, control falls through to the next prefix table rather than returning
                ' False.
                Select Case First2
                    Case 34, 37
                        If len = 15 Then Return True
                    Case 36
                        If len >= 14 And len <= 19 Then Return True
                    Case 54, 35
                        If len = 16 Then Return True
                    Case 51, 52, 53, 54, 55
                        If len = 16 Then Return True
                    Case 60
                        If len = 16 Then Return True
                    Case 64, 65, 62, 81, 38, 39
                        If len >= 16 And len <= 19 Then Return True
                    Case 31
                        If len = 19 Then Return True
                    Case 50, 56 To 69
                        If len >= 12 And len <= 19 Then Return True
                End Select


                Select Case First3
                    Case 300 To 305
                        If len >= 16 And len <= 19 Then Return True
                    Case 637, 638, 639
                        If len = 16 Then Return True
                    Case 636, 645, 646, 647, 648, 649, 601, 622, 644
                        If len >= 16 And len <= 19 Then Return True
                End Select

                ' "4111111111111111" has 16 digits; if IntFromString gives 41, 411 and 4111, no
                ' two- or three-digit case applies, but 4111 falls in 4000 To 4999 with length 16,
                ' so the property returns True.
                Select Case First4
                    Case 2200 To 2204
                        If len = 16 Then Return True
                    Case 2221 To 2720
                        If len = 16 Then Return True
                    Case 5018, 5020, 5038, 5019, 5893, 6304, 6759,
                          6761, 6762, 6763, 6767
                        If len >= 12 And len <= 19 Then Return True
                    Case 4026, 4175, 4508, 4844, 4913, 4917
                        If len = 16 Then Return True
                    Case 3528 To 3589
                        If len >= 16 And len <= 19 Then Return True
                    Case 4000 To 4999
                        If len = 16 Then Return True
                End Select

                Select Case First6
                    Case 506099 To 506198
                        If len = 16 Then Return True
                    Case 650002 To 650027
                        If len = 19 Then Return True
                    Case 676770 To 676774
                        If len >= 12 And len <= 19 Then Return True
                    Case 622126 To 622925, 624000 To 626999, 628200 To 628899
                        If len >= 16 And len <= 19 Then Return True
                    Case 357111
                        If len = 16 Then Return True
                End Select
                ' Reached only when no prefix and length pair matched in any table.
                Return False
            Catch
                Return False
            End Try
        End Get
    End Property
End Class
