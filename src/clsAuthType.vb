''' <summary>
''' Holds the credentials for one authentication scheme, chosen by AuthType: user name and password,
''' a token, or AWS keys with region and service name. The constructor sets every string to empty
''' and the type to authNone, so a new instance never holds Nothing. TokenWithoutBearer gives the
''' token with a Bearer prefix removed. AuthTypeText maps the enum to a display label and is left
''' out of JSON.
''' </summary>
Public Class clsAuthType
    Public Sub New()
        Username = ""
        Password = ""
        Token = ""
        AWSAccessKey = ""
        AWSSecretKey = ""
        AWSRegion = ""
        AWSServiceName = ""
        AuthType = ActionAuthType.authNone
    End Sub

    Public Property AuthType As ActionAuthType
    Public Property Username As String
    Public Property Password As String
    Public Property Token As String
    ''' <summary>
    ''' Some REST services may require the case-insensitive keyword Bearer in front of the token. If the current Token value contains the case-insensitive keyword Bearer followed by whitespace, then those leading characters will be removed.
    ''' </summary>
    Public ReadOnly Property TokenWithoutBearer As String
        Get
            If Not String.IsNullOrEmpty(Token) Then
                ' Only "bearer" followed by a single space matches, in any case. "Bearer abc "
                ' becomes "abc", and "BEARER  xyz" becomes "xyz" after Trim. A tab after the
                ' keyword is not matched, and tokens without the prefix are returned untrimmed.
                If Token.ToLower.StartsWith("bearer ") Then
                    Return Token.Substring(7).Trim
                Else
                    Return Token
                End If
            Else
                Return ""
            End If
        End Get
    End Property
    Public Property AWSAccessKey As String
    Public Property AWSSecretKey As String
    Public Property AWSRegion As String
    Public Property AWSServiceName As String
    <Newtonsoft.Json.JsonIgnore>
    Public ReadOnly Property AuthTypeText As String
        Get
            Select Case AuthType
                Case ActionAuthType.authBasic
                    Return "Basic"
                Case ActionAuthType.authDigest
                    Return "Digest"
                Case ActionAuthType.authNegotiate
                    Return "Negotiate"
                Case ActionAuthType.authNtlm
                    Return "Ntlm"
                Case ActionAuthType.authOAuth
                    Return "Auth Token"
                Case ActionAuthType.authProprietary
                    Return "Proprietary"
                Case ActionAuthType.authAWS
                    Return "Amazon AWS Signed Request"
                Case ActionAuthType.authNone
                    Return "None"
                ' Any enum value not listed above gives an empty label.
                Case Else
                    Return ""
            End Select
        End Get
    End Property
End Class
