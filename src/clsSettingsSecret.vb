' Describes one named secret and reads, writes and deletes its value through Chilkat.Secrets in a
' local store, Azure Key Vault or AWS Secrets Manager, chosen by KeyStoreType (1 Azure, 2 AWS,
' anything else local). The store key comes from Json, built from app name, service, domain and
' user name. For the two cloud stores, SetBootStrap must first attach bootstrap credentials kept
' in the local manager; BootstrapCredentials reads and writes those. A fetched value is cached in
' a SecureString shared by SecretServerSide, Value and Delete. Failures never throw out of these
' members; they record a message in strLastError, read through LastError.
Imports Newtonsoft.Json
Imports LiteDB

Public Class clsSettingsSecret
	Public Property Name As String
	Public Property KeyStoreType As Integer
	Public Property AppName As String = "ThinkAutomation"
	Public Property Domain As String = ""
	Public Property Service As String = ""
	Public Property UserName As String = ""
	Public Property AzureVaultName As String = ""

	''' <summary>
	''' Cached secret value; Nothing means not loaded yet, so SecretServerSide goes to the store.
	''' </summary>
	Private SecureStringSecret As Chilkat.SecureString

	<JsonIgnore>
	Public ReadOnly Property SecretType As String
		Get
			Select Case KeyStoreType
				Case 1
					Return "Azure Key Vault"
				Case 2
					Return "AWS Secrets Manager"
				Case Else
					Return "Local"
			End Select
		End Get
	End Property
	<JsonIgnore>
	Public ReadOnly Property Location As String
		Get
			Select Case KeyStoreType
				Case 1
					Return "azure_key_vault"
				Case 2
					Return "aws_secrets_manager"
				Case Else
					Return "local_manager"
			End Select
		End Get
	End Property
	''' <summary>
	''' Key that identifies the secret in the store; vaultName is added only for Azure, so AWS and
	''' local entries are keyed by the four other fields alone.
	''' </summary>
	<JsonIgnore>
	Public ReadOnly Property Json As Chilkat.JsonObject
		Get
			Dim data = New Chilkat.JsonObject()
			data.UpdateString("appName", AppName)
			data.UpdateString("service", Service)
			data.UpdateString("domain", Domain)
			data.UpdateString("username", UserName)
			If KeyStoreType = 1 Then
				data.UpdateString("vaultName", AzureVaultName)
			End If
			Return data
		End Get
	End Property
	''' <summary>
	''' App and service are constant and username is the server uid, so every Azure secret on one
	''' server shares one bootstrap credential entry.
	''' </summary>
	<JsonIgnore>
	Public ReadOnly Property AzureBootStrap As Chilkat.JsonObject
		Get
			Dim data = New Chilkat.JsonObject()
			data.UpdateString("appName", "ThinkAutomation")
			data.UpdateString("service", "AzureKV")
			data.UpdateString("username", LocalSettings.Settings.ServerUid)
			Return data
		End Get
	End Property
	<JsonIgnore>
	Public ReadOnly Property AWSBootStrap As Chilkat.JsonObject
		Get
			Dim data = New Chilkat.JsonObject()
			data.UpdateString("appName", "ThinkAutomation")
			data.UpdateString("service", "AWSKV")
			data.UpdateString("username", LocalSettings.Settings.ServerUid)
			Return data
		End Get
	End Property
	<JsonIgnore>
	Public Property BootstrapCredentials As clsSettingsSecretBoostrapCredentials
		Get
			' Always reads from the local manager whatever the secret's own location; a
			' KeyStoreType other than 1 or 2 falls through to Nothing, and an exception also
			' yields Nothing without setting strLastError.
			Try
				Dim secrets = New Chilkat.Secrets()
				Dim data As Chilkat.JsonObject = New Chilkat.JsonObject()
				Dim bootStrapCreds As New clsSettingsSecretBoostrapCredentials
				secrets.Location = "local_manager"
				Select Case KeyStoreType
					Case 1
						If secrets.GetSecretJson(AzureBootStrap, data) Then
							bootStrapCreds.Azure_TenantId = data.StringOf("tenant_id")
							bootStrapCreds.Azure_ClientId = data.StringOf("client_id")
							bootStrapCreds.Azure_ClientSecret = data.StringOf("client_secret")
							Return bootStrapCreds
						Else
							strLastError = secrets.LastErrorText.ExtractChilkatError
							Return Nothing
						End If
					Case 2
						If secrets.GetSecretJson(AWSBootStrap, data) Then
							bootStrapCreds.AWS_Region = data.StringOf("awsRegion")
							bootStrapCreds.AWS_AccessKey = data.StringOf("awsAccessKey")
							bootStrapCreds.AWS_SecretKey = data.StringOf("awsSecretKey")
							Return bootStrapCreds
						Else
							strLastError = secrets.LastErrorText.ExtractChilkatError
							Return Nothing
						End If
				End Select
			Catch
				'do nothing
			End Try
			Return Nothing
		End Get
		Set(value As clsSettingsSecretBoostrapCredentials)
			' Nothing is ignored, leaving the stored credentials as they were.
			If value Is Nothing Then
				Return
			End If
			Try
				Dim secrets = New Chilkat.Secrets()
				Dim json As Chilkat.JsonObject = New Chilkat.JsonObject()
				secrets.Location = "local_manager"
				' For a local type nothing is written and no error is set.
				Select Case KeyStoreType
					Case 1
						json.UpdateString("tenant_id", value.Azure_TenantId)
						json.UpdateString("client_id", value.Azure_ClientId)
						json.UpdateString("client_secret", value.Azure_ClientSecret)
						If secrets.UpdateSecretJson(AzureBootStrap, json) = False Then
							strLastError = secrets.LastErrorText.ExtractChilkatError
						End If
					Case 2
						json.UpdateString("awsRegion", value.AWS_Region)
						json.UpdateString("awsAccessKey", value.AWS_AccessKey)
						json.UpdateString("awsSecretKey", value.AWS_SecretKey)
						If secrets.UpdateSecretJson(AWSBootStrap, json) = False Then
							strLastError = secrets.LastErrorText.ExtractChilkatError
						End If
				End Select
			Catch
				strLastError = Err.Description
			End Try
		End Set
	End Property
	''' <summary>
	''' Returns a Secrets object aimed at this secret's location, or Nothing with strLastError set.
	''' Azure and AWS first need the bootstrap entry registered from the local manager; local
	''' returns at once. Clearing strLastError here means each store operation starts with no stale
	''' message.
	''' </summary>
	Private Function SetBootStrap() As Chilkat.Secrets
		Try
			strLastError = ""
			Dim secrets = New Chilkat.Secrets()
			secrets.Location = Me.Location
			Select Case KeyStoreType
				Case 1
					Dim serverSecrets = New Chilkat.Secrets()
					serverSecrets.Location = "local_manager"
					If secrets.SetBootstrapSecret(AzureBootStrap, serverSecrets) = False Then
						strLastError = secrets.LastErrorText.ExtractChilkatError
					Else
						Return secrets
					End If
				Case 2
					Dim serverSecrets = New Chilkat.Secrets()
					serverSecrets.Location = "local_manager"
					If secrets.SetBootstrapSecret(AWSBootStrap, serverSecrets) = False Then
						strLastError = secrets.LastErrorText.ExtractChilkatError
					Else
						Return secrets
					End If
				Case Else
					Return secrets
			End Select
			Return Nothing
		Catch
			strLastError = Err.Description
			Return Nothing
		End Try
	End Function
	<JsonIgnore>
	Public Property SecretServerSide As String
		Get
			Try
				' A cache hit skips the store, so a value changed elsewhere is not seen until the
				' setter or Delete clears the cache.
				If SecureStringSecret IsNot Nothing Then Return SecureStringSecret.Access
				Dim secrets = SetBootStrap()
				If secrets IsNot Nothing Then
					Dim strSecret As String = secrets.GetSecretStr(Json)
					If secrets.LastMethodSuccess Then
						' Caches only on success; a failed read returns an empty string and leaves
						' the cache empty, so the next read retries.
						SecureStringSecret = New Chilkat.SecureString()
						SecureStringSecret.Append(strSecret)
						Return strSecret
					Else
						strLastError = secrets.LastErrorText.ExtractChilkatError
					End If
				End If
				Return ""
			Catch
				strLastError = Err.Description
				Return ""
			End Try
		End Get
		Set(value As String)
			Try
				' Cleared first so a failed update cannot leave the old value cached.
				SecureStringSecret = Nothing
				Dim secrets = SetBootStrap()
				If secrets IsNot Nothing Then
					If secrets.UpdateSecretStr(Json, value) = False Then
						strLastError = secrets.LastErrorText.ExtractChilkatError
					Else
						SecureStringSecret = New Chilkat.SecureString()
						SecureStringSecret.Append(value)
					End If
				End If
			Catch
				strLastError = Err.Description
			End Try
		End Set
	End Property
	''' <summary>
	''' Works on the cache only and never touches the store; a value set here is what
	''' SecretServerSide then returns without a store read.
	''' </summary>
	<JsonIgnore>
	Public Property Value As String
		Get
			If SecureStringSecret IsNot Nothing Then Return SecureStringSecret.Access Else Return ""
		End Get
		Set(value As String)
			SecureStringSecret = New Chilkat.SecureString()
			SecureStringSecret.Append(value)
		End Set
	End Property
	Public Sub Delete()
		Try
			Dim secrets = SetBootStrap()
			If secrets IsNot Nothing Then
				If secrets.DeleteSecret(Json) = False Then
					strLastError = secrets.LastErrorText.ExtractChilkatError
				Else
					' The cache is cleared only when the delete succeeds.
					SecureStringSecret = Nothing
				End If
			End If
		Catch
			strLastError = Err.Description
		End Try
	End Sub
	''' <summary>
	''' Only SetBootStrap clears this, so after a BootstrapCredentials call it may still hold an
	''' earlier message.
	''' </summary>
	Private strLastError As String = ""
	<Newtonsoft.Json.JsonIgnoreAttribute()>
	Public ReadOnly Property LastError As String
		Get
			Return strLastError
		End Get
	End Property
End Class
