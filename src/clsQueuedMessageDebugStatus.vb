' Builds a JSON-serializable snapshot of a message's debug state, holding identifiers, the current
' break line, the last error, completion flags and a list of named values. SetFromMessage fills
' the snapshot from a clsMessage, and ToString then serializes it with JsonSettingsCompressed.
' LastSentVars persists across calls, while Variables is rebuilt on each call. As a result,
' Variables carries only values that are new or changed since the previous SetFromMessage on the
' same instance.
#Region "Imports"
Imports Newtonsoft.Json
#End Region

Public Class clsQueuedMessageDebugStatus

	Private _SessionId, _ClientId, _MessageProcessorId, _MessageStoreId, _AutomationId As String
	Private _BreakLine As Integer
	Private _Variables As List(Of clsKeyValuePair)
	Private _LastError As String
	Private _Completed, _CompletedSuccess As Boolean
	Private _ReturnValue As String

	''' <summary>
	''' Remembers the last value recorded for each name, matched case-insensitively, and is never
	''' cleared.
	''' </summary>
	Private LastSentVars As List(Of clsKeyValuePair)

	Public Property SessionId As String
		Get
			Return _SessionId
		End Get
		Set(value As String)
			_SessionId = value
		End Set
	End Property

	Public Property ClientId As String
		Get
			Return _ClientId
		End Get
		Set(value As String)
			_ClientId = value
		End Set
	End Property

	Public Property MessageProcessorId As String
		Get
			Return _MessageProcessorId
		End Get
		Set(value As String)
			_MessageProcessorId = value
		End Set
	End Property

	Public Property MessageStoreId As String
		Get
			Return _MessageStoreId
		End Get
		Set(value As String)
			_MessageStoreId = value
		End Set
	End Property

	Public Property AutomationId As String
		Get
			Return _AutomationId
		End Get
		Set(value As String)
			_AutomationId = value
		End Set
	End Property

	Public Property BreakLine As Integer
		Get
			Return _BreakLine
		End Get
		Set(value As Integer)
			_BreakLine = value
		End Set
	End Property

	Public Property Variables As List(Of clsKeyValuePair)
		Get
			Return _Variables
		End Get
		Set(value As List(Of clsKeyValuePair))
			_Variables = value
		End Set
	End Property

	Public Property LastError As String
		Get
			Return _LastError
		End Get
		Set(value As String)
			_LastError = value
		End Set
	End Property

	Public Property Completed As Boolean
		Get
			Return _Completed
		End Get
		Set(value As Boolean)
			_Completed = value
		End Set
	End Property

	Public Property CompletedSuccess As Boolean
		Get
			Return _CompletedSuccess
		End Get
		Set(value As Boolean)
			_CompletedSuccess = value
		End Set
	End Property

	Public Property ReturnValue As String
		Get
			Return _ReturnValue
		End Get
		Set(value As String)
			_ReturnValue = value
		End Set
	End Property

	Public Sub SetFromMessage(ByVal EMessage As clsMessage)
		Try
			If EMessage Is Nothing Then Return
			If Not String.IsNullOrEmpty(EMessage.DebugClientId) Then
				ClientId = EMessage.DebugClientId
			Else
				ClientId = ""
			End If
			BreakLine = EMessage.DebugCurrentLineNumber
			AutomationId = EMessage.AutomationId
			MessageStoreId = EMessage.MessageStoreId
			LastError = EMessage.LastError
			'Variables
			If LastSentVars Is Nothing Then LastSentVars = New List(Of clsKeyValuePair)
			If Variables Is Nothing Then
				Variables = New List(Of clsKeyValuePair)
			Else
				Variables.Clear()
			End If
			Dim V As clsKeyValuePair
			Dim VS As clsActionSet
			Dim CF As clsMessageExtractedField
			For Each VS In EMessage.Automation.VariablesList
				' Values are cut to 5000 characters before comparison, so changes beyond that
				' length are not detected.
				V = New clsKeyValuePair(VS.Name, ExtensionMethods.TruncateWithElipses(EMessage.VariableValue(VS.Name), 5000))
				AddVariable(V)
			Next
			' Automation variables go first, then extracted fields, then lists. A later source
			' with the same name replaces the earlier entry only when its value differs.
			For Each CF In EMessage.ExtractedFields.Items.Values
				V = New clsKeyValuePair(CF.Name, CF.Value)
				AddVariable(V)
			Next
			If EMessage.Lists IsNot Nothing Then
				Dim LO As List(Of clsKeyValuePair) = EMessage.Lists.GetAllForDebug
				If LO IsNot Nothing Then
					For Each V In LO
						AddVariable(V)
					Next
				End If
			End If
		Catch ex As Exception
			' The exception is logged, and whatever was filled in before the failure remains.
			SystemError("clsQueuedMessageDebugStatus.SetFromMessage", "")
		End Try
	End Sub

	''' <summary>
	''' Skips a value equal to the one last recorded for its name. Otherwise it records the value
	''' and adds or overwrites the matching Variables entry. Any exception is silently ignored.
	''' </summary>
	Private Sub AddVariable(ByVal ThisVar As clsKeyValuePair)
		Try
			Dim LastV As clsKeyValuePair = LastVariableValue(ThisVar.Name)
			If LastV IsNot Nothing Then
				Dim CurValue As String = LastV.Value
				If CurValue = ThisVar.Value Then
					'No need to send it again
					Return
				Else
					' The comparison is case-sensitive on values, even though names are matched
					' ignoring case.
					LastV.Value = ThisVar.Value
				End If
			Else
				LastSentVars.Add(ThisVar)
			End If
			For Each V As clsKeyValuePair In Variables
				If V.Name.ToLower = ThisVar.Name.ToLower Then
					V.Value = ThisVar.Value
					Return
				End If
			Next
			Variables.Add(ThisVar)
		Catch ex As Exception
		End Try
	End Sub

	''' <summary>
	''' Returns the stored pair itself, so changing its Value updates LastSentVars directly.
	''' </summary>
	Private ReadOnly Property LastVariableValue(ByVal Name As String) As clsKeyValuePair
		Get
			Try
				If LastSentVars IsNot Nothing Then
					Name = Name.ToLower
					For Each V As clsKeyValuePair In LastSentVars
						If V.Name.ToLower = Name Then Return V
					Next
				End If
			Catch ex As Exception
			End Try
			Return Nothing
		End Get
	End Property

	Public Overrides Function ToString() As String
		' Returns the serialized snapshot.
		Return JsonConvert.SerializeObject(Me, JsonSettingsCompressed)
	End Function

End Class
