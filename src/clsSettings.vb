Option Explicit On
Option Strict On
Option Infer Off

Imports System.Text


Public Class clsSettings
	
	''' <summary>
	''' Storage key of the settings document; ServerUid hands back this same value under a name that
	''' neither serializer writes.
	''' </summary>
	Public Property _id As String = ""
	
	''' <summary>
	''' Both serializers skip these two values, so a loaded instance carries these initializer
	''' values unless code assigns them at run time.
	''' </summary>
	<LiteDB.BsonIgnoreAttribute> <Newtonsoft.Json.JsonIgnoreAttribute> Public Property AppTitle As String = "ThinkAutomation"
	<LiteDB.BsonIgnoreAttribute> <Newtonsoft.Json.JsonIgnoreAttribute> Public Property AppDownloadURL As String = "https://www.product.example/download"

	Public Property SerialNumber As String = ""
	Public Property RegisteredEmail As String = ""
	Public Property RegisteredUser As String = ""
	Public Property UnlockCode As String = ""

	Public Property MetaDataPort As Integer = 9110
	Public Property HTTPInterfacePort As Integer = 9899
	
	Public Property HTTPInterfacePortSSL As Integer = 9898
	Public Property GatewayHTTPHost As String = "api.gateway.example"
	Public Property GatewayHTTPPort As Integer = 80
	Public Property GatewayHTTPPortSSL As Integer = 443
	
	Public Property GatewayInstanceHost As String = "api.gateway.example"
	Public Property GatewayInstancePort As Integer = 9111
	''' <summary>
	''' Defaults to 0, which GatewayListenDescriptionInstances treats as no backup port and leaves
	''' out of its text.
	''' </summary>
	Public Property GatewayInstancePortBackup As Integer
	
	''' <summary>
	''' An empty bind address is shown as "all interfaces" by the gateway listen descriptions near
	''' the end of the class.
	''' </summary>
	Public Property GatewayBindHTTP As String = ""
	Public Property GatewayBindInstance As String = ""
	
	Public Property TCPBackLog As Integer = 128
	Public Property MinimumPasswordLength As Integer = 8
	Public Property DefaultUserName As String = "Admin"
	Public Property EmailMailServer As String = ""
	Public Property EmailUserName As String = ""
	Public Property EmailSendTo As String = ""
	Public Property EmailFrom As String = ""
	Public Property EmailEvery As Integer
	Public Property EmailSubject As String = ""
	Public Property EmailUseSecure As Boolean
	Public Property EmailSSLOption As Integer
	Public Property EmailServerPort As Integer = 25
	Public Property EmailOverrideFrom As Boolean
	
	Public Property EmailAllowUserReplyTo As Boolean
	Public Property EmailSendGrid As Boolean
	Public Property EmailQueueSize As Integer = 100
	Public Property EmailCSS As String = ""
	
	Public Property WhosOnIntegration As Boolean
	Public Property WhosOnShowButton As Boolean
	Public Property WhosOnServer As String = ""
	Public Property WhosOnDomain As String = ""
	
	Public Property SendErrorsToAdmin As Boolean = True
	
	Public Property WebMessageViewerURL As String = ""

	Public Property WebAPIGateway As Boolean = True
	
	Public Property MaxProcessorTasks As Integer = 8
	
	Public Property TwilioEnabled As Boolean
	Public Property TwilioDefaultPhone As String = ""
	
	Public Property NoAutoBlackList As Boolean
	
	Public Property BlackListAfter As Integer = 10
	Public Property BlackListClearAfterMinutes As Integer = 60
	Public Property BlackListRetrySeconds As Integer = 60
	
	Public Property FirewallType As SettingsProxyType
	Public Property FirewallIP As String = ""
	Public Property FirewallPort As Integer = 8080
	Public Property FirewallUser As String = ""
	
	Public Property HTTPProxyType As SettingsProxyType
	Public Property HTTPProxyServer As String = ""
	Public Property HTTPProxyPort As Integer = 8080
	Public Property HTTPProxyUser As String = ""
	
	Public Property SendUsageData As Boolean = True
	Public Property CheckUpdates As Boolean = True
	Public Property GetPreReleaseUpdates As Boolean
	
	Public Property MetaDataEncrypt As Boolean
	Public Property MetaDataShared As Boolean
	Public Property MetaDataBackup As Boolean
	Public Property MetaDataKeepRevisions As Boolean
	Public Property MetaDataMaxRevisions As Integer = 10
	
	Public Property MetaDataAutoExport As Boolean
	Public Property MetaDataAutoExportFolder As String = ""

	Public Property NuGetSources As String = ""

	Public Property DisableDailyDeletes As Boolean
	Public Property DailyMaintenanceLogRetentionMaxDays As Integer = 1095

	Public Property HTTPInterfaceRateLimited As Boolean = False
	Public Property HTTPInterfaceRateLimitPerSecond As Integer = 4
	Public Property HTTPInterfaceRateLimitPerMinute As Integer = 200
	Public Property HTTPInterfaceRateLimitPerHour As Integer = 4000

	Public Property WebMessageStoreEnabled As Boolean = True
	Public Property WebMessageStoreViewColumns As String = "open,attachments,from,to,date,importance,size,subject"
	Public Property WebMessageStoreViewDateFormat As String = "g"
	Public Property WebMessageSoreViewMaxFromToCharacters As Integer
	
	Public Property HTMLToTextNew As Boolean
	
	''' <summary>
	''' The getter returns only the raw comma-separated string; the parsed times that
	''' TimeForDailyMaintenance uses are built here in the setter.
	''' </summary>
	Public Property DailyMaintenanceTime As String
		Get
			Return strDailyMaintenceTime
		End Get
		Set(Value As String)
	
			Try
				' The list is rebuilt when the text changes or when it has never been built. The
				' first assignment therefore parses even a value equal to the field's initial
				' default.
				If (Value <> strDailyMaintenceTime) Or (dteDailyMaintenceTimes Is Nothing) Then
	
					' A new list replaces the old one before parsing. If a chunk throws, the catch
					' below leaves the times parsed before it and the new string in place.
					dteDailyMaintenceTimes = New List(Of DateTime)
					
					' Nothing or empty clears the string and leaves the list empty, so no minute
					' counts as maintenance time.
					If Value Is Nothing OrElse String.IsNullOrEmpty(Value) Then
						strDailyMaintenceTime = ""
					Else
						strDailyMaintenceTime = Value
						
						Dim lstChunks As List(Of String) = strDailyMaintenceTime.SplitToList(",",True)
						For Each strTime As String In lstChunks
							' Only the Hour and Minute of each converted chunk are read later. For
							' example, "22:00:00,04:00:00" yields two entries that match 22:00 and
							' 04:00.
							dteDailyMaintenceTimes.Add(strTime.DateFromString)
						Next
	
					End If
				
				End If 
	
			Catch
	
			End Try
		
		End Set
	End Property
	
	Public Property SMTPServerEnabled As Boolean
	
	Public Property SMTPServerHost As String = "localhost"
	Public Property SMTPServerPort As Integer = 587
	Public Property SMTPUserName As String = ""
	
	Public Property DefaultLoggingLevel As Integer = 1
	
	Public Property BootStrapVersion As Integer = 5
	
	Public Property SQLiteConnectionParameters As String = "Synchronous=Normal;Journal Mode=WAL;CacheSize=8000;Busy Timeout=5000;"
	
	Public Property LocalAPICertPFXFile As String = ""
	Public Property LocalAPICertStore As String = ""
	Public Property LocalAPICertStorePasswordEnc As String = ""
	Public Property LocalAPICertSubject As String = ""
	
	Public Property EmailPasswordEnc As String = ""
	Public Property EmailSendGridAPIKeyEnc As String = ""
	
	Public Property TranslateAccountUserEnc As String = ""
	Public Property TranslateAccountPassEnc As String = ""

	Public Property DefaultUserSaltEnc As String = ""
	Public Property DefaultPasswordEnc As String = ""
	
	Public Property HTTPProxyPasswordEnc As String = ""
	Public Property FirewallPasswordEnc As String = ""
	
	Public Property TwilioSIDEnc As String = ""
	Public Property TwilioTokenEnc As String = ""
	
	Public Property MetaDataPasswordEnc As String = ""

	Public Property SMTPServerPasswordEnc As String = ""
	
	Public Property MicrosoftUseClientCredentials As Boolean
	Public Property MicrosoftClientIdEnc As String = ""
	Public Property MicrosoftClientSecretEnc As String = ""
	Public Property MicrosoftTenantIdEnc As String = ""
	Public Property MicrosoftUseAppOnlyAccess As Boolean
	
	''' <summary>
	''' AIProviders and Secrets are nested objects created with each instance, so they are never
	''' Nothing unless a caller or a deserializer sets them so.
	''' </summary>
	Public Property AIProviders As clsSettingsAIProviders = New clsSettingsAIProviders
	''' <summary>
	''' Excluded from JSON only, so ToString never carries it while the LiteDB mapping has no ignore
	''' attribute on it.
	''' </summary>
	<Newtonsoft.Json.JsonIgnoreAttribute> Public Property AIProvidersSettingsUpdated As Boolean
	
	Public Property Secrets As clsSettingsSecrets = New clsSettingsSecrets
	
	Public Property OpenAIKeyEnc As String = ""
	Public Property OpenAIEmbeddingsModel As String = "text-embedding-3-small"
	Public Property OpenAIEmbeddingsSize As Integer = 1536

	Public Property TwitterAppBearerTokenEnc As String = ""
	Public Property TwitterClientIdEnc As String = ""
	Public Property TwitterClientSecretEnc As String = ""
	
	''' <summary>
	''' Nested variables object that is created with the instance and stored along with the rest of
	''' the settings.
	''' </summary>
	Public Property Constants As clsVariables = New clsVariables

	<Newtonsoft.Json.JsonIgnoreAttribute> <LiteDB.BsonIgnoreAttribute> ReadOnly Property ServerUid As String
		Get
			Return _id
		End Get
	End Property
	
	''' <summary>
	''' Cached joined form of the white list. The getter overwrites it from the dictionary keys on
	''' each read.
	''' </summary>
	Private strWhiteList As String = ""
	''' <summary>
	''' Lets InWhiteList skip the mask loop when no entry holds a "*" or "?".
	''' </summary>
	Private blnWhiteListHasWildCards As Boolean
	''' <summary>
	''' Set only when the exact entry "*.*.*.*" is present; it makes InWhiteList accept every
	''' address at once.
	''' </summary>
	Private blnWhiteListAll As Boolean
	
	Private strBlackList As String = ""
	Private blnBlackListHasWildCards As Boolean
	''' <summary>
	''' False until an entry is added, so InBlackList can answer False at once for an unused list.
	''' </summary>
	Private blnBlackListUsed As Boolean
	
	''' <summary>
	''' Used as sets: each key equals its value. With the default comparer, duplicate detection is
	''' case-sensitive and exact.
	''' </summary>
	Private ReadOnly lstWhiteList As New Dictionary(Of String,String)
	Private ReadOnly lstBlackList As New Dictionary(Of String,String)
	''' <summary>
	''' Keyed by flag Number. The table setter admits only numbers above zero.
	''' </summary>
	Private ReadOnly lstFlags As Dictionary(Of Integer,clsSettingsMessageStoreFlag) = New Dictionary(Of Integer,clsSettingsMessageStoreFlag)

	''' <summary>
	''' Initial text only. The parsed list stays Nothing until the DailyMaintenanceTime setter runs,
	''' and until then TimeForDailyMaintenance returns False.
	''' </summary>
	Private strDailyMaintenceTime As String = "22:00:00,04:00:00"
	
	Private dteDailyMaintenceTimes As List(Of DateTime)
	Private intHour As Integer
	Private intMinute As Integer

	<Newtonsoft.Json.JsonIgnoreAttribute> ReadOnly Property EmailFromAddress As String
		Get
			Try
				Dim strFromEmail As String = EmailFrom
				If strFromEmail.Length = 0 Then strFromEmail = RegisteredEmail
				
				'Add display name if possible
				If (strFromEmail.Length > 0) AndAlso (Not strFromEmail.Contains("<")) AndAlso ((RegisteredUser.Length > 0) And (Not RegisteredUser.Contains("<")) And (Not RegisteredUser.Contains(">"))) Then
					strFromEmail = $"{RegisteredUser} <{strFromEmail}>"
				End If
				
				Return strFromEmail
			Catch 
				' On any exception the raw EmailFrom is returned without the RegisteredEmail
				' fallback.
				Return EmailFrom
			End Try
			
		End Get
	End Property
	
	<Newtonsoft.Json.JsonIgnoreAttribute> ReadOnly Property EmailSendSmartHost As Boolean
		Get
			' True only for a plain SMTP relay; SendGrid mode returns False even when a mail
			' server is filled in.
			If (Not EmailSendGrid) AndAlso (EmailMailServer.Length > 0) Then Return True
			Return False
		End Get
	End Property
	
	''' <summary>
	''' Wraps free-form CSS in a style element. For example, "p{margin:0}" becomes "&lt;style&gt;"
	''' CRLF "p{margin:0}&lt;/style&gt;" CRLF, text already wrapped only gains the trailing CRLF,
	''' and blank text gives "".
	''' </summary>
	<Newtonsoft.Json.JsonIgnoreAttribute> ReadOnly Property EmailDefaultCSS As String
		Get
			Try
				Dim strCSS As String = EmailCSS.Trim
				If strCSS.Length = 0 Then Return ""
				If Not strCSS.StartsWith("<style",StringComparison.OrdinalIgnoreCase) Then
					strCSS = "<style>" & vbCrLf & strCSS
				End If
				If Not strCSS.EndsWith("</style>",StringComparison.OrdinalIgnoreCase) Then
					strCSS = strCSS & "</style>"
				End If

				Return strCSS & vbCrLf
			Catch
				Return ""
			End Try
		End Get
	End Property
		
	''' <summary>
	''' Backing cache for EmailSendVia. Once built, it keeps the values it was built from until the
	''' setter replaces it or resets it to Nothing.
	''' </summary>
	Private objEmailSendVia As clsAutomationOutgoingMessageSendVia
	<Newtonsoft.Json.JsonIgnoreAttribute> Property EmailSendVia As clsAutomationOutgoingMessageSendVia
		Get	
			' Built lazily from the current email settings on first read. Later edits to the
			' server, port, user or password are not reflected until the cache is reset through
			' the setter.
			If objEmailSendVia Is Nothing Then
				objEmailSendVia = New clsAutomationOutgoingMessageSendVia
			
				' In SendGrid mode only the decrypted API key is copied. Otherwise all the SMTP
				' fields are copied, with the password decrypted from EmailPasswordEnc.
				If EmailSendGrid Then
					objEmailSendVia.SendGridKey = EmailSendGridAPIKey
				Else 
					objEmailSendVia.SMTPServer = EmailMailServer
					objEmailSendVia.SMTPPort = EmailServerPort
					objEmailSendVia.SMTPUser = EmailUserName
					objEmailSendVia.SMTPPass = EmailPassword
					objEmailSendVia.SMTPSecure = EmailUseSecure
					objEmailSendVia.SMTPSSLOption = EmailSSLOption
				End If
			End If 
		
			Return objEmailSendVia
		End Get
		Set(Value As clsAutomationOutgoingMessageSendVia)
			objEmailSendVia = Value
		End Set
	End Property
	
	<Newtonsoft.Json.JsonIgnoreAttribute> ReadOnly Property MessageStoreFlags As List(Of clsSettingsMessageStoreFlag)
		Get
			' Returns a new list of the current flags in dictionary enumeration order, so adding
			' or removing items in it does not change lstFlags.
			Return lstFlags.Values.ToList
		End Get
	End Property

	''' <summary>
	''' Default indexer: settings(3) returns flag 3, and a number that has no flag gives Nothing
	''' rather than an exception.
	''' </summary>
	<Newtonsoft.Json.JsonIgnoreAttribute> Default ReadOnly Property MessageStoreFlag(Number As Integer) As clsSettingsMessageStoreFlag
		Get
			Try
				
				Dim objFlag As clsSettingsMessageStoreFlag = Nothing
				If lstFlags.TryGetValue(Number,objFlag) Then
					Return objFlag
				End If
						
				Return Nothing
			
			Catch
				Return Nothing
			End Try	
		End Get
	End Property
	
	Public Property MessageStoreFlagsTableData As String
		Get
			Try
		
				Dim tblFlags As clsTableData = New clsTableData("","")
				tblFlags.FormatString = "Number|Desc|Color"
				' intIndex counts only the rows written, so skipped flags leave no gaps in the
				' table.
				Dim intIndex As Integer	= 0
				For Each objFlag As clsSettingsMessageStoreFlag In lstFlags.Values
					If objFlag.Number > 0 Then
						tblFlags.RowColString(intIndex,0) = objFlag.Number.ToString()
						tblFlags.RowColString(intIndex,1) = objFlag.Description
						tblFlags.RowColString(intIndex,2) = objFlag.ColorHex
						intIndex += 1
					End If
				Next
		
				Return tblFlags.TableString
				
			Catch
				TGlobals.SystemError("objSettings.MessageStoreFlags.Get", "")
				Return ""
			End Try
		End Get
		Set(value As String)
			Try
				' The flags are cleared first, so a blank value leaves none. An exception further
				' down leaves only the flags added before it.
				lstFlags.Clear
				If Not String.IsNullOrWhiteSpace(value) Then
	
					Dim objFlag As clsSettingsMessageStoreFlag
					Dim tblFlags As clsTableData = New clsTableData("","")
					tblFlags.FormatString = "Number|Desc|Color"
					tblFlags.TableString = value
				
					For intIndex As Integer = 0 To tblFlags.RowCount -1
						
						objFlag = New clsSettingsMessageStoreFlag
						' Rows whose number converts to zero or less are dropped. A repeated
						' number makes Add throw, and the catch then stops loading the remaining
						' rows.
						objFlag.Number = tblFlags.RowColString(intIndex,0).IntFromString
						objFlag.Description = tblFlags.RowColString(intIndex,1)
						' Tables with only two columns are accepted, and their flags keep the
						' ColorHex value the new object starts with.
						If tblFlags.ColCount > 2 Then objFlag.ColorHex = tblFlags.RowColString(intIndex,2)
						If objFlag.Number > 0 Then lstFlags.Add(objFlag.Number,objFlag)
						
					Next
	
				End If
			Catch
				TGlobals.SystemError("objSettings.MessageStoreFlags.Set", "")
			End Try
		End Set
	End Property
	
	Public Property WhiteListIPAddresses As String
		Get
			Try
				Dim strAdd As String = ""
				Dim objSB As New System.Text.StringBuilder
				For Each strAdd In lstWhiteList.Keys
					If strAdd.Length > 1 Then
						If objSB.Length > 0 Then
							objSB.Append(";")
						End If
						objSB.Append(strAdd)
					End If
				Next strAdd
				
				strWhiteList = objSB.ToString()
		
				Return strWhiteList
				
			Catch
				TGlobals.SystemError("objSettings.WhiteListIPAddresses.Get", "")
				Return ""
			End Try
		End Get
		Set(Value As String)
	
			Try
				Dim lstChunks As List(Of String)
				Dim strIP As String
			
				' Every piece of white-list state is reset before parsing, so each assignment
				' replaces the list instead of merging into it.
				strWhiteList = ""
				blnWhiteListHasWildCards = False
				blnWhiteListAll = False
				lstWhiteList.Clear()
				
				If Not String.IsNullOrEmpty(Value) Then
		   	
					' Commas, CR and LF all become ";", so "a, b" CRLF "c" splits into a, b, an
					' empty chunk and c. The trim and length test drop the empty chunk.
					Value = Value.Replace(",",";")
					Value = Value.Replace(vbCr,";")
					Value = Value.Replace(vbLf,";")
					
					lstChunks = Value.Split(CChar(";")).ToList()
					
					For Each strIP In lstChunks
						strIP = strIP.Trim
						If (strIP.Length > 0) AndAlso (Not lstWhiteList.ContainsKey(strIP)) Then
				
							lstWhiteList.Add(strIP, strIP)
							If strWhiteList.Length > 0 Then strWhiteList += ";"
							
							If strIP.Contains("*") Or strIP.Contains("?") Then
								blnWhiteListHasWildCards = True
								' Only this exact pattern turns on the allow-all flag; other
								' wildcard entries go through the mask loop in InWhiteList.
								If strIP = "*.*.*.*" Then blnWhiteListAll = True
							End If
				
							strWhiteList += strIP
						
						End If
					Next
					
					'Add loopback address
					If Not lstWhiteList.ContainsKey("127.0.0.1") Then
						lstWhiteList.Add("127.0.0.1", "127.0.0.1")
					End If

					'Add IPV6 loopback address
					If Not lstWhiteList.ContainsKey("::1") Then
						lstWhiteList.Add("::1", "::1")
					End If
						
				End If
			
			Catch
				TGlobals.SystemError("objSettings.WhiteListIPAddresses.Set", "")
			End Try
	
		End Set
	End Property
 
	''' <summary>
	''' Adds a single entry at run time without rebuilding the list. Unlike the setter, it does not
	''' reject loopback addresses or "*", and it does not update strBlackList, which the getter
	''' rebuilds anyway.
	''' </summary>
	Public Sub BlackListAdd(IP As String)

		Try
		
			If Not String.IsNullOrEmpty(IP) Then

				IP = IP.Trim
				
				' Repeated entries are ignored, so calling this again for the same address changes
				' nothing.
				If Not lstBlackList.ContainsKey(IP) Then
					
					blnBlackListUsed = True
					
					If IP.Contains("*") Or IP.Contains("?") Then blnBlackListHasWildCards = True
					
					lstBlackList.Add(IP,IP)
					
				End If
				
			End If
			
		Catch
			TGlobals.SystemError("objSettings.BlackListAdd", "")
		End Try
		
	End Sub
	
	Public Property BlackListIPAddresses As String
		Get
			Try
				Dim strAdd As String = ""
				Dim objSB As New System.Text.StringBuilder
				' Same rebuild as the white-list getter, but with no loopback entries, since the
				' setter never stores them.
				For Each strAdd In lstBlackList.Keys
					If strAdd.Length > 1 Then
						If objSB.Length > 0 Then
							objSB.Append(";")
						End If
						objSB.Append(strAdd)
					End If
				Next strAdd
				
				strBlackList = objSB.ToString()
			
				Return strBlackList
				
			Catch
				TGlobals.SystemError("objSettings.BlackListIPAddresses.Get", "")
				Return ""
			End Try
		End Get
		Set(Value As String)
	
			Try
				Dim lstChunks As List(Of String)
				Dim strIP As String
				
				' All black-list state is reset first. A Nothing value reaches the catch through
				' Replace after the list has already been emptied.
				strBlackList = ""
				blnBlackListHasWildCards = False
				blnBlackListUsed = False
				lstBlackList.Clear
		   	
				Value = Value.Replace(vbCr,";")
				Value = Value.Replace(vbLf,";")
				Value = Value.Replace(",",";")
				
				lstChunks = Value.Split(CChar(";")).ToList()
				
				For Each strIP In lstChunks
					strIP = strIP.Trim
					If (strIP.Length > 0) AndAlso (Not lstBlackList.ContainsKey(strIP)) AndAlso ((strIP <> "127.0.0.1") And (strIP <> "*") And (strIP <> "::1")) Then
					
						blnBlackListUsed = True
						lstBlackList.Add(strIP,strIP)
						If strBlackList.Length > 0 Then strBlackList += ";"
						
						If strIP.Contains("*") Or strIP.Contains("?") Then blnBlackListHasWildCards = True
						
						strBlackList += strIP
						
					End If
				Next
			
			Catch
				TGlobals.SystemError("objSettings.BlackListIPAddresses.Set", "")
			End Try
		
		End Set 
	End Property

	Public ReadOnly Property InWhiteList(ByVal IP As String) As Boolean
		Get
			Try
		   
				' The checks run cheapest first: allow-all flag, IPv4 loopback, exact key, then
				' the mask loop only when a wildcard entry exists.
				If blnWhiteListAll Then Return True
		   
				'Always allow loopback
				If IP = "127.0.0.1" Then Return True
				
				If lstWhiteList.ContainsKey(IP) Then Return True
				If Not blnWhiteListHasWildCards Then Return False
				
				'Do a check with mask
				For Each strIP As String In lstWhiteList.Keys
					' Only entries that contain "*" are handed to ContainsIPMask. An entry with
					' only "?" sets the wildcard flag but is never tested in this loop.
					If strIP.Contains("*") Then
						If ExtensionMethods.ContainsIPMask(IP,strIP) Then Return True
					End If
				Next strIP
			
				Return False
			
			Catch
				TGlobals.SystemError("objSettings.InWhiteList", "")
				Return False
			End Try
		End Get
	End Property

	Public ReadOnly Property InBlackList(ByVal IP As String) As Boolean
		Get
			Try
				
				' An address of Nothing reaches the catch at IP.Length below and is reported as
				' not listed.
				If Not blnBlackListUsed Then Return False 
				
				If IP.Length = 0 Then Return False
				
				If lstBlackList.ContainsKey(IP) Then Return True
				If Not blnBlackListHasWildCards Then Return False
				
				'Do a check with mask
				For Each strIP As String In lstBlackList.Keys
					If strIP.Contains("*") Then
						If ExtensionMethods.ContainsIPMask(IP,strIP) Then Return True
					End If
				Next strIP
				
				Return False
					
			Catch
				TGlobals.SystemError("objSettings.InBlackList", "")
				Return False
			End Try
		End Get
	End Property
	
	<Newtonsoft.Json.JsonIgnoreAttribute> ReadOnly Property EmailFromJustAddress As String
		Get
			Return Me.EmailFrom.JustEmailAddress
		End Get
	End Property
	
	''' <summary>
	''' For example, server "mail.host.test" with SendGrid off gives "Via SmartHost mail.host.test
	''' user " followed by EmailUserName. SendGrid on gives "Via SendGrid" whatever the server field
	''' holds.
	''' </summary>
	<Newtonsoft.Json.JsonIgnoreAttribute> ReadOnly Property EmailSendingDescription As String
		Get
			Try
				If (EmailMailServer.Length > 0) And (Not EmailSendGrid) Then
					Return $"Via SmartHost {EmailMailServer} user {EmailUserName}"
				ElseIf EmailSendGrid Then
					Return "Via SendGrid"
				Else 
					Return "Not Configured"
				End If
			Catch
				Return ""
			End Try
		End Get
	End Property
	 
	<LiteDB.BsonIgnoreAttribute> <Newtonsoft.Json.JsonIgnoreAttribute> ReadOnly Property LocalAPICertDescription As String
		Get
			' A subject is required. A PFX file wins over a certificate store, and a subject with
			' neither also falls through to "Self Signed".
			If LocalAPICertSubject.Length > 0 Then
				If LocalAPICertPFXFile.Length > 0 Then
					Return $"PFX File: {LocalAPICertSubject}"
				ElseIf LocalAPICertStore.Length > 0 Then
					Return $"{LocalAPICertStore}: {LocalAPICertSubject}"
				End If
			End If
			
			Return "Self Signed"
			
		End Get
	End Property
	
	<LiteDB.BsonIgnoreAttribute> <Newtonsoft.Json.JsonIgnoreAttribute> ReadOnly Property EmailSendingEnabled As Boolean
		Get
			' Unlike EmailSendSmartHost, this also counts SendGrid mode as configured.
			If EmailMailServer.Length > 0 Or EmailSendGrid Then Return True
			Return False
		End Get
	End Property
	
	<LiteDB.BsonIgnoreAttribute> <Newtonsoft.Json.JsonIgnoreAttribute> Public ReadOnly Property GenerateObjectId As String
		Get
			Try
				' A new identifier on every read, never stored; an exception during generation
				' yields "".
				Return LiteDB.ObjectId.NewObjectId().ToString
			Catch
				Return ""
			End Try
		End Get
	End Property
	
	<LiteDB.BsonIgnoreAttribute> <Newtonsoft.Json.JsonIgnoreAttribute> Property MetaDataPassword As String
		Get
			' Each plain secret property below follows this pattern: it reads and writes only its
			' *Enc twin through the encryption extension methods, and both serializers skip it, so
			' the plain value is never persisted.
			Return MetaDataPasswordEnc.DecryptStringFromBase64
		End Get
		Set(Value As String)
			MetaDataPasswordEnc = Value.EncryptStringToBase64
		End Set	
	End Property
	
	<LiteDB.BsonIgnoreAttribute> <Newtonsoft.Json.JsonIgnoreAttribute> Property SMTPServerPassword As String
		Get
			Return SMTPServerPasswordEnc.DecryptStringFromBase64
		End Get
		Set(Value As String)
			SMTPServerPasswordEnc = Value.EncryptStringToBase64
		End Set	
	End Property
	
	<LiteDB.BsonIgnoreAttribute> <Newtonsoft.Json.JsonIgnoreAttribute> Property EmailPassword As String
		Get
			Return EmailPasswordEnc.DecryptStringFromBase64
		End Get
		Set(Value As String)
			EmailPasswordEnc = Value.EncryptStringToBase64
		End Set	
	End Property

	<LiteDB.BsonIgnoreAttribute> <Newtonsoft.Json.JsonIgnoreAttribute> Property LocalAPICertStorePassword As String
		Get
			Return LocalAPICertStorePasswordEnc.DecryptStringFromBase64
		End Get
		Set(Value As String)
			LocalAPICertStorePasswordEnc = Value.EncryptStringToBase64
		End Set	
	End Property
	
	<LiteDB.BsonIgnoreAttribute> <Newtonsoft.Json.JsonIgnoreAttribute> Property EmailSendGridAPIKey As String
		Get
			Return EmailSendGridAPIKeyEnc.DecryptStringFromBase64
		End Get
		Set(Value As String)
			EmailSendGridAPIKeyEnc = Value.EncryptStringToBase64
		End Set	
	End Property
	
	<LiteDB.BsonIgnoreAttribute> <Newtonsoft.Json.JsonIgnoreAttribute> Property TranslateAccountUser As String
		Get
			Return TranslateAccountUserEnc.DecryptStringFromBase64
		End Get
		Set(Value As String)
			TranslateAccountUserEnc = Value.EncryptStringToBase64
		End Set	
	End Property
	
	<LiteDB.BsonIgnoreAttribute> <Newtonsoft.Json.JsonIgnoreAttribute> Property TranslateAccountPass As String
		Get
			Return TranslateAccountPassEnc.DecryptStringFromBase64
		End Get
		Set(Value As String)
			TranslateAccountPassEnc = Value.EncryptStringToBase64
		End Set	
	End Property
	
	<LiteDB.BsonIgnoreAttribute> <Newtonsoft.Json.JsonIgnoreAttribute> Property DefaultUserSalt As String
		Get
			Return DefaultUserSaltEnc.DecryptStringFromBase64
		End Get
		Set(Value As String)
			DefaultUserSaltEnc = Value.EncryptStringToBase64
		End Set	
	End Property

	<LiteDB.BsonIgnoreAttribute> <Newtonsoft.Json.JsonIgnoreAttribute> Property DefaultPassword As String
		Get
			Return DefaultPasswordEnc.DecryptStringFromBase64
		End Get
		Set(Value As String)
			DefaultPasswordEnc = Value.EncryptStringToBase64
		End Set	
	End Property

	<LiteDB.BsonIgnoreAttribute> <Newtonsoft.Json.JsonIgnoreAttribute> Property HTTPProxyPassword As String
		Get
			Return HTTPProxyPasswordEnc.DecryptStringFromBase64
		End Get
		Set(Value As String)
			HTTPProxyPasswordEnc = Value.EncryptStringToBase64
		End Set	
	End Property

	<LiteDB.BsonIgnoreAttribute> <Newtonsoft.Json.JsonIgnoreAttribute> Property FirewallPassword As String
		Get
			Return FirewallPasswordEnc.DecryptStringFromBase64
		End Get
		Set(Value As String)
			FirewallPasswordEnc = Value.EncryptStringToBase64
		End Set	
	End Property

	<LiteDB.BsonIgnoreAttribute> <Newtonsoft.Json.JsonIgnoreAttribute> Property TwilioSID As String
		Get
			Return TwilioSIDEnc.DecryptStringFromBase64
		End Get
		Set(Value As String)
			TwilioSIDEnc = Value.EncryptStringToBase64
		End Set	
	End Property

	<LiteDB.BsonIgnoreAttribute> <Newtonsoft.Json.JsonIgnoreAttribute> Property TwilioToken As String
		Get
			Return TwilioTokenEnc.DecryptStringFromBase64
		End Get
		Set(Value As String)
			TwilioTokenEnc = Value.EncryptStringToBase64
		End Set	
	End Property
	
	<LiteDB.BsonIgnoreAttribute> <Newtonsoft.Json.JsonIgnoreAttribute> Property MicrosoftClientId As String
		Get
			Return MicrosoftClientIdEnc.DecryptStringFromBase64
		End Get
		Set(Value As String)
			MicrosoftClientIdEnc = Value.EncryptStringToBase64
		End Set	
	End Property
	
	<LiteDB.BsonIgnoreAttribute> <Newtonsoft.Json.JsonIgnoreAttribute> Property MicrosoftClientSecret As String
		Get
			Return MicrosoftClientSecretEnc.DecryptStringFromBase64
		End Get
		Set(Value As String)
			MicrosoftClientSecretEnc = Value.EncryptStringToBase64
		End Set	
	End Property
	
	<LiteDB.BsonIgnoreAttribute> <Newtonsoft.Json.JsonIgnoreAttribute> Property MicrosoftTenantId As String
		Get
			Return MicrosoftTenantIdEnc.DecryptStringFromBase64
		End Get
		Set(Value As String)
			MicrosoftTenantIdEnc = Value.EncryptStringToBase64
		End Set	
	End Property
	
	<LiteDB.BsonIgnoreAttribute> <Newtonsoft.Json.JsonIgnoreAttribute> Property TwitterAppBearerToken As String
		Get
			Return TwitterAppBearerTokenEnc.DecryptStringFromBase64
		End Get
		Set(Value As String)
			TwitterAppBearerTokenEnc = Value.EncryptStringToBase64
		End Set	
	End Property
	
	<LiteDB.BsonIgnoreAttribute> <Newtonsoft.Json.JsonIgnoreAttribute> Property TwitterClientId As String
		Get
			Return TwitterClientIdEnc.DecryptStringFromBase64
		End Get
		Set(Value As String)
			TwitterClientIdEnc = Value.EncryptStringToBase64
		End Set	
	End Property

	<LiteDB.BsonIgnoreAttribute> <Newtonsoft.Json.JsonIgnoreAttribute> Property TwitterClientSecret As String
		Get
			Return TwitterClientSecretEnc.DecryptStringFromBase64
		End Get
		Set(Value As String)
			TwitterClientSecretEnc = Value.EncryptStringToBase64
		End Set	
	End Property
	
	<LiteDB.BsonIgnoreAttribute> <Newtonsoft.Json.JsonIgnoreAttribute> Public ReadOnly Property GatewayOwnInstance As Boolean
		Get
			' True whenever the instance host differs from the fixed default address returned by
			' GatewayDefaultAddress, including when it has been cleared to "".
			If GatewayInstanceHost <> GatewayDefaultAddress Then Return True
			Return False
		End Get
	End Property
	
	<LiteDB.BsonIgnoreAttribute> <Newtonsoft.Json.JsonIgnoreAttribute> Public ReadOnly Property GatewayDefaultAddress As String
		Get
			Return "api.gateway.example"
		End Get
	End Property
	
	<LiteDB.BsonIgnoreAttribute> <Newtonsoft.Json.JsonIgnoreAttribute> ReadOnly Property GatewayListenDescriptionInstances As String
		Get
			' For example, no bind address, port 9111 and backup port 9112 give "all interfaces
			' port 9111,9112". With a backup port of 0, only "all interfaces port 9111" is
			' produced.
			Return $"{IIf(GatewayBindInstance.Length > 0,GatewayBindInstance,"all interfaces")} port {GatewayInstancePort}{IIf(GatewayInstancePortBackup > 0,$",{GatewayInstancePortBackup}","")}"
		End Get
	End Property
	
	<LiteDB.BsonIgnoreAttribute> <Newtonsoft.Json.JsonIgnoreAttribute> ReadOnly Property GatewayListenDescriptionHTTP As String
		Get
			' Reports only the SSL HTTP port; GatewayHTTPPort plays no part in this text.
			Return $"{IIf(GatewayBindHTTP.Length > 0,GatewayBindHTTP,"all interfaces")} port {GatewayHTTPPortSSL}"
		End Get
	End Property

	<LiteDB.BsonIgnoreAttribute> <Newtonsoft.Json.JsonIgnoreAttribute> Public ReadOnly Property TimeForDailyMaintenance As Boolean
		Get
			Try
				' Uses local time. Every read within a matching minute returns True, so at
				' 22:00:05 and at 22:00:50 a time of 22:00 matches, while 22:01 does not.
				Dim dteNow As DateTime = Microsoft.VisualBasic.Now
				Dim intHour As Integer = dteNow.Hour
				Dim intMinute As Integer = dteNow.Minute
				
				' A list that has never been built, because the setter has not run, makes this
				' property return False.
				If Me.dteDailyMaintenceTimes IsNot Nothing Then
					For Each dteTime As DateTime In Me.dteDailyMaintenceTimes
						If (dteTime.Hour = intHour) And (dteTime.Minute = intMinute) Then Return True
					Next 
				End If
				
				Return False
			Catch
				Return False
			End Try
		End Get
	End Property
	
	Public Overrides Function ToString() As String
		' Members marked JsonIgnore are left out, so the output contains the *Enc strings but none
		' of the decrypted plain properties.
		Return Newtonsoft.Json.JsonConvert.SerializeObject(Me, TGlobals.JsonSettings)
	End Function
	
End Class
