' Holds the fields pulled out of an email signature, along with the text used while parsing it. A
' caller sets WorkingBlock, calls PrepareWorkingBlock to normalise characters, and then calls
' PrepareLinesAndChuncks to fill WorkingBlockLines (the original lines) and WorkingBlockChunks
' (pieces split on separators). The address properties rebuild clean lines from Address by
' stripping the Company, State, PostCode and Country values, and cache the results in private
' fields. ToString writes the object as JSON; members marked JsonIgnore are left out.
Imports System.Text
Imports Newtonsoft.Json
Public Class clsMessageSignature

    ''' <summary>
    ''' Cache for WorkingBlockSingleLine; an empty value means it has not been built yet.
    ''' </summary>
    Private strWorkingBlockSingleLine As String = ""
    Private strWorkingBlockChunksSingleLine As String = ""

    <JsonIgnore>
    Public Property WorkingBlock As String = ""
    <JsonIgnore>
    Public ReadOnly Property WorkingBlockSingleLine As String
        Get
            ' The value is built once, so later changes to WorkingBlockLines are not reflected. A
            ' result that comes out empty is rebuilt on every read. WorkingBlockLines must already
            ' be set by PrepareLinesAndChuncks, or the loop has nothing to iterate.
            If strWorkingBlockSingleLine.Length = 0 Then
                Dim str As New StringBuilder
                For Each part In WorkingBlockLines
                    part = part.Trim
                    ' Parts made only of a pipe or bracket debris are blanked so they are dropped.
                    If part = "|" Or part = "<" Or part = ">" Or part = "<>" Or part = "<.>" Or part = "<,>" Or part = "< >" Then part = ""
                    If part.Length > 0 Then
                        part = part.TrimEndIfEqualToRepeat(".")
                        part = part.TrimEndIfEqualToRepeat("!")
                        part = part.TrimEndIfEqualToRepeat("?")
                        part = part.TrimStartAndEndIfEqualTo("<")
                        part = part.TrimStartAndEndIfEqualTo(">")
                        part = part.TrimStartIfEqualTo("-")
                        part = part.TrimStartIfEqualTo(".")
                        ' Double quotes were already turned into single quotes by
                        ' PrepareWorkingBlock, so this removes both kinds. The comma collapse is a
                        ' single pass: ",,," becomes ",," rather than ",".
                        part = part.Replace("'", "")
                        part = part.Replace("*", " ")
                        part = part.Replace(",,", ",")
                        part = part.Replace(", ,", ",")
                        part = part.Trim
                        If part.Length > 0 Then
                            ' Joins the cleaned lines with "|" placed only between parts, never
                            ' leading or trailing.
                            If str.Length > 0 Then str.Append("|")
                            str.Append(part)
                        End If
                    End If
                Next
                strWorkingBlockSingleLine = str.ToString()
            End If
            Return strWorkingBlockSingleLine
        End Get
    End Property
    <JsonIgnore>
    Public Property WorkingBlockLines As List(Of String)
    <JsonIgnore>
    Public Property WorkingBlockChunks As List(Of String)
    <JsonIgnore>
    Public Property PossibleCompanyNames As New List(Of String)
    ''' <summary>
    ''' Works on the raw block before it is split. It turns middle dots into commas, double quotes
    ''' into single quotes, and " &amp; " into " and ".
    ''' </summary>
    Public Sub PrepareWorkingBlock()
        WorkingBlock = WorkingBlock.NormalizeUnicodeText(False)
        If WorkingBlock.IndexOf("·") > -1 Then WorkingBlock = WorkingBlock.Replace("·", ",")
        If WorkingBlock.IndexOf(""""c) > -1 Then WorkingBlock = WorkingBlock.Replace("""", "'")
        If WorkingBlock.IndexOf(" & ") > -1 Then WorkingBlock = WorkingBlock.Replace(" & ", " and ")
    End Sub
    Public Sub PrepareLinesAndChuncks()
        Try
            ' Lines are captured before the separator replacements below. WorkingBlockLines
            ' therefore keeps " @ ", " - " and " l " as written, while the chunks are split on
            ' them. The replacements also stay in WorkingBlock itself.
            WorkingBlock = WorkingBlock.RemoveBlankLines()
            WorkingBlockLines = WorkingBlock.StringLinesToList
            WorkingBlock = WorkingBlock.Replace(" @ ", "|")
            WorkingBlock = WorkingBlock.Replace(" - ", "|")
            WorkingBlock = WorkingBlock.Replace(" l ", "|")
            WorkingBlockChunks = New List(Of String)
            ' Common separators are unified to "|" and the text is split on it, so each address
            ' line or contact item becomes its own candidate chunk.
            Dim parts As List(Of String) = WorkingBlock.ReplaceCommonSeparators("|").SplitToListTrimmed("|", False)
            For Each part In parts
                part = part.Trim
                If part = "|" Or part = "<" Or part = ">" Or part = "<>" Or part = "<.>" Or part = "<,>" Or part = "< >" Then part = ""
                If part.Length > 0 Then
                    part = part.TrimEndIfEqualToRepeat(".")
                    part = part.TrimEndIfEqualToRepeat("!")
                    part = part.TrimEndIfEqualToRepeat("?")
                    ' Unlike the single-line builder, chunks trim repeated leading "-" and "." and
                    ' skip the "<" and ">" trimming.
                    part = part.TrimStartIfEqualToRepeat("-")
                    part = part.TrimStartIfEqualToRepeat(".")
                    part = part.Replace("'", "")
                    part = part.Replace("*", " ")
                    part = part.Replace(",,", ",")
                    part = part.Replace(", ,", ",")
                    part = part.Trim
                    If part.Length > 0 Then
                        WorkingBlockChunks.Add(part)
                    End If
                End If
            Next
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Duplicates are checked by exact, case-sensitive match after trimming, so "Foo" and "FOO" are
    ''' both kept.
    ''' </summary>
    Public Sub AddPossibleCompanyName(Name As String)
        Name = Name.Trim()
        If PossibleCompanyNames.Contains(Name) = False Then
            PossibleCompanyNames.Add(Name)
        End If
    End Sub

    ''' <summary>
    ''' Returns the first space-separated word of Name, or "" when Name is empty or any error
    ''' occurs.
    ''' </summary>
    Public ReadOnly Property FirstName As String
        Get
            Try
                If Name.Length > 0 Then
                    Dim words As List(Of String) = Name.SplitToListTrimmed(" ", False)
                    If words.Count > 0 Then
                        Return words.First
                    End If
                End If
                Return ""
            Catch
                Return ""
            End Try
        End Get
    End Property

    ''' <summary>
    ''' A last name is given only for two to four words. "Ann Lee" gives "Lee", while one word or
    ''' five or more words give "".
    ''' </summary>
    Public ReadOnly Property LastName As String
        Get
            Try
                If Name.Length > 0 Then
                    Dim words As List(Of String) = Name.SplitToListTrimmed(" ", False)
                    If words.Count > 1 And words.Count < 5 Then Return words.Last
                End If
                Return ""
            Catch
                Return ""
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Joins all address lines with spaces, lowercases them and splits into words. A missing
    ''' Address yields an empty list.
    ''' </summary>
    <JsonIgnore> Public ReadOnly Property AddressWords As List(Of String)
        Get
            Try
                If Address IsNot Nothing Then
                    Return String.Join(" ", Address).ToLower.SplitToListTrimmed(" ", False)
                End If
            Catch
            End Try
            Return New List(Of String)
        End Get
    End Property

    Public Property Name As String = ""
    Public Property KnownAs As String = ""
    Public Property Title As String = ""
    Public Property Company As String = ""
    ''' <summary>
    ''' Raw address lines. This stays Nothing until assigned, and the derived properties check for
    ''' that.
    ''' </summary>
    Public Property Address As List(Of String)
    Public Property State As String = ""
    Public Property StateCode As String = ""
    Public Property PostCode As String = ""
    Public Property Country As String = ""
    Public Property CompanyNumber As String = ""
    Public Property VatNumber As String = ""
    Public Property EmailFrom As String = ""
    Public Property Email As String = ""
    Public Property Phone As String = ""
    Public Property MobilePhone As String = ""
    Public Property OtherPhoneNumbers As List(Of String)
    Public Property WebAddress As String = ""
    Public Property UnsubscribeLink As String = ""
    Public Property PrivacyPolicyLink As String = ""
    Public Property GoogleMapsLink As String = ""
    Public Property SocialLinks As List(Of clsKeyValuePair)
    Public Property OtherLinks As List(Of String)
    Public Property Text As String = ""
    Public Property PreSignatureText As String = ""

    ''' <summary>
    ''' Cache for AddressLine1. Once it is non-empty, later changes to Address or Company are not
    ''' picked up.
    ''' </summary>
    Private strAddressLine1 As String = ""
    <JsonIgnore> Public ReadOnly Property AddressLine1 As String
        Get
            Try
                If strAddressLine1.Length = 0 Then
                    If Address IsNot Nothing Then
                        If Address.Count > 0 Then
                            ' If stripping known fields empties the first line (for example a line
                            ' holding only the company name), the second line is used instead.
                            strAddressLine1 = RemoveNamed(Address(0))
                            If strAddressLine1.Length = 0 Then
                                If Address.Count > 1 Then strAddressLine1 = RemoveNamed(Address(1))
                            End If
                        End If
                    End If
                End If
                Return strAddressLine1
            Catch
                Return ""
            End Try
        End Get
    End Property
    Private strAddressLine2 As String = ""
    <JsonIgnore> Public ReadOnly Property AddressLine2 As String
        Get
            Try
                If strAddressLine2.Length = 0 Then
                    If Address IsNot Nothing Then
                        If Address.Count > 1 Then
                            Dim str As String = ""
                            For i = 1 To (Address.Count - 1)
                                Dim line As String = RemoveNamed(Address(i))
                                If line = AddressLine1 Then line = ""
                                If line.Length > 0 Then
                                    If str.Length > 0 Then str += ", "
                                    str += line
                                End If
                            Next
                            strAddressLine2 = str
                        End If
                    End If
                End If
                Return strAddressLine2
            Catch
                Return ""
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Removes case-insensitive occurrences of the company (optional), state, post code and country
    ''' from Line. On an exception the partly processed, untrimmed line is returned.
    ''' </summary>
    Public Function RemoveNamed(Line As String, Optional IncludeCompany As Boolean = True) As String
        Try
            If Line.Length > 0 Then
                If IncludeCompany = True Then
                    If Company.Length > 0 Then Line = Line.ReplaceCaseInsensitive(Company, "")
                End If
                If State.Length > 0 Then Line = Line.ReplaceCaseInsensitive(State, "")
                If PostCode.Length > 0 Then Line = Line.ReplaceCaseInsensitive(PostCode, "")
                If Country.Length > 0 Then Line = Line.ReplaceCaseInsensitive(Country, "")
                ' The state code is removed only as a space-delimited token, after a comma, at the
                ' end, or as the whole line. This stops a short code such as "CA" from being cut
                ' out of the middle of a word.
                If StateCode.Length > 0 Then
                    Line = Line.ReplaceCaseInsensitive(" " & StateCode & " ", "")
                    Line = Line.ReplaceCaseInsensitive("," & StateCode, "")
                    If Line.EndsWith(" " & StateCode) Then Line = Line.TrimTo(StateCode)
                    If Line.ToLower.Trim = StateCode.ToLower Then Line = ""
                End If
            End If
            Return Line.Trim()
        Catch
            Return Line
        End Try
    End Function

    <JsonIgnore> Public ReadOnly Property AddressNormalized As String
        Get
            Dim str As New StringBuilder
            If Company.Length > 0 Then str.AppendLine(Company)
            If AddressLine1.Length > 0 Then str.AppendLine(AddressLine1)
            ' For these countries, a known post code is written before the second address line on
            ' one line. PostCode "10115" with AddressLine2 "Berlin" gives "10115 Berlin". If
            ' AddressLine2 is empty, the line keeps a trailing space.
            Select Case Country.ToLower
                Case "italy", "italia", "germany", "deutschland", "spain", "espania", "españa", "france"
                    If PostCode.Length > 0 Then
                        str.AppendLine($"{PostCode} {AddressLine2}")
                        If State.Length > 0 Then str.AppendLine(State)
                        If Country.Length > 0 Then str.AppendLine(Country)
                    Else
                        If AddressLine2.Length > 0 Then str.AppendLine(AddressLine2)
                        If State.Length > 0 Then str.AppendLine(State)
                        If PostCode.Length > 0 Then str.AppendLine(PostCode)
                        If Country.Length > 0 Then str.AppendLine(Country)
                    End If
                Case Else
                    If AddressLine2.Length > 0 Then str.AppendLine(AddressLine2)
                    If State.Length > 0 Then str.AppendLine(State)
                    If PostCode.Length > 0 Then str.AppendLine(PostCode)
                    If Country.Length > 0 Then str.AppendLine(Country)
            End Select
            Return str.ToString()
        End Get
    End Property

    ''' <summary>
    ''' This is the default indexed property, so signature("text") tests whether the text equals,
    ''' ignoring case, the whole value of a name part, an identifier or a location field. Company,
    ''' email, phone and address lines are not checked.
    ''' </summary>
    <JsonIgnore> Default Public ReadOnly Property IsKnownField(Block As String) As Boolean
        Get
            Try
                If String.IsNullOrEmpty(Block) Then Return False
                Block = Block.ToLower
                ' Empty fields are skipped so that they never match.
                If Name.Length > 0 Then If Name.ToLower = Block Then Return True
                If KnownAs.Length > 0 Then If KnownAs.ToLower = Block Then Return True
                If FirstName.Length > 0 Then If FirstName.ToLower = Block Then Return True
                If LastName.Length > 0 Then If LastName.ToLower = Block Then Return True
                If CompanyNumber.Length > 0 Then If CompanyNumber.ToLower = Block Then Return True
                If VatNumber.Length > 0 Then If VatNumber.ToLower = Block Then Return True
                If Country.Length > 0 Then If Country.ToLower = Block Then Return True
                If State.Length > 0 Then If State.ToLower = Block Then Return True
                If StateCode.Length > 0 Then If StateCode.ToLower = Block Then Return True
                If PostCode.Length > 0 Then If PostCode.ToLower = Block Then Return True
                Return False
            Catch
                Return False
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Uses the shared TGlobals.JsonSettings. JsonIgnore members are excluded, while FirstName and
    ''' LastName carry no such attribute and are written as computed values.
    ''' </summary>
    Public Overrides Function ToString() As String
        Return JsonConvert.SerializeObject(Me, TGlobals.JsonSettings)
    End Function

End Class
