' Defines server-side data objects that are saved and sent as JSON with Newtonsoft. The persisted
' variable keeps a single backing string that both VariableValue and OAuthAction read and write.
' Setting VariableValue clears the cached OAuth object, so the next OAuthAction read decrypts and
' deserializes it again. Setting OAuthAction writes its encrypted JSON into that same string. The
' status types are plain carriers, and clsServerStatus adds local-only bookkeeping for when a
' status was last received.
Imports Newtonsoft.Json

Public Class clsServerPersistedVariable
	Public Property ParentId As String = ""
	Public Property NodeName As String = ""
	Public Property Name As String = ""
	Public Property DataType As ExtractFieldType

	<JsonIgnore>
	Public ReadOnly Property Key As String
		Get
			' Combines the owner and the variable name, so ParentId "abc" and Name "x" give
			' "abc.x". It is computed on each read and never serialized.
			Key = $"{ParentId}.{Name}"
		End Get
	End Property

	''' <summary>
	''' Backing text shared by VariableValue and OAuthAction. An empty string means the variable has
	''' no value.
	''' </summary>
	Dim strValue As String = ""

	Public Property VariableValue() As String
		Get
			If Not String.IsNullOrEmpty(strValue) Then
				VariableValue = strValue
			Else
				Return ""
			End If

		End Get
		Set(value As String)

			Try

				' Drops the cached OAuth object so that OAuthAction rebuilds it from the new text.
				objOAuthAction = Nothing

				If value Is Nothing Then value = ""

				' Normalizes the value using whatever DataType holds at this moment, so DataType
				' must be assigned before the value for the conversion to apply.
				Select Case Me.DataType

					Case ExtractFieldType.TypeBoolean
						strValue = value.BoolFromString.ToString

					Case ExtractFieldType.TypeDate, ExtractFieldType.TypeDateTime
						strValue = value.DateFromString.DateAndTimeStringSQLFormat

					Case ExtractFieldType.TypeDecimal
						strValue = value.DecimalFromString.ToString

					Case ExtractFieldType.TypeDouble
						strValue = value.DblFromString.ToString

					Case ExtractFieldType.TypeInteger, ExtractFieldType.TypeSmallInt
						strValue = value.IntFromString.ToString

					Case ExtractFieldType.TypeNumeric
						' Val reads only the leading numeric characters, so "12abc" is stored as
						' "12".
						strValue = Val(value).ToString

					Case ExtractFieldType.TypeSingle
						strValue = value.SngFromString.ToString

					Case ExtractFieldType.TypeTime
						strValue = value.DateFromString.TimeStringSQLFormat

					Case Else
						' Untyped values are stored without surrounding whitespace.
						strValue = value.Trim

				End Select

			Catch
				' If a conversion throws, the raw untrimmed input is kept unchanged.
				strValue = value
			End Try

		End Set
	End Property

	''' <summary>
	''' Lazily built copy of the OAuth action. Nothing means it has not been loaded yet or could not
	''' be decoded.
	''' </summary>
	Dim objOAuthAction As clsActionOAuth

	<JsonIgnore>
	Public Property OAuthAction As clsActionOAuth
		Get

			' Decrypts and deserializes only on first use. A failure leaves the cache as Nothing,
			' so every later read tries again.
			If objOAuthAction Is Nothing Then
				Try
					If strValue.Length > 0 Then
						Dim strDecrypted As String = strValue.DecryptStringFromBase64
						If strDecrypted.Length > 0 Then
							objOAuthAction = JsonConvert.DeserializeObject(Of clsActionOAuth)(strDecrypted)
						End If

					End If
				Catch
					objOAuthAction = Nothing
				End Try
			End If

			Return objOAuthAction

		End Get
		Set(value As clsActionOAuth)
			Try
				' Stores the object together with its encrypted JSON as the variable's value.
				' Passing Nothing clears both.
				If value Is Nothing = False Then
					objOAuthAction = value
					strValue = objOAuthAction.JsonEncrypted
				Else
					objOAuthAction = Nothing
					strValue = ""
				End If
			Catch
				' If encryption fails, both the object and the text are cleared rather than left
				' out of step.
				objOAuthAction = Nothing
				strValue = ""
			End Try
		End Set
	End Property

	<JsonIgnore>
	Public ReadOnly Property IsOAuth As Boolean
		Get
			Try
				' The prefix test ignores case, so "OAuth_Token" counts. A Nothing name throws
				' here and is reported as False.
				If Name.ToLower.StartsWith("oauth_") Then
					IsOAuth = True
				Else
					IsOAuth = False
				End If
			Catch
				Return False
			End Try
		End Get
	End Property

	Public Overrides Function ToString() As String
		' Key, OAuthAction and IsOAuth are excluded, so the stored text travels only through
		' VariableValue.
		Return JsonConvert.SerializeObject(Me, Formatting.None)
	End Function

