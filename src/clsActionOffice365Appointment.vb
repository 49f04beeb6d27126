' Holds the settings for creating an appointment, with dates and times kept as strings and a
' connection object that carries the sign-in token. ReminderText converts between the stored
' minute count and readable text in both directions. ActionDescription joins the marked-up subject
' with the connection's own description, which names the token's user or reports that there is no
' connection.
Imports LiteDB
Imports Newtonsoft.Json

Public Class clsActionOffice365Appointment
    Public Property _id As String
    Public Property ClassName As String = "Office365Appointment"
    Public Property ClassDesc As String = "Create Appointment"
    <JsonIgnore, BsonIgnore>
    Public Property ClassGroup As String = "Office365"
    ''' <summary>
    ''' Created in the constructor, so ActionDescription can read it without a null check unless a
    ''' caller later sets it to Nothing.
    ''' </summary>
    Public Property Connection As clsActionOffice365Connection
    Public Property Subject As String = ""
    Public Property Body As String = ""
    Public Property InMailBox As String = ""
    Public Property StartDate As String = ""
    Public Property EndDate As String = ""
    Public Property StartTime As String = ""
    Public Property EndTime As String = ""
    Public Property Attendees As String = ""
    Public Property AllDayEvent As Boolean
    Public Property Location As String = ""
    Public Property IsResponseRequired As Boolean
    Public Property FreeBusyStatus As Integer
    Public Property IsRecurring As Boolean
    Public Property Recurrence As String = ""
    Public Property Priority As Integer = 1
    ''' <summary>
    ''' Minutes before the start; zero or any negative value reads back as "None".
    ''' </summary>
    Public Property ReminderMins As Integer
    Public Property TimeZone As String = ""

    Public Sub New()
        _id = TGlobals.UniqueKey
        Connection = New clsActionOffice365Connection
    End Sub
    <JsonIgnore, BsonIgnore>
    Public Property ReminderText() As String
        Get
            Dim Result As String
            ' Case order matters: 1 matches before the 1 To 59 range to get the singular form, and
            ' 60 matches before 61 To 1439. Integer division truncates, so 90 gives "1 Hours" and
            ' 2880 gives "2 Days" (2880 \ 60 = 48, 48 \ 24 = 2).
            Select Case ReminderMins
                Case 1
                    Result = "1 Minute"
                Case 1 To 59
                    Result = String.Format("{0} Minutes", ReminderMins)
                Case 60
                    Result = "1 Hour"
                Case 61 To 1439
                    Result = ReminderMins \ 60 & " Hours"
                Case Is > 1439
                    Result = ReminderMins \ 60 \ 24 & " Days"
                Case Else
                    Result = "None"
            End Select
            Return Result
        End Get
        Set(ByVal value As String)
            ' The text is lowercased, so "None", "Hours" and "hours" are all accepted. Any value
            ' other than "none" must contain a space, because IndexOf returns -1 without one and
            ' Substring then throws ArgumentOutOfRangeException.
            Dim v As String = value.ToLower
            If v = "none" Then
                ReminderMins = 0
            Else
                ' Only the text before the first space is converted, so "2 hours" uses "2" and "2
                ' Hours" therefore gives 120 minutes.
                Dim num As Integer = v.Substring(0, v.IndexOf(" ")).IntFromString
                ' The first unit word found decides the multiplier, and text with no unit word is
                ' taken as minutes. Weeks are stored as minutes and read back as days, so "1 week"
                ' becomes 10080 and reads back as "7 Days".
                If v.Contains("week") Then
                    ReminderMins = num * 10080
                ElseIf v.Contains("day") Then
                    ReminderMins = num * 1440
                ElseIf v.Contains("hour") Then
                    ReminderMins = num * 60
                Else
                    ReminderMins = num
                End If
            End If
        End Set
    End Property
    <JsonIgnore, BsonIgnore>
    Public ReadOnly Property ActionDescription() As String
        Get
            Return TGlobals.MarkUp(Subject, TGlobals.Theme.SyntaxColor.Param1, False) & Connection.ActionDescription
        End Get
    End Property

    Public Overrides Function ToString() As String
        Return JsonConvert.SerializeObject(Me, TGlobals.JsonSettings)
    End Function

End Class

Public Class clsActionOffice365Connection
    Public Property Token As clsAuthOAuthToken
    Public Sub New()
        EWSUrl = ""
        EWSPassword = ""
    End Sub
    Public Property EWS As Boolean
    Public Property EWSUrl As String
    Public Property EWSPassword As String
    <JsonIgnore, BsonIgnore>
    Public ReadOnly Property ActionDescription() As String
        Get
            Dim Result As String
            ' With no token the text says "Not Connected"; otherwise it shows the token's
            ' user_name, even when the access token is empty.
            If Token IsNot Nothing Then
                Result = TGlobals.MarkUp("With User", "", False) & TGlobals.MarkUp(Token.user_name, TGlobals.Theme.SyntaxColor.Param3, False)
            Else
                Result = TGlobals.MarkUp("Not Connected", TGlobals.Theme.SyntaxColor.Param3, False)
            End If
            Return Result
        End Get
    End Property
    <JsonIgnore>
    Public ReadOnly Property HasToken() As Boolean
        Get
            Dim Result As Boolean
            ' A token object alone is not enough: access_token must also be non-empty, so HasToken
            ' can be False while ActionDescription still shows a user.
            If Token IsNot Nothing AndAlso Not String.IsNullOrEmpty(Token.access_token) Then
                Result = True
            Else : Result = False
            End If
            Return Result
        End Get
    End Property
End Class
