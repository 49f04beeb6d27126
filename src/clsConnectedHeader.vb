' Holds the connection details a server hands a client, along with the signed-in user, and
' ToString renders them as JSON using the shared TGlobals settings. The access members are marked
' JsonIgnore and read through MyUser, so they never appear in the JSON and still give an answer
' when no user is attached.
Imports Newtonsoft.Json
Public Class clsConnectedHeader
    Public Property ConnectionId As String
    Public Property AppTitle As String
    Public Property ServerBuild As String
    Public Property RegisteredUser As String
    Public Property EvaluationVersion As Boolean
    Public Property EvaluationExpires As Date
    Public Property WebViewerUrl As String
    Public Property MyUser As clsUser
    Public Property IsService As Boolean
    Public Property ServiceName As String
    Public Property Auth As String

    <JsonIgnore()>
    Public ReadOnly Property Rights As clsUserRights
        Get
            If MyUser IsNot Nothing Then
                Return MyUser.Rights
            Else
                ' Without a user, each read builds a new empty rights object, so changes made to
                ' it are not kept.
                Return New clsUserRights
            End If
        End Get
    End Property

    <JsonIgnore()>
    Public ReadOnly Property HasAccessToAllSolutions As Boolean
        Get
            If MyUser IsNot Nothing Then
                Return MyUser.HasAccessToAllSolutions
            Else
                ' Having no user means having no solution access.
                Return False
            End If
        End Get
    End Property

    <JsonIgnore()>
    Public ReadOnly Property HasAccessToMultipleSolutions As Boolean
        Get
            If MyUser IsNot Nothing Then
                Return MyUser.HasAccessToMultipleSolutions
            Else
                Return False
            End If
        End Get
    End Property

    Public Overrides Function ToString() As String
        Return JsonConvert.SerializeObject(Me, TGlobals.JsonSettings)
    End Function
End Class
