' Keeps the counters for a message-handling automation process: queued, processing, handled today,
' sent out, errors, a settable total and the last error text. The Inc/Dec methods, Clear and the
' value setters (except MessagesTotal's) also raise a change counter. A poller reads
' MessageStatsUpdated, refreshes its view, then sets it False to take back only the changes it
' saw. CopyTo pushes this instance's values into another one through its setters.
Imports System.Threading
Public Class clsAutomationProcessInfo
	''' <summary>
	''' intUpdated counts changes not yet acknowledged, and intUpdatedSeen holds the intUpdated
	''' value captured by the last read of MessageStatsUpdated.
	''' </summary>
	Private intQueued As Long
	Private intProcessing As Long
	Private intCountToday As Long
	Private intOut As Long
	Private intErrors As Long
	Private intTotal As Long
	Private intUpdated As Long
	Private intUpdatedSeen As Long

	Public Property LastError As String = ""

	Public Sub IncQueued()
		Threading.Interlocked.Increment(intQueued)
		Threading.Interlocked.Increment(intUpdated)
	End Sub

	Public Sub DecQueued()
		Threading.Interlocked.Decrement(intQueued)
		' A decrement below zero is clamped back to 0: from 0, Decrement gives -1, which is then
		' set to 0. The change is still counted.
		If intQueued < 0 Then Threading.Interlocked.Exchange(intQueued, 0)
		Threading.Interlocked.Increment(intUpdated)
	End Sub

	Public Sub IncProcessing()
		Threading.Interlocked.Increment(intProcessing)
		Threading.Interlocked.Increment(intUpdated)
	End Sub

	Public Sub DecProcessing()
		Threading.Interlocked.Decrement(intProcessing)
		If intProcessing < 0 Then Threading.Interlocked.Exchange(intProcessing, 0)
		Threading.Interlocked.Increment(intUpdated)
	End Sub

	Public Sub IncCount()
		Threading.Interlocked.Increment(intCountToday)
		Threading.Interlocked.Increment(intUpdated)
	End Sub

	Public Sub IncErrors()
		Threading.Interlocked.Increment(intErrors)
		Threading.Interlocked.Increment(intUpdated)
	End Sub

	Public Sub IncOut()
		Threading.Interlocked.Increment(intOut)
		Threading.Interlocked.Increment(intUpdated)
	End Sub

	''' <summary>
	''' The total is set with a plain assignment and never raises the change counter.
	''' </summary>
	Public Property MessagesTotal() As Long
		Get
			Return intTotal
		End Get
		Set(ByVal value As Long)
			intTotal = value
		End Set
	End Property

	Public Property MessagesQueued() As Long
		Get
			Return intQueued
		End Get
		Set(ByVal value As Long)
			' Writing the current value is skipped, so unchanged values don't flag an update.
			If value <> intQueued Then
				Threading.Interlocked.Exchange(intQueued, value)
				Threading.Interlocked.Increment(intUpdated)
			End If
		End Set
	End Property

	Public Property MessagesProcessing() As Long
		Get
			Return intProcessing
		End Get
		Set(ByVal value As Long)
			If value <> intProcessing Then
				Threading.Interlocked.Exchange(intProcessing, value)
				Threading.Interlocked.Increment(intUpdated)
			End If
		End Set
	End Property

	Public Property MessagesToday() As Long
		Get
			Return intCountToday
		End Get
		Set(ByVal value As Long)
			If value <> intCountToday Then
				Threading.Interlocked.Exchange(intCountToday, value)
				Threading.Interlocked.Increment(intUpdated)
			End If
		End Set
	End Property

	Public Property MessagesOut() As Long
		Get
			Return intOut
		End Get
		Set(ByVal value As Long)
			If value <> intOut Then
				Threading.Interlocked.Exchange(intOut, value)
				Threading.Interlocked.Increment(intUpdated)
			End If
		End Set
	End Property

	Public Property ErrorsCount() As Long
		Get
			Return intErrors
		End Get
		Set(ByVal value As Long)
			If value <> intErrors Then
				Threading.Interlocked.Exchange(intErrors, value)
				Threading.Interlocked.Increment(intUpdated)
			End If
		End Set
	End Property

	''' <summary>
	''' True while any change has been counted since the last reset. Setting False removes the
	''' changes seen by the last read; setting True adds one change.
	''' </summary>
	Public Property MessageStatsUpdated() As Boolean
		Get
			intUpdatedSeen = intUpdated
			If intUpdatedSeen > 0 Then
				Return True
			Else
				Return False
			End If
		End Get
		Set(ByVal value As Boolean)
			If value = False Then
				' Example: intUpdated is 5 and a read stores 5 as seen. Two later changes make it
				' 7, and setting False subtracts 5, which leaves 2 so the newer changes still read
				' True. Exchange zeroes seen, so a repeated False subtracts nothing.
				Threading.Interlocked.Add(intUpdated, -Threading.Interlocked.Exchange(intUpdatedSeen, 0))
			Else
				Threading.Interlocked.Increment(intUpdated)
			End If
		End Set
	End Property

	''' <summary>
	''' Only today's count, errors and out are reset. Queued, processing and total keep their
	''' values.
	''' </summary>
	Public Sub Clear()
		Threading.Interlocked.Exchange(intCountToday, 0)
		Threading.Interlocked.Exchange(intErrors, 0)
		Threading.Interlocked.Exchange(intOut, 0)
		Threading.Interlocked.Increment(intUpdated)
		LastError = ""
	End Sub

	Public Sub CopyTo(ByVal Info As clsAutomationProcessInfo)
		' The total is not copied. The target's change counter rises once for each value that
		' differs.
		Info.ErrorsCount = intErrors
		Info.MessagesToday = intCountToday
		Info.MessagesOut = intOut
		Info.MessagesProcessing = intProcessing
		Info.MessagesQueued = intQueued
		Info.LastError = LastError
	End Sub
End Class
