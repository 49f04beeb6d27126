' Keeps thread-safe message counts for each automation and folder in a concurrent dictionary. Its
' key is the automation id joined directly to the folder id, and an empty folder id marks the
' automation's own entry. Writers such as Count's setter, Clear, Increment and Move create a
' missing entry with TryGetValue followed by GetOrAdd, so if another thread adds the entry first,
' that entry receives the update. Each entry also counts its changes, which FolderCounts reads and
' resets so it can report only the folders changed since the last report. Most members catch
' errors and return zero or Nothing, or report the error.
Imports System.Collections.Concurrent
Imports System.Threading

Public Class clsServerMessageCounts
    ''' <summary>
    ''' One counter entry. Every change to it also raises a change counter, so reporting can tell
    ''' that the value was touched since the last send even if it ended equal.
    ''' </summary>
    Private Class clsServerMessageCountItem
        Public Property AutomationId As String
        Public Property FolderId As String
        Private _Count As Long
        Public ReadOnly Property Count As Long
            Get
                Return Interlocked.Read(_Count)
            End Get
        End Property
        Private intChanges As Long
        Public Sub Increment()
            Interlocked.Increment(_Count)
            Interlocked.Increment(intChanges)
        End Sub
        Public Sub SetValue(Amount As Long)
            Interlocked.Exchange(_Count, Amount)
            Interlocked.Increment(intChanges)
        End Sub
        Public Sub Add(Amount As Long)
            Interlocked.Add(_Count, Amount)
            Interlocked.Increment(intChanges)
        End Sub
        Public Sub Subtract(Amount As Long)
            Interlocked.Add(_Count, 0 - Amount)
            Interlocked.Increment(intChanges)
            ' The clamp is a separate step after the add. A count of 3 minus 5 briefly becomes -2,
            ' then 0.
            If Interlocked.Read(_Count) < 0 Then Interlocked.Exchange(_Count, 0)
        End Sub
        Public ReadOnly Property ChangedSinceStatsSent As Boolean
            Get
                If Interlocked.Read(intChanges) > 0 Then Return True Else Return False
            End Get
        End Property
        ''' <summary>
        ''' Resets only the change counter and keeps the count itself.
        ''' </summary>
        Public Sub StatsSent()
            Interlocked.Exchange(intChanges, 0)
        End Sub
    End Class
    Private ReadOnly Ids As ConcurrentDictionary(Of String, clsServerMessageCountItem) = New ConcurrentDictionary(Of String, clsServerMessageCountItem)
    ''' <summary>
    ''' Sums every entry whose automation id matches, including the empty-folder entry, by scanning
    ''' all values rather than looking up a key.
    ''' </summary>
    Default Public ReadOnly Property CountAutomation(AutomationId As String) As Long
        Get
            Try
                Dim total As Long
                Dim i As clsServerMessageCountItem = Nothing
                For Each i In Ids.Values
                    If i.AutomationId = AutomationId Then
                        total += i.Count
                    End If
                Next
                Return total
            Catch
                Return 0
            End Try
        End Get
    End Property
    ''' <summary>
    ''' Maps folder id to count for one automation and skips the empty-folder entry. With All false
    ''' it includes only changed entries and marks each one as sent, so a second call with no
    ''' changes in between returns Nothing.
    ''' </summary>
    Public ReadOnly Property FolderCounts(AutomationId As String, Optional All As Boolean = False) As Dictionary(Of String, Long)
        Get
            Try
                Dim dict As Dictionary(Of String, Long) = Nothing
                For Each i As clsServerMessageCountItem In Ids.Values
                    If i.AutomationId = AutomationId AndAlso Not String.IsNullOrEmpty(i.FolderId) AndAlso (All Or i.ChangedSinceStatsSent) Then
                        ' Created lazily, so when no entry matches the result is Nothing rather
                        ' than an empty dictionary.
                        If dict Is Nothing Then dict = New Dictionary(Of String, Long)
                        If Not All Then i.StatsSent()
                        dict.Add(i.FolderId, i.Count)
                    End If
                Next
                Return dict
            Catch
                Return Nothing
            End Try
        End Get
    End Property
    Public Sub Clear(AutomationId As String, FolderId As String)
        Try
            If String.IsNullOrEmpty(FolderId) Then FolderId = ""
            Dim i As clsServerMessageCountItem = Nothing
            ' Resets an existing entry or creates one at zero; either way the entry counts as
            ' changed for the next FolderCounts.
            If Ids.TryGetValue(AutomationId & FolderId, i) Then
                i.SetValue(0)
            Else
                i = New clsServerMessageCountItem
                i.AutomationId = AutomationId
                i.FolderId = FolderId
                ' If another thread added this key first, GetOrAdd returns that entry and the new
                ' one is dropped.
                Ids.GetOrAdd(AutomationId & FolderId, i).SetValue(0)
            End If
        Catch
            TGlobals.SystemError("clsServerMessageCounts.Clear", "")
        End Try
    End Sub
    ''' <summary>
    ''' Reading a missing entry returns 0 without creating it, while setting a value creates the
    ''' entry.
    ''' </summary>
    Public Property Count(AutomationId As String, FolderId As String) As Long
        Get
            Dim i As clsServerMessageCountItem = Nothing
            If String.IsNullOrEmpty(FolderId) Then FolderId = ""
            If Ids.TryGetValue(AutomationId & FolderId, i) Then
                Return i.Count
            Else
                Return 0
            End If
        End Get
        Set(value As Long)
            Dim i As clsServerMessageCountItem = Nothing
            If String.IsNullOrEmpty(FolderId) Then FolderId = ""
            If Ids.TryGetValue(AutomationId & FolderId, i) Then
                i.SetValue(value)
            Else
                i = New clsServerMessageCountItem
                i.AutomationId = AutomationId
                i.FolderId = FolderId
                Ids.GetOrAdd(AutomationId & FolderId, i).SetValue(value)
            End If
        End Set
    End Property
    ''' <summary>
    ''' Moving zero messages, or moving between folders that are equal once normalized, does
    ''' nothing. The source is lowered only if it exists and stops at zero, while the target always
    ''' gains the full amount: with source 2 and target 1, moving 5 gives 0 and 6.
    ''' </summary>
    Public Sub Move(AutomationId As String, ToFolderId As String, FromFolderId As String, Messages As Long)
        Try
            If Messages = 0 Then Exit Sub
            Dim i As clsServerMessageCountItem = Nothing
            If String.IsNullOrEmpty(FromFolderId) Then FromFolderId = ""
            If String.IsNullOrEmpty(ToFolderId) Then ToFolderId = ""
            If FromFolderId = ToFolderId Then Exit Sub
            If Ids.TryGetValue(AutomationId & FromFolderId, i) Then
                i.Subtract(Messages)
            End If
            Dim j As clsServerMessageCountItem = Nothing
            If Ids.TryGetValue(AutomationId & ToFolderId, j) Then
                j.Add(Messages)
            Else
                j = New clsServerMessageCountItem
                j.AutomationId = AutomationId
                j.FolderId = ToFolderId
                Ids.GetOrAdd(AutomationId & ToFolderId, j).Add(Messages)
            End If
        Catch
            TGlobals.SystemError("clsServerMessageCounts.Move", "")
        End Try
    End Sub
    ''' <summary>
    ''' Uses FolderId as passed, without turning Nothing into an empty string. A missing entry is
    ''' created at 1.
    ''' </summary>
    Public Sub Increment(AutomationId As String, FolderId As String)
        Try
            Dim i As clsServerMessageCountItem = Nothing
            If Ids.TryGetValue(AutomationId & FolderId, i) Then
                i.Increment()
            Else
                i = New clsServerMessageCountItem
                i.AutomationId = AutomationId
                i.FolderId = FolderId
                Ids.GetOrAdd(AutomationId & FolderId, i).Increment()
            End If
        Catch
            TGlobals.SystemError("clsServerMessageCounts.Increment", "")
        End Try
    End Sub
    ''' <summary>
    ''' An empty folder id returns early, so the automation's own entry is never removed here.
    ''' </summary>
    Public Sub Delete(AutomationId As String, FolderId As String)
        Try
            If String.IsNullOrEmpty(FolderId) Then Exit Sub
            Dim i As clsServerMessageCountItem = Nothing
            Ids.TryRemove(AutomationId & FolderId, i)
        Catch
            TGlobals.SystemError("clsServerMessageCounts.Delete", "")
        End Try
    End Sub
    ''' <summary>
    ''' A missing entry is not created; an existing one stops at zero.
    ''' </summary>
    Public Sub Subtract(AutomationId As String, FolderId As String, Amount As Long)
        Try
            If String.IsNullOrEmpty(FolderId) Then FolderId = ""
            Dim i As clsServerMessageCountItem = Nothing
            If Ids.TryGetValue(AutomationId & FolderId, i) Then
                i.Subtract(Amount)
            End If
        Catch
            TGlobals.SystemError("clsServerMessageCounts.Subtract", "")
        End Try
    End Sub
    ''' <summary>
    ''' Drops every entry for all automations, whereas the two-argument Clear keeps its entry and
    ''' sets it to zero.
    ''' </summary>
    Public Sub Clear()
        Ids.Clear()
    End Sub
    ''' <summary>
    ''' Sums every entry across all automations and folders.
    ''' </summary>
    Public ReadOnly Property Total As Long
        Get
            Try
                Dim lngTotal As Long
                For Each i In Ids
                    lngTotal += i.Value.Count
                Next
                Return lngTotal
            Catch
                Return 0
            End Try
        End Get
    End Property
End Class
