' Two helper classes. The first picks a usable IPv4 address out of an X-Forwarded-For header and
' converts dotted IPv4 text to and from eight-digit hex and a 32-bit number. The second buffers
' main-log lines in memory and appends them to a file from a 100 ms timer. Debug lines are written
' straight through an append-mode writer, which a 1 s timer closes after 2 idle seconds. Timers
' and buffer are created lazily on the first add call, and ClearLogs stops both timers, drops
' unsaved lines and archives the main log.
Option Explicit On

Public Class clsIPAddressFunctions
  Default ReadOnly Property XForwardedForExtractIPV4(ByVal HeaderValue As String) As String
    Get
      Try
        If String.IsNullOrEmpty(HeaderValue) Then Return ""
        Dim strBestIP As String = ""
        If Not HeaderValue.Contains(",") Then
          strBestIP = HeaderValue
          If IsInternalIP(strBestIP) Then Return ""
        Else
          Dim aList As List(Of String) = HeaderValue.SplitToList(",")
          For Each aItem As String In aList
            aItem = aItem.Trim
            If aItem.Length > 0 And aItem.Contains(".") And Not aItem.Contains(":") Then
              If Not IsInternalIP(aItem) Then ' Only set if another has not yet been set
                strBestIP = aItem
                Exit For
              End If
            End If
          Next
        End If
        If strBestIP.Length > 0 And strBestIP.Contains(".") And Not strBestIP.Contains(":") And strBestIP.Length < 16 Then
          Return strBestIP
        Else
          Return ""
        End If
      Catch
        Return ""
      End Try
    End Get
  End Property

  Public ReadOnly Property IPTOHex(ByVal IPAddress As String) As String
    Get
      Try
        Dim arrAddress() As String = Split(IPAddress, ".")
        ' H2X keeps only the last two hex digits, so an octet of 256 ("100") is written as "00".
        IPTOHex = H2X(arrAddress(0).IntFromString) & H2X(arrAddress(1).IntFromString) & H2X(arrAddress(2).IntFromString) & H2X(arrAddress(3).IntFromString)
      Catch
        Return ""
      End Try
    End Get
  End Property

  ''' <summary>
  ''' Mid is 1-based, so the first 17 characters are skipped and the next eight are read as four hex
  ''' octets.
  ''' </summary>
  Public ReadOnly Property IPFromVKey(ByVal VKey As String) As String
    Get
      Try
        Dim strIP As String = Mid(VKey, 18)
        Return CInt("&H" & Mid(strIP, 1, 2)).ToString & "." & _
               CInt("&H" & Mid(strIP, 3, 2)).ToString & "." & _
               CInt("&H" & Mid(strIP, 5, 2)).ToString & "." & _
               CInt("&H" & Mid(strIP, 7, 2)).ToString
      Catch
        Return ""
      End Try
    End Get
  End Property

  Public ReadOnly Property IPFromHEXIP(ByVal HexIP As String) As String
    Get
      Try
        Return CInt("&H" & Mid(HexIP, 1, 2)).ToString & "." & _
               CInt("&H" & Mid(HexIP, 3, 2)).ToString & "." & _
               CInt("&H" & Mid(HexIP, 5, 2)).ToString & "." & _
               CInt("&H" & Mid(HexIP, 7, 2)).ToString
      Catch
        Return ""
      End Try
    End Get
  End Property

  Public ReadOnly Property IPToLong(ByVal IPAddress As String) As Long
    Get
      Try
        Dim arrAddress() As String = Split(IPAddress, ".")
        Return 16777216L * CLng(arrAddress(0)) + 65536L * CLng(arrAddress(1)) + 256L * CLng(arrAddress(2)) + CLng(arrAddress(3))
      Catch
        Return 0
      End Try
    End Get
  End Property

  Public ReadOnly Property IsInternalIP(ByVal IPAddress As String) As Boolean
    Get
      Try
        Return IPAddress.IsLocalIPAddress()
      Catch
        Return False ' Accept and assume they are not a local address
      End Try
    End Get
  End Property

  Public ReadOnly Property H2X(ByVal Data As Integer) As String
    Get
      Try
        ' Padding then taking the right two characters gives 5 as "05" and 255 as "FF".
        Return Right("00" & Hex(Data), 2)
      Catch
        Return "00" ' High level function - accept failure - users function is resilient interally for failures.
      End Try
    End Get
  End Property

End Class

