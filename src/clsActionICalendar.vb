''' <summary>
''' Holds the fields of a calendar appointment and how to deliver it, by URL, by email or to a file,
''' as chosen by PostType. The constructor sets labels, an empty clsAuthType and a unique key.
''' ActionDescription joins the summary, the destination word from PostToText, the target, the
''' optional start and end, and the assign target into markup. ToString serializes the stored fields
''' to JSON.
''' </summary>
Public Class clsActionICalendar

    ''' <summary>This class is used create and send messages with calendar appointments</summary>
    Public Sub New()
        ClassDesc = "Send Appointment"
        ClassGroup = "Outgoing"
        Auth = New clsAuthType
        _id = TGlobals.UniqueKey()
    End Sub

    '------------------------------------------------

    Dim __id As String
    Public Property _id As String
        Get
            Return __id
        End Get
        Set(value As String)
            __id = value
        End Set
    End Property

    Public Property ClassName As String = "ICalendar"
    Public Property ClassDesc As String
    <Newtonsoft.Json.JsonIgnoreAttribute>
    <LiteDB.BsonIgnoreAttribute>
    Public Property ClassGroup As String

    'properties
    Public Property Attendees As String = ""
    Public Property Categories As String = ""
    Public Property Classification As String = ""
    Public Property Completed As String = ""
    Public Property Description As String = ""
    Public Property DisplayName As String = ""
    Public Property EndDate As String = ""
    Public Property EndTime As String = ""
    Public Property EventType As String = ""
    Public Property Location As String = ""
    Public Property Organizer As String = ""
    ''' <summary>
    ''' Priority and Sensitivity are integer codes that start at 0; this class never reads them.
    ''' </summary>
    Public Property Priority As Integer
    Public Property Recurrence As String = ""
    Public Property StartDate As String = ""
    Public Property StartTime As String = ""
    Public Property Status As String = ""
    Public Property Summary As String = ""   'subject
    Public Property TimeZone As String = ""
    Public Property AllDayEvent As Boolean
    Public Property Sensitivity As Integer
    ''' <summary>
    ''' PostTo has no default, so it stays Nothing until it is set, and ActionDescription passes it
    ''' to MarkUp as it is.
    ''' </summary>
    Public Property PostTo As String
    ''' <summary>
    ''' PostToText turns these codes into "To Url", "To Email" or "To File", and any other value
    ''' falls back to a plain "To".
    ''' </summary>
    Public Property PostType As Integer '0=url,1=email (PostTo= email address),2= file
    Public Property AssignTo As String = ""
    Public Property Auth As clsAuthType

    'get action text for script and menus
    <Newtonsoft.Json.JsonIgnoreAttribute>
    <LiteDB.BsonIgnoreAttribute>
    Public ReadOnly Property ActionDescription As String
        Get
            ' Any error, such as a property set to Nothing making .Length throw, makes execution
            ' go on with the next statement, so the getter returns partial markup instead of
            ' raising an exception.
            On Error Resume Next
            Dim s As String = TGlobals.MarkUp(Summary, TGlobals.Theme.SyntaxColor.Param1) & TGlobals.MarkUp(PostToText) & TGlobals.MarkUp(PostTo, TGlobals.Theme.SyntaxColor.Param2)
            ' The start is added only when StartDate is non-empty; if StartTime is empty the date
            ' is shown followed by a trailing space.
            If StartDate.Length > 0 Then
                s &= TGlobals.MarkUp(StartDate & " " & StartTime, TGlobals.Theme.SyntaxColor.Param2)
            End If
            If EndDate.Length > 0 Then
                ' The end is checked separately from the start, so an end date with no start still
                ' shows a "-" followed by the end.
                s &= TGlobals.MarkUp("-") & TGlobals.MarkUp(EndDate & " " & EndTime, TGlobals.Theme.SyntaxColor.Param2)
            End If
            'markup for script display
            s &= TGlobals.MarkUpAssignTo(AssignTo, "Assign To")
            Return s
        End Get
    End Property

    ''' <summary>
    ''' Private helper used only by ActionDescription.
    ''' </summary>
    Private Function PostToText() As String
        Dim sType As String
        Select Case PostType
            Case 0
                sType = "To Url"
            Case 1
                sType = "To Email"
            Case 2
                sType = "To File"
            Case Else
                sType = "To"
        End Select
        Return sType
    End Function

    Public Overrides Function ToString() As String
        ' Serializes with TGlobals.JsonSettings, and ActionDescription and ClassGroup are left out
        ' because they are marked JsonIgnore.
        Return Newtonsoft.Json.JsonConvert.SerializeObject(Me, TGlobals.JsonSettings)
    End Function

End Class
