' Holds the settings of one date action and runs it. Execute reads OperationType and parses the
' source text with ParseDate. It then converts, shifts, measures or splits that value, formats it
' with FormatDate or FormatTime, and leaves the output in AssignResult and a message in LogResult.
' ActionDescription uses OperationName and IntervalFormatName to build a marked-up summary from
' the same settings. Execute clears both result properties first and rewrites Locale and LocaleTo
' in place, so read the results after each call. ToString writes the settings as JSON, leaving out
' the properties marked JsonIgnore.
Imports Newtonsoft.Json

Public Class clsActionDateOps
    Public Property _id As String
    Public Property ClassName As String = "DateOps"
    Public Property ClassDesc As String = "Date Operation"
    ''' <summary>
    ''' ClassGroup, LogResult, AssignResult and ActionDescription are kept out of both the JSON and
    ''' the LiteDB document, so only the action's settings are stored.
    ''' </summary>
    <JsonIgnore>
    <LiteDB.BsonIgnore>
    Public Property ClassGroup As String = "General"
    ''' <summary>
    ''' The codes 0 to 13 are listed in OperationName. Any other value gives an empty name, and
    ''' Execute matches no case for it, so both results stay empty.
    ''' </summary>
    Public Property OperationType As Integer
    ''' <summary>
    ''' Locale is the culture name used to parse the source text; "Use System" or empty means the
    ''' current culture. LocaleTo is the culture used to format the output; "Use Same" or empty
    ''' falls back to Locale when Execute runs.
    ''' </summary>
    Public Property Locale As String = ""
    Public Property LocaleTo As String = ""
    Public Property GetFrom As String = ""
    Public Property GetTo As String = ""
    ''' <summary>
    ''' When true, most operations call ToUniversalTime on the parsed value before formatting it.
    ''' The unix timestamp operations pass the negated flag as the first argument of each CkDateTime
    ''' call.
    ''' </summary>
    Public Property Utc As Boolean
    Public Property Format As String = ""
    ''' <summary>
    ''' Interval is a unit name, compared trimmed and lower-cased, in singular or plural form. Any
    ''' unrecognised text is treated as seconds.
    ''' </summary>
    Public Property Interval As String = ""
    ''' <summary>
    ''' 0 gives a plain number, 1 a short duration and 2 a long duration; see IntervalFormatName and
    ''' the interval case in Execute.
    ''' </summary>
    Public Property IntervalFormat As Integer
    ''' <summary>
    ''' Amount is kept as text and converted with IntFromString when an Add or Subtract runs.
    ''' </summary>
    Public Property Amount As String = ""
    ''' <summary>
    ''' AssignTo is only shown in ActionDescription; Execute never reads it.
    ''' </summary>
    Public Property AssignTo As String = ""
    <JsonIgnore>
    <LiteDB.BsonIgnore>
    Public Property LogResult As String
    <JsonIgnore>
    <LiteDB.BsonIgnore>
    Public Property AssignResult As String

    Public Sub New()

        ' Each new action gets a fresh key, and its source defaults to the word DateTime wrapped
        ' in TGlobals' replacement delimiters.
        _id = TGlobals.UniqueKey
        GetFrom = $"{TGlobals.ReplaceEncloseStart}DateTime{TGlobals.ReplaceEncloseEnd}"

    End Sub

    <JsonIgnore>
    <LiteDB.BsonIgnore>
    Public ReadOnly Property ActionDescription As String
        Get

            ' Every description starts with the operation name, and each case appends its own
            ' parameters. For example, OperationType 4 with Amount "3", Interval "days" and
            ' GetFrom "x" gives Add, "3", days (unquoted), To, "x".
            Dim ActionText As String = TGlobals.MarkUp(OperationName(), "", False)

            Select Case OperationType

                Case 0, 1, 2, 6 'Get Date, Get Time, Get DateAndTime, Get Date And Time From Unix Timestamp
                    ActionText &= TGlobals.MarkUp("From", "", False) & TGlobals.MarkUp(GetFrom, TGlobals.Theme.SyntaxColor.Param1, False)
                    If Utc Then ActionText &= TGlobals.MarkUp("(Utc)", TGlobals.Theme.SyntaxColor.Param3, False)
                    ' IIf returns Object, hence the .ToString. LocaleTo appears in parentheses
                    ' only when it is set, and it is shown raw, so an unset "Use Same" appears as
                    ' "(Use Same)".
                    If Format.Length > 0 Then ActionText &= TGlobals.MarkUp("Format Using", "", False) & TGlobals.MarkUp(Format & IIf(LocaleTo.Length > 0, $" ({LocaleTo})", "").ToString, TGlobals.Theme.SyntaxColor.Param2, False)

                Case 3 'Get Interval
                    ' The format name is appended only when IntervalFormat is above 0. IIf
                    ' evaluates both branches, so IntervalFormatName is called either way.
                    ActionText &= TGlobals.MarkUp("Between", "", False) & TGlobals.MarkUp(GetFrom, TGlobals.Theme.SyntaxColor.Param1, False) & TGlobals.MarkUp("And", "", False) & TGlobals.MarkUp(GetTo, TGlobals.Theme.SyntaxColor.Param1, False) & TGlobals.MarkUp("In", "", False) & TGlobals.MarkUpUnQuoted(Interval, TGlobals.Theme.SyntaxColor.Param2, False) & IIf(IntervalFormat > 0, TGlobals.MarkUp("Format Using", "", False) & TGlobals.MarkUpUnQuoted(IntervalFormatName(), TGlobals.Theme.SyntaxColor.Param3, False), "").ToString

                Case 4 'Add
                    ActionText &= TGlobals.MarkUp(Amount, TGlobals.Theme.SyntaxColor.Param1, False) & TGlobals.MarkUpUnQuoted(Interval, TGlobals.Theme.SyntaxColor.Param1, False) & TGlobals.MarkUp("To", "", False) & TGlobals.MarkUp(GetFrom, TGlobals.Theme.SyntaxColor.Param2, False) & IIf(Format.Length > 0, TGlobals.MarkUp("Format Using", "", False) & TGlobals.MarkUp(Format & IIf(LocaleTo.Length > 0, $" ({LocaleTo})", "").ToString, TGlobals.Theme.SyntaxColor.Param3, False), "").ToString

                Case 5 'Subtract
                    ActionText &= TGlobals.MarkUp(Amount, TGlobals.Theme.SyntaxColor.Param1, False) & TGlobals.MarkUpUnQuoted(Interval, TGlobals.Theme.SyntaxColor.Param1, False) & TGlobals.MarkUp("From", "", False) & TGlobals.MarkUp(GetFrom, TGlobals.Theme.SyntaxColor.Param2, False) & IIf(Format.Length > 0, TGlobals.MarkUp("Format Using", "", False) & TGlobals.MarkUp(Format & IIf(LocaleTo.Length > 0, $" ({LocaleTo})", "").ToString, TGlobals.Theme.SyntaxColor.Param3, False), "").ToString

                ' This branch covers codes 7 to 13 and unknown codes: it shows only the source and
                ' the UTC flag, and never a format.
                Case Else
                    ActionText &= TGlobals.MarkUp("From", "", False) & TGlobals.MarkUp(GetFrom, TGlobals.Theme.SyntaxColor.Param1, False)
                    If Utc Then ActionText &= TGlobals.MarkUp("(Utc)", TGlobals.Theme.SyntaxColor.Param3, False)

            End Select

            ' The assignment target is appended for every operation.
            Return ActionText & TGlobals.MarkUpAssignTo(AssignTo, "Assign To")

        End Get
    End Property

    Private Function IntervalFormatName() As String
        Select Case IntervalFormat
            Case 1 : Return "Short Duration"
            Case 2 : Return "Long Duration"
            Case Else : Return ""
        End Select
    End Function

    Private Function OperationName() As String

        Select Case OperationType
            Case 0 : Return "Get Date"
            Case 1 : Return "Get Time"
            Case 2 : Return "Get Date And Time"
            Case 3 : Return "Get Interval"
            Case 4 : Return "Add"
            Case 5 : Return "Subtract"
            Case 6 : Return "Get Date And Time From Unix Timestamp"
            Case 7 : Return "Get Unix Timestamp From Date And Time"
            Case 8 : Return "Get Year"
            Case 9 : Return "Get Month"
            Case 10 : Return "Get Day"
            Case 11 : Return "Get Hour"
            Case 12 : Return "Get Minute"
            Case 13 : Return "Get Second"
            Case Else : Return ""
        End Select
    End Function

    ''' <summary>
    ''' Results come only through LogResult and AssignResult; nothing is returned. Most failures
    ''' leave AssignResult empty, but codes 7 to 13 put "0" there instead.
    ''' </summary>
    Public Sub Execute()

        Try

            Dim theResult As DateTime
            Dim ReturnData As String = ""
            LogResult = ""
            AssignResult = ""

            ' The order matters: Locale is normalised first, so that LocaleTo copies the cleaned
            ' value. For example, Locale "Use System" with LocaleTo "Use Same" ends with both
            ' empty, so the current culture is used. These assignments change the stored
            ' properties themselves.
            If Locale = "Use System" Then Locale = ""
            If LocaleTo = "Use Same" Or LocaleTo.Length = 0 Then LocaleTo = Locale

            Select Case OperationType

                Case 0 'Get Date
                    theResult = ParseDate(GetFrom, Locale)
                    ' Comparing a DateTime with Nothing tests for DateTime.MinValue, the value
                    ' ParseDate returns on failure. A failed parse therefore leaves ReturnData
                    ' empty, and that empty string is still assigned below.
                    If theResult <> Nothing Then
                        If Utc Then theResult = theResult.ToUniversalTime
                        ReturnData = FormatDate(theResult, Format, LocaleTo)
                        LogResult = $"Got date of {ReturnData} from {GetFrom}"
                    End If
                    AssignResult = ReturnData

                Case 1 'Get Time
                    theResult = ParseDate(GetFrom, Locale)
                    If theResult <> Nothing Then
                        If Utc Then theResult = theResult.ToUniversalTime
                        ' FormatTime maps date-style format names to time patterns, so "short
                        ' date" gives the short time here.
                        ReturnData = FormatTime(theResult, Format, LocaleTo)
                        LogResult = $"Got time of {ReturnData} from {GetFrom}"
                    End If
                    AssignResult = ReturnData

                Case 2 'Get DateAndTime
                    theResult = ParseDate(GetFrom, Locale)
                    If theResult <> Nothing Then
                        If Utc Then theResult = theResult.ToUniversalTime
                        ' This does the same thing as Get Date and differs only in the log text.
                        ' Note that with an empty Format, FormatDate uses "G", so Get Date also
                        ' returns the time.
                        ReturnData = FormatDate(theResult, Format, LocaleTo)
                        LogResult = $"Got datetime of {ReturnData} from {GetFrom}"
                    End If
                    AssignResult = ReturnData

                Case 3 'Get Interval
                    theResult = ParseDate(GetFrom, Locale)
                    Dim theResult2 As DateTime
                    If theResult <> Nothing Then
                        Dim theFirstResult = theResult
                        theResult2 = ParseDate(GetTo, Locale)
                        ' If GetTo is empty or cannot be parsed, the local Now is used as the end
                        ' point. The count is negative when the end point comes before GetFrom.
                        If theResult2 <> Nothing Then theResult = theResult2 Else theResult = Now
                        Dim DateInt As DateInterval
                        Select Case Interval.Trim.ToLower
                            Case "seconds", "second" : DateInt = DateInterval.Second
                            Case "minutes", "minute" : DateInt = DateInterval.Minute
                            Case "days", "day" : DateInt = DateInterval.Day
                            Case "hours", "hour" : DateInt = DateInterval.Hour
                            ' When given DateInterval.Weekday, DateDiff counts whole seven-day
                            ' weeks, which is why it serves as the "weeks" unit.
                            Case "weeks", "week" : DateInt = DateInterval.Weekday
                            Case "months", "month" : DateInt = DateInterval.Month
                            Case "years", "year" : DateInt = DateInterval.Year
                            Case Else : DateInt = DateInterval.Second
                        End Select
                        Dim theResultInterval As String = ""
                        ' DateDiff returns a Long, and CInt throws on values beyond the Integer
                        ' range. In seconds that is about 68 years; the Catch below then puts the
                        ' error in LogResult.
                        Dim theResultInt As Integer = CInt(DateDiff(DateInt, theFirstResult, theResult))
                        Dim IsShort As Boolean
                        Dim FormatAsDuration As Boolean
                        ' Any IntervalFormat other than 1 or 2 keeps the raw count as text. Values
                        ' 1 and 2 both format it as a duration and differ only in IsShort.
                        Select Case IntervalFormat
                            Case 1
                                IsShort = True
                                FormatAsDuration = True
                            Case 2
                                FormatAsDuration = True
                            Case Else
                                theResultInterval = theResultInt.ToString
                        End Select
                        ' Seconds, minutes, hours and days are converted to seconds before
                        ' FormatDuration, so 3 hours becomes 10800. That multiplication can also
                        ' overflow Integer; for days this happens past about 24855 days.
                        If FormatAsDuration Then
                            Select Case DateInt
                                Case DateInterval.Second
                                    theResultInterval = theResultInt.FormatDuration(IsShort)
                                Case DateInterval.Minute
                                    theResultInt *= 60
                                    theResultInterval = theResultInt.FormatDuration(IsShort)
                                Case DateInterval.Hour
                                    theResultInt *= 60 * 60
                                    theResultInterval = theResultInt.FormatDuration(IsShort)
                                Case DateInterval.Day
                                    theResultInt *= 60 * 60 * 24
                                    theResultInterval = theResultInt.FormatDuration(IsShort)
                                Case DateInterval.Weekday
                                    ' Weeks, months and years skip FormatDuration and ignore
                                    ' IsShort. Only counts above 1 get a plural, so both 0 and -2
                                    ' print "Week".
                                    theResultInterval = $"{theResultInt} Week{IIf(theResultInt > 1, "s", "")}"
                                Case DateInterval.Month
                                    theResultInterval = $"{theResultInt} Month{IIf(theResultInt > 1, "s", "")}"
                                Case DateInterval.Year
                                    theResultInterval = $"{theResultInt} Year{IIf(theResultInt > 1, "s", "")}"
                            End Select
                        End If

                        ' LogResult and AssignResult are set only inside this If. When GetFrom
                        ' fails to parse, both stay empty.
                        LogResult = $"Got date interval of {theResultInterval} {Interval} between {GetFrom} and {GetTo}"
                        AssignResult = theResultInterval

                    End If

                Case 4, 5 'Add, Subtract
                    ' Amount is negated below for Subtract, so one switch serves both operations.
                    ' For example, Amount "2" with "weeks" on Subtract calls AddDays(-14).
                    ' AddMonths clamps the day to the end of the month, so 31 January plus 1 month
                    ' gives the last day of February.
                    Dim amnt As Integer = Amount.IntFromString
                    theResult = ParseDate(GetFrom, Locale)
                    If theResult <> Nothing Then
                        Dim AddResult As DateTime = theResult
                        If OperationType = 5 Then amnt = -amnt ' if subtract
                        Select Case Interval.Trim.ToLower
                            Case "seconds", "second" : AddResult = AddResult.AddSeconds(amnt)
                            Case "minutes", "minute" : AddResult = AddResult.AddMinutes(amnt)
                            Case "days", "day" : AddResult = AddResult.AddDays(amnt)
                            Case "hours", "hour" : AddResult = AddResult.AddHours(amnt)
                            Case "weeks", "week" : AddResult = AddResult.AddDays(amnt * 7)
                            Case "months", "month" : AddResult = AddResult.AddMonths(amnt)
                            Case "years", "year" : AddResult = AddResult.AddYears(amnt)
                            Case Else : AddResult = AddResult.AddSeconds(amnt)
                        End Select
                        ' The Utc flag is not applied on this path; the shifted local value is
                        ' formatted as it is.
                        ReturnData = FormatDate(AddResult, Format, LocaleTo)
                        ' By this point amnt has already been negated, so a Subtract logs the
                        ' amount with a minus sign.
                        LogResult = $"Got date of {ReturnData} by {IIf(OperationType = 4, "Adding", "Subtracting")} {amnt} {Interval} using date {GetFrom}"
                        AssignResult = ReturnData
                    End If

                Case 6 'Get DateAndTime from Unix Timestamp
                    Dim UnixConv As New Chilkat.CkDateTime
                    Dim TimeStamp As Long
                    ' Text of 13 or more characters is cut to its first 10 characters, so a
                    ' millisecond timestamp such as 1234567890123 is read as the seconds value
                    ' 1234567890. The length is counted in characters, so signs or spaces count
                    ' too.
                    If GetFrom.Length >= 13 Then
                        TimeStamp = GetFrom.Substring(0, 10).LngFromString
                    Else
                        TimeStamp = GetFrom.LngFromString
                    End If
                    ' This case does not go through ParseDate; CkDateTime converts the number, and
                    ' the same negated Utc flag is passed when the value is set and when it is
                    ' read back.
                    UnixConv.SetFromUnixTime64(Not Utc, TimeStamp)
                    theResult = UnixConv.GetAsDateTime(Not Utc)
                    If theResult <> Nothing Then
                        If Utc Then theResult = theResult.ToUniversalTime
                        ReturnData = FormatDate(theResult, Format, LocaleTo)
                        LogResult = $"Got date of {ReturnData} from unix timestamp {GetFrom}"
                    End If
                    AssignResult = ReturnData

                Case 7 'Get Unix Timestamp from DateAndTime
                    theResult = ParseDate(GetFrom, Locale)
                    If theResult <> Nothing Then
                        Dim UnixConv As New Chilkat.CkDateTime
                        UnixConv.SetFromDateTime(Not Utc, theResult)
                        ' The timestamp comes back from Chilkat as text. When GetFrom fails to
                        ' parse, AssignResult is "0" and LogResult stays empty.
                        AssignResult = UnixConv.GetAsUnixTimeStr(Not Utc)
                        LogResult = $"Got unix timestamp {AssignResult} from {GetFrom}"
                    Else
                        AssignResult = "0"
                    End If

                Case 8, 9, 10, 11, 12, 13
                    ' GetDatePart reads OperationType itself and has its own Try, so its errors
                    ' never reach the Catch in Execute.
                    GetDatePart()


            End Select

        Catch ex As Exception
            ' Errors are reported only through LogResult. AssignResult stays empty.
            LogResult = $"Error:{Err.Description}"
        End Try
    End Sub

    ''' <summary>
    ''' GetDatePart returns one numeric part of the parsed source, after the optional UTC
    ''' conversion, as text. When parsing fails, DatePartText stays empty, so the log reads "Got  0
    ''' from" with a double space.
    ''' </summary>
    Private Sub GetDatePart()

        Try

            Dim ReturnData As String = ""
            Dim DatePartText As String = ""

            Dim theResult As DateTime = ParseDate(GetFrom, Locale)
            If theResult <> Nothing Then
                If Utc Then theResult = theResult.ToUniversalTime
                Select Case OperationType
                    Case 8 'Get Year
                        ReturnData = theResult.Year.ToString
                        DatePartText = "Year"
                    Case 9 'Get Month
                        ReturnData = theResult.Month.ToString
                        DatePartText = "Month"
                    Case 10 'Get Day
                        ReturnData = theResult.Day.ToString
                        DatePartText = "Day"
                    Case 11 'Get Hour
                        ReturnData = theResult.Hour.ToString
                        DatePartText = "Hour"
                    Case 12 'Get Minute
                        ReturnData = theResult.Minute.ToString
                        DatePartText = "Minute"
                    Case 13 'Get Second
                        ReturnData = theResult.Second.ToString
                        DatePartText = "Second"
                End Select
            End If

            ' A failed parse, or a code that matches no case, yields "0" instead of an empty
            ' string.
            If ReturnData = "" Then ReturnData = "0"

            LogResult = $"Got {DatePartText} {ReturnData} from {GetFrom}"
            AssignResult = ReturnData

        Catch ex As Exception
            LogResult = $"Error:{Err.Description}"
        End Try

    End Sub

    ''' <summary>
    ''' The Locale parameter hides the property of the same name. An empty string returns Nothing,
    ''' which is DateTime.MinValue. An empty culture name parses with the current culture, and any
    ''' other name builds a specific culture. If CreateSpecificCulture throws, the Catch returns
    ''' Nothing.
    ''' </summary>
    Private Function ParseDate(DateString As String, Locale As String) As DateTime

        Try

            If DateString.Length = 0 Then
                Return Nothing
            ElseIf Locale.Length = 0 Then
                Dim DateOutput As DateTime
                If DateTime.TryParse(DateString, DateOutput) Then Return DateOutput Else Return Nothing
            Else
                Dim Culture As Globalization.CultureInfo = Globalization.CultureInfo.CreateSpecificCulture(Locale)
                If Culture IsNot Nothing Then
                    Dim DateOutput As DateTime
                    If DateTime.TryParse(DateString, Culture, Globalization.DateTimeStyles.None, DateOutput) Then Return DateOutput Else Return Nothing
                Else
                    Dim DateOutput As DateTime
                    If DateTime.TryParse(DateString, DateOutput) Then Return DateOutput Else Return Nothing
                End If
            End If

        Catch ex As Exception
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' A MinValue date is replaced by Now. Format names are matched lower-cased, and each known
    ''' name maps to a standard pattern. Any other text is used as a custom pattern with its case
    ''' kept, so "yyyy-MM-dd" works as expected. An invalid pattern throws, and the Catch returns
    ''' "".
    ''' </summary>
    Private Function FormatDate(TheDate As DateTime, FormatString As String, Locale As String) As String

        Try
            If TheDate = Nothing Then TheDate = Now

            Dim Culture As Globalization.CultureInfo
            If Locale.Length = 0 Then
                Culture = Globalization.CultureInfo.CurrentCulture
            Else
                Culture = Globalization.CultureInfo.CreateSpecificCulture(Locale)
            End If
            If Culture Is Nothing Then Culture = Globalization.CultureInfo.CurrentCulture

            Select Case FormatString.ToLower

                ' An empty format falls back to the culture's general date and time pattern.
                Case "", "general date/time", "general"
                    Return TheDate.ToString("G", Culture)
                Case "short date", "shortdate"
                    Return TheDate.ToString("d", Culture)
                Case "long date", "longdate"
                    Return TheDate.ToString("D", Culture)
                Case "short time", "shorttime"
                    Return TheDate.ToString("t", Culture)
                Case "long time", "longtime"
                    Return TheDate.ToString("T", Culture)
                Case "short date and time"
                    Return TheDate.ToString("d", Culture) & " " & TheDate.ToString("t", Culture)
                Case "long date and time"
                    Return TheDate.ToString("D", Culture) & " " & TheDate.ToString("T", Culture)

                ' "r" and "O" always use the invariant layout and ignore Culture. "r" labels the
                ' value GMT without converting it, so it only shows UTC when the Utc flag has
                ' already converted the value.
                Case "ddd, dd mmm yyyy hh:mm:ss gmt (rfc1123)", "ddd, dd mmm yyyy hh:mm:ss gmt", "rfc1123"
                    Return TheDate.ToString("r")
                Case "yyyy-mm-ddthh:mm:ss.fffffffk (round trip iso8601)", "yyyy-mm-ddthh:mm:ss.fffffffk", "iso8601"
                    Return TheDate.ToString("O")

                ' These four calls pass no culture, so day and month names come from the current
                ' culture and ignore LocaleTo.
                Case "day of week name abbreviated"
                    Return TheDate.ToString("ddd")
                Case "day of week name full"
                    Return TheDate.ToString("dddd")
                Case "month name abbreviated"
                    Return TheDate.ToString("MMM")
                Case "month name full"
                    Return TheDate.ToString("MMMM")

                Case Else
                    Return TheDate.ToString(FormatString, Culture)

            End Select

        Catch ex As Exception
            Return ""
        End Try

    End Function

    ''' <summary>
    ''' Unlike FormatDate, this does not replace MinValue, because its callers check the value
    ''' first. Names it does not list are used as custom patterns, for example "HH:mm".
    ''' </summary>
    Private Function FormatTime(TheDate As DateTime, FormatString As String, Locale As String) As String

        Try

            Dim Culture As Globalization.CultureInfo
            If Locale.Length = 0 Then
                Culture = Globalization.CultureInfo.CurrentCulture
            Else
                Culture = Globalization.CultureInfo.CreateSpecificCulture(Locale)
            End If
            If Culture Is Nothing Then Culture = Globalization.CultureInfo.CurrentCulture

            Select Case FormatString.ToLower
                Case "", "general date/time"
                    ' An empty format gives the culture's long time, not a date.
                    Return TheDate.ToString("T", Culture)
                Case "short date", "short time", "short date and time"
                    Return TheDate.ToString("t", Culture)
                Case "long date", "long time", "long date and time"
                    Return TheDate.ToString("T", Culture)
                Case Else
                    Return TheDate.ToString(FormatString, Culture)
            End Select

        Catch ex As Exception
            Return ""
        End Try

    End Function

    Public Overrides Function ToString() As String
        ' The output uses TGlobals.JsonSettings, and the properties marked JsonIgnore are left
        ' out, so only the stored settings appear.
        Return JsonConvert.SerializeObject(Me, TGlobals.JsonSettings)
    End Function

End Class
