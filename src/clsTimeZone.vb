''' <summary>
''' Maps between time zone names and UTC offsets using the system time zone list, with the embedded
''' TimeZones resource of name,minutes lines as a last resort for offset and ID lookups. Name
''' lookups strip a leading parenthesised prefix, try exact matches on StandardName, DisplayName and
''' Id across all zones, then case-insensitive substring matches, each in system list order. Nothing
''' is cached, so every call reads the list again.
''' </summary>
Public Class clsTimeZone
    Public Sub New()
    End Sub

    ''' <summary>
    ''' IDs are de-duplicated, sorted and each followed by a tab, so "A" and "B" give "A\tB\t" with
    ''' a trailing tab; errors are logged and give an empty string.
    ''' </summary>
    Public Function GetTimeZoneList() As String
        Try
            Dim systemTimeZones As System.Collections.ObjectModel.ReadOnlyCollection(Of TimeZoneInfo) = TimeZoneInfo.GetSystemTimeZones()
            Dim tzList As New List(Of String)
            Dim tzInfo As TimeZoneInfo
            For Each tzInfo In systemTimeZones
                If Not tzList.Contains(tzInfo.Id) Then tzList.Add(tzInfo.Id)
            Next
            tzList.Sort()

            Dim strList As New Text.StringBuilder
            For Each strID As String In tzList
                strList.Append(strID + vbTab)
            Next
            Return strList.ToString
        Catch
            TGlobals.SystemError("GetTimeZoneList", "")
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' BaseUtcOffset ignores daylight saving, so the result is the standard offset all year.
    ''' Example: "(UTC-05:00) Eastern Time (US &amp; Canada)" is stripped to "eastern time (us &amp;
    ''' canada)" and can match a DisplayName exactly before any substring pass runs.
    ''' </summary>
    Public Function GetTimeZoneBaseUtcOffsetMins(ByVal Name As String) As Integer
        Try
            Name = RemoveTZBrackets(Name)
            If Name.Length = 0 Then Return 0

            Dim systemTimeZones As System.Collections.ObjectModel.ReadOnlyCollection(Of TimeZoneInfo) = TimeZoneInfo.GetSystemTimeZones()

            For Each tzInfo As TimeZoneInfo In systemTimeZones
                If RemoveTZBrackets(tzInfo.StandardName) = Name Then Return CInt(tzInfo.BaseUtcOffset.TotalMinutes)
                If RemoveTZBrackets(tzInfo.DisplayName) = Name Then Return CInt(tzInfo.BaseUtcOffset.TotalMinutes)
                If RemoveTZBrackets(tzInfo.Id) = Name Then Return CInt(tzInfo.BaseUtcOffset.TotalMinutes)
            Next

            For Each tzInfo As TimeZoneInfo In systemTimeZones
                If tzInfo.StandardName.IndexOf(Name, StringComparison.OrdinalIgnoreCase) <> -1 Then Return CInt(tzInfo.BaseUtcOffset.TotalMinutes)
                If tzInfo.DisplayName.IndexOf(Name, StringComparison.OrdinalIgnoreCase) <> -1 Then Return CInt(tzInfo.BaseUtcOffset.TotalMinutes)
                If tzInfo.Id.IndexOf(Name, StringComparison.OrdinalIgnoreCase) <> -1 Then Return CInt(tzInfo.BaseUtcOffset.TotalMinutes)
            Next
            ' The file lookup compares the whole name and returns 0 when it is absent, so an
            ' unknown name reads as UTC.
            Return GetTimeZoneOffsetFromFile(Name)
        Catch
            TGlobals.SystemError("GetTimeZoneBaseUtcOffsetMins", "")
            Return GetTimeZoneOffsetFromFile(Name)
        End Try
    End Function

    ''' <summary>
    ''' Same matching order as the offset lookup, applied to the current instant; there is no file
    ''' fallback, so unknown names give False.
    ''' </summary>
    Public Function GetTimeZoneDaylightSavingActive(ByVal Name As String) As Boolean
        Try
            Name = RemoveTZBrackets(Name)
            If Name.Length = 0 Then Return False

            Dim systemTimeZones As System.Collections.ObjectModel.ReadOnlyCollection(Of TimeZoneInfo) = TimeZoneInfo.GetSystemTimeZones()

            For Each tzInfo As TimeZoneInfo In systemTimeZones
                If RemoveTZBrackets(tzInfo.StandardName) = Name Then Return tzInfo.IsDaylightSavingTime(DateTime.UtcNow)
                If RemoveTZBrackets(tzInfo.DisplayName) = Name Then Return tzInfo.IsDaylightSavingTime(DateTime.UtcNow)
                If RemoveTZBrackets(tzInfo.Id) = Name Then Return tzInfo.IsDaylightSavingTime(DateTime.UtcNow)
            Next

            For Each tzInfo As TimeZoneInfo In systemTimeZones
                If tzInfo.StandardName.IndexOf(Name, StringComparison.OrdinalIgnoreCase) <> -1 Then Return tzInfo.IsDaylightSavingTime(DateTime.UtcNow)
                If tzInfo.DisplayName.IndexOf(Name, StringComparison.OrdinalIgnoreCase) <> -1 Then Return tzInfo.IsDaylightSavingTime(DateTime.UtcNow)
                If tzInfo.Id.IndexOf(Name, StringComparison.OrdinalIgnoreCase) <> -1 Then Return tzInfo.IsDaylightSavingTime(DateTime.UtcNow)
            Next
            Return False
        Catch
            TGlobals.SystemError("GetTimeZoneDaylightSavingActive", "")
            Return False
        End Try
    End Function

    Public Function GetTimeZoneFromUtcOffsetMins(ByVal Mins As Integer) As String
        Try
            ' These four offsets map to fixed IDs without consulting the system list; 0 returns
            ' the local zone's ID when one is available, else it falls through like any other
            ' value.
            Select Case Mins
                Case -480
                    Return "Pacific Standard Time"
                Case -420
                    Return "Mountain Standard Time"
                Case -360
                    Return "Central Standard Time"
                Case -300
                    Return "Eastern Standard Time"
                Case 0
                    Dim strID As String = GetTimeZoneLocal()
                    If strID.Length > 0 Then Return strID
            End Select

            Dim systemTimeZones As System.Collections.ObjectModel.ReadOnlyCollection(Of TimeZoneInfo) = TimeZoneInfo.GetSystemTimeZones()
            For Each tzInfo As TimeZoneInfo In systemTimeZones
                Try
                    ' GetUtcOffset uses the current instant, so matching includes daylight saving;
                    ' a zone that throws here is skipped.
                    If CInt(tzInfo.GetUtcOffset(DateTime.UtcNow).TotalMinutes) = Mins Then Return tzInfo.Id
                Catch
                End Try
            Next

            Return GetTimeZoneIDFromFile(Mins)

        Catch
            TGlobals.SystemError("GetTimeZoneFromUtcOffsetMins", "")
            Return GetTimeZoneIDFromFile(Mins)
        End Try
    End Function

    ''' <summary>
    ''' Each line is split at its first comma: the name comes before it and the minutes from the
    ''' next character on, so "Zone X,-300" gives "Zone X" and -300. A line starting with a comma is
    ''' skipped; an unparseable minutes part ends the search with an empty result.
    ''' </summary>
    Private Function GetTimeZoneIDFromFile(ByVal Mins As Integer) As String
        Try
            Dim tzList As New List(Of String)
            ' Splitting on both CR and LF leaves empty entries between them, which the Length
            ' check skips.
            tzList = My.Resources.TimeZones.Split(vbCrLf.ToCharArray()).ToList
            For Each strTZ As String In tzList
                If strTZ.Length > 0 Then
                    Dim idx As Integer = strTZ.IndexOf(",")
                    If idx > 0 Then
                        Dim strName As String = Mid(strTZ, 1, idx)
                        If CInt(Mid(strTZ, idx + 2)) = Mins Then Return strName
                    End If
                End If
            Next
            Return ""
        Catch
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Parses like the ID lookup but converts the minutes before comparing names, so a bad line
    ''' before the match also yields 0; names compare lower-cased and trimmed.
    ''' </summary>
    Private Function GetTimeZoneOffsetFromFile(ByVal ForID As String) As Integer
        Try
            Dim tzList As New List(Of String)
            ForID = ForID.ToLower.Trim
            tzList = My.Resources.TimeZones.Split(vbCrLf.ToCharArray()).ToList
            For Each strTZ As String In tzList
                If strTZ.Length > 0 Then
                    Dim idx As Integer = strTZ.IndexOf(",")
                    If idx > 0 Then
                        Dim strName As String = Mid(strTZ, 1, idx)
                        Dim Mins As Integer = CInt(Mid(strTZ, idx + 2))
                        If strName.ToLower.Trim = ForID Then Return Mins
                    End If
                End If
            Next
            Return 0
        Catch
            Return 0
        End Try
    End Function

    Public Function GetTimeZoneLocal() As String
        Try
            Return TimeZoneInfo.Local.Id
        Catch
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Two-letter ISO 639-1 code of the current culture, such as "en"; empty on error.
    ''' </summary>
    Public Function GetLanguageCodeLocal() As String
        Try
            Return System.Globalization.CultureInfo.CurrentCulture.TwoLetterISOLanguageName
        Catch
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' When the text starts with '(', drops everything up to the character after the first ')',
    ''' then lower-cases and trims, so "(UTC+01:00) Amsterdam" becomes "amsterdam".
    ''' </summary>
    Private Function RemoveTZBrackets(ByVal DisplayName As String) As String
        Try
            If Mid(DisplayName, 1, 1) = "(" Then
                Dim idx As Integer = DisplayName.IndexOf(")")
                If idx > 0 Then DisplayName = Mid(DisplayName, idx + 2).Trim()
            End If
            Return DisplayName.ToLower.Trim
        Catch
            Return DisplayName.ToLower.Trim
        End Try
    End Function
End Class
