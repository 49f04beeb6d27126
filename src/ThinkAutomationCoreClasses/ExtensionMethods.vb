Imports System.Globalization
Imports System.IO
Imports System.IO.Compression
Imports System.Runtime.CompilerServices
Imports System.Security.Cryptography
Imports System.Text
Imports System.Text.RegularExpressions
Imports ThinkAutomationCoreClasses.ThinkAutomation

Namespace Global.ThinkAutomationCoreClasses
''' <summary>
''' Extensions on String, Date, numbers, Boolean, byte arrays and lists used throughout the
''' library. Each is also callable bare (IntFromString(x)) and as ExtensionMethods.X(...).
''' </summary>
Public Module ExtensionMethods

#Region "Conversions"
    ''' <summary>
    ''' Whole number from text. Text with a fraction is rounded; text that does not parse gives 0.
    ''' </summary>
    <Extension>
    Public Function IntFromString(Text As String) As Integer
        If String.IsNullOrWhiteSpace(Text) Then Return 0
        Dim intValue As Integer
        If Integer.TryParse(Text.Trim, NumberStyles.Any, CultureInfo.CurrentCulture, intValue) Then Return intValue
        Dim dblValue As Double = DblFromString(Text)
        If dblValue >= Integer.MinValue AndAlso dblValue <= Integer.MaxValue Then Return CInt(Math.Round(dblValue))
        Return 0
    End Function

    <Extension>
    Public Function LngFromString(Text As String) As Long
        If String.IsNullOrWhiteSpace(Text) Then Return 0
        Dim lngValue As Long
        If Long.TryParse(Text.Trim, NumberStyles.Any, CultureInfo.CurrentCulture, lngValue) Then Return lngValue
        Dim decValue As Decimal = DecimalFromString(Text)
        Return CLng(Math.Round(decValue))
    End Function

    <Extension>
    Public Function DblFromString(Text As String) As Double
        If String.IsNullOrWhiteSpace(Text) Then Return 0
        Dim dblValue As Double
        If Double.TryParse(Text.Trim, NumberStyles.Any, CultureInfo.CurrentCulture, dblValue) Then Return dblValue
        If Double.TryParse(Text.Trim, NumberStyles.Any, CultureInfo.InvariantCulture, dblValue) Then Return dblValue
        Return 0
    End Function

    <Extension>
    Public Function SngFromString(Text As String) As Single
        Return CSng(DblFromString(Text))
    End Function

    <Extension>
    Public Function DecimalFromString(Text As String) As Decimal
        If String.IsNullOrWhiteSpace(Text) Then Return 0D
        Dim decValue As Decimal
        If Decimal.TryParse(Text.Trim, NumberStyles.Any, CultureInfo.CurrentCulture, decValue) Then Return decValue
        If Decimal.TryParse(Text.Trim, NumberStyles.Any, CultureInfo.InvariantCulture, decValue) Then Return decValue
        Return 0D
    End Function

    ''' <summary>
    ''' True for true/yes/y/on/checked/t and for any non-zero number; everything else is False.
    ''' </summary>
    <Extension>
    Public Function BoolFromString(Text As String) As Boolean
        If String.IsNullOrWhiteSpace(Text) Then Return False
        Select Case Text.Trim.ToLower
            Case "true", "yes", "y", "on", "checked", "t"
                Return True
            Case "false", "no", "n", "off", "unchecked", "f"
                Return False
        End Select
        Dim dblValue As Double
        If Double.TryParse(Text.Trim, NumberStyles.Any, CultureInfo.InvariantCulture, dblValue) Then Return dblValue <> 0
        Return False
    End Function

    ''' <summary>
    ''' Date from text in the current culture, then in ISO/invariant form. Text that does not
    ''' parse, and a plain number such as "12.5", gives Date.MinValue (Nothing).
    ''' </summary>
    <Extension>
    Public Function DateFromString(Text As String) As Date
        If String.IsNullOrWhiteSpace(Text) Then Return Nothing
        Dim dteValue As Date
        Dim strText As String = Text.Trim
        If Regex.IsMatch(strText, "^[+-]?\d+([.,]\d+)?$") Then Return Nothing
        If Date.TryParse(strText, CultureInfo.CurrentCulture, DateTimeStyles.AllowWhiteSpaces, dteValue) Then Return dteValue
        If Date.TryParse(strText, CultureInfo.InvariantCulture, DateTimeStyles.AllowWhiteSpaces, dteValue) Then Return dteValue
        Dim dtoValue As DateTimeOffset
        If DateTimeOffset.TryParse(strText, CultureInfo.InvariantCulture, DateTimeStyles.AllowWhiteSpaces, dtoValue) Then Return dtoValue.LocalDateTime
        Return Nothing
    End Function

    <Extension>
    Public Function IsValidDate(Text As String) As Boolean
        If String.IsNullOrWhiteSpace(Text) Then Return False
        Return DateFromString(Text) <> Date.MinValue
    End Function

    ''' <summary>
    ''' True for yyyy-MM-dd, optionally followed by a time (space or T separated).
    ''' </summary>
    <Extension>
    Public Function IsDateInSQLFormat(Text As String) As Boolean
        If String.IsNullOrEmpty(Text) Then Return False
        Return Regex.IsMatch(Text.Trim, "^\d{4}-\d{2}-\d{2}([ T]\d{2}:\d{2}(:\d{2}(\.\d+)?)?)?(Z|[+-]\d{2}:?\d{2})?$")
    End Function

    ''' <summary>
    ''' Time of day from text such as "17:30", "5:30 PM" or "1.02:03:04". Text that does not parse
    ''' gives TimeSpan.Zero.
    ''' </summary>
    <Extension>
    Public Function TimeSpanFromString(Text As String) As TimeSpan
        If String.IsNullOrWhiteSpace(Text) Then Return TimeSpan.Zero
        Dim tsValue As TimeSpan
        If TimeSpan.TryParse(Text.Trim, CultureInfo.InvariantCulture, tsValue) Then Return tsValue
        Dim dteValue As Date = DateFromString(Text)
        If dteValue <> Date.MinValue Then Return dteValue.TimeOfDay
        Return TimeSpan.Zero
    End Function

    ''' <summary>
    ''' The time of day of the text as HH:mm:ss; "" when it does not parse.
    ''' </summary>
    <Extension>
    Public Function TimeFromStringAsSQLTime(Text As String) As String
        If String.IsNullOrWhiteSpace(Text) Then Return ""
        Dim tsValue As TimeSpan
        If TimeSpan.TryParse(Text.Trim, CultureInfo.InvariantCulture, tsValue) AndAlso tsValue.TotalDays < 1 AndAlso tsValue.Ticks >= 0 Then
            Return New Date(tsValue.Ticks).ToString("HH:mm:ss", CultureInfo.InvariantCulture)
        End If
        Dim dteValue As Date = DateFromString(Text)
        If dteValue = Date.MinValue Then Return ""
        Return dteValue.ToString("HH:mm:ss", CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' Keeps the digits, a leading minus and (when AllowDecimal) the first decimal point of the
    ''' text, so "$1,234.50" gives "1234.50".
    ''' </summary>
    <Extension>
    Public Function NumericValueStringFromString(Text As String, Optional AllowDecimal As Boolean = True) As String
        If String.IsNullOrEmpty(Text) Then Return ""
        Dim strDecimal As String = CultureInfo.CurrentCulture.NumberFormat.NumberDecimalSeparator
        Dim sb As New StringBuilder
        Dim blnDecimal As Boolean
        For Each c As Char In Text.Trim
            If Char.IsDigit(c) Then
                sb.Append(c)
            ElseIf c = "-"c AndAlso sb.Length = 0 Then
                sb.Append(c)
            ElseIf AllowDecimal AndAlso Not blnDecimal AndAlso strDecimal.Contains(c) Then
                sb.Append("."c)
                blnDecimal = True
            End If
        Next
        Return sb.ToString
    End Function

    <Extension>
    Public Function YorNFromBool(Value As Boolean) As String
        Return If(Value, "Y", "N")
    End Function

    <Extension>
    Public Function DateStringSQLFormat(Value As Date) As String
        Return Value.ToString("yyyy-MM-dd", CultureInfo.InvariantCulture)
    End Function

    <Extension>
    Public Function DateAndTimeStringSQLFormat(Value As Date) As String
        Return Value.ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' ISO 8601 as JSON writes dates; UTC dates end in Z and local dates carry their offset.
    ''' </summary>
    <Extension>
    Public Function DateAndTimeStringJsonFormat(Value As Date) As String
        Return Value.ToString("yyyy-MM-ddTHH:mm:ssK", CultureInfo.InvariantCulture)
    End Function

    <Extension>
    Public Function TimeStringSQLFormat(Value As Date) As String
        Return Value.ToString("HH:mm:ss", CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' The last second of the day of the date (23:59:59).
    ''' </summary>
    <Extension>
    Public Function EndOfDay(Value As Date) As Date
        Return Value.Date.AddDays(1).AddSeconds(-1)
    End Function

    ''' <summary>
    ''' A byte count as bytes, KB, MB, GB or TB with up to two decimals.
    ''' </summary>
    <Extension>
    Public Function FormatFileSize(Size As Long) As String
        Dim strUnits() As String = {"bytes", "KB", "MB", "GB", "TB"}
        Dim dblSize As Double = Size
        Dim intUnit As Integer
        Do While Math.Abs(dblSize) >= 1024 AndAlso intUnit < strUnits.Length - 1
            dblSize /= 1024
            intUnit += 1
        Loop
        If intUnit = 0 Then Return $"{Size:N0} {strUnits(0)}"
        Return $"{dblSize.ToString("0.##")} {strUnits(intUnit)}"
    End Function

    <Extension>
    Public Function FormatFileSize(Size As Integer) As String
        Return FormatFileSize(CLng(Size))
    End Function

    ''' <summary>
    ''' A number of seconds as days, hours, minutes and seconds, e.g. "1 Hour 2 Minutes" or, short,
    ''' "1h 2m". Zero parts are left out; 0 gives "0 Seconds" ("0s").
    ''' </summary>
    <Extension>
    Public Function FormatDuration(Seconds As Integer, Optional IsShort As Boolean = False) As String
        Dim ts As TimeSpan = TimeSpan.FromSeconds(Math.Abs(CLng(Seconds)))
        Dim parts As New List(Of String)
        Dim addPart = Sub(Value As Integer, LongName As String, ShortName As String)
                          If Value = 0 Then Exit Sub
                          If IsShort Then
                              parts.Add($"{Value}{ShortName}")
                          Else
                              parts.Add($"{Value} {LongName}{If(Value > 1, "s", "")}")
                          End If
                      End Sub
        addPart(CInt(Math.Floor(ts.TotalDays)), "Day", "d")
        addPart(ts.Hours, "Hour", "h")
        addPart(ts.Minutes, "Minute", "m")
        addPart(ts.Seconds, "Second", "s")
        If parts.Count = 0 Then Return If(IsShort, "0s", "0 Seconds")
        Return If(Seconds < 0, "-", "") & String.Join(" ", parts)
    End Function

    ''' <summary>
    ''' Describes a Chilkat ConnectFailReason code (0 is success).
    ''' </summary>
    <Extension>
    Public Function ChilkatConnectFailReason(Reason As Integer) As String
        Select Case Reason
            Case 0 : Return "Success"
            Case 1 : Return "Empty hostname"
            Case 2 : Return "DNS lookup failed"
            Case 3 : Return "DNS timeout"
            Case 4 : Return "Aborted by application"
            Case 5 : Return "Internal failure"
            Case 6 : Return "Connect timed out"
            Case 7 : Return "Connect rejected (or failed for some other reason)"
            Case 50 : Return "HTTP proxy authentication failure"
            Case 98 : Return "Async operation in progress"
            Case 99 : Return "Product is not unlocked"
            Case 100 : Return "TLS internal error"
            Case 101 : Return "Failed to send client hello"
            Case 102 : Return "Unexpected handshake message"
            Case 103 : Return "Failed to read server hello"
            Case 104 : Return "No server certificate"
            Case 105 : Return "Unexpected TLS protocol version"
            Case 106 : Return "Server certificate verify failed (the server certificate is invalid or expired)"
            Case 107 : Return "Unacceptable TLS protocol version"
            Case 109 : Return "Failed to read handshake messages"
            Case 110 : Return "Failed to send client certificate handshake message"
            Case 111 : Return "Failed to send client key exchange message"
            Case 112 : Return "Client certificate private key not accessible"
            Case 113 : Return "Failed to send client cert verify message"
            Case 114 : Return "Failed to send change cipher spec handshake message"
            Case 115 : Return "Failed to send finished handshake message"
            Case 116 : Return "Server's finished message is invalid"
            Case Else : Return $"Connect failed (reason {Reason})"
        End Select
    End Function

    ''' <summary>
    ''' GZip-compressed bytes as Base64.
    ''' </summary>
    <Extension>
    Public Function ByteArrayToBase64Compressed(Data As Byte()) As String
        If Data Is Nothing OrElse Data.Length = 0 Then Return ""
        Using msOut As New MemoryStream
            Using gz As New GZipStream(msOut, CompressionLevel.Optimal, True)
                gz.Write(Data, 0, Data.Length)
            End Using
            Return Convert.ToBase64String(msOut.ToArray)
        End Using
    End Function

    <Extension>
    Public Function ByteArrayToMemoryStream(Data As Byte()) As MemoryStream
        If Data Is Nothing Then Return New MemoryStream
        Return New MemoryStream(Data, 0, Data.Length, False, True)
    End Function

    ''' <summary>
    ''' Joins the items with commas. When QuoteChar is given, items holding a comma, the quote or a
    ''' line break are enclosed in it (inner quotes doubled), so SplitCSVToList reads them back.
    ''' </summary>
    <Extension>
    Public Function CSVFromList(Items As List(Of String), Optional QuoteChar As String = """") As String
        If Items Is Nothing Then Return ""
        Dim sb As New StringBuilder
        For Each strItem As String In Items
            If sb.Length > 0 Then sb.Append(",")
            strItem = If(strItem, "")
            If Not String.IsNullOrEmpty(QuoteChar) AndAlso (strItem.Contains(",") OrElse strItem.Contains(QuoteChar) OrElse strItem.Contains(vbLf)) Then
                strItem = QuoteChar & strItem.Replace(QuoteChar, QuoteChar & QuoteChar) & QuoteChar
            End If
            sb.Append(strItem)
        Next
        Return sb.ToString
    End Function
    ''' <summary>
    ''' True when the text holds a character outside 7-bit ASCII.
    ''' </summary>
    <Extension>
    Public Function ContainsUnicode(Text As String) As Boolean
        If String.IsNullOrEmpty(Text) Then Return False
        Return Text.Any(Function(c) AscW(c) > 127 OrElse AscW(c) < 0)
    End Function

    ''' <summary>
    ''' The text as a readable stream of UTF-8 bytes (no byte order mark).
    ''' </summary>
    <Extension>
    Public Function ToStream(Text As String) As MemoryStream
        Return New MemoryStream(New UTF8Encoding(False).GetBytes(If(Text, "")))
    End Function

    ''' <summary>
    ''' The text as a readable stream of ASCII bytes (other characters become ?).
    ''' </summary>
    <Extension>
    Public Function ToStreamASCII(Text As String) As MemoryStream
        Return New MemoryStream(Encoding.ASCII.GetBytes(If(Text, "")))
    End Function

    ''' <summary>
    ''' True for MIME parts that are not content to keep as attachments: signature parts (PKCS#7,
    ''' PGP) and delivery reports.
    ''' </summary>
    <Extension>
    Public Function MIMETypeNotSupported(ContentType As String) As Boolean
        If String.IsNullOrEmpty(ContentType) Then Return False
        Select Case ContentType.Split(";"c)(0).Trim.ToLower
            Case "application/pkcs7-signature", "application/x-pkcs7-signature", "application/pgp-signature", "message/delivery-status", "message/disposition-notification"
                Return True
        End Select
        Return False
    End Function
#End Region

#Region "Contains and compare"
    <Extension>
    Public Function ContainsCaseInsensitive(Text As String, Find As String) As Boolean
        If String.IsNullOrEmpty(Text) OrElse String.IsNullOrEmpty(Find) Then Return False
        Return Text.IndexOf(Find, StringComparison.OrdinalIgnoreCase) <> -1
    End Function

    ''' <summary>
    ''' Numeric comparisons of two texts (DecimalFromString of each, so text that is not a number
    ''' counts as 0).
    ''' </summary>
    <Extension>
    Public Function NumericEqual(Text As String, Other As String) As Boolean
        Return DecimalFromString(Text) = DecimalFromString(Other)
    End Function

    <Extension>
    Public Function NumericLessThan(Text As String, Other As String) As Boolean
        Return DecimalFromString(Text) < DecimalFromString(Other)
    End Function

    <Extension>
    Public Function NumericGreaterThan(Text As String, Other As String) As Boolean
        Return DecimalFromString(Text) > DecimalFromString(Other)
    End Function

    <Extension>
    Public Function NumericLessThanOrEqual(Text As String, Other As String) As Boolean
        Return DecimalFromString(Text) <= DecimalFromString(Other)
    End Function

    <Extension>
    Public Function NumericGreaterThanOrEqual(Text As String, Other As String) As Boolean
        Return DecimalFromString(Text) >= DecimalFromString(Other)
    End Function

    ''' <summary>
    ''' True when the text holds a placeholder: ReplaceEncloseStart with ReplaceEncloseEnd after it.
    ''' </summary>
    <Extension>
    Public Function ContainsVariable(Text As String) As Boolean
        If String.IsNullOrEmpty(Text) Then Return False
        Dim strStart As String = TGlobals.ReplaceEncloseStart
        Dim strEnd As String = TGlobals.ReplaceEncloseEnd
        Dim i As Integer = Text.IndexOf(strStart, StringComparison.Ordinal)
        If i = -1 Then Return False
        Return Text.IndexOf(strEnd, i + strStart.Length, StringComparison.Ordinal) > i + strStart.Length
    End Function

    ''' <summary>
    ''' True when the text contains the pattern, with * and ? wildcards, ignoring case. With WholeText
    ''' a pattern with wildcards must match the whole text (a file or IP mask). A pattern without
    ''' wildcards matches when the text contains it.
    ''' </summary>
    <Extension>
    Public Function ContainsWithWildCards(Text As String, Pattern As String, Optional WholeText As Boolean = False) As Boolean
        If Text Is Nothing OrElse String.IsNullOrEmpty(Pattern) Then Return False
        If Not Pattern.Contains("*") AndAlso Not Pattern.Contains("?") Then Return ContainsCaseInsensitive(Text, Pattern)
        Dim strRegex As String = Regex.Escape(Pattern).Replace("\*", ".*").Replace("\?", ".")
        If WholeText Then strRegex = "^" & strRegex & "$"
        Return Regex.IsMatch(Text, strRegex, RegexOptions.IgnoreCase Or RegexOptions.Singleline)
    End Function

    ''' <summary>
    ''' True when the text holds any character other than those in Characters.
    ''' </summary>
    <Extension>
    Public Function ContainsAnythingOtherThan(Text As String, Characters As String) As Boolean
        If String.IsNullOrEmpty(Text) Then Return False
        For Each c As Char In Text
            If Characters Is Nothing OrElse Not Characters.Contains(c) Then Return True
        Next
        Return False
    End Function

    ''' <summary>
    ''' True when the text holds a character that is not white space.
    ''' </summary>
    <Extension>
    Public Function ContainsNoneBlank(Text As String) As Boolean
        Return Not String.IsNullOrWhiteSpace(Text)
    End Function

    <Extension>
    Public Function ContainsNumbers(Text As String) As Boolean
        If String.IsNullOrEmpty(Text) Then Return False
        Return Text.Any(Function(c) Char.IsDigit(c))
    End Function

    ''' <summary>
    ''' True when the text holds an opening tag of the given name, e.g. &lt;body&gt; or &lt;th class="x"&gt;.
    ''' </summary>
    <Extension>
    Public Function ContainsTag(Text As String, Tag As String) As Boolean
        If String.IsNullOrEmpty(Text) OrElse String.IsNullOrEmpty(Tag) Then Return False
        Return Regex.IsMatch(Text, $"<{Regex.Escape(Tag.Trim)}(\s[^>]*)?/?>", RegexOptions.IgnoreCase)
    End Function

    ''' <summary>
    ''' True when a name holds characters other than letters, digits and underscore.
    ''' </summary>
    <Extension>
    Public Function ContainsInvalidIdentifierCharacters(Text As String) As Boolean
        If String.IsNullOrEmpty(Text) Then Return True
        Return Text.Any(Function(c) Not (Char.IsLetterOrDigit(c) OrElse c = "_"c))
    End Function

    <Extension>
    Public Function OnlyContainsLettersAndNumbers(Text As String) As Boolean
        If String.IsNullOrEmpty(Text) Then Return False
        Return Text.All(Function(c) Char.IsLetterOrDigit(c))
    End Function

    ''' <summary>
    ''' True when Start and End enclose the text. End defaults to Start, and "%" also stands
    ''' for Start (IsEnclosed(key, "'", "%") is a key in single quotes).
    ''' </summary>
    <Extension>
    Public Function IsEnclosed(Text As String, EncloseStart As String, Optional EncloseEnd As String = "") As Boolean
        If String.IsNullOrEmpty(Text) OrElse String.IsNullOrEmpty(EncloseStart) Then Return False
        If String.IsNullOrEmpty(EncloseEnd) OrElse EncloseEnd = "%" Then EncloseEnd = EncloseStart
        Return Text.Length >= EncloseStart.Length + EncloseEnd.Length AndAlso Text.StartsWith(EncloseStart, StringComparison.Ordinal) AndAlso Text.EndsWith(EncloseEnd, StringComparison.Ordinal)
    End Function

    ''' <summary>
    ''' True when the text parses as a JSON object or array.
    ''' </summary>
    <Extension>
    Public Function IsJson(Text As String) As Boolean
        If String.IsNullOrWhiteSpace(Text) Then Return False
        Dim strText As String = Text.Trim
        If Not ((strText.StartsWith("{") AndAlso strText.EndsWith("}")) OrElse (strText.StartsWith("[") AndAlso strText.EndsWith("]"))) Then Return False
        Try
            Newtonsoft.Json.Linq.JToken.Parse(strText)
            Return True
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' True when the text holds HTML markup: a doctype, comment or a known element tag.
    ''' </summary>
    <Extension>
    Public Function IsHtml(Text As String) As Boolean
        If String.IsNullOrEmpty(Text) OrElse Not Text.Contains("<") Then Return False
        Return Regex.IsMatch(Text, "<(!doctype|html|head|body|div|p|br|hr|table|tr|td|th|thead|tbody|span|a|b|i|u|em|strong|ul|ol|li|h[1-6]|img|font|pre|code|blockquote|style|script|meta|title|section|article|header|footer|nav|form|input|label|button|select|option|textarea)(\s[^>]*)?/?>|</\s*(html|body|div|p|table|span|a|b|i|u|em|strong|ul|ol|li|h[1-6]|pre|code|td|tr)\s*>", RegexOptions.IgnoreCase)
    End Function

    ''' <summary>
    ''' True when the text uses Markdown: headings, emphasis, links, lists, code fences, quotes or
    ''' tables.
    ''' </summary>
    <Extension>
    Public Function ContainsMarkDown(Text As String) As Boolean
        If String.IsNullOrEmpty(Text) Then Return False
        Return Regex.IsMatch(Text, "(^|\n)\s{0,3}(#{1,6}\s+\S|[-*+]\s+\S|\d+\.\s+\S|>\s|```|\|.*\|)|\*\*[^*\n]+\*\*|__[^_\n]+__|\[[^\]\n]+\]\([^)\n]+\)|`[^`\n]+`", RegexOptions.Multiline)
    End Function

    ''' <summary>
    ''' True for an absolute http, https or ftp URL, a host starting "www.", or a mailto: with a valid address.
    ''' </summary>
    <Extension>
    Public Function IsUrl(Text As String) As Boolean
        If String.IsNullOrWhiteSpace(Text) Then Return False
        Dim strText As String = Text.Trim
        If strText.Contains(" ") Then Return False
        If strText.StartsWith("mailto:", StringComparison.OrdinalIgnoreCase) Then Return IsValidEmail(strText.Substring(7))
        If strText.StartsWith("www.", StringComparison.OrdinalIgnoreCase) Then strText = "http://" & strText
        Dim objUri As Uri = Nothing
        If Not Uri.TryCreate(strText, UriKind.Absolute, objUri) Then Return False
        Return (objUri.Scheme = Uri.UriSchemeHttp OrElse objUri.Scheme = Uri.UriSchemeHttps OrElse objUri.Scheme = Uri.UriSchemeFtp) AndAlso objUri.Host.Length > 0
    End Function

    <Extension>
    Public Function IsValidEmail(Text As String) As Boolean
        If String.IsNullOrWhiteSpace(Text) Then Return False
        Return Regex.IsMatch(Text.Trim, "^[A-Za-z0-9!#$%&'*+/=?^_`{|}~-]+(\.[A-Za-z0-9!#$%&'*+/=?^_`{|}~-]+)*@([A-Za-z0-9]([A-Za-z0-9-]*[A-Za-z0-9])?\.)+[A-Za-z]{2,}$")
    End Function

    ''' <summary>
    ''' True for loopback, private (10/8, 172.16/12, 192.168/16), link-local and unspecified
    ''' addresses, IPv4 or IPv6. Text that is not an address gives False.
    ''' </summary>
    <Extension>
    Public Function IsLocalIPAddress(Text As String) As Boolean
        If String.IsNullOrWhiteSpace(Text) Then Return False
        Dim ip As Net.IPAddress = Nothing
        If Not Net.IPAddress.TryParse(Text.Trim, ip) Then Return False
        If ip.IsIPv4MappedToIPv6 Then ip = ip.MapToIPv4
        If Net.IPAddress.IsLoopback(ip) Then Return True
        If ip.AddressFamily = Net.Sockets.AddressFamily.InterNetworkV6 Then
            Return ip.IsIPv6LinkLocal OrElse ip.IsIPv6SiteLocal OrElse ip.Equals(Net.IPAddress.IPv6Any) OrElse (ip.GetAddressBytes()(0) And &HFE) = &HFC
        End If
        Dim b() As Byte = ip.GetAddressBytes
        Return b(0) = 10 OrElse b(0) = 0 OrElse (b(0) = 172 AndAlso b(1) >= 16 AndAlso b(1) <= 31) OrElse (b(0) = 192 AndAlso b(1) = 168) OrElse (b(0) = 169 AndAlso b(1) = 254)
    End Function

    ''' <summary>
    ''' True when the IPv4 address lies in the mask: a CIDR range (10.0.0.0/8), a wildcard pattern
    ''' (192.168.*.*) or a single address.
    ''' </summary>
    <Extension>
    Public Function ContainsIPMask(IP As String, Mask As String) As Boolean
        If String.IsNullOrWhiteSpace(IP) OrElse String.IsNullOrWhiteSpace(Mask) Then Return False
        IP = IP.Trim
        Mask = Mask.Trim
        If Mask.Contains("/") Then
            Dim parts() As String = Mask.Split("/"c)
            Dim ipNet As Net.IPAddress = Nothing, ipTest As Net.IPAddress = Nothing
            Dim intBits As Integer
            If Not Net.IPAddress.TryParse(parts(0).Trim, ipNet) OrElse Not Net.IPAddress.TryParse(IP, ipTest) OrElse Not Integer.TryParse(parts(1).Trim, intBits) Then Return False
            Dim bNet() As Byte = ipNet.GetAddressBytes, bTest() As Byte = ipTest.GetAddressBytes
            If bNet.Length <> bTest.Length OrElse intBits < 0 OrElse intBits > bNet.Length * 8 Then Return False
            For i As Integer = 0 To bNet.Length - 1
                Dim intKeep As Integer = Math.Max(0, Math.Min(8, intBits - i * 8))
                Dim bytMask As Byte = CByte((&HFF << (8 - intKeep)) And &HFF)
                If (bNet(i) And bytMask) <> (bTest(i) And bytMask) Then Return False
            Next
            Return True
        End If
        If Mask.Contains("*") OrElse Mask.Contains("?") Then Return ContainsWithWildCards(IP, Mask, True)
        Return String.Equals(IP, Mask, StringComparison.OrdinalIgnoreCase)
    End Function
#End Region

#Region "Replace, encode and enclose"
    ''' <summary>
    ''' Replaces every occurrence of Find, ignoring case. ReplaceWith is taken literally.
    ''' </summary>
    <Extension>
    Public Function ReplaceCaseInsensitive(Text As String, Find As String, Optional ReplaceWith As String = "") As String
        If String.IsNullOrEmpty(Text) OrElse String.IsNullOrEmpty(Find) Then Return If(Text, "")
        If ReplaceWith Is Nothing Then ReplaceWith = ""
        Dim sb As New StringBuilder
        Dim intLast As Integer = 0
        Dim i As Integer = Text.IndexOf(Find, StringComparison.OrdinalIgnoreCase)
        Do While i <> -1
            sb.Append(Text, intLast, i - intLast)
            sb.Append(ReplaceWith)
            intLast = i + Find.Length
            i = Text.IndexOf(Find, intLast, StringComparison.OrdinalIgnoreCase)
        Loop
        sb.Append(Text, intLast, Text.Length - intLast)
        Return sb.ToString
    End Function

    ''' <summary>
    ''' Removes the enclosing marks from the trimmed text when it starts and ends with them. With
    ''' no marks given these are the placeholder marks ReplaceEncloseStart/End; with only a start
    ''' mark the same mark closes the text.
    ''' </summary>
    <Extension>
    Public Function RemoveEnclosings(Text As String, Optional EncloseStart As String = Nothing, Optional EncloseEnd As String = Nothing) As String
        If String.IsNullOrEmpty(Text) Then Return ""
        If EncloseStart Is Nothing Then
            EncloseStart = TGlobals.ReplaceEncloseStart
            If EncloseEnd Is Nothing Then EncloseEnd = TGlobals.ReplaceEncloseEnd
        End If
        If String.IsNullOrEmpty(EncloseEnd) Then EncloseEnd = EncloseStart
        Dim strText As String = Text.Trim
        If strText.Length >= EncloseStart.Length + EncloseEnd.Length AndAlso strText.StartsWith(EncloseStart, StringComparison.Ordinal) AndAlso strText.EndsWith(EncloseEnd, StringComparison.Ordinal) Then
            Return strText.Substring(EncloseStart.Length, strText.Length - EncloseStart.Length - EncloseEnd.Length)
        End If
        Return strText
    End Function

    ''' <summary>
    ''' Encloses the text in Start and End (End defaults to Start).
    ''' </summary>
    <Extension>
    Public Function Enclose(Text As String, EncloseStart As String, Optional EncloseEnd As String = "") As String
        If String.IsNullOrEmpty(EncloseEnd) Then EncloseEnd = EncloseStart
        Return $"{EncloseStart}{Text}{EncloseEnd}"
    End Function

    ''' <summary>Encloses the text in double quotes; text already enclosed in them stays as it is.</summary>
    <Extension>
    Public Function EncloseInQuotes(Text As String) As String
        If IsEnclosed(Text, """") Then Return Text
        Return $"""{Text}"""
    End Function

    ''' <summary>
    ''' Quotes the text unless it is a single placeholder (a variable name enclosed in the marks).
    ''' </summary>
    <Extension>
    Public Function EncloseInQuotesIfNotVar(Text As String) As String
        If Text Is Nothing Then Text = ""
        Dim strText As String = Text.Trim
        If strText.Length > 0 AndAlso IsEnclosed(strText, TGlobals.ReplaceEncloseStart, TGlobals.ReplaceEncloseEnd) AndAlso Not RemoveEnclosings(strText).Contains(TGlobals.ReplaceEncloseStart) Then Return Text
        Return EncloseInQuotes(Text)
    End Function

    ''' <summary>
    ''' Encodes the text for the target the caller names: 0 none, 1 HTML, 2 RTF, 3 JSON (string
    ''' content, no quotes), 4 SQL (single quotes doubled), 5 URL, 6 XML.
    ''' </summary>
    <Extension>
    Public Function EncodeTo(Text As String, EncodeType As Integer) As String
        If String.IsNullOrEmpty(Text) Then Return ""
        Select Case EncodeType
            Case 1
                Return Net.WebUtility.HtmlEncode(Text)
            Case 2
                Return RTFEncode(Text)
            Case 3
                Dim strJson As String = Newtonsoft.Json.JsonConvert.ToString(Text)
                Return strJson.Substring(1, strJson.Length - 2)
            Case 4
                Return Text.Replace("'", "''")
            Case 5
                Return Uri.EscapeDataString(Text)
            Case 6
                Return Security.SecurityElement.Escape(Text)
            Case Else
                Return Text
        End Select
    End Function

    Private Function RTFEncode(Text As String) As String
        Dim sb As New StringBuilder
        For Each c As Char In Text.Replace(vbCrLf, vbLf)
            Select Case c
                Case "\"c, "{"c, "}"c
                    sb.Append("\"c).Append(c)
                Case ChrW(10)
                    sb.Append("\par ")
                Case ChrW(9)
                    sb.Append("\tab ")
                Case Else
                    If AscW(c) > 127 OrElse AscW(c) < 0 Then
                        sb.Append($"\u{CShort(AscW(c))}?")
                    Else
                        sb.Append(c)
                    End If
            End Select
        Next
        Return sb.ToString
    End Function

    <Extension>
    Public Function HTMLEncode(Text As String) As String
        If String.IsNullOrEmpty(Text) Then Return ""
        Return Net.WebUtility.HtmlEncode(Text)
    End Function

    <Extension>
    Public Function HTMLDecode(Text As String) As String
        If String.IsNullOrEmpty(Text) Then Return ""
        Return Net.WebUtility.HtmlDecode(Text)
    End Function

    ''' <summary>
    ''' Encodes a value for a URL path or query (spaces as %20).
    ''' </summary>
    <Extension>
    Public Function URLEncode(Text As String) As String
        If String.IsNullOrEmpty(Text) Then Return ""
        Return Uri.EscapeDataString(Text)
    End Function

    <Extension>
    Public Function URLDecode(Text As String) As String
        If String.IsNullOrEmpty(Text) Then Return ""
        Return Web.HttpUtility.UrlDecode(Text)
    End Function

    ''' <summary>
    ''' Encodes form or query data (spaces as +).
    ''' </summary>
    <Extension>
    Public Function URLDataEncode(Text As String) As String
        If String.IsNullOrEmpty(Text) Then Return ""
        Return Web.HttpUtility.UrlEncode(Text)
    End Function

    <Extension>
    Public Function URLDataDecode(Text As String) As String
        Return URLDecode(Text)
    End Function

    ''' <summary>
    ''' UTF-8 text as Base64.
    ''' </summary>
    <Extension>
    Public Function Base64Encode(Text As String) As String
        If String.IsNullOrEmpty(Text) Then Return ""
        Return Convert.ToBase64String(Encoding.UTF8.GetBytes(Text))
    End Function

    ''' <summary>
    ''' Base64 back to UTF-8 text; "" when the text is not Base64.
    ''' </summary>
    <Extension>
    Public Function Base64Decode(Text As String) As String
        If String.IsNullOrEmpty(Text) Then Return ""
        Try
            Return Encoding.UTF8.GetString(Convert.FromBase64String(Text.Trim))
        Catch
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Escapes the single quotes of a value placed inside a quoted SQL literal.
    ''' </summary>
    <Extension>
    Public Function SQLEscape(Text As String) As String
        If String.IsNullOrEmpty(Text) Then Return ""
        Return Text.Replace("'", "''")
    End Function

    <Extension>
    Public Function SQLEncode(Text As String) As String
        Return SQLEscape(Text)
    End Function

    ''' <summary>
    ''' A LIKE pattern matching the text anywhere; text that already holds % is kept as it is.
    ''' </summary>
    <Extension>
    Public Function SQLLikeWithPercents(Text As String) As String
        If String.IsNullOrEmpty(Text) Then Return "%"
        If Text.Contains("%") Then Return Text
        Return $"%{Text}%"
    End Function

    ''' <summary>
    ''' True when a SQL name must be quoted: it is empty, starts with a digit or holds anything
    ''' other than letters, digits and underscore.
    ''' </summary>
    <Extension>
    Public Function SQLNameNeedsEnclosing(Name As String) As Boolean
        If String.IsNullOrEmpty(Name) Then Return True
        If Char.IsDigit(Name(0)) Then Return True
        Return ContainsInvalidIdentifierCharacters(Name)
    End Function

    ''' <summary>
    ''' Encloses a SQL name in double quotes (UseDoubleQuotes) or brackets. Names already enclosed
    ''' are kept.
    ''' </summary>
    <Extension>
    Public Function SQLEnclose(Name As String, Optional UseDoubleQuotes As Boolean = False) As String
        If Name Is Nothing Then Name = ""
        If IsEnclosed(Name, """") OrElse IsEnclosed(Name, "[", "]") OrElse IsEnclosed(Name, "`") Then Return Name
        If UseDoubleQuotes Then Return $"""{Name.Replace("""", """""")}"""
        Return $"[{Name.Replace("]", "]]")}]"
    End Function

    ''' <summary>
    ''' The first table named after FROM in a SELECT statement, without enclosing quotes.
    ''' </summary>
    <Extension>
    Public Function SqlTableNameFromSelect(SQL As String) As String
        If String.IsNullOrEmpty(SQL) Then Return ""
        Dim m As Match = Regex.Match(SQL, "\bfrom\s+((\[[^\]]+\]|""[^""]+""|`[^`]+`|[^\s,;()]+)(\.(\[[^\]]+\]|""[^""]+""|`[^`]+`|[^\s,;()]+))*)", RegexOptions.IgnoreCase)
        If Not m.Success Then Return ""
        Return m.Groups(1).Value.Replace("[", "").Replace("]", "").Replace("""", "").Replace("`", "")
    End Function

    ''' <summary>
    ''' Backslash-escapes the Markdown control characters; ForTable also escapes the cell bar and
    ''' turns line breaks into spaces.
    ''' </summary>
    <Extension>
    Public Function EscapeMarkDown(Text As String, Optional ForTable As Boolean = False) As String
        If String.IsNullOrEmpty(Text) Then Return ""
        Dim sb As New StringBuilder
        For Each c As Char In Text
            If "\`*_{}[]()#+-.!<>".Contains(c) OrElse (ForTable AndAlso c = "|"c) Then sb.Append("\"c)
            sb.Append(c)
        Next
        If ForTable Then Return Regex.Replace(sb.ToString, "\r?\n", " ")
        Return sb.ToString
    End Function

    <Extension>
    Public Function UnEscapeMarkDown(Text As String) As String
        If String.IsNullOrEmpty(Text) Then Return ""
        Return Regex.Replace(Text, "\\([\\`*_{}\[\]()#+\-.!<>|])", "$1")
    End Function

    ''' <summary>
    ''' Turns the parser markers used in field extraction settings (&lt;CR&gt;, &lt;LF&gt;, &lt;CRLF&gt;,
    ''' &lt;TAB&gt;, &lt;NEWLINE&gt;, &lt;BLANKLINE&gt;) into their characters. With a Separator given,
    ''' the markers become that separator instead (for display).
    ''' </summary>
    <Extension>
    Public Function ReplaceParserMarkers(Text As String, Optional Separator As String = Nothing) As String
        If String.IsNullOrEmpty(Text) Then Return ""
        Dim markers As New List(Of KeyValuePair(Of String, String)) From {
            New KeyValuePair(Of String, String)("<CRLF>", vbCrLf),
            New KeyValuePair(Of String, String)("<NEWLINE>", vbCrLf),
            New KeyValuePair(Of String, String)("<BLANKLINE>", vbCrLf & vbCrLf),
            New KeyValuePair(Of String, String)("<CR>", vbCr),
            New KeyValuePair(Of String, String)("<LF>", vbLf),
            New KeyValuePair(Of String, String)("<TAB>", vbTab)}
        For Each kv In markers
            Text = ReplaceCaseInsensitive(Text, kv.Key, If(Separator, kv.Value))
        Next
        Return Text
    End Function

    ''' <summary>
    ''' Replaces the separators commonly used between words or parts (|, ;, /, \, •, ·, tab, line break, a
    ''' spaced dash) with the given separator (default "|", so the parts can be split or cut there).
    ''' </summary>
    <Extension>
    Public Function ReplaceCommonSeparators(Text As String, Optional Separator As String = "|") As String
        If String.IsNullOrEmpty(Text) Then Return ""
        Return Regex.Replace(Text, "\r\n|[|;/\\•·\t\r\n]|\s[-–—]\s", Separator)
    End Function
#End Region

#Region "Trim, truncate and remove"
    ''' <summary>
    ''' Trims spaces, tabs and line breaks from both ends.
    ''' </summary>
    <Extension>
    Public Function TrimBlanks(Text As String) As String
        If String.IsNullOrEmpty(Text) Then Return ""
        Return Text.Trim(" "c, vbTab(0), vbCr(0), vbLf(0), ChrW(160))
    End Function

    ''' <summary>
    ''' Collapses runs of spaces and tabs inside the text to one space and trims the ends.
    ''' </summary>
    <Extension>
    Public Function TrimInside(Text As String) As String
        If String.IsNullOrEmpty(Text) Then Return ""
        Return Regex.Replace(Text, "[ \t\u00A0]{2,}|\t", " ").Trim
    End Function

    ''' <summary>
    ''' Removes Find from the start once, ignoring case.
    ''' </summary>
    <Extension>
    Public Function TrimStartIfEqualTo(Text As String, Find As String) As String
        If String.IsNullOrEmpty(Text) Then Return ""
        If Not String.IsNullOrEmpty(Find) AndAlso Text.StartsWith(Find, StringComparison.OrdinalIgnoreCase) Then Return Text.Substring(Find.Length)
        Return Text
    End Function

    <Extension>
    Public Function TrimEndIfEqualTo(Text As String, Find As String) As String
        If String.IsNullOrEmpty(Text) Then Return ""
        If Not String.IsNullOrEmpty(Find) AndAlso Text.EndsWith(Find, StringComparison.OrdinalIgnoreCase) Then Return Text.Substring(0, Text.Length - Find.Length)
        Return Text
    End Function

    <Extension>
    Public Function TrimStartAndEndIfEqualTo(Text As String, Find As String) As String
        Return TrimEndIfEqualTo(TrimStartIfEqualTo(Text, Find), Find)
    End Function

    ''' <summary>
    ''' Removes Find from the start as often as it repeats there.
    ''' </summary>
    <Extension>
    Public Function TrimStartIfEqualToRepeat(Text As String, Find As String) As String
        If String.IsNullOrEmpty(Text) Then Return ""
        If String.IsNullOrEmpty(Find) Then Return Text
        Do While Text.StartsWith(Find, StringComparison.OrdinalIgnoreCase)
            Text = Text.Substring(Find.Length)
        Loop
        Return Text
    End Function

    <Extension>
    Public Function TrimEndIfEqualToRepeat(Text As String, Find As String) As String
        If String.IsNullOrEmpty(Text) Then Return ""
        If String.IsNullOrEmpty(Find) Then Return Text
        Do While Text.EndsWith(Find, StringComparison.OrdinalIgnoreCase)
            Text = Text.Substring(0, Text.Length - Find.Length)
        Loop
        Return Text
    End Function

    <Extension>
    Public Function RemoveStartCharIfPresent(Text As String, Find As String) As String
        Return TrimStartIfEqualTo(Text, Find)
    End Function

    <Extension>
    Public Function RemoveEndCharIfPresent(Text As String, Find As String) As String
        Return TrimEndIfEqualTo(Text, Find)
    End Function

    ''' <summary>
    ''' The text before the first occurrence of Find (ignoring case); all of it when absent.
    ''' </summary>
    <Extension>
    Public Function TrimTo(Text As String, Find As String) As String
        If String.IsNullOrEmpty(Text) Then Return ""
        If String.IsNullOrEmpty(Find) Then Return Text
        Dim i As Integer = Text.IndexOf(Find, StringComparison.OrdinalIgnoreCase)
        If i = -1 Then Return Text
        Return Text.Substring(0, i)
    End Function

    ''' <summary>
    ''' The text up to and including the first occurrence of Find; all of it when absent.
    ''' </summary>
    <Extension>
    Public Function TrimToAndInclude(Text As String, Find As String) As String
        If String.IsNullOrEmpty(Text) Then Return ""
        If String.IsNullOrEmpty(Find) Then Return Text
        Dim i As Integer = Text.IndexOf(Find, StringComparison.OrdinalIgnoreCase)
        If i = -1 Then Return Text
        Return Text.Substring(0, i + Find.Length)
    End Function

    ''' <summary>
    ''' The text after the first occurrence of Find; all of it when absent.
    ''' </summary>
    <Extension>
    Public Function TrimAfter(Text As String, Find As String) As String
        If String.IsNullOrEmpty(Text) Then Return ""
        If String.IsNullOrEmpty(Find) Then Return Text
        Dim i As Integer = Text.IndexOf(Find, StringComparison.OrdinalIgnoreCase)
        If i = -1 Then Return Text
        Return Text.Substring(i + Find.Length)
    End Function

    ''' <summary>
    ''' The text before the first opening bracket, trimmed ("Name (Account)" gives "Name").
    ''' </summary>
    <Extension>
    Public Function TrimToBacket(Text As String) As String
        If String.IsNullOrEmpty(Text) Then Return ""
        Return TrimTo(Text, "(").Trim
    End Function

    ''' <summary>
    ''' Removes the leading blanks (as TrimBlanks does) and returns their number in Count.
    ''' </summary>
    <Extension>
    Public Function TrimFirst(Text As String, ByRef Count As Integer) As String
        Count = 0
        If String.IsNullOrEmpty(Text) Then Return ""
        Dim Trimmed As String = Text.TrimStart(" "c, vbTab(0), vbCr(0), vbLf(0), ChrW(160))
        Count = Text.Length - Trimmed.Length
        Return Trimmed
    End Function

    <Extension>
    Public Function TrimEndCrlf(Text As String) As String
        If String.IsNullOrEmpty(Text) Then Return ""
        Return Text.TrimEnd(vbCr(0), vbLf(0))
    End Function

    ''' <summary>
    ''' Removes EncloseChars from both ends as long as they repeat there.
    ''' </summary>
    <Extension>
    Public Function TrimEnclosingChars(Text As String, EncloseChars As String) As String
        If String.IsNullOrEmpty(Text) Then Return ""
        If String.IsNullOrEmpty(EncloseChars) Then Return Text
        Return Text.Trim(EncloseChars.ToCharArray)
    End Function

    <Extension>
    Public Function TrimPunctuation(Text As String) As String
        If String.IsNullOrEmpty(Text) Then Return ""
        Dim intStart As Integer = 0, intEnd As Integer = Text.Length - 1
        Do While intStart <= intEnd AndAlso (Char.IsPunctuation(Text(intStart)) OrElse Char.IsWhiteSpace(Text(intStart)) OrElse Char.IsSymbol(Text(intStart)))
            intStart += 1
        Loop
        Do While intEnd >= intStart AndAlso (Char.IsPunctuation(Text(intEnd)) OrElse Char.IsWhiteSpace(Text(intEnd)) OrElse Char.IsSymbol(Text(intEnd)))
            intEnd -= 1
        Loop
        Return Text.Substring(intStart, intEnd - intStart + 1)
    End Function

    ''' <summary>
    ''' Trims the characters that end words in running text (punctuation, quotes, brackets) from
    ''' both ends of a word.
    ''' </summary>
    <Extension>
    Public Function TrimWordDelimiters(Text As String) As String
        If String.IsNullOrEmpty(Text) Then Return ""
        Return Text.Trim(" "c, vbTab(0), vbCr(0), vbLf(0), "."c, ","c, ";"c, ":"c, "!"c, "?"c, """"c, "'"c, "("c, ")"c, "["c, "]"c, "{"c, "}"c, "<"c, ">"c, "*"c, "-"c)
    End Function

    ''' <summary>
    ''' Trims the characters around a phone number, keeping digits, +, brackets, dots, dashes and
    ''' inner spaces.
    ''' </summary>
    <Extension>
    Public Function TrimPhoneNumber(Text As String) As String
        If String.IsNullOrEmpty(Text) Then Return ""
        Dim m As Match = Regex.Match(Text, "[+(]?\d[\d\s().\-/]*\d")
        If Not m.Success Then Return Text.Trim
        Return m.Value.Trim
    End Function

    ''' <summary>
    ''' Removes the quoted original message of a reply or forward: everything from the first
    ''' "Original Message"/"Forwarded message" line, "On ... wrote:" line, or a "From:" header
    ''' line naming the sender. Subject is the reply's subject.
    ''' </summary>
    <Extension>
    Public Function TrimEmailReplyOriginal(Text As String, Optional FromAddress As String = "", Optional Subject As String = "") As String
        If String.IsNullOrEmpty(Text) Then Return ""
        Dim intCut As Integer = Text.Length
        Dim m As Match = Regex.Match(Text, "^\s*(-{2,}\s*(Original Message|Forwarded message)\s*-{2,}|On .{3,200}wrote:\s*$|From:\s.+$)", RegexOptions.IgnoreCase Or RegexOptions.Multiline)
        If m.Success Then intCut = m.Index
        If Not String.IsNullOrEmpty(Subject) Then
            Dim i As Integer = Text.IndexOf($"Subject: {Subject}", StringComparison.OrdinalIgnoreCase)
            If i > 0 AndAlso i < intCut Then intCut = Text.LastIndexOf(vbLf, i) + 1
        End If
        Return Text.Substring(0, intCut).TrimEnd
    End Function

    ''' <summary>
    ''' The first Length characters.
    ''' </summary>
    <Extension>
    Public Function Truncate(Text As String, Length As Integer) As String
        If String.IsNullOrEmpty(Text) Then Return ""
        If Length <= 0 Then Return If(Length = 0, "", Text)
        If Text.Length <= Length Then Return Text
        Return Text.Substring(0, Length)
    End Function

    ''' <summary>
    ''' Cuts the text to Length characters including a closing "...".
    ''' </summary>
    <Extension>
    Public Function TruncateWithElipses(Text As String, Length As Integer) As String
        If String.IsNullOrEmpty(Text) Then Return ""
        If Length <= 0 OrElse Text.Length <= Length Then Return Text
        If Length <= 3 Then Return Text.Substring(0, Length)
        Return Text.Substring(0, Length - 3) & "..."
    End Function

    ''' <summary>
    ''' The first line of the text, cut to Length with "..." (and marked with "..." when more lines
    ''' follow).
    ''' </summary>
    <Extension>
    Public Function TruncateLinesWithElipses(Text As String, Length As Integer) As String
        If String.IsNullOrEmpty(Text) Then Return ""
        Dim lines As List(Of String) = StringLinesToList(Text.Trim)
        Dim strFirst As String = If(lines.Count > 0, lines(0), "")
        If lines.Count > 1 AndAlso strFirst.Length + 3 <= Length Then Return strFirst & "..."
        Return TruncateWithElipses(strFirst, Length)
    End Function

    <Extension>
    Public Function RemoveCR(Text As String) As String
        If String.IsNullOrEmpty(Text) Then Return ""
        Return Text.Replace(vbCr, "")
    End Function

    <Extension>
    Public Function RemoveAllWhiteSpace(Text As String) As String
        If String.IsNullOrEmpty(Text) Then Return ""
        Return New String(Text.Where(Function(c) Not Char.IsWhiteSpace(c)).ToArray)
    End Function

    ''' <summary>
    ''' Keeps the letters and the spaces between words: the caller splits the result into words.
    ''' </summary>
    <Extension>
    Public Function RemoveAllButLetters(Text As String) As String
        If String.IsNullOrEmpty(Text) Then Return ""
        Return New String(Text.Where(Function(c) Char.IsLetter(c) OrElse Char.IsWhiteSpace(c)).ToArray)
    End Function

    ''' <summary>
    ''' Collapses runs of the character into one ("!!!" gives "!").
    ''' </summary>
    <Extension>
    Public Function RemoveRepeatingCharacter(Text As String, Character As String) As String
        If String.IsNullOrEmpty(Text) OrElse String.IsNullOrEmpty(Character) Then Return If(Text, "")
        Return Regex.Replace(Text, $"({Regex.Escape(Character)}){{2,}}", Character.Replace("$", "$$"))
    End Function

    ''' <summary>
    ''' Removes the spaces outside double-quoted parts, e.g. before CSV parsing of function
    ''' arguments.
    ''' </summary>
    <Extension>
    Public Function RemoveSpacesQuoted(Text As String) As String
        If String.IsNullOrEmpty(Text) Then Return ""
        Dim sb As New StringBuilder
        Dim blnQuoted As Boolean
        For Each c As Char In Text
            If c = """"c Then blnQuoted = Not blnQuoted
            If c = " "c AndAlso Not blnQuoted Then Continue For
            sb.Append(c)
        Next
        Return sb.ToString
    End Function

    ''' <summary>
    ''' Removes one pair of enclosing quotes (double or single) from the trimmed text.
    ''' </summary>
    <Extension>
    Public Function StripQuotes(Text As String) As String
        If String.IsNullOrEmpty(Text) Then Return ""
        Dim strText As String = Text.Trim
        If IsEnclosed(strText, """") OrElse IsEnclosed(strText, "'") Then Return strText.Substring(1, strText.Length - 2)
        Return strText
    End Function

    ''' <summary>
    ''' Removes one pair of enclosing angle, square or round brackets ("&lt;id@host&gt;" gives "id@host").
    ''' </summary>
    <Extension>
    Public Function StripBrackets(Text As String) As String
        If String.IsNullOrEmpty(Text) Then Return ""
        Dim strText As String = Text.Trim
        If IsEnclosed(strText, "<", ">") OrElse IsEnclosed(strText, "[", "]") OrElse IsEnclosed(strText, "(", ")") Then Return strText.Substring(1, strText.Length - 2).Trim
        Return strText
    End Function

    ''' <summary>
    ''' Removes every element of the tag with its content (e.g. script, style, nav).
    ''' </summary>
    <Extension>
    Public Function RemoveHTMLTag(HTML As String, Tag As String) As String
        If String.IsNullOrEmpty(HTML) Then Return ""
        If String.IsNullOrWhiteSpace(Tag) Then Return HTML
        Dim strTag As String = Regex.Escape(Tag.Trim)
        HTML = Regex.Replace(HTML, $"<{strTag}(\s[^>]*)?>.*?</{strTag}\s*>", "", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
        Return Regex.Replace(HTML, $"<{strTag}(\s[^>]*)?/?>", "", RegexOptions.IgnoreCase)
    End Function

    ''' <summary>
    ''' Replaces characters not allowed in file names with Replacement. RemoveSpaces also replaces
    ''' spaces; KeepPathSeparators keeps \ and / (and a drive colon).
    ''' </summary>
    <Extension>
    Public Function RemoveInvalidFileNameChars(Text As String, Optional Replacement As String = "_", Optional RemoveSpaces As Boolean = False, Optional KeepPathSeparators As Boolean = False) As String
        If String.IsNullOrEmpty(Text) Then Return ""
        If Replacement Is Nothing Then Replacement = ""
        Dim invalid As New HashSet(Of Char)(Path.GetInvalidFileNameChars)
        For Each c As Char In "<>:""/\|?*"
            invalid.Add(c)
        Next
        If KeepPathSeparators Then
            invalid.Remove("\"c)
            invalid.Remove("/"c)
            invalid.Remove(":"c)
        End If
        Dim sb As New StringBuilder
        For Each c As Char In Text
            If invalid.Contains(c) OrElse Char.IsControl(c) OrElse (RemoveSpaces AndAlso c = " "c) Then
                sb.Append(Replacement)
            Else
                sb.Append(c)
            End If
        Next
        Return sb.ToString
    End Function

    ''' <summary>
    ''' A file name made safe: invalid characters become Replacement, spaces too when RemoveSpaces,
    ''' and the result is trimmed of dots and spaces at the ends. A full path (from a drive or root)
    ''' keeps its folder and only its file name is cleaned, unless NameOnly cleans it all as a name.
    ''' </summary>
    <Extension>
    Public Function PrepareFileName(Text As String, Optional Replacement As String = "_", Optional RemoveSpaces As Boolean = False, Optional NameOnly As Boolean = False) As String
        Dim strFolder As String = ""
        If Not NameOnly AndAlso Text IsNot Nothing AndAlso Regex.IsMatch(Text, "^([A-Za-z]:)?[\\/]") Then
            strFolder = Text.Substring(0, Text.LastIndexOfAny({"\"c, "/"c}) + 1)
            Text = Text.Substring(strFolder.Length)
        End If
        Return strFolder & RemoveInvalidFileNameChars(Text, Replacement, RemoveSpaces).Trim(" "c, "."c)
    End Function
#End Region

#Region "Lines and white space"
    <Extension>
    Public Function NormalizeLineEndingsCrlf(Text As String) As String
        If String.IsNullOrEmpty(Text) Then Return ""
        Return Regex.Replace(Text, "\r\n|\r|\n", vbCrLf)
    End Function

    <Extension>
    Public Function NormalizeLineEndingsLf(Text As String) As String
        If String.IsNullOrEmpty(Text) Then Return ""
        Return Regex.Replace(Text, "\r\n|\r", vbLf)
    End Function

    ''' <summary>
    ''' Unusual white space (non-breaking, zero-width, tabs and other Unicode spaces) becomes a
    ''' plain space, runs of spaces collapse to one, and line ends lose trailing spaces.
    ''' </summary>
    <Extension>
    Public Function NormalizeWhiteSpace(Text As String) As String
        If String.IsNullOrEmpty(Text) Then Return ""
        Text = Regex.Replace(Text, "[\u200B\u200C\u200D\uFEFF]", "")
        Text = Regex.Replace(Text, "[^\S\r\n]+", " ")
        Return Regex.Replace(Text, " +(\r?\n)", "$1")
    End Function

    ''' <summary>
    ''' Unicode normalisation: with Compatibility (the default) form KC, so compatibility characters
    ''' become their plain forms, else form C. Typographic quotes, dashes and ellipses become ASCII.
    ''' Line breaks stay: the callers split the result into lines.
    ''' </summary>
    <Extension>
    Public Function NormalizeUnicodeText(Text As String, Optional Compatibility As Boolean = True) As String
        If String.IsNullOrEmpty(Text) Then Return ""
        Text = Text.Normalize(If(Compatibility, NormalizationForm.FormKC, NormalizationForm.FormC))
        Text = Regex.Replace(Text, "[\u2018\u2019\u201A\u201B\u2032]", "'")
        Text = Regex.Replace(Text, "[\u201C\u201D\u201E\u201F\u2033]", """")
        Text = Regex.Replace(Text, "[\u2010-\u2015\u2212]", "-")
        Text = Text.Replace(ChrW(&H2026), "...").Replace(ChrW(&H2022), "-")
        Return Text
    End Function

    ''' <summary>
    ''' Removes lines that are empty or only white space.
    ''' </summary>
    <Extension>
    Public Function RemoveBlankLines(Text As String) As String
        If String.IsNullOrEmpty(Text) Then Return ""
        Return String.Join(vbCrLf, StringLinesToList(Text).Where(Function(l) l.Trim.Length > 0))
    End Function

    ''' <summary>
    ''' Collapses runs of blank lines into one blank line. Line endings become CRLF.
    ''' </summary>
    <Extension>
    Public Function RemoveRepeatedBlankLines(Text As String) As String
        If String.IsNullOrEmpty(Text) Then Return ""
        Dim sb As New StringBuilder
        Dim blnLastBlank As Boolean
        Dim lines As List(Of String) = StringLinesToList(Text)
        For i As Integer = 0 To lines.Count - 1
            Dim blnBlank As Boolean = lines(i).Trim.Length = 0
            If blnBlank AndAlso blnLastBlank Then Continue For
            If i > 0 Then sb.Append(vbCrLf)
            sb.Append(If(blnBlank, "", lines(i)))
            blnLastBlank = blnBlank
        Next
        Return sb.ToString
    End Function

    <Extension>
    Public Function CountCRLF(Text As String) As Integer
        If String.IsNullOrEmpty(Text) Then Return 0
        Return Regex.Matches(Text, "\r\n|\r|\n").Count
    End Function

    <Extension>
    Public Function CountCharacterOccurances(Text As String, Find As String) As Integer
        If String.IsNullOrEmpty(Text) OrElse String.IsNullOrEmpty(Find) Then Return 0
        Dim intCount As Integer
        Dim i As Integer = Text.IndexOf(Find, StringComparison.Ordinal)
        Do While i <> -1
            intCount += 1
            i = Text.IndexOf(Find, i + Find.Length, StringComparison.Ordinal)
        Loop
        Return intCount
    End Function

    ''' <summary>
    ''' The number of spaces, tabs and line breaks at the start of the text.
    ''' </summary>
    <Extension>
    Public Function CountStartingBlanks(Text As String) As Integer
        If String.IsNullOrEmpty(Text) Then Return 0
        Dim i As Integer
        Do While i < Text.Length AndAlso Char.IsWhiteSpace(Text(i))
            i += 1
        Loop
        Return i
    End Function
#End Region

#Region "Split"
    ''' <summary>
    ''' Splits on Separator and trims each item; blank items keep their place, so a page range
    ''' "3-" gives "3" and "". Empty text gives an empty list.
    ''' </summary>
    <Extension>
    Public Function SplitToList(Text As String, Separator As String) As List(Of String)
        Return SplitToListTrimmed(Text, Separator, False)
    End Function

    ''' <summary>
    ''' Splits on Separator. TrimItems trims each item and drops those left empty; False keeps the
    ''' items as they are. Empty text gives an empty list.
    ''' </summary>
    <Extension>
    Public Function SplitToList(Text As String, Separator As String, TrimItems As Boolean) As List(Of String)
        If String.IsNullOrEmpty(Text) Then Return New List(Of String)
        If String.IsNullOrEmpty(Separator) Then Return New List(Of String) From {Text}
        Dim items As List(Of String) = Text.Split({Separator}, StringSplitOptions.None).ToList
        If TrimItems Then items = items.Select(Function(s) s.Trim).Where(Function(s) s.Length > 0).ToList
        Return items
    End Function

    ''' <summary>
    ''' Splits on Separator and trims every item; RemoveBlanks drops empty items.
    ''' </summary>
    <Extension>
    Public Function SplitToListTrimmed(Text As String, Separator As String, Optional RemoveBlanks As Boolean = True) As List(Of String)
        Dim items As List(Of String) = SplitToList(Text, Separator, False).Select(Function(s) s.Trim).ToList
        If RemoveBlanks Then items.RemoveAll(Function(s) s.Length = 0)
        Return items
    End Function

    ''' <summary>
    ''' Splits into lines (CRLF, LF or CR). Blank lines are dropped unless IncludeBlankLines.
    ''' </summary>
    <Extension>
    Public Function SplitToListCrLf(Text As String, Optional IncludeBlankLines As Boolean = False) As List(Of String)
        Dim lines As List(Of String) = StringLinesToList(Text)
        If Not IncludeBlankLines Then lines.RemoveAll(Function(s) s.Trim.Length = 0)
        Return lines
    End Function

    ''' <summary>
    ''' All lines of the text (CRLF, LF or CR separated), blank lines kept.
    ''' </summary>
    <Extension>
    Public Function StringLinesToList(Text As String) As List(Of String)
        If String.IsNullOrEmpty(Text) Then Return New List(Of String)
        Return Regex.Split(Text, "\r\n|\r|\n").ToList
    End Function

    ''' <summary>
    ''' Splits on Separator except inside double quotes and trims the items. RemoveQuotes drops the
    ''' double quotes (a quoted search phrase), else they are kept; RemoveBlanks drops empty items.
    ''' </summary>
    <Extension>
    Public Function SplitToListExceptDoubleQuoted(Text As String, Separator As String, Optional RemoveQuotes As Boolean = False, Optional RemoveBlanks As Boolean = False) As List(Of String)
        Dim items As New List(Of String)
        If String.IsNullOrEmpty(Text) Then Return items
        If String.IsNullOrEmpty(Separator) Then Separator = ","
        Dim sb As New StringBuilder
        Dim blnQuoted As Boolean
        Dim i As Integer
        Do While i < Text.Length
            Dim c As Char = Text(i)
            If c = """"c Then
                blnQuoted = Not blnQuoted
                If Not RemoveQuotes Then sb.Append(c)
                i += 1
            ElseIf Not blnQuoted AndAlso String.CompareOrdinal(Text, i, Separator, 0, Separator.Length) = 0 Then
                items.Add(sb.ToString)
                sb.Clear()
                i += Separator.Length
            Else
                sb.Append(c)
                i += 1
            End If
        Loop
        items.Add(sb.ToString)
        items = items.Select(Function(s) s.Trim).ToList
        If RemoveBlanks Then items.RemoveAll(Function(s) s.Length = 0)
        Return items
    End Function

    ''' <summary>
    ''' Reads one CSV line: items split on Separator outside quotes, enclosing quotes removed and
    ''' doubled quotes undone. Items are trimmed outside their quotes.
    ''' </summary>
    <Extension>
    Public Function SplitCSVToList(Text As String, Optional KeepSpaces As Boolean = False, Optional Separator As String = ",") As List(Of String)
        Dim items As New List(Of String)
        For Each strItem As String In SplitToListExceptDoubleQuoted(Text, Separator, False, False)
            Dim strValue As String = If(KeepSpaces, strItem, strItem.Trim)
            If IsEnclosed(strValue.Trim, """") Then strValue = strValue.Trim.Substring(1, strValue.Trim.Length - 2).Replace("""""", """")
            items.Add(strValue)
        Next
        Return items
    End Function

    ''' <summary>
    ''' Splits text into sentences at ., ! or ? followed by white space, and at blank lines.
    ''' </summary>
    <Extension>
    Public Function SplitIntoSentences(Text As String) As List(Of String)
        If String.IsNullOrWhiteSpace(Text) Then Return New List(Of String)
        Return Regex.Split(Text, "(?<=[.!?])\s+|\r?\n\s*\r?\n").Select(Function(s) s.Trim).Where(Function(s) s.Length > 0).ToList
    End Function

    ''' <summary>
    ''' Appends Value after a comma (no comma when the text is empty).
    ''' </summary>
    <Extension>
    Public Function AppendCommaSeparated(Text As String, Value As String) As String
        If String.IsNullOrEmpty(Text) Then Return If(Value, "")
        Return $"{Text},{Value}"
    End Function

    ''' <summary>
    ''' Ends a folder path with "\", or with "/" when the path uses "/" and no "\" (a Unix path, which
    ''' System.Drawing's native file calls take only with its own separator).
    ''' </summary>
    <Extension>
    Public Function AppendBackSlashIfMissing(Text As String) As String
        If Text IsNot Nothing AndAlso Text.Contains("/") AndAlso Not Text.Contains("\") Then Return AppendToEndIfCharMissing(Text, "/")
        Return AppendToEndIfCharMissing(Text, "\")
    End Function

    <Extension>
    Public Function AppendForwardSlashIfMissing(Text As String) As String
        Return AppendToEndIfCharMissing(Text, "/")
    End Function

    ''' <summary>
    ''' Appends Value unless the text already ends with it. Empty text stays empty.
    ''' </summary>
    <Extension>
    Public Function AppendToEndIfCharMissing(Text As String, Value As String) As String
        If String.IsNullOrEmpty(Text) Then Return ""
        If String.IsNullOrEmpty(Value) OrElse Text.EndsWith(Value, StringComparison.OrdinalIgnoreCase) Then Return Text
        Return Text & Value
    End Function

    <Extension>
    Public Function BlankStringIfNull(Text As String) As String
        Return If(Text, "")
    End Function

    ''' <summary>
    ''' Capitalises the first letter of each word and lowers the rest.
    ''' </summary>
    <Extension>
    Public Function ToTitleCase(Text As String) As String
        If String.IsNullOrEmpty(Text) Then Return ""
        Return CultureInfo.CurrentCulture.TextInfo.ToTitleCase(Text.ToLower)
    End Function
#End Region

#Region "Extract"
    ''' <summary>
    ''' The text after the first occurrence of Find; "" when absent.
    ''' </summary>
    <Extension>
    Public Function ExtractAfter(Text As String, Find As String) As String
        If String.IsNullOrEmpty(Text) OrElse String.IsNullOrEmpty(Find) Then Return ""
        Dim i As Integer = Text.IndexOf(Find, StringComparison.OrdinalIgnoreCase)
        If i = -1 Then Return ""
        Return Text.Substring(i + Find.Length)
    End Function

    ''' <summary>
    ''' The text before the first occurrence of Find; "" when absent.
    ''' </summary>
    <Extension>
    Public Function ExtractTo(Text As String, Find As String) As String
        If String.IsNullOrEmpty(Text) OrElse String.IsNullOrEmpty(Find) Then Return ""
        Dim i As Integer = Text.IndexOf(Find, StringComparison.OrdinalIgnoreCase)
        If i = -1 Then Return ""
        Return Text.Substring(0, i)
    End Function

    ''' <summary>
    ''' The first block from FromText to ToText, both included; "" when either is missing.
    ''' </summary>
    <Extension>
    Public Function ExtractFromTo(Text As String, FromText As String, ToText As String) As String
        If String.IsNullOrEmpty(Text) OrElse String.IsNullOrEmpty(FromText) OrElse String.IsNullOrEmpty(ToText) Then Return ""
        Dim i As Integer = Text.IndexOf(FromText, StringComparison.OrdinalIgnoreCase)
        If i = -1 Then Return ""
        Dim j As Integer = Text.IndexOf(ToText, i + FromText.Length, StringComparison.OrdinalIgnoreCase)
        If j = -1 Then Return ""
        Return Text.Substring(i, j + ToText.Length - i)
    End Function

    ''' <summary>
    ''' The first line of the text.
    ''' </summary>
    <Extension>
    Public Function ExtractToEndOfLine(Text As String) As String
        If String.IsNullOrEmpty(Text) Then Return ""
        Dim i As Integer = Text.IndexOfAny({vbCr(0), vbLf(0)})
        If i = -1 Then Return Text
        Return Text.Substring(0, i)
    End Function

    ''' <summary>
    ''' The inner content of the first element of the tag; "" when there is none.
    ''' </summary>
    <Extension>
    Public Function ExtractTag(Text As String, Tag As String) As String
        If String.IsNullOrEmpty(Text) OrElse String.IsNullOrEmpty(Tag) Then Return ""
        Dim m As Match = Regex.Match(Text, $"<{Regex.Escape(Tag)}(\s[^>]*)?>(.*?)</{Regex.Escape(Tag)}\s*>", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
        If Not m.Success Then Return ""
        Return m.Groups(2).Value
    End Function

    ''' <summary>
    ''' The first element of the tag including its opening and closing tags; "" when there is none.
    ''' </summary>
    <Extension>
    Public Function ExtractTagIncludingTag(Text As String, Tag As String) As String
        If String.IsNullOrEmpty(Text) OrElse String.IsNullOrEmpty(Tag) Then Return ""
        Dim m As Match = Regex.Match(Text, $"<{Regex.Escape(Tag)}(\s[^>]*)?>.*?</{Regex.Escape(Tag)}\s*>", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
        If Not m.Success Then Return ""
        Return m.Value
    End Function

    Private Const EmailPattern As String = "[A-Za-z0-9!#$%&'*+/=?^_`{|}~-]+(?:\.[A-Za-z0-9!#$%&'*+/=?^_`{|}~-]+)*@(?:[A-Za-z0-9](?:[A-Za-z0-9-]*[A-Za-z0-9])?\.)+[A-Za-z]{2,}"
    Private Const URLPattern As String = "\b(?:(?:https?|ftp)://|www\.)[^\s<>""'()]+[^\s<>""'().,;:!?]"
    Private Const PhonePattern As String = "(?<![\w+])(?:\+\d{1,3}[\s.-]?)?(?:\(\d{1,5}\)[\s.-]?)?(?:\d{2,6}(?:[\s.-]\d{2,6}){1,4}|\d{7,})(?!\w)"

    Private Function MatchesToList(Text As String, Pattern As String, Unique As Boolean) As List(Of String)
        Dim items As New List(Of String)
        If String.IsNullOrEmpty(Text) Then Return items
        For Each m As Match In Regex.Matches(Text, Pattern, RegexOptions.IgnoreCase)
            Dim strValue As String = m.Value.Trim
            If Unique AndAlso items.Contains(strValue, StringComparer.OrdinalIgnoreCase) Then Continue For
            items.Add(strValue)
        Next
        Return items
    End Function

    ''' <summary>
    ''' Every email address in the text, in order; Unique drops repeats (ignoring case).
    ''' </summary>
    <Extension>
    Public Function ExtractEmailAddressesToList(Text As String, Optional Unique As Boolean = True) As List(Of String)
        Return MatchesToList(Text, EmailPattern, Unique)
    End Function

    ''' <summary>
    ''' Email addresses found by a looser pattern that scans quickly through long text.
    ''' </summary>
    <Extension>
    Public Function ExtractEmailAddressesToListFast(Text As String, Optional Unique As Boolean = True) As List(Of String)
        Return MatchesToList(Text, "[\w.+-]+@[\w-]+(\.[\w-]+)*\.[A-Za-z]{2,}", Unique)
    End Function

    <Extension>
    Public Function ExtractFirstEmailAddress(Text As String) As String
        If String.IsNullOrEmpty(Text) Then Return ""
        Dim m As Match = Regex.Match(Text, EmailPattern)
        Return If(m.Success, m.Value, "")
    End Function

    <Extension>
    Public Function ExtractURLSToList(Text As String, Optional Unique As Boolean = True) As List(Of String)
        Return MatchesToList(Text, URLPattern, Unique)
    End Function

    <Extension>
    Public Function ExtractFirstURL(Text As String) As String
        If String.IsNullOrEmpty(Text) Then Return ""
        Dim m As Match = Regex.Match(Text, URLPattern, RegexOptions.IgnoreCase)
        Return If(m.Success, m.Value, "")
    End Function

    ''' <summary>
    ''' Phone numbers in the text: at least 7 digits, optionally with country code, brackets and
    ''' separators.
    ''' </summary>
    <Extension>
    Public Function ExtractPhoneNumbersToList(Text As String, Optional Unique As Boolean = True) As List(Of String)
        Return MatchesToList(Text, PhonePattern, Unique).Where(Function(p) p.Count(Function(c) Char.IsDigit(c)) >= 7).ToList
    End Function

    <Extension>
    Public Function ExtractPhoneNumbersToCsv(Text As String) As String
        Return String.Join(",", ExtractPhoneNumbersToList(Text))
    End Function

    <Extension>
    Public Function ExtractFirstPhoneNumber(Text As String) As String
        Dim lst As List(Of String) = ExtractPhoneNumbersToList(Text)
        Return If(lst.Count > 0, lst(0), "")
    End Function

    ''' <summary>
    ''' The first IPv4 address in the text (e.g. a Received header) that is not local. OrFirstLocal
    ''' returns the first address when all are local.
    ''' </summary>
    <Extension>
    Public Function ExtractFirstNoneLocalIPAddress(Text As String, Optional OrFirstLocal As Boolean = False) As String
        If String.IsNullOrEmpty(Text) Then Return ""
        Dim strFirst As String = ""
        For Each m As Match In Regex.Matches(Text, "\b(?:(?:25[0-5]|2[0-4]\d|1?\d?\d)\.){3}(?:25[0-5]|2[0-4]\d|1?\d?\d)\b")
            If Not IsLocalIPAddress(m.Value) Then Return m.Value
            If strFirst.Length = 0 Then strFirst = m.Value
        Next
        Return If(OrFirstLocal, strFirst, "")
    End Function

    ''' <summary>
    ''' Shortens a Chilkat LastErrorText log to its error lines: lines that report a failure or
    ''' error, without the log's method markers. Text that is not a log is returned trimmed.
    ''' </summary>
    <Extension>
    Public Function ExtractChilkatError(Text As String) As String
        If String.IsNullOrEmpty(Text) Then Return ""
        Dim lines As New List(Of String)
        For Each strLine As String In SplitToListCrLf(Text)
            Dim strTrim As String = strLine.Trim
            If strTrim.StartsWith("ChilkatLog", StringComparison.OrdinalIgnoreCase) OrElse strTrim.StartsWith("--") OrElse strTrim.EndsWith(":") AndAlso Not strTrim.Contains(" ") Then Continue For
            If Regex.IsMatch(strTrim, "fail|error|invalid|denied|refused|timeout|timed out|not |unable|cannot", RegexOptions.IgnoreCase) Then
                If Not lines.Contains(strTrim) Then lines.Add(strTrim)
            End If
        Next
        If lines.Count = 0 Then Return TrimInside(Text.Replace(vbCr, " ").Replace(vbLf, " "))
        Return String.Join(" ", lines)
    End Function
#End Region

#Region "Email addresses"
    ''' <summary>
    ''' The address of "Name &lt;address&gt;" text, or the first address found, or the trimmed text.
    ''' </summary>
    <Extension>
    Public Function JustEmailAddress(Text As String) As String
        If String.IsNullOrEmpty(Text) Then Return ""
        Dim m As Match = Regex.Match(Text, "<([^<>]+@[^<>]+)>")
        If m.Success Then Return m.Groups(1).Value.Trim
        Dim strFirst As String = ExtractFirstEmailAddress(Text)
        If strFirst.Length > 0 Then Return strFirst
        Return Text.Trim
    End Function

    ''' <summary>
    ''' The display name of "Name &lt;address&gt;" text without quotes; "" for an address with no display
    ''' name; the text itself when it is no address (a chat bot's name).
    ''' </summary>
    <Extension>
    Public Function JustFriendlyNameFromEmailAddress(Text As String) As String
        If String.IsNullOrEmpty(Text) Then Return ""
        Dim i As Integer = Text.IndexOf("<")
        If i > 0 Then Return StripQuotes(Text.Substring(0, i).Trim)
        If i = 0 OrElse IsValidEmail(Text) Then Return ""
        Return Text.Trim
    End Function

    ''' <summary>
    ''' The part of the address before the @.
    ''' </summary>
    <Extension>
    Public Function JustEmailAlias(Text As String) As String
        Dim strEmail As String = JustEmailAddress(Text)
        Dim i As Integer = strEmail.IndexOf("@")
        If i = -1 Then Return strEmail
        Return strEmail.Substring(0, i)
    End Function

    ''' <summary>
    ''' The domain of the address (after the @), lower case; "" when there is no @.
    ''' </summary>
    <Extension>
    Public Function JustEmailDomain(Text As String) As String
        Dim strEmail As String = JustEmailAddress(Text)
        Dim i As Integer = strEmail.LastIndexOf("@")
        If i = -1 Then Return ""
        Return strEmail.Substring(i + 1).ToLower
    End Function

    ''' <summary>
    ''' "Name &lt;address&gt;", or the address alone when the name is empty.
    ''' </summary>
    <Extension>
    Public Function EmailAddressWithName(Email As String, Name As String) As String
        If String.IsNullOrEmpty(Email) Then Return If(Name, "")
        If String.IsNullOrWhiteSpace(Name) Then Return Email
        Return $"{Name.Trim} <{JustEmailAddress(Email)}>"
    End Function
#End Region

#Region "HTML and text"
    ''' <summary>
    ''' Plain text as HTML: encoded, line breaks as &lt;br&gt;, and (ConvertLinks) URLs as links.
    ''' </summary>
    <Extension>
    Public Function PlainTextToHTML(Text As String, Optional ConvertLinks As Boolean = True) As String
        If String.IsNullOrEmpty(Text) Then Return ""
        Dim strHTML As String = Net.WebUtility.HtmlEncode(NormalizeLineEndingsLf(Text))
        If ConvertLinks Then
            strHTML = Regex.Replace(strHTML, URLPattern, Function(m) $"<a href=""{If(m.Value.StartsWith("www.", StringComparison.OrdinalIgnoreCase), "http://", "")}{m.Value}"" target=""_blank"">{m.Value}</a>", RegexOptions.IgnoreCase)
        End If
        Return strHTML.Replace(vbLf, "<br>" & vbLf)
    End Function

    ''' <summary>
    ''' Plain text as a complete HTML document in a monospaced body.
    ''' </summary>
    <Extension>
    Public Function PlainTextToHTMLComplete(Text As String) As String
        Return $"<!DOCTYPE html>{vbCrLf}<html>{vbCrLf}<head><meta charset=""utf-8""></head>{vbCrLf}<body style=""font-family:Consolas,'Courier New',Courier,monospace;font-size:10pt;"">{vbCrLf}{PlainTextToHTML(Text)}{vbCrLf}</body>{vbCrLf}</html>"
    End Function

    ''' <summary>
    ''' HTML as plain text (AngleSharp parses it). Block elements and &lt;br&gt; break lines, list
    ''' items get "- ", scripts, styles and the DropTags (comma list) are left out. PreserveLinks
    ''' writes a link's address after its text; lines are wrapped at WrapWidth when above 0.
    ''' </summary>
    <Extension>
    Public Function HTMLToPlainText(HTML As String, Optional PreserveLinks As Boolean = False, Optional WrapWidth As Integer = 0, Optional DropTags As String = "") As String
        If String.IsNullOrEmpty(HTML) Then Return ""
        Try
            Dim parser As New AngleSharp.Html.Parser.HtmlParser
            Dim doc = parser.ParseDocument(HTML)
            Dim drop As New List(Of String) From {"script", "style", "head", "noscript", "template"}
            drop.AddRange(SplitToList(DropTags, ",", True).Select(Function(t) t.ToLower))
            Dim sb As New StringBuilder
            Dim root As AngleSharp.Dom.INode = If(CType(doc.Body, AngleSharp.Dom.INode), doc.DocumentElement)
            AppendPlainText(root, sb, drop, PreserveLinks)
            Dim strText As String = Regex.Replace(sb.ToString, "[ \t]*\n[ \t]*", vbLf)
            strText = Regex.Replace(strText, "\n{3,}", vbLf & vbLf).Trim
            If WrapWidth > 0 Then strText = WrapLines(strText, WrapWidth)
            Return NormalizeLineEndingsCrlf(strText)
        Catch
            Return Regex.Replace(HTML, "<[^>]+>", " ")
        End Try
    End Function

    Private Sub AppendPlainText(Node As AngleSharp.Dom.INode, sb As StringBuilder, Drop As List(Of String), PreserveLinks As Boolean)
        For Each child As AngleSharp.Dom.INode In Node.ChildNodes
            If child.NodeType = AngleSharp.Dom.NodeType.Text Then
                sb.Append(Regex.Replace(child.TextContent, "\s+", " "))
            ElseIf child.NodeType = AngleSharp.Dom.NodeType.Element Then
                Dim el As AngleSharp.Dom.IElement = CType(child, AngleSharp.Dom.IElement)
                Dim strTag As String = el.LocalName.ToLower
                If Drop.Contains(strTag) Then Continue For
                Select Case strTag
                    Case "br"
                        sb.Append(vbLf)
                    Case "li"
                        sb.Append(vbLf & "- ")
                        AppendPlainText(el, sb, Drop, PreserveLinks)
                    Case "td", "th"
                        AppendPlainText(el, sb, Drop, PreserveLinks)
                        sb.Append(vbTab)
                    Case "pre"
                        sb.Append(vbLf).Append(el.TextContent).Append(vbLf)
                    Case "a"
                        Dim intStart As Integer = sb.Length
                        AppendPlainText(el, sb, Drop, PreserveLinks)
                        Dim strHref As String = If(el.GetAttribute("href"), "")
                        Dim strLinkText As String = sb.ToString(intStart, sb.Length - intStart).Trim
                        If PreserveLinks AndAlso strHref.Length > 0 AndAlso Not strHref.StartsWith("#") AndAlso Not String.Equals(strHref.Replace("mailto:", ""), strLinkText, StringComparison.OrdinalIgnoreCase) Then
                            sb.Append($" ({strHref})")
                        End If
                    Case "p", "div", "h1", "h2", "h3", "h4", "h5", "h6", "table", "tr", "ul", "ol", "blockquote", "section", "article", "header", "footer", "hr", "dl", "dt", "dd", "address", "form", "fieldset", "figure", "main", "nav", "aside"
                        sb.Append(vbLf)
                        AppendPlainText(el, sb, Drop, PreserveLinks)
                        sb.Append(vbLf)
                        If strTag = "p" OrElse strTag.StartsWith("h") AndAlso strTag.Length = 2 Then sb.Append(vbLf)
                    Case Else
                        AppendPlainText(el, sb, Drop, PreserveLinks)
                End Select
            End If
        Next
    End Sub

    Private Function WrapLines(Text As String, Width As Integer) As String
        Dim sb As New StringBuilder
        For Each strLine As String In StringLinesToList(Text)
            Do While strLine.Length > Width
                Dim i As Integer = strLine.LastIndexOf(" "c, Width)
                If i <= 0 Then i = Width
                sb.Append(strLine.Substring(0, i).TrimEnd).Append(vbLf)
                strLine = strLine.Substring(i).TrimStart
            Loop
            sb.Append(strLine).Append(vbLf)
        Next
        Return sb.ToString.TrimEnd(vbLf(0))
    End Function

    ''' <summary>
    ''' HTML as well-formed XHTML (AngleSharp parses and serialises it). DropCustomTags removes
    ''' unknown elements (keeping their content); DropTextFormatting unwraps b, i, u, font, span and
    ''' similar; DropHeadAndScripts removes head, script and style; DropTags (comma list) removes
    ''' those elements; DecodeEntities writes characters rather than entities where XML allows;
    ''' IncludeXmlDeclaration prefixes an XML declaration.
    ''' </summary>
    <Extension>
    Public Function HTMLToXML(HTML As String, Optional DropCustomTags As Boolean = False, Optional DropTextFormatting As Boolean = False, Optional DropHeadAndScripts As Boolean = True, Optional DropTags As String = "", Optional DecodeEntities As Boolean = True, Optional IncludeXmlDeclaration As Boolean = True) As String
        If String.IsNullOrEmpty(HTML) Then Return ""
        Try
            Dim parser As New AngleSharp.Html.Parser.HtmlParser
            Dim doc = parser.ParseDocument(HTML)
            Dim remove As New List(Of String)(SplitToList(DropTags, ",", True).Select(Function(t) t.ToLower))
            If DropHeadAndScripts Then remove.AddRange({"head", "script", "style", "noscript"})
            For Each el In doc.All.Where(Function(e) remove.Contains(e.LocalName.ToLower)).ToList
                el.Remove()
            Next
            Dim formatting As String() = {"b", "i", "u", "em", "strong", "font", "span", "small", "big", "s", "strike", "sub", "sup", "mark", "tt"}
            For Each el In doc.All.ToList
                Dim blnUnwrap As Boolean = (DropTextFormatting AndAlso formatting.Contains(el.LocalName.ToLower)) OrElse (DropCustomTags AndAlso TypeOf el Is AngleSharp.Html.Dom.IHtmlUnknownElement)
                If blnUnwrap AndAlso el.Parent IsNot Nothing Then
                    For Each child In el.ChildNodes.ToList
                        el.Parent.InsertBefore(child, el)
                    Next
                    el.Remove()
                End If
            Next
            Dim strXml As String = AngleSharp.FormatExtensions.ToHtml(doc.DocumentElement, New AngleSharp.Xhtml.XhtmlMarkupFormatter)
            If Not DecodeEntities Then strXml = strXml.Replace(ChrW(160), "&#160;")
            If IncludeXmlDeclaration Then strXml = "<?xml version=""1.0"" encoding=""utf-8""?>" & vbCrLf & strXml
            Return strXml
        Catch
            Return ""
        End Try
    End Function
#End Region

#Region "JSON"
    ''' <summary>
    ''' True when any value in the JSON contains the search text (ignoring case).
    ''' </summary>
    <Extension>
    Public Function JsonContainsPropertyValue(Json As String, SearchText As String) As Boolean
        If String.IsNullOrEmpty(Json) OrElse String.IsNullOrEmpty(SearchText) Then Return False
        Try
            Dim token As Newtonsoft.Json.Linq.JToken = Newtonsoft.Json.Linq.JToken.Parse(Json)
            For Each v In token.SelectTokens("$..*").OfType(Of Newtonsoft.Json.Linq.JValue)()
                If v.Value IsNot Nothing AndAlso ContainsCaseInsensitive(v.Value.ToString, SearchText) Then Return True
            Next
            Return False
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' The value at a JSON path ("a.b[0].c" or "$.a.b"); objects and arrays come back as JSON.
    ''' "" when the path is missing or the text is not JSON.
    ''' </summary>
    <Extension>
    Public Function JsonPathValue(Json As String, JsonPath As String) As String
        If String.IsNullOrEmpty(Json) OrElse String.IsNullOrEmpty(JsonPath) Then Return ""
        Try
            Dim token As Newtonsoft.Json.Linq.JToken = Newtonsoft.Json.Linq.JToken.Parse(Json).SelectToken(JsonPath.Trim)
            If token Is Nothing Then Return ""
            If TypeOf token Is Newtonsoft.Json.Linq.JValue Then
                Dim v As Object = CType(token, Newtonsoft.Json.Linq.JValue).Value
                If v Is Nothing Then Return ""
                If TypeOf v Is Date Then Return DateAndTimeStringJsonFormat(CDate(v))
                Return Convert.ToString(v, CultureInfo.InvariantCulture)
            End If
            Return token.ToString(Newtonsoft.Json.Formatting.None)
        Catch
            Return ""
        End Try
    End Function
    ''' <summary>
    ''' CSV text whose first line holds the column names as a JSON array of objects, one per
    ''' further line; values are strings. "[]" when there are no data lines.
    ''' </summary>
    <Extension>
    Public Function CSVToJsonArray(CSV As String) As String
        Dim lines As List(Of String) = SplitToListExceptDoubleQuoted(NormalizeLineEndingsLf(If(CSV, "")), vbLf, False, True)
        Dim arr As New Newtonsoft.Json.Linq.JArray
        If lines.Count > 0 Then
            Dim names As List(Of String) = SplitCSVToList(lines(0))
            For i As Integer = 1 To lines.Count - 1
                Dim values As List(Of String) = SplitCSVToList(lines(i))
                Dim obj As New Newtonsoft.Json.Linq.JObject
                For c As Integer = 0 To names.Count - 1
                    obj(names(c)) = If(c < values.Count, values(c), "")
                Next
                arr.Add(obj)
            Next
        End If
        Return arr.ToString(Newtonsoft.Json.Formatting.None)
    End Function
#End Region

#Region "Hashes and encryption"
    ''' <summary>
    ''' Lower-case hex MD5 of the UTF-8 text followed by Salt.
    ''' </summary>
    <Extension>
    Public Function MD5Hash(Text As String, Optional Salt As String = "") As String
        Using md5 As MD5 = System.Security.Cryptography.MD5.Create
            Return ToHex(md5.ComputeHash(Encoding.UTF8.GetBytes(If(Text, "") & If(Salt, ""))))
        End Using
    End Function

    ''' <summary>
    ''' Lower-case hex SHA-1 of the UTF-8 text followed by Salt.
    ''' </summary>
    <Extension>
    Public Function SHA1Hash(Text As String, Optional Salt As String = "") As String
        Using sha As SHA1 = SHA1.Create
            Return ToHex(sha.ComputeHash(Encoding.UTF8.GetBytes(If(Text, "") & If(Salt, ""))))
        End Using
    End Function

    Private Function ToHex(Bytes As Byte()) As String
        Dim sb As New StringBuilder(Bytes.Length * 2)
        For Each b As Byte In Bytes
            sb.Append(b.ToString("x2"))
        Next
        Return sb.ToString
    End Function

    ' The program's key for stored credentials (the *Enc settings): AES-256 with a key derived
    ' from this passphrase. Each value gets its own random IV, stored before the ciphertext.
    Private Const CredentialKeyPhrase As String = "ThinkAutomationCoreClasses.StoredCredentials.v1"
    Private ReadOnly CredentialKeySalt As Byte() = Encoding.UTF8.GetBytes("TA.Core.Credentials.Salt")
    Private objCredentialKey As Byte()

    Private Function CredentialKey() As Byte()
        If objCredentialKey Is Nothing Then
            Using derive As New Rfc2898DeriveBytes(CredentialKeyPhrase, CredentialKeySalt, 10000)
                objCredentialKey = derive.GetBytes(32)
            End Using
        End If
        Return objCredentialKey
    End Function

    ''' <summary>
    ''' Encrypts the text with the program's AES key; the result is Base64 of IV and ciphertext.
    ''' Empty text gives "".
    ''' </summary>
    <Extension>
    Public Function EncryptStringToBase64(Text As String) As String
        If String.IsNullOrEmpty(Text) Then Return ""
        Using aes As Aes = Aes.Create
            aes.Key = CredentialKey()
            aes.GenerateIV()
            Using enc As ICryptoTransform = aes.CreateEncryptor
                Dim bytPlain As Byte() = Encoding.UTF8.GetBytes(Text)
                Dim bytCipher As Byte() = enc.TransformFinalBlock(bytPlain, 0, bytPlain.Length)
                Return Convert.ToBase64String(aes.IV.Concat(bytCipher).ToArray)
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Reverses EncryptStringToBase64. Text that is not a value encrypted with the program's key
    ''' gives "".
    ''' </summary>
    <Extension>
    Public Function DecryptStringFromBase64(Text As String) As String
        If String.IsNullOrEmpty(Text) Then Return ""
        Try
            Dim bytAll As Byte() = Convert.FromBase64String(Text.Trim)
            If bytAll.Length < 32 Then Return ""
            Using aes As Aes = Aes.Create
                aes.Key = CredentialKey()
                aes.IV = bytAll.Take(16).ToArray
                Using dec As ICryptoTransform = aes.CreateDecryptor
                    Return Encoding.UTF8.GetString(dec.TransformFinalBlock(bytAll, 16, bytAll.Length - 16))
                End Using
            End Using
        Catch
            Return ""
        End Try
    End Function
#End Region

#Region "Files and paths"
    <Extension>
    Public Function CheckFileExists(FileName As String) As Boolean
        If String.IsNullOrWhiteSpace(FileName) Then Return False
        Try
            Return File.Exists(FileName)
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' True for a rooted path to a file that exists (not a URL or bare text).
    ''' </summary>
    <Extension>
    Public Function IsFilePathThatExists(Text As String) As Boolean
        If String.IsNullOrWhiteSpace(Text) OrElse IsUrl(Text) Then Return False
        Try
            Return Path.IsPathRooted(Text.Trim) AndAlso File.Exists(Text.Trim)
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Deletes the file; True when it is gone afterwards.
    ''' </summary>
    <Extension>
    Public Function KillFile(FileName As String) As Boolean
        If String.IsNullOrWhiteSpace(FileName) Then Return False
        Try
            If File.Exists(FileName) Then File.Delete(FileName)
            Return Not File.Exists(FileName)
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Creates the folder when missing. With IsFolder False the text is a file path and its folder
    ''' is created. True when the folder exists afterwards.
    ''' </summary>
    <Extension>
    Public Function CheckDirectoryExistsOrCreate(FolderPath As String, Optional IsFolder As Boolean = True) As Boolean
        If String.IsNullOrWhiteSpace(FolderPath) Then Return False
        Try
            Dim strFolder As String = If(IsFolder, FolderPath, Path.GetDirectoryName(FolderPath))
            If String.IsNullOrEmpty(strFolder) Then Return False
            If Not Directory.Exists(strFolder) Then Directory.CreateDirectory(strFolder)
            Return True
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Writes the text to the file as UTF-8, appending when Append. True on success.
    ''' </summary>
    <Extension>
    Public Function WriteTextFile(Text As String, FileName As String, Optional Append As Boolean = False) As Boolean
        Try
            If Append Then
                File.AppendAllText(FileName, If(Text, ""), Encoding.UTF8)
            Else
                File.WriteAllText(FileName, If(Text, ""), Encoding.UTF8)
            End If
            Return True
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' The file's text (encoding detected from its byte order mark, UTF-8 otherwise); "" when it
    ''' cannot be read.
    ''' </summary>
    <Extension>
    Public Function ReadFileToString(FileName As String) As String
        If Not CheckFileExists(FileName) Then Return ""
        Try
            Using fs As New FileStream(FileName, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
                Using sr As New StreamReader(fs, Encoding.UTF8, True)
                    Return sr.ReadToEnd
                End Using
            End Using
        Catch
            Return ""
        End Try
    End Function

    Private Function ReadFileBytes(FileName As String) As Byte()
        If Not CheckFileExists(FileName) Then Return Nothing
        Try
            Using fs As New FileStream(FileName, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
                Using ms As New MemoryStream
                    fs.CopyTo(ms)
                    Return ms.ToArray
                End Using
            End Using
        Catch
            Return Nothing
        End Try
    End Function

    <Extension>
    Public Function ReadFileToBase64(FileName As String) As String
        Dim bytData As Byte() = ReadFileBytes(FileName)
        If bytData Is Nothing Then Return ""
        Return Convert.ToBase64String(bytData)
    End Function

    <Extension>
    Public Function ReadFileToBase64Compressed(FileName As String) As String
        Return ByteArrayToBase64Compressed(ReadFileBytes(FileName))
    End Function

    ''' <summary>
    ''' The file's size in bytes; 0 when it does not exist.
    ''' </summary>
    <Extension>
    Public Function GetFileLen(FileName As String) As Long
        If Not CheckFileExists(FileName) Then Return 0
        Try
            Return New FileInfo(FileName).Length
        Catch
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' The name part of a path (after the last \ or /).
    ''' </summary>
    <Extension>
    Public Function NameFromPath(FilePath As String) As String
        If String.IsNullOrEmpty(FilePath) Then Return ""
        Dim i As Integer = FilePath.LastIndexOfAny({"\"c, "/"c})
        Return FilePath.Substring(i + 1)
    End Function

    ''' <summary>
    ''' The folder part of a path including its closing separator; "" for a bare name.
    ''' </summary>
    <Extension>
    Public Function DirectoryFromPath(FilePath As String) As String
        If String.IsNullOrEmpty(FilePath) Then Return ""
        Dim i As Integer = FilePath.LastIndexOfAny({"\"c, "/"c})
        If i = -1 Then Return ""
        Return FilePath.Substring(0, i + 1)
    End Function

    ''' <summary>
    ''' The extension of the file name in lower case, without the dot; "" when there is none.
    ''' </summary>
    <Extension>
    Public Function FileNameExtension(FileName As String) As String
        Return FileNameExtensionWithDot(FileName).TrimStart("."c).ToLower
    End Function

    <Extension>
    Public Function FileNameExtensionWithDot(FileName As String) As String
        Dim strName As String = NameFromPath(FileName)
        Dim i As Integer = strName.LastIndexOf("."c)
        If i <= 0 AndAlso Not (i = 0 AndAlso strName.Length > 1) Then Return ""
        Return strName.Substring(i)
    End Function

    ''' <summary>
    ''' The file name (with any folder) without its extension.
    ''' </summary>
    <Extension>
    Public Function FileNameWithoutExtension(FileName As String) As String
        If String.IsNullOrEmpty(FileName) Then Return ""
        Dim strExt As String = FileNameExtensionWithDot(FileName)
        If strExt.Length = 0 OrElse strExt.Length = NameFromPath(FileName).Length Then Return FileName
        Return FileName.Substring(0, FileName.Length - strExt.Length)
    End Function

    ''' <summary>
    ''' True when the file name matches the mask: wildcards (*.pdf), several masks separated by
    ''' ; or , and an empty mask or * matching all.
    ''' </summary>
    <Extension>
    Public Function FileNameContainsMask(FileName As String, Mask As String) As Boolean
        If String.IsNullOrWhiteSpace(Mask) Then Return True
        Dim strName As String = NameFromPath(FileName)
        For Each strMask As String In SplitToList(Mask.Replace(",", ";"), ";", True)
            If strMask = "*" OrElse strMask = "*.*" OrElse ContainsWithWildCards(strName, strMask, True) AndAlso (strMask.Contains("*") OrElse strMask.Contains("?") OrElse String.Equals(strName, strMask, StringComparison.OrdinalIgnoreCase)) Then Return True
        Next
        Return False
    End Function

    ''' <summary>
    ''' The MIME type for the file name's extension (application/octet-stream when unknown).
    ''' </summary>
    <Extension>
    Public Function ContentTypeForFile(FileName As String) As String
        If String.IsNullOrEmpty(FileName) Then Return "application/octet-stream"
        Return Web.MimeMapping.GetMimeMapping(NameFromPath(FileName))
    End Function

    <Extension>
    Public Function FileNameMimeType(FileName As String) As String
        Return ContentTypeForFile(FileName)
    End Function

    ''' <summary>
    ''' The usual extension (with dot) for a MIME type; "" when unknown.
    ''' </summary>
    <Extension>
    Public Function FileExtensionForContentType(ContentType As String) As String
        If String.IsNullOrEmpty(ContentType) Then Return ""
        Select Case ContentType.Split(";"c)(0).Trim.ToLower
            Case "application/pdf" : Return ".pdf"
            Case "text/plain" : Return ".txt"
            Case "text/html" : Return ".htm"
            Case "text/csv" : Return ".csv"
            Case "text/xml", "application/xml" : Return ".xml"
            Case "application/json" : Return ".json"
            Case "text/calendar" : Return ".ics"
            Case "text/vcard", "text/x-vcard" : Return ".vcf"
            Case "application/rtf", "text/rtf" : Return ".rtf"
            Case "message/rfc822" : Return ".eml"
            Case "application/vnd.ms-outlook" : Return ".msg"
            Case "application/msword" : Return ".doc"
            Case "application/vnd.openxmlformats-officedocument.wordprocessingml.document" : Return ".docx"
            Case "application/vnd.ms-excel" : Return ".xls"
            Case "application/vnd.openxmlformats-officedocument.spreadsheetml.sheet" : Return ".xlsx"
            Case "application/vnd.ms-powerpoint" : Return ".ppt"
            Case "application/vnd.openxmlformats-officedocument.presentationml.presentation" : Return ".pptx"
            Case "application/vnd.oasis.opendocument.text" : Return ".odt"
            Case "application/zip", "application/x-zip-compressed" : Return ".zip"
            Case "image/jpeg", "image/jpg", "image/pjpeg" : Return ".jpg"
            Case "image/png" : Return ".png"
            Case "image/gif" : Return ".gif"
            Case "image/bmp" : Return ".bmp"
            Case "image/tiff" : Return ".tif"
            Case "image/svg+xml" : Return ".svg"
            Case "image/webp" : Return ".webp"
            Case "audio/mpeg" : Return ".mp3"
            Case "audio/wav", "audio/x-wav" : Return ".wav"
            Case "video/mp4" : Return ".mp4"
            Case Else : Return ""
        End Select
    End Function

    ''' <summary>
    ''' MIME types for a comma list of extensions and types (".pdf,docx,image/*"); items holding a
    ''' / are kept as they are.
    ''' </summary>
    <Extension>
    Public Function ContentTypesForExtensions(Extensions As String) As List(Of String)
        Dim items As New List(Of String)
        For Each strItem As String In SplitToList(If(Extensions, "").Replace(";", ","), ",", True)
            Dim strType As String = If(strItem.Contains("/"), strItem.ToLower, ContentTypeForFile("file." & strItem.TrimStart("."c)))
            If Not items.Contains(strType) Then items.Add(strType)
        Next
        Return items
    End Function

    ''' <summary>
    ''' A description of the file type for listings, e.g. "PDF File"; "File" without an extension.
    ''' </summary>
    <Extension>
    Public Function FileTypeName(FileName As String) As String
        Dim strExt As String = FileNameExtension(FileName)
        If strExt.Length = 0 Then Return "File"
        Return $"{strExt.ToUpper} File"
    End Function

    Private ReadOnly TextFileExtensions As String() = {"txt", "csv", "tsv", "json", "xml", "md", "markdown", "log", "ini", "cfg", "conf", "config", "yaml", "yml", "sql", "bat", "cmd", "ps1", "vb", "cs", "js", "ts", "css", "vcf", "ics"}

    ''' <summary>
    ''' True for file names whose extension is a known plain-text format (HTML, RTF and e-mail files
    ''' are documents that need converting).
    ''' </summary>
    <Extension>
    Public Function IsTextFile(FileName As String) As Boolean
        Return TextFileExtensions.Contains(FileNameExtension(FileName))
    End Function

    <Extension>
    Public Function ContentTypePDF(ContentType As String, Optional FileName As String = "") As Boolean
        Return ContainsCaseInsensitive(ContentType, "application/pdf") OrElse FileNameExtension(FileName) = "pdf"
    End Function

    ''' <summary>
    ''' True for a PDF file name sent with a content type other than application/pdf (such as
    ''' application/octet-stream).
    ''' </summary>
    <Extension>
    Public Function ContentTypeBadPDF(ContentType As String, FileName As String) As Boolean
        Return FileNameExtension(FileName) = "pdf" AndAlso Not ContainsCaseInsensitive(ContentType, "application/pdf")
    End Function

    <Extension>
    Public Function ContentTypeWord(ContentType As String, Optional FileName As String = "") As Boolean
        If ContainsCaseInsensitive(ContentType, "msword") OrElse ContainsCaseInsensitive(ContentType, "wordprocessingml") OrElse ContainsCaseInsensitive(ContentType, "opendocument.text") Then Return True
        Select Case FileNameExtension(FileName)
            Case "doc", "docx", "odt" : Return True
        End Select
        Return False
    End Function

    <Extension>
    Public Function ContentTypeRichText(ContentType As String, Optional FileName As String = "") As Boolean
        Return ContainsCaseInsensitive(ContentType, "/rtf") OrElse ContainsCaseInsensitive(ContentType, "richtext") OrElse FileNameExtension(FileName) = "rtf"
    End Function

    ''' <summary>
    ''' True for text/* types and text-based application types (JSON, XML, JavaScript,
    ''' form data), or for a known text file name.
    ''' </summary>
    <Extension>
    Public Function ContentTypeText(ContentType As String, Optional FileName As String = "") As Boolean
        If Not String.IsNullOrEmpty(ContentType) Then
            Dim strType As String = ContentType.Split(";"c)(0).Trim.ToLower
            If strType.StartsWith("text/") OrElse strType.EndsWith("/json") OrElse strType.EndsWith("+json") OrElse strType.EndsWith("/xml") OrElse strType.EndsWith("+xml") OrElse strType.EndsWith("/javascript") OrElse strType = "application/x-www-form-urlencoded" Then Return True
        End If
        Return Not String.IsNullOrEmpty(FileName) AndAlso IsTextFile(FileName)
    End Function
#End Region

#Region "Connection strings and database types"
    Private Function ConnectionStringValue(ConnectionString As String, ParamArray Keys As String()) As String
        If String.IsNullOrEmpty(ConnectionString) Then Return ""
        Try
            Dim csb As New Data.Common.DbConnectionStringBuilder
            csb.ConnectionString = ConnectionString
            For Each strKey As String In Keys
                If csb.ContainsKey(strKey) Then Return Convert.ToString(csb(strKey))
            Next
        Catch
            For Each strKey As String In Keys
                Dim m As Match = Regex.Match(ConnectionString, $"(^|;)\s*{Regex.Escape(strKey)}\s*=\s*([^;]*)", RegexOptions.IgnoreCase)
                If m.Success Then Return m.Groups(2).Value.Trim
            Next
        End Try
        Return ""
    End Function

    ''' <summary>
    ''' The database a connection string names (Database, Initial Catalog), else its data source
    ''' or server.
    ''' </summary>
    <Extension>
    Public Function ConnectionStringInstance(ConnectionString As String) As String
        Dim strValue As String = ConnectionStringValue(ConnectionString, "database", "initial catalog", "dbname")
        If strValue.Length = 0 Then strValue = ConnectionStringValue(ConnectionString, "data source", "server", "host")
        Return strValue
    End Function

    ''' <summary>
    ''' The schema a connection string names (Schema, Search Path); "" when none.
    ''' </summary>
    <Extension>
    Public Function ConnectionStringSchema(ConnectionString As String) As String
        Return ConnectionStringValue(ConnectionString, "schema", "search path", "searchpath", "initial schema")
    End Function

    ''' <summary>
    ''' The connection string with the value of each Password/Pwd entry shown as ****.
    ''' </summary>
    <Extension>
    Public Function ConnectionStringPasswordMasked(ConnectionString As String) As String
        If String.IsNullOrEmpty(ConnectionString) Then Return ""
        Return Regex.Replace(ConnectionString, "((^|;)\s*(password|pwd)\s*=\s*)(""[^""]*""|'[^']*'|[^;]*)", "$1****", RegexOptions.IgnoreCase)
    End Function

    ''' <summary>
    ''' A MongoDB URI with the password of its user:password@ part shown as ****.
    ''' </summary>
    <Extension>
    Public Function ConnectionStringMongoDBPasswordMasked(ConnectionString As String) As String
        If String.IsNullOrEmpty(ConnectionString) Then Return ""
        Dim strMasked As String = Regex.Replace(ConnectionString, "^(mongodb(\+srv)?://[^:/@]+:)[^@]*@", "$1****@", RegexOptions.IgnoreCase)
        Return ConnectionStringPasswordMasked(strMasked)
    End Function

    ''' <summary>
    ''' An OLE DB connection string with the Jet 4.0 provider (absent from 64-bit systems) replaced by
    ''' the ACE provider, and line breaks removed.
    ''' </summary>
    <Extension>
    Public Function ConnectionStringOLEDBProviderReplaced(ConnectionString As String) As String
        If String.IsNullOrEmpty(ConnectionString) Then Return ""
        Dim strResult As String = ReplaceCaseInsensitive(ConnectionString, "Microsoft.Jet.OLEDB.4.0", "Microsoft.ACE.OLEDB.12.0")
        Return Regex.Replace(strResult, "\s*(\r\n|\r|\n)\s*", " ").Trim
    End Function

    ''' <summary>
    ''' The universal type name (as clsDatabaseSchemaColumn uses) for a database's native column
    ''' type, e.g. "character varying(50)" gives "varchar", "int4" gives "int", "uuid" gives "guid".
    ''' </summary>
    <Extension>
    Public Function DbTypeUniversal(NativeType As String) As String
        If String.IsNullOrWhiteSpace(NativeType) Then Return ""
        Dim strType As String = Regex.Replace(NativeType.ToLower, "\(.*?\)|\bunsigned\b|\bzerofill\b|\[\]", "").Trim
        strType = Regex.Replace(strType, "\s+", " ")
        Select Case strType
            Case "char", "character", "bpchar" : Return "char"
            Case "varchar", "character varying", "varchar2", "string" : Return "varchar"
            Case "text", "longtext", "mediumtext", "tinytext", "clob", "json", "jsonb", "citext" : Return "text"
            Case "nchar", "national char", "national character" : Return "nchar"
            Case "nvarchar", "nvarchar2", "national varchar", "national character varying" : Return "nvarchar"
            Case "ntext", "nclob" : Return "ntext"
            Case "int", "integer", "int4", "mediumint", "serial", "int32" : Return "int"
            Case "bit", "bool", "boolean" : Return "bit"
            Case "smallint", "int2", "smallserial", "int16" : Return "smallint"
            Case "tinyint", "byte" : Return "tinyint"
            Case "bigint", "int8", "bigserial", "int64", "long" : Return "bigint"
            Case "decimal", "numeric", "number", "dec" : Return "decimal"
            Case "money", "smallmoney", "currency" : Return "currency"
            Case "float", "double", "double precision", "float8" : Return "double"
            Case "real", "float4", "single" : Return "single"
            Case "date" : Return "date"
            Case "datetime", "smalldatetime" : Return "datetime"
            Case "datetime2" : Return "datetime2"
            Case "time", "time without time zone", "time with time zone", "timetz" : Return "time"
            Case "timestamp", "timestamp without time zone", "rowversion" : Return "timestamp"
            Case "timestamptz", "timestamp with time zone", "datetimeoffset" : Return "timestamptz"
            Case "binary", "varbinary", "bytea", "image", "blob", "longblob", "mediumblob", "tinyblob", "raw" : Return If(strType = "binary", "binary", "blob")
            Case "uniqueidentifier", "uuid", "guid" : Return "guid"
            Case "xml", "xmltype" : Return "xml"
            Case "interval day to second" : Return "intervalds"
            Case "interval year to month" : Return "intervalym"
            Case Else : Return strType
        End Select
    End Function

    ''' <summary>
    ''' True for universal types that take a length: char, varchar, nchar, nvarchar, binary.
    ''' </summary>
    <Extension>
    Public Function DbTypeHasLength(DataType As String) As Boolean
        Select Case If(DataType, "").Trim.ToLower
            Case "char", "varchar", "nchar", "nvarchar", "binary" : Return True
        End Select
        Return False
    End Function

    ''' <summary>
    ''' True for universal types that take precision and scale (decimal).
    ''' </summary>
    <Extension>
    Public Function DbTypeUsesPrecision(DataType As String) As Boolean
        Return If(DataType, "").Trim.ToLower = "decimal"
    End Function
#End Region

#Region "Chilkat objects"
    ' These two work on the Chilkat Email and Xml objects (stubs/Chilkat stands in for them).

    ''' <summary>
    ''' The plain-text body of a message: its text part when that holds text, else its HTML part as
    ''' plain text, else its Body.
    ''' </summary>
    <Extension>
    Public Function PlainTextBodyFromEML(EML As Chilkat.Email) As String
        If EML Is Nothing Then Return ""
        If EML.HasPlainTextBody Then
            Dim strText As String = EML.GetPlainTextBody
            If Not String.IsNullOrWhiteSpace(strText) Then Return strText
        End If
        If EML.HasHtmlBody Then Return HTMLToPlainText(EML.GetHtmlBody, True)
        Return If(EML.Body, "")
    End Function

    ''' <summary>
    ''' Removes every element whose class list or id holds one of the names (ignoring case) from the
    ''' XML of the object's current node, and returns a new object loaded with the result (the
    ''' object itself when there is nothing to remove or the XML cannot be read).
    ''' </summary>
    <Extension>
    Public Function XMLRemoveTagsWithClassOrIdNames(XML As Chilkat.Xml, Names As List(Of String)) As Chilkat.Xml
        If XML Is Nothing OrElse Names Is Nothing Then Return XML
        Dim lstNames As List(Of String) = Names.Where(Function(n) n IsNot Nothing).Select(Function(n) n.Trim.ToLower).Where(Function(n) n.Length > 0).ToList
        If lstNames.Count = 0 Then Return XML
        Try
            Dim doc As New System.Xml.XmlDocument
            Using reader As New System.Xml.XmlTextReader(New StringReader(XML.GetXml)) With {.Namespaces = False, .DtdProcessing = System.Xml.DtdProcessing.Ignore}
                doc.Load(reader)
            End Using
            Dim drop As New List(Of System.Xml.XmlElement)
            For Each el As System.Xml.XmlElement In doc.SelectNodes("//*")
                Dim classes() As String = el.GetAttribute("class").ToLower.Split({" "c, ChrW(9)}, StringSplitOptions.RemoveEmptyEntries)
                If lstNames.Contains(el.GetAttribute("id").Trim.ToLower) OrElse classes.Any(Function(c) lstNames.Contains(c)) Then drop.Add(el)
            Next
            If drop.Count = 0 Then Return XML
            For Each el As System.Xml.XmlElement In drop
                If el.ParentNode IsNot Nothing AndAlso el IsNot doc.DocumentElement Then el.ParentNode.RemoveChild(el)
            Next
            Dim result As New Chilkat.Xml
            If Not result.LoadXml2(doc.OuterXml, False) Then Return XML
            Return result
        Catch
            Return XML
        End Try
    End Function
#End Region

End Module
End Namespace
