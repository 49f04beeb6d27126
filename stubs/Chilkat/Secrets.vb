' Stand-in for Chilkat's Secrets (Chilkat .NET is not served here). "local_manager" keeps the
' secrets in a file (LocalStoreFolder, the data folder), each value encrypted for the current
' user by the framework's ProtectedData; "azure_key_vault" and "aws_secrets_manager" are reached
' over HTTP (Key Vault REST with a client-credentials token; Secrets Manager JSON API signed with
' AWS Signature V4), with the login taken from a bootstrap secret of the local store.
Imports System.IO
Imports System.Net.Http
Imports System.Security.Cryptography
Imports System.Text
Imports Newtonsoft.Json.Linq

Namespace Chilkat

    Public Class Secrets
        Private Shared ReadOnly FileLock As New Object()
        Private bootstrap As JObject

        ' The folder of the local store's file; set by the application to its data folder.
        Public Shared Property LocalStoreFolder As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "LocalSecrets")

        Public Property Location As String = "local_manager"
        Public Property LastMethodSuccess As Boolean
        Public Property LastErrorText As String = ""

        ' ---- the secret's name from its JSON id ----

        Private Shared Function Parts(jsonId As JsonObject) As String()
            Dim j = JObject.Parse(jsonId.Emit())
            Return {"appName", "service", "domain", "username"}.Select(Function(k) CStr(j(k))).Where(Function(v) Not String.IsNullOrEmpty(v)).ToArray()
        End Function

        Private Shared Function VaultOf(jsonId As JsonObject) As String
            Return CStr(JObject.Parse(jsonId.Emit())("vaultName"))
        End Function

        ' ---- public calls ----

        Public Function GetSecretStr(jsonId As JsonObject) As String
            Dim value = Read(jsonId)
            LastMethodSuccess = value IsNot Nothing
            Return value
        End Function

        Public Function UpdateSecretStr(jsonId As JsonObject, secretValue As String) As Boolean
            LastMethodSuccess = Write(jsonId, If(secretValue, ""))
            Return LastMethodSuccess
        End Function

        Public Function GetSecretJson(jsonId As JsonObject, jsonOut As JsonObject) As Boolean
            Dim value = Read(jsonId)
            LastMethodSuccess = value IsNot Nothing AndAlso jsonOut.Load(value)
            If value IsNot Nothing AndAlso Not LastMethodSuccess Then LastErrorText = "The secret is not JSON."
            Return LastMethodSuccess
        End Function

        Public Function UpdateSecretJson(jsonId As JsonObject, json As JsonObject) As Boolean
            LastMethodSuccess = Write(jsonId, json.Emit())
            Return LastMethodSuccess
        End Function

        Public Function DeleteSecret(jsonId As JsonObject) As Boolean
            LastErrorText = ""
            Try
                Select Case Location
                    Case "local_manager"
                        LastMethodSuccess = LocalDelete(String.Join("/", Parts(jsonId)))
                        If Not LastMethodSuccess Then LastErrorText = "Secret not found."
                    Case "azure_key_vault"
                        LastMethodSuccess = AzureCall("DELETE", jsonId, Nothing) IsNot Nothing
                    Case "aws_secrets_manager"
                        LastMethodSuccess = AwsCall("DeleteSecret", New JObject From {{"SecretId", String.Join("/", Parts(jsonId))}, {"ForceDeleteWithoutRecovery", True}}) IsNot Nothing
                    Case Else
                        LastErrorText = $"Unknown location: {Location}"
                        LastMethodSuccess = False
                End Select
            Catch ex As Exception
                LastErrorText = ex.Message
                LastMethodSuccess = False
            End Try
            Return LastMethodSuccess
        End Function

        ' Takes the cloud login (JSON) for this object from the secret jsonId of the other store.
        Public Function SetBootstrapSecret(jsonId As JsonObject, secrets As Secrets) As Boolean
            Dim value = secrets.Read(jsonId)
            If value Is Nothing Then
                LastErrorText = "Bootstrap secret: " & secrets.LastErrorText
                Return False
            End If
            Try
                bootstrap = JObject.Parse(value)
                Return True
            Catch
                LastErrorText = "Bootstrap secret: not JSON."
                Return False
            End Try
        End Function

        Private Function Read(jsonId As JsonObject) As String
            LastErrorText = ""
            Try
                Select Case Location
                    Case "local_manager"
                        Dim value = LocalRead(String.Join("/", Parts(jsonId)))
                        If value Is Nothing Then LastErrorText = "Secret not found."
                        Return value
                    Case "azure_key_vault"
                        Dim answer = AzureCall("GET", jsonId, Nothing)
                        Return If(answer Is Nothing, Nothing, CStr(answer("value")))
                    Case "aws_secrets_manager"
                        Dim answer = AwsCall("GetSecretValue", New JObject From {{"SecretId", String.Join("/", Parts(jsonId))}})
                        Return If(answer Is Nothing, Nothing, CStr(answer("SecretString")))
                End Select
                LastErrorText = $"Unknown location: {Location}"
            Catch ex As Exception
                LastErrorText = ex.Message
            End Try
            Return Nothing
        End Function

        Private Function Write(jsonId As JsonObject, value As String) As Boolean
            LastErrorText = ""
            Try
                Select Case Location
                    Case "local_manager"
                        LocalWrite(String.Join("/", Parts(jsonId)), value)
                        Return True
                    Case "azure_key_vault"
                        Return AzureCall("PUT", jsonId, New JObject From {{"value", value}}) IsNot Nothing
                    Case "aws_secrets_manager"
                        Dim name = String.Join("/", Parts(jsonId))
                        If AwsCall("PutSecretValue", New JObject From {{"SecretId", name}, {"SecretString", value}}) IsNot Nothing Then Return True
                        If LastErrorText.Contains("ResourceNotFoundException") Then
                            LastErrorText = ""
                            Return AwsCall("CreateSecret", New JObject From {{"Name", name}, {"SecretString", value}}) IsNot Nothing
                        End If
                        Return False
                End Select
                LastErrorText = $"Unknown location: {Location}"
            Catch ex As Exception
                LastErrorText = ex.Message
            End Try
            Return False
        End Function

        ' ---- local store: a JSON file of name -> encrypted value ----

        Private Shared ReadOnly Property StoreFile As String
            Get
                Return Path.Combine(LocalStoreFolder, "secrets.json")
            End Get
        End Property

        Private Shared Function LoadStore() As JObject
            If Not File.Exists(StoreFile) Then Return New JObject()
            Return JObject.Parse(File.ReadAllText(StoreFile))
        End Function

        Private Shared Sub SaveStore(store As JObject)
            Directory.CreateDirectory(LocalStoreFolder)
            File.WriteAllText(StoreFile, store.ToString())
        End Sub

        Private Shared Function LocalRead(name As String) As String
            SyncLock FileLock
                Dim stored = CStr(LoadStore()(name))
                If stored Is Nothing Then Return Nothing
                Return Encoding.UTF8.GetString(ProtectedData.Unprotect(Convert.FromBase64String(stored), Nothing, DataProtectionScope.CurrentUser))
            End SyncLock
        End Function

        Private Shared Sub LocalWrite(name As String, value As String)
            SyncLock FileLock
                Dim store = LoadStore()
                store(name) = Convert.ToBase64String(ProtectedData.Protect(Encoding.UTF8.GetBytes(value), Nothing, DataProtectionScope.CurrentUser))
                SaveStore(store)
            End SyncLock
        End Sub

        Private Shared Function LocalDelete(name As String) As Boolean
            SyncLock FileLock
                Dim store = LoadStore()
                If Not store.Remove(name) Then Return False
                SaveStore(store)
                Return True
            End SyncLock
        End Function

        ' ---- cloud stores ----

        Private Function Boot(key As String) As String
            If bootstrap Is Nothing Then Throw New InvalidOperationException("No bootstrap secret was set.")
            Return If(CStr(bootstrap(key)), "")
        End Function

        Private Function Request(http As Http, verb As String, url As String, headers As List(Of KeyValuePair(Of String, String)), content As HttpContent) As JObject
            Dim response = http.Run(verb, url, headers, content, New Uri(url).Host)
            If response Is Nothing Then
                LastErrorText = http.LastErrorText
                Return Nothing
            End If
            If response.StatusCode < 200 OrElse response.StatusCode > 299 Then
                LastErrorText = $"{response.StatusCode} {response.StatusText}: {response.BodyStr}"
                Return Nothing
            End If
            Dim body = response.BodyStr
            Return If(String.IsNullOrWhiteSpace(body), New JObject(), JObject.Parse(body))
        End Function

        Private Function AzureCall(verb As String, jsonId As JsonObject, payload As JObject) As JObject
            Dim http As New Http()
            Dim form As New FormUrlEncodedContent(New Dictionary(Of String, String) From {
                {"grant_type", "client_credentials"}, {"client_id", Boot("client_id")}, {"client_secret", Boot("client_secret")}, {"scope", "https://vault.azure.net/.default"}})
            Dim token = Request(http, "POST", $"https://login.microsoftonline.com/{Boot("tenant_id")}/oauth2/v2.0/token", Nothing, form)
            If token Is Nothing Then Return Nothing
            Dim name = New String(String.Join("-", Parts(jsonId)).Select(Function(c) If(Char.IsLetterOrDigit(c) OrElse c = "-"c, c, "-"c)).ToArray())
            Dim headers As New List(Of KeyValuePair(Of String, String)) From {New KeyValuePair(Of String, String)("Authorization", "Bearer " & CStr(token("access_token")))}
            Dim content As HttpContent = If(payload Is Nothing, Nothing, New StringContent(payload.ToString(), Encoding.UTF8, "application/json"))
            Return Request(http, verb, $"https://{VaultOf(jsonId)}.vault.azure.net/secrets/{name}?api-version=7.4", headers, content)
        End Function

        Private Function AwsCall(action As String, payload As JObject) As JObject
            Dim region = Boot("awsRegion")
            ' Signed for the address the request goes to (a mapped host's, as Rest does).
            Dim url As New Uri(HostMap.MapUrl($"https://secretsmanager.{region}.amazonaws.com/"))
            Dim body = Encoding.UTF8.GetBytes(payload.ToString(Newtonsoft.Json.Formatting.None))
            Dim headers As New Dictionary(Of String, String) From {{"Content-Type", "application/x-amz-json-1.1"}, {"X-Amz-Target", "secretsmanager." & action}}
            Dim auth As New AuthAws With {.AccessKey = Boot("awsAccessKey"), .SecretKey = Boot("awsSecretKey"), .Region = region, .ServiceName = "secretsmanager"}
            For Each h In auth.Sign("POST", url, headers, body, DateTime.UtcNow)
                headers(h.Key) = h.Value
            Next
            Return Request(New Http(), "POST", url.AbsoluteUri, headers.ToList(), New ByteArrayContent(body))
        End Function
    End Class

End Namespace
