Imports System.Text
Imports System.Text.RegularExpressions

Public Class clsSignatureParsing
	''' <summary>
	''' Source message. Prepare reads it, and ExtractField hands it to clsFieldParsing.
	''' </summary>
	Private ReadOnly EMessage As clsMessage

	''' <summary>
	''' Normalised HTML body. It stays empty for replies and forwards, so Extract skips the HTML
	''' signature search for them.
	''' </summary>
	Dim BodyHtml As String = ""
	Dim BodyPlainText As String = ""
	''' <summary>
	''' Line count cached alongside BodyLines for the bottom-up signature search.
	''' </summary>
	Dim BodyLinesCount As Integer
	Dim BodyLines As List(Of String)

	''' <summary>
	''' Sender domain minus its last dot segment, e.g. "mail.acme.com" gives "mail.acme".
	''' ExtractSignatureInfo matches link hosts and queries against it.
	''' </summary>
	Private Property DomainTopLevel As String = ""
	''' <summary>
	''' Words of the sender domain after suffix and common words are split off and ignore words
	''' dropped. They feed name rejection, company scoring and the fallback company name.
	''' </summary>
	Private Property DomainTopLevelWords As List(Of String)
	Private Property Domain As String = ""

	Private Property ToDomain As String = ""
	Private Property ToDomainTopLevel As String = ""
	''' <summary>
	''' Recipient-domain words. PickCompanyNameFromPossibles uses them in its scoring.
	''' </summary>
	Private Property ToDomainTopLevelWords As List(Of String)

	''' <summary>
	''' Local part of the sender address. SplitDomain clears it when every word in it is filler such
	''' as "no" or "reply", so a no-reply sender gives GetSignatureBlockFirstLineIndex no alias to
	''' look for.
	''' </summary>
	Private Property EmailAlias As String = ""
	Private Property EmailAliasWords As List(Of String)

	Private Property ToAddress As String = ""

	Private Property FromAddress As String = ""
	''' <summary>
	''' Display name split at separators and at phrases such as " at " and " via ". The count is
	''' cached in FromAddressNamePartsCount and used to judge whether the display name is a plain
	''' person name.
	''' </summary>
	Private Property FromAddressNameParts As List(Of String)
	''' <summary>
	''' The same display name split further at spaces into single words.
	''' </summary>
	Private Property FromAddressWords As List(Of String)
	Private Property FromAddressNamePartsCount As Integer
	Private Property FromAddressName As String = ""

	''' <summary>
	''' Exact lines that ExtractNameAndTitle leaves out of its name search.
	''' </summary>
	Dim AddressLines As New List(Of String)

	Dim ParserWords As clsMessageSignatureParserText
	Dim Signature As clsMessageSignature
	''' <summary>
	''' Created lazily on the first ExtractField call.
	''' </summary>
	Dim Parser As clsFieldParsing

	Dim strLastError As String = ""
	''' <summary>
	''' Set only by ExtractAddressOnly and never reset. While it is True, email and phone markers
	''' are not ignore tokens, non-alphanumeric tokens are allowed, leading years are kept and whole
	''' lines are taken as company candidates.
	''' </summary>
	Dim blnJustAddress As Boolean

	''' <summary>
	''' Regex character classes for separators before and after a word. The leading class also
	''' allows '(', '[', '=' and '-'.
	''' </summary>
	Dim RegExBeforeWord As String = "[\s\n\r\|\,\.\(\[\=\-]+"
	Dim RegExAfterWord As String = "[\s\n\r\|\,\.\)\]]+"

	''' <summary>
	''' The lists are created before Prepare runs so that they are non-null even when Prepare fails
	''' part way. Because Prepare runs here, callers can call Extract or ExtractAddressOnly straight
	''' away.
	''' </summary>
	Public Sub New(ForMessage As clsMessage, ForParserWords As clsMessageSignatureParserText)
		EMessage = ForMessage
		ParserWords = ForParserWords
		DomainTopLevelWords = New List(Of String)
		ToDomainTopLevelWords = New List(Of String)
		EmailAliasWords = New List(Of String)
		FromAddressNameParts = New List(Of String)
		FromAddressWords = New List(Of String)

		Prepare()
	End Sub

	''' <summary>
	''' Builds BodyPlainText, BodyLines and the sender/recipient word lists. On an exception,
	''' whatever was set before the failing step stays in place and the error goes to ParseError.
	''' </summary>
	Private Sub Prepare()
		Dim blnForwarded As Boolean

		Try
			' Replies and forwards use the last-reply text trimmed by TrimEmailReplyOriginal.
			' BodyHtml stays empty for them, so only the plain-text signature search is used. All
			' three prefix tests run because Or does not short-circuit.
			If EMessage.Subject.StartsWith("fwd:", StringComparison.OrdinalIgnoreCase) _
			Or EMessage.Subject.StartsWith("fw:", StringComparison.OrdinalIgnoreCase) _
			Or EMessage.Subject.StartsWith("re:", StringComparison.OrdinalIgnoreCase) Then
				Dim strFirstName = ""
				If EMessage.From IsNot Nothing Then
					strFirstName = EMessage.From.FirstFull
				End If
				BodyPlainText = EMessage.BodyPlainTextLastReply.TrimEmailReplyOriginal(strFirstName, EMessage.Subject)
				blnForwarded = True
			Else
				BodyHtml = EMessage.BodyHTML.NormalizeLineEndingsCrlf
				If BodyHtml.Length > 0 Then
					' Each <br...> tag is swapped for a placeholder before the HTML to XML to text
					' conversion and swapped back to CRLF afterwards, so line breaks survive as
					' real line breaks. The regex is case-sensitive, so upper-case BR tags are
					' left to the converter.
					Dim strHold = "-!*taBR*!-"
					Dim r As New Regex("<br[^>]*>")
					Dim strBodyTmp As String = r.Replace(BodyHtml, strHold)

					Dim BodyXML As String = strBodyTmp.HTMLToXML(, , False, , True)
					BodyPlainText = BodyXML.HTMLToPlainText()

					BodyPlainText = BodyPlainText.Replace(strHold, vbCrLf)
				Else
					BodyPlainText = EMessage.BodyPlainText
				End If
			End If

			' Runs before the body is split into lines, so BodyLines holds only the new text above
			' the forwarded copy.
			If blnForwarded Then
				SplitForwarded()
			End If

			BodyLines = BodyPlainText.StringLinesToList()
			BodyLinesCount = BodyLines.Count

			' Worked example: a display name "Jane Smith at Acme Ltd" with no other separators
			' becomes "Jane Smith|Acme Ltd". That gives the parts ["Jane Smith","Acme Ltd"] (count
			' 2), and after the spaces are replaced, the words ["Jane","Smith","Acme","Ltd"].
			If EMessage.From IsNot Nothing AndAlso EMessage.From.Count > 0 Then
				FromAddress = EMessage.From.FirstFull

				FromAddressName = EMessage.From.FirstName.StripQuotes()
				Domain = EMessage.From.FirstAddress.JustEmailDomain
				EmailAlias = EMessage.From.FirstAddress.JustEmailAlias

				Dim strSplitFrom = FromAddressName
				strSplitFrom = strSplitFrom.ReplaceCommonSeparators()
				strSplitFrom = strSplitFrom.Replace(" - ", "|")

				strSplitFrom = strSplitFrom.Replace(" @ ", "|")
				strSplitFrom = strSplitFrom.ReplaceCaseInsensitive(" at ", "|")
				strSplitFrom = strSplitFrom.ReplaceCaseInsensitive(" via ", "|")
				strSplitFrom = strSplitFrom.ReplaceCaseInsensitive(" from ", "|")
				strSplitFrom = strSplitFrom.ReplaceCaseInsensitive(" on behalf of ", "|")


				FromAddressNameParts = strSplitFrom.SplitToListTrimmed("|")
				FromAddressNamePartsCount = FromAddressNameParts.Count

				' Spaces are turned into separators only after the parts are taken, so the parts
				' keep whole names while FromAddressWords gets single words for
				' GetSignatureBlockFirstLineIndex to compare lines against.
				strSplitFrom = strSplitFrom.Replace(" ", "|")

				FromAddressWords = strSplitFrom.SplitToListTrimmed("|")

				' Must follow the assignments of Domain and EmailAlias above, because SplitDomain
				' reads both.
				SplitDomain()
			End If

			If EMessage.ToAddress IsNot Nothing AndAlso EMessage.ToAddress.Count > 0 Then
				ToAddress = EMessage.ToAddress.FirstFull
				ToDomain = EMessage.ToAddress.FirstAddress.JustEmailDomain

				' The recipient domain is cut at its last dot and split at '-' and '.'. Words of
				' one character or in DomainIgnoreWords are dropped, so "my-client.com" gives
				' ["my","client"] unless either word is an ignore word.
				Dim intPos = ToDomain.LastIndexOf(".")
				If intPos <> -1 Then
					ToDomainTopLevel = ToDomain.Substring(0, intPos)
				Else
					ToDomainTopLevel = ToDomain
				End If
				Dim Words = ToDomainTopLevel.Replace("-", " ").Replace(".", " ").SplitToList(" ")
				For Each Word In Words
					If Word.Length > 1 AndAlso Not ParserWords.DomainIgnoreWords.Contains(Word.ToLower()) Then
						ToDomainTopLevelWords.Add(Word)
					End If
				Next
			End If

		Catch ex As Exception
			ParseError("Prepare")
		End Try
	End Sub


	''' <summary>
	''' Fills DomainTopLevel, DomainTopLevelWords and EmailAliasWords from Domain and EmailAlias.
	''' Any exception empties DomainTopLevelWords and is not reported through ParseError.
	''' </summary>
	Private Sub SplitDomain()
		Try
			Dim str = Domain
			DomainTopLevelWords = New List(Of String)

			Dim intPos = Domain.LastIndexOf(".")
			If intPos <> -1 Then
				DomainTopLevel = Domain.Substring(0, intPos)
			Else
				DomainTopLevel = Domain
			End If
			intPos = str.LastIndexOf(".")
			If intPos <> -1 Then
				str = str.Substring(0, intPos)
			End If

			Dim strHold As String

			' A domain run together with a suffix is split at it. For example, with "ltd" in
			' CompanySuffixWords, "acmeltd.com" gives "acmeltd" and then "acme ltd". Only the
			' current end is tested, so a common word is split off only if it is still at the end
			' after suffix handling.
			For Each strHold In ParserWords.CompanySuffixWords
				If str.ToLower.EndsWith(strHold) Then
					str = str.Substring(0, str.Length - strHold.Length)
					str &= String.Format(" {0}", strHold)
				End If

			Next
			For Each strHold In ParserWords.CompanyCommonWords
				If str.ToLower.EndsWith(strHold) Then
					str = str.Substring(0, str.Length - strHold.Length)
					str &= String.Format(" {0}", strHold)
				End If

			Next

			str = str.Replace("-", " ")
			str = str.Replace(".", " ")

			Dim words = str.SplitToList(" ")

			' Empty pieces and DomainIgnoreWords are dropped, so "acme ltd" keeps both words
			' unless "ltd" is an ignore word.
			For Each strHold In words
				If strHold.Length > 0 AndAlso Not ParserWords.DomainIgnoreWords.Contains(strHold.ToLower) Then
					DomainTopLevelWords.Add(strHold)
				End If
			Next

			' Example: "jane_smith" gives ["jane","smith"], while "no-reply" gives ["no","reply"].
			' Both of those are filtered out below, which leaves the list empty and clears
			' EmailAlias.
			str = EmailAlias.ToLower
			str = str.ReplaceCommonSeparators()
			str = str.Replace("-", "|")
			str = str.Replace("_", "|")
			words = str.SplitToListTrimmed("|")

			For Each strHold In words
				Select Case strHold.ToLower
					Case "no", "reply", "do", "not"
					Case Else
						EmailAliasWords.Add(strHold)
				End Select
			Next

			If EmailAliasWords.Count = 0 Then
				EmailAlias = ""
			End If

		Catch ex As Exception
			DomainTopLevelWords = New List(Of String)
		End Try

	End Sub


	''' <summary>
	''' Cuts the text at the first forwarded-message marker it finds. The three spellings are tried
	''' in order. It then rebuilds the text without blank lines and lines made only of dashes.
	''' </summary>
	Private Sub SplitForwarded()
		Try
			Dim intPos As Integer = BodyPlainText.IndexOf("- Forwarded message -", StringComparison.OrdinalIgnoreCase)

			If intPos = -1 Then
				intPos = BodyPlainText.IndexOf("-Forwarded message-", StringComparison.OrdinalIgnoreCase)
			End If
			If intPos = -1 Then
				intPos = BodyPlainText.IndexOf("Begin forwarded message:", StringComparison.OrdinalIgnoreCase)

			End If

			If intPos <> -1 Then
				BodyPlainText = BodyPlainText.Substring(0, intPos)
			End If

			Dim strHold As String
			Dim Result As New System.Text.StringBuilder
			Dim lines As List(Of String) = BodyPlainText.StringLinesToList

			For Each strHold In lines
				strHold = strHold.Trim
				' A line made only of '-' characters, such as a divider, is blanked so that the
				' length test below drops it.
				If strHold = New String("-"c, strHold.Length) Then
					strHold = ""
				End If

				If strHold.Length > 0 Then
					Result.AppendLine(strHold)
				End If
			Next

			BodyPlainText = Result.ToString

		Catch ex As Exception
			ParseError("SplitForwarded")
		End Try
	End Sub

	''' <summary>
	''' Prefers an HTML signature block. It falls back to the plain-text block when that block is
	''' under 200 characters or has no email, URL or phone. Returns Nothing when
	''' ExtractSignatureInfo reports failure or an exception occurs.
	''' </summary>
	Public Function Extract() As clsMessageSignature
		Try
			Signature = New clsMessageSignature

			If BodyHtml.Length > 0 Then
				Signature.WorkingBlock = GetHTMLSignatureBlock()
			End If

			If Signature.WorkingBlock.Length < 200 Or Not ContainsEmailURLOrPhone(Signature.WorkingBlock) Then
				Signature.WorkingBlock = GetSignatureBlock()
			End If

			Signature.PrepareWorkingBlock()

			If ExtractSignatureInfo() Then
				Return Signature
			Else
				Return Nothing
			End If

		Catch ex As Exception
			ParseError("Extract")
			Return Nothing
		End Try
	End Function

	''' <summary>
	''' Treats the whole body as one address block. blnJustAddress stays True afterwards, so a later
	''' Extract on the same instance also runs in address-only mode.
	''' </summary>
	Public Function ExtractAddressOnly() As clsMessageSignature
		Try
			blnJustAddress = True
			Signature = New clsMessageSignature
			Signature.WorkingBlock = BodyPlainText.Trim()
			Signature.PrepareWorkingBlock()
			Signature.Text = Signature.WorkingBlock
			Signature.PrepareLinesAndChuncks()

			' Rejoins a company name split across chunks. If the second chunk has fewer than 4
			' characters and is a suffix once dots are removed, ["Acme","Ltd.",...] becomes ["Acme
			' Ltd",...], provided "ltd" is in CompanySuffixWords.
			If Signature.WorkingBlockChunks.Count > 1 AndAlso
			Signature.WorkingBlockChunks(1).Length < 4 AndAlso
			ParserWords.CompanySuffixWords.Contains(Signature.WorkingBlockChunks(1).Replace(".", "").ToLower) Then

				Signature.WorkingBlockChunks(0) += " " & Signature.WorkingBlockChunks(1).Replace(".", "")
				Signature.WorkingBlockChunks.RemoveAt(1)

			End If

			' Company candidates are picked before ExtractAddress because it trims the block
			' against Signature.Company. Picking again afterwards lets address lines lower the
			' scores and brings in candidates ExtractAddress found. If nothing scores above zero,
			' the first candidate is used after RemoveNamed.
			ExtractCompanyName()
			PickCompanyNameFromPossibles()
			ExtractAddress()
			PickCompanyNameFromPossibles()

			If Signature.Company.Length = 0 AndAlso Signature.PossibleCompanyNames.Count > 0 Then
				Signature.Company = Signature.RemoveNamed(Signature.PossibleCompanyNames(0))
			End If

			Return Signature

		Catch ex As Exception
			ParseError("Extract")
			Return Nothing
		End Try
	End Function


	''' <summary>
	''' Runs the field extractors in a fixed order over the working block: header name, links,
	''' labelled fields, a generic phone scan, email fallback, then company, address, name and
	''' title, and the final clean-up. Returns False only when an exception escapes, after logging
	''' it.
	''' </summary>
	Private Function ExtractSignatureInfo() As Boolean
		Try
			Dim Links As List(Of String)
			Dim strHold As String
			Dim Phones As List(Of String)

			Dim EmailAddresses As List(Of String)

			Signature.Text = Signature.WorkingBlock


			Signature.EmailFrom = FromAddress

			' The name is first looked for in the display-name parts. If none is found, the whole
			' display name is used only when it has fewer than 4 parts, so long "on behalf of"
			' style names are not taken as a person's name.
			If FromAddressName.Length > 0 Then
				ExtractNameAndTitle(True)
				If Signature.Name.Length = 0 AndAlso FromAddressNameParts.Count < 4 Then
					Signature.Name = FromAddressName
				End If
			End If

			' With an empty block, only the header-derived name and EmailFrom are returned.
			If Signature.WorkingBlock.Length = 0 Then Return True

			' Each parsed link is sorted by host: social sites, Google Maps, links whose path
			' holds unsubscribe or privacy, links on the sender's domain as the web address, and
			' everything else as other links. A trailing slash is trimmed first so that repeated
			' links compare equal.
			Links = ExtractURLSToList(Signature.WorkingBlock)
			Dim url As New Chilkat.Url
			For Each strHold In Links
				If url.ParseUrl(strHold) Then
					Dim Host = url.Host
					Dim Query = url.Query

					strHold = strHold.TrimEndIfEqualTo("/")
					Select Case Host.ToLower
						Case "twitter.com", "www.twitter.com"
							AddSocial("Twitter", strHold)
							Continue For
						Case "facebook.com", "www.facebook.com"
							AddSocial("Facebook", strHold)
							Continue For
						Case "linkedin.com", "www.linkedin.com"
							AddSocial("LinkedIn", strHold)
							Continue For
						Case "instagram.com", "www.instagram.com"
							AddSocial("Instagram", strHold)
							Continue For

						Case "google.com", "www.google.com"
							If strHold.Contains("/maps/") Then
								Signature.GoogleMapsLink = strHold
							End If
							Continue For

						Case Else
							Dim strPath = url.PathWithQueryParams.ToLower
							If strPath.Contains("unsubscribe") Then
								' An http link replaces an empty or non-http unsubscribe value
								' such as a mailto. Once an http link is set, later ones are
								' ignored. The privacy link below follows the same rule.
								If Not Signature.UnsubscribeLink.StartsWith("http") Or Signature.UnsubscribeLink.Length = 0 Then
									Signature.UnsubscribeLink = strHold

								End If
							ElseIf strPath.Contains("privacy") Then

								If Not Signature.PrivacyPolicyLink.StartsWith("http") Or Signature.PrivacyPolicyLink.Length = 0 Then
									Signature.PrivacyPolicyLink = strHold

								End If
							Else
								Dim blnUsed = False
								' The host or query must contain the sender's domain stem.
								' Matching the query catches redirect links, which ExtractWebUrl
								' unwraps through their url parameter.
								If Host.Contains(DomainTopLevel) Or Query.Contains(DomainTopLevel) Then
									Dim strWebWithoutHTTP = strHold.TrimStartIfEqualTo("https://")
									strWebWithoutHTTP = strWebWithoutHTTP.TrimStartIfEqualTo("http://")
									If Signature.WebAddress.Length = 0 Or (strHold.StartsWith("http") AndAlso (strWebWithoutHTTP = Signature.WebAddress)) Or Signature.WebAddress.Length = 0 Then
										Signature.WebAddress = ExtractWebUrl(strHold)
										blnUsed = True
									End If
									If Not blnUsed Then
										AddOtherWebAddress(strHold)
									End If
								Else
									AddOtherWebAddress(strHold)
								End If
							End If
					End Select
				End If

			Next

			' Labelled fields come before the generic phone scan below. By then the VAT and
			' company numbers are known, and IsPhoneNumber rejects any number that matches them.
			ExtractEmail()
			ExtractPhone()
			ExtractMobilePhone()
			ExtractWeb()
			ExtractCompanyNumber()
			ExtractVatNumber()
			If Signature.UnsubscribeLink.Length = 0 Then ExtractUnsubscribe()
			If Signature.PrivacyPolicyLink.Length = 0 Then ExtractPrivacyPolicy()

			' Fallback phone pass: the first number longer than 8 characters becomes Phone if none
			' is set. Each valid number is then classed by the word after it, so a number followed
			' by a PhoneMarkers word overrides Phone, one followed by a MobilePhoneMarkers word
			' sets MobilePhone, and the rest become other numbers.
			Phones = ExtractPhoneNumbersToList(Signature.WorkingBlock)
			If Phones IsNot Nothing AndAlso Phones.Count > 0 Then
				If Signature.Phone.Length = 0 AndAlso Phones.First.Length > 8 Then
					Signature.Phone = Phones.First.TrimPhoneNumber
					If Not IsPhoneNumber(Signature.Phone) Then
						Signature.Phone = ""
					End If
				End If
				For Each Phone In Phones
					If IsPhoneNumber(Phone.TrimPhoneNumber) Then
						Dim strWord As String = ExtractWordFollowingPhone(Phone)
						If strWord.Length > 0 Then
							If ParserWords.PhoneMarkers.Contains(strWord) Then
								Signature.Phone = Phone.TrimPhoneNumber
							ElseIf ParserWords.MobilePhoneMarkers.Contains(strWord) Then
								Signature.MobilePhone = Phone.TrimPhoneNumber
							Else
								AddOtherPhone(Phone)
							End If
						Else
							AddOtherPhone(Phone)
						End If
					End If

				Next

			End If
			' With no labelled email, the last address in the block wins, because the loop does
			' not exit. Addresses equal to the recipient or the sender, or found inside the
			' unsubscribe link, are skipped.
			If Signature.Email.Length = 0 Then
				EmailAddresses = ExtractEmailAddressesToList(Signature.WorkingBlock)
				If EmailAddresses IsNot Nothing AndAlso EmailAddresses.Count > 0 Then
					For Each strHold In EmailAddresses
						If strHold.JustEmailAddress <> ToAddress.JustEmailAddress And
						   strHold.JustEmailAddress <> Signature.EmailFrom.JustEmailAddress And
						   Not Signature.UnsubscribeLink.Contains(strHold.JustEmailAddress) Then
							Signature.Email = strHold
						End If
					Next
				End If

			End If

			' Chunks are built only now, because the company, address and name steps all read
			' WorkingBlockChunks.
			Signature.PrepareLinesAndChuncks()

			' Order matters. ExtractAddress reads the Company just picked and adds its own
			' candidates, and ExtractNameAndTitle can add suffix-bearing lines. A second pick then
			' rescores the full candidate list against the address.
			ExtractCompanyName()
			PickCompanyNameFromPossibles()

			ExtractAddress()

			ExtractNameAndTitle()
			PickCompanyNameFromPossibles()

			' Domain fallback. The first domain word found in the block as a whole word (space
			' before; space, dot or comma after) becomes the company. Example: for words
			' ["acme","widgets"], a block containing " Acme " gives "Acme". Otherwise all the
			' words are joined in title case, giving "Acme Widgets", and either result is cleared
			' if IsInvalidCompanyName rejects it.
			If Signature.Company.Length = 0 Then
				For Each strHold In DomainTopLevelWords
					If Signature.WorkingBlock.ContainsCaseInsensitive(String.Format(" {0} ", strHold)) _
					Or Signature.WorkingBlock.ContainsCaseInsensitive(String.Format(" {0}.", strHold)) _
					Or Signature.WorkingBlock.ContainsCaseInsensitive(String.Format(" {0},", strHold)) Then
						Signature.Company = strHold.ToTitleCase
						Exit For
					End If
				Next
				If IsInvalidCompanyName(Signature.Company) Then
					Signature.Company = ""
				End If

				If Signature.Company.Length = 0 Then
					For Each strHold In DomainTopLevelWords
						If Signature.Company.Length > 0 Then
							Signature.Company &= " "
						End If
						Signature.Company &= strHold.ToTitleCase
					Next
				End If

				If IsInvalidCompanyName(Signature.Company) Then
					Signature.Company = ""
				End If
			End If

			' Removes leading address lines that exactly equal the company name. The loop stops at
			' the first line that differs or when the list is empty.
			If Signature.Company.Length > 0 AndAlso Signature.Address IsNot Nothing Then
				Dim blnFound As Boolean
				Do
					If Signature.Address.Count > 0 Then
						If Signature.Address.First = Signature.Company Then
							Signature.Address.RemoveAt(0)
						Else
							blnFound = True
						End If
					Else
						blnFound = True
					End If
				Loop Until blnFound
			End If


			' A name holding invalid tokens is cleared, but if it reads as a job title it is moved
			' to Title first. An empty name also counts as invalid and simply stays empty.
			If NameContainsInvalidTokens(Signature.Name, True) Then
				If IsJobTitle(Signature.Name) Then
					Signature.Title = Signature.Name
				End If
				Signature.Name = ""
			End If

			If NameContainsInvalidTokens(Signature.KnownAs) Then
				Signature.KnownAs = ""
			End If

			' Spaces and hyphens are removed only at the end. The phone checks above compared
			' numbers against the unstripped VatNumber and removed spaces only on the phone side.
			Signature.VatNumber = Signature.VatNumber.Replace(" ", "")
			Signature.VatNumber = Signature.VatNumber.Replace("-", "")

			Return True

		Catch ex As Exception
			ParseError("ExtractSignatureInfo")
			Return False
		End Try
	End Function

	''' <summary>
	''' A name is invalid when it is one word that is a company word, or when any token is an
	''' address word, a country or a US state. The address-word test excuses "building" when
	''' "society" is present, and the country and state tests skip suffix tokens. Exceptions count
	''' as valid.
	''' </summary>
	Private Function IsInvalidCompanyName(Name As String) As Boolean
		Dim blnIsInvalid As Boolean

		Try

			If Name.Length > 0 AndAlso Name.IndexOf(" ") = -1 AndAlso IsCompanyWord(Name.ToLower) Then
				Return True
			End If

			Dim Tokens = Tokenize(Name)
			For Each strHold In Tokens

				If ParserWords.AddressCommonWords.Contains(strHold) Then
					If strHold = "building" Then
						If Not Name.ContainsCaseInsensitive("society") Then
							Return True
						End If
					Else
						Return True
					End If
				End If
				If Not ParserWords.CompanySuffixWords.Contains(strHold) Then
					If TGlobals.LocalSettings.CountryInfo(strHold) IsNot Nothing Then
						Return True
					End If
					If TGlobals.LocalSettings.USState(strHold) IsNot Nothing Then
						Return True
					End If
				End If

			Next

			Return False

		Catch ex As Exception
			Return False
		End Try
	End Function

	''' <summary>
	''' Finds the first occurrence of the number in the block and takes the rest of that line. It
	''' strips a leading '-' or ':', cuts the result with TrimTo(" ") and lower-cases it, so it can
	''' be matched against PhoneMarkers and MobilePhoneMarkers. Returns "" when the number is not
	''' found.
	''' </summary>
	Private Function ExtractWordFollowingPhone(Phone As String) As String
		Try
			Dim intPos As Integer = Signature.WorkingBlock.IndexOf(Phone)

			If intPos <> -1 Then
				Dim strHold As String = Signature.WorkingBlock.Substring(intPos + Phone.Length).Trim()
				strHold = strHold.ExtractToEndOfLine.TrimStartIfEqualTo("-").TrimStartIfEqualTo(":").TrimTo(" ").ToLower.Trim()
				Return strHold
			End If
			Return ""

		Catch ex As Exception
			Return ""
		End Try
	End Function

	''' <summary>
	''' Returns True for an empty name or when any lower-cased token is one of the following: an
	''' ignore or common word, numeric, an address word, part of a domain word, a two-letter word
	''' other than mr or dr in name mode, part of the address or company, or a country. Example in
	''' name mode: "Jo Smith" fails on "jo". Exceptions return False.
	''' </summary>
	Private Function NameContainsInvalidTokens(Name As String, Optional IsName As Boolean = False) As Boolean

		Try
			If Name.Trim.Length = 0 Then Return True

			Name = Name.Replace(".", " ")
			Name = Name.Replace(",", " ")

			Dim AddressWords As List(Of String) = Signature.AddressWords
			Dim CompanyWords As List(Of String) = Signature.Company.ToLower.Replace(" ", ",").SplitToListTrimmed(",")

			Dim Tokens = Name.ToLower().SplitToListTrimmed(" ")
			For Each strHold In Tokens

				If IsIgnoreLineToken(strHold) Then Return True

				If ParserWords.IsCommonWord(strHold) Then Return True
				If IsNumeric(strHold) Then
					Return True
				ElseIf ParserWords.AddressCommonWords.Contains(strHold) Then
					Return True
				ElseIf strHold.Length > 1 AndAlso DomainTopLevelWordsContains(strHold) Then
					Return True
				ElseIf IsName AndAlso strHold.Length = 2 AndAlso strHold <> "mr" And strHold <> "dr" Then
					Return True
				ElseIf AddressWords.Contains(strHold) Then
					Return True
				ElseIf CompanyWords.Contains(strHold) Then
					Return True
				ElseIf TGlobals.LocalSettings.CountryInfo(strHold) IsNot Nothing Then
					Return True
				End If
			Next

			Return False

		Catch ex As Exception
			Return False
		End Try
	End Function

	''' <summary>
	''' Runs only when the name ends with " x". It then strips trailing x characters one at a time,
	''' trimming between passes, until the text no longer ends in x. Finally it applies TrimTo("
	''' :)").
	''' </summary>
	Private Function RemoveKisses(Name As String) As String
		Dim iteration As Boolean

		Try
			If Name.EndsWith(" x") Then ' Remove Kiss
				Dim blnDone As Boolean
				Do
					Name = Name.Trim
					If Name.EndsWith("x") Then
						Name = Name.TrimEndIfEqualTo("x")
					Else
						blnDone = True
					End If
				Loop Until blnDone
			End If
			Name = Name.TrimTo(" :)")

			Return Name
		Catch EX As Exception
			Return Name
		End Try

	End Function

	''' <summary>
	''' Tries each email marker in list order and keeps the first non-empty type-0 result, which may
	''' be a comma-joined list. It is rejected when it is the recipient's address.
	''' </summary>
	Private Sub ExtractEmail()
		Dim strHold As String

		Try
			strHold = ""

			For Each strToken In ParserWords.EmailMarkers
				strHold = ExtractField(strToken, 0)

				If strHold.Length > 0 Then Exit For
			Next

			If strHold.Length > 0 AndAlso strHold.JustEmailAddress <> ToAddress.JustEmailAddress Then Signature.Email = strHold

		Catch ex As Exception
			ParseError("ExtractEmail")
		End Try
	End Sub

	''' <summary>
	''' The first phone marker with a value wins. Its first number becomes Phone. Every number is
	''' also offered to AddOtherPhone, which skips the one equal to Phone, so Phone is not listed
	''' twice.
	''' </summary>
	Private Sub ExtractPhone()
		Dim strHold As String

		Try
			strHold = ""

			For Each strToken In ParserWords.PhoneMarkers
				strHold = ExtractField(strToken, 1)

				If strHold.Length > 0 Then Exit For
			Next

			If strHold.Length > 0 Then
				Dim PhoneNumber = strHold.SplitToList(",")

				If PhoneNumber.Count > 0 Then

					Signature.Phone = PhoneNumber.First.TrimPhoneNumber

					For Each strLine In PhoneNumber
						AddOtherPhone(strLine)
					Next

				End If
			End If

		Catch ex As Exception
			ParseError("ExtractPhone")
		End Try
	End Sub

	''' <summary>
	''' Same flow as ExtractPhone, but it uses MobilePhoneMarkers and sets MobilePhone.
	''' </summary>
	Private Sub ExtractMobilePhone()
		Dim strHold As String

		Try
			strHold = ""

			For Each strToken In ParserWords.MobilePhoneMarkers
				strHold = ExtractField(strToken, 1)

				If strHold.Length > 0 Then Exit For
			Next

			If strHold.Length > 0 Then
				Dim PhoneNumber = strHold.SplitToList(",")

				If PhoneNumber.Count > 0 Then

					Signature.MobilePhone = PhoneNumber.First.TrimPhoneNumber

					For Each strLine In PhoneNumber
						AddOtherPhone(strLine)
					Next

				End If
			End If

		Catch ex As Exception
			ParseError("ExtractMobilePhone")
		End Try
	End Sub

	Private Sub AddOtherWebAddress(Link As String)
		Try
			If Signature.WebAddress.Length > 0 Then
				Dim strWebLower = Signature.WebAddress.ToLower
				If Link.ToLower = strWebLower Then Exit Sub
				If Link.ToLower = strWebLower.TrimStartIfEqualTo("https://") Then Exit Sub
				If Link.ToLower = strWebLower.TrimStartIfEqualTo("http://") Then Exit Sub
			End If
			Dim strLower = Link.TrimStartIfEqualTo("https://")
			strLower = strLower.TrimStartIfEqualTo("http://")
			If Signature.OtherLinks Is Nothing Then Signature.OtherLinks = New List(Of String)
			If Link.StartsWith("http") Then
				For intPos = 0 To Signature.OtherLinks.Count - 1
					If Signature.OtherLinks(intPos).ToLower = strLower.ToLower Then
						Signature.OtherLinks.Remove(Signature.OtherLinks(intPos))
						Exit For
					End If
				Next
			End If
			If Not Signature.OtherLinks.Contains(Link) Then
				Signature.OtherLinks.Add(Link)
			End If
		Catch ex As Exception
			ParseError("AddOtherWebAddress")
		End Try
	End Sub

	''' <summary>
	''' A number needs 9 to 19 characters and must not equal the company number. It is also rejected
	''' when it equals the VAT number or, with spaces removed, appears inside it, so a VAT number
	''' written with spaces is not mistaken for a phone.
	''' </summary>
	Private Function IsPhoneNumber(TrimmedPhone As String) As Boolean
		If TrimmedPhone.Length > 8 And TrimmedPhone.Length < 20 Then
			If Signature.VatNumber.Length > 0 AndAlso Signature.VatNumber.Contains(TrimmedPhone.Replace(" ", "")) Then
				Return False
			ElseIf TrimmedPhone = Signature.VatNumber Or TrimmedPhone = Signature.CompanyNumber Then
				Return False
			End If

			Return True
		End If

		Return False
	End Function

	''' <summary>
	''' Normalises and validates the number. It skips the main and mobile numbers, creates the list
	''' on first use and ignores exact duplicates.
	''' </summary>
	Private Sub AddOtherPhone(Phone As String)
		Try

			Phone = Phone.TrimPhoneNumber()
			If IsPhoneNumber(Phone) Then
				If Phone = Signature.Phone Or Phone = Signature.MobilePhone Then
					Exit Sub
				End If
				If Signature.OtherPhoneNumbers Is Nothing Then Signature.OtherPhoneNumbers = New List(Of String)
				If Not Signature.OtherPhoneNumbers.Contains(Phone) Then
					Signature.OtherPhoneNumbers.Add(Phone)
				End If
			End If
		Catch ex As Exception
			ParseError("AddOtherPhone")
		End Try
	End Sub

	''' <summary>
	''' The first website marker with a value wins. A redirect's url parameter is unwrapped and any
	''' trailing slash is removed. It replaces the current web address when that is empty, not http,
	''' or contains '?'. Otherwise a different value is kept as an other link.
	''' </summary>
	Private Sub ExtractWeb()
		Dim strHold As String

		Try
			strHold = ""

			For Each strToken In ParserWords.WebsiteMarkers
				strHold = ExtractField(strToken, 2, True)

				If strHold.Length > 0 Then Exit For
			Next

			If strHold.Length > 0 Then
				strHold = ExtractWebUrl(strHold)

				strHold = strHold.TrimEndIfEqualTo("/")

				If Signature.WebAddress.Length = 0 Or Not Signature.WebAddress.StartsWith("http") Or Signature.WebAddress.Contains("?") Then
					Signature.WebAddress = strHold
				ElseIf strHold <> Signature.WebAddress Then
					AddOtherWebAddress(strHold)
				End If

			End If

		Catch ex As Exception
			ParseError("ExtractWeb")
		End Try
	End Sub

	Private Function ExtractWebUrl(URL As String) As String
		Try
			Dim chkUrl As New Chilkat.Url
			If chkUrl.ParseUrl(URL) Then
				If chkUrl.Query.Length > 0 Then
					Dim qp As Chilkat.Hashtable = New Chilkat.Hashtable()
					qp.AddQueryParams(chkUrl.Query)
					If qp.Contains("url") Then
						Return qp.LookupStr("url")
					End If
				End If

				Return URL
			End If
			Return ""
		Catch ex As Exception
			Return URL
		End Try
	End Function

	''' <summary>
	''' Uses the phone field type, so the number is pulled out by ExtractPhoneNumbersToCsv. Only the
	''' part before the first comma is kept.
	''' </summary>
	Private Sub ExtractCompanyNumber()
		Dim strHold As String

		Try
			strHold = ""

			For Each strToken In ParserWords.CompanyRegistrationMarkers
				strHold = ExtractField(strToken, 1)

				If strHold.Length > 0 Then Exit For
			Next

			If strHold.Length > 0 Then
				Signature.CompanyNumber = strHold.TrimTo(",")
			End If

		Catch ex As Exception
			ParseError("ExtractCompanyNumber")
		End Try
	End Sub

	''' <summary>
	''' Uses the VAT field type. A value over 20 characters is dropped and the next marker is tried.
	''' The first value left is trimmed of punctuation.
	''' </summary>
	Private Sub ExtractVatNumber()
		Dim strHold As String

		Try
			strHold = ""

			For Each strToken In ParserWords.VatNumberMarkers
				strHold = ExtractField(strToken, 4)

				If strHold.Length > 20 Then strHold = ""
				If strHold.Length > 0 Then Exit For
			Next

			If strHold.Length > 0 Then
				Signature.VatNumber = strHold.TrimPunctuation()
			End If

		Catch ex As Exception
			ParseError("ExtractCompanyNumber")
		End Try
	End Sub

	''' <summary>
	''' First looks for a link after an unsubscribe marker. Failing that, it looks for an email with
	''' unsubscribe-style aliases allowed and prefixes it with "mailto:". The result is also cleared
	''' from WebAddress and removed from OtherLinks so it is not reported twice.
	''' </summary>
	Private Sub ExtractUnsubscribe()
		Dim strHold As String

		Try
			strHold = ""

			For Each strToken In ParserWords.UnsubscribeMarkers
				strHold = ExtractField(strToken, 2, True)

				If strHold.Length > 0 Then Exit For
			Next

			If strHold.Length = 0 Then
				For Each strToken In ParserWords.UnsubscribeMarkers
					strHold = ExtractField(strToken, 0, , True)

					If strHold.Length > 0 Then
						If strHold.StartsWith("mailto:") Then
						Else
							strHold = String.Format("mailto:{0}", strHold)
						End If
						Exit For
					End If
				Next
			End If

			If strHold.Length > 0 Then
				Signature.UnsubscribeLink = strHold
				If Signature.WebAddress = strHold Then
					Signature.WebAddress = ""
				End If
				RemoveOtherLink(Signature.UnsubscribeLink)
			End If

		Catch ex As Exception
			ParseError("ExtractUnsubscribe")
		End Try
	End Sub

	''' <summary>
	''' Uses two fixed labels rather than a marker list. Like the unsubscribe link, the result is
	''' removed from the web address and other links.
	''' </summary>
	Private Sub ExtractPrivacyPolicy()
		Try
			Dim strHold As String = ExtractField("privacy policy", 2, True)
			If strHold.Length = 0 Then strHold = ExtractField("privacy statement", 2, True)

			If strHold.Length > 0 Then
				Signature.PrivacyPolicyLink = strHold
				If Signature.WebAddress = strHold Then
					Signature.WebAddress = ""
				End If
				RemoveOtherLink(Signature.PrivacyPolicyLink)
			End If

		Catch ex As Exception
			ParseError("ExtractPrivacyPolicy")
		End Try
	End Sub

	''' <summary>
	''' Exact, case-sensitive removal. Errors are ignored.
	''' </summary>
	Private Sub RemoveOtherLink(URL As String)
		Try
			If Signature.OtherLinks IsNot Nothing AndAlso Signature.OtherLinks.Contains(URL) Then
				Signature.OtherLinks.Remove(URL)
			End If
		Catch ex As Exception
		End Try
	End Sub

	''' <summary>
	''' In incoming mode it reads the display-name parts. Otherwise it reads up to four chunks:
	''' job-title chunks always count, and other chunks count only when not ignorable and not in
	''' AddressLines. Cleaned lines become the name, KnownAs, title or company candidates, and a
	''' line that is exactly an email address sets Email.
	''' </summary>
	Private Sub ExtractNameAndTitle(Optional ExtractFromIncomingAddress As Boolean = False)
		Dim strHold As String
		Dim Tokens As List(Of String)
		Dim Names As String = ""
		Dim KnownAs As String = ""
		Dim blnIgnoreSentence As Boolean
		Dim strTitle As String = ""
		Dim SearchLines As List(Of String)


		Try
			SearchLines = New List(Of String)

			If Not ExtractFromIncomingAddress Then
				For Each strHold In Signature.WorkingBlockChunks
					If IsJobTitle(strHold) Then
						SearchLines.Add(strHold)
					ElseIf Not IsIgnoreBlockForNameOrAddress(strHold) And Not AddressLines.Contains(strHold) Then
						SearchLines.Add(strHold)
						If SearchLines.Count > 3 Then Exit For
					End If
				Next
			Else
				SearchLines = FromAddressNameParts

			End If


			For Each Line In SearchLines
				' A line that is exactly one email address sets Email, unless it is the recipient,
				' and is not treated as a name.
				If Line.ExtractFirstEmailAddress = Line Then
					If Line <> ToAddress.JustEmailAddress Then
						Signature.Email = Line
					End If
				Else
					' Each line is cleaned in turn by RemoveAllButLetters, kiss removal, trailing
					' punctuation removal and prefix-phrase trimming before its tokens are judged.
					Line = Line.RemoveAllButLetters()

					Line = RemoveKisses(Line)

					Line = RemovePuntuation(Line)

					Line = TrimAfterCompanyPrefixPhrases(Line)

					If Line.Length > 1 Then

						Dim blnCommonWordFound As Boolean = False

						Tokens = Tokenize(Line, , True)

						' Lines with ignore tokens or address words are skipped. A common word, or
						' a domain word on a line that is not a job title, rules the line out as a
						' name.
						If Not IsIgnoreLineTokens(Tokens, True) And Not ContainsAddressCommonWord(Tokens) Then

							For Each strHold In Tokens
								If strHold.Length > 1 Then
									If ParserWords.IsCommonWord(strHold, True) Then
										blnCommonWordFound = True
									ElseIf DomainTopLevelWordsContains(strHold) And Not IsJobTitle(Line) Then
										blnCommonWordFound = True
									End If
								End If
								If blnCommonWordFound Then
									Exit For
								End If
							Next

							' Name rules: while Name is empty, the first line of fewer than 4
							' tokens is kept. Once Name is set (from the header), the last
							' single-token line is kept instead. Title lines set strTitle, with
							' the last one winning, and suffix-bearing lines become company
							' candidates.
							If Not blnCommonWordFound Then
								If Not IsJobTitle(Line) And Not IsCompanyWord(Line) And Not CompanyNameHasSuffex(Line) Then
									If Signature.Name.Length = 0 Then
										If Tokens.Count < 4 AndAlso Names.Length = 0 Then
											Names = Line
										End If
									ElseIf Tokens.Count = 1 Then
										Names = Line
									End If
								Else
									If IsJobTitle(Line) Then
										strTitle = Line
									ElseIf CompanyNameHasSuffex(Line) Then
										Signature.AddPossibleCompanyName(Line)
									End If
								End If
							End If
						End If

					End If
				End If


			Next

			' The signature name replaces the header name when Name is empty or the display name
			' looked unreliable (more than 3 parts or over 50 characters). Otherwise a different
			' spelling becomes KnownAs; e.g. header "Robert Smith" and signature line "Rob" gives
			' KnownAs "Rob".
			If Names.Length > 0 Then
				If Signature.Name.Length = 0 Or FromAddressNamePartsCount > 3 Or FromAddressName.Length > 50 Then
					Signature.Name = Names.ToTitleCase
				ElseIf Names.ToLower <> Signature.Name.ToLower Then
					Signature.KnownAs = Names.ToTitleCase
				End If
			End If

			' Fallback title: the first job-title chunk, used only outside incoming mode and only
			' when the block has more than 3 chunks.
			If strTitle.Length = 0 And Not ExtractFromIncomingAddress AndAlso Signature.WorkingBlockChunks.Count > 3 Then
				For Each strHold In Signature.WorkingBlockChunks
					If IsJobTitle(strHold) Then
						strTitle = strHold
						Exit For
					End If
				Next
				strTitle = RemovePuntuation(strTitle)
			End If

			' Removes the person's name from a title line, so "Jane Smith Sales Director" becomes
			' "Sales Director" when Name is "Jane Smith".
			If strTitle.Length > 0 Then
				If Signature.Name.Length > 0 AndAlso (strTitle.StartsWith(Signature.Name, StringComparison.OrdinalIgnoreCase) _
				Or strTitle.StartsWith(Signature.KnownAs, StringComparison.OrdinalIgnoreCase)) Then
					strTitle = strTitle.ReplaceCaseInsensitive(Signature.Name)
					If Signature.KnownAs.Length > 0 Then
						strTitle = strTitle.ReplaceCaseInsensitive(Signature.KnownAs)
					End If
					strTitle = strTitle.Trim
				End If
				If strTitle.Length > 0 Then
					Signature.Title = strTitle.ToTitleCase

				End If


			End If

		Catch ex As Exception
			ParseError("ExtractNameAndTitle")
		End Try
	End Sub

	''' <summary>
	''' Gathers company candidates from three sources, strongest first: a labelled field, chunks
	''' containing a company suffix rebuilt word by word, and FindCompanyName on plain chunks when
	''' no candidate exists yet. A few well-known platform names taken from the sender domain are
	''' added as extra candidates.
	''' </summary>
	Private Sub ExtractCompanyName()
		Dim strHold As String = ""
		Dim blnJobTitleInList As Boolean
		Dim blnInvalid As Boolean
		Dim strBlock As String
		Dim lngCount As Integer
		Dim intDir As Integer
		Dim strToken As String
		Dim PostList As List(Of String)


		Try
			' The labels are tried in order. A value is cut at its first separator or dot, trimmed
			' to a suffix, and kept only when one of its words is a company suffix.
			strHold = ExtractField("company name", 3, True, False, False)
			If strHold.Length = 0 Then strHold = ExtractField("c", 3, True, False, False)
			If strHold.Length = 0 Then strHold = ExtractField("company", 3, True, False, False)
			If strHold.Length = 0 Then strHold = ExtractField("this email is from", 3, True, False, False)

			If strHold.Length > 0 Then
				strHold = strHold.ReplaceCommonSeparators()

				strHold = strHold.Replace(".", "|")

				Dim intPipe = strHold.IndexOf("|")

				If intPipe <> -1 Then
					strHold = strHold.Substring(0, intPipe)
				End If

				strHold = TrimToCompanySuffex(strHold)

				Dim words = strHold.SplitToListTrimmed(" ")

				For Each Word In words
					If ParserWords.CompanySuffixWords.Contains(Word.Replace(".", "").ToLower) Then
						Signature.AddPossibleCompanyName(strHold)
						Exit For
					End If

				Next

			End If

			' Chunks equal to values already found are skipped. Emails, links and long phone
			' numbers are blanked out, and anything left under 3 characters is dropped.
			PostList = New List(Of String)

			For Each strBlock In Signature.WorkingBlockChunks

				If strBlock.Length > 0 AndAlso strBlock.Length > 2 AndAlso
				(strBlock <> Signature.Name And
				   strBlock <> Signature.Title And
				   strBlock <> Signature.KnownAs And
				   strBlock <> Signature.FirstName And
				   strBlock <> Signature.LastName And
				   strBlock <> Signature.Phone And
				   strBlock <> Signature.MobilePhone) Then

					strBlock = RemoveEmailsAndLinks(strBlock, " ")
					If strBlock.Length > 2 Then
						PostList.Add(strBlock)
					End If
				End If
			Next

			' Rebuilds the name backwards from its last token and stops at the first word that is
			' an ignore, job-title, common, address, numeric or date word. Example: "Contact Acme
			' Widgets Ltd" gives "Ltd", then "Widgets Ltd", then "Acme Widgets Ltd", and stops at
			' "Contact" if that is a common or ignore word.
			For Each strBlock In PostList
				If strBlock.Length > 5 Then
					Dim strCompany As String
					Dim strCompanyAll As String

					strCompany = TrimToCompanySuffex(strBlock)

					If CompanyNameHasSuffex(strCompany) Then
						Dim Tokens As List(Of String)

						strCompany = TrimAfterCompanyPrefixPhrases(strCompany)

						strCompanyAll = strCompany

						Tokens = Tokenize(strCompany, ,, True)
						If Tokens.Count > 1 Then
							Dim blnInvalidStarted As Boolean = False
							lngCount = 0
							Dim strHold2 = Tokens(Tokens.Count - 1)
							strCompany = strHold2.ToTitleCase

							For intDir = Tokens.Count - 2 To 0 Step -1
								strHold2 = Tokens(intDir)
								If IsIgnoreLineToken(strHold2, True) Then
									blnInvalidStarted = True

								ElseIf ParserWords.JobTitleCommonWords.Contains(strHold2) Then
									blnInvalidStarted = True
								ElseIf ParserWords.IgnoreTokenMarkers.Contains(strHold2) Then
									blnInvalidStarted = True
								ElseIf ParserWords.IsCommonWord(strHold2, True) Then
									blnInvalidStarted = True

								ElseIf ParserWords.AddressCommonWords.Contains(strHold2) Then
									If strHold2 = "building" Then
										If Not strCompanyAll.ContainsCaseInsensitive("society") And Not strCompanyAll.ContainsCaseInsensitive("products") Then
											blnInvalidStarted = True
										End If

									Else
										blnInvalidStarted = True
									End If
								ElseIf IsNumeric(strHold2) Then
									blnInvalidStarted = True
								ElseIf strHold2.IsValidDate Then
									blnInvalidStarted = True
								ElseIf Not blnJustAddress And Not strHold2.OnlyContainsLettersAndNumbers Then
									blnInvalidStarted = True
								End If
								If blnInvalidStarted Then Exit For

								' Casing rules: a token found upper-case in the block is kept
								' upper-case, as for acronyms. A "com" token from ".com" attaches
								' without a space, so "acme", "com", "ltd" gives "Acme.com Ltd".
								If strHold2 = "com" And strBlock.IndexOf(".com") <> -1 Then
									strCompany = String.Format(".com {0}", strCompany)
								ElseIf strBlock.IndexOf(String.Format("{0} ", strHold2.ToUpper)) <> -1 Then
									strCompany = String.Format("{0} {1}", strHold2.ToUpper, strCompany)
								ElseIf strCompany.StartsWith(".com") Then
									strCompany = String.Format("{0}{1}", strHold2.ToTitleCase, strCompany)
								Else
									strCompany = String.Format("{0} {1}", strHold2.ToTitleCase, strCompany)
								End If

								lngCount += 1
								If lngCount > 5 Then Exit For
							Next

							' Accepted only when 1 to 5 words precede the last token. Reaching 6
							' words exits with lngCount at 6 and rejects the line. Address-only
							' mode keeps the whole trimmed line rather than the rebuilt name.
							If lngCount > 0 And lngCount < 6 Then
								If blnJustAddress Then
									Signature.AddPossibleCompanyName(strCompanyAll)
								Else
									Signature.AddPossibleCompanyName(strCompany)
								End If


							End If
						End If
					End If
				End If
			Next

			' Fallback when there are no candidates yet. Address-only mode tests only the first
			' chunk, since the block starts with the addressee; other modes test every chunk over
			' 3 characters.
			If Signature.PossibleCompanyNames.Count = 0 Then
				If blnJustAddress Then
					Dim Line As String

					If PostList.Count > 0 Then
						Line = FindCompanyName(PostList(0))
						If Line.Length > 0 Then
							Signature.AddPossibleCompanyName(Line)
						End If
					End If

				Else
					For Each strBlock In PostList
						If strBlock.Length > 3 Then
							Dim strCompany = FindCompanyName(strBlock)
							If strCompany.Length > 0 Then
								Signature.AddPossibleCompanyName(strCompany)
							End If
						End If
					Next
				End If

			End If


			' Adds the platform's own spelling when the sender domain starts with one of these
			' well-known names.
			If DomainTopLevelWords.Count > 0 Then
				strHold = ""
				Select Case DomainTopLevelWords(0).ToLower
					Case "linkedin"
						strHold = "LinkedIn"
					Case "facebook"
						strHold = "Facebook"
					Case "twitter"
						strHold = "Twitter"
					Case "apple"
						strHold = "Apple"
					Case "microsoft"
						strHold = "Microsoft"
					Case "google"
						strHold = "Google"
					Case "amazon"
						strHold = "Amazon"
					Case "youtube"
						strHold = "Youtube"
					Case "pinterest"
						strHold = "Pinterest"
					Case "reddit"
						strHold = "Reddit"
				End Select
				If strHold.Length > 0 Then
					Signature.AddPossibleCompanyName(strHold)
				End If
			End If


		Catch ex As Exception
			' On error, Company is cleared as well as logged.
			ParseError("ExtractCompanyName")
			Signature.Company = ""
		End Try
	End Sub

	''' <summary>
	''' Returns the block, trimmed to its suffix and past any prefix phrase, when it holds only
	''' letters, digits and spaces and has 1 to 8 tokens, none of them common, address, numeric,
	''' date or non-alphanumeric. Outside address-only mode, ignore markers also reject it.
	''' Otherwise returns "".
	''' </summary>
	Private Function FindCompanyName(Block As String) As String
		Dim strHold As String = ""
		Dim Tokens As List(Of String)
		Dim strCommonWord As String
		Dim blnInvalid As Boolean
		Dim strCompanyName As String

		Try
			If Block.Length > 2 AndAlso Block.Replace(" ", "").OnlyContainsLettersAndNumbers() Then

				If Not blnJustAddress Then blnInvalid = IsIgnoreBlockForNameOrAddress(Block)
				If Not blnInvalid Then
					strCompanyName = TrimToCompanySuffex(Block)
					strCompanyName = TrimAfterCompanyPrefixPhrases(strCompanyName)

					Tokens = Tokenize(strCompanyName)

					If Tokens IsNot Nothing AndAlso (Tokens.Count > 0 And Tokens.Count < 9) Then
						blnInvalid = False
						If Not blnJustAddress Then blnInvalid = IsIgnoreLineTokens(Tokens, True)

						If Not blnInvalid Then
							For Each strCommonWord In Tokens
								DomainTopLevelWordsContains(strCommonWord)
								If ParserWords.IsCommonWord(strCommonWord, True) Then
									blnInvalid = True
								ElseIf ParserWords.AddressCommonWords.Contains(strCommonWord) Then
									blnInvalid = True
								ElseIf IsNumeric(strCommonWord) Then
									blnInvalid = True
								ElseIf strCommonWord.IsValidDate Then
									blnInvalid = True
								ElseIf Not strCommonWord.OnlyContainsLettersAndNumbers Then
									blnInvalid = True
								End If
								If blnInvalid Then Exit For
							Next

							If Not blnInvalid Then
								Return strCompanyName
							End If

						End If

					End If
				End If
			End If

			Return ""

		Catch ex As Exception
			Return ""
		End Try
	End Function

	''' <summary>
	''' Scores each candidate. A suffix gives 2, or a company word gives 1. A sender-domain word
	''' that is not a suffix or common word adds 2 once. Lacking some recipient-domain word adds 1.
	''' Each address line contained subtracts 1, and IsInvalidCompanyName subtracts 1. Example:
	''' "Acme Ltd" with sender acme.com scores 2+2, plus 1 if it lacks "client" from a recipient
	''' client.com.
	''' </summary>
	Private Sub PickCompanyNameFromPossibles()
		Dim strTemp As String
		Dim pcompanies As New Dictionary(Of String, Integer)
		Dim intHighScore As Integer
		Dim strFoundWord As String


		Try
			If Signature.PossibleCompanyNames.Count = 0 Then Exit Sub


			For Each strTemp In Signature.PossibleCompanyNames
				pcompanies.Add(strTemp, 0)

				If CompanyNameHasSuffex(strTemp) Then
					pcompanies(strTemp) = 2
				ElseIf CompanyNameHasCommonEnding(strTemp) Then
					pcompanies(strTemp) = 1
				End If

			Next
			If DomainTopLevelWords.Count > 0 Then
				For Each strWords In Signature.PossibleCompanyNames
					strTemp = strWords.Replace(" ", "").ToLower()
					For Each strWord In DomainTopLevelWords
						strWord = strWord.ToLower()
						If Not ParserWords.CompanySuffixWords.Contains(strWord) And Not ParserWords.CompanyCommonWords.Contains(strWord) Then
							If strTemp.Contains(strWord) Or strTemp.StartsWith(strWord) Then
								pcompanies(strWords) += 2
								Exit For
							End If
						End If
					Next
				Next

			End If

			If ToDomainTopLevelWords.Count > 0 Then
				For Each strWords In Signature.PossibleCompanyNames
					strTemp = strWords.Replace(" ", "").ToLower()
					For Each strWord In ToDomainTopLevelWords
						strWord = strWord.ToLower()
						If Not strTemp.Contains(strWord) Then
							pcompanies(strWords) += 1
							Exit For
						End If
					Next
				Next
			End If


			If Signature.Address IsNot Nothing AndAlso Signature.Address.Count > 0 Then
				For Each strWords In Signature.PossibleCompanyNames
					For Each AddressLine In Signature.Address
						If AddressLine.Length > 2 AndAlso strWords.ContainsCaseInsensitive(AddressLine.Trim) Then
							pcompanies(strWords) -= 1
						End If
					Next
				Next
			End If


			For Each strWords In Signature.PossibleCompanyNames
				If IsInvalidCompanyName(strWords) Then
					pcompanies(strWords) -= 1
				End If
			Next

			' Only a positive score can win. Ties keep the candidate met first while enumerating,
			' because the test is strict. Company is overwritten with "" when nothing scores above
			' zero.
			intHighScore = -1
			strFoundWord = ""

			For Each Keys In pcompanies
				If Keys.Value > 0 AndAlso Keys.Value > intHighScore Then
					intHighScore = Keys.Value
					strFoundWord = Keys.Key
				End If
			Next

			Signature.Company = strFoundWord
		Catch ex As Exception
			ParseError("PickCompanyNameFromPossibles")
		End Try
	End Sub

	''' <summary>
	''' Looks only at the last space-separated word, lower-cased with dots removed, so "Acme Ltd."
	''' matches "ltd". A one-word name always returns False.
	''' </summary>
	Private Function CompanyNameHasSuffex(Name As String) As Boolean

		Try
			Dim strLine As String

			Dim intPos = Name.LastIndexOf(" ")
			If intPos <> -1 Then
				strLine = Name.Substring(intPos).Trim.ToLower
				strLine = strLine.Replace(".", "")

				If ParserWords.CompanySuffixWords.Contains(strLine) Then
					Return True
				End If
			End If

			Return False


		Catch ex As Exception
			Return False
		End Try
	End Function

	''' <summary>
	''' Checks every word, not only the last, against CompanyCommonWords.
	''' </summary>
	Private Function CompanyNameHasCommonEnding(Name As String) As Boolean
		Dim Words As List(Of String)

		Try
			Words = Name.ToLower.SplitToList(" ")

			For Each strHold In Words
				If strHold.Trim.Length > 0 AndAlso ParserWords.CompanyCommonWords.Contains(strHold) Then
					Return True
				End If
			Next

			Return False


		Catch ex As Exception
			Return False
		End Try
	End Function

	''' <summary>
	''' True when the characters on both sides of the match are separators or string edges. A match
	''' at the very start or end counts as bounded on that side, so a postcode inside a longer word
	''' is rejected.
	''' </summary>
	Private Function IsWordEnclosed(Line As String, Start As Integer, Length As Integer) As Boolean
		Dim blnHasStartSep As Boolean
		Dim blnHasEndSep As Boolean

		Try
			Dim StartWord As String = ""
			Dim EndWord As String = ""

			If Start > 0 Then StartWord = Line.Substring(Start - 1, 1)
			If Start + Length < Line.Length Then EndWord = Line.Substring(Start + Length, 1)

			Select Case StartWord
				Case "", ",", " ", ";", "[", "(", "=", "|", ".", "<", vbLf, vbCr
					blnHasStartSep = True
			End Select

			Select Case EndWord
				Case "", ",", " ", ";", "]", ")", "=", "|", ".", ">", vbLf, vbCr
					blnHasEndSep = True
			End Select

			If blnHasStartSep And blnHasEndSep Then Return True

			Return False

		Catch ex As Exception
			Return False
		End Try
	End Function
	''' <summary>
	''' Walks the '|'-separated segments longer than 4 characters. The first segment recognised as a
	''' country decides the result: False if its Name or NameFR is in the given comma list, True
	''' otherwise. Returns False when no segment is a country.
	''' </summary>
	Private Function AlreadyHasOtherCountry(Line As String, FoundCountry As String) As Boolean

		Try
			Dim c As clsCountry
			FoundCountry = FoundCountry.ToLower

			Dim PossibleCountries = FoundCountry.SplitToList(",")
			Dim Words = Line.SplitToList("|")
			For Each PhrasePart In Words
				PhrasePart = PhrasePart.Trim

				If PhrasePart.Length > 4 Then

					c = TGlobals.LocalSettings.CountryInfo(PhrasePart, True)
					If c IsNot Nothing Then
						For Each possible In PossibleCountries
							If c.Name = possible Or c.NameFR = possible Then
								Return False
							End If
						Next
						Return True

					End If

				End If
			Next

			Return False

		Catch ex As Exception
			Return False

		End Try
	End Function

	''' <summary>
	''' Needs a whole '|'-separated segment longer than 4 characters to match a listed country,
	''' ignoring case. It sets Signature.Country to the list's spelling as a side effect.
	''' </summary>
	Private Function HasCountry(Line As String, PossibleCountries As String) As Boolean

		Try
			Dim PossibleList As List(Of String)
			Dim PossibleCountry As String

			PossibleList = PossibleCountries.SplitToList(",")
			Dim Parts = Line.SplitToList("|")

			For Each PhrasePart In Parts
				If PhrasePart.Length > 4 Then
					For Each PossibleCountry In PossibleList
						If PossibleCountry.ToLower = PhrasePart.ToLower Then
							Signature.Country = PossibleCountry
							Return True
						End If
					Next
				End If
			Next

			Return False

		Catch ex As Exception
			Return False
		End Try
	End Function
	''' <summary>
	''' Builds Signature.Address from the single-line block. It first removes the postcode tail and
	''' any company prefix, then finds a country or state scanning backwards and drops what follows
	''' it. Finally it collects lines upwards until one looks like a name, company, title or contact
	''' line, and appends any short text that followed the postcode.
	''' </summary>
	Private Sub ExtractAddress()
		Dim strBlock As String = ""
		Dim strPostCodeBlock As String = ""
		Dim blnIsUSZip As Boolean
		Dim blnIsUKZip As Boolean
		Dim cPosting As clsCountry
		Dim cState As clsKeyValuePair
		Dim cUKState As clsKeyValuePair
		Dim PostList As List(Of String)
		Dim strLine As String
		Dim intAddress As Integer

		Dim intAddressFound As Integer
		Dim blnInvalidWord As Boolean
		Dim blnBreak As Boolean
		Dim PostAddress As List(Of String)

		Dim blnTrimBlank As Boolean

		Try
			strBlock = ""
			strPostCodeBlock = ""

			strBlock = Signature.WorkingBlockSingleLine
			' In address-only mode, a block starting with the first half of the company name is
			' cut with TrimAfter("|"). For example, Company "Acme Ltd" (half = 4) matches a block
			' starting with "acme".
			If blnJustAddress Then
				If Signature.Company.Length > 0 Then
					If strBlock.Length > Signature.Company.Length Then
						Dim half As Integer = Signature.Company.Length \ 2
						If strBlock.Substring(0, half).ToLower = Signature.Company.Substring(0, half).ToLower Then
							strBlock = strBlock.TrimAfter("|")
						End If
					End If
				End If
			End If

			' Must run while the '|' separators are still present, since the postcode checks rely
			' on them. It also cuts the block after the postcode through ByRef, and the text that
			' followed is returned for later use.
			strPostCodeBlock = ExtractPostCode(strBlock)

			strBlock = strBlock.Replace("|", ",")

			strBlock = TrimAfterCompanyPrefixPhrases(strBlock)


			' Drops everything up to the first company suffix, so "Acme Ltd, 1 High Street, Town"
			' becomes "1 High Street, Town". The suffix "co" is not used in this mode.
			strBlock = TrimAfterCompanySuffix(strBlock, True)

			PostList = strBlock.SplitToListTrimmed(",")

			intAddress = PostList.Count - 1

			' Runs only when country or state is still unknown. It walks backwards from the last
			' entry, testing fixed spellings, then countries, then UK counties, then US states,
			' and stops at the first hit.
			If (Signature.Country.Length = 0 Or Signature.State.Length = 0) AndAlso PostList.Count > 0 Then
				'Loop from the end and search for country or state
				intAddress = PostList.Count - 1
				Do
					strLine = PostList(intAddress)
					strLine = strLine.TrimStartAndEndIfEqualTo(">")
					strLine = strLine.TrimStartAndEndIfEqualTo("<")
					If Signature.PostCode.Length > 0 Then
						strLine = strLine.Replace(Signature.PostCode, "")
					End If
					strLine = strLine.TrimTo(".")
					strLine = strLine.Trim
					If strLine.Length > 1 AndAlso Not IsIgnoreBlockForNameOrAddress(strLine) Then
						Select Case strLine.ToLower
							Case "usa", "u.s.a", "united states", "united states of america"
								intAddressFound = intAddress
								Signature.Country = "United States"
							Case "united kingdom", "uk", "gb", "great britain"
								intAddressFound = intAddress
								Signature.Country = "United Kingdom"
							Case "england", "scotland", "wales", "northern ireland"
								intAddressFound = intAddress
								Signature.Country = "United Kingdom"
								If Signature.State.Length = 0 Then Signature.State = strLine
							Case Else
								If strLine.Length < 50 AndAlso Not IsNumeric(strLine) Then
									cPosting = TGlobals.LocalSettings.CountryInfo(strLine)
									If cPosting IsNot Nothing Then
										Signature.Country = cPosting.Name.ToTitleCase
										intAddressFound = intAddress
									Else
										' For a UK county, State takes the county name when no
										' country is known yet, and Country takes the lookup's
										' Value. If a country is already set, State becomes the
										' lookup's Value instead.
										cUKState = TGlobals.LocalSettings.UKCountyInfo(strLine)
										If cUKState IsNot Nothing Then
											Signature.State = cUKState.Name
											If Signature.Country.Length = 0 Then
												Signature.Country = cUKState.Value
											Else
												Signature.State = cUKState.Value
											End If
											intAddressFound = intAddress
										ElseIf Signature.State.Length = 0 And Signature.Country.Length = 0 Then
											cState = TGlobals.LocalSettings.USState(strLine)

											If cState IsNot Nothing Then
												Signature.State = cState.Name
												Signature.StateCode = cState.Value
												If Signature.Country.Length = 0 Then
													Signature.Country = "United States"
												End If
												intAddressFound = intAddress
											End If
										End If
									End If
								End If
						End Select
					End If
					intAddress -= 1

				Loop Until intAddress <= 0 Or intAddressFound > 0


				' Keeps the cleaned line at the found index and removes everything after it.
				' Example: ["1 Main St","Springfield","Illinois","Call us"] with "Illinois" found
				' at index 2 removes one entry, leaving three, and reading restarts from index 2.
				If intAddressFound > 0 Then
					PostList(intAddressFound) = strLine
					Dim intDiff = PostList.Count - 1
					intAddressFound += 1
					If intAddressFound <= intDiff Then
						Dim intDiff2 = intDiff - intAddressFound
						PostList.RemoveRange(intAddressFound, intDiff2 + 1)
					End If

					intAddress = PostList.Count - 1
				ElseIf Not blnJustAddress Then
					Exit Sub
				Else
					intAddress = PostList.Count - 1

				End If
			End If


			PostAddress = New List(Of String)

			' With fewer than two entries there is nothing to collect.
			If intAddress <= 0 Then Exit Sub
			blnTrimBlank = True

			' Reads upwards from the country line. Each line is stripped of '<', '>' and a leading
			' company name, and lines holding contact details are skipped. The loop ends at the
			' first line whose tokens mark it as a name, title, company or sentence, and
			' company-like lines are offered as candidates first.
			Do
				strLine = PostList(intAddress).Trim
				strLine = strLine.TrimEndIfEqualTo("<")
				strLine = strLine.TrimEndIfEqualTo(">")
				strLine = strLine.TrimStartIfEqualTo(Signature.Company)
				strLine = strLine.Trim

				If strLine.Length > 0 AndAlso Not ContainsEmailURLOrPhone(strLine) AndAlso Not Signature(strLine) Then
					Dim tokens = Tokenize(strLine)
					If IsIgnoreLineTokens(tokens, True) Then
						blnInvalidWord = True
					Else
						For Each strTokens In tokens
							If IsNumeric(strTokens) Then
								'DO NOTHING
							Else
								' Tokens can also fill a missing country, or a US state when the
								' country is unknown or already the United States.
								If Signature.Country.Length = 0 Then
									cPosting = TGlobals.LocalSettings.CountryInfo(strTokens, True)

									If cPosting IsNot Nothing Then
										Signature.Country = cPosting.Name.ToTitleCase
									End If
								End If
								If Signature.State.Length = 0 AndAlso (Signature.Country.Length = 0 Or Signature.Country = "United States") Then
									cState = TGlobals.LocalSettings.USState(strTokens, True)
									If cState IsNot Nothing Then
										Signature.State = cState.Name
										Signature.StateCode = cState.Value
										If Signature.Country.Length = 0 Then
											Signature.Country = "United States"
										End If
									End If

								End If

								If ParserWords.IsCommonWord(strTokens, True) Then
									If Not ContainsAddressCommonWord(tokens) Then
										blnInvalidWord = True
									End If
								ElseIf Not strTokens.OnlyContainsLettersAndNumbers And Not blnJustAddress Then
									blnInvalidWord = True
								ElseIf IsCompanyWord(strTokens, True) Then
									If Not ContainsAddressCommonWord(tokens) Then
										Signature.AddPossibleCompanyName(TrimToCompanySuffex(strLine))
										blnInvalidWord = True
									End If

								ElseIf IsJobTitle(strTokens) Then
									blnInvalidWord = True

								ElseIf ParserWords.CompanySuffixWords.Contains(strTokens) And strTokens <> "co" Then
									blnInvalidWord = True

								ElseIf DomainTopLevelWordsContains(strTokens) AndAlso Not ContainsAddressCommonWord(tokens) Then
									Signature.AddPossibleCompanyName(TrimToCompanySuffex(strLine))
									blnInvalidWord = True
								End If
							End If

							If blnInvalidWord Then Exit For
						Next
					End If

					If Not blnInvalidWord And Not blnBreak Then
						PostAddress.Add(strLine)
					End If
				End If
				intAddress -= 1
			Loop Until intAddress < 0 Or blnInvalidWord

			' Collected lines are reversed back to top-down order, and blank or "|" lines are
			' dropped.
			If PostAddress.Count > 0 Then

				Signature.Address = New List(Of String)
				PostAddress.Reverse()

				For Each Line In PostAddress
					Line = Line.Trim
					If Line.Length > 0 And Line <> "|" Then
						Signature.Address.Add(Line)
					End If
				Next


				' Text after the postcode becomes the last address line only when it is under 30
				' characters, not ignorable, and neither the chosen country nor any other country
				' name.
				If strPostCodeBlock.Length > 0 AndAlso strPostCodeBlock.Length < 30 _
				AndAlso Not IsIgnoreBlockForNameOrAddress(strPostCodeBlock) _
				AndAlso strPostCodeBlock <> Signature.Country AndAlso TGlobals.LocalSettings.CountryInfo(strPostCodeBlock) Is Nothing Then

					Signature.Address.Add(strPostCodeBlock)

				End If
			End If


		Catch ex As Exception
			ParseError("ExtractAddress")
		End Try
	End Sub


	''' <summary>
	''' Tries postcode formats in a fixed order: UK, US zip, Canada, Ireland, Netherlands, then
	''' five-digit codes. Each uses the last match in the block, and that match must stand alone as
	''' a word. A hit sets PostCode and usually Country and cuts AddressBlock just after the match.
	''' Returns the text that followed it, up to the next '|' or ','.
	''' </summary>
	Private Function ExtractPostCode(ByRef AddressBlock As String) As String
		Try
			Dim blnMatch As Boolean
			Dim Match As Match
			Dim PostCode As String = ""
			Dim matches As MatchCollection = ParserWords.RegExPostCode.Matches(AddressBlock)
			If matches.Count > 0 Then
				'Use last match
				Match = matches(matches.Count - 1)
				If IsWordEnclosed(AddressBlock, Match.Index, Match.Length) Then
					If Match.Index + Match.Length < AddressBlock.Length Then
						PostCode = AddressBlock.Substring(Match.Index + Match.Length).Trim
					End If


					Signature.PostCode = Match.Value
					Signature.Country = "United Kingdom"
					AddressBlock = AddressBlock.Substring(0, Match.Index + Match.Length)
					blnMatch = True
				End If
			End If

			If Not blnMatch Then
				matches = ParserWords.RegExZipCode.Matches(AddressBlock)
				If matches.Count > 0 Then
					'Use last match
					Match = matches(matches.Count - 1)
					If IsWordEnclosed(AddressBlock, Match.Index, Match.Length) Then
						' A zip counts only when no other country is named and its first five
						' digits map to a state. The block is cut after the match even when no
						' state is found.
						If Not AlreadyHasOtherCountry(AddressBlock, "United States") Then
							If Match.Index + Match.Length < AddressBlock.Length Then
								PostCode = AddressBlock.Substring(Match.Index + Match.Length).Trim
							End If


							Dim PossibleZip = Match.Value

							If PossibleZip.Length > 5 Then PossibleZip = PossibleZip.Substring(0, 5)
							Signature.State = USStateForZipCode(PossibleZip.IntFromString())

							If Signature.State.Length > 0 Then
								Signature.PostCode = Match.Value
								Signature.Country = "United States"
								Dim cState = TGlobals.LocalSettings.USState(Signature.State)
								If cState IsNot Nothing Then
									Signature.StateCode = cState.Value
								End If

								blnMatch = True
							End If

							AddressBlock = AddressBlock.Substring(0, Match.Index + Match.Length)
						End If
					End If
				End If
			End If

			If Not blnMatch Then
				matches = ParserWords.RegExCanadaPostCode.Matches(AddressBlock)
				If matches.Count > 0 Then
					'Use last match
					Match = matches(matches.Count - 1)
					If IsWordEnclosed(AddressBlock, Match.Index, Match.Length) Then
						If Not AlreadyHasOtherCountry(AddressBlock, "Canada") Then
							If Match.Index + Match.Length < AddressBlock.Length Then
								PostCode = AddressBlock.Substring(Match.Index + Match.Length).Trim
							End If

							Signature.PostCode = Match.Value
							Signature.Country = "Canada"
							AddressBlock = AddressBlock.Substring(0, Match.Index + Match.Length)

							blnMatch = True
						End If
					End If
				End If
			End If

			If Not blnMatch Then
				matches = ParserWords.RegExIrelandEirCode.Matches(AddressBlock)
				If matches.Count > 0 Then
					'Use last match
					Match = matches(matches.Count - 1)
					If IsWordEnclosed(AddressBlock, Match.Index, Match.Length) Then
						If Not AlreadyHasOtherCountry(AddressBlock, "Ireland,Republic Of Ireland") Then
							If Match.Index + Match.Length < AddressBlock.Length Then
								PostCode = AddressBlock.Substring(Match.Index + Match.Length).Trim
							End If

							Signature.PostCode = Match.Value
							Signature.Country = "Ireland"
							AddressBlock = AddressBlock.Substring(0, Match.Index + Match.Length)

							blnMatch = True
						End If
					End If
				End If
			End If

			If Not blnMatch Then
				matches = ParserWords.RegExNLPostCode.Matches(AddressBlock)
				If matches.Count > 0 Then
					'Use last match
					Match = matches(matches.Count - 1)
					If IsWordEnclosed(AddressBlock, Match.Index, Match.Length) Then
						If Not AlreadyHasOtherCountry(AddressBlock, "Nederland,Netherlands") Then
							If Match.Index + Match.Length < AddressBlock.Length Then
								PostCode = AddressBlock.Substring(Match.Index + Match.Length).Trim
							End If

							Signature.PostCode = Match.Value

							Signature.Country = "Nederland"
							AddressBlock = AddressBlock.Substring(0, Match.Index + Match.Length)

							blnMatch = True
						End If
					End If
				End If
			End If

			If Not blnMatch Then
				matches = ParserWords.RegExFiveDigitPostCode.Matches(AddressBlock)
				If matches.Count > 0 Then
					'Use last match
					Match = matches(matches.Count - 1)
					If IsWordEnclosed(AddressBlock, Match.Index, Match.Length) Then
						' A bare five-digit code is accepted only when one of the listed countries
						' appears as a segment. HasCountry sets Country, and the block is left
						' uncut.
						If HasCountry(AddressBlock, "Germany,Deutschland,France,Finland,Italy,Italia,Mexico,Montenegro,Spain,Espana,España,Turkey,Ukraine") Then
							Signature.PostCode = Match.Value


							blnMatch = True
						End If
					End If
				End If

			End If

			' Only the first segment of the trailing text is kept; e.g. "|Springfield|..." gives
			' "Springfield". Returns "" when no format matched.
			If blnMatch Then
				PostCode = PostCode.TrimStartIfEqualTo("|")
				PostCode = PostCode.TrimTo("|")
				PostCode = PostCode.TrimStartIfEqualTo(",")
				PostCode = PostCode.TrimTo(",")

				Return PostCode

			End If

			Return ""

		Catch ex As Exception
			Return ""
		End Try
	End Function


	''' <summary>
	''' Substring test: the token only has to appear inside a domain word, ignoring case, so "me"
	''' matches "acme".
	''' </summary>
	Private Function DomainTopLevelWordsContains(Token As String) As Boolean
		Try
			For Each Word In DomainTopLevelWords
				If Word.ContainsCaseInsensitive(Token) Then
					Return True
				End If
			Next

			Return False

		Catch ex As Exception
			Return False
		End Try
	End Function


	''' <summary>
	''' For each suffix in list order, it tries " ltd. ", a dotted two-letter form such as " c.o ",
	''' " ltd, ", " (ltd) " and " ltd ". The first hit is cut with TrimToAndInclude. Every pattern
	''' needs a space after the suffix, so a line ending in the suffix comes back unchanged.
	''' </summary>
	Private Function TrimToCompanySuffex(Line As String) As String
		Dim strHold As String

		Try

			For Each CompanySuffix In ParserWords.CompanySuffixWords
				strHold = String.Format(" {0}. ", CompanySuffix)
				If Line.IndexOf(strHold, StringComparison.OrdinalIgnoreCase) <> -1 Then
					Return Line.TrimToAndInclude(strHold)

				ElseIf CompanySuffix.Length = 2 Then
					strHold = CompanySuffix.Substring(0, 1) & "." & CompanySuffix.Substring(1, 1)
					strHold = String.Format(" {0} ", strHold)
					If Line.IndexOf(strHold, StringComparison.OrdinalIgnoreCase) <> -1 Then
						Return Line.TrimToAndInclude(strHold)
					End If
				End If
				strHold = String.Format(" {0}, ", CompanySuffix)
				If Line.IndexOf(strHold, StringComparison.OrdinalIgnoreCase) <> -1 Then
					Return Line.TrimToAndInclude(strHold)
				End If
				strHold = String.Format(" ({0}) ", CompanySuffix)
				If Line.IndexOf(strHold, StringComparison.OrdinalIgnoreCase) <> -1 Then
					Return Line.TrimToAndInclude(strHold)
				End If
				strHold = String.Format(" {0} ", CompanySuffix)

				If Line.IndexOf(strHold, StringComparison.OrdinalIgnoreCase) <> -1 Then
					Return Line.TrimToAndInclude(strHold)
				End If
			Next


			Return Line

		Catch ex As Exception

			Return Line
		End Try

	End Function

	''' <summary>
	''' Keeps the text after the first prefix phrase, in list order, found with a trailing space,
	''' dot or colon, ignoring case. The phrase "a" is matched only with a dot or colon. Outside
	''' address-only mode, leading RegExYear matches, each with an optional following '-', are
	''' stripped repeatedly.
	''' </summary>
	Private Function TrimAfterCompanyPrefixPhrases(Line As String) As String
		Dim strHold As String
		Dim intPos As Integer

		Try

			strHold = ""
			intPos = -1

			For Each strPhrase In ParserWords.CompanyPrefixPhrases
				If strPhrase <> "a" Then
					strHold = String.Format("{0} ", strPhrase)
					intPos = Line.IndexOf(strHold, StringComparison.OrdinalIgnoreCase)
				End If

				If intPos = -1 Then
					strHold = String.Format("{0}.", strPhrase)
					intPos = Line.IndexOf(strHold, StringComparison.OrdinalIgnoreCase)
				End If
				If intPos = -1 Then
					strHold = String.Format("{0}:", strPhrase)
					intPos = Line.IndexOf(strHold, StringComparison.OrdinalIgnoreCase)
				End If


				If intPos <> -1 Then
					Line = Line.Substring(intPos + strHold.Length).Trim
					Exit For
				End If
			Next

			If Not blnJustAddress Then
				Dim Match As Match = ParserWords.RegExYear.Match(Line)

				If Match.Success Then
					Do
						If Match.Index = 0 Then
							Line = Line.Substring(Match.Length)
							Line = Line.Trim.TrimStartIfEqualTo("-")
							Match = ParserWords.RegExYear.Match(Line)
						End If
					Loop Until Not Match.Success Or Match.Index > 0

				End If
			End If

			Return Line

		Catch ex As Exception
			Return Line
		End Try
	End Function


	''' <summary>
	''' Removes everything up to and including the first suffix, in list order, that has a space
	''' before it and a space, dot, comma or colon after it. When ForAddress is set, "co" is
	''' skipped.
	''' </summary>
	Private Function TrimAfterCompanySuffix(Line As String, Optional ForAddress As Boolean = False) As String
		Dim strHold As String
		Dim intPos As Integer

		Try

			For Each CompanySufix In ParserWords.CompanySuffixWords

				If Not CompanySufix = "co" Or Not ForAddress Then
					strHold = String.Format(" {0} ", CompanySufix)
					intPos = Line.IndexOf(strHold, StringComparison.OrdinalIgnoreCase)

					If intPos = -1 Then
						strHold = String.Format(" {0}.", CompanySufix)
						intPos = Line.IndexOf(strHold, StringComparison.OrdinalIgnoreCase)
					End If
					If intPos = -1 Then
						strHold = String.Format(" {0},", CompanySufix)
						intPos = Line.IndexOf(strHold, StringComparison.OrdinalIgnoreCase)
					End If
					If intPos = -1 Then
						strHold = String.Format(" {0}:", CompanySufix)
						intPos = Line.IndexOf(strHold, StringComparison.OrdinalIgnoreCase)
					End If
					If intPos <> -1 Then
						Line = Line.Substring(intPos + strHold.Length).Trim
						Exit For
					End If

				End If

			Next

			Return Line

		Catch ex As Exception

			Return Line
		End Try

	End Function

	''' <summary>
	''' Looks for LookFor as a label preceded by whitespace or '|'. It tries "label:" first, then
	''' the label followed by separators, leaving '.' out of the separators when the label is "www".
	''' The value runs to the end of line and is cut at '|', then shaped by FieldType. LookFor goes
	''' into the pattern as a regex fragment.
	''' </summary>
	Private Function ExtractField(LookFor As String, FieldType As Integer, Optional EndOfLine As Boolean = False, Optional AllowUnsubsribeEmail As Boolean = False _
								  , Optional CheckSpace As Boolean = True) As String
		Dim strValue As String

		Try
			If Parser Is Nothing Then
				Parser = New clsFieldParsing(EMessage.Automation, EMessage)
			End If

			Dim strStartCriteria As String = String.Format("[\n\r\s\|]{0}", LookFor)

			Dim ExtractFieldSingle = New clsActionExtractField
			Dim ExtractFieldValue As String = ""

			strValue = ""

			ExtractFieldSingle.CaseSensitive = False
			ExtractFieldSingle.LookFor = String.Format("{0}:", strStartCriteria)
			ExtractFieldSingle.ThenLookFor = "[\n\r\s]?"
			ExtractFieldSingle.ExtractFrom = Signature.WorkingBlock

			' EndOfLine selects Until_EndOfLine; otherwise Until_AnyChars is set.
			If Not EndOfLine Then
				ExtractFieldSingle.Until_AnyChars = True
			Else
				ExtractFieldSingle.Until_EndOfLine = True
			End If

			ExtractFieldSingle.StartFromLastExtractPoint = 0

			Dim MatchFound As clsMessageExtractedField = Parser.ExtractSingleField(ExtractFieldSingle, False, 0)
			If MatchFound IsNot Nothing Then
				ExtractFieldValue = MatchFound.Value.ExtractToEndOfLine()
				ExtractFieldValue = ExtractFieldValue.TrimTo("|")
			End If


			If ExtractFieldValue.Length = 0 Then
				ExtractFieldSingle.LookFor = String.Format("{0}[\s\n\r{1}\?\,\=\-\|]+", strStartCriteria, IIf(LookFor <> "www", "\.", ""))
				ExtractFieldSingle.StartFromLastExtractPoint = 0

				MatchFound = Parser.ExtractSingleField(ExtractFieldSingle, False, 0)
				If MatchFound IsNot Nothing Then
					ExtractFieldValue = MatchFound.Value.ExtractToEndOfLine()
					ExtractFieldValue = ExtractFieldValue.TrimTo("|")
				End If
			End If


			If ExtractFieldValue.Length > 0 Then
				Select Case FieldType
					' Keeps only addresses outside the recipient's domain. Unless
					' AllowUnsubsribeEmail is set, it also drops the remove, noreply, donotreply
					' and unsubscribe aliases, with hyphens ignored. The rest are joined with
					' commas.
					Case 0 'Email
						Dim Mail = ExtractFieldValue.ExtractEmailAddressesToList()
						Dim Concat As String = ""
						Dim blnSkip As Boolean

						For Each strLine In Mail
							blnSkip = False
							If strLine.JustEmailDomain <> ToDomain Then
								blnSkip = True
							End If

							If blnSkip Then
								If Not AllowUnsubsribeEmail Then
									Select Case strLine.JustEmailAlias.ToLower.Replace("-", "")
										Case "remove", "noreply", "donotreply", "unsubscribe"
											blnSkip = False
									End Select
								End If
								If blnSkip Then
									If Concat.Length > 0 Then
										Concat &= ","
									End If

									Concat &= strLine
								End If
							End If
						Next

						strValue = Concat
					Case 1 'Phone
						strValue = ExtractFieldValue.ExtractPhoneNumbersToCsv

					' Prefers the first http link shorter than 150 characters. If there is none,
					' it falls back to the first link found.
					Case 2 'Website
						Dim Links = ExtractFieldValue.ExtractURLSToList()
						If Links IsNot Nothing AndAlso Links.Count > 0 Then
							Dim strWebSite = ""
							For Each strLink In Links
								If strLink.ToLower.StartsWith("http") And strLink.Length < 150 Then
									strWebSite = strLink
									Exit For
								End If
							Next
							If strWebSite.Length = 0 Then
								strWebSite = Links.First
							End If

							strValue = strWebSite

						End If

					Case 3 'Company Name
						If Not ContainsEmailURLOrPhone(ExtractFieldValue) Then
							strValue = ExtractFieldValue
						End If
					' Used for VAT numbers. With a RegExVat match, the value runs from the match
					' to the next '|'. Otherwise a value that holds an email or URL, or is exactly
					' a phone number, is dropped, and the rest is kept with spaces removed if 20
					' characters or fewer.
					Case 4
						Dim Match = ParserWords.RegExVat.Match(ExtractFieldValue)
						If Match.Success Then
							Dim intPos2 = ExtractFieldValue.IndexOf(Match.Value)
							If intPos2 <> -1 Then
								strValue = ExtractFieldValue.Substring(intPos2).TrimTo("|")
							End If
						Else
							If ExtractFieldValue.ExtractFirstEmailAddress.Length > 0 Then
								ExtractFieldValue = ""
							ElseIf ExtractFieldValue.ExtractFirstURL.Length > 0 Then
								ExtractFieldValue = ""
							ElseIf ExtractFieldValue.ExtractFirstPhoneNumber = ExtractFieldValue Then
								ExtractFieldValue = ""
							End If

							ExtractFieldValue = ExtractFieldValue.Replace(" ", "")
							If ExtractFieldValue.Length > 20 Then
								ExtractFieldValue = ""
							End If

							If ExtractFieldValue.Length > 0 Then
								strValue = ExtractFieldValue
							End If

						End If
				End Select

			End If

			Return strValue
		Catch ex As Exception
			ParseError("ExtractField")
			Return ""
		End Try

	End Function

	''' <summary>
	''' Repeated links are not checked for, so the same profile can be listed more than once.
	''' </summary>
	Private Sub AddSocial(Name As String, Url As String)
		If Signature.SocialLinks Is Nothing Then Signature.SocialLinks = New List(Of clsKeyValuePair)
		Signature.SocialLinks.Add(New clsKeyValuePair(Name, Url))

	End Sub

	''' <summary>
	''' Index of the last line that is neither blank nor a separator. When there is none it returns
	''' BodyLinesCount - 1, which is -1 for an empty body.
	''' </summary>
	Private Function FirstNoneBlankFromBottom() As Integer

		Try
			For intPos = BodyLinesCount - 1 To 0 Step -1

				Dim str = BodyLines(intPos).Trim
				If str.Length > 0 AndAlso Not IsSeparatorLine(str) Then
					Return intPos
				End If
			Next
			Return BodyLinesCount - 1
		Catch ex As Exception
			ParseError("FirstNoneBlankFromBottom")
			Return BodyLinesCount - 1
		End Try

	End Function

	Private Function GetSignatureBlock() As String
		Dim strLine As String
		Dim intHold As Integer

		Try
			Dim intStart = GetSignatureBlockFirstLineIndex()
			Dim Result As New System.Text.StringBuilder

			For intHold = intStart To BodyLinesCount - 1
				strLine = BodyLines(intHold).Trim

				If strLine.Length > 0 AndAlso Not IsSeparatorLine(strLine) Then
					Result.AppendLine(strLine.TrimInside())
				End If
			Next

			If intStart < 0 Then intStart = BodyLinesCount - 1

			Dim Pre As New System.Text.StringBuilder

			For intHold = 0 To intStart
				Pre.AppendLine(BodyLines(intHold))
			Next
			Signature.PreSignatureText = Pre.ToString()
			Return Result.ToString()

		Catch ex As Exception
			ParseError("GetSignatureBlock")
			Return ""
		End Try
	End Function

	''' <summary>
	''' Lower-cases the line, removes trailing punctuation, links and emails, and kisses. Lines that
	''' end up empty or 100 characters or longer are rejected before the ParserWords(strHold) check.
	''' </summary>
	Private Function IsSignOffLine(Line As String) As Boolean
		Dim strHold As String
		Try
			strHold = Line.Trim.ToLower

			If strHold.Length > 0 Then
				strHold = RemovePuntuation(strHold)
				strHold = RemoveEmailsAndLinks(strHold)
				If strHold.Length > 0 AndAlso strHold.Length < 100 Then

					strHold = RemoveKisses(strHold)

					Return ParserWords(strHold)

				End If
			End If

			Return False

		Catch ex As Exception
			Return False
		End Try
	End Function

	''' <summary>
	''' Tries three ways, scanning upwards from the last content line. First, a sign-off line gives
	''' the index after it. Second, a line equal to one of the sender's name parts, name words,
	''' alias or alias words gives that index. Third, a company line is found, and from the line
	''' above it the scan climbs to the first plain line and returns the index before it. Returns 0
	''' when nothing matches.
	''' </summary>
	Private Function GetSignatureBlockFirstLineIndex() As Integer
		Dim strHold As String
		Dim Tokens As List(Of String)
		Dim intNext As Integer

		Dim strToken As String


		Try

			Dim intPos = FirstNoneBlankFromBottom()
			Dim intSign = intPos

			Do
				Dim Line = BodyLines(intSign)

				' Example: lines [...,"Best regards","Jane","Acme Ltd"] with IsSignOffLine
				' accepting "Best regards" at index k return k + 1, so the block starts at "Jane".
				If IsSignOffLine(Line) Then

					Return intSign + 1

				End If
				intSign -= 1
			Loop Until intSign = 0

			If FromAddressNamePartsCount > 0 Or EmailAlias.Length > 0 Then
				intSign = intPos
				Do
					strHold = BodyLines(intSign).Trim.ToLower

					If strHold.Length > 0 And strHold.Length < 100 Then

						strHold = RemovePuntuation(strHold)
						strHold = strHold.StripQuotes

						If FromAddressName.Length > 0 Then
							For Each strWord In FromAddressNameParts
								If strHold = strWord.ToLower() Then
									Return intSign
								End If
							Next

							For Each strWord In FromAddressWords
								If strHold = strWord.ToLower Then
									Return intSign
								End If
							Next
						End If

						If EmailAlias.Length > 0 Then
							If strHold = EmailAlias.ToLower Then
								Return intSign
							End If

							For Each strWord In EmailAliasWords
								If strHold = strWord Then
									Return intSign
								End If
							Next
						End If

					End If
					intSign -= 1
				Loop Until intSign = 0
			End If

			'Find Company suffix in Line

			'COMPANY
			intSign = intPos
			Do
				strHold = BodyLines(intSign).Trim

				If strHold.Length > 0 AndAlso Not IsSeparatorLine(strHold) Then
					Tokens = Tokenize(strHold)
					' A company line must hold a company word and no ignore tokens, address words,
					' postcode, zip or VAT match. The scan then resumes from the line above it.
					If Not IsIgnoreLineTokens(Tokens, True) AndAlso Not ContainsAddressCommonWord(Tokens) AndAlso Not ContainsAddress(strHold) Then
						For Each strToken In Tokens
							If IsCompanyWord(strToken.Replace(".", ""), True) Then
								intNext = intSign - 1
								Exit For
							End If

						Next

					End If


				End If

				intSign -= 1
			Loop Until intSign = 0 Or intNext > 0
			If intNext = 0 Then intNext = intPos

			'Work out top of phrase to remove (before COMPANY)
			intSign = intNext
			Do

				strHold = BodyLines(intSign).Trim

				If strHold.Length > 0 AndAlso Not IsSeparatorLine(strHold) Then
					Tokens = Tokenize(strHold)
					' Without the company flag, company words count as ignore tokens. The climb
					' therefore skips company, contact and address lines and stops at the first
					' ordinary line.
					If Not IsIgnoreLineTokens(Tokens) AndAlso Not ContainsAddressCommonWord(Tokens) AndAlso Not ContainsAddress(strHold) Then
						Return intSign - 1
					End If
				End If

				intSign -= 1
			Loop Until intSign = 0

			Return 0

		Catch ex As Exception
			ParseError("GetSignatureBlockFirstLineIndex")
			Return 0
		End Try
	End Function

	''' <summary>
	''' Wraps clsTokenizer. Null or empty text, a Nothing result or an exception all give an empty
	''' list, so callers can always loop over the result.
	''' </summary>
	Private Function Tokenize(Text As String, Optional RemoveCommonWords As Boolean = False, Optional RemoveLinks As Boolean = False,
							  Optional IncludeNumbers As Boolean = True) As List(Of String)
		Dim Tokens As List(Of String)

		Try

			If Not String.IsNullOrEmpty(Text) Then
				Dim t As New clsTokenizer
				t.RemoveCommonWords = RemoveCommonWords
				t.RemoveLinks = RemoveLinks
				t.IncludeNumbers = IncludeNumbers
				t.InputText = Text

				Tokens = t.Tokenize

				If Tokens IsNot Nothing Then
					Return Tokens
				Else
					Return New List(Of String)
				End If
			Else
				Return New List(Of String)
			End If

		Catch ex As Exception
			ParseError("Tokenize")
			Return New List(Of String)
		End Try
	End Function


	''' <summary>
	''' Strips trailing runs of ',', '.', '!', ';' and '?' in that fixed order. "Thanks!." becomes
	''' "Thanks", but "Thanks.!" becomes "Thanks." because the dot pass ran before the '!' was
	''' removed.
	''' </summary>
	Private Function RemovePuntuation(Line As String) As String
		Line = Line.TrimEndIfEqualToRepeat(",")
		Line = Line.TrimEndIfEqualToRepeat(".")
		Line = Line.TrimEndIfEqualToRepeat("!")
		Line = Line.TrimEndIfEqualToRepeat(";")
		Line = Line.TrimEndIfEqualToRepeat("?")

		Return Line
	End Function

	''' <summary>
	''' True when any token is an ignore token. An exception also returns True, so the line is
	''' treated as ignorable.
	''' </summary>
	Private Function IsIgnoreLineTokens(Tokens As List(Of String), Optional Company As Boolean = False) As Boolean

		Try
			If Tokens IsNot Nothing Then
				For Each strToken In Tokens
					If IsIgnoreLineToken(strToken, Company) Then Return True
				Next
			End If
			Return False


		Catch ex As Exception
			ParseError("IsIgnoreLineToken")
			Return True
		End Try

	End Function

	''' <summary>
	''' Marker lists always make a token ignorable, except that email and phone markers are exempt
	''' in address-only mode. A company word counts only when Company is False. Phone numbers longer
	''' than 10 characters, email addresses and URLs also count.
	''' </summary>
	Private Function IsIgnoreLineToken(Token As String, Optional Company As Boolean = False) As Boolean

		Try
			If String.IsNullOrEmpty(Token) Then
				Return False
			End If
			If ParserWords.IgnoreTokenMarkers.Contains(Token) Then Return True

			If Not blnJustAddress Then
				If ParserWords.EmailMarkers.Contains(Token) Then Return True
				If ParserWords.PhoneMarkers.Contains(Token) Then Return True
				If ParserWords.MobilePhoneMarkers.Contains(Token) Then Return True
			End If

			If ParserWords.CompanyRegistrationMarkers.Contains(Token) Then
				Return True
			ElseIf ParserWords.UnsubscribeMarkers.Contains(Token) Then
				Return True
			ElseIf ParserWords.VatNumberMarkers.Contains(Token) Then
				Return True
			ElseIf Not Company AndAlso IsCompanyWord(Token.Replace(".", ""), True) Then
				Return True
			ElseIf Token.ExtractFirstPhoneNumber.Length > 10 Then
				Return True
			ElseIf Token.ExtractFirstEmailAddress.Length > 0 Then
				Return True
			ElseIf Token.IsUrl Then
				Return True
			Else
				Return False
			End If

		Catch ex As Exception
			ParseError("IsIgnoreLineToken")
			Return False
		End Try

	End Function

	''' <summary>
	''' With ExcludeAddressWords set, the four words listed below are never company words. Otherwise
	''' membership of CompanySuffixWords or CompanyCommonWords decides.
	''' </summary>
	Private Function IsCompanyWord(Token As String, Optional ExcludeAddressWords As Boolean = False) As Boolean
		Try
			If ExcludeAddressWords Then
				Select Case Token
					Case "business", "co", "house", "international"
						Return False
				End Select
			End If
			If ParserWords.CompanySuffixWords.Contains(Token) Then Return True
			If ParserWords.CompanyCommonWords.Contains(Token) Then Return True

			Return False

		Catch ex As Exception
			Return False
		End Try
	End Function

	''' <summary>
	''' Token order matters: the first numeric token returns False, and the first job-title word
	''' returns True. So "Director 2" counts as a title while "2 Director" does not. Lines starting
	''' with '?' or holding ignore tokens are rejected.
	''' </summary>
	Private Function IsJobTitle(Title As String) As Boolean

		Try
			If Title.Length > 0 AndAlso Not Title.StartsWith("?") Then
				Dim Tokens = Tokenize(Title)

				If IsIgnoreLineTokens(Tokens, True) Then Return False

				For Each strToken In Tokens
					strToken = strToken.ToLower
					If IsNumeric(strToken) Then
						Return False
					End If
					If ParserWords.JobTitleCommonWords.Contains(strToken) Then Return True
				Next
			End If


			Return False

		Catch ex As Exception
			Return False
		End Try
	End Function

	''' <summary>
	''' True when the line holds any email address, URL or phone number.
	''' </summary>
	Private Function ContainsEmailURLOrPhone(Line As String) As Boolean

		Try
			If Line.ExtractFirstEmailAddress.Length > 0 Then
				Return True
			ElseIf Line.ExtractFirstURL.Length > 0 Then
				Return True
			ElseIf Line.ExtractFirstPhoneNumber.Length > 0 Then
				Return True
			Else
				Return False
			End If

		Catch ex As Exception
			Return False
		End Try
	End Function

	''' <summary>
	''' VAT matches count too, so VAT lines are kept out of the company-line search in
	''' GetSignatureBlockFirstLineIndex.
	''' </summary>
	Private Function ContainsAddress(Line As String) As Boolean

		Try
			If ParserWords.RegExPostCode.Match(Line).Success Then
				Return True
			ElseIf ParserWords.RegExZipCode.Match(Line).Success Then
				Return True
			ElseIf ParserWords.RegExVat.Match(Line).Success Then
				Return True
			Else
				Return False
			End If

		Catch ex As Exception
			Return False
		End Try
	End Function

	''' <summary>
	''' Exact, case-sensitive membership test of each token against AddressCommonWords.
	''' </summary>
	Private Function ContainsAddressCommonWord(Tokens As List(Of String)) As Boolean
		Try
			For Each strHold In Tokens
				If ParserWords.AddressCommonWords.Contains(strHold) Then
					Return True
				End If
			Next

			Return False

		Catch ex As Exception
			Return False
		End Try
	End Function


	''' <summary>
	''' A line counts as a separator when it is made only of '-', '=' or '_', or when it is over 250
	''' characters with no '&gt;', ':', '@' or space. An empty line also matches, so callers test
	''' length first.
	''' </summary>
	Private Function IsSeparatorLine(Line As String) As Boolean
		Try
			If Line.Length > 250 AndAlso (Line.IndexOf(">") = -1 And Line.IndexOf(":") = -1 And Line.IndexOf("@") = -1 And Line.IndexOf(" ") = -1) Then
				Return True
			End If

			If Line = New String("-"c, Line.Length) Then
				Return True
			End If
			If Line = New String("="c, Line.Length) Then
				Return True
			End If
			If Line = New String("_"c, Line.Length) Then
				Return True
			End If

			Return False

		Catch ex As Exception
			Return False
		End Try
	End Function
	''' <summary>
	''' True for lines starting with PS-style prefixes or '?', lines holding an ignore marker next
	''' to a space, comma or dot, and lines with any contact detail.
	''' </summary>
	Private Function IsIgnoreBlockForNameOrAddress(Line As String) As Boolean

		Try
			Line = Line.Trim.ToLower

			If Line.StartsWith("ps") Or Line.StartsWith("p.s.") Or Line.StartsWith("p.s") Or Line.StartsWith("pps") Or Line.StartsWith("p.p.s") Or Line.StartsWith("?") Then Return True

			For Each strHold In ParserWords.IgnoreTokenMarkers
				If Line.Contains(String.Format("{0} ", strHold)) Then Return True
				If Line.Contains(String.Format(" {0}", strHold)) Then Return True
				If Line.Contains(String.Format("{0},", strHold)) Then Return True
				If Line.Contains(String.Format("{0}.", strHold)) Then Return True
			Next
			If ContainsEmailURLOrPhone(Line) Then Return True

			Return False

		Catch ex As Exception
			Return False
		End Try
	End Function

	''' <summary>
	''' Longest links are replaced first, so a shorter link that is the start of a longer one does
	''' not break it. Only phone numbers longer than 10 characters are removed. Bracket pairs left
	''' empty by the removals become spaces.
	''' </summary>
	Private Function RemoveEmailsAndLinks(Data As String, Optional ReplaceWith As String = "") As String
		Dim Emails As List(Of String)
		Dim Links As List(Of String)

		Try
			' Replace Links
			Links = Data.ExtractURLSToList

			If Links.Count > 0 Then
				If Links.Count > 1 Then
					Links = Links.OrderByDescending(Function(x) x.Length).ToList()
				End If
				' Loop urlList to avoid urlEx.Replace crashing in case of strange chars
				For Each addr As String In Links
					Data = Data.Replace(addr, ReplaceWith)
				Next
			End If

			' Replace Email Addresses
			Emails = Data.ExtractEmailAddressesToList
			For Each addr As String In Emails
				Data = Data.Replace(addr, ReplaceWith)
			Next

			' Replace Phone Numbers
			Emails = Data.ExtractPhoneNumbersToList
			For Each addr As String In Emails
				If addr.Length > 10 Then
					Data = Data.Replace(addr, ReplaceWith)
				End If
			Next

			Data = Data.Replace("<>", " ")
			Data = Data.Replace("<>", " ")
			Data = Data.Replace("<|>", " ")
			Data = Data.Replace("<.>", " ")
			Data = Data.Replace("< >", " ")

			Return Data.Trim()

		Catch ex As Exception
			Return Data
		End Try
	End Function

	''' <summary>
	''' Walks the HTML as XML. Comments that mention signature or footer with start/begin or
	''' end/finish switch the signature state, and any other such mention toggles it. An element
	''' whose class or id holds signature or footer is taken directly. Comments mentioning mobile or
	''' desktop switch a mobile flag, and content under that flag is ignored. Returns "" when no
	''' block is found.
	''' </summary>
	Private Function GetHTMLSignatureBlock() As String
		Dim blnMobileOnBlock As Boolean
		Dim blnSignatureBlockStarted As Boolean
		Dim strBlock As String
		Dim strHTML As String

		Try
			Dim strHold As String = "-!*taBR*!-"

			' Only the three exact lowercase br spellings are swapped for the placeholder;
			' AppendHTMLBlock turns it back into <br/>.
			Dim FooterHtml As String = BodyHtml.Replace("<br>", strHold)

			If FooterHtml.Contains("<br/>") Then FooterHtml = FooterHtml.Replace("<br/>", strHold)
			If FooterHtml.Contains("<br />") Then FooterHtml = FooterHtml.Replace("<br />", strHold)

			strHTML = FooterHtml.HTMLToXML(False, False, True, "", True, False)

			Dim XmlData As New Chilkat.Xml
			Dim FindResult As New Chilkat.StringBuilder
			Dim sbFullText As New System.Text.StringBuilder
			Dim strComment As String
			Dim strName As String
			Dim strContent As String

			strBlock = ""
			XmlData.EmitCompact = True

			XmlData.LoadXml(strHTML)
			Do While XmlData.NextInTraversal2(FindResult)

				If XmlData.Tag.ToLower.Contains("comment") Then
					strComment = XmlData.Content.ToLower.Trim

					If strComment.Contains("mobile") Then
						If strComment.Contains("end") Or strComment.Contains("finish") Then
							blnMobileOnBlock = False
						ElseIf strComment.Contains("start") Or strComment.Contains("begin") Then
							blnMobileOnBlock = True
						Else
							blnMobileOnBlock = Not blnMobileOnBlock
						End If
					End If
					If strComment.Contains("desktop") Then
						If strComment.Contains("end") Or strComment.Contains("finish") Then
							blnMobileOnBlock = True
						ElseIf strComment.Contains("start") Or strComment.Contains("begin") Then
							blnMobileOnBlock = False
						Else
							blnMobileOnBlock = False
						End If
					End If


					If strComment.Contains("signature") Or strComment.Contains("footer") Then
						If Not blnMobileOnBlock Then
							If strComment.Contains("end") Or strComment.Contains("finish") Then
								blnSignatureBlockStarted = False
							ElseIf strComment.Contains("start") Or strComment.Contains("begin") Then
								blnSignatureBlockStarted = True
							Else
								blnSignatureBlockStarted = Not blnSignatureBlockStarted
							End If
						End If
					End If

				Else

					If Not blnMobileOnBlock Then

						For intPos = 0 To XmlData.NumAttributes - 1
							strName = XmlData.GetAttributeName(intPos).ToLower
							strContent = XmlData.GetAttributeValue(intPos).ToLower

							If (strName = "class" Or strName = "id") AndAlso (strContent.Contains("signature") Or strContent.Contains("footer")) Then
								strBlock = XmlData.ToString
								Exit Do
							End If
						Next
					End If
				End If

				If blnSignatureBlockStarted Then
					strBlock = XmlData.ToString.Trim
				End If

				If Not String.IsNullOrEmpty(strBlock) Then Exit Do

			Loop

			If String.IsNullOrEmpty(strBlock) Then
				Return ""
			End If

			' The block's text is located in the full XML and everything from there to the end is
			' kept, so footer content after the signature element is included.
			Dim intPos2 = strHTML.IndexOf(strBlock)
			If intPos2 <> -1 Then
				strBlock = strHTML.Substring(intPos2)
			End If

			Return AppendHTMLBlock(strBlock)

		Catch ex As Exception
			ParseError("GetHTMLSignatureBlock")
			Return ""
		End Try


	End Function

	''' <summary>
	''' Converts the HTML to text and returns "" when it is over 50 lines. It keeps each remaining
	''' line once, skipping separators and sign-off lines, and joins them with CRLF.
	''' </summary>
	Private Function AppendHTMLBlock(HTML As String) As String
		Dim strFoot As String
		Dim lines As New List(Of String)
		Dim Result As New List(Of String)
		Dim strLine As String

		Try
			If Not String.IsNullOrEmpty(HTML) Then
				HTML = HTML.Replace("-!*taBR*!-", "<br/>")

				strFoot = HTML.HTMLToPlainText
				strFoot = strFoot.Trim

				If strFoot.Length > 0 Then
					lines = strFoot.SplitToListCrLf()
					If lines.Count > 50 Then Return ""
					For Each strLine In lines
						strLine = strLine.TrimInside

						If strLine.Length > 0 AndAlso (Not IsSeparatorLine(strLine) _
						   And Not IsSignOffLine(strLine)) AndAlso Not Result.Contains(strLine) Then
							Result.Add(strLine)

						End If
					Next

					Return String.Join(vbCrLf, Result)

				End If
			End If

			Return ""

		Catch ex As Exception
			Return ""
		End Try
	End Function


	''' <summary>
	''' Only the latest error is kept, built from Err.Description and the method name.
	''' </summary>
	Private Sub ParseError(FromProc As String)
		strLastError = Err.Description & " FROM " & FromProc
	End Sub

	Public ReadOnly Property LastError As String
		Get
			Return strLastError
		End Get
	End Property
End Class
