' Fetches a single user record from the Microsoft Graph REST API and turns the JSON reply into a
' clsMicrosoftGraphUser. It is exposed as a default read-only property, so callers index the
' object with a user name and bearer token. Every failure returns Nothing and leaves a description
' in LastError.
Imports Newtonsoft.Json

Public Class clsHttpMicrosoftGraphGeneral

    Public Property LastError As String = ""

    Default Public ReadOnly Property GetUser(UserName As String, Authentication As String, Optional SelectList As String = "") As clsMicrosoftGraphUser
        Get
            Try

                ' LastError is cleared on each call, so after a call it describes only that call.
                LastError = ""
                Dim Rest As New clsHttpRest
                Dim fnReturn As clsMicrosoftGraphUser = Nothing

                Rest.AuthorizationToken = Authentication
                ' The user name is URL-escaped; a non-empty SelectList adds a $select query, for
                ' example "displayName,mail" gives "?$select=displayName,mail".
                Rest.URL = $"https://graph.microsoft.com/v1.0/users/{Uri.EscapeDataString(UserName)}{IIf(SelectList.Length > 0, "?$select=" & SelectList, "")}"
                Dim strContent = Rest.SendRequest
                ' An empty body is treated as a transport failure, whatever the status code.
                If strContent.Length = 0 Then
                    LastError = $"Unable to get user {UserName}: {Rest.LastStatus} {Rest.LastError}"
                ElseIf Rest.LastStatus = 200 Then
                    fnReturn = JsonConvert.DeserializeObject(Of clsMicrosoftGraphUser)(strContent)
                    If fnReturn Is Nothing Then LastError = $"Unable to get user {UserName}: No user returned"
                Else
                    LastError = $"Unable to get user {UserName}: No user returned ({Rest.LastStatus})"
                End If

                Return fnReturn

            Catch
                LastError = Err.Description
                Return Nothing
            End Try
        End Get
    End Property

End Class
