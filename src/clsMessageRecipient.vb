' Parses and formats mail recipient text: clsMessageRecipient splits one address such as Name
' <email> into Name and Email and rebuilds it, while clsMessageRecipients holds a list of them.
' Setting Data clears the list, turns semicolons into commas, splits the text and gives each piece
' to a new recipient's FullAddress setter. Reading Data or FullAddresses joins each FullAddress
' back with commas. Other read-only properties turn the list into an email list, a mailto list or
' its first entry. ConversationId hashes the solution id, the sorted lower-cased members and the
' subject with reply and forward prefixes removed.
Imports Newtonsoft.Json
Imports System.Text

Public Class clsMessageRecipient
    Public Property Email As String = ""
    Public Property Name As String = ""
    <JsonIgnore>
    Public Property FullAddress As String
        Get
            Try
                ' When both parts are present the result is "Name <Email>"; a Nothing Name or
                ' Email makes .Length throw, and the Catch then returns Email.
                If Name.Length > 0 And Email.Length > 0 Then
                    'both
                    If Name.Contains(",") OrElse Name.Contains(";") Then
                        Return String.Format("""{0}"" <{1}>", Name, Email)
                    End If
                    Return String.Format("{0} <{1}>", Name, Email)
                ElseIf Email.Length > 0 Then
                    'Email Only
                    Return Email
                Else
                    'Name Only
                    Return Name
                End If
            Catch
                Return Email
            End Try
        End Get
        Set(value As String)
            ' Nothing or empty input leaves Email and Name unchanged.
            If Not String.IsNullOrEmpty(value) Then
                Try
                    Dim s As String = value.Trim

                    'strip any mailto: prefix
                    If s.ToLower.StartsWith("mailto:") Then
                        s = s.Substring(7)
                    End If

                    Dim intPos As Integer = s.IndexOf("<")

                    If intPos <> -1 Then
                        '[name] <[email]
                        Email = s.Substring(intPos + 1).TrimEndIfEqualTo(">")
                        ' The literal text undefined in the address position counts as no address.
                        If Email = "undefined" Then
                            Email = ""
                        End If
                        Name = s.Substring(0, intPos).Trim
                        ' StripQuotes is applied to the name part, which the getter may have
                        ' wrapped in double quotes.
                        Name = Name.StripQuotes()
                    Else
                        'No name brackets
                        Email = s.TrimStartIfEqualTo("<").TrimEndIfEqualTo(">")
                        ' Text without '@' is kept as a name only, so "Ann" sets Name to Ann and
                        ' Email to empty.
                        If Not Email.Contains("@") Then
                            Name = Email
                            Email = ""
                        End If
                    End If
                Catch
                    ' Any failure while parsing leaves both parts empty rather than half set.
                    Email = ""
                    Name = ""

                End Try
            End If

        End Set
    End Property

    <JsonIgnore>
    Public ReadOnly Property IsValidEmailAddress As Boolean
        Get
            ' Validity depends only on Email, as checked by IsValidEmail; Name plays no part.
            Return Me.Email.IsValidEmail()
        End Get
    End Property
End Class

Public Class clsMessageRecipients

    ''' <summary>
    ''' The list that every other member reads or rebuilds; the Data setter replaces its contents.
    ''' </summary>
    Public Property Items As New List(Of clsMessageRecipient)

    Public Sub New(Optional ByVal EmailAddresses As String = "")
        ' An empty or missing argument skips parsing and leaves Items empty.
        If Not String.IsNullOrEmpty(EmailAddresses) Then
            Data = EmailAddresses
        End If
    End Sub

#Region "Indexers"
    <JsonIgnore()>
    Public ReadOnly Property Count As Integer
        Get
            Return Items.Count
        End Get
    End Property
    Public Sub Add(ThisRecipient As clsMessageRecipient)
        Items.Add(ThisRecipient)
    End Sub
    Public Sub Clear()
        Items.Clear()
    End Sub
    ''' <summary>
    ''' Default indexer that returns the first recipient, in list order, whose FullAddress contains
    ''' SearchText by ContainsCaseInsensitive; empty text, no match or an error gives Nothing.
    ''' </summary>
    <JsonIgnore()>
    Default Public ReadOnly Property Search(ByVal SearchText As String) As clsMessageRecipient
        '''So if you only had bad@test.com and you conditionally checked if( smtpReplyTo["bad"] != null ) your code would run even though there were no entries with "bad" in the text.
        Get
            Try
                If Not String.IsNullOrEmpty(SearchText) Then
                    For Each R As clsMessageRecipient In Items
                        If R.FullAddress.ContainsCaseInsensitive(SearchText) Then
                            Return R
                        End If
                    Next
                    Return Nothing

                Else
                    Return Nothing
                End If
            Catch
                Return Nothing
            End Try
        End Get
    End Property

#End Region

    ''' <summary>
    ''' Round-trip form of the list: the getter joins each FullAddress with commas, and the setter
    ''' parses such text back into Items.
    ''' </summary>
    <JsonIgnore()>
    Public Property Data As String
        Get
            Dim [oR] As clsMessageRecipient
            Dim ThisStringBuilder As New System.Text.StringBuilder
            For Each [oR] In Items
                If ThisStringBuilder.Length > 0 Then

                    ThisStringBuilder.Append(",")
                End If
                ThisStringBuilder.Append([oR].FullAddress)
            Next

            Return ThisStringBuilder.ToString
        End Get
        Set(ByVal value As String)
            Try
                ' Items is cleared before parsing, so assigning Nothing or empty text empties the
                ' list, and an exception part way through keeps the recipients added so far.
                Me.Items.Clear()
                If Not String.IsNullOrEmpty(value) Then
                    value = value.Replace(";", ",")
                    Dim SPLITTED As List(Of String) = value.SplitToListExceptDoubleQuoted(",", False, False)
                    For Each S As String In SPLITTED
                        ' Pieces of zero or one character are skipped instead of becoming
                        ' recipients.
                        If S.Length > 1 Then
                            Dim r As New clsMessageRecipient
                            r.FullAddress = S
                            Me.Items.Add(r)
                        End If
                    Next
                End If
            Catch
            End Try

        End Set
    End Property
    ''' <summary>
    ''' FirstAddress, FirstName and FirstFull read only Items(0) and give an empty string when the
    ''' list is empty.
    ''' </summary>
    <JsonIgnore>
    Public ReadOnly Property FirstAddress As String
        Get
            If Items.Count > 0 Then
                Return Items(0).Email
            Else
                Return ""
            End If
        End Get
    End Property
    <JsonIgnore>
    Public ReadOnly Property FirstName As String
        Get
            If Items.Count > 0 Then
                Return Items(0).Name
            Else
                Return ""
            End If
        End Get
    End Property
    ''' <summary>
    ''' Returns the first entry in the full address format [name] &lt;[email]&gt;
    ''' </summary>
    ''' <returns></returns>
    <JsonIgnore>
    Public ReadOnly Property FirstFull As String
        Get
            If Items.Count > 0 Then
                Return Items(0).FullAddress
            Else
                Return ""
            End If
        End Get
    End Property

    ''' <summary>
    ''' Joins each recipient's Email with commas; a recipient with only a name adds an empty entry
    ''' between commas.
    ''' </summary>
    <JsonIgnore>
    Public ReadOnly Property EmailAddresses As String
        Get
            Try
                Dim ThisStringBuilder As New System.Text.StringBuilder
                For Each [oR] In Items
                    If ThisStringBuilder.Length > 0 Then

                        ThisStringBuilder.Append(",")
                    End If
                    ThisStringBuilder.Append([oR].Email)
                Next

                Return ThisStringBuilder.ToString
            Catch
                Return ""
            End Try
        End Get
    End Property
    <JsonIgnore>
    Public ReadOnly Property FullAddresses As String
        Get
            Try

                Dim ThisStringBuilder As New System.Text.StringBuilder
                For Each [oR] In Items
                    If ThisStringBuilder.Length > 0 Then

                        ThisStringBuilder.Append(",")
                    End If
                    ThisStringBuilder.Append([oR].FullAddress)
                Next

                Return ThisStringBuilder.ToString
            Catch
                Return ""
            End Try
        End Get
    End Property
    <JsonIgnore>
    Public ReadOnly Property MailToListCommaSeparated As String
        Get
            Try

                Dim ThisStringBuilder As New System.Text.StringBuilder
                For Each [oR] In Items
                    If ThisStringBuilder.Length > 0 Then

                        ThisStringBuilder.Append(",")
                    End If
                    ThisStringBuilder.Append($"mailto:{[oR].Email}")
                Next

                Return ThisStringBuilder.ToString
            Catch
                Return ""
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Creates a unique ID for a conversation ESSENTIALLY: SHA hash (solid+members+stripped subj line)
    '''
    ''' </summary>
    ''' <param name="SolutionId">Current solution ID</param>
    ''' <param name="Subject">Subject line</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <JsonIgnore>
    Public ReadOnly Property ConversationId(ByVal SolutionId As String, ByVal Subject As String) As String
        Get
            Try
                ' Each member is keyed by its lower-cased Email, or its lower-cased Name when
                ' there is no Email. Duplicates are dropped, so the same person listed twice is
                ' hashed once.
                Dim MemberIds As New List(Of String)
                Dim MemberId As String
                For Each O As clsMessageRecipient In Items
                    If O.Email.Length > 0 Then
                        MemberId = O.Email.ToLower
                    Else
                        MemberId = O.Name.ToLower
                    End If
                    If Not MemberIds.Contains(MemberId).Equals(True) Then
                        MemberIds.Add(MemberId)
                    End If
                Next

                Dim ThisStringBuilder As New Text.StringBuilder

                ThisStringBuilder.AppendLine(SolutionId)

                If MemberIds.Count > 0 Then

                    ' Sorting makes the id independent of recipient order, so the same people in
                    ' any order yield the same hash.
                    MemberIds.Sort()
                    For Each S As String In MemberIds
                        ThisStringBuilder.AppendLine(S)
                    Next
                End If

                ' A Nothing subject is treated as empty so that ToLower does not throw.
                If String.IsNullOrEmpty(Subject) Then
                    Subject = ""
                End If

                Dim strStrippedSubject As String = Subject.ToLower

                '... now check if the subject contains a colon (i.e. re: fwd etc) and strip all aremicky outlook/office colon codes

                If strStrippedSubject.Contains(":") Then
                    ' Everything up to and including the last colon is the prefix. For example,
                    ' "re: fwd: hello" gives the prefix "re: fwd:" and the body "hello";
                    ' TrimPrefixMarkers reduces that prefix to empty, so the hashed subject line
                    ' is "hello", the same as the first message's.
                    Dim intPosition As Integer = strStrippedSubject.LastIndexOf(":")
                    Dim strPrefix As String = strStrippedSubject.Substring(0, intPosition + 1)
                    strStrippedSubject = strStrippedSubject.Substring(intPosition + 1).Trim
                    strPrefix = TrimPrefixMarkers(strPrefix)
                    strStrippedSubject = strPrefix & strStrippedSubject
                End If

                ThisStringBuilder.AppendLine(strStrippedSubject.Trim)

                ' The hashed text holds the solution id, the sorted members and the stripped
                ' subject, one per line; a Nothing result from SHA1Hash becomes empty, as does any
                ' exception.
                Dim sha1 = SHA1Hash(ThisStringBuilder.ToString, "")
                If sha1 Is Nothing Then sha1 = ""
                Return sha1
            Catch
                Return ""
            End Try


        End Get
    End Property

    ''' <summary>
    ''' Removes bracket characters and known reply or forward markers from a subject prefix and
    ''' returns what remains, trimmed; an error returns an empty string.
    ''' </summary>
    Private Function TrimPrefixMarkers(ByVal Prefix As String) As String
        'Basically here we want to strip out all the Microsoft Outlook and other report and forwarding prefix
        '... Do we keep text between parenthesis? Probably not.. they can have any text
        Try
            'First strip all parenthesis, brackets and other markers
            Prefix = Prefix.Replace("[", "")
            Prefix = Prefix.Replace("]", "")
            Prefix = Prefix.Replace("(", "")
            Prefix = Prefix.Replace(")", "")
            Prefix = Prefix.Replace("*", "")
            ' Spaces next to colons are removed, so "re : " and "re: " both become "re:" before
            ' the marker replacements run.
            Prefix = Prefix.Replace(": ", ":")
            Prefix = Prefix.Replace(" :", ":")

            '... just remove all instances of these and throw out any parenthesis content
            Prefix = Prefix.Replace("re:", "")
            Prefix = Prefix.Replace("fw:", "")
            Prefix = Prefix.Replace("fwd:", "")
            ' If only re, fw and fwd markers were present, no colon remains and the other
            ' replacements are skipped.
            If Not Prefix.Contains(":") Then Return Prefix.Trim

            '... Any other prefix first, just remove entirely
            Prefix = Prefix.Replace("aw:", "")  'GERMAN
            ' Longer markers run before the short ones they end with: tr: comes before r: and fyi:
            ' before i:, so "tr:" is removed whole rather than leaving "t", and "fyi:" rather than
            ' leaving "fy".
            Prefix = Prefix.Replace("tr:", "")
            Prefix = Prefix.Replace("r:", "")
            Prefix = Prefix.Replace("ref:", "")
            Prefix = Prefix.Replace("res:", "")
            Prefix = Prefix.Replace("rv:", "")
            Prefix = Prefix.Replace("sv:", "")   'Swedish
            Prefix = Prefix.Replace("fyi:", "")
            Prefix = Prefix.Replace("wg:", "")

            Prefix = Prefix.Replace("enc:", "")
            Prefix = Prefix.Replace("i:", "")
            Prefix = Prefix.Replace("vs:", "")
            ' Text that is not a known marker, such as "urgent:", stays in the prefix and so in
            ' the hash.
            Return Prefix.Trim
        Catch
            Return ""
        End Try

    End Function


End Class
