Imports System.Text
Imports System.Text.RegularExpressions

''' <summary>
''' One instance serves one automation and, optionally, one message; the extraction paths call
''' EMessage members without a null check, so they need a message, while FindSelection's helper-text
''' paths mostly guard for its absence.
''' </summary>
Public Class clsFieldParsing

#Region "Private Variables"

    Private ReadOnly ThisAutomation As clsAutomation
    ''' <summary>
    ''' Positions are keyed by the field's raw, unexpanded ExtractFrom setting, so every field
    ''' reading the same source shares one 1-based "continue from here" point.
    ''' </summary>
    Private ReadOnly ExtractPoints As clsFieldParsingExtractPoints
    Private ReadOnly ExtractPointBlock As Integer
    ''' <summary>
    ''' Holds the expanded source text now being searched; FindData, ExtractData and
    ''' FindNextFieldDataSelection all read it, and JsonLoad may rewrite it to wrap a top-level
    ''' array.
    ''' </summary>
    Private Property ExtractingFrom As String = ""
    Private ReadOnly EMessage As clsMessage
    ''' <summary>
    ''' Set by every FindData call to its first regex match, or to Nothing when nothing matched; the
    ''' mask branch of ExtractData relies on the FindData call made just before it.
    ''' </summary>
    Private Match As System.Text.RegularExpressions.Match
    ''' <summary>
    ''' Extract fields in action-list order; that order defines which field counts as "next" for
    ''' block termination.
    ''' </summary>
    Private Fields As List(Of clsActionExtractField)
    ''' <summary>
    ''' Cleared at the start of each ExtractSingleField and filled by ParserError, so any nested
    ''' failure during one extraction ends up in that field's ErrorText.
    ''' </summary>
    Private ExtractError As String = ""
    ''' <summary>
    ''' Parsed JSON cached across calls; JsonLoad replaces it only when the source text differs from
    ''' JsonLastJson.
    ''' </summary>
    Private Json As Chilkat.JsonObject
    Private Property JsonLoaded As Boolean
    Private Property JsonLastJson As String = ""
    ''' <summary>
    ''' Number of characters JsonLoad prefixed when wrapping a top-level array; the prefix `{
    ''' "array": ` is 11 characters, and FindSelection subtracts this so positions in the wrapped
    ''' emit map back onto the original text.
    ''' </summary>
    Private intJsonArrayAdded As Integer

#End Region

#Region "Constructors"

    Public Sub New(ForAutomation As clsAutomation, Optional ForMessage As clsMessage = Nothing)
        ThisAutomation = ForAutomation
        ExtractPoints = New clsFieldParsingExtractPoints()
        Fields = ThisAutomation.ActionList.ExtractFields
        EMessage = ForMessage
    End Sub

#End Region

#Region "Properties"

    Public ReadOnly Property LastExtractError As String
        Get
            Return ExtractError
        End Get
    End Property

    ''' <summary>
    ''' Re-emits the cached JSON in the non-compact, LF-only form set by JsonLoad;
    ''' FindSelectionJsonPath reparses this exact text, so selection offsets are measured against it
    ''' rather than against the raw source.
    ''' </summary>
    Public ReadOnly Property LastJson As String
        Get
            Try
                If Json IsNot Nothing Then
                    If JsonLoaded Then
                        Return Json.Emit
                    Else
                        Return ""
                    End If
                Else
                    Return ""
                End If
            Catch
                Return ""
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Default indexer over the extract-point map; the class itself reads it as
    ''' LastExtractPoint(...) when resuming searches.
    ''' </summary>
    Default Public ReadOnly Property LastExtractPoint(ExtractFrom As String) As Integer
        Get
            Return ExtractPoints(ExtractFrom)
        End Get
    End Property

    ''' <summary>
    ''' Compares the stored point for the field's source with the length of the expanded source
    ''' after trimming, so trailing whitespace counts as already reached; e.g. source "abc   " with
    ''' point 3 gives True.
    ''' </summary>
    Public ReadOnly Property ReachedEnd(ThisField As clsActionExtractField) As Boolean
        Get
            Dim strExtractingFrom As String = EMessage.ReplaceFieldNames(ThisField.ExtractFrom, False)
            If LastExtractPoint(ThisField.ExtractFrom) >= strExtractingFrom.Trim.Length Then
                Return True
            Else
                Return False
            End If
        End Get
    End Property

#End Region

