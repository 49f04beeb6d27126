' Expands placeholders in text for one message: inline %func%: calls, built-in message fields,
' extracted fields, variables, lists, solution globals, fixed date and system values, solution and
' global constants, and secrets, passing the chosen HTML, RTF, JSON or SQL encoding type to each
' stage. ReplaceFieldNames runs these stages in a fixed order and returns as soon as
' ContainsVariable finds no placeholder left, so when two sources share a name the earlier stage's
' value is used. Inline functions are expanded first by ReplaceInLineFunctions, which hands each
' call to ReplaceFunction; that calls ReplaceFieldNames again with FromInlineFunction set, so
' arguments get field values without another round of function expansion. Errors in any stage go
' through ReplaceError, which logs them and copies the error number onto the message, and the text
' is returned as it stood.
Imports Chilkat
Imports ThinkAutomationCoreClasses

Public Class clsFieldReplacements

    ''' <summary>
    ''' The message that supplies built-in field values, extracted fields, variables, lists and the
    ''' solution; it is set once in the constructor and also read by ReplaceFixedValue and
    ''' ReplaceError, which both check it for Nothing.
    ''' </summary>
    Private ReadOnly EMessage As clsMessage

    ''' <summary>
    ''' Description and number of the most recent caught error, written only by ReplaceError.
    ''' </summary>
    Private LastError As String = ""
    Private LastErrorNumber As Integer

    ''' <summary>
    ''' Marks the start of an inline function such as %func%:upper(text); its length of 7 is the
    ''' offset ReplaceInLineFunctions adds to skip it when cutting out the function body.
    ''' </summary>
    Private ReadOnly strFuncPlaceholder As String = "%func%:"

    ''' <summary>
    ''' The constructor only stores the message; all replacement work happens when the properties
    ''' are read.
    ''' </summary>
    Public Sub New(ForMessage As clsMessage)
        EMessage = ForMessage
    End Sub

    ''' <summary>
    ''' Takes text and replaces all the internal field names ({Message.Body}) with current field values from this message
    ''' Also replace all variables
    ''' </summary>
    Default Public ReadOnly Property ReplaceFieldNames(data As String, Optional FromInlineFunction As Boolean = False, Optional HtmlEncode As Boolean = False, Optional RftEncode As Boolean = False, Optional JsonEncode As Boolean = False, Optional SQLEncode As Boolean = False) As String
        Get
            ' Because this is the Default property, callers can write instance(text) to expand
            ' text. Each stage below returns as soon as no placeholder remains, so simple texts
            ' skip most lookups.
            Try

                ' Empty or Nothing input always yields an empty string, never Nothing.
                If String.IsNullOrEmpty(data) Then Return ""

                'If does not contain our placeholder then do not bother
                If Not data.ContainsVariable Then Return data 'No variables so no need to go any further
                ' The flags are checked in order and each later one overwrites the earlier, so if
                ' several are True SQL beats JSON, JSON beats RTF and RTF beats HTML; with none
                ' set EncodeType stays 0, the same default ReplaceSolutionConstants uses.
                Dim EncodeType As Integer
                If HtmlEncode Then EncodeType = EncodeTextType.isHTML
                If RftEncode Then EncodeType = EncodeTextType.isRTF
                If JsonEncode Then EncodeType = EncodeTextType.isJSON
                If SQLEncode Then EncodeType = EncodeTextType.isSQL

                'plain text for msg_body
                If data.Length < 13 Then
                    ' Shortcut for text that is only the enclosed msg_body name, ignoring case and
                    ' surrounding spaces: it returns the encoded plain-text body without running
                    ' any other stage. The length test keeps this comparison off longer texts.
                    If data.Trim.ToLower = $"{ReplaceEncloseStart}msg_body{ReplaceEncloseEnd}" Then
                        Return EMessage.BodyPlainText.EncodeTo(EncodeType)
                    End If
                End If

                Dim IsOnlyProcessVariables As Boolean

                'only process variables if starts with /*only*/
                If data(0) = "/"c AndAlso data.StartsWith("/*only*/") Then
                    data = data.Substring(8)
                    IsOnlyProcessVariables = True
                End If

                'Do inline functions first as we need to be able to replace fields inside inline functions like get_word(msg_body)
                If Not FromInlineFunction AndAlso data.IndexOf(strFuncPlaceholder, StringComparison.OrdinalIgnoreCase) <> -1 Then
                    ' Skipped when called from ReplaceFunction, so expanding a function's
                    ' arguments cannot start another pass of function expansion. Functions run
                    ' before fields, so field names inside arguments are resolved in
                    ' ReplaceFunction, and each function result then passes through all the
                    ' remaining stages.
                    data = ReplaceInLineFunctions(data, EncodeType)
                End If

                'Iterate through each message field using the builtin field list
                For Each strFieldName In BuiltInFieldsEnclosed
                    ' Matching is case-insensitive, and Replace with CompareMethod.Text swaps
                    ' every occurrence; the value comes from the message under the name with its
                    ' enclosing characters removed. The loop stops early once no placeholder is
                    ' left.
                    If data.IndexOf(strFieldName, StringComparison.OrdinalIgnoreCase) <> -1 Then
                        data = Replace(data, strFieldName, EMessage.BuiltInFieldValue(strFieldName.RemoveEnclosings(ReplaceEncloseStart, ReplaceEncloseEnd), EncodeType), , , CompareMethod.Text)
                        If Not data.ContainsVariable Then Exit For
                    End If
                Next

                'If got here and we no longer have fields then exit
                If Not data.ContainsVariable Then Return data

                'Next - the automation might have created some extra fields in the word list like from and json parsing so check these
                If EMessage.ExtractedFields.Count > 0 Then
                    ' Extracted fields are tried in the collection's order, each enclosed name
                    ' matched case-insensitively.
                    For Each ThisItem As KeyValuePair(Of String, clsMessageExtractedField) In EMessage.ExtractedFields.Items
                        Dim strFieldName As String = ThisItem.Value.NameEnclosed

                        If data.IndexOf(strFieldName, StringComparison.OrdinalIgnoreCase) <> -1 Then
                            ' For JSON output a field holding a date is written in the JSON date
                            ' format rather than as its encoded text; every other case encodes the
                            ' text value.
                            If EncodeType = EncodeTextType.isJSON Then
                                If ThisItem.Value.ValueIsDate Then
                                    data = Replace(data, strFieldName, ThisItem.Value.DateValue.DateAndTimeStringJsonFormat, , , CompareMethod.Text)
                                Else
                                    data = Replace(data, strFieldName, ThisItem.Value.Value.EncodeTo(EncodeType), , , CompareMethod.Text)
                                End If
                            Else
                                data = Replace(data, strFieldName, ThisItem.Value.Value.EncodeTo(EncodeType), , , CompareMethod.Text)
                            End If
                        End If

                        ' Checked after every field, matched or not, so the loop ends as soon as
                        ' the text is fully expanded.
                        If Not data.ContainsVariable Then Exit For
                    Next
                End If
                'data has been tested for variables so do not repeat
                If Not data.ContainsVariable Then Return data

                data = EMessage.Variables.ReplaceVariables(data, EncodeType)
                If data.ContainsVariable And Not IsOnlyProcessVariables Then 'We still have a variable so there are more to replace

                    'Is it a list?
                    If EMessage.Lists IsNot Nothing Then data = EMessage.Lists.ReplaceLists(data, EncodeType)

                    'data has been tested for lists so do not repeat
                    If Not data.ContainsVariable Then Return data

                    'do solution globals
                    If EMessage.Solution IsNot Nothing Then
                        ' Solution globals are resolved against the message's own solution, after
                        ' lists and before fixed values.
                        data = EMessage.Solution.Variables.ReplaceSolutionGlobals(EMessage.Solution, data, EncodeType)
                    End If

                    'Fixed constants now eg Datetime and System variables
                    For Each strFieldName In FixedFieldReplacementsEnclosed
                        ' ReplaceFixedValue is given the enclosed name as both the text and the
                        ' name, so it returns just the value, which is then substituted for every
                        ' occurrence here; for example two enclosed crlf names in the text both
                        ' become vbCrLf.
                        If data.IndexOf(strFieldName, StringComparison.OrdinalIgnoreCase) <> -1 Then
                            'replace
                            Dim strValue As String = ReplaceFixedValue(strFieldName, strFieldName, EncodeType)
                            data = Replace(data, strFieldName, strValue, , , CompareMethod.Text)
                        End If
                        If Not data.ContainsVariable Then Exit For
                    Next
                    'data has been tested for fixed constants so do not repeat
                    If Not data.ContainsVariable Then Return data

                    'Next are solution constants
                    If EMessage.Solution IsNot Nothing AndAlso EMessage.Solution.Constants.Count > 0 Then
                        ' Solution constants come before global constants, so a solution constant
                        ' wins over a global one with the same name.
                        data = EMessage.Solution.Constants.ReplaceFieldValues(data, EncodeType)
                    End If
                    'data has been tested for solution constants so do not repeat
                    If Not data.ContainsVariable Then Return data

                    'Next are fixed global settings and constants
                    If LocalSettings.Settings.Constants.Count > 0 Then
                        ' Global constants from the local settings, read only when any are
                        ' defined.
                        data = LocalSettings.Settings.Constants.ReplaceFieldValues(data, EncodeType)
                    End If
                    'data has been tested for fixed globals so do not repeat
                    If Not data.ContainsVariable Then Return data

                    'Next - if secrets are enabled then replace this
                    If LocalSettings.Settings.Secrets.Count > 0 Then
                        ' Secrets are the last stage; any placeholder still left after this is
                        ' returned as it is.
                        data = LocalSettings.Settings.Secrets.ReplaceFieldValues(data, EncodeType)
                    End If

                End If
                Return data

            Catch ex As Exception
                ReplaceError("ReplaceFieldNames")
                ' data is reassigned by each stage, so the text returned here includes every
                ' replacement that finished before the exception.
                Return data 'If we have an error return original untouched data
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Expands only fixed values, the given solution's constants and the global constants, in that
    ''' order, with no variables, fields, lists, functions or secrets. Fixed values that read the
    ''' message, such as root or automationname, still go through EMessage, so they depend on the
    ''' message this instance was built with.
    ''' </summary>
    Public ReadOnly Property ReplaceSolutionConstants(ThisSolution As clsSolution, data As String, Optional EncodeType As Integer = 0) As String
        Get
            Try
                ' Same empty-input and no-placeholder shortcuts as ReplaceFieldNames.
                If String.IsNullOrEmpty(data) Then Return ""

                'If does not contain our placeholder then do not bother
                If Not data.ContainsVariable Then Return data 'No variables so no need to go any further

                'Fixed constants now eg Datetime and System variables
                For Each strFieldName In FixedFieldReplacementsEnclosed
                    If data.IndexOf(strFieldName, StringComparison.OrdinalIgnoreCase) <> -1 Then
                        'replace
                        Dim strValue As String = ReplaceFixedValue(strFieldName, strFieldName, EncodeType)
                        data = Replace(data, strFieldName, strValue, , , CompareMethod.Text)
                    End If
                    If Not data.ContainsVariable Then Exit For
                Next
                'data has been tested for fixed constants so do not repeat
                If Not data.ContainsVariable Then Return data

                'Next are solution constants
                If ThisSolution IsNot Nothing AndAlso ThisSolution.Constants.Count > 0 Then
                    ' ThisSolution may be Nothing, in which case solution constants are skipped
                    ' and only global constants apply.
                    data = ThisSolution.Constants.ReplaceFieldValues(data, EncodeType)
                End If
                'data has been tested for solution constants so do not repeat
                If Not data.ContainsVariable Then Return data

                'Next are fixed global settings and constants
                If LocalSettings.Settings.Constants.Count > 0 Then
                    data = LocalSettings.Settings.Constants.ReplaceFieldValues(data, EncodeType)
                End If


                ' Unlike ReplaceFieldNames there is no secrets stage here, so secret placeholders
                ' come back unexpanded.
                Return data

            Catch ex As Exception
                ReplaceError("ReplaceSolutionConstants")
                ' As in ReplaceFieldNames, the text returned keeps any replacements done before
                ' the exception.
                Return data 'If we have an error return original untouched data
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Work on the message field value - not the field names - that is a later step
    ''' </summary>
    Private Function ReplaceInLineFunctions(data As String, EncodeType As Integer) As String
        ' Expands inline functions one at a time from the end of the text. Example: A
        ' %func%:upper(x) B has the placeholder at index 2 and the ) at 16, giving prefix A and a
        ' space, body upper(x after skipping the 7-character placeholder, name upper, argument x,
        ' result X, so the text becomes A X B.
        Try
            Dim strPrefix As String = ""
            Dim strPostfix As String = ""
            Dim strFuncContent As String = ""
            Dim strFuncName As String = ""
            Dim strFuncResult As String = ""

            'reverse search to find innermost function first (could be buried in others)
            Dim lngPlacholderPos As Integer = data.LastIndexOf(strFuncPlaceholder, StringComparison.OrdinalIgnoreCase)
            If lngPlacholderPos = -1 Then Return data

            Dim lngEndPos As Integer
            Dim lngBracketPos As Integer
            Dim lngIterationCounter As Integer
            Do
                'get prefix
                If lngPlacholderPos > 0 Then
                    strPrefix = data.Substring(0, lngPlacholderPos)
                Else
                    strPrefix = ""
                End If

                'find end bracket pos
                lngEndPos = data.IndexOf(")", lngPlacholderPos)
                ' When found, the ) always lies past the placeholder, so this test just means one
                ' exists; without one the text is unchanged, the same placeholder is found again,
                ' and only the iteration cap ends the loop.
                If lngEndPos > 0 Then
                    'get postfix after the end bracket
                    If lngEndPos < data.Length - 1 Then
                        strPostfix = data.Substring(lngEndPos + 1)
                    Else
                        strPostfix = ""
                    End If

                    'get function content excluding prefix amd placeholder and the end )
                    strFuncContent = data.Substring(lngPlacholderPos + 7, lngEndPos - lngPlacholderPos - 7)

                    'Now get the function name by getting the first part of this text
                    lngBracketPos = strFuncContent.IndexOf("(")
                    ' A body with no ( before the ), or with ( as its first character so the name
                    ' would be empty, is replaced by an empty string.
                    If lngBracketPos > 0 Then
                        strFuncName = strFuncContent.Substring(0, lngBracketPos)
                        strFuncName = strFuncName.Trim.ToLower
                        'allows a function body to be empty () for a whitespace
                        strFuncContent = strFuncContent.Substring(lngBracketPos + 1).Trim
                        'do the replacement 
                        strFuncResult = ReplaceFunction(strFuncName, strFuncContent).EncodeTo(EncodeType)
                    Else
                        strFuncResult = ""
                    End If
                    'now reconstitute the data by putting the result between the prefix and postfix
                    data = strPrefix & strFuncResult & strPostfix

                End If
                lngPlacholderPos = data.LastIndexOf(strFuncPlaceholder, StringComparison.OrdinalIgnoreCase)
                ' The counter caps the loop at 101 passes, so texts with more calls than that keep
                ' their remaining placeholders.
                lngIterationCounter += 1

            Loop Until lngPlacholderPos = -1 Or lngIterationCounter > 100

            Return data
        Catch ex As Exception
            ' On error the text is returned with whatever functions were already expanded.
            ReplaceError("ReplaceInLineFunction")
            Return data
        End Try
    End Function

    ''' <summary>
    ''' Evaluates one inline function: the text before the first comma is the main argument, and
    ''' what follows is split as CSV into up to two parameters, strStart and strLen, each
    ''' field-expanded and unquoted, then also read as the integers lngStart and lngLen. Example:
    ''' left with body hello world,5 gives main text hello world, strStart 5, result hello. Unknown
    ''' names return the expanded main text unchanged.
    ''' </summary>
    Private Function ReplaceFunction(FunctionName As String, FunctionText As String) As String
        Try

            Dim lngStart As Integer = 0
            Dim lngLen As Integer = 0
            Dim strStart As String = ""
            Dim strLen As String = ""
            ' Only the first comma separates the main text from the parameters, so the main text
            ' itself can't hold a comma; with no comma both parameters stay empty.
            Dim lngP1 As Integer = FunctionText.IndexOf(",")
            If lngP1 <> -1 Then
                'this is a function with multiple parameters separated by commas
                'we only split the first parameter as always a string
                Dim lTemp As List(Of String) = FunctionText.Substring(lngP1 + 1).RemoveSpacesQuoted.SplitCSVToList(False)

                ' Parameters are expanded with FromInlineFunction True so they get field and
                ' variable values without another round of function expansion; a third or later
                ' parameter is ignored.
                strStart = ReplaceFieldNames(lTemp(0), True).StripQuotes
                If lTemp.Count > 1 Then strLen = ReplaceFieldNames(lTemp(1), True).StripQuotes
                FunctionText = FunctionText.Substring(0, lngP1)
            End If

            'get the finished field content
            FunctionText = ReplaceFieldNames(FunctionText, True)

            ' Both parameters are kept as strings and as integers; left, right, substring,
            ' padding, truncation and CSV lookups use the integers, while replace, indexof,
            ' format, hyperlink, jsonvalue and the date functions use the strings.
            lngStart = strStart.IntFromString
            lngLen = strLen.IntFromString

            ' FunctionName was trimmed and lowercased by the caller, so these lowercase labels
            ' match any casing in the source text.
            Select Case FunctionName
                Case "toupper", "upper"
                    FunctionText = FunctionText.ToUpper
                Case "tolower", "lower"
                    FunctionText = FunctionText.ToLower
                Case "topropercase", "totitlecase"
                    FunctionText = System.Globalization.CultureInfo.CurrentCulture.TextInfo.ToTitleCase(FunctionText)
                Case "right"
                    ' right and left leave the text unchanged when it is not longer than the
                    ' count. Example: right of hello world with 5 takes Substring(11 - 5) and
                    ' gives world.
                    If FunctionText.Length > lngStart Then
                        FunctionText = FunctionText.Substring(FunctionText.Length - lngStart)
                    End If
                Case "left"
                    If FunctionText.Length > lngStart Then
                        FunctionText = FunctionText.Substring(0, lngStart)
                    End If
                Case "indexof", "instr"
                    ' Returns the zero-based position of strStart using the default
                    ' culture-sensitive IndexOf, or -1 when absent; without a search string the
                    ' result is 0.
                    If strStart.Length > 0 Then
                        Dim lngPos As Integer = FunctionText.IndexOf(strStart)
                        FunctionText = lngPos.ToString
                    Else
                        FunctionText = "0"
                    End If
                Case "clean"
                    FunctionText = FunctionText.TrimBlanks
                Case "plaintext"
                    FunctionText = FunctionText.HTMLToPlainText(True, 300)
                Case "plaintexttohtml"
                    FunctionText = FunctionText.PlainTextToHTML
                Case "trim"
                    FunctionText = FunctionText.Trim
                Case "removewhitespace"
                    FunctionText = FunctionText.RemoveAllWhiteSpace
                Case "triminside"
                    FunctionText = FunctionText.TrimInside
                Case "truncate"
                    If lngStart > 0 Then FunctionText = FunctionText.Truncate(lngStart)
                Case "truncatewithellipsis"
                    If lngStart > 0 Then FunctionText = FunctionText.TruncateWithElipses(lngStart)
                Case "substring", "mid"
                    ' Start is zero-based and a length of 0 takes the rest of the text; a start or
                    ' length past the end throws, which the Catch turns into an empty result.
                    If lngLen > 0 Then
                        FunctionText = FunctionText.Substring(lngStart, lngLen)
                    Else
                        FunctionText = FunctionText.Substring(lngStart)
                    End If
                Case "replace"
                    ' Replaces every case-insensitive match of the first parameter with the
                    ' second, which is empty when only one parameter was given.
                    If strStart.Length > 0 Then FunctionText = FunctionText.ReplaceCaseInsensitive(strStart, strLen)
                Case "padleft"
                    ' PadLeft and PadRight pad with spaces to the given total width; a width not
                    ' above the current length leaves the text unchanged.
                    If lngStart > 0 Then FunctionText = FunctionText.PadLeft(lngStart)
                Case "padright"
                    If lngStart > 0 Then FunctionText = FunctionText.PadRight(lngStart)
                Case "format"
                    ' Dates are formatted with .NET custom format strings, numeric text is
                    ' converted with Val and passed to Format$, and anything else is passed to
                    ' Format$ as text; without a format string the text stays as it is.
                    If strStart.Length > 0 Then
                        If FunctionText.IsValidDate Then
                            FunctionText = FunctionText.DateFromString.ToString(strStart)
                        ElseIf IsNumeric(FunctionText) Then
                            FunctionText = Format$(Val(FunctionText), strStart)
                        Else
                            FunctionText = Format$(FunctionText, strStart)
                        End If
                    End If
                Case "length", "len"
                    FunctionText = FunctionText.Length.ToString
                Case "asc", "ascii"
                    ' Asc of an empty string throws, so that case returns an empty string through
                    ' the Catch.
                    FunctionText = Asc(FunctionText).ToString
                Case "chr", "char"
                    FunctionText = Chr(FunctionText.IntFromString)
                Case "emailaddress"
                    FunctionText = FunctionText.ExtractFirstEmailAddress()
                Case "url"
                    FunctionText = FunctionText.ExtractFirstURL()
                Case "base64encode"
                    FunctionText = FunctionText.Base64Encode
                Case "base64decode"
                    FunctionText = FunctionText.Base64Decode
                Case "urlencode"
                    FunctionText = FunctionText.URLEncode
                Case "urldecode"
                    FunctionText = FunctionText.URLDecode
                Case "dateadd"
                    ' The first parameter is the DateAdd interval, defaulting to d for days, and
                    ' the second is the amount; an amount of 0 or text that is not a date leaves
                    ' it unchanged. Example: a valid date with d,7 gives the date seven days later
                    ' as a string.
                    If strStart.Length = 0 Then strStart = "d"
                    If lngLen <> 0 Then
                        If FunctionText.IsValidDate Then
                            FunctionText = DateAdd(strStart, lngLen, FunctionText.DateFromString).ToString
                        End If
                    End If
                Case "datediff"
                    ' Here the main text is the interval, defaulting to d, and the two parameters
                    ' are the dates; the bare keywords now, nowutc and date are turned into
                    ' SQL-format date strings below before both dates are validated.
                    If FunctionText.Length = 0 Then FunctionText = "d"

                    'ReplaceFieldNames does not allow nested ReplaceFieldNames so have to tread it here instead
                    If strStart.ToLower = "now" Then
                        strStart = Now.DateAndTimeStringSQLFormat
                    End If
                    If strStart.ToLower = "nowutc" Then
                        strStart = DateTime.Now.ToUniversalTime.DateAndTimeStringSQLFormat
                    End If
                    If strStart.ToLower = "date" Then
                        strStart = DateTime.Now.Date.DateStringSQLFormat
                    End If
                    If strLen.ToLower = "now" Then
                        strLen = Now.DateAndTimeStringSQLFormat
                    End If
                    If strLen.ToLower = "nowutc" Then
                        strLen = DateTime.Now.ToUniversalTime.DateAndTimeStringSQLFormat
                    End If
                    If strLen.ToLower = "date" Then
                        strLen = DateTime.Now.Date.DateStringSQLFormat
                    End If

                    ' Both dates must be valid or the result is empty; GetDateDiff counts the
                    ' intervals from the first date to the second.
                    If strStart.IsValidDate And strLen.IsValidDate Then
                        FunctionText = GetDateDiff(FunctionText, strStart, strLen).ToString
                    Else
                        FunctionText = "" 'one is invalid
                    End If
                Case "day"
                    ' day, month, monthname and year all return an empty string for text that is
                    ' not a valid date.
                    If FunctionText.IsValidDate Then
                        FunctionText = FunctionText.DateFromString.Day.ToString
                    Else
                        FunctionText = ""
                    End If
                Case "month"
                    If FunctionText.IsValidDate Then
                        FunctionText = FunctionText.DateFromString.Month.ToString
                    Else
                        FunctionText = ""
                    End If
                Case "monthname"
                    If FunctionText.IsValidDate Then
                        FunctionText = MonthName(FunctionText.DateFromString.Month)
                    Else
                        FunctionText = ""
                    End If
                Case "year"
                    If FunctionText.IsValidDate Then
                        FunctionText = FunctionText.DateFromString.Year.ToString
                    Else
                        FunctionText = ""
                    End If
                Case "hyperlink"
                    ' The first parameter is the link text; see Hyperlink.
                    FunctionText = Hyperlink(FunctionText, strStart)
                Case "jsonvalue"
                    ' The first parameter is the path given to JsonPathValue on the main text.
                    FunctionText = FunctionText.JsonPathValue(strStart)
                Case "csvvalue"
                    ' Row and column are 1-based in the parameters and converted to the zero-based
                    ' indexes GetCell takes, with 0 left as 0 so it also means the first; CSV that
                    ' fails to load or a missing cell gives an empty string.
                    If FunctionText.Length > 0 Then
                        Dim lcsv As New Csv
                        If lcsv.LoadFromString(FunctionText) Then
                            If lngStart > 0 Then lngStart -= 1
                            If lngLen > 0 Then lngLen -= 1
                            FunctionText = lcsv.GetCell(lngStart, lngLen)
                            If FunctionText Is Nothing Then FunctionText = ""
                        Else
                            FunctionText = ""
                        End If
                    End If
                Case "csvwithheadersvalue"
                    If FunctionText.Length > 0 Then
                        Dim lcsv As New Csv
                        ' With HasColumnNames set, the first CSV row is read as column names, so
                        ' row 1 is the first data row.
                        lcsv.HasColumnNames = True
                        If lcsv.LoadFromString(FunctionText) Then
                            If lngStart > 0 Then lngStart -= 1
                            If lngLen > 0 Then lngLen -= 1
                            FunctionText = lcsv.GetCell(lngStart, lngLen)
                            If FunctionText Is Nothing Then FunctionText = ""
                        Else
                            FunctionText = ""
                        End If
                    End If


                Case "line"
                    If FunctionText.Length > 0 Then
                        Dim lList As List(Of String) = FunctionText.SplitToListCrLf(False)
                        If lngStart <= lList.Count Then
                            If lngStart > 0 Then lngStart -= 1
                            FunctionText = lList.Item(lngStart)
                        Else
                            'line does not exist
                            FunctionText = ""
                        End If
                    End If
                Case "lines"
                    If FunctionText.Length > 0 Then
                        ' Counts the lines SplitToListCrLf produces; empty text returns 0
                        ' directly.
                        FunctionText = FunctionText.SplitToListCrLf(False).Count.ToString
                    Else
                        Return "0"
                    End If
            End Select

            Return FunctionText
        Catch ex As Exception
            ReplaceError("ReplaceFunction")
            ' Any failure in a function yields an empty result, so the whole call disappears from
            ' the text.
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Looks up one fixed date, system or message value by its enclosed name and substitutes it for
    ''' every occurrence in data, comparing the name in lowercase with its enclosings removed. A
    ''' name matched by neither Select leaves strValue empty, so its placeholder is removed. Only
    ''' date, dateyesterday, datetime and datetimeutc and their aliases switch to JSON date format
    ''' under JSON encoding.
    ''' </summary>
    Private Function ReplaceFixedValue(data As String, VarNameEnclosed As String, Optional EncodeType As Integer = 0) As String
        Try
            Dim strValue As String = ""

            ' Without a name there is nothing to look for, so data is returned unchanged.
            If String.IsNullOrEmpty(VarNameEnclosed) Then Return data

            If data.IndexOf(VarNameEnclosed, StringComparison.OrdinalIgnoreCase) <> -1 Then
                Select Case VarNameEnclosed.ToLower.RemoveEnclosings(ReplaceEncloseStart, ReplaceEncloseEnd)
                    Case "date"
                        If EncodeType = EncodeTextType.isJSON Then
                            strValue = Now.DateAndTimeStringJsonFormat
                        Else
                            strValue = Now.ToShortDateString
                        End If
                    Case "dateyesterday"
                        If EncodeType = EncodeTextType.isJSON Then
                            strValue = Now.AddDays(-1).DateAndTimeStringJsonFormat
                        Else
                            strValue = Now.AddDays(-1).ToShortDateString
                        End If
                    Case "sqldate"
                        strValue = Now.DateStringSQLFormat
                    Case "sqldateyesterday"
                        strValue = Now.AddDays(-1).DateStringSQLFormat
                    Case "time"
                        strValue = Now.ToLongTimeString
                    Case "datetime", "now"
                        If EncodeType = EncodeTextType.isJSON Then
                            strValue = Now.DateAndTimeStringJsonFormat
                        Else
                            strValue = $"{Now.ToShortDateString} {Now.ToLongTimeString}"
                        End If
                    Case "datetimeutc", "nowutc"
                        If EncodeType = EncodeTextType.isJSON Then
                            strValue = Now.ToUniversalTime.DateAndTimeStringJsonFormat
                        Else
                            strValue = $"{Now.ToUniversalTime.ToShortDateString} {Now.ToUniversalTime.ToLongTimeString}"
                        End If
                    Case "timer"
                        ' Timer gives the seconds elapsed since midnight.
                        strValue = DateAndTime.Timer.ToString
                    Case "hour"
                        strValue = Now.Hour.ToString
                    Case "year"
                        strValue = Now.Year.ToString
                    Case "minute"
                        strValue = Now.Minute.ToString
                    Case "daynumber"
                        strValue = Now.Day.ToString
                    Case "sqldatetime"
                        strValue = Now.DateAndTimeStringSQLFormat
                    Case "sqldatetimeutc"
                        strValue = DateTime.Now.ToUniversalTime.DateAndTimeStringSQLFormat
                    Case "unixtimestamp"
                        ' Unix timestamps return the value itself instead of the replaced text;
                        ' callers pass the enclosed name as data, so the result is the same. The
                        ' Boolean argument asks for local time here and UTC for the utc name.
                        Dim ldate As New CkDateTime
                        ldate.SetFromCurrentSystemTime()
                        Return ldate.GetAsUnixTimeStr(True)
                    Case "unixtimestamputc"
                        Dim ldate As New CkDateTime
                        ldate.SetFromCurrentSystemTime()
                        Return ldate.GetAsUnixTimeStr(False)
                    Case "dayofweek"
                        strValue = Now.ToString("dddd")
                    Case "weekdaynumber"
                        ' DayOfWeek counts from Sunday as 0 to Saturday as 6.
                        strValue = CInt(Now.DayOfWeek).ToString
                    Case "monthnumber"
                        strValue = Now.Month.ToString
                    Case "monthname"
                        strValue = DateAndTime.MonthName(Now.Month)
                    Case "crlf"
                        strValue = vbCrLf
                    Case "cr"
                        strValue = vbCr
                    Case "lf"
                        strValue = vbLf
                    Case "tab"
                        strValue = vbTab
                    Case "esc"
                        strValue = Chr(27)
                    Case "space"
                        strValue = " "
                    Case "db_null"
                        strValue = ""
                    Case "freediskspace", "freediscspace"
                        strValue = LocalSettings.FreeDiskSpaceLocalBytes.ToString
                    Case "buildnumber"
                        strValue = LocalSettings.ApplicationBuildNumber
                    Case "root"
                        ' root is the solution's document root when the message has a solution,
                        ' otherwise the data path from local settings.
                        If EMessage IsNot Nothing Then
                            If EMessage.Solution IsNot Nothing Then
                                strValue = EMessage.Solution.DocumentRoot.EncodeTo(EncodeType)
                            Else
                                strValue = LocalSettings.DataPath.EncodeTo(EncodeType)
                            End If
                        Else
                            strValue = LocalSettings.DataPath.EncodeTo(EncodeType)
                        End If
                    Case "computername"
                        strValue = NodeName()

                    ' Message-dependent names are resolved only when a message is present, and
                    ' each also needs the related automation, source or solution, staying empty
                    ' without it.
                    Case Else
                        'if not one of our standard fixed fields, then see if we can find it in our message
                        If EMessage IsNot Nothing Then
                            Select Case VarNameEnclosed.ToLower.RemoveEnclosings(ReplaceEncloseStart, ReplaceEncloseEnd)
                                Case "lasterrornumber"
                                    strValue = EMessage.LastErrorNumber.ToString
                                Case "lasterrortext"
                                    strValue = EMessage.LastError.EncodeTo(EncodeType)
                                Case "lastactionexecutionms"
                                    strValue = EMessage.LastActionExecutionMs.ToString
                                Case "automationlog"
                                    If EMessage.Automation IsNot Nothing Then
                                        strValue = EMessage.AutomationLogString.EncodeTo(EncodeType)
                                    End If
                                Case "messagesourcename"
                                    If EMessage.MessageSource IsNot Nothing Then
                                        strValue = EMessage.MessageSource.Name.EncodeTo(EncodeType)
                                    End If
                                Case "messagesourcetype"
                                    If EMessage.MessageSource IsNot Nothing Then
                                        strValue = EMessage.MessageSource.MessageSourceTypeShortText
                                    End If
                                Case "messagesourceid"
                                    If EMessage.MessageSource IsNot Nothing Then
                                        strValue = EMessage.MessageSource._id.EncodeTo(EncodeType)
                                    End If
                                Case "automationname"
                                    If EMessage.Automation IsNot Nothing Then
                                        strValue = EMessage.Automation.Name.EncodeTo(EncodeType)
                                    End If
                                Case "automationid"
                                    If EMessage.Automation IsNot Nothing Then
                                        strValue = EMessage.Automation._id.EncodeTo(EncodeType)
                                    End If
                                Case "solutionname"
                                    If EMessage.Solution IsNot Nothing Then
                                        strValue = EMessage.Solution.Name.EncodeTo(EncodeType)
                                    End If
                                Case "solutionid"
                                    If EMessage.Solution IsNot Nothing Then
                                        strValue = EMessage.Solution._id.EncodeTo(EncodeType)
                                    End If
                                Case "solutionemail"
                                    If EMessage.Solution IsNot Nothing Then
                                        If Not String.IsNullOrEmpty(EMessage.Solution.ContactEmail) Then
                                            ' The contact email is combined with the contact name;
                                            ' if that yields nothing, the send-to address from the
                                            ' local settings is used, and a failure reading it
                                            ' leaves the value empty.
                                            strValue = EMessage.Solution.ContactEmail.EmailAddressWithName(EMessage.Solution.ContactName).EncodeTo(EncodeType)
                                        End If
                                    End If
                                    Try
                                        If strValue.Length = 0 Then strValue = LocalSettings.Settings.EmailSendTo.EncodeTo(EncodeType)
                                    Catch
                                    End Try
                                Case "solutioncontact"

                                    If EMessage.Solution IsNot Nothing Then
                                        If Not String.IsNullOrEmpty(EMessage.Solution.ContactName) Then
                                            strValue = EMessage.Solution.ContactName.EncodeTo(EncodeType)
                                        End If
                                    End If


                            End Select
                        End If

                End Select
                ' CompareMethod.Text makes the replacement case-insensitive, so any casing of the
                ' name in data is replaced.
                Return Replace(data, VarNameEnclosed, strValue, , , CompareMethod.Text)
            End If

            Return data

        Catch ex As Exception
            ReplaceError("ReplaceFixedValue")
            Return data
        End Try

    End Function

    ''' <summary>
    ''' On Error Resume Next makes a failing DateDiff return 0 instead of throwing; the interval is
    ''' lowercased before use.
    ''' </summary>
    Private Function GetDateDiff(Interval As String, Date1 As String, Date2 As String) As Integer

        On Error Resume Next
        Return DateDiff(Interval.ToLower, Date1, Date2)

    End Function

    Private Function Hyperlink(Link As String, Text As String) As String
        Try
            'Return a hyperlink for a link or email address
            Dim URL As String

            URL = Link.ExtractFirstURL
            'returns text it finds. Defaults to http if not found
            If URL.Length = 0 Then
                URL = Link.ExtractFirstEmailAddress
                If URL.Length > 0 Then
                    If Text.Length = 0 Then Text = URL
                    URL = $"mailto:{URL}"
                End If
            Else
                If Text.Length = 0 Then Text = URL
                If Not (URL.ToLower.StartsWith("http://") = True Or URL.ToLower.StartsWith("https://") = True) Then
                    URL = $"http://{URL}"
                End If
            End If

            If URL.Length > 0 Then
                Return $"<a href='{URL}' target='_blank'>{Text.HTMLEncode}</a>"
            Else
                Return ""
            End If
        Catch
            Return ""
        End Try
    End Function


    ''' <summary>
    ''' Called only from Catch blocks, where VB has set Err from the caught exception. It records
    ''' the error on this instance, reports it to SystemError tagged with the procedure name, and,
    ''' when there is a message, sets its LastErrorNumber, which the lasterrornumber fixed value
    ''' reads, and adds an error log entry.
    ''' </summary>
    Private Sub ReplaceError(FromProc As String)
        LastError = Err.Description
        LastErrorNumber = Err.Number

        SystemError($"clsFieldReplacements.{FromProc}", LastError)
        If EMessage IsNot Nothing Then
            EMessage.LastErrorNumber = LastErrorNumber
            EMessage.AddLog($"{LastError} From {FromProc}", True)
        End If
    End Sub


End Class
