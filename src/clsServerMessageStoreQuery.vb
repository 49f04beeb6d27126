' Holds the filters and paging settings for one query against the MessageStore, SentItems or
' Outbox table, and carries that query's result list. IsSentItems is checked before IsOutbox; with
' neither set, the MessageStore is used. SQLStatement builds the SQL text with named parameters,
' and AddSearchParameters binds the @st1..@stN search parameters in the same order because both
' walk the cached SearchTerms list. The other named parameters (@SolutionId, @FromDate and so on)
' must be bound by the caller. After CreateList the caller fills the matching list, which
' CSVExport can turn into CSV and UpdateMime can enrich while CachedFull tracks how much has been
' loaded.
Imports System.Text
Imports Devart.Data.Universal
Imports Newtonsoft.Json
Public Class clsServerMessageStoreQuery
    Public Property _id As String = ""
    Public Property SolutionId As String = ""
    Public Property MessageSourceId As String = ""
    Public Property AutomationId As String = ""
    Public Property FolderId As String = ""
    ''' <summary>
    ''' FromDate and ToDate filter only when both differ from the default Date (see HasFromToDate);
    ''' SetFromToDate keeps them normalised to a start-of-day and end-of-day range.
    ''' </summary>
    Public Property FromDate As Date
    Public Property ToDate As Date
    Public Property SearchText As String = ""
    ''' <summary>
    ''' A value of 0 or less means no flag filter; a positive value is matched against MessageFlags
    ''' and applies only to MessageStore queries.
    ''' </summary>
    Public Property Flag As Integer
    ''' <summary>
    ''' 1 restricts to successful automations and 2 to failed ones; 0 leaves this unfiltered. It
    ''' applies only to MessageStore queries.
    ''' </summary>
    Public Property ReturnOnly As Integer
    ''' <summary>
    ''' PageNumber is 1-based; values below 1 are treated as the first page when the offset is
    ''' computed.
    ''' </summary>
    Public Property PageNumber As Integer = 1
    ''' <summary>
    ''' A value of 0 is replaced by 1000 inside SQLStatement, and that replacement is written back
    ''' to this property.
    ''' </summary>
    Public Property RowsPerPage As Integer = 1000
    ''' <summary>
    ''' IsCount and IsDelete change only the head of the statement; the table is still chosen by
    ''' IsSentItems and IsOutbox.
    ''' </summary>
    Public Property IsCount As Boolean
    Public Property IsDelete As Boolean
    Public Property IsSentItems As Boolean
    Public Property IsOutbox As Boolean
    ''' <summary>
    ''' The caller sets the total matching row count, typically from an IsCount query, so that
    ''' PageCount can be derived.
    ''' </summary>
    Public Property Count As Integer
    Public Sub New()
        ' Each instance replaces the empty default _id with a fresh TGlobals.UniqueKey.
        _id = TGlobals.UniqueKey
    End Sub
    ''' <summary>
    ''' Allocates only the list for the current target table and leaves the other two as they are.
    ''' It also resets the loaded-content counters that CachedFull reads.
    ''' </summary>
    Public Sub CreateList()
        If IsSentItems Then
            SentItems = New List(Of clsDBSentItem)
        ElseIf IsOutbox Then
            Outbox = New List(Of clsDBOutbox)
        Else
            Messages = New List(Of clsDBMessageStoreMessage)
        End If
        intMimeLoaded = 0
        intLogsLoaded = 0
    End Sub
    Public Messages As List(Of clsDBMessageStoreMessage)
    Public SentItems As List(Of clsDBSentItem)
    Public Outbox As List(Of clsDBOutbox)
    ''' <summary>
    ''' A default property indexed by the automation name, which is written unchanged into every row
    ''' because the items carry only an AutomationId. Any exception, including a Nothing list when
    ''' CreateList was not called for the current table, yields an empty string.
    ''' </summary>
    <JsonIgnore()> Default ReadOnly Property CSVExport(AutomationName As String) As String
        Get
            Try
                Dim x As New Chilkat.Csv()
                ' With column names enabled, row index 0 passed to SetCell is the first data row,
                ' so the row counter starts at 0 rather than 1.
                x.HasColumnNames = True
                ' The branch order must match SQLStatement and CreateList so that the list filled
                ' by the caller is the one exported here.
                If IsSentItems Then
                    x.SetColumnName(0, "SolutionId")
                    x.SetColumnName(1, "AutomationId")
                    x.SetColumnName(2, "AutomationName")
                    x.SetColumnName(3, "MessageStoreId")
                    x.SetColumnName(4, "DateSent")
                    x.SetColumnName(5, "SentTo")
                    x.SetColumnName(6, "SentFrom")
                    x.SetColumnName(7, "SentType")
                    x.SetColumnName(8, "Subject")
                    x.SetColumnName(9, "Scheduled")
                    x.SetColumnName(10, "Importance")
                    x.SetColumnName(11, "Attachments")
                    x.SetColumnName(12, "AttachmentNames")
                    x.SetColumnName(13, "Success")
                    x.SetColumnName(14, "Result")
                    x.SetColumnName(15, "MessageSize")
                    Dim i As Integer = 0
                    For Each SentItem In SentItems
                        x.SetCell(i, 0, SentItem.SolutionId)
                        x.SetCell(i, 1, SentItem.AutomationId)
                        x.SetCell(i, 2, AutomationName)
                        x.SetCell(i, 3, SentItem.MessageStoreId)
                        x.SetCell(i, 4, SentItem.DateSent.DateAndTimeStringSQLFormat)
                        x.SetCell(i, 5, SentItem.SentTo)
                        x.SetCell(i, 6, SentItem.SentFrom)
                        x.SetCell(i, 7, SentItem.SentType.ToString)
                        x.SetCell(i, 8, SentItem.Subject)
                        x.SetCell(i, 9, SentItem.Scheduled.YorNFromBool)
                        x.SetCell(i, 10, SentItem.Importance.ToString)
                        x.SetCell(i, 11, SentItem.Attachments.YorNFromBool)
                        x.SetCell(i, 12, SentItem.AttachmentNames)
                        x.SetCell(i, 13, SentItem.Success.YorNFromBool)
                        x.SetCell(i, 14, SentItem.Result)
                        x.SetCell(i, 15, SentItem.MessageSize.ToString)
                        i += 1
                    Next
                ElseIf IsOutbox Then
                    x.SetColumnName(0, "Id")
                    x.SetColumnName(1, "SolutionId")
                    x.SetColumnName(2, "AutomationId")
                    x.SetColumnName(3, "AutomationName")
                    x.SetColumnName(4, "MessageStoreId")
                    x.SetColumnName(5, "DateAdded")
                    x.SetColumnName(6, "Scheduled")
                    x.SetColumnName(7, "ScheduledDate")
                    x.SetColumnName(8, "Status")
                    x.SetColumnName(9, "SendTo")
                    x.SetColumnName(10, "SendFrom")
                    x.SetColumnName(11, "SendType")
                    x.SetColumnName(12, "Subject")
                    x.SetColumnName(13, "Attachments")
                    x.SetColumnName(14, "AttachmentNames")
                    Dim i As Integer = 0
                    For Each OutItem In Outbox
                        x.SetCell(i, 0, OutItem._id)
                        x.SetCell(i, 1, OutItem.SolutionId)
                        x.SetCell(i, 2, OutItem.AutomationId)
                        x.SetCell(i, 3, AutomationName)
                        x.SetCell(i, 4, OutItem.MessageStoreId)
                        x.SetCell(i, 5, OutItem.DateAdded.DateAndTimeStringSQLFormat)
                        x.SetCell(i, 6, OutItem.Scheduled.YorNFromBool)
                        ' Unscheduled items leave the ScheduledDate cell empty rather than writing
                        ' a default date.
                        If OutItem.Scheduled Then
                            x.SetCell(i, 7, OutItem.ScheduledDate.DateAndTimeStringSQLFormat)
                        End If
                        x.SetCell(i, 8, OutItem.Status.ToString)
                        x.SetCell(i, 9, OutItem.SendTo)
                        x.SetCell(i, 10, OutItem.SendFrom)
                        x.SetCell(i, 11, OutItem.SendTypeText)
                        x.SetCell(i, 12, OutItem.Subject)
                        x.SetCell(i, 13, OutItem.Attachments.YorNFromBool)
                        x.SetCell(i, 14, OutItem.AttachmentNames)
                        i += 1
                    Next
                Else
                    x.SetColumnName(0, "Id")
                    x.SetColumnName(1, "SolutionId")
                    x.SetColumnName(2, "MessageSourceId")
                    x.SetColumnName(3, "AutomationId")
                    x.SetColumnName(4, "AutomationName")
                    x.SetColumnName(5, "IncomingId")
                    x.SetColumnName(6, "MessageDate")
                    x.SetColumnName(7, "MessageSize")
                    x.SetColumnName(8, "MessageFlags")
                    x.SetColumnName(9, "SentTo")
                    x.SetColumnName(10, "SentFrom")
                    x.SetColumnName(11, "Subject")
                    x.SetColumnName(12, "Importance")
                    x.SetColumnName(13, "Attachments")
                    x.SetColumnName(14, "AttachmentNames")
                    x.SetColumnName(15, "AutomationStatus")
                    x.SetColumnName(16, "AutomationProcessedDate")
                    x.SetColumnName(17, "AutomationReturnValue")
                    x.SetColumnName(18, "AutomationError")
                    Dim i As Integer = 0
                    For Each DBMSg In Messages
                        x.SetCell(i, 0, DBMSg._id)
                        x.SetCell(i, 1, DBMSg.SolutionId)
                        x.SetCell(i, 2, DBMSg.MessageSourceId)
                        x.SetCell(i, 3, DBMSg.AutomationId)
                        x.SetCell(i, 4, AutomationName)
                        x.SetCell(i, 5, DBMSg.IncomingUid)
                        x.SetCell(i, 6, DBMSg.MessageDate.DateAndTimeStringSQLFormat)
                        x.SetCell(i, 7, DBMSg.MessageSize.ToString)
                        ' FlagDescription is exported here, while the SQL selects the raw
                        ' MessageFlags value.
                        x.SetCell(i, 8, DBMSg.FlagDescription)
                        x.SetCell(i, 9, DBMSg.SentTo)
                        x.SetCell(i, 10, DBMSg.SentFrom)
                        x.SetCell(i, 11, DBMSg.Subject)
                        x.SetCell(i, 12, DBMSg.Importance.ToString)
                        x.SetCell(i, 13, DBMSg.Attachments.YorNFromBool)
                        x.SetCell(i, 14, DBMSg.AttachmentNames)
                        x.SetCell(i, 15, DBMSg.Status)
                        x.SetCell(i, 16, DBMSg.AutomationDate.DateAndTimeStringSQLFormat)
                        x.SetCell(i, 17, DBMSg.AutomationReturnValue)
                        x.SetCell(i, 18, DBMSg.AutomationErrorValue)
                        i += 1
                    Next
                End If
                ' SaveToString returns the whole CSV text, header row included.
                Return x.SaveToString()
            Catch
                Return ""
            End Try
        End Get
    End Property
    ''' <summary>
    ''' Counts the characters of Mime text attached through UpdateMime since the last CreateList.
    ''' </summary>
    Private intMimeLoaded As Integer
    ''' <summary>
    ''' Counts the log lines attached through UpdateMime since the last CreateList.
    ''' </summary>
    Private intLogsLoaded As Integer
    ''' <summary>
    ''' Becomes true once more than 5,000,000 Mime characters or more than 5,000 log lines have been
    ''' attached. For example, 5,000,001 characters with no logs already reports full.
    ''' </summary>
    <JsonIgnore()> ReadOnly Property CachedFull As Boolean
        Get
            If intMimeLoaded > 5000000 Then Return True
            If intLogsLoaded > 5000 Then Return True
            Return False
        End Get
    End Property
    ''' <summary>
    ''' Attaches Mime text and automation log lines to the first message in Messages whose _id
    ''' matches, then stops. Unmatched ids and Outbox or SentItems queries, which have no Messages
    ''' list, change nothing. Exceptions are swallowed, so a Nothing Mime or Logs leaves the
    ''' assignments made but the counters unchanged.
    ''' </summary>
    Public Sub UpdateMime(MessageId As String, Mime As String, Logs As List(Of clsMessageLogLine))
        Try
            If Not Me.Messages Is Nothing Then
                For Each DBMSG In Messages
                    If DBMSG._id = MessageId Then
                        DBMSG.Mime = Mime
                        DBMSG.AutomationLog = Logs
                        intMimeLoaded += Mime.Length
                        intLogsLoaded += Logs.Count
                        Exit For
                    End If
                Next
            End If
        Catch
        End Try
    End Sub
    ''' <summary>
    ''' Rounds up so that a partial last page still counts. With Count 2500 and RowsPerPage 1000,
    ''' the division gives 2 with remainder 500, so 3 is returned. A zero or negative Count gives 0.
    ''' </summary>
    <JsonIgnore()> ReadOnly Property PageCount As Integer
        Get
            If Count > 0 Then
                ' A zero or negative RowsPerPage falls back to 1000 so that the division cannot
                ' fail.
                Dim intRows As Integer = If(RowsPerPage > 0, RowsPerPage, 1000)
                Dim i As Integer = Count \ intRows
                If Count Mod intRows > 0 Then i += 1
                Return i
            Else
                Return 0
            End If
        End Get
    End Property
    ''' <summary>
    ''' Built on first use and never rebuilt, so later changes to SearchText are not seen by
    ''' SQLStatement or AddSearchParameters.
    ''' </summary>
    Private listSearchTerms As List(Of String)
    <JsonIgnore()> ReadOnly Property SearchTerms As List(Of String)
        Get
            If listSearchTerms Is Nothing Then
                ' A "+" becomes a space before splitting with SplitToListExceptDoubleQuoted, so
                ' "a+b" and "a b" give the same terms.
                listSearchTerms = SearchText.Replace("+", " ").SplitToListExceptDoubleQuoted(" ", True, True)
            End If
            Return listSearchTerms
        End Get
    End Property
    Public Sub AddSearchParameters(CMD As UniCommand)
        Dim strParameter As String
        Dim i As Integer
        Try
            If Not String.IsNullOrEmpty(SearchText) Then
                For Each SearchTerm In SearchTerms
                    i += 1
                    ' Each term is passed through StripQuotes, SQLEncode and SQLLikeWithPercents
                    ' before binding, so the bound value is the LIKE pattern that the ESCAPE '\'
                    ' clause in SQLStatement expects.
                    strParameter = SearchTerm.StripQuotes.SQLEncode.SQLLikeWithPercents
                    CMD.Parameters.Add($"@st{i}", strParameter)
                Next
            End If
        Catch
        End Try
    End Sub
    ''' <summary>
    ''' Builds the statement head (SELECT COUNT, SELECT columns or DELETE) in strCMD and the
    ''' conditions in wstrCMD. " AND " is added only when wstrCMD already holds a condition.
    ''' HasKeywords adds a Keywords column to the MessageStore text search.
    ''' </summary>
    ReadOnly Property SQLStatement(DatabaseType As eDatabaseTypes, HasKeywords As Boolean) As String
        Get
            Dim strCMD As New StringBuilder
            Dim wstrCMD As New StringBuilder
            If Not IsDelete Then
                If IsCount Then
                    If IsSentItems Then
                        strCMD.Append($"SELECT COUNT(Id) FROM SentItems WHERE ")
                    ElseIf IsOutbox Then
                        strCMD.Append($"SELECT COUNT(Id) FROM Outbox WHERE ")
                    Else
                        strCMD.Append($"SELECT COUNT(Id) FROM MessageStore WHERE ")
                    End If
                Else
                    If IsSentItems Then
                        strCMD.Append($"SELECT Id,SolutionId,AutomationId,MessageStoreId,Subject,Scheduled,SentFrom,SentTo,SentType,Importance," &
                                      "DateSent,Success,Result,Attachments,MessageSize ")
                        strCMD.Append($"FROM SentItems WHERE ")
                    ElseIf IsOutbox Then
                        strCMD.Append($"SELECT Id,SolutionId,AutomationId,ActionId,MessageStoreId,Subject,Scheduled,ScheduledDate,DateAdded,SendFrom,SendTo,SendType,Retries,Status " &
                                      "FROM Outbox WHERE ")
                    Else
                        strCMD.Append($"SELECT Id,SolutionId,MessageSourceId,IncomingUid,Subject,SentFrom,SentTo,Importance,MessageDate,MessageFlags,MessageSize,AutomationId,AutomationPending,AutomationSuccess,AutomationError,AutomationReturnValue,AutomationDate,Attachments,AttachmentNames " &
                                      "FROM MessageStore WHERE ")
                    End If
                End If
            Else
                If IsSentItems Then
                    strCMD.Append($"DELETE FROM SentItems WHERE ")
                ElseIf IsOutbox Then
                    strCMD.Append("DELETE FROM Outbox WHERE ")
                Else
                    strCMD.Append("DELETE FROM MessageStore WHERE ")
                End If
            End If
            ' SolutionId is tested first, so it never needs a leading AND.
            If Not String.IsNullOrEmpty(SolutionId) Then wstrCMD.Append($"SolutionId=@SolutionId")
            ' MessageSourceId, Flag, FolderId and ReturnOnly are MessageStore columns, so these
            ' filters are skipped for the other two tables.
            If Not (IsSentItems Or IsOutbox) Then
                If Not String.IsNullOrEmpty(MessageSourceId) Then
                    If wstrCMD.Length > 0 Then wstrCMD.Append(" AND ")
                    wstrCMD.Append($"MessageSourceId=@MessageSourceId")
                End If
                If Flag > 0 Then
                    If wstrCMD.Length > 0 Then wstrCMD.Append(" AND ")
                    wstrCMD.Append($"MessageFlags=@Flag")
                End If
                If Not String.IsNullOrEmpty(FolderId) Then
                    If wstrCMD.Length > 0 Then wstrCMD.Append(" AND ")
                    wstrCMD.Append($"FolderId=@FolderId")
                Else
                    If wstrCMD.Length > 0 Then wstrCMD.Append(" AND ")
                    wstrCMD.Append($"(FolderId IS NULL OR FolderId='')")
                End If

                If ReturnOnly > 0 Then
                    If wstrCMD.Length > 0 Then wstrCMD.Append(" AND ")
                    Select Case ReturnOnly
                        Case 1
                            ' The boolean literal form is chosen from TGlobals.LocalSettings
                            ' rather than from the DatabaseType argument: true/false for
                            ' PostgreSQL and 1/0 otherwise.
                            If TGlobals.LocalSettings.DatabaseUsingPostgreSQL Then
                                wstrCMD.Append($"AutomationSuccess=true")
                            Else
                                wstrCMD.Append($"AutomationSuccess=1")
                            End If
                        Case 2
                            If TGlobals.LocalSettings.DatabaseUsingPostgreSQL Then
                                wstrCMD.Append($"AutomationSuccess=false")
                            Else
                                wstrCMD.Append($"AutomationSuccess=0")
                            End If
                    End Select
                End If
            End If
            If Not String.IsNullOrEmpty(AutomationId) Then
                If wstrCMD.Length > 0 Then wstrCMD.Append(" AND ")
                wstrCMD.Append($"AutomationId=@AutomationId")
            End If
            ' Each table is filtered on its own date column. BETWEEN includes both ends, which is
            ' why SetFromToDate stretches ToDate to the end of its day.
            If HasFromToDate Then
                If wstrCMD.Length > 0 Then wstrCMD.Append(" AND ")
                If IsSentItems Then
                    wstrCMD.Append($"(DateSent BETWEEN @FromDate AND @ToDate)")
                ElseIf IsOutbox Then
                    wstrCMD.Append($"(ScheduledDate BETWEEN @FromDate AND @ToDate)")
                Else
                    wstrCMD.Append($"(MessageDate BETWEEN @FromDate AND @ToDate)")
                End If
            End If
            If Not String.IsNullOrEmpty(SearchText) Then
                Dim strlike = "LIKE"
                Dim strescape = " ESCAPE '\'"
                ' ILIKE makes PostgreSQL matching case-insensitive; the other databases keep LIKE.
                If DatabaseType = eDatabaseTypes.PostgreSQL Then
                    strlike = "ILIKE"
                End If
                Dim i As Integer
                ' Terms are joined with AND, and within one term the columns are joined with OR. A
                ' search of "invoice acme" therefore needs each word to appear in at least one
                ' searched column, using @st1 and @st2.
                For Each SearchTerm In SearchTerms
                    i += 1
                    If wstrCMD.Length > 0 Then wstrCMD.Append(" AND ")
                    If IsSentItems Then
                        wstrCMD.Append($"(Subject {strlike} @st{i}{strescape} OR SentFrom {strlike} @st{i}{strescape} OR SentTo {strlike} @st{i}{strescape})")
                    ElseIf IsOutbox Then
                        wstrCMD.Append($"(Subject {strlike} @st{i}{strescape} OR SendFrom {strlike} @st{i}{strescape} OR SendTo {strlike} @st{i}{strescape})")
                    Else
                        wstrCMD.Append($"(Subject {strlike} @st{i}{strescape} OR SentFrom {strlike} @st{i}{strescape} OR SentTo {strlike} @st{i}{strescape} " &
                            $"OR AttachmentNames {strlike} @st{i}{strescape} OR AutomationReturnValue {strlike} @st{i}{strescape} {If(HasKeywords, $"OR Keywords {strlike} @st{i}{strescape}", "")})")
                    End If
                Next
            End If
            ' "1=1" keeps the trailing WHERE valid when no filter was added, including when ORDER
            ' BY follows.
            If wstrCMD.Length = 0 Then wstrCMD.Append("1=1")
            ' Ordering and paging apply only to row-returning SELECTs, because COUNT and DELETE
            ' take no page.
            If Not IsCount And Not IsDelete Then
                If RowsPerPage = 0 Then RowsPerPage = 1000
                Dim i As Integer = PageNumber - 1
                If i < 0 Then i = 0
                ' The offset is (PageNumber - 1) * RowsPerPage. PageNumber 3 with 1000 rows gives
                ' 2000, and PageNumber 0 or less gives 0.
                i = i * RowsPerPage
                ' A fixed order is needed so that successive pages do not overlap. SentItems sort
                ' by Id, Outbox by ScheduledDate, and MessageStore newest first.
                wstrCMD.Append($" ORDER BY ")
                If IsSentItems Then
                    wstrCMD.Append("Id")
                ElseIf IsOutbox Then
                    wstrCMD.Append("ScheduledDate")
                Else
                    wstrCMD.Append("MessageDate DESC")
                End If
                ' SQLite takes "LIMIT offset,count", PostgreSQL takes "LIMIT count OFFSET offset",
                ' and every other type gets the OFFSET ... FETCH NEXT form.
                Select Case DatabaseType
                    Case eDatabaseTypes.SQLite
                        wstrCMD.Append($" LIMIT {i},{RowsPerPage}")
                    Case eDatabaseTypes.PostgreSQL
                        wstrCMD.Append($" LIMIT {RowsPerPage} OFFSET {i}")
                    Case Else
                        wstrCMD.Append($" OFFSET {i} ROWS FETCH NEXT {RowsPerPage} ROWS ONLY")
                End Select

            End If
            strCMD.Append(wstrCMD.ToString)
            Return strCMD.ToString
        End Get
    End Property
    <JsonIgnore()> Public ReadOnly Property HasFromToDate As Boolean
        Get
            ' Both dates must be set. SetFromToDate guarantees this by filling a missing end with
            ' a far-off year.
            Return (FromDate <> Nothing And ToDate <> Nothing)
        End Get
    End Property
    ''' <summary>
    ''' Returns True only when the stored range actually changes. A missing end is filled with the
    ''' start of 1900 or the end of 2200. FromDate is cut to midnight and ToDate extended to the end
    ''' of its day. For example, giving only a to-date yields FromDate in 1900 and ToDate at the end
    ''' of the chosen day. Giving neither date clears an existing range. Any exception returns
    ''' False.
    ''' </summary>
    Public Function SetFromToDate(SelectedFromDate As Date, SelectedToDate As Date) As Boolean
        Try
            If SelectedFromDate <> Nothing Or SelectedToDate <> Nothing Then
                If SelectedFromDate = Nothing Then SelectedFromDate = #1/1/1900#
                If SelectedToDate = Nothing Then SelectedToDate = #12/31/2200#
                ' Comparing against the normalised values lets a repeat call with the same days
                ' report no change, even when the times differ.
                If FromDate = SelectedFromDate.Date And ToDate = SelectedToDate.EndOfDay Then Return False
                FromDate = SelectedFromDate.Date
                ToDate = SelectedToDate.EndOfDay
                Return True
            Else
                If FromDate <> Nothing Or ToDate <> Nothing Then
                    FromDate = Nothing
                    ToDate = Nothing
                    Return True
                End If
            End If
            Return False
        Catch
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Produces a readable summary of the active filters, joined with " AND ". Any exception yields
    ''' an empty string.
    ''' </summary>
    <JsonIgnore()> Public ReadOnly Property QueryDescription As String
        Get
            Try
                Dim strDescription As String = ""
                If Not String.IsNullOrEmpty(SearchText) Then
                    strDescription = $"Containing {SearchText.EncloseInQuotes}"
                End If
                If HasFromToDate Then
                    If strDescription.Length > 0 Then strDescription += " AND "
                    If IsOutbox Then
                        strDescription += "Scheduled Date"
                    ElseIf IsSentItems Then
                        strDescription += "Sent Date"
                    Else
                        strDescription += "Message Date"
                    End If
                    strDescription += " Between "
                    ' The year-1900 and year-2200 fillers from SetFromToDate are shown as "Any"
                    ' instead of a date. Real dates use the current culture's short date format.
                    If FromDate.Year > 1900 Then
                        strDescription += FromDate.Date.ToString("d")
                    Else
                        strDescription += "Any"
                    End If
                    strDescription += " - "
                    If ToDate.Year < 2200 Then
                        strDescription += ToDate.Date.ToString("d")
                    Else
                        strDescription += "Any"
                    End If
                End If
                If Not IsSentItems And Not IsOutbox Then
                    If Flag > 0 Then
                        ' The flag is described through the flag list in TGlobals.LocalSettings;
                        ' an unknown flag number adds nothing to the description.
                        Dim objflag = TGlobals.LocalSettings.MessageFlag(Flag)
                        If Not objflag Is Nothing Then
                            If strDescription.Length > 0 Then strDescription += " AND "
                            strDescription += objflag.Description
                        End If
                    End If
                    If ReturnOnly > 0 Then
                        If strDescription.Length > 0 Then strDescription += " AND "
                        Select Case ReturnOnly
                            Case 1
                                strDescription += "Success Only"
                            Case 2
                                strDescription += "Failed Only"
                        End Select
                    End If
                End If
                Return strDescription
            Catch
                Return ""
            End Try
        End Get
    End Property
    ''' <summary>
    ''' Serializes the instance to single-line JSON. JsonIgnore members are left out, while the
    ''' public result lists are included.
    ''' </summary>
    Public Overrides Function ToString() As String
        Return JsonConvert.SerializeObject(Me, Formatting.None)
    End Function

End Class