#Region "Extract Functions"

    ''' <summary>
    ''' Routes to block or single extraction; any exception is logged via ParserError and yields
    ''' Nothing, which callers treat as "no field".
    ''' </summary>
    Public Function ExtractField(Settings As clsActionExtractField) As clsMessageExtractedField
        Try
            If Settings.Block = False Then
                Return ExtractSingleField(Settings)
            Else
                Return ExtractBlock(Settings)
            End If
        Catch
            ParserError("ExtractField")
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Repeats single extraction of the same field, each pass after the first resuming from the
    ''' stored extract point (BlockLoops &gt; 0 forces that), and joins the pass values line by
    ''' line. The loop stops when a pass returns Nothing, a pass cancels the automation, 50000
    ''' passes are exceeded, or FindNextFieldData says the next field's marker follows with only
    ''' blanks in between.
    ''' </summary>
    Public Function ExtractBlock(ThisField As clsActionExtractField) As clsMessageExtractedField
        Dim InBlock As Boolean = True
        Dim BlockValue As String = ""
        Dim BlockLoops As Integer
        Dim LastField As clsMessageExtractedField
        Try
            Do
                ' InBlock is passed as True so the single extraction skips its whitespace
                ' trimming, keeping each row's spacing inside the joined block.
                LastField = ExtractSingleField(ThisField, InBlock, BlockLoops)
                If LastField IsNot Nothing Then
                    If LastField.CancelAutomation = False Then
                        ' Every value is followed by a line break, so two passes yielding "A" and
                        ' "B" produce "A", newline, "B", newline; a cancelling pass contributes
                        ' nothing to the joined text.
                        BlockValue &= LastField.Value & Environment.NewLine
                    Else
                        InBlock = False
                    End If
                Else
                    InBlock = False
                End If
                BlockLoops += 1
                ' Loop guard: beyond 50000 passes the block ends, an error is logged and the
                ' message source is auto-paused so the automation does not keep spinning.
                If BlockLoops > 50000 Then
                    'max loops
                    InBlock = False
                    EMessage.AddLog("Automation actions looping! Check actions list.", True, False)
                    EMessage.MessageSource.AutoPause = True
                End If
                ' Only checked while still in the block; a True result means the next field's
                ' start marker has been reached, so the following pass would read into another
                ' field's data.
                If InBlock Then
                    If FindNextFieldData(ThisField) Then
                        InBlock = False
                    End If
                End If
            Loop Until InBlock = False
            ' The returned record is the last pass's record with its Value replaced by the whole
            ' joined block, including any CancelAutomation flag that ended the loop.
            If LastField IsNot Nothing Then
                LastField.Value = BlockValue
            End If
            Return LastField
        Catch
            ParserError("ExtractBlock")
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Extracts one value for a field in stages: pick a source mode (built-in, range, JSON, then
    ''' search as the fallback), post-process non-empty text, convert by field type, apply the
    ''' default, change case, validate, then log and store on the message's record. InBlock
    ''' suppresses whitespace trimming and BlockLoops &gt; 0 makes the search resume from the stored
    ''' extract point.
    ''' </summary>
    Public Function ExtractSingleField(ThisField As clsActionExtractField, Optional InBlock As Boolean = False, Optional BlockLoops As Integer = 0) As clsMessageExtractedField
        Try
            Dim FP As Integer
            Dim EP As Integer
            Dim Extracted As String = ""
            Dim GotJsonArray As Boolean
            ' Reuses the message's existing record for this field name so repeated extractions
            ' overwrite one entry instead of adding duplicates; a missing record is created and
            ' registered first.
            Dim ExtractedField As clsMessageExtractedField = EMessage.ExtractedFields(ThisField.Name)
            If ExtractedField Is Nothing Then
                ExtractedField = New clsMessageExtractedField(ThisField)
                EMessage.ExtractedFields.Add(ExtractedField)
            End If
            ' Value is blanked before the source text is expanded and assigned to ExtractingFrom,
            ' so a failure later in the method leaves an empty value rather than the previous one.
            ExtractedField.Value = ""
            'clear any extracted data

            ExtractingFrom = EMessage.ReplaceFieldNames(ThisField.ExtractFrom, False)
            ExtractError = ""

            With ThisField
                ' Built-in values return straight away, so they skip trimming, type conversion,
                ' defaults, validation, the key-field check and the ErrorText update.
                If .ExtractBuiltIn Then
                    'using a built in field
                    ExtractedField.Value = EMessage.ReplaceFieldNames(.ExtractBuiltInField, False)
                    EMessage.AddDetailedLogWithValue($"Extracted field {.Name} with built-in value {.ExtractBuiltInField}", ExtractedField.Value, False)
                    Return ExtractedField

                ' Range mode: Top and Bottom are 1-based inclusive line numbers and Bottom is
                ' clamped to the line count; Top beyond the last line yields no data.
                ElseIf .ExtractRange = True Then
                    Dim Lines As List(Of String) = ExtractingFrom.StringLinesToList
                    If .ExtractRangeTop > Lines.Count Then
                        'no data given range outside data given
                        Extracted = ""
                    Else
                        Dim ExtractRange As New StringBuilder
                        Dim LineString As String
                        Dim Line As String
                        Dim MaxLine As Integer = .ExtractRangeBottom
                        If MaxLine > Lines.Count Then
                            MaxLine = Lines.Count
                        End If
                        For RowIndex As Integer = .ExtractRangeTop To MaxLine
                            'iterate thourgh lines
                            Line = Lines.Item(RowIndex - 1)
                            ' Left is a 1-based start column and Right is exclusive: for
                            ' "abcdefghij" with Left 3 and Right 7, Substring(2, 4) gives "cdef".
                            ' A line shorter than Left gives an empty row, and a line shorter than
                            ' Right gives everything from Left to the end of the line.
                            If Line.Length < .ExtractRangeLeft Then
                                LineString = ""
                            ElseIf Line.Length < .ExtractRangeRight Then
                                LineString = Line.Substring(.ExtractRangeLeft - 1)
                            Else
                                LineString = Line.Substring(.ExtractRangeLeft - 1, .ExtractRangeRight - .ExtractRangeLeft)
                            End If
                            If .TrimBlanks Then
                                LineString = LineString.TrimBlanks
                            End If
                            ' Rows are joined with line breaks, but the last row gets none, so the
                            ' result never ends in a newline.
                            If RowIndex < MaxLine Then
                                ExtractRange.AppendLine(LineString)
                            Else
                                ExtractRange.Append(LineString)
                            End If
                        Next
                        Extracted = ExtractRange.ToString
                    End If
                ' JSON mode: array extraction is tried first when asked for. The "_blankarray_"
                ' marker has non-zero length, so it sets GotJsonArray before being blanked, which
                ' skips the plain path lookup; only an empty return, as from a caught exception,
                ' falls back to ExtractJsonPath.
                ElseIf .ExtractJson = True Then
                    If ThisField.ExtractJsonArray Then
                        'extracted from array
                        Extracted = ExtractJsonArray(ThisField)
                        If Extracted.Length > 0 Then
                            GotJsonArray = True
                        End If
                        If Extracted = "_blankarray_" Then
                            Extracted = ""
                        End If
                    End If
                    If Not GotJsonArray Then
                        Extracted = ExtractJsonPath(ThisField).Data
                    End If

                Else
                    ' Search mode: start at the stored point when the field continues from the
                    ' last extract point or this is a later block pass, otherwise at position 1.
                    ' FindData returns the 1-based position just after the LookFor match, and
                    ' ThenLookFor is searched from there, so the data starts after both markers.
                    If .StartFromLastExtractPoint <> 0 Or BlockLoops > 0 Then
                        'must be a block loop
                        FP = LastExtractPoint(ThisField.ExtractFrom)
                    Else
                        FP = 1
                    End If
                    EP = FindData(EMessage.ReplaceFieldNames(.LookFor, False), FP, .CaseSensitive)
                    If EP > 0 AndAlso .ThenLookFor.Length > 0 Then
                        EP = FindData(EMessage.ReplaceFieldNames(.ThenLookFor, False), EP, .CaseSensitive)
                    End If
                    ' EP is 0 only when a marker was not found; note that FindData returns its
                    ' start position, not 0, when no text remains after it.
                    If EP > 0 Then
                        Dim ExtractDataResult = ExtractData(ThisField, EP)
                        If ExtractDataResult IsNot Nothing Then
                            Extracted = ExtractDataResult.Data
                            EP = ExtractDataResult.Pointer
                            ' Stores the position just past the extracted data so the next field
                            ' or block pass on this source resumes there; e.g. data starting at 6
                            ' with length 4 stores 10. Nothing is stored when a marker was not
                            ' found or ExtractData failed.
                            ExtractPoints(ThisField.ExtractFrom) = EP + Extracted.Length
                        Else
                            Extracted = ""
                        End If
                    End If
                End If

                ' Empty results skip all post-processing and conversion and go straight to the
                ' default-value step.
                If Extracted.Length > 0 Then
                    ' Non-range values are trimmed only outside blocks; range values get a plain
                    ' Trim, which strips the leading and trailing blank lines left after the
                    ' per-line trimming above.
                    If Not .ExtractRange AndAlso .TrimBlanks AndAlso Not InBlock Then
                        Extracted = Extracted.TrimBlanks
                    ElseIf .ExtractRange AndAlso .TrimBlanks Then
                        'remove empty lines
                        Extracted = Extracted.Trim()
                    End If
                    ' Removing at least as many characters as the value holds empties it; e.g.
                    ' "ABC123" with RemoveFirstXChars 3 becomes "123", then RemoveLastXChars 2
                    ' leaves "1". Each cut re-trims outside blocks because it can expose new edge
                    ' whitespace.
                    If .RemoveFirstXChars > 0 Then
                        If .RemoveFirstXChars >= Extracted.Length Then
                            Extracted = ""
                        Else
                            Extracted = Extracted.Substring(.RemoveFirstXChars)
                        End If
                        If .TrimBlanks AndAlso InBlock = False Then
                            Extracted = Extracted.Trim
                        End If
                    End If
                    If .RemoveLastXChars > 0 Then
                        If .RemoveLastXChars >= Extracted.Length Then
                            Extracted = ""
                        Else
                            Extracted = Extracted.Substring(0, Extracted.Length - .RemoveLastXChars)
                        End If
                        If .TrimBlanks AndAlso InBlock = False Then
                            Extracted = Extracted.Trim
                        End If
                    End If

                    'formatting per type
                    Select Case .FieldType
                        ' Type conversion: for numeric types, text that IsNumeric rejects becomes
                        ' empty, which lets the default value apply in the next step; string and
                        ' text values are only truncated to MaxLength when that is positive.
                        Case ExtractFieldType.TypeString, ExtractFieldType.TypeText
                            If .MaxLength > 0 Then
                                Extracted = Extracted.Truncate(.MaxLength)
                            End If
                        ' IsNumeric is tested on the raw text before NumericValueStringFromString
                        ' normalises it.
                        Case ExtractFieldType.TypeNumeric ' Number
                            If IsNumeric(Extracted) Then
                                Extracted = Extracted.NumericValueStringFromString(True)
                            Else
                                Extracted = ""
                            End If

                        ' Date, time and date-time values are re-rendered in SQL-style strings by
                        ' the string extensions, so stored values share one format whatever the
                        ' source layout.
                        Case ExtractFieldType.TypeDate
                            Extracted = Extracted.DateFromString.DateStringSQLFormat

                        Case ExtractFieldType.TypeTime
                            Extracted = Extracted.TimeFromStringAsSQLTime()

                        Case ExtractFieldType.TypeDateTime
                            Extracted = Extracted.DateFromString.DateAndTimeStringSQLFormat

                        Case ExtractFieldType.TypeBoolean
                            Extracted = Extracted.BoolFromString.ToString

                        ' Integer types normalise the numeric text first and then render it
                        ' through IntFromString.
                        Case ExtractFieldType.TypeInteger, ExtractFieldType.TypeSmallInt
                            If IsNumeric(Extracted) Then
                                Extracted = Extracted.NumericValueStringFromString(True)
                                Extracted = Extracted.IntFromString.ToString
                            Else
                                Extracted = ""
                            End If
                        ' Decimal types round to FieldTypeDecimalPlaces and format with a fixed
                        ' number of fraction digits; e.g. 3.14159 with 2 places becomes "3.14".
                        ' The integer part uses "#" digits, so 0.5 with 2 places renders as ".50",
                        ' and an exact zero is always written as "0".
                        Case ExtractFieldType.TypeDecimal, ExtractFieldType.TypeSingle, ExtractFieldType.TypeDouble
                            If IsNumeric(Extracted) Then
                                Extracted = Extracted.NumericValueStringFromString(True)
                                Dim DblVal As Double = Extracted.DblFromString
                                If DblVal <> 0 Then
                                    If .FieldTypeDecimalPlaces > 0 Then
                                        DblVal = Math.Round(DblVal, .FieldTypeDecimalPlaces)
                                        Extracted = DblVal.ToString("###########." & New String("0"c, .FieldTypeDecimalPlaces))
                                    Else
                                        Extracted = DblVal.ToString
                                    End If
                                Else
                                    Extracted = "0"
                                End If
                            Else
                                Extracted = ""
                            End If

                    End Select
                End If

                ' The default is applied after type conversion, so both missing data and failed
                ' conversions fall back to it; the expanded default is not itself type-converted.
                If Extracted.Length = 0 AndAlso .DefaultValue.Length > 0 Then
                    Extracted = EMessage.ReplaceFieldNames(.DefaultValue, False)
                End If
                ' Case changes run after the default step, so a default value is also upper-,
                ' lower- or proper-cased for string and text fields.
                If .FieldType = ExtractFieldType.TypeString Or .FieldType = ExtractFieldType.TypeText Then
                    'text cases 
                    Select Case .ChangeCase
                        Case eTextCase.Upper
                            Extracted = Extracted.ToUpper

                        Case eTextCase.Lower
                            Extracted = Extracted.ToLower

                        Case eTextCase.Proper
                            Extracted = StrConv(Extracted, VbStrConv.ProperCase)
                    End Select
                End If

                ' ValidateOption 0 requires a value (numeric types also reject anything Val reads
                ' as 0, and dates reject Date.MinValue); 1 requires a number within
                ' ValidateLow..ValidateHigh inclusive, so "11" fails a 1 to 10 range; 2 requires a
                ' match with one of the non-empty tokens.
                If .Validate Then
                    'two types of validation
                    Dim InvalidData As Boolean = False
                    Select Case .ValidateOption
                        Case 0
                            'cannot be null
                            Select Case .FieldType
                                ' Because Val is used, a genuine zero such as "0.00" counts as
                                ' missing under this option.
                                Case ExtractFieldType.TypeNumeric, ExtractFieldType.TypeInteger, ExtractFieldType.TypeDecimal, ExtractFieldType.TypeSmallInt, ExtractFieldType.TypeSingle, ExtractFieldType.TypeDouble
                                    If Extracted.Length = 0 Then
                                        InvalidData = True
                                    ElseIf Val(Extracted) = 0 Then
                                        InvalidData = True
                                    End If
                                Case ExtractFieldType.TypeDate, ExtractFieldType.TypeDateTime
                                    If Extracted.DateFromString = Date.MinValue Then
                                        InvalidData = True
                                    End If

                                Case Else
                                    If Extracted.Length = 0 Then
                                        InvalidData = True
                                    End If
                            End Select

                        Case 1
                            'range
                            If IsNumeric(Extracted) Then
                                If Val(Extracted) < Convert.ToDouble(.ValidateLow) Or Val(Extracted) > Convert.ToDouble(.ValidateHigh) Then
                                    InvalidData = True
                                End If
                            Else
                                'not number
                                InvalidData = True
                            End If

                        ' Tokens are compared according to field type: strings exactly and
                        ' case-sensitively, numbers by Val, dates by calendar day, times by their
                        ' SQL time form, date-times exactly, and booleans case-insensitively; a
                        ' field type not listed here never matches.
                        Case 2
                            'list
                            Dim ValidData As Boolean = False
                            For Each Tok In .ValidateTokensList
                                If Tok.Length > 0 Then
                                    'check tokens
                                    Select Case .FieldType
                                        Case ExtractFieldType.TypeString, ExtractFieldType.TypeText
                                            If Extracted = Tok Then
                                                ValidData = True
                                            End If

                                        Case ExtractFieldType.TypeNumeric, ExtractFieldType.TypeInteger, ExtractFieldType.TypeDecimal, ExtractFieldType.TypeSmallInt, ExtractFieldType.TypeSingle, ExtractFieldType.TypeDouble
                                            If Val(Extracted) = Val(Tok) Then
                                                ValidData = True
                                            End If

                                        Case ExtractFieldType.TypeDate
                                            If Extracted.DateFromString.Date = Tok.DateFromString.Date Then
                                                ValidData = True
                                            End If

                                        Case ExtractFieldType.TypeTime
                                            If Extracted.TimeFromStringAsSQLTime = Tok.TimeFromStringAsSQLTime Then
                                                ValidData = True
                                            End If

                                        Case ExtractFieldType.TypeDateTime
                                            If Extracted.DateFromString = Tok.DateFromString Then
                                                ValidData = True
                                            End If

                                        Case ExtractFieldType.TypeBoolean
                                            If Extracted.ToLower = Tok.ToLower Then
                                                ValidData = True
                                            End If
                                    End Select
                                End If
                                If ValidData Then Exit For
                            Next
                            If ValidData = False Then InvalidData = True

                    End Select

                    ' ValidateAction 0 replaces invalid data with the expanded default, even when
                    ' that is empty; 1 keeps the value but flags CancelAutomation, which
                    ' ExtractBlock treats as the end of a block; any other action leaves the value
                    ' unchanged.
                    If InvalidData Then
                        Select Case .ValidateAction
                            Case 0
                                'default
                                Extracted = EMessage.ReplaceFieldNames(.DefaultValue, False)
                                EMessage.AddDetailedLog($"Field {.Name} set to default because it contains invalid data", False)

                            Case 1
                                'cancel automation
                                EMessage.AddDetailedLog($"Automation cancelled because {.Name} contains invalid data", False)
                                ExtractedField.CancelAutomation = True

                        End Select
                    End If
                End If

            End With

            ' Unnamed fields are not logged; empty results are logged as "No Data".
            If ThisField.Name.Length > 0 Then
                EMessage.AddDetailedLogWithValue($"Extracted{IIf(InBlock, " repeating", "")} field {ThisField.Name} value",
                                             IIf(Extracted.Length > 0, Extracted, "No Data").ToString, False)
            End If
            ' With database updates enabled, an empty key field flags the message so the update is
            ' skipped, but the empty value is still stored below.
            If EMessage.Automation.ActionList.DatabaseUpdateEnabled AndAlso ThisField.KeyExists AndAlso Extracted.Length = 0 Then
                EMessage.AddLog($"Key field {ThisField.Name} was empty. Database will not be updated.", False, False)
                EMessage.SQLKeyFieldBlank = True
            End If
            ' ErrorText carries whatever ParserError recorded during this extraction, so a value
            ' and an error text can be stored together.
            ExtractedField.Value = Extracted
            ExtractedField.ErrorText = ExtractError
            Return ExtractedField
        Catch
            ParserError("ExtractField")
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Applies the field's "until" rule from a 1-based data start FP, which is turned into a
    ''' 0-based index at once; result.Pointer keeps the 1-based start and is shifted where leading
    ''' blanks are skipped or the data lies before FP. OutOfBlock marks that the terminator was not
    ''' found, which FindSelection uses to end a block.
    ''' </summary>
    Private Function ExtractData(ThisField As clsActionExtractField, FP As Integer) As clsFieldParsingExtractedData
        Try
            Dim result As New clsFieldParsingExtractedData()
            result.Pointer = FP
            FP -= 1
            Dim EP As Integer

            With ThisField
                If .Until_EndOfBody Then
                    'Extract to end of body
                    If FP < ExtractingFrom.Length Then
                        result.Data = ExtractingFrom.Substring(FP)
                    End If

                ElseIf .Until_EndOfLine Then
                    'extract to end of line
                    If FP < ExtractingFrom.Length Then
                        result.Data = ExtractingFrom.Substring(FP)
                        result.Data = result.Data.ExtractToEndOfLine
                    End If

                ' FindData with UpTo returns the 1-based start of the terminator, and FP is the
                ' 0-based start of the data, so EP - FP - 1 characters lie between them; e.g. FP 6
                ' and a terminator at 11 take 4 characters. The stop words are used as a
                ' case-insensitive regex without field-name expansion.
                ElseIf .Until_TheseWords Then
                    'until other words
                    'may have multiple words to stop at
                    EP = FindData(.UntilTheseWords, FP + 1, False, True)
                    If EP > 0 Then
                        If FP < ExtractingFrom.Length Then
                            result.Data = ExtractingFrom.Substring(FP, EP - FP - 1)
                        End If
                    Else
                        'whole field extracted
                        result.OutOfBlock = True
                    End If

                ' The listed characters are escaped into a regex character class; when none
                ' occurs, a "<end>" entry in the list makes the rest of the text the value instead
                ' of returning nothing.
                ElseIf .Until_AnyChars Then
                    'extract UNTILANYTHESECHARS
                    EP = FindData("[" & PreparePattern(.UntilAnyOfTheseChars) & "]", FP + 1, False, True)
                    If EP > 0 Then
                        If FP < ExtractingFrom.Length Then
                            result.Data = ExtractingFrom.Substring(FP, EP - FP - 1)
                        End If
                    Else
                        If .UntilAnyOfTheseChars.ContainsCaseInsensitive("<end>") Then
                            result.Data = ExtractingFrom.Substring(FP)
                        End If
                        'whole field extracted
                        result.OutOfBlock = True
                    End If


                ' Leading blanks are skipped first and Pointer is moved forward by their count,
                ' then up to UntilThisManyChars characters are taken; e.g. "   12345" with a limit
                ' of 3 gives "123" and moves Pointer on by 3.
                ElseIf .Until_ThisMany Then
                    'THISMANY
                    Dim StrTemp As String = ExtractingFrom.Substring(FP)
                    Dim StartingBlanks As Integer
                    StrTemp = StrTemp.TrimFirst(StartingBlanks)
                    result.Data = StrTemp.Substring(0, Math.Min(.UntilThisManyChars, StrTemp.Length))
                    result.Pointer += StartingBlanks

                ' No extraction rule for this mode here; the result keeps its constructed values.
                ElseIf .Until_NextBlankLine Then
                    'UNTILNEXTBLANKLINE

                ElseIf .ExtractMask Then
                    If Match IsNot Nothing Then
                        result.Data = Match.Value
                        result.Pointer -= result.Data.Length
                    End If

                ' Derives the closing tag from the opening LookFor by dropping its first character
                ' and prefixing "</": "<td>" becomes "</td>"; the data runs up to that tag.
                ElseIf .Until_EndTag Then 'UNTILENDTAG
                    'find the end tag...
                    Dim strEndTag As String
                    If EMessage IsNot Nothing Then
                        strEndTag = EMessage.ReplaceFieldNames(.LookFor, False)
                    Else
                        strEndTag = .LookFor
                    End If
                    strEndTag = $"</{strEndTag.Substring(1)}"
                    EP = FindData(strEndTag, FP + 1, False, True)
                    If EP > 0 And FP < ExtractingFrom.Length Then
                        result.Data = ExtractingFrom.Substring(FP, EP - FP - 1)
                    Else
                        'whole field extracted
                        result.OutOfBlock = True
                    End If

                End If
            End With
            Return result
        Catch
            ParserError("ExtractData")
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Turns a JSON array into CSV text. Once the path has been rewritten to hold an "[x]"
    ''' placeholder, each element whose object holds only scalar members becomes one row with a
    ''' column per member, while any other element goes into row 0 at its own column, so ["x","y"]
    ''' yields the single row "x,y". Rows are separated by LF and the trailing LF is removed.
    ''' </summary>
    Private Function ExtractJsonArray(ThisField As clsActionExtractField) As String
        Try
            ' The path is saved before the element count rewrites it with "[x]", and is restored
            ' after the loop so the field's setting is left as configured.
            Dim PrevPath = ThisField.ExtractJsonPath
            Dim intCount As Integer = ExtractJsonArrayElements(ThisField)
            If intCount > 0 Then
                Dim strJsonPath As String = ""
                Dim strExtractJsonPath As String
                Dim csv As New Chilkat.Csv()
                csv.Crlf = False
                csv.HasColumnNames = False

                If EMessage IsNot Nothing Then
                    ' Read after the count has rewritten ExtractJsonPath, so the expanded path
                    ' already carries the "[x]" placeholder replaced per index below.
                    strJsonPath = EMessage.ReplaceFieldNames(ThisField.ExtractJsonPath, False)
                Else
                    strJsonPath = ThisField.ExtractJsonPath
                End If
                For idx As Integer = 0 To intCount - 1
                    strExtractJsonPath = strJsonPath.Replace("[x]", $"[{idx}]")
                    If BasicJsonObjectAtPath(strExtractJsonPath) Then
                        ' Each member is read by temporarily pointing the field's path at that
                        ' member and emitting compactly, so nested values stay on one CSV cell.
                        ThisField.TrimBlanks = False
                        Dim obj As Chilkat.JsonObject = Json.ObjectOf(strExtractJsonPath)
                        For idx2 As Integer = 0 To obj.Size - 1
                            ThisField.ExtractJsonPath = $"{strExtractJsonPath}.{obj.NameAt(idx2)}"
                            csv.SetCell(idx, idx2, ExtractJsonPath(ThisField, False, True).Data)
                        Next
                    Else
                        ThisField.ExtractJsonPath = strExtractJsonPath
                        csv.SetCell(0, idx, ExtractJsonPath(ThisField, False, True).Data)
                    End If
                Next
                ThisField.ExtractJsonPath = PrevPath
                Return csv.SaveToString.TrimEndIfEqualTo(vbLf)

            Else
                Return "_blankarray_"
            End If
        Catch
            ParserError("ExtractJsonArray")
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' True only when the path is a JSON object (type 3) with no member that is itself an object
    ''' (3) or an array (4); any other type or an exception gives False.
    ''' </summary>
    Private Function BasicJsonObjectAtPath(Path As String) As Boolean
        Try
            If Json.JsonTypeOf(Path) = 3 Then
                'is an object
                Dim obj As Chilkat.JsonObject = Json.ObjectOf(Path)
                Dim intType As Integer
                For idx As Integer = 0 To obj.Size - 1
                    intType = obj.TypeAt(idx)
                    If intType = 3 Or intType = 4 Then
                        'not array or object properties in the object
                        Return False
                    End If
                Next
                Return True
            End If
            Return False
        Catch
            Return False
        End Try
    End Function

