''' <summary>
''' The authentication of an HTTP request (clsHttpRequest, clsHttpRest) in the terms of the Chilkat
''' Http and AuthAws settings: user name and password with the scheme flags, a bearer token (with a
''' Xero tenant id when the token is the JSON of a Xero sign-in), or AWS signing keys.
''' </summary>
Public Class clsChilkatHttpAuth
    Public Property UserName As String = ""
    Public Property Password As String = ""
    Public Property DigestAuth As Boolean
    Public Property NtlmAuth As Boolean
    Public Property Negotiate As Boolean
    Public Property OAuthToken As String = ""
    Public Property XeroTenantId As String = ""
    Public Property AWS As Boolean
    Public Property AWSAccessKey As String = ""
    Public Property AWSSecretKey As String = ""
    Public Property AWSRegion As String = ""
    Public Property AWSService As String = ""

    ''' <summary>
    ''' The token without a leading "Bearer " (any case).
    ''' </summary>
    Public ReadOnly Property OAuthTokenWithoutBearer As String
        Get
            If String.IsNullOrEmpty(OAuthToken) Then Return ""
            If OAuthToken.StartsWith("bearer ", StringComparison.OrdinalIgnoreCase) Then Return OAuthToken.Substring(7).Trim
            Return OAuthToken
        End Get
    End Property

    ''' <summary>
    ''' Takes the settings of an action's authentication; field names in the values are replaced
    ''' from the message when there is one.
    ''' </summary>
    Public Sub SetFromAuthType(Auth As clsAuthType, EMessage As clsMessage)
        Dim Value = Function(s As String) As String
                        If String.IsNullOrEmpty(s) Then Return ""
                        If EMessage Is Nothing Then Return s
                        Return EMessage.ReplaceFieldNames(s, False)
                    End Function
        Select Case Auth.AuthType
            Case ActionAuthType.authBasic, ActionAuthType.authDigest, ActionAuthType.authNtlm, ActionAuthType.authNegotiate
                UserName = Value(Auth.Username)
                Password = Value(Auth.Password)
                DigestAuth = Auth.AuthType = ActionAuthType.authDigest
                NtlmAuth = Auth.AuthType = ActionAuthType.authNtlm
                Negotiate = Auth.AuthType = ActionAuthType.authNegotiate
            Case ActionAuthType.authOAuth
                Dim Token As String = Value(Auth.Token)
                ' A Xero sign-in gives JSON holding the Authorization value and the tenant id.
                If Token.TrimStart.StartsWith("{") Then
                    Dim json As New Chilkat.JsonObject
                    If json.Load(Token) Then
                        For i As Integer = 0 To json.Size - 1
                            Select Case json.NameAt(i).ToLower
                                Case "token", "authorization", "auth", "authorizationtoken" : Token = json.StringAt(i)
                                Case "xero-tenant-id" : XeroTenantId = json.StringAt(i)
                            End Select
                        Next
                    End If
                End If
                OAuthToken = If(Token, "")
            Case ActionAuthType.authAWS
                AWS = True
                AWSAccessKey = Value(Auth.AWSAccessKey)
                AWSSecretKey = Value(Auth.AWSSecretKey)
                AWSRegion = Value(Auth.AWSRegion)
                AWSService = Value(Auth.AWSServiceName)
        End Select
    End Sub
End Class