Public Class clsLogging


  ''' <summary>
  ''' Joined to file names with no separator added, so the data path must already end with one.
  ''' </summary>
  Private ReadOnly DDFPath As String = ""
  Private strLOGFileName As String = "PSL.LOG"
  Private ReadOnly strDBGLogFileName As String = "DEBUG.LOG"
  Private PSLLog As String
  Private srDBG As System.IO.TextWriter
  Private LastDbg As DateTime = Now
  Private LogFlushTimer As System.Timers.Timer
  Private DbgFlushTimer As System.Timers.Timer
  ''' <summary>
  ''' Counts lines added since the last save; above 1000, AddToLog saves synchronously instead of
  ''' waiting for the timer.
  ''' </summary>
  Private intLogPending As Integer
  Private blnLogInited As Boolean
  ''' <summary>
  ''' Set while AddToLog runs so the flush timer skips that tick rather than saving mid-append.
  ''' </summary>
  Private blnLogAdding As Boolean
  Private blnDbgAdding As Boolean
  Private strLogPending As System.Text.StringBuilder


  ' LOGGER --------------------------------------------------------------------------------

  Public Sub New(DataPath As String)
    'Initialise the default log values
    On Error Resume Next
    DDFPath = DataPath
    PSLLog = $"{DDFPath}{strLOGFileName}"
  End Sub

  ''' <summary>
  ''' The text before the first space is taken as the timestamp. Once one line's timestamp is at or
  ''' after FromDate, that line and every later line are returned, joined with LF. Only the file is
  ''' read, not lines still pending in memory.
  ''' </summary>
  Public Function GetLogFromDate(ByVal FromDate As DateTime) As String
    Try
      Dim aValue As System.Text.StringBuilder = New System.Text.StringBuilder
      Dim strLine As String
      Dim strDate As String
      Dim intFind As Integer
      Dim blnFound As Boolean
      Using srLOG As System.IO.StreamReader = System.IO.File.OpenText(PSLLog) 'Open the logFile (ReadOnly)
        While srLOG.Peek >= 0
          strLine = srLOG.ReadLine()
          If Not blnFound Then
            If strLine.Length > 0 Then
              intFind = strLine.IndexOf(" ")
              If intFind > 0 Then
                strDate = Mid(strLine, 1, intFind).Trim
                ' NowString writes "yyyy-MM-dd:HH:mm:ss", so character 11 is the colon after the
                ' date, and it is turned into a space so the text parses as a date and time.
                If Mid(strDate, 11, 1) = ":" Then Mid(strDate, 11, 1) = " "
                If strDate.DateFromString >= FromDate Then blnFound = True
              End If
            End If
          End If
          If blnFound Then
            aValue.Append(strLine)
            aValue.Append(vbLf)
          End If
        End While
      End Using
      GetLogFromDate = aValue.ToString
    Catch
      GetLogFromDate = ""
    End Try
  End Function

  ''' <summary>
  ''' Unsaved pending lines are discarded, not written, before the main log is moved to a
  ''' timestamped copy in the data path.
  ''' </summary>
  Public Function ClearLogs() As Boolean
    Try
      If LogFlushTimer IsNot Nothing Then LogFlushTimer.Stop()
      If DbgFlushTimer IsNot Nothing Then DbgFlushTimer.Stop()
      If blnLogInited Then strLogPending.Clear()
      intLogPending = 0
      blnLogAdding = False
      If srDBG IsNot Nothing Then
        srDBG.Close()
        srDBG = Nothing
      End If
      If System.IO.File.Exists(PSLLog) Then
        Try
          Dim strCopyPath As String = $"{DDFPath}PSL_{Now:yyyyMMddHHmmss}.log"
          If Not System.IO.File.Exists(strCopyPath) Then System.IO.File.Move(PSLLog, strCopyPath)
        Catch
        End Try
        ' After a successful move nothing remains at PSLLog; this removes the log when the move
        ' was skipped because the copy name exists, or when it failed.
        System.IO.File.Delete(PSLLog)
      End If
      If System.IO.File.Exists($"{DDFPath}{strDBGLogFileName}") Then System.IO.File.Delete($"{DDFPath}{strDBGLogFileName}")
      ClearLogs = True
    Catch
      ClearLogs = False
    End Try
  End Function

  Public Property LogFileName As String
    Get
      Return strLOGFileName
    End Get
    Set(ByVal Value As String)
      If Value <> strLOGFileName Then
        strLOGFileName = Value
        ' A name with no dot gets ".LOG", so "audit" becomes "audit.LOG".
        If strLOGFileName.IndexOf(".") = -1 Then
          strLOGFileName &= ".LOG"
        End If
        PSLLog = $"{DDFPath}{strLOGFileName}"
      End If
    End Set
  End Property

  Public ReadOnly Property LogFileSize As Long
    Get
      Try
        LogFileSize = PSLLog.GetFileLen
      Catch
        LogFileSize = 0
      End Try
    End Get
  End Property

  Private Sub InitLogging()
    ' Attempt to request permissions - not likely to succeed
    ' Instantiate variables to avoid sudden memory growth
    On Error Resume Next
    blnLogInited = True
    strLogPending = New System.Text.StringBuilder
    ' Both timers start stopped and are only started by the add calls.
    LogFlushTimer = New System.Timers.Timer(100)
    LogFlushTimer.Stop()
    DbgFlushTimer = New System.Timers.Timer(1000)
    DbgFlushTimer.Stop()
    AddHandler LogFlushTimer.Elapsed, AddressOf OnLogFlush ' Set Log Flush Event
    AddHandler DbgFlushTimer.Elapsed, AddressOf OnDbgFlush ' Set Debug Log Flush Event
    RequestPermission()
  End Sub

  ''' <summary>
  ''' A failed demand is swallowed, so logging continues either way.
  ''' </summary>
  Private Sub RequestPermission()
    Try
      Dim fP As New System.Security.Permissions.FileIOPermission(System.Security.Permissions.FileIOPermissionAccess.AllAccess, DDFPath)
      fP.AddPathList(System.Security.Permissions.FileIOPermissionAccess.Write, PSLLog)
      fP.Demand()
    Catch
    End Try
  End Sub

  Public Function AddToLog(ByVal Message As String) As Boolean
    Try
      If Not blnLogInited Then InitLogging()
      blnLogAdding = True
      intLogPending += 1
      ' The save happens before the new line is appended, so that line starts the next batch.
      If intLogPending > 1000 Then SavePendingLog()
      SyncLock strLogPending
        strLogPending.AppendLine($"{NowString} {Message.TrimBlanks}")
      End SyncLock
      ' Starting the timer here means the buffer reaches the file about 100 ms after the last add.
      If Not LogFlushTimer.Enabled Then LogFlushTimer.Start()
      blnLogAdding = False
      AddToLog = True
    Catch
      blnLogAdding = False
      AddToLog = False
    End Try
  End Function

  Public Function AddToDebugLog(ByVal Message As String) As Boolean
    ' Debug Write file is handled slightly differently from Log File because it appends
    ' rather than replaces, and it is rarely used on any high frequency basis.
    Try
      If Not blnLogInited Then InitLogging()
      blnDbgAdding = True
      ' Opened lazily in append mode and flushed after every line, so the file is current even
      ' before the idle close.
      If srDBG Is Nothing Then srDBG = System.IO.File.AppendText(DDFPath & strDBGLogFileName)
      srDBG.WriteLine($"{NowString} {Message}")
      srDBG.Flush()
      If Not DbgFlushTimer.Enabled Then DbgFlushTimer.Start()
      LastDbg = Now ' Reset timer
      blnDbgAdding = False
      AddToDebugLog = True
    Catch
      AddToDebugLog = False
    End Try
  End Function

  Private Sub CloseDebugLog()
    Try
      If srDBG IsNot Nothing Then
        srDBG.Close()
        ' The writer is released, and AddToDebugLog reopens it in append mode on the next write
        ' after an idle close.
        srDBG = Nothing
      End If
    Catch
    End Try
  End Sub

  Private Sub OnLogFlush(ByVal source As Object, ByVal e As System.Timers.ElapsedEventArgs)
    ' Just write the pending log
    On Error Resume Next
    ' A skipped tick leaves the timer running, so the save is retried on the next tick.
    If Not blnLogAdding Then
      LogFlushTimer.Stop()
      ' The timer stays stopped after a good save and restarts only when SavePendingLog reports an
      ' IO failure, retrying every 100 ms.
      If Not SavePendingLog() Then LogFlushTimer.Start()
    End If
  End Sub

  Public Sub FlushLog()
    On Error Resume Next
    ' Synchronous save for callers that need the file current now.
    SavePendingLog()
    If LogFlushTimer IsNot Nothing Then
      LogFlushTimer.Stop()
    End If
  End Sub

  Private Function SavePendingLog() As Boolean
    Try
      If blnLogInited Then
        SyncLock strLogPending
          If strLogPending.Length > 0 Then
            System.IO.File.AppendAllText(PSLLog, strLogPending.ToString)
          End If
          strLogPending.Clear()
        End SyncLock
      End If
      intLogPending = 0
      SavePendingLog = True
    Catch ex As System.IO.IOException
      SavePendingLog = False
    Catch
      ' Any other failure drops the buffer and reports success so the timer does not retry
      ' forever.
      strLogPending.Clear()
      intLogPending = 0
      SavePendingLog = True
    End Try
  End Function

  Private Sub OnDbgFlush(ByVal source As Object, ByVal e As System.Timers.ElapsedEventArgs)
    ' Close the debug log if it has been idle for more than 2 seconds
    On Error Resume Next
    If Not blnDbgAdding Then
      ' With 1 s ticks and a 2 s threshold, the writer closes between about 2 and 3 seconds after
      ' the last debug write.
      If Now.Subtract(LastDbg).TotalSeconds > 2 Then
        DbgFlushTimer.Stop()
        CloseDebugLog()
      End If
    End If
  End Sub

  Private ReadOnly Property NowString As String
    Get
      ' The colon between date and time is what GetLogFromDate swaps back to a space.
      Return $"{Now.Date:yyyy-MM-dd}:{Now:HH:mm:ss}"
    End Get
  End Property

End Class
