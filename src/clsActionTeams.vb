' Holds the settings for several automated actions (saving an Outlook message file, posting to a
' Teams channel, removing a scheduled outgoing message, a DNS lookup and a document conversion),
' plus a shape for a Microsoft Graph user record read from JSON. Each action class sets its type
' name, description and group in its constructor and takes a fresh id from UniqueKey. ClassGroup
' and ActionDescription carry JsonIgnore and BsonIgnore, so they are neither saved nor read back
' by either serializer. ActionDescription builds a display line by joining MarkUp segments, and
' optional segments are added only when their text is non-empty or their flag is set. ToString
' serializes the whole action with the shared JsonSettings.
Imports System
Imports System.Collections.Generic
Imports System.Security.Cryptography.X509Certificates
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports System.Web
Imports System.Net
Imports System.Linq
Imports LiteDB

Public Class clsMicrosoftGraphUser

    <JsonProperty("@odata.context")>
    Public Property OdataContext As String
    Public Property businessPhones As List(Of String)
    Public Property displayName As String
    Public Property givenName As String
    Public Property jobTitle As String
    Public Property mail As String
    ''' <summary>
    ''' Typed as Object so a JSON null or any other value type deserializes without error.
    ''' </summary>
    Public Property mobilePhone As Object
    Public Property officeLocation As Object
    Public Property preferredLanguage As Object
    Public Property surname As String
    Public Property userPrincipalName As String
    Public Property id As String
    ''' <summary>
    ''' presense and activity are ignored by the JSON serializer, so they stay unset after
    ''' deserializing and are never written out.
    ''' </summary>
    <JsonIgnore>
    Public Property presense As String
    <JsonIgnore>
    Public Property activity As String

End Class

Public Class clsActionOutlookMsg
    Public Property _id As String
    Public Property ClassName As String
    Public Property ClassDesc As String
    <JsonIgnore, BsonIgnore>
    Public Property ClassGroup As String
    Public Property CurrentMessage As Boolean
    Public Property Mime As String
    Public Property FileName As String
    Public Property SaveTo As String
    Public Property AssignTo As String
    Public Property Overwrite As Boolean
    Public Property Unique As Boolean

    Public Sub New()
        ClassName = "OutlookMsg"
        ClassDesc = "Create Outlook MSG File"
        ClassGroup = "Office365"
        ' Defaults to using the current message; when this is False, the description shows Mime as
        ' the source instead.
        CurrentMessage = True
        Mime = ""
        ' The default file name is a %...% token rather than a literal name; Unique is not set
        ' here, so it starts False.
        FileName = "%Msg_Subject%"
        SaveTo = ""
        AssignTo = ""
        Overwrite = True
        _id = UniqueKey
    End Sub
    <JsonIgnore, BsonIgnore>
    Public ReadOnly Property ActionDescription() As String
        Get
            Dim sRet As String = ""
            If CurrentMessage Then
                sRet = MarkUp("Using") & MarkUp("Current Message", Theme.SyntaxColor.Param1)
            Else
                sRet = MarkUp("Using") & MarkUp(Mime, Theme.SyntaxColor.Param1)
            End If

            ' The whole save clause, including Overwrite, Unique and the assignment, is shown only
            ' when a target folder is given.
            If SaveTo.Length > 0 Then
                ' IIf evaluates both branches and returns Object, hence the ToString calls; the
                ' folder passes through AppendBackSlashIfMissing before FileName is joined to it.
                sRet &= MarkUp("Save To") & MarkUp(SaveTo.AppendBackSlashIfMissing & FileName, Theme.SyntaxColor.Param2) & IIf(Overwrite, MarkUp("(Overwrite)", Theme.SyntaxColor.Param3), "").ToString & IIf(Unique, MarkUp("(Make Unique)", Theme.SyntaxColor.Param3), "").ToString & MarkUpAssignTo(AssignTo, "Assign To")

            End If

            Return sRet
        End Get
    End Property
    Public Overrides Function ToString() As String
        Return JsonConvert.SerializeObject(Me, JsonSettings)
    End Function
End Class

Public Class clsActionSendTeamsMessage

    Public Property _id As String
    Public Property ClassName As String
    Public Property ClassDesc As String
    <JsonIgnore, BsonIgnore>
    Public Property ClassGroup As String
    Public Property TeamId As String
    Public Property TeamName As String
    Public Property ChannelId As String
    Public Property ChannelName As String
    Public Property Message As String
    ''' <summary>
    ''' A nested connection object is created in the constructor, and its own ActionDescription is
    ''' appended after the message text.
    ''' </summary>
    Public Property Connection As clsActionOffice365Connection

    Public Sub New()
        ClassName = "SendTeamsMessage"
        ClassDesc = "Send Teams Message"
        ClassGroup = "Office365"
        TeamId = ""
        TeamName = ""
        ChannelId = ""
        ChannelName = ""
        Message = ""
        _id = UniqueKey
        Connection = New clsActionOffice365Connection
    End Sub
    <JsonIgnore, BsonIgnore>
    Public ReadOnly Property ActionDescription() As String
        Get

            ' No part is conditional, so empty team or channel names still produce their segments.
            Return MarkUp("To") & MarkUp(TeamName, Theme.SyntaxColor.Param1) & MarkUp("-") & MarkUp(ChannelName, Theme.SyntaxColor.Param1) & MarkUp(Message.EncloseInQuotes, Theme.SyntaxColor.Param2) & Connection.ActionDescription

        End Get
    End Property
    Public Overrides Function ToString() As String
        Return JsonConvert.SerializeObject(Me, JsonSettings)
    End Function
End Class

Public Class clsActionDeleteScheduled

    Public Property _id As String
    Public Property ClassName As String
    Public Property ClassDesc As String
    <JsonIgnore, BsonIgnore>
    Public Property ClassGroup As String
    Public Property From As String
    Public Property SendTo As String
    Public Property Subject As String
    Public Property AssignTo As String

    Public Sub New()
        ClassName = "DeleteScheduled"
        ClassDesc = "Remove Scheduled Outgoing Message"
        ClassGroup = "Outgoing"
        From = ""
        SendTo = ""
        Subject = ""
        AssignTo = ""
        _id = UniqueKey
    End Sub
    <JsonIgnore, BsonIgnore>
    Public ReadOnly Property ActionDescription() As String
        Get

            ' An error in any step does not escape the getter; execution resumes at the following
            ' statement.
            On Error Resume Next

            Dim sTextOut As String = MarkUp("To") & MarkUp(SendTo, Theme.SyntaxColor.Param1)
            If From.Length > 0 Then
                sTextOut &= MarkUp("From") & MarkUp(From, Theme.SyntaxColor.Param1)
            End If

            If Subject.Length > 0 Then
                sTextOut &= MarkUp("Matching Subject") & MarkUp(Subject, Theme.SyntaxColor.Param2)
            End If


            ' Uses a different assign label from the other actions because the assigned value is
            ' the count of removed messages.
            sTextOut &= MarkUpAssignTo(AssignTo, "Assign Number Removed To")
            Return sTextOut
        End Get
    End Property
    Public Overrides Function ToString() As String
        Return JsonConvert.SerializeObject(Me, JsonSettings)
    End Function
End Class


Public Class clsActionDNS

    Public Property _id As String
    Public Property ClassName As String
    Public Property ClassDesc As String

    <JsonIgnore, BsonIgnore>
    Public Property ClassGroup As String
    Public Property Address As String
    Public Property DNSServer As String
    ''' <summary>
    ''' A 1-based position in the strRecTypes list; the default 1 selects the first entry, "Address
    ''' (A)".
    ''' </summary>
    Public Property RecordType As Integer
    Public Property AssignTo As String
    Public Property JustFirst As Boolean
    ''' <summary>
    ''' A comma-separated list of 26 display names; its order is what RecordType numbers index into.
    ''' </summary>
    Private ReadOnly strRecTypes As String

    Public Sub New()
        ClassName = "DNS"
        ClassDesc = "DNS Lookup"
        ClassGroup = "Network"
        Address = ""
        DNSServer = ""
        RecordType = 1
        AssignTo = ""
        strRecTypes = "Address (A),Name Server (NS),Mail Destination (MD),Mail Forwarder (MF),Canonical Name (CName),Start Of Authority (SOA),Mailbox (MB),Mail Group(MG),Mailbox Rename (MR),NULL (NULL),Well Known Service (WKS),Pointer (PTR),Host Information (HINFO),Mail Information (MINFO),Mail Exchange (MX),Text (TXT),Responsible Person (RP),Service (AFSDB),X25 (X25),ISDN (ISDN),Route Through (RT),AAAA (AAAA),SRV Record (SRV),Naming Authority (NAPTR),Certifcate Record (CERT),Reverse DNS"
        _id = UniqueKey
    End Sub
    <JsonIgnore, BsonIgnore>
    Public ReadOnly Property ActionDescription() As String
        Get
            On Error Resume Next

            Dim sText As String = MarkUp(Address, Theme.SyntaxColor.Param1)
            sText &= MarkUp("Type") & MarkUp(RecordTypeName(), Theme.SyntaxColor.Param2)
            If DNSServer.Length > 0 Then
                sText &= MarkUp("Use Server") & MarkUp(DNSServer, Theme.SyntaxColor.Param2)
            End If

            sText &= MarkUpAssignTo(AssignTo, "Assign To")
            Return sText
        End Get

    End Property

    <JsonIgnore, BsonIgnore>
    Public ReadOnly Property RecordTypeName(Optional ByVal TypeNumber As Integer = 0) As String
        Get
            Try
                ' Splits the names on first use and caches them in strTypes, the same cache
                ' RecordTypesList fills.
                If strTypes Is Nothing Then
                    strTypes = strRecTypes.Split(","c).ToList
                End If
                If TypeNumber = 0 Then
                    TypeNumber = RecordType

                End If
                ' A number outside 1 to 26 throws inside the Try, and the Catch turns that into an
                ' empty name rather than an error.
                RecordTypeName = strTypes(TypeNumber - 1)
            Catch
                RecordTypeName = ""
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Built once per instance by whichever property runs first; RecordTypesList returns this same
    ''' list, so a caller changing it changes the names RecordTypeName returns.
    ''' </summary>
    Private strTypes As List(Of String)
    <JsonIgnore, BsonIgnore>
    Public ReadOnly Property RecordTypesList() As List(Of String)
        Get
            If strTypes Is Nothing Then
                strTypes = strRecTypes.Split(","c).ToList
            End If
            Return strTypes
        End Get
    End Property
    Public Overrides Function ToString() As String
        Return JsonConvert.SerializeObject(Me, JsonSettings)
    End Function
