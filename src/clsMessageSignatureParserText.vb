Imports System.Text.RegularExpressions

''' <summary>
''' The words and patterns the signature parser (clsSignatureParsing) looks for, shared through
''' TGlobals.SignatureParserWords. All entries are lowercase, because the parser compares lowercased
''' text. The marker lists are put into regular expressions as they are, with the longer forms
''' first, since the first marker that finds a value wins.
''' </summary>
Public Class clsMessageSignatureParserText

	''' <summary>Legal-form suffixes of company names, dots removed ("ltd", "co", "gmbh").</summary>
	Public Property CompanySuffixWords As New List(Of String) From {
		"limited", "ltd", "llc", "llp", "plc", "incorporated", "inc", "corporation", "corp", "pllc", "gmbh",
		"pty", "pvt", "bv", "nv", "sarl", "srl", "ag", "lp", "co"}

	''' <summary>Words common in company names; "business", "house" and "international" are address words too.</summary>
	Public Property CompanyCommonWords As New List(Of String) From {
		"company", "group", "holdings", "international", "solutions", "services", "systems", "technologies",
		"technology", "software", "consulting", "consultants", "partners", "associates", "enterprises",
		"industries", "business", "house", "global", "trading", "media", "digital", "labs", "networks",
		"agency", "studios", "studio", "ventures", "capital", "management", "marketing", "engineering",
		"logistics", "foundation", "insurance", "bank"}

	''' <summary>Parts of a domain name that say nothing of the company (hosts, top-level parts, free mail).</summary>
	Public Property DomainIgnoreWords As New List(Of String) From {
		"www", "mail", "email", "smtp", "web", "co", "com", "org", "net", "gov", "ac", "edu", "uk", "us",
		"info", "biz", "io", "gmail", "googlemail", "hotmail", "outlook", "live", "msn", "yahoo", "aol",
		"icloud", "me", "protonmail", "btinternet"}

	''' <summary>Phrases before a company name ("part of", "trading as"); "a" counts only as "a." or "a:".</summary>
	Public Property CompanyPrefixPhrases As New List(Of String) From {
		"a division of", "a member of", "a subsidiary of", "part of", "trading as", "t/a", "registered office",
		"copyright", "(c)", "©", "a"}

	Public Property EmailMarkers As New List(Of String) From {"e-mail", "email", "mail", "em", "e"}

	Public Property PhoneMarkers As New List(Of String) From {
		"telephone", "phone", "direct dial", "direct", "office", "landline", "main", "work", "tel", "ph", "dd", "t", "p"}

	Public Property MobilePhoneMarkers As New List(Of String) From {"mobile", "cellular", "cell", "mob", "m", "c"}

	Public Property WebsiteMarkers As New List(Of String) From {"website", "web site", "web", "www", "url", "w"}

	' Company-number labels go into a regex as they are: (?<!vat ) keeps the bare ones from matching "VAT Reg No:".
	Public Property CompanyRegistrationMarkers As New List(Of String) From {
		"company registration number", "company registration no", "company reg no", "company number",
		"company no", "registered number", "registered no", "(?<!vat )registration number", "(?<!vat )registration no", "(?<!vat )reg no", "crn"}

	Public Property VatNumberMarkers As New List(Of String) From {
		"vat registration number", "vat registration no", "vat reg no", "vat number", "vat no", "vat id", "vat", "tax id"}

	Public Property UnsubscribeMarkers As New List(Of String) From {"unsubscribe", "opt-out", "opt out"}

	''' <summary>Tokens that mark a line as neither name, company nor address (social links, disclaimers, devices).</summary>
	Public Property IgnoreTokenMarkers As New List(Of String) From {
		"fax", "skype", "teams", "linkedin", "twitter", "facebook", "instagram", "youtube", "follow", "click",
		"confidential", "confidentiality", "disclaimer", "privileged", "intended", "recipient", "copyright",
		"virus", "attachment", "attachments", "iphone", "ipad", "android", "sent", "http", "https", "mailto",
		"ext"}

	Public Property AddressCommonWords As New List(Of String) From {
		"street", "st", "road", "rd", "avenue", "ave", "lane", "ln", "drive", "way", "court", "ct", "close",
		"crescent", "place", "pl", "square", "sq", "boulevard", "blvd", "highway", "hwy", "parkway", "park",
		"terrace", "row", "mews", "gardens", "grove", "quay", "wharf", "plaza", "centre", "center", "tower",
		"building", "bldg", "house", "business", "estate", "industrial", "suite", "ste", "floor", "unit",
		"apartment", "apt", "po", "box", "county", "province", "district"}

	Public Property JobTitleCommonWords As New List(Of String) From {
		"director", "manager", "ceo", "cto", "cfo", "coo", "cmo", "md", "founder", "co-founder", "owner",
		"president", "vice", "vp", "head", "chief", "officer", "executive", "chairman", "chair", "partner",
		"principal", "engineer", "developer", "programmer", "consultant", "analyst", "administrator",
		"assistant", "coordinator", "specialist", "lead", "leader", "associate", "advisor", "adviser",
		"accountant", "architect", "designer", "supervisor", "secretary", "representative", "technician",
		"agent", "editor", "producer", "recruiter", "lawyer", "solicitor", "attorney", "treasurer",
		"controller", "senior", "junior", "sales", "support"}

	''' <summary>English stop words and the greetings and courtesy words of e-mails.</summary>
	Public Property CommonWords As New HashSet(Of String) From {
		"a", "about", "above", "after", "again", "against", "all", "also", "am", "an", "and", "any", "are",
		"as", "at", "be", "because", "been", "before", "being", "below", "between", "both", "but", "by",
		"can", "cannot", "could", "did", "do", "does", "doing", "done", "down", "during", "each", "else",
		"etc", "even", "ever", "every", "few", "for", "from", "further", "get", "got", "had", "has", "have",
		"having", "he", "her", "here", "hers", "herself", "him", "himself", "his", "how", "however", "i",
		"if", "in", "into", "is", "it", "its", "itself", "just", "me", "more", "most", "much", "must", "my",
		"myself", "no", "nor", "not", "now", "of", "off", "on", "once", "only", "or", "other", "our", "ours",
		"ourselves", "out", "over", "own", "same", "she", "should", "so", "some", "such", "than", "that",
		"the", "their", "theirs", "them", "themselves", "then", "there", "these", "they", "this", "those",
		"through", "to", "too", "under", "until", "up", "upon", "us", "very", "was", "we", "were", "what",
		"when", "where", "which", "while", "who", "whom", "whose", "why", "with", "within", "without",
		"would", "yet", "you", "your", "yours", "yourself", "yourselves",
		"hi", "hello", "hey", "dear", "thanks", "thank", "regards", "please", "kind", "best", "wishes",
		"sincerely", "cheers", "faithfully", "truly", "re", "fw", "fwd"}

	''' <summary>Everyday words that are also first names ("will", "may", "mark"); common only when asked for.</summary>
	Public Property CommonNameWords As New HashSet(Of String) From {
		"will", "may", "might", "mark", "bill", "rose", "grace", "hope", "joy", "faith", "june", "april",
		"august", "sue", "frank", "jack", "dawn", "guy", "pat", "ray", "art", "don", "rob", "chase", "dean",
		"drew", "miles", "wade", "bob", "sunny", "summer", "autumn", "ivy", "holly", "crystal", "amber"}

	''' <summary>Lines that close a message before the signature ("kind regards", "many thanks").</summary>
	Public Property SignOffPhrases As New HashSet(Of String) From {
		"regards", "kind regards", "best regards", "warm regards", "warmest regards", "kindest regards",
		"many regards", "with regards", "with kind regards", "with best regards", "thanks and regards",
		"thanks & regards", "regards and thanks", "best", "all the best", "best wishes", "with best wishes",
		"warm wishes", "thanks", "thank you", "many thanks", "thanks again", "thanks so much",
		"thank you very much", "thanks very much", "with thanks", "cheers", "sincerely", "yours sincerely",
		"sincerely yours", "yours faithfully", "faithfully", "yours truly", "respectfully", "cordially",
		"take care", "talk soon", "speak soon", "see you soon", "love", "ta"}

	''' <summary>UK post code, e.g. "SW1A 1AA".</summary>
	Public ReadOnly Property RegExPostCode As New Regex("\b(?:GIR ?0AA|[A-PR-UWYZ][A-HK-Y]?[0-9][0-9A-HJKMNPR-Y]? ?[0-9][ABD-HJLNP-UW-Z]{2})\b")

	''' <summary>US ZIP or ZIP+4 code, e.g. "90210" or "90210-1234".</summary>
	Public ReadOnly Property RegExZipCode As New Regex("\b[0-9]{5}(?:-[0-9]{4})?\b")

	''' <summary>Canadian postal code, e.g. "K1A 0B1".</summary>
	Public ReadOnly Property RegExCanadaPostCode As New Regex("\b[ABCEGHJ-NPRSTVXY][0-9][ABCEGHJ-NPRSTV-Z] ?[0-9][ABCEGHJ-NPRSTV-Z][0-9]\b")

	''' <summary>Irish Eircode, e.g. "D02 X285".</summary>
	Public ReadOnly Property RegExIrelandEirCode As New Regex("\b(?:[AC-FHKNPRTV-Y][0-9]{2}|D6W) ?[0-9AC-FHKNPRTV-Y]{4}\b")

	''' <summary>Dutch post code, e.g. "1012 AB".</summary>
	Public ReadOnly Property RegExNLPostCode As New Regex("\b[1-9][0-9]{3} ?(?!SA|SD|SS)[A-Z]{2}\b")

	''' <summary>Five-digit post code of several European countries and Mexico.</summary>
	Public ReadOnly Property RegExFiveDigitPostCode As New Regex("\b[0-9]{5}\b")

	''' <summary>European VAT number with its country prefix, e.g. "GB 123 4567 89" or "DE123456789".</summary>
	Public ReadOnly Property RegExVat As New Regex("\b(?:ATU[0-9]{8}|(?:GB|XI) ?[0-9]{3} ?[0-9]{4} ?[0-9]{2}(?: ?[0-9]{3})?|(?:BE|BG|CY|CZ|DE|DK|EE|EL|ES|FI|FR|HR|HU|IE|IT|LT|LU|LV|MT|NL|PL|PT|RO|SE|SI|SK) ?[0-9A-Z]{0,2}[0-9]{7,12}(?:B[0-9]{2}|[A-Z]{1,2})?)\b")

	''' <summary>A year from 1900 to 2099.</summary>
	Public ReadOnly Property RegExYear As New Regex("\b(?:19|20)[0-9]{2}\b")

	''' <summary>
	''' True for a lowercase stop word or e-mail courtesy word. With IncludeNameWords, everyday words
	''' that are also first names ("will", "may") count too, so they are kept in person names but
	''' rejected in company names and address lines.
	''' </summary>
	Public Function IsCommonWord(Word As String, Optional IncludeNameWords As Boolean = False) As Boolean
		If String.IsNullOrEmpty(Word) Then Return False
		Return CommonWords.Contains(Word) OrElse (IncludeNameWords AndAlso CommonNameWords.Contains(Word))
	End Function

	''' <summary>
	''' The default test: True when the whole line (already lowercased and stripped of trailing
	''' punctuation) is a sign-off such as "kind regards" or "thanks".
	''' </summary>
	Default Public ReadOnly Property IsSignOff(Line As String) As Boolean
		Get
			If String.IsNullOrEmpty(Line) Then Return False
			Return SignOffPhrases.Contains(Regex.Replace(Line.Trim, "\s+", " "))
		End Get
	End Property

End Class
