' Holds the settings for an action that checks a host's SSL certificate, persisted through LiteDB
' and serialised with Newtonsoft.Json. The constructor assigns a unique key, ActionDescription
' summarises the host and assignment targets as marked-up text, and ToString yields the JSON form.
Imports LiteDB
Imports Newtonsoft.Json

Public Class clsActionHTTPCheckSSL


    Public Property _id As String


    Public Property ClassName As String = "HTTPCheckSSL"
    Public Property ClassDesc As String = "Check SSL Certificate"
    <JsonIgnore, BsonIgnore>
    Public Property ClassGroup As String = "Web"

    Public Property Host As String = ""
    ''' <summary>
    ''' Defaults to 443, the standard HTTPS port.
    ''' </summary>
    Public Property Port As Integer = 443
    Public Property ConnectionTimeout As Integer = 30
    Public Property ExpiryDays As Integer = 30

    Public Property AssignExpiryTo As String = ""

    Public Property AssignTo As String = ""
    Public Property AssignJsonTo As String = ""

    Public Sub New()

        _id = TGlobals.UniqueKey

    End Sub

    <JsonIgnore, BsonIgnore>
    Public ReadOnly Property ActionDescription As String
        Get
            Dim strDescription As String

            ' The summary starts with the host, then appends the expiry-date target and the result
            ' target in that order.
            strDescription = TGlobals.MarkUp("For") & TGlobals.MarkUp(Host, TGlobals.Theme.SyntaxColor.Param1)
            strDescription &= TGlobals.MarkUpAssignTo(AssignExpiryTo, "Assign Expiry Date To")
            strDescription &= TGlobals.MarkUpAssignTo(AssignTo, "Assign To")

            Return strDescription
        End Get
    End Property

    Public Overrides Function ToString() As String
        Return JsonConvert.SerializeObject(Me, TGlobals.JsonSettings)
    End Function

End Class
