' Builds the server settings object by layering hard-coded defaults, then JSON from a file or
' caller, then a normalisation pass that repairs missing or invalid values and migrates older
' fields. Load and SetFromJson reuse the single Settings instance held here, creating and
' defaulting it only when absent, while Init always replaces it with fresh defaults.
' PopulateSettings empties three collections before merging so the JSON replaces rather than
' extends them. On the server path CheckAfterLoad decides whether anything changed enough to
' persist and calls Save, which backs up the old file, writes the new JSON, mirrors two update
' flags into the registry and upserts the record into the LiteDB metadata store.
Imports System.IO
Imports Newtonsoft.Json
Imports CoreAPI.Services
Imports CoreAPI.Structures
Imports CoreAPI.EventArguments
Imports CoreAPI.Enums
Imports LiteDB

Public Class clsSettingsLoader

    ' ====================================================================================================
    '   Class:      clsSettingsLoader
    '   Purpose:    Loads Settings from multiple locations, in a uniform means
    '
    '   Properties: Init, Load, SettingsFile
    '   Methods:    SetFromJson, Save
    '
    ' ====================================================================================================

    Private Settings As clsSettings
    ''' <summary>
    ''' Set once by the constructor; supplies the data path, the registered email, serial, unlock
    ''' code and instance id, and the metadata database details used by Save.
    ''' </summary>
    Private ReadOnly LocalSettings As clsThinkAutomationLocalSettings

    Public Sub New(ByVal ForLocalSettings As clsThinkAutomationLocalSettings)
        LocalSettings = ForLocalSettings
    End Sub

    ''' <summary>
    ''' Expects Settings to exist already; Init, Load and SetFromJson each create it just before
    ''' calling this.
    ''' </summary>
    Private Sub SetDefaults()

        Settings.DefaultUserName = "Admin"
        Settings.WhiteListIPAddresses = "127.0.0.1;10.*;192.168.*"
        ' AppTitle is read before any JSON is merged, so the subject reflects whatever a fresh
        ' clsSettings holds for it.
        Settings.EmailSubject = String.Format("Message From {0}", Settings.AppTitle)

        Settings.EmailServerPort = 25
        Settings.GatewayHTTPPort = 8080
        Settings.GatewayHTTPPortSSL = 443
        Settings.GatewayInstancePort = 9111
        Settings.GatewayHTTPHost = Settings.GatewayDefaultAddress
        Settings.GatewayInstanceHost = Settings.GatewayDefaultAddress
        Settings.MetaDataPort = 9110

        Settings.MetaDataKeepRevisions = True
        Settings.MinimumPasswordLength = 8
        Settings.BlackListAfter = 10
        Settings.BlackListRetrySeconds = 20
        Settings.BlackListClearAfterMinutes = 60
        Settings.MaxProcessorTasks = 8
        Settings.CheckUpdates = True
        Settings.SendErrorsToAdmin = True

        Settings.WebAPIGateway = True
        Settings.WebMessageViewerURL = "http://localhost/ThinkAutomation/MessageStore/"
        ' Registered details act as defaults; CheckAfterLoad puts the email and serial back if
        ' loaded JSON leaves them empty.
        Settings.EmailFrom = LocalSettings.RegisteredUserEmail
        Settings.EmailSendTo = LocalSettings.RegisteredUserEmail
        Settings.SerialNumber = LocalSettings.RegisteredSerialNumber
        Settings.UnlockCode = LocalSettings.RegisteredUnlockCode
        ' Rows are separated by Chr(27) and fields by tabs, giving id, name and ARGB colour per
        ' row, e.g. "1", "Blue Flag", "#FF6A94C8".
        Settings.MessageStoreFlagsTableData = String.Format("1{0}Blue Flag{1}#FF6A94C8{2}2{3}Green Flag{4}#FF92B250{5}3{6}Yellow Flag{7}#FFFFFF00{8}4{9}Orange Flag{10}#FFEE8D3D{11}5{12}Purple Flag{13}#FFA589C7{14}6{15}Red Flag{16}#FFE57572",
                                                            vbTab, vbTab, Chr(27), vbTab, vbTab, Chr(27), vbTab, vbTab, Chr(27), vbTab, vbTab, Chr(27), vbTab, vbTab, Chr(27), vbTab, vbTab)
        Settings.NuGetSources = "https://api.nuget.org/v3/index.json"
        Settings.SMTPServerHost = "localhost"
        Settings.SMTPServerPort = 587
        Settings.EmailQueueSize = 100
        Settings.SQLiteConnectionParameters = "Synchronous=Normal;Journal Mode=WAL;CacheSize=8000;Busy Timeout=5000;"
        Settings.BootStrapVersion = 5
        ' Wraps an embedded stylesheet resource in style tags; CheckAfterLoad rebuilds the same
        ' value when it comes back empty.
        Settings.EmailCSS = String.Format("<style>{0}{1}{2}</style>", vbCrLf, My.Resources.github, vbCrLf)
        Settings.DailyMaintenanceTime = "22:00:00,04:00:00"
        Settings.WebMessageStoreEnabled = True
        Settings.WebMessageStoreViewColumns = "open,attachments,from,to,date,importance,size,subject"
        Settings.WebMessageStoreViewDateFormat = "g"

    End Sub

    Public ReadOnly Property SettingsFile() As String
        Get
            ' DataPath is concatenated directly, so it must already end with a separator:
            ' "C:\Data\" gives "C:\Data\ServerSettings.json".
            Return String.Format("{0}ServerSettings.json", LocalSettings.DataPath)
        End Get
    End Property

    ''' <summary>
    ''' Merges caller-supplied JSON onto the current instance; CheckAfterLoad runs without
    ''' ServerSide here, so this path never writes the file or database.
    ''' </summary>
    Public Sub SetFromJson(ByVal Json As String, Optional ByVal DontCheckAfterLoad As Boolean = False)
        Try
            If Settings Is Nothing Then
                Settings = New clsSettings
                SetDefaults()
            End If

            PopulateSettings(Json)
            If Not DontCheckAfterLoad Then CheckAfterLoad()

        Catch ex As Exception
            ' Errors are reported through SystemError and swallowed, so the caller gets no failure
            ' signal.
            SystemError("clsSettingsLoader.SetFromJson")
        End Try
    End Sub


    ''' <summary>
    ''' Reading this property has a side effect: any previously loaded state is discarded and
    ''' replaced with defaults.
    ''' </summary>
    Public ReadOnly Property Init As clsSettings
        Get
            Try
                Settings = New clsSettings
                SetDefaults()
                Return Settings

            Catch ex As Exception
                SystemError("clsSettingsLoader.Init")
                Return Nothing
            End Try

        End Get
    End Property

    ''' <summary>
    ''' Every read re-reads the file and merges it onto the same instance, so values absent from the
    ''' file keep what earlier loads or defaults left.
    ''' </summary>
    Public ReadOnly Property Load As clsSettings
        Get
            Try
                If Settings Is Nothing Then
                    Settings = New clsSettings
                    SetDefaults()
                End If

                If File.Exists(SettingsFile) Then
                    PopulateSettings(File.ReadAllText(SettingsFile))

                Else
                    ' Only a settings object with no saved file gets HTMLToTextNew switched on.
                    Settings.HTMLToTextNew = True

                End If

                ' ServerSide True allows CheckAfterLoad to save back to disk and LiteDB after a
                ' migration.
                CheckAfterLoad(True)
                Return Settings

            Catch ex As Exception
                SystemError("clsSettingsLoader.Load")
                Return Nothing
            End Try
        End Get
    End Property

    Private Sub PopulateSettings(ByVal Json As String)

        Try
            ' Empty input returns before the collections are cleared, leaving previous values
            ' untouched.
            If String.IsNullOrEmpty(Json) Then Return

            ' Json.NET reuses existing collection instances and appends to them by default, so
            ' without these clears each reload would duplicate Constants, AIProviders and Secrets
            ' entries.
            If Settings.Constants Is Nothing Then
                Settings.Constants = New clsVariables
            Else
                Settings.Constants.Clear()
            End If
            If Settings.AIProviders Is Nothing Then
                Settings.AIProviders = New clsSettingsAIProviders
            Else
                Settings.AIProviders.Clear()
            End If
            If Settings.Secrets Is Nothing Then
                Settings.Secrets = New clsSettingsSecrets
            Else
                Settings.Secrets.Clear()
            End If

            Try
                ' Only properties present in the JSON are overwritten; absent ones keep their
                ' current values.
                JsonConvert.PopulateObject(Json, Settings)

            Catch
                ' Fallback when the JSON cannot be deserialised into clsSettings: only the id,
                ' licence and credential fields are recovered, and if this parse also fails
                ' nothing further is set.
                Dim NewJson As New Chilkat.JsonObject
                If NewJson.Load(Json) Then
                    Settings._id = NewJson.StringOf("_id")
                    Settings.SerialNumber = NewJson.StringOf("SerialNumber")
                    Settings.UnlockCode = NewJson.StringOf("UnlockCode")
                    Settings.DefaultUserSaltEnc = NewJson.StringOf("DefaultUserSaltEnc")
                    Settings.DefaultPasswordEnc = NewJson.StringOf("DefaultPasswordEnc")
                    Settings.DefaultUserName = NewJson.StringOf("DefaultUserName")
                    Settings.MetaDataPasswordEnc = NewJson.StringOf("MetaDataPasswordEnc")
                End If
            End Try


        Catch ex As Exception
            SystemError("clsSettingsLoader.PopulateSettings")
        End Try

    End Sub

    ''' <summary>
    ''' Normalises a loaded object; ServerSide controls whether the changes found here are persisted
    ''' through Save.
    ''' </summary>
    Private Sub CheckAfterLoad(Optional ByVal ServerSide As Boolean = False)
        Try
            'Lets make sure we are up to date
            Dim MakeBackup As Boolean = Nothing

            'To handle defaults
            If String.IsNullOrEmpty(Settings.WhiteListIPAddresses) Then Settings.WhiteListIPAddresses = "127.0.0.1"
            ' Zero or negative values, e.g. a MaxProcessorTasks of 0, fall back to the same
            ' numbers SetDefaults uses.
            If Settings.MaxProcessorTasks <= 0 Then Settings.MaxProcessorTasks = 8
            If Settings.EmailServerPort <= 0 Then Settings.EmailServerPort = 25
            If Settings.EmailQueueSize <= 0 Then Settings.EmailQueueSize = 100
            If String.IsNullOrEmpty(Settings.EmailFrom) Then Settings.EmailFrom = LocalSettings.RegisteredUserEmail
            If String.IsNullOrEmpty(Settings.EmailSendTo) Then Settings.EmailSendTo = LocalSettings.RegisteredUserEmail
            ' SendGrid sending is switched off whenever no API key is present.
            If String.IsNullOrEmpty(Settings.EmailSendGridAPIKey) Then Settings.EmailSendGrid = False
            If String.IsNullOrEmpty(Settings.SerialNumber) Then Settings.SerialNumber = LocalSettings.RegisteredSerialNumber
            If String.IsNullOrEmpty(Settings.GatewayHTTPHost) Then Settings.GatewayHTTPHost = Settings.GatewayDefaultAddress
            If String.IsNullOrEmpty(Settings.GatewayInstanceHost) Then Settings.GatewayInstanceHost = Settings.GatewayDefaultAddress
            If String.IsNullOrEmpty(Settings.DailyMaintenanceTime) Then Settings.DailyMaintenanceTime = "22:00:00,04:00:00"

            'AI Providers
            If Settings.AIProviders Is Nothing Then Settings.AIProviders = New clsSettingsAIProviders
            ' Reset on every pass so the flag reports only a migration made by this call.
            Settings.AIProvidersSettingsUpdated = False
            ' Migration runs only when no providers exist and the single legacy key is set; it
            ' creates one default provider carrying over the key and embeddings settings.
            If Settings.AIProviders.Count = 0 Then
                'Make sure we bring across the providers from the openai settings
                If Not String.IsNullOrEmpty(Settings.OpenAIKeyEnc) Then
                    Dim NewProvider As New clsSettingAIProvider
                    NewProvider.Provider = AIProviderType.OpenAI
                    NewProvider.SetDefaults()
                    NewProvider.APIKeyEnc = Settings.OpenAIKeyEnc
                    NewProvider.EmbeddingsModel = Settings.OpenAIEmbeddingsModel
                    NewProvider.EmbeddingsSize = Settings.OpenAIEmbeddingsSize
                    NewProvider.IsDefault = True
                    Settings.AIProviders.Add(NewProvider)
                    Settings.AIProvidersSettingsUpdated = True

                    If ServerSide Then MakeBackup = True

                End If

            Else

                ' With providers present, the listed models have their context size updated; a
                ' True result from ModelSetContextSize is treated as a change that needs saving.
                Dim OpenAIProvider = Settings.AIProviders.AIProviderForType(AIProviderType.OpenAI)
                If OpenAIProvider IsNot Nothing Then
                    'These models need a change of context size
                    If OpenAIProvider.ModelSetContextSize("gpt-4.1", 1047576) Then
                        If ServerSide Then MakeBackup = True
                    End If
                    If OpenAIProvider.ModelSetContextSize("gpt-4.1-mini", 1047576) Then
                        If ServerSide Then MakeBackup = True
                    End If
                End If

                Dim GrokProvider = Settings.AIProviders.AIProviderForType(AIProviderType.Grok)
                If GrokProvider IsNot Nothing Then
                    If GrokProvider.ModelSetContextSize("grok-3", 131072) Then
                        If ServerSide Then MakeBackup = True
                    End If
                    If GrokProvider.ModelSetContextSize("grok-3-mini", 131072) Then
                        If ServerSide Then MakeBackup = True
                    End If


                End If

            End If

            'Deprecated
            Settings.EmailSendVia = Nothing

            If Settings.MetaDataPort <= 0 Then Settings.MetaDataPort = 9110
            If Settings.BootStrapVersion <= 0 Then Settings.BootStrapVersion = 5
            If Settings.GatewayHTTPPortSSL <= 0 Then Settings.GatewayHTTPPortSSL = 443
            If Settings.GatewayHTTPPort <= 0 Then Settings.GatewayHTTPPort = 8080
            If Settings.GatewayInstancePort <= 0 Then Settings.GatewayInstancePort = 9111
            ' Only clamps negative values to zero; zero means no backup port.
            If Settings.GatewayInstancePortBackup <= 0 Then Settings.GatewayInstancePortBackup = 0

            ' When not running its own instance, host and ports are overwritten regardless of
            ' stored values, with the instance port at 80 instead of 9111.
            If Not Settings.GatewayOwnInstance Then
                'Force to actual host address for remote instance

                Settings.GatewayHTTPHost = Settings.GatewayDefaultAddress
                Settings.GatewayInstancePort = 80
                Settings.GatewayInstancePortBackup = 0
                Settings.GatewayHTTPPort = 8080
                Settings.GatewayHTTPPortSSL = 443
            End If

            If String.IsNullOrEmpty(Settings.SQLiteConnectionParameters) Then Settings.SQLiteConnectionParameters = "Synchronous=Normal;Journal Mode=WAL;CacheSize=8000;Busy Timeout=5000;"
            ' A user name and password with no salt mark the settings for the rehash and save
            ' below.
            If String.IsNullOrEmpty(Settings.DefaultUserSalt) And Not String.IsNullOrEmpty(Settings.DefaultUserName) And Not String.IsNullOrEmpty(Settings.DefaultPassword) Then MakeBackup = True

            ' Reconciles the instance id with the registry: an empty settings id takes the
            ' registered one, and a settings id with an empty registry value is written back to
            ' the registry.
            Dim RegisteredId As String = LocalSettings.RegisteredInstanceId
            If String.IsNullOrEmpty(Settings._id) Then
                Settings._id = RegisteredId
                If Not String.IsNullOrEmpty(Settings._id) Then MakeBackup = True
            ElseIf RegisteredId.Length = 0 Then
                LocalSettings.RegisteredInstanceId = Settings._id
            End If

            ' With no id in either place, a new LiteDB ObjectId is stored in both, and metadata
            ' encryption is turned on using the default password when none is set.
            If String.IsNullOrEmpty(Settings._id) Then
                MakeBackup = True
                Settings._id = ObjectId.NewObjectId.ToString
                LocalSettings.RegisteredInstanceId = Settings._id
                If String.IsNullOrEmpty(Settings.MetaDataPassword) Then Settings.MetaDataPassword = Settings.DefaultPassword
                Settings.MetaDataEncrypt = True
            End If

            ' Encryption stays off whenever there is no metadata password to use.
            If String.IsNullOrEmpty(Settings.MetaDataPassword) Then Settings.MetaDataEncrypt = False

            If Settings.Constants Is Nothing Then Settings.Constants = New clsVariables

            If Settings.Secrets Is Nothing Then Settings.Secrets = New clsSettingsSecrets

            If String.IsNullOrEmpty(Settings.EmailCSS) Then Settings.EmailCSS = String.Format("<style>{0}{1}{2}</style>", vbCrLf, My.Resources.github, vbCrLf)

            'Deprecated
            If Settings.MicrosoftUseClientCredentials AndAlso (String.IsNullOrEmpty(Settings.MicrosoftClientId) Or String.IsNullOrEmpty(Settings.MicrosoftClientSecret)) Then Settings.MicrosoftUseClientCredentials = False

            ' Password rehashing happens whenever a change was flagged, but writing to disk only
            ' on the server path.
            If MakeBackup Then
                'Work out new SaltEnc and MetaDataPasswordEnc again

                If String.IsNullOrEmpty(Settings.DefaultUserSalt) And Not String.IsNullOrEmpty(Settings.DefaultUserName) And Not String.IsNullOrEmpty(Settings.DefaultPassword) Then
                    Dim Pw As New clsHashPassword()
                    Dim HashedPw As String = Pw.HashPassword(Settings.DefaultPassword, Settings.DefaultUserSalt)
                    ' The stored password is replaced only when hashing returned a non-empty
                    ' value.
                    If HashedPw.Length > 0 Then Settings.DefaultPassword = HashedPw
                End If
                If ServerSide Then
                    Save(Settings)
                End If
            End If


        Catch ex As Exception
            SystemError("clsSettingsLoader.CheckAfterLoad")
        End Try

    End Sub

    ''' <summary>
    ''' Returns False for Nothing or any failure; a failed backup does not stop the main write.
    ''' </summary>
    Public Function Save(ByVal ThisSettings As clsSettings) As Boolean

        Try
            If ThisSettings Is Nothing Then Return False

            ' One backup per ServerUid; the old backup is deleted first because File.Copy without
            ' overwrite throws when the target exists.
            Dim BackupFile As String = String.Format("{0}_{1}.bak", SettingsFile.FileNameWithoutExtension, ThisSettings.ServerUid)
            If SettingsFile.CheckFileExists Then
                Try
                    BackupFile.KillFile()
                    File.Copy(SettingsFile, BackupFile)
                Catch
                End Try
            End If

            ' The file content is whatever clsSettings.ToString produces.
            File.WriteAllText(SettingsFile, ThisSettings.ToString)

            If LocalSettings IsNot Nothing Then
                ' Both flags are mirrored to the registry as "True" or "False" strings.
                LocalSettings.Registry("AvailableBuildCheckPreRelease") = ThisSettings.GetPreReleaseUpdates.ToString
                LocalSettings.Registry("AvailableBuildCheck") = ThisSettings.CheckUpdates.ToString
            End If

            ' The LiteDB result is ignored; Save reports success once the file is written.
            SaveLiteDB(ThisSettings)
            Return True

        Catch ex As Exception
            SystemError("objSettingsLoader.Save")
            Return False
        End Try

    End Function

    Private Function SaveLiteDB(ByVal ThisSettings As clsSettings) As Boolean
        Try
            ' The database is written only when the metadata file exists and
            ' LocalSettings.Settings, not ThisSettings, has a non-empty metadata password.
            If LocalSettings IsNot Nothing AndAlso LocalSettings.MetaDataFilePath.CheckFileExists And LocalSettings.Settings IsNot Nothing AndAlso LocalSettings.Settings.MetaDataPassword.Length > 0 Then
                Using db As New LiteDatabase(LocalSettings.MetaDataConnectionString, Nothing)
                    Dim col = db.GetCollection(Of clsSettings)("ServerSettings")
                    ' Upsert inserts the record or replaces the one with the same id in the
                    ' "ServerSettings" collection.
                    col.Upsert(ThisSettings)
                    Return True
                End Using

            Else
                Return False
            End If

        Catch
            ' Any database failure is reduced to False without being reported.
            Return False
        End Try

    End Function


End Class