End Class


Public Class clsActionDocumentConvert

    Public Property _id As String
    Public Property ClassName As String
    Public Property ClassDesc As String
    <JsonIgnore, BsonIgnore>
    Public Property ClassGroup As String
    Public Property ConvertTo As String
    ''' <summary>
    ''' A nested file selection created in the constructor; its description leads the convert
    ''' description.
    ''' </summary>
    Public Property Files As clsActionFileSelection
    Public Property RenameTo As String
    Public Property AssignTo As String
    Public Property FolderPath As String
    ''' <summary>
    ''' Not set in the constructor, so it starts False and "(Delete After)" is omitted.
    ''' </summary>
    Public Property DeleteAfter As Boolean

    Public Sub New()
        ClassName = "DocumentConvert"
        ClassDesc = "Convert Document"
        ClassGroup = "Documents"
        ConvertTo = ""
        RenameTo = ""
        AssignTo = ""
        FolderPath = ""
        _id = UniqueKey
        Files = New clsActionFileSelection
    End Sub
    <JsonIgnore, BsonIgnore>
    Public ReadOnly Property ActionDescription() As String
        Get

            ' The segment order is the file selection, then "To", then the target format, followed
            ' by the optional folder, the delete flag and the assignment.
            Dim sText As String = $"{Files.ActionDescription}{MarkUp("To")}{MarkUp(ConvertTo, Theme.SyntaxColor.Param2)}"

            ' The save folder is mentioned only when it is non-empty.
            If FolderPath.Length > 0 Then
                sText &= MarkUp("Save In") & MarkUp(FolderPath, Theme.SyntaxColor.Param2)
            End If
            If DeleteAfter Then
                sText &= MarkUp("(Delete After)", Theme.SyntaxColor.Param3)
            End If
            sText &= MarkUpAssignTo(AssignTo, "Assign To")

            Return sText
        End Get

    End Property
    Public Overrides Function ToString() As String
        Return JsonConvert.SerializeObject(Me, JsonSettings)
    End Function
End Class
