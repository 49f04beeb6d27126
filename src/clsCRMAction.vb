' Base settings shared by CRM actions: CRM type, entity, server and credentials, OAuth settings,
' field assignments and filter condition lines. UsesOAuth decides from the CRM type whether OAuth
' applies, and Host and HasConnection branch on that answer: OAuth types show the CRM type as host
' and need a stored refresh token, the rest use the Server address. OAuthConfig creates
' OAuthSettings on first use so callers always get an object. clsCRMConditionLine holds one field,
' operator and value filter used by derived actions.
Imports Newtonsoft.Json

Public Class clsCRMAction
    Public Property [_id] As String = TGlobals.UniqueKey


    Public Property ClassName As String = ""
    Public Property ClassDesc As String = ""
    Public Property CRMType As String = ""
    Public Property SecurityToken As String = ""
    Public Property CRMEntityName As String = ""
    <JsonIgnore, LiteDB.BsonIgnoreAttribute>
    Public Property ClassGroup As String = "CRM"
    Public Property OAuthSettings As clsActionOAuth
    Public Property Server As String = ""
    Public Property Username As String = ""
    Public Property Password As String = ""
    Public Property Assignments As String = ""
    ''' <summary>
    ''' Created empty so derived classes can read Count without a null check.
    ''' </summary>
    Public Property ConditionLines As New List(Of clsCRMConditionLine)

    <JsonIgnore, LiteDB.BsonIgnoreAttribute>
    Public ReadOnly Property Host As String
        Get
            If UsesOAuth("") Then
                Return CRMType
            ElseIf Server.Length > 0 Then
                Dim strURL As String
                Dim i As Integer = Server.IndexOf("//")
                If i <> -1 Then
                    strURL = Server.Substring(i + 2)
                Else
                    strURL = Server
                End If
                If strURL.StartsWith("www.") Then strURL = strURL.Substring(4)
                Return strURL
            Else
                Return ""
            End If
        End Get
    End Property

    <JsonIgnore, LiteDB.BsonIgnoreAttribute>
    Public ReadOnly Property OAuthConfig As clsActionOAuth
        Get
            If OAuthSettings Is Nothing Then
                ' Stored back into OAuthSettings, so the created object is kept and serialized
                ' with the action.
                OAuthSettings = New clsActionOAuth
            End If
            Return OAuthSettings
        End Get
    End Property

    <JsonIgnore, LiteDB.BsonIgnoreAttribute>
    Public ReadOnly Property UsesOAuth(Optional thisCrmType As String = "") As Boolean
        Get
            ' An empty argument falls back to CRMType; the name is lower-cased, so "Zoho CRM"
            ' matches.
            Select Case CStr(IIf(thisCrmType.Length = 0, CRMType, thisCrmType)).ToLower
                Case "zoho crm"
                    Return True
                Case "microsoft dynamics crm"
                    ' Dynamics counts as OAuth only once OAuthSettings exists with a non-empty
                    ' Authorization; any type not listed returns False.
                    If OAuthSettings IsNot Nothing AndAlso OAuthSettings.Authorization.Length > 0 Then
                        Return True
                    Else
                        Return False
                    End If
            End Select
            Return False
        End Get
    End Property

    <JsonIgnore, LiteDB.BsonIgnoreAttribute>
    Public ReadOnly Property HasConnection As Boolean
        Get
            If UsesOAuth("") Then
                ' A missing Token gives Nothing through ?., which IsNullOrEmpty treats as no
                ' connection; reading OAuthConfig also creates OAuthSettings if absent.
                Return Not String.IsNullOrEmpty(OAuthConfig.Token?.refresh_token)
            Else
                Return Server.Length > 0
            End If
        End Get
    End Property

    Public Overrides Function ToString() As String
        Return JsonConvert.SerializeObject(Me, TGlobals.JsonSettings)
    End Function
End Class
''' <summary>
''' One filter of a CRM query; CRMQuery's description renders it as field, operator, value.
''' </summary>
Public Class clsCRMConditionLine

    Public Property Field As String = ""
    Public Property SelectedOperator As String = ""
    Public Property FieldValue As String = ""
End Class
