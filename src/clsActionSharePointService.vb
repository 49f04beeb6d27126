''' <summary>
''' Holds the connection settings used by the SharePoint actions and builds their summary text. When
''' Online is True and Token is set, ActionDescription shows only Token.user_name. Otherwise it
''' shows Username and Url, and adds Site only when SiteName is non-empty. For example, Online False
''' with SiteName "" gives just the User and Url parts.
''' </summary>
Public Class clsActionSharePointService

    Public Property Online As Boolean = True
    Public Property Url As String = ""
    Public Property Username As String = ""
    Public Property Password As String = ""
    Public Property SiteId As String = ""
    Public Property SiteName As String = ""
    Public Property Token As clsAuthOAuthToken 'for internal use of token we pass around

    Public ReadOnly Property ActionDescription As String
        Get
            Dim strReturn As String
            If Online = True And Token IsNot Nothing Then
                strReturn = $"{TGlobals.MarkUp("User", "", False)}{TGlobals.MarkUp(Token.user_name, TGlobals.Theme.SyntaxColor.Param1, False)}"
            Else
                strReturn = $"{TGlobals.MarkUp("User", "", False)}{TGlobals.MarkUp(Username, TGlobals.Theme.SyntaxColor.Param1, False)}{TGlobals.MarkUp("Url", "", False)}{TGlobals.MarkUp(Url, TGlobals.Theme.SyntaxColor.Param1, False)}{IIf(SiteName.Length > 0, TGlobals.MarkUp("Site", "", False) & TGlobals.MarkUp(SiteName, TGlobals.Theme.SyntaxColor.Param1, False), "")}"
            End If
            Return strReturn
        End Get
    End Property
End Class
