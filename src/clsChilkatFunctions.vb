''' <summary>
''' Shared set-up of the Chilkat network objects (the proxies of the server settings) and small
''' requests made with them.
''' </summary>
Public Class clsChilkatFunctions

    Private ReadOnly LocalSettings As clsThinkAutomationLocalSettings

    Public Sub New(ForLocalSettings As clsThinkAutomationLocalSettings)
        LocalSettings = ForLocalSettings
    End Sub

    ''' <summary>Sets the HTTP proxy of the server settings on an Http object.</summary>
    Public Sub SetHttpProxy(Http As Chilkat.Http)
        Dim S As clsSettings = LocalSettings.Settings
        If S Is Nothing OrElse S.HTTPProxyServer.Length = 0 Then Return
        Select Case S.HTTPProxyType
            Case SettingsProxyType.Tunnelling, SettingsProxyType.Windows
                Http.ProxyDomain = S.HTTPProxyServer
                Http.ProxyPort = S.HTTPProxyPort
                Http.ProxyLogin = S.HTTPProxyUser
                Http.ProxyPassword = S.HTTPProxyPassword
            Case SettingsProxyType.Socks4, SettingsProxyType.Socks5
                Http.SocksVersion = If(S.HTTPProxyType = SettingsProxyType.Socks4, 4, 5)
                Http.SocksHostname = S.HTTPProxyServer
                Http.SocksPort = S.HTTPProxyPort
                Http.SocksUsername = S.HTTPProxyUser
                Http.SocksPassword = S.HTTPProxyPassword
        End Select
    End Sub

    ''' <summary>Sets the firewall proxy of the server settings on a Socket object.</summary>
    Public Sub SetSocketProxy(Socket As Chilkat.Socket)
        Dim S As clsSettings = LocalSettings.Settings
        If S Is Nothing OrElse S.FirewallIP.Length = 0 Then Return
        Select Case S.FirewallType
            Case SettingsProxyType.Tunnelling, SettingsProxyType.Windows
                Socket.HttpProxyHostname = S.FirewallIP
                Socket.HttpProxyPort = S.FirewallPort
                Socket.HttpProxyUsername = S.FirewallUser
                Socket.HttpProxyPassword = S.FirewallPassword
            Case SettingsProxyType.Socks4, SettingsProxyType.Socks5
                Socket.SocksVersion = If(S.FirewallType = SettingsProxyType.Socks4, 4, 5)
                Socket.SocksHostname = S.FirewallIP
                Socket.SocksPort = S.FirewallPort
                Socket.SocksUsername = S.FirewallUser
                Socket.SocksPassword = S.FirewallPassword
        End Select
    End Sub

    ''' <summary>Sets the firewall proxy of the server settings on a MailMan object.</summary>
    Public Sub SetMailManProxy(MailMan As Chilkat.MailMan)
        Dim S As clsSettings = LocalSettings.Settings
        If S Is Nothing OrElse S.FirewallIP.Length = 0 Then Return
        Select Case S.FirewallType
            Case SettingsProxyType.Tunnelling, SettingsProxyType.Windows
                MailMan.HttpProxyHostname = S.FirewallIP
                MailMan.HttpProxyPort = S.FirewallPort
                MailMan.HttpProxyUsername = S.FirewallUser
                MailMan.HttpProxyPassword = S.FirewallPassword
            Case SettingsProxyType.Socks4, SettingsProxyType.Socks5
                MailMan.SocksVersion = If(S.FirewallType = SettingsProxyType.Socks4, 4, 5)
                MailMan.SocksHostname = S.FirewallIP
                MailMan.SocksPort = S.FirewallPort
                MailMan.SocksUsername = S.FirewallUser
                MailMan.SocksPassword = S.FirewallPassword
        End Select
    End Sub

    ''' <summary>True when the domain of an e-mail address has a mail server (MX record).</summary>
    Public Function EmailHasMXRecord(EmailAddress As String) As Boolean
        Try
            Dim MailMan As New Chilkat.MailMan
            SetMailManProxy(MailMan)
            Return Not String.IsNullOrEmpty(MailMan.MxLookup(EmailAddress))
        Catch
            Return False
        End Try
    End Function

    ''' <summary>A GET of URL with the given authentication (or none) and Accept header (or none).</summary>
    Public Function HTTPGetPage(URL As String, Auth As clsChilkatHttpAuth, Accept As String) As clsChilkatHttpResponse
        Dim Result As New clsChilkatHttpResponse
        Try
            Dim Http As New Chilkat.Http
            SetHttpProxy(Http)
            If Auth IsNot Nothing Then
                Http.Login = Auth.UserName
                Http.Password = Auth.Password
                If Auth.OAuthToken.Length > 0 Then Http.AuthToken = Auth.OAuthTokenWithoutBearer
            End If
            If Not String.IsNullOrEmpty(Accept) Then Http.SetRequestHeader("Accept", Accept)
            Dim Target As New Uri(URL)
            Dim Request As New Chilkat.HttpRequest
            Request.SetFromUrl(URL)
            Request.HttpVerb = "GET"
            Dim Response As Chilkat.HttpResponse = Http.SynchronousRequest(Target.Host, Target.Port, Target.Scheme = Uri.UriSchemeHttps, Request)
            If Not Http.LastMethodSuccess OrElse Response Is Nothing Then
                Result.RuntimeErrorText = Http.LastErrorText
                Result.Status = Http.ConnectFailReason
                Return Result
            End If
            Result.Status = Response.StatusCode
            Result.StatusText = Response.StatusText
            Result.Response = Response.BodyStr
            Result.ContentType = Http.LastContentType
            Result.LastHeaders = Response.Header
        Catch ex As Exception
            Result.RuntimeErrorText = ex.Message
        End Try
        Return Result
    End Function

End Class
