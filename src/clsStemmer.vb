''' <summary>
''' English word stemmer (Porter's algorithm, 1980), used by clsTokenizer so that "connected",
''' "connecting" and "connection" count as one term ("connect").
''' </summary>
Public Class clsStemmer

    Private b As Char()
    Private k As Integer
    Private j As Integer

    ''' <summary>
    ''' The stem of a lowercase word. Words of one or two letters, and words with anything other
    ''' than a to z in them (digits, apostrophes, accents), come back unchanged.
    ''' </summary>
    Public Function stemTerm(s As String) As String
        If String.IsNullOrEmpty(s) OrElse s.Length <= 2 Then Return s
        For Each c As Char In s
            If c < "a"c OrElse c > "z"c Then Return s
        Next
        b = s.ToCharArray
        k = b.Length - 1
        Step1ab()
        Step1c()
        Step2()
        Step3()
        Step4()
        Step5()
        Return New String(b, 0, k + 1)
    End Function

    Private Function Cons(i As Integer) As Boolean
        Select Case b(i)
            Case "a"c, "e"c, "i"c, "o"c, "u"c
                Return False
            Case "y"c
                Return i = 0 OrElse Not Cons(i - 1)
            Case Else
                Return True
        End Select
    End Function

    ''' <summary>The number of vowel-consonant sequences in b(0..j): [C](VC)^m[V].</summary>
    Private Function M() As Integer
        Dim n As Integer = 0
        Dim i As Integer = 0
        Do
            If i > j Then Return n
            If Not Cons(i) Then Exit Do
            i += 1
        Loop
        i += 1
        Do
            Do
                If i > j Then Return n
                If Cons(i) Then Exit Do
                i += 1
            Loop
            i += 1
            n += 1
            Do
                If i > j Then Return n
                If Not Cons(i) Then Exit Do
                i += 1
            Loop
            i += 1
        Loop
    End Function

    Private Function VowelInStem() As Boolean
        For i As Integer = 0 To j
            If Not Cons(i) Then Return True
        Next
        Return False
    End Function

    Private Function DoubleC(i As Integer) As Boolean
        Return i >= 1 AndAlso b(i) = b(i - 1) AndAlso Cons(i)
    End Function

    ''' <summary>Consonant-vowel-consonant ending at i, the last not w, x or y ("hop", not "snow").</summary>
    Private Function Cvc(i As Integer) As Boolean
        If i < 2 OrElse Not Cons(i) OrElse Cons(i - 1) OrElse Not Cons(i - 2) Then Return False
        Return b(i) <> "w"c AndAlso b(i) <> "x"c AndAlso b(i) <> "y"c
    End Function

    Private Function Ends(s As String) As Boolean
        Dim l As Integer = s.Length
        If l > k + 1 Then Return False
        For i As Integer = 0 To l - 1
            If b(k - l + 1 + i) <> s(i) Then Return False
        Next
        j = k - l
        Return True
    End Function

    Private Sub SetTo(s As String)
        Dim NewLength As Integer = j + 1 + s.Length
        If NewLength > b.Length Then Array.Resize(b, NewLength)
        For i As Integer = 0 To s.Length - 1
            b(j + 1 + i) = s(i)
        Next
        k = j + s.Length
    End Sub

    Private Sub R(s As String)
        If M() > 0 Then SetTo(s)
    End Sub

    ''' <summary>Plurals and -ed or -ing: "caresses" to "caress", "ponies" to "poni", "hopping" to "hop".</summary>
    Private Sub Step1ab()
        If b(k) = "s"c Then
            If Ends("sses") Then
                k -= 2
            ElseIf Ends("ies") Then
                SetTo("i")
            ElseIf b(k - 1) <> "s"c Then
                k -= 1
            End If
        End If
        If Ends("eed") Then
            If M() > 0 Then k -= 1
        ElseIf (Ends("ed") OrElse Ends("ing")) AndAlso VowelInStem() Then
            k = j
            If Ends("at") Then
                SetTo("ate")
            ElseIf Ends("bl") Then
                SetTo("ble")
            ElseIf Ends("iz") Then
                SetTo("ize")
            ElseIf DoubleC(k) Then
                k -= 1
                If b(k) = "l"c OrElse b(k) = "s"c OrElse b(k) = "z"c Then k += 1
            Else
                j = k
                If M() = 1 AndAlso Cvc(k) Then SetTo("e")
            End If
        End If
    End Sub

    ''' <summary>A final y after a vowel in the stem becomes i: "happy" to "happi".</summary>
    Private Sub Step1c()
        If Ends("y") AndAlso VowelInStem() Then b(k) = "i"c
    End Sub

    ''' <summary>Double suffixes to single ones: "-ization" to "-ize", "-fulness" to "-ful".</summary>
    Private Sub Step2()
        If k < 1 Then Return
        Select Case b(k - 1)
            Case "a"c
                If Ends("ational") Then
                    R("ate")
                ElseIf Ends("tional") Then
                    R("tion")
                End If
            Case "c"c
                If Ends("enci") Then
                    R("ence")
                ElseIf Ends("anci") Then
                    R("ance")
                End If
            Case "e"c
                If Ends("izer") Then R("ize")
            Case "l"c
                If Ends("bli") Then
                    R("ble")
                ElseIf Ends("alli") Then
                    R("al")
                ElseIf Ends("entli") Then
                    R("ent")
                ElseIf Ends("eli") Then
                    R("e")
                ElseIf Ends("ousli") Then
                    R("ous")
                End If
            Case "o"c
                If Ends("ization") Then
                    R("ize")
                ElseIf Ends("ation") Then
                    R("ate")
                ElseIf Ends("ator") Then
                    R("ate")
                End If
            Case "s"c
                If Ends("alism") Then
                    R("al")
                ElseIf Ends("iveness") Then
                    R("ive")
                ElseIf Ends("fulness") Then
                    R("ful")
                ElseIf Ends("ousness") Then
                    R("ous")
                End If
            Case "t"c
                If Ends("aliti") Then
                    R("al")
                ElseIf Ends("iviti") Then
                    R("ive")
                ElseIf Ends("biliti") Then
                    R("ble")
                End If
            Case "g"c
                If Ends("logi") Then R("log")
        End Select
    End Sub

    ''' <summary>-ic-, -full, -ness and the like: "electrical" to "electric", "goodness" to "good".</summary>
    Private Sub Step3()
        Select Case b(k)
            Case "e"c
                If Ends("icate") Then
                    R("ic")
                ElseIf Ends("ative") Then
                    R("")
                ElseIf Ends("alize") Then
                    R("al")
                End If
            Case "i"c
                If Ends("iciti") Then R("ic")
            Case "l"c
                If Ends("ical") Then
                    R("ic")
                ElseIf Ends("ful") Then
                    R("")
                End If
            Case "s"c
                If Ends("ness") Then R("")
        End Select
    End Sub

    ''' <summary>Drops -ant, -ence, -ment and the like where the stem keeps two syllables: "adjustment" to "adjust".</summary>
    Private Sub Step4()
        If k < 1 Then Return
        Dim Found As Boolean
        Select Case b(k - 1)
            Case "a"c
                Found = Ends("al")
            Case "c"c
                Found = Ends("ance") OrElse Ends("ence")
            Case "e"c
                Found = Ends("er")
            Case "i"c
                Found = Ends("ic")
            Case "l"c
                Found = Ends("able") OrElse Ends("ible")
            Case "n"c
                Found = Ends("ant") OrElse Ends("ement") OrElse Ends("ment") OrElse Ends("ent")
            Case "o"c
                Found = (Ends("ion") AndAlso j >= 0 AndAlso (b(j) = "s"c OrElse b(j) = "t"c)) OrElse Ends("ou")
            Case "s"c
                Found = Ends("ism")
            Case "t"c
                Found = Ends("ate") OrElse Ends("iti")
            Case "u"c
                Found = Ends("ous")
            Case "v"c
                Found = Ends("ive")
            Case "z"c
                Found = Ends("ize")
        End Select
        If Found AndAlso M() > 1 Then k = j
    End Sub

    ''' <summary>A final -e goes where the stem is long enough, and -ll becomes -l: "probate" to "probat", "controll" to "control".</summary>
    Private Sub Step5()
        j = k
        If b(k) = "e"c Then
            Dim a As Integer = M()
            If a > 1 OrElse (a = 1 AndAlso Not Cvc(k - 1)) Then k -= 1
        End If
        If b(k) = "l"c AndAlso DoubleC(k) AndAlso M() > 1 Then k -= 1
    End Sub

End Class