#End Region

#Region "Block Extract Parsing"

    ''' <summary>
    ''' Decides whether a block should stop: True means the next field's start marker comes next
    ''' with only blanks between it and this field's stored point. Following fields on the same
    ''' source are tried in order until one's LookFor (and ThenLookFor, if set) is found, searching
    ''' with UpTo so EP is the marker's start. No next field gives False, a next field on a
    ''' different source gives True, and an exception gives True so the block ends.
    ''' </summary>
    Public Function FindNextFieldData(ThisField As clsActionExtractField) As Boolean
        'used to test if there is data beween two extracrted fields, or in the next extracted field if these terminators are not found
        Dim EP As Integer
        Try
            Dim NextField = NextExtractedField(ThisField)

            If NextField Is Nothing Then
                Return False
            End If
            If NextField.ExtractFrom <> ThisField.ExtractFrom Then
                Return True
                'a different extract from point. Assume True for now.
            End If
            Do
                With NextField
                    Dim FindPoint As Integer
                    If Not .ExtractBuiltIn Then
                        If .StartFromLastExtractPoint <> 0 Then
                            FindPoint = ExtractPoints(NextField.ExtractFrom)
                        Else
                            FindPoint = 1
                        End If
                        ' FindData reads the shared ExtractingFrom, so it is reset to this field's
                        ' expanded source before each search.
                        ExtractingFrom = EMessage.ReplaceFieldNames(ThisField.ExtractFrom, False)
                        EP = FindData(EMessage.ReplaceFieldNames(.LookFor, False), FindPoint, .CaseSensitive, True)
                        If EP > 0 AndAlso .ThenLookFor.Length > 0 Then
                            If FindData(EMessage.ReplaceFieldNames(.ThenLookFor, False), EP, .CaseSensitive, True) = 0 Then
                                'not found
                                EP = 0
                            End If
                        End If
                    End If
                End With
                NextField = NextExtractedField(NextField)
                ' Only fields that read the same source can end this block, so reaching a field on
                ' another source ends the scan.
                If NextField IsNot Nothing AndAlso NextField.ExtractFrom <> ThisField.ExtractFrom Then
                    NextField = Nothing
                End If
            Loop Until NextField Is Nothing Or EP > 0

            ' The gap runs from the stored point up to the marker; e.g. stored point 20 and marker
            ' at 23 give Substring(19, 3), characters 20 to 22. Any non-blank text there means the
            ' block still has data, so the method returns False.
            If (EP > 0 And EP > ExtractPoints(ThisField.ExtractFrom)) Then
                Dim TestGap As String = ExtractingFrom.Substring(ExtractPoints(ThisField.ExtractFrom) - 1, EP - ExtractPoints(ThisField.ExtractFrom))
                If TestGap.TrimBlanks.Length = 0 Then
                    'no data between so keep searching
                    Return True
                End If
            End If
        Catch
            ParserError("FindNextFieldData")
            Return True
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Returns the first field after the one with this name whose name differs, so consecutive
    ''' duplicates of the name are skipped; Nothing when the name is last or absent.
    ''' </summary>
    Private Function NextExtractedField(ThisField As clsActionExtractField) As clsActionExtractField
        Try
            Dim GotField As Boolean = False
            For Each Field As clsActionExtractField In Fields
                With Field
                    If .Name = ThisField.Name Then
                        GotField = True
                    Else
                        If GotField Then
                            Return Field
                        End If
                    End If
                End With
            Next
            Return Nothing
        Catch
            Return Nothing
        End Try
    End Function

#End Region

#Region "Selection Cursor Extract Parsing"


    ''' <summary>
    ''' Selection-time counterpart of FindNextFieldData, working from a field index and a position
    ''' rather than stored points. A position at or past the end of the text returns True, fields
    ''' with no LookFor are skipped, and the fields checked are not limited to the same source. An
    ''' exception returns False.
    ''' </summary>
    Private Function FindNextFieldDataSelection(CurrentPos As Integer, CurrentFieldIndex As Integer) As Boolean
        'used to test if there is data beween two extracrted fields, or in the next extracted field if these terminators are not found
        Dim EP As Integer
        Dim FindPoint As Integer

        Try
            If CurrentPos >= ExtractingFrom.Length Then
                Return True
            End If
            Dim FieldCount As Integer = Fields.Count
            Dim FieldCounter As Integer = CurrentFieldIndex + 1
            If FieldCounter >= FieldCount Then
                Return False
            End If
            Do
                With Fields.Item(FieldCounter)
                    If .StartFromLastExtractPoint <> 0 Then
                        FindPoint = CurrentPos
                    Else
                        FindPoint = 1
                    End If
                    If .LookFor.Length > 0 Then
                        Dim LookFor As String
                        If EMessage IsNot Nothing Then
                            LookFor = EMessage.ReplaceFieldNames(.LookFor, False)
                        Else
                            LookFor = .LookFor
                        End If
                        EP = FindData(LookFor, FindPoint, .CaseSensitive, True)
                        If EP > 0 AndAlso .ThenLookFor.Length > 0 Then
                            If EMessage IsNot Nothing Then
                                LookFor = EMessage.ReplaceFieldNames(.ThenLookFor, False)
                            Else
                                LookFor = .ThenLookFor
                            End If
                            If FindData(LookFor, EP, .CaseSensitive, True) = 0 Then
                                'not found
                                EP = 0
                            End If
                        End If
                    End If
                End With
                FieldCounter += 1
            Loop Until FieldCounter >= FieldCount Or EP > 0
            ' Same gap test as in block extraction: only blanks between CurrentPos and the next
            ' marker mean the current block should stop.
            If EP > 0 And EP > CurrentPos Then
                Dim TestGap As String = ExtractingFrom.Substring(CurrentPos - 1, EP - CurrentPos)
                If TestGap.TrimBlanks.Length = 0 Then
                    'no data between so keep searching
                    Return True
                End If
                Return False
            Else
                Return False
            End If
        Catch
            ParserError("FindNextFieldDataSelection")
            Return False
        End Try
    End Function

#End Region

#Region "General Extract Parsing"

    ''' <summary>
    ''' Returns a 1-based position in ExtractingFrom. With UpTo False it points just after the
    ''' match, with UpTo True at the match's start, and it gives 0 when nothing matches. Two cases
    ''' return StartFrom instead: a start beyond the text, and an exception such as an invalid
    ''' pattern. StartFrom 0 is treated as 1.
    ''' </summary>
    Private Function FindData(FindWhat As String, Optional StartFrom As Integer = 0, Optional CaseSensitive As Boolean = False, Optional UpTo As Boolean = False) As Integer
        '* To find data in the string starting from a given point.
        '* If the find pattern is * or . (or blank) then we search for the first non blank character.
        '* Otherwise the pattern is used as a regex.

        Try
            Dim RegEx As Text.RegularExpressions.Regex
            Dim intPointer As Integer
            Dim StringToExtractFrom As String
            Dim TrimBlanksResult As Integer

            If StartFrom = 0 Then
                StartFrom = 1
            End If

            If StartFrom > 1 Then
                If StartFrom <= ExtractingFrom.Length Then
                    StringToExtractFrom = ExtractingFrom.Substring(StartFrom - 1)
                Else
                    StringToExtractFrom = ""
                End If
            Else
                StringToExtractFrom = ExtractingFrom
            End If

            ' With no text left to search, the start position is returned rather than 0, so
            ' callers see the end of text as found.
            If StringToExtractFrom.Length = 0 Then
                Return StartFrom
            End If

            ' "*", "." and an empty pattern all mean "first non-whitespace character", and for
            ' those the pointer stays on that character rather than moving past it.
            If FindWhat = "*" Or FindWhat = "." Or FindWhat.Length = 0 Then
                'search for any char
                FindWhat = "\S"
            Else
                FindWhat = CRLFReplace(FindWhat)
                ' A pattern made only of line feeds (from "<blankline>") is searched literally to
                ' keep exact line endings: first as LF pairs, then as CRLF pairs, returning the
                ' 1-based position of the first line break.
                If FindWhat.Contains(vbLf & vbLf) AndAlso Not FindWhat.ContainsAnythingOtherThan(vbLf) Then
                    'only line feeds, so we will do a raw search to preserve the second line ending
                    Dim PP As Integer = StringToExtractFrom.IndexOf(FindWhat)
                    If PP <> -1 Then
                        Return StartFrom + PP
                    Else
                        FindWhat = FindWhat.Replace(vbLf, vbCrLf)
                        PP = StringToExtractFrom.IndexOf(FindWhat)
                        If PP <> -1 Then
                            Return StartFrom + PP
                        Else
                            Return 0
                        End If
                    End If
                End If
            End If

            'find pointer to the start of data to find
            Dim strOptions As RegexOptions
            ' Matching is case-insensitive unless CaseSensitive is set; the zero value of
            ' RegexOptions means no options.
            If CaseSensitive = False Then
                strOptions = RegexOptions.IgnoreCase
            End If

            RegEx = New Text.RegularExpressions.Regex(FindWhat, strOptions)
            ' The regex runs on the text with leading blanks removed, and the removed count is
            ' added back so the pointer refers to the untrimmed text; e.g. from 1 with nothing
            ' trimmed, a ":" matched at index 2 gives 1 + 2 + 0 + 1 = 4.
            Dim strTrimmedEx As String = StringToExtractFrom.TrimFirst(TrimBlanksResult)
            If RegEx.IsMatch(strTrimmedEx) Then
                Dim MC As MatchCollection = RegEx.Matches(strTrimmedEx)
                If MC.Count > 0 Then
                    Me.Match = MC(0)
                    If UpTo = False Then
                        intPointer = StartFrom + Me.Match.Index + TrimBlanksResult
                        If FindWhat <> "\S" Then
                            intPointer += Me.Match.Length
                        End If
                    Else
                        intPointer = StartFrom + Me.Match.Index + TrimBlanksResult
                    End If
                Else
                    Me.Match = Nothing
                End If
            Else
                Me.Match = Nothing
            End If

            Return intPointer

        Catch
            ParserError("FindData")
            Return StartFrom
        End Try

    End Function

    Public ReadOnly Property CountCRLF(strData As String) As Integer
        Get
            Return strData.CountCRLF
        End Get
    End Property

    Public ReadOnly Property CountStartingBlanks(strData As String) As Integer
        Get
            Return strData.CountStartingBlanks
        End Get
    End Property

    ''' <summary>
    ''' Turns placeholder tokens in a search pattern into regex escapes, e.g. "Total&lt;TAB&gt;"
    ''' becomes "Total\t". A pattern made only of "&lt;blankline&gt;" tokens instead becomes literal
    ''' LF pairs, which FindData searches without regex. In mixed patterns "&lt;BLANKLINE&gt;"
    ''' becomes two whitespace characters, matched case-insensitively.
    ''' </summary>
    Private Function CRLFReplace(strData As String) As String
        Try
            If strData.ContainsCaseInsensitive("<blankline>") Then
                Dim AfterReplace As String = strData.ReplaceCaseInsensitive("<blankline>", vbLf & vbLf)
                If Not AfterReplace.ContainsAnythingOtherThan(vbLf) Then
                    Return AfterReplace
                End If
            End If
            strData = strData.ReplaceCaseInsensitive("<TAB>", "\t")
            strData = strData.ReplaceCaseInsensitive("<ESC>", "\e")
            strData = strData.ReplaceCaseInsensitive("<CR>", "\r")
            strData = strData.ReplaceCaseInsensitive("<LF>", "\n")
            strData = strData.ReplaceCaseInsensitive("<CRLF>", "\r\n")
            strData = strData.ReplaceCaseInsensitive("<BLANKLINE>", "\s{2}")
            strData = strData.ReplaceCaseInsensitive("<NEWLINE>", "[\r\n|\n]")
            Return strData
        Catch
            Return strData
        End Try
    End Function

    ''' <summary>
    ''' Builds the contents of a regex character class from a literal character list: Regex.Escape
    ''' goes first so the list's own characters are literal, then tokens become control characters
    ''' and "&lt;END&gt;" is dropped because it is a flag, not a character. "-", "]" and "}" are
    ''' escaped afterwards because Regex.Escape leaves them alone, and "-" or "]" would otherwise
    ''' form a range or close the class.
    ''' </summary>
    Private Function PreparePattern(strPattern As String) As String
        Try
            strPattern = System.Text.RegularExpressions.Regex.Escape(strPattern)
            strPattern = strPattern.ReplaceCaseInsensitive("<CR>", "\r")
            strPattern = strPattern.ReplaceCaseInsensitive("<LF>", "\n")
            strPattern = strPattern.ReplaceCaseInsensitive("<TAB>", "\t")
            strPattern = strPattern.ReplaceCaseInsensitive("<CRLF>", "\r\n")
            strPattern = strPattern.ReplaceCaseInsensitive("<NEWLINE>", "[\r\n|\n]")
            strPattern = strPattern.ReplaceCaseInsensitive("<BLANKLINE>", "\s{2}")
            strPattern = strPattern.ReplaceCaseInsensitive("<END>", "")
            strPattern = EscapeRegex(strPattern, "-")
            strPattern = EscapeRegex(strPattern, "]")
            strPattern = EscapeRegex(strPattern, "}")
            Return strPattern
        Catch
            Return strPattern
        End Try
    End Function

    ''' <summary>
    ''' Prefixes a backslash to every occurrence of the character, unless one occurrence is already
    ''' escaped, in which case the pattern is returned unchanged.
    ''' </summary>
    Private Function EscapeRegex(strPattern As String, Character As String) As String
        Try
            If strPattern.Contains(Character) AndAlso Not strPattern.Contains("\" & Character) Then
                strPattern = strPattern.Replace(Character, "\" & Character)
            End If
            Return strPattern
        Catch
            Return strPattern
        End Try
    End Function

#End Region

#Region "FindExtractPoint"

    Public Sub ClearSelectionPoints()
        For Each ThisField In Fields
            ThisField.SelectionStart = 0
            ThisField.SelectionLength = 0
        Next
    End Sub

    ''' <summary>
    ''' Recomputes selections for all fields over the helper text and reports whether anything
    ''' moved. Extract points are cleared first and fields run in list order, so a field continuing
    ''' from the last extract point starts after the earlier fields' selections. Change is detected
    ''' by comparing the sums of all starts and lengths before and after.
    ''' </summary>
    Public Function RefreshSelectionPoints(HelperMessage As String) As Boolean
        'Purpose: This procedure finds the cursor locations
        Try
            Dim intHOldSelStart As Integer
            Dim intHOldSelLength As Integer
            Dim intHNewSelStart As Integer
            Dim intHNewSelLength As Integer

            ExtractPoints.Clear()

            Fields = ThisAutomation.ActionList.ExtractFields
            If Fields Is Nothing Then Return False
            'check for changes in findpoints before
            For Each ThisField As clsActionExtractField In Fields
                intHOldSelStart += ThisField.SelectionStart
                intHOldSelLength += ThisField.SelectionLength
            Next

            ExtractingFrom = HelperMessage
            For Each ThisField As clsActionExtractField In Fields
                Dim SelectionFound As Boolean = FindSelection(ThisField)
                intHNewSelStart += ThisField.SelectionStart
                intHNewSelLength += ThisField.SelectionLength
            Next

            If intHNewSelStart <> intHOldSelStart Or intHNewSelLength <> intHOldSelLength Then
                Return True
            Else
                Return False
            End If

        Catch
            ParserError("FindExtractPoint")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Works out the 0-based SelectionStart and SelectionLength of a field inside the helper text
    ''' in ExtractingFrom, repeating the extraction steps while tracking positions. Built-in fields
    ''' get no selection. JSON fields are located through FindSelectionJsonPath. Search fields loop
    ''' like a block, advancing the shared extract point, and stop when the terminator is missing,
    ''' no progress is made or the next field's marker follows. Returns True when a data position
    ''' was found and sets SelectionChanged by comparing with the old selection.
    ''' </summary>
    Private ReadOnly Property FindSelection(ThisField As clsActionExtractField) As Boolean
        Get
            'Purpose: This procedure finds the cursor locations
            Try
                Dim FP As Integer
                Dim extractedData As String = ""
                Dim NewPointer As Integer
                Dim intLoops As Integer
                Dim PreSelection As Integer
                Dim intDelim As Integer
                Dim intCRLFCount As Integer
                Dim InBlock As Boolean
                Dim PSStartPoint As Integer
                Dim BlockStartPoint As Integer
                Dim BlockEndPoint As Integer
                Dim OldSelLength As Integer = ThisField.SelectionLength
                Dim OldSelStart As Integer = ThisField.SelectionStart
                'check if any data given
                If ExtractingFrom.Length = 0 Then Return False

                If ThisField.ExtractBuiltIn Then
                    Return False
                    'fields cannot have selections
                End If

                If ThisField.ExtractRange Then
                    'the selection is not determined by the find pointer as is not expected to change
                    ThisField.SelectionStart = ThisField.ExtractRangeLeft + ThisField.ExtractRangeTop
                    ThisField.SelectionLength = ThisField.ExtractRangeRight + ThisField.ExtractRangeBottom
                    If ThisField.SelectionLength > ThisField.SelectionStart Then
                        Return True
                    Else
                        Return False
                    End If
                End If

                ThisField.SelectionLength = 0
                ThisField.SelectionStart = 0
                With ThisField
                    InBlock = .Block
                    Do
                        extractedData = ""
                        intDelim = 0
                        ' JSON fields are treated as a single instance; values are read with
                        ' helper escaping so their lengths match the JSON text as it appears in
                        ' the helper.
                        If ThisField.ExtractJson Then
                            InBlock = False
                            'must be one instance
                            Dim jpDataObject = ExtractJsonPath(ThisField, True)
                            extractedData = jpDataObject.Data
                            If extractedData.Length > 0 Then
                                If .TrimBlanks AndAlso Not extractedData.StartsWith("{") AndAlso Not extractedData.StartsWith("[") Then
                                    extractedData = extractedData.TrimBlanks
                                End If
                                If .RemoveFirstXChars > 0 Then
                                    'option to remove X characters from beginning.
                                    If .RemoveFirstXChars >= extractedData.Length Then
                                        extractedData = ""
                                    Else
                                        extractedData = extractedData.Substring(.RemoveFirstXChars)
                                    End If
                                End If
                                If .RemoveLastXChars > 0 Then
                                    'option to remove X characters from the end.
                                    If .RemoveLastXChars >= extractedData.Length Then
                                        extractedData = ""
                                    Else
                                        extractedData = extractedData.Substring(0, extractedData.Length - .RemoveLastXChars)
                                    End If
                                End If
                            Else
                                extractedData = ""
                            End If
                            ' The start comes from the marker position in the re-emitted JSON
                            ' minus the array-wrapper prefix, moved on by RemoveFirstXChars;
                            ' JsonPadding widens the length to cover the line breaks in emitted
                            ' objects and arrays.
                            If JsonLoaded Then
                                FP = FindSelectionJsonPath(.ExtractJsonPath) - intJsonArrayAdded
                                intDelim = jpDataObject.JsonPadding
                                FP += .RemoveFirstXChars
                            Else
                                FP = 0
                            End If
                            NewPointer = FP + extractedData.Length
                        Else
                            'find the FindWhat in the ExtractFrom text in the AutoExtract window and assign to extraction point
                            If .StartFromLastExtractPoint > 0 Or intLoops > 0 Then
                                'need to start searching the entered fields area from when the last data was extracted
                                FP = ExtractPoints(.ExtractFrom)
                            Else
                                FP = 1
                            End If
                            FP = FindData(.LookFor, FP, .CaseSensitive)
                            If FP > 0 AndAlso .ThenLookFor.Length > 0 Then
                                FP = FindData(.ThenLookFor, FP, .CaseSensitive)
                            End If
                            If FP > 0 Then
                                Dim ExtractDataResult = ExtractData(ThisField, FP)
                                If ExtractDataResult IsNot Nothing Then
                                    extractedData = ExtractDataResult.Data
                                    FP = ExtractDataResult.Pointer
                                    If ExtractDataResult.OutOfBlock OrElse extractedData.Length = 0 Then
                                        'end of block
                                        InBlock = False
                                    End If
                                Else
                                    InBlock = False
                                End If
                                ' PSStartPoint remembers where the first pass's data began and
                                ' BlockStartPoint copies it, while each pass moves the shared
                                ' extract point past its data so the next pass continues after it.
                                If InBlock Then
                                    If PSStartPoint = 0 Then
                                        PSStartPoint = FP
                                    End If
                                    If BlockStartPoint = 0 Then
                                        BlockStartPoint = PSStartPoint
                                    End If
                                    ExtractPoints(.ExtractFrom) = FP + extractedData.Length
                                End If
                            Else
                                InBlock = False
                            End If
                            ' A pass starting at the same position as the previous one has made no
                            ' progress, so the block ends instead of finding the same data again.
                            If PreSelection > 0 Then
                                If InBlock AndAlso PreSelection = FP Then
                                    'this selection has not changed the existing selection start point so loop ends
                                    InBlock = False
                                End If
                            End If
                            PreSelection = FP
                            intLoops += 1
                            'need to check the next field data fetch and if it finds the next terminator then we need to not look for any more data
                            If InBlock AndAlso FindNextFieldDataSelection(ExtractPoints(.ExtractFrom), ThisAutomation.ActionList.ExtractFieldIndex(.Name)) Then
                                InBlock = False
                            End If
                            If extractedData.Length > 0 Then
                                ' The start moves past the leading blanks that trimming removes,
                                ' and the line breaks counted in the untrimmed data are added to
                                ' the end position along with the trimmed length.
                                If .TrimBlanks Then
                                    'trim the blanks and return any extra point syntax within the set variable
                                    FP += extractedData.CountStartingBlanks
                                    intCRLFCount = extractedData.CountCRLF
                                    extractedData = extractedData.TrimBlanks
                                End If
                                If .RemoveFirstXChars > 0 Then
                                    'option to remove X characters from beginning.
                                    FP += .RemoveFirstXChars
                                    If .RemoveFirstXChars >= extractedData.Length Then
                                        extractedData = ""
                                    Else
                                        extractedData = extractedData.Substring(.RemoveFirstXChars)
                                    End If
                                End If
                                If .RemoveLastXChars > 0 Then
                                    'option to remove X characters from the end.
                                    If .RemoveLastXChars >= extractedData.Length Then
                                        extractedData = ""
                                    Else
                                        extractedData = extractedData.Substring(0, extractedData.Length - .RemoveLastXChars)
                                    End If
                                End If
                                NewPointer = FP + extractedData.Length + intCRLFCount
                                ' Recorded once, from the first pass that yields data.
                                If BlockEndPoint = 0 Then
                                    BlockEndPoint = NewPointer
                                End If
                            Else
                                NewPointer = FP
                            End If
                        End If
                        ' Stored after every pass so a repeat pass, or a later field resuming from
                        ' the last extract point, starts from here.
                        If NewPointer > 0 Then
                            ExtractPoints(ThisField.ExtractFrom) = NewPointer
                        End If
                    Loop Until InBlock = False Or intLoops > 50000

                    ' Positions are 1-based while selections are 0-based; e.g. block start 5 and
                    ' end 20 give SelectionStart 4 and SelectionLength 16.
                    If .Block Then
                        'only for the start of the block iteration
                        If BlockStartPoint > 0 Then
                            .SelectionStart = (BlockStartPoint - 1)
                            .SelectionLength = BlockEndPoint - (BlockStartPoint - 1)
                        End If
                    Else
                        ' A single field is selected from its 0-based data start; end-of-body
                        ' fields run to the end of the text, and others cover the data length plus
                        ' any JSON padding. No data means no selection.
                        If PSStartPoint = 0 Then
                            PSStartPoint = FP
                        End If
                        'need to start selection at point of iteration
                        If extractedData.Length > 0 And PSStartPoint > 0 Then
                            .SelectionStart = (PSStartPoint - 1)
                            If .Until_EndOfBody AndAlso Not .ExtractJson Then
                                .SelectionLength = ExtractingFrom.Length - (PSStartPoint - 1)
                            Else
                                .SelectionLength = extractedData.Length + intDelim
                            End If
                        Else
                            .SelectionLength = 0
                            .SelectionStart = 0
                        End If
                    End If

                End With  'this field

                If ThisField.SelectionStart <> OldSelStart Or ThisField.SelectionLength <> OldSelLength Then
                    ThisField.SelectionChanged = True
                Else
                    ThisField.SelectionChanged = False
                End If

                If FP > 0 Then
                    Return True
                    'the cursor has at least started ot move, so need to reparse.
                Else
                    Return False
                End If
            Catch
                ParserError("FindSelection")
                Return False
            End Try
        End Get
    End Property

#End Region

#Region "Json"

    ''' <summary>
    ''' Parses ExtractingFrom only when no JSON object exists yet or the text differs from the last
    ''' text loaded. Text starting with "[" is wrapped as the member "array" of a new object, so
    ''' JSON paths to its contents begin with "array", and the wrapped text replaces ExtractingFrom.
    ''' A failed parse clears JsonLastJson so the next call tries again, and returns False.
    ''' </summary>
    Private Function JsonLoad() As Boolean
        Try
            If Json Is Nothing Or JsonLastJson <> ExtractingFrom Then
                If ExtractingFrom.StartsWith("[") Then
                    intJsonArrayAdded = 11
                    ExtractingFrom = "{ ""array"": " & ExtractingFrom & "}"
                Else
                    intJsonArrayAdded = 0
                End If
                JsonLastJson = ExtractingFrom
                Json = New Chilkat.JsonObject()
                If Not Json.Load(ExtractingFrom) Then
                    JsonLoaded = False
                    JsonLastJson = ""
                    Return False
                Else
                    Json.EmitCompact = False
                    Json.EmitCrLf = False
                    JsonLoaded = True
                End If
            End If
            Return JsonLoaded
        Catch
            ParserError("JsonLoad")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Counts the elements of the array targeted by the field's JSON path and rewrites the field's
    ''' path with an "[x]" placeholder for ExtractJsonArray to fill. "[*]" and "[]" are read as
    ''' "[0]". If the path itself is an array, "[x]" is appended unless the path already ends in
    ''' "]", e.g. "orders" becomes "orders[x]". Otherwise the last index is replaced when the part
    ''' before it is an array, e.g. "orders[3].id" becomes "orders[x].id". Returns 0 when no array
    ''' applies.
    ''' </summary>
    Private Function ExtractJsonArrayElements(ThisField As clsActionExtractField) As Integer
        Try
            If Not JsonLoad() Then
                Return 0
            End If

            Dim strPath As String
            If EMessage IsNot Nothing Then
                strPath = EMessage.ReplaceFieldNames(ThisField.ExtractJsonPath, False)
            Else
                strPath = ThisField.ExtractJsonPath
            End If
            strPath = strPath.Replace("[*]", "[0]")
            strPath = strPath.Replace("[]", "[0]")
            If Json.JsonTypeOf(strPath) = 4 Then
                'first entry is the root array
                Dim array As Chilkat.JsonArray = Json.ArrayOf(strPath)
                If array.Size > 0 Then
                    If Not strPath.EndsWith("]") Then
                        'loop thorigh all array elements
                        ThisField.ExtractJsonPath &= "[x]"
                    End If
                    Return array.Size
                End If
            End If
            'check if the last element of the array
            Dim intStart As Integer = strPath.LastIndexOf("[")
            If intStart <> -1 Then
                Dim intEnd As Integer = strPath.LastIndexOf("]")
                If intEnd <> -1 Then
                    Dim strLeft As String = strPath.Substring(0, intStart)
                    Dim strRight As String = strPath.Substring(intEnd + 1)
                    If Json.JsonTypeOf(strLeft) = 4 Then
                        Dim array As Chilkat.JsonArray = Json.ArrayOf(strLeft)
                        If array.Size > 0 Then
                            'casue this field to only work for the target
                            'loop thorigh all array elements
                            ThisField.ExtractJsonPath = $"{strLeft}[x]{strRight}"
                        End If
                        Return array.Size
                    End If
                End If
            End If
            Return 0
        Catch
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' Returns the value at the expanded JSON path as text: strings, numbers and booleans via
    ''' StringOf, objects and arrays emitted as JSON, compact only when asked. A load failure or a
    ''' missing path returns an empty result.
    ''' </summary>
    Private Function ExtractJsonPath(ThisField As clsActionExtractField, Optional FromHelperMessage As Boolean = False, Optional EmitCompact As Boolean = False) As clsFieldParsingExtractedData
        Dim intParentLevels As Integer
        Dim FormatJson As Boolean
        Try
            Dim result As New clsFieldParsingExtractedData()
            Dim strPath As String = ""
            If EMessage IsNot Nothing Then
                strPath = EMessage.ReplaceFieldNames(ThisField.ExtractJsonPath, False)
            Else
                strPath = ThisField.ExtractJsonPath
            End If
            If Not JsonLoad() Then
                Return result
            End If
            If Not Json.HasMember(strPath) Then
                Return result
            End If

            ' Path depth is one more than its dot count; e.g. "a.b" is depth 2.
            If FromHelperMessage Then
                'this value is used to work out the number of characters to remove from json string in helper to locate the starting point of the selected instance
                intParentLevels = strPath.CountCharacterOccurances(".") + 1
            End If

            Select Case Json.JsonTypeOf(strPath)
                Case 1, 2, 5 'string, number, bool
                    result.Data = Json.StringOf(strPath)
                    ' In helper mode strings are escaped again as they appear in the JSON text, so
                    ' "a\b" counts as 4 characters and the selection length matches the emitted
                    ' source.
                    If FromHelperMessage And Not String.IsNullOrEmpty(result.Data) Then
                        result.Data = result.Data.Replace("\", "\\")
                        result.Data = result.Data.Replace(vbLf, "\n")
                        result.Data = result.Data.Replace(vbCr, "\r")
                        result.Data = result.Data.Replace(vbTab, "\t")
                        result.Data = result.Data.Replace("""", "\""")
                    End If

                Case 3 'object
                    Dim newjson As Chilkat.JsonObject = Json.ObjectOf(strPath)
                    If newjson IsNot Nothing Then
                        newjson.EmitCompact = EmitCompact
                        newjson.EmitCrLf = False
                        result.Data = newjson.Emit()
                        If FromHelperMessage Then
                            FormatJson = True
                        End If
                    End If

                Case 4 'Array
                    Dim newjson As Chilkat.JsonArray = Json.ArrayOf(strPath)
                    If newjson IsNot Nothing Then
                        newjson.EmitCompact = EmitCompact
                        newjson.EmitCrlf = False
                        result.Data = newjson.Emit()
                        If FromHelperMessage Then
                            FormatJson = True
                        End If
                    End If
            End Select
            If Not Json.LastMethodSuccess Then
                result.Data = ""
            Else
                If String.IsNullOrEmpty(result.Data) Then
                    result.Data = ""
                Else
                    ' Padding is (line feeds - 1) x depth x 2; e.g. an object emitted with 3 line
                    ' feeds at depth 2 pads the selection by 8.
                    If FormatJson Then
                        Dim intLines As Integer = result.Data.CountCharacterOccurances(vbLf) - 1
                        result.JsonPadding = intLines * intParentLevels * 2  '2 vbcrlf
                    End If
                End If
            End If

            Return result
        Catch
            ParserError("ExtractJsonPath")
            Return New clsFieldParsingExtractedData()
        End Try
    End Function

    ''' <summary>
    ''' Finds the 1-based start of a path's value inside LastJson. A copy is reparsed with the same
    ''' emit settings and the marker "^^v^^" is written at the path: as the value for scalars, or as
    ''' the first member or element of objects and arrays. The copy is then emitted and searched for
    ''' the marker. Objects and arrays walk back to their opening "{" or "["; non-string scalars
    ''' back up one character because the marker is written as a quoted string. Missing paths, a
    ''' parse failure, a marker not found or an exception give 0.
    ''' </summary>
    Private Function FindSelectionJsonPath(Path As String) As Integer
        Dim varExtraFromInstance As Integer
        Try
            Dim newjson As New Chilkat.JsonObject
            Dim OpenPad As String = ""
            newjson.EmitCrLf = Json.EmitCrLf
            newjson.EmitCompact = Json.EmitCompact
            If newjson.Load(LastJson) Then
                Dim intType As Integer = newjson.JsonTypeOf(Path)
                Select Case intType
                    Case -1
                        Return 0
                    Case 1
                        newjson.UpdateString(Path, "^^v^^")
                    Case 3
                        newjson.ObjectOf(Path).AddStringAt(0, "^^v^^", "")
                        OpenPad = "{"
                    Case 4
                        newjson.ArrayOf(Path).AddStringAt(0, "^^v^^")
                        OpenPad = "["
                    Case Else
                        newjson.UpdateString(Path, "^^v^^")
                        varExtraFromInstance = 1
                End Select
                Dim strJson As String = newjson.Emit()
                Dim intFound As Integer = strJson.IndexOf("^^v^^")
                If intFound <> -1 Then
                    If OpenPad.Length > 0 Then
                        For intPos As Integer = intFound To 0 Step -1
                            If strJson.Substring(intPos, 1) = OpenPad Then
                                intFound = intPos
                                Exit For
                            End If
                        Next
                    Else
                        If varExtraFromInstance > 0 Then
                            intFound -= varExtraFromInstance
                        End If
                    End If
                End If

                Return intFound + 1

            Else
                Return 0
            End If
        Catch
            Return 0
        End Try
    End Function

#End Region

#Region "Error Handling"

    ''' <summary>
    ''' Err is read before On Error Resume Next, because that statement clears the error object; the
    ''' message goes to the message log when there is a message, otherwise to the global system
    ''' error handler.
    ''' </summary>
    Private Sub ParserError(FromProc As String)
        Dim strE As String = Err.Description
        Dim intE As Integer = Err.Number
        On Error Resume Next
        ExtractError = $"{strE} From {FromProc}"
        If EMessage IsNot Nothing Then
            EMessage.LastErrorNumber = intE
            EMessage.AddLog(ExtractError, True, False)
        Else
            TGlobals.SystemError($"clsFieldParsing.{FromProc}", strE)
        End If
    End Sub
#End Region

End Class
