' Bootstrap credentials for either Azure (tenant, client id, secret) or AWS (region, access keys),
' stored locally by clsSettingsSecret.
Imports LiteDB
Imports Newtonsoft.Json

Public Class clsSettingsSecretBoostrapCredentials
	Public Property Azure_ClientId As String
	Public Property Azure_ClientSecret As String
	Public Property Azure_TenantId As String
	Public Property AWS_Region As String
	Public Property AWS_AccessKey As String
	Public Property AWS_SecretKey As String
End Class