End Class

Public Class clsServerUsageStatsClass
	Public Property ClassName As String
	Public Property Count As Integer
End Class

Public Class clsServerStatusSolution
	Public Property _id As String
	Public Property Name As String
	Public Property Enabled As Boolean
End Class

Public Class clsServerStatusMessageSource
	Public Property _id As String
	Public Property _SolutionId As String
	Public Property Name As String
	Public Property Details As String
	Public Property Enabled As Boolean
	Public Property SourceDescription As String
	Public Property MessagesToday As Long
	Public Property BytesReceived As Long
	Public Property ErrorsCount As Long
	Public Property LastError As String
End Class

Public Class clsServerStatusAutomation
	Public Property _id As String
	Public Property _SolutionId As String
	Public Property Name As String
	Public Property Details As String
	Public Property Enabled As Boolean
	Public Property MessagesTotal As Long
	Public Property MessagesToday As Long
	Public Property MessagesQueued As Long
	Public Property MessagesProcessing As Long
	Public Property MessagesOut As Long
	Public Property ErrorsCount As Long
	Public Property LastError As String
End Class

''' <summary>
''' Snapshot of a server's state. The JsonIgnore members are tracked only by the receiving side.
''' </summary>
Public Class clsServerStatus

	Public Property id As String
	Public Property Running As Boolean
	Public Property Application As String
	Public Property Build As String
	Public Property Started As Date
	Public Property ClientInterface As String
	Public Property Users As Integer
	Public Property UsersConnected As Integer
	Public Property UsersConnectedPeak As Integer
	Public Property DBType As String
	Public Property DBSize As String
	Public Property FreeDiskSpace As New List(Of String)

	Public Property WebApiUrl As String
	Public Property GatewayConnected As Boolean

	Public Property SerialNumber As String
	Public Property RegisteredUser As String

	Public Property RegisteredUserContact As String
	Public Property RegisteredUserEmail As String

	Public Property ProfessionalEdition As Boolean
	Public Property CommunityEdition As Boolean

	Public Property Evaluation As Boolean
	Public Property EvaluationExpires As Date
	Public Property LicencedUsers As Integer
	Public Property LicencedNodes As Integer

	Public Property ServiceMessageReader As String
	Public Property ServiceMessageProcessor As String
	Public Property LastStatusUpdate As Date

	Public Property Suspended As Boolean
	Public Property SuspendedReason As String

	Public Property DebugModeOn As Boolean

	Public Property IsFailOverServer As Boolean
	Public Property IsFailOverAutomatic As Boolean
	Public Property IsFailOverActive As Boolean

	Public Property MessagesProcessed As Long
	Public Property MessagesProcessedToday As Long

	Public Property Solutions() As New List(Of clsServerStatusSolution)
	Public Property MessageSources() As New List(Of clsServerStatusMessageSource)
	Public Property Automations() As New List(Of clsServerStatusAutomation)

	<JsonIgnore>
	Public Property Received As Boolean
	<JsonIgnore>
	Public Property LastReceived As Date = Now.AddSeconds(-60)

	<JsonIgnore>
	Public Property UpdateRequested As Boolean

	<JsonIgnore>
	Public ReadOnly Property UpTime As String
		Get
			Try
				' Counts whole seconds since Started and formats them. Any failure yields an empty
				' string.
				UpTime = DurationFromSecondsLong(System.Convert.ToInt64(Now.Subtract(Started).TotalSeconds))
			Catch
				Return ""
			End Try
		End Get
	End Property

	<JsonIgnore>
	Public ReadOnly Property SecondsSinceLastReceived As Integer
		Get
			Return System.Convert.ToInt32(Now.Subtract(LastReceived).TotalSeconds)
		End Get
	End Property

	<JsonIgnore>
	Public ReadOnly Property MessageProcessorRunning As Boolean
		Get
			Try
				' True only once a status has been received and the processor text contains
				' "Running", with case taken into account.
				If Received AndAlso Not String.IsNullOrEmpty(ServiceMessageProcessor) AndAlso ServiceMessageProcessor.Contains("Running") Then
					MessageProcessorRunning = True
				Else
					MessageProcessorRunning = False
				End If
			Catch
				Return False
			End Try
		End Get
	End Property

	Public Overrides Function ToString() As String
		' Uses the shared global serializer settings, unlike the compact output of the persisted
		' variable.
		Return JsonConvert.SerializeObject(Me, TGlobals.JsonSettings)
	End Function

End Class
