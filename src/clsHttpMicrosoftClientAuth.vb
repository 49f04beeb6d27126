' Requests a Microsoft Graph app-only access token using the OAuth2 client-credentials flow. The
' constructor takes its credentials from local settings, replaced by the solution's own when that
' solution opts in, and Enabled reports whether either source opts in. GetToken posts the
' credentials, stores the token, its type and its lifetime on the instance, and returns the
' formatted JSON reply, or an empty string with LastError set.
Imports Devart.Common
Imports ThinkAutomationCoreClasses.TGlobals
Imports ThinkAutomationCoreClasses.TGlobalFunctions
Public Class clsHttpMicrosoftClientAuth

	Private ReadOnly ThisSolution As clsSolution


	Public Sub New(ForSolution As clsSolution)
		ThisSolution = ForSolution
		TenantId = LocalSettings.Settings.MicrosoftTenantId
		ClientId = LocalSettings.Settings.MicrosoftClientId
		ClientSecret = LocalSettings.Settings.MicrosoftClientSecret

		' Solution credentials replace the local ones only when the solution has client
		' credentials switched on; otherwise the local settings stay, even when a solution is
		' given.
		If ThisSolution IsNot Nothing Then
			If ThisSolution.MicrosoftUseClientCredentials Then
				TenantId = ThisSolution.MicrosoftTenantId
				ClientId = ThisSolution.MicrosoftClientId
				ClientSecret = ThisSolution.MicrosoftClientSecret
			End If
		End If
	End Sub

	Public Property TenantId As String = ""
	Public Property ClientId As String = ""
	Public Property ClientSecret As String = ""


	Public Property LastError As String = ""
	Public Property LastSuccess As Boolean

	Public Property TokenType As String = ""
	Public Property AccessToken As String = ""
	Public Property ExpiresIn As Integer



	ReadOnly Property Enabled As Boolean
		Get
			Try

				If ThisSolution IsNot Nothing Then
					If ThisSolution.MicrosoftUseClientCredentials Then
						Return True
					End If
				End If


				If LocalSettings.Settings.MicrosoftUseClientCredentials Then
					Return True
				Else
					Return False
				End If
			Catch
				Return False
			End Try

		End Get
	End Property


	Public Function GetToken() As String
		Try
			' A blank value returns before the previous results are cleared, so AccessToken and
			' LastSuccess keep whatever an earlier call left.
			If String.IsNullOrEmpty(TenantId) = True Or String.IsNullOrEmpty(ClientId) = True Or String.IsNullOrEmpty(ClientSecret) = True Then
				LastError = "No Client Id or Client Secret"
				Return ""
			End If
			LastError = ""
			LastSuccess = False
			AccessToken = ""
			TokenType = ""
			ExpiresIn = 0

			Dim http As New Chilkat.Http
			LocalSettings.ChilkatFunctions.SetHttpProxy(http)

			Dim req As New Chilkat.HttpRequest
			req.AddParam("client_secret", ClientSecret)
			req.AddParam("client_id", ClientId)
			req.AddParam("scope", "https://graph.microsoft.com/.default")
			req.AddParam("grant_type", "client_credentials")
			' The guard above rejects an empty TenantId, so the tenant segment here is always the
			' configured id.
			Dim tUrl As String = $"https://login.microsoftonline.com/{IIf(TenantId.Length > 0, TenantId, "common")}/oauth2/v2.0/token"
			Dim resp As Chilkat.HttpResponse = http.PostUrlEncoded(tUrl, req)
			' A transport failure returns empty without setting LastError.
			If http.LastMethodSuccess = False Then
				Return ""
			End If
			Dim iRespCode As Integer = resp.StatusCode
			Dim jsonResponse As New Chilkat.JsonObject
			jsonResponse.Load(resp.BodyStr)
			jsonResponse.EmitCompact = False

			' The endpoint reports failures through error_description, which becomes LastError;
			' the status code is not checked.
			If jsonResponse.HasMember("error_description") Then
				LastError = jsonResponse.StringOf("error_description")
				Return ""
			End If

			If jsonResponse.HasMember("access_token") = False Then
				LastError = "No token returned"
				Return ""
			End If

			AccessToken = jsonResponse.StringOf("access_token")
			TokenType = jsonResponse.StringOf("token_type")
			ExpiresIn = jsonResponse.IntOf("expires_in")
			LastSuccess = True
			' The whole response JSON is returned, not the bare token; callers read AccessToken
			' for the token itself.
			Return jsonResponse.Emit

		Catch
			LastError = Err.Description
			Return ""
		End Try
	End Function


End Class
