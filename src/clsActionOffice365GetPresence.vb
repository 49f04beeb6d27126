' Looks up Office 365 presence for a comma- or line-separated list of users through Microsoft
' Graph and renders the results as a table. GetPresence first resolves each name to a Graph user,
' reusing users cached on this instance. It then asks for presence with one GET for a single user
' or one batch POST for several, and writes the users into a Chilkat CSV that ReturnAs turns into
' CSV, markdown or JSON. Failures never throw: they are added to ErrorLog, which each call resets,
' and the result is an empty string.
Imports System.Collections.Concurrent
Imports System.Net.Http
Public Class clsActionOffice365GetPresence
    Public Property _id As String = TGlobals.UniqueKey
    Public Property ClassName As String = "Office365GetPresence"
    Public Property ClassDesc As String = "Get User Presence"
    <Newtonsoft.Json.JsonIgnore>
    <LiteDB.BsonIgnore>
    Public Property ClassGroup As String = "Office365"
    Public Property Connection As New clsActionOffice365Connection()
    Public Property UserNames As String = ""
    Public Property ReturnJustPresence As Boolean
    ''' <summary>
    ''' 0 returns CSV text, 1 returns markdown, 2 returns a JSON array, and any other value returns
    ''' an empty string.
    ''' </summary>
    Public Property ReturnAs As Integer
    Public Property AssignTo As String = ""
    ''' <summary>
    ''' Created lazily on the first lookup and kept for the life of the instance, so repeated calls
    ''' skip the user lookup for names already seen.
    ''' </summary>
    Private UserIdCache As ConcurrentDictionary(Of String, clsMicrosoftGraphUser)
    <Newtonsoft.Json.JsonIgnore>
    <LiteDB.BsonIgnore>
    Public Property ErrorLog As System.Collections.Generic.List(Of String)
    Public Sub New()
    End Sub
    <Newtonsoft.Json.JsonIgnore>
    <LiteDB.BsonIgnore>
    Public ReadOnly Property ActionDescription As String
        Get

            Return TGlobals.MarkUp("For") &
                    TGlobals.MarkUp(UserNames, TGlobals.Theme.SyntaxColor.Param2) &
                    TGlobals.MarkUpAssignTo(AssignTo) &
                    Connection.ActionDescription
        End Get
    End Property
    Public Function GetPresence(ByVal UsersCSV As String) As String
        ' A new list on every call, so callers see only the errors of the latest request.
        ErrorLog = New Generic.List(Of String)
        Try
            ' Newlines become commas so that one name per line and comma lists are handled the
            ' same way.
            UsersCSV = UsersCSV.Replace(ControlChars.Lf, ",")
            UsersCSV = UsersCSV.TrimBlanks
            ' Empty input returns "" without logging an error, unlike the not-signed-in case
            ' below.
            If UsersCSV.Length = 0 Then
                Return ""
            End If
            If Not Connection.HasToken Then
                Me.ErrorLog.Add("Unable to get user presence: Not signed in")
                Return ""
            End If
            Dim http As New clsHttpRest()

            'https://docs.microsoft.com/en-us/graph/api/presence-get?view=graph-rest-1.0&tabs=cs
            Dim ResultString As String
            Dim UsersList As Generic.List(Of String) = UsersCSV.SplitCSVToList(False, ",")
            Dim sUser As String
            Dim Users As New Generic.List(Of clsMicrosoftGraphUser)
            Dim User As clsMicrosoftGraphUser = Nothing
            Dim graphHttp As clsHttpMicrosoftGraphGeneral = Nothing
            ' Used by the batch POST through SendRequest; the single-user GET passes the token
            ' explicitly instead.
            http.AuthorizationToken = Connection.Token.Authorization
            If Me.UserIdCache Is Nothing Then Me.UserIdCache = New ConcurrentDictionary(Of String, clsMicrosoftGraphUser)
            For Each sUser In UsersList
                ' Skips blank entries, such as the middle one in "a,,b".
                If sUser.Trim.Length > 0 Then
                    ' Lookups use the name as typed, but entries are stored under the user's
                    ' userPrincipalName. A name typed in any other form misses the cache and is
                    ' fetched again on every call.
                    If Not Me.UserIdCache.TryGetValue(sUser, User) Then
                        If graphHttp Is Nothing Then graphHttp = New clsHttpMicrosoftGraphGeneral()
                        Dim tmpUser = graphHttp.GetUser(sUser, Connection.Token.Authorization, "")
                        If tmpUser IsNot Nothing Then
                            Me.UserIdCache.TryAdd(tmpUser.userPrincipalName, tmpUser)
                            Users.Add(tmpUser)
                        Else
                            Me.ErrorLog.Add(graphHttp.LastError)
                        End If
                    Else
                        Users.Add(User)
                    End If
                End If
            Next
            ' Reached when no name resolved; the reasons are already in ErrorLog.
            If Users.Count = 0 Then Return ""
            ' One user uses the per-user presence endpoint. Several users share one
            ' getPresencesByUserId POST with the body {"ids":[...]}.
            If Users.Count = 1 Then
                'Single User
                User = Users.First
                Dim json = http.GetJsonObject(String.Format("https://graph.microsoft.com/v1.0/users/{0}/presence", User.id), Connection.Token.Authorization)
                If json IsNot Nothing Then
                    ' On failure presense and activity keep whatever the cached user object last
                    ' held.
                    User.presense = json.StringOf("availability")
                    User.activity = json.StringOf("activity")
                Else
                    Me.ErrorLog.Add(String.Format("Unable to get user presence for {0}: {1}", User.userPrincipalName, http.LastError))
                End If
            Else
                'Multiple Users
                Dim jsonArr As New Chilkat.JsonArray
                Dim json As New Chilkat.JsonObject
                For Each User In Users
                    jsonArr.AddStringAt(-1, User.id)
                Next
                json.AddArrayCopyAt(-1, "ids", jsonArr)
                http.URL = "https://graph.microsoft.com/v1.0/communications/getPresencesByUserId"
                http.ContentType = "application/json"
                http.PostBody = json.Emit
                http.Verb = "POST"
                ResultString = http.SendRequest
                ' An empty response counts as failure; the status and error are logged together.
                If ResultString.Length = 0 Then
                    Me.ErrorLog.Add(String.Format("Unable to get users presence {0} {1}", http.LastStatus, http.LastError))
                Else
                    json = New Chilkat.JsonObject
                    Dim userId As String = ""
                    ' Responses are matched back to users by id, so their order does not matter. A
                    ' body that fails to parse leaves presence unchanged and logs nothing.
                    If json.Load(ResultString) Then
                        jsonArr = json.ArrayOf("value")
                        For i = 0 To jsonArr.Size - 1
                            json = jsonArr.ObjectAt(i)
                            userId = json.StringOf("id")
                            For Each User In Users
                                If User.id = userId Then
                                    User.presense = json.StringOf("availability")
                                    User.activity = json.StringOf("activity")
                                    Exit For
                                End If
                            Next
                        Next
                    End If
                End If
            End If

            Dim csv As New Chilkat.Csv
            ' Full rows get four named columns. With ReturnJustPresence and ReturnAs 0 there is no
            ' header, so two users give just their two availability values, one per line.
            If Not Me.ReturnJustPresence Then
                csv.HasColumnNames = True
                csv.SetColumnName(0, "Username")
                csv.SetColumnName(1, "DisplayName")
                csv.SetColumnName(2, "Availability")
                csv.SetColumnName(3, "Activity")
            Else
                If Me.ReturnAs > 0 Then
                    csv.HasColumnNames = True
                    csv.SetColumnName(0, "Availability")
                End If
            End If
            Dim row As Integer = 0
            For Each User In Users
                If Not Me.ReturnJustPresence Then
                    csv.SetCell(row, 0, User.userPrincipalName)
                    csv.SetCell(row, 1, User.displayName)
                    csv.SetCell(row, 2, User.presense)
                    csv.SetCell(row, 3, User.activity)
                Else
                    csv.SetCell(row, 0, User.presense)
                End If
                row += 1
            Next
            Select Case Me.ReturnAs
                Case 0
                    ' Trim drops surrounding whitespace, such as a final line break.
                    Return csv.SaveToString.Trim
                Case 1
                    Dim jth As New clsJsonToHTML()
                    Return jth.MarkdownFromCSV(csv.SaveToString, False)
                Case 2
                    Return csv.SaveToString.CSVToJsonArray
                Case Else
                    Return ""
            End Select
        Catch ex As Exception
            ' Any exception is logged and reported as an empty result.
            Me.ErrorLog.Add(Err.Description)
            Return ""
        End Try
    End Function
    Public Overrides Function ToString() As String
        Return Newtonsoft.Json.JsonConvert.SerializeObject(Me, TGlobals.JsonSettings)
    End Function
End Class
