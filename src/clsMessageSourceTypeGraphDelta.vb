' Holds the settings for a message source that reads one kind of Graph resource, and turns that
' kind into the automation steps that pull fields out of each incoming JSON item. ResourceType
' drives every computed member: the display text, permission scopes, default select list and
' persistence key each come from a Select Case over it, with an empty string for kinds not listed.
' CreateExtractedFields appends a comment action and then one extract-field action per JSON path,
' each built through ExtractedField, and attaches a sample JSON document to the first extract
' action. A separate small class holds a named webhook template that can render itself as JSON.
Imports System.IO
Imports ThinkAutomationCoreClasses
Imports Newtonsoft.Json

''' <summary>
''' A named template pairing an automation with an incoming script, given a fresh key on
''' construction and rendered as JSON by ToString.
''' </summary>
Public Class clsMessageSourceWebHookTemplate
    ''' <summary>
    ''' Starts empty but is overwritten in the constructor, so every new instance carries its own
    ''' key; when Newtonsoft rebuilds an instance it runs the constructor first and then sets the
    ''' stored value over the new key.
    ''' </summary>
    Public Property _id As String = ""
    Public Property Name As String = ""
    Public Property Icon As String = ""
    Public Property AutomationTemplate As clsAutomation
    Public Property IncomingScript As String = ""
    Public Property Tag As String = ""

    ''' <summary>
    ''' Runs for each new or deserialized instance, so the key assigned here only survives when no
    ''' stored value replaces it.
    ''' </summary>
    Public Sub New()
        _id = UniqueKey
    End Sub

    ''' <summary>
    ''' Serializes the whole object, including AutomationTemplate, using the shared JsonSettings, so
    ''' the string form depends on those settings rather than on default Newtonsoft options.
    ''' </summary>
    Public Overrides Function ToString() As String
        Return Newtonsoft.Json.JsonConvert.SerializeObject(Me, JsonSettings)
    End Function

End Class

''' <summary>
''' Settings for one Graph resource source; only the plain auto-properties are persisted, while the
''' ReadOnly members marked JsonIgnore and BsonIgnore are recomputed from ResourceType each time
''' they are read.
''' </summary>
Public Class clsMessageSourceTypeGraphDelta
    ''' <summary>
    ''' Token used to authorize requests; the permissions it must carry are given by Scopes for the
    ''' chosen ResourceType.
    ''' </summary>
    Public Property Token As clsAuthOAuthToken
    Public Property ResourceType As GraphDeltaResource
    ''' <summary>
    ''' Defaults to midnight of the current UTC day, evaluated when the instance is created; for
    ''' example an instance built at 23:30 UTC on a given day starts at 00:00 UTC of that same day.
    ''' </summary>
    Public Property StartDate As Date = Now.ToUniversalTime().Date
    Public Property SiteId As String = ""
    Public Property UserName As String = ""
    Public Property ListId As String = ""
    Public Property UserId As String = ""
    Public Property TeamId As String = ""
    Public Property TeamName As String = ""
    Public Property ChannelId As String = ""
    Public Property ChannelName As String = ""
    ''' <summary>
    ''' Comma-separated field names; for the Users kind CreateExtractedFields makes one extract
    ''' action per entry, and DefaultSelectFields offers a starting value. It has no default, unlike
    ''' the string properties above it.
    ''' </summary>
    Public Property SelectList As String

    ''' <summary>
    ''' Human-readable label for ResourceType, also used in the comment action text created by
    ''' CreateExtractedFields; kinds not listed yield an empty string.
    ''' </summary>
    <JsonIgnore()> <LiteDB.BsonIgnore()>
    Public ReadOnly Property ResourceDescription() As String
        Get
            Select Case ResourceType
                Case GraphDeltaResource.Events
                    Return "Events"
                Case GraphDeltaResource.ChatMessages
                    Return "Chat Messages"
                Case GraphDeltaResource.ContactsOrg
                    Return "Organization Contacts"
                Case GraphDeltaResource.Users
                    Return "Users"
                Case GraphDeltaResource.ListItems
                    Return "Site List Items"
                Case GraphDeltaResource.DriveItemsUser
                    Return "User Drive Items"
                Case Else
                    Return ""
            End Select
        End Get
    End Property

    ''' <summary>
    ''' Permission scopes for the chosen kind as one string; where more than one is needed they are
    ''' separated by a single space. Kinds not listed, such as DriveItemsUser, yield an empty
    ''' string.
    ''' </summary>
    <JsonIgnore()> <LiteDB.BsonIgnore()>
    Public ReadOnly Property Scopes() As String
        Get
            Select Case ResourceType
                Case GraphDeltaResource.ChatMessages
                    Return "ChannelMessage.Read.All"
                Case GraphDeltaResource.Events
                    Return "Calendars.Read"
                Case GraphDeltaResource.ContactsOrg
                    Return "Directory.Read.All"
                Case GraphDeltaResource.Users
                    Return "User.Read.All"
                Case GraphDeltaResource.ListItems
                    Return "Sites.Read.All Files.Read.All"
                Case Else
                    Return ""
            End Select
        End Get
    End Property

    ''' <summary>
    ''' Suggested value for SelectList; only the Users kind has one, so every other kind yields an
    ''' empty string. Each name in this list is handled by the Users branch of
    ''' CreateExtractedFields, and the ones ending in DateTime become date fields there.
    ''' </summary>
    <JsonIgnore()> <LiteDB.BsonIgnore()>
    Public ReadOnly Property DefaultSelectFields() As String
        Get
            Select Case ResourceType
                Case GraphDeltaResource.Users
                    Return "id,userPrincipalName,userType,displayName,givenName,surname,jobTitle,department,mail,mobilePhone,businessPhones,officeLocation,deletedDateTime,createdDateTime,lastPasswordChangeDateTime,accountEnabled"
                Case Else
                    Return ""
            End Select
        End Get
    End Property

    ''' <summary>
    ''' Key naming where this source's state is stored; each listed kind maps to its own distinct
    ''' value, so two sources of different kinds do not share it, while unlisted kinds all share the
    ''' empty string.
    ''' </summary>
    <JsonIgnore()> <LiteDB.BsonIgnore()>
    Public ReadOnly Property PersistId() As String
        Get
            Select Case ResourceType
                Case GraphDeltaResource.ChatMessages
                    Return "DeltaChatMessage"
                Case GraphDeltaResource.Events
                    Return "DeltaEvent"
                Case GraphDeltaResource.ContactsOrg
                    Return "DeltaContact"
                Case GraphDeltaResource.Users
                    Return "DeltaUser"
                Case GraphDeltaResource.ListItems
                    Return "DeltaList"
                Case GraphDeltaResource.DriveItemsUser
                    Return "DeltaDriveUser"
                Case Else
                    Return ""
            End Select
        End Get
    End Property

    <JsonIgnore()> <LiteDB.BsonIgnore()>
    Public ReadOnly Property ResourceTypeCount() As Integer
        Get
            ' Counts the enum's declared names, so adding a member to GraphDeltaResource changes
            ' this value with no edit here.
            Return System.Enum.GetNames(GetType(GraphDeltaResource)).Length
        End Get
    End Property
    ''' <summary>
    ''' Builds the extraction steps into ThisAutomation's ActionList in call order: a comment first,
    ''' then the extract actions for the current ResourceType. Kinds without a Case below get only
    ''' the comment. Any exception is reported through SystemError and the method returns, keeping
    ''' the actions already added.
    ''' </summary>
    Public Sub CreateExtractedFields(ThisAutomation As clsAutomation)
        Try
            ' ActionList.Create returns a wrapper whose ActionObject is cast to the comment type;
            ' the text embeds ResourceDescription, so an unlisted kind produces "Extract  message
            ' data" with a double space.
            TryCast(ThisAutomation.ActionList.Create("Comment", "").ActionObject, clsActionComment).Comment = $"Extract {ResourceDescription} message data"
            Select Case ResourceType
                Case GraphDeltaResource.Events
                    ' The first extract action of each branch also carries the sample JSON, so the
                    ' user sees a document shaped like the incoming items next to the paths below.
                    Dim ExtractAction As clsActionExtractField = ExtractedField(ThisAutomation, "id", "id")
                    ExtractAction.HelperMessage = SampleEventJson
                    Call ExtractedField(ThisAutomation, "bodyPreview", "bodyPreview")
                    Call ExtractedField(ThisAutomation, "body.content", "bodyContent")
                    ' Paths that go into an array pass True as the last argument, which sets
                    ' ExtractJsonArray on the action; the path still names element 0 of the array.
                    Call ExtractedField(ThisAutomation, "categories[0]", "categories", False, False, True)
                    ' The third argument marks the value as a date, so start and end are stored
                    ' with the date field type rather than as text.
                    Call ExtractedField(ThisAutomation, "start.dateTime", "startDateTime", True)
                    Call ExtractedField(ThisAutomation, "end.dateTime", "endDateTime", True)
                    Call ExtractedField(ThisAutomation, "location.displayName", "locationDisplayName")
                    Call ExtractedField(ThisAutomation, "location.locationType", "locationType")
                    Call ExtractedField(ThisAutomation, "location.uniqueId", "locationId")
                    Call ExtractedField(ThisAutomation, "location.uniqueIdType", "locationIdType")
                    Call ExtractedField(ThisAutomation, "attendees[0].emailAddress.name", "attendeeNames", False, False, True)
                    Call ExtractedField(ThisAutomation, "attendees[0].emailAddress.address", "attendeeEmails", False, False, True)
                    Call ExtractedField(ThisAutomation, "organizer.emailAddress.address", "organizerEmail")
                    Call ExtractedField(ThisAutomation, "organizer.emailAddress.name", "organizerName")
                    Call ExtractedField(ThisAutomation, "importance", "importance")
                    ' The fourth argument marks the value as a boolean field.
                    Call ExtractedField(ThisAutomation, "isAllDay", "isAllDay", False, True)
                    Call ExtractedField(ThisAutomation, "isCancelled", "isCancelled", False, True)
                    Call ExtractedField(ThisAutomation, "type", "type")
                    Call ExtractedField(ThisAutomation, "showAs", "showAs")
                    Call ExtractedField(ThisAutomation, "subject", "subject")
                    Call ExtractedField(ThisAutomation, "webLink", "webLink")
                Case GraphDeltaResource.ContactsOrg
                    ' Same pattern as the events branch: the id action is created first and gets
                    ' the contact sample as its helper.
                    Dim ExtractAction As clsActionExtractField = ExtractedField(ThisAutomation, "id", "id")
                    ExtractAction.HelperMessage = SampleContactJson
                    Call ExtractedField(ThisAutomation, "companyName", "companyName")
                    Call ExtractedField(ThisAutomation, "department", "department")
                    Call ExtractedField(ThisAutomation, "displayName", "displayName")
                    Call ExtractedField(ThisAutomation, "givenName", "givenName")
                    Call ExtractedField(ThisAutomation, "jobTitle", "jobTitle")
                    Call ExtractedField(ThisAutomation, "mail", "mail")
                    Call ExtractedField(ThisAutomation, "surname", "surname")
                    ' Each address path reads only the first element of the addresses array; in
                    ' the sample contact that element exists but city is null.
                    Call ExtractedField(ThisAutomation, "addresses[0].city", "addressCity")
                    Call ExtractedField(ThisAutomation, "addresses[0].countryOrRegion", "addressRegion")
                    Call ExtractedField(ThisAutomation, "addresses[0].officeLocation", "addressOfficeLocation")
                    Call ExtractedField(ThisAutomation, "addresses[0].postalCode", "addressPostalCode")
                    Call ExtractedField(ThisAutomation, "addresses[0].state", "addressState")
                    Call ExtractedField(ThisAutomation, "addresses[0].street", "addressStreet")
                    ' Unlike the other array paths, this one names the whole phones array with no
                    ' index and sets ExtractJsonArray.
                    Call ExtractedField(ThisAutomation, "phones", "phones", False, False, True)
                Case GraphDeltaResource.Users
                    'pick select fields from SelectList
                    Dim SelectFields As List(Of String) = SelectList.SplitToList(",", False)
                    ' False until the first action is made, so the sample user JSON is attached to
                    ' exactly one action, the first created from SelectList.
                    Dim Start As Boolean
                    For Each SelectField As String In SelectFields
                        Dim IsDate As Boolean = False
                        Dim IsBoolean As Boolean = False
                        Dim IsArray As Boolean = False
                        ' The field types are chosen by exact name checks: accountEnabled becomes
                        ' a boolean and businessPhones an array.
                        If SelectField = "accountEnabled" Then IsBoolean = True
                        If SelectField = "businessPhones" Then IsArray = True
                        ' Contains is case-sensitive, so createdDateTime, deletedDateTime and
                        ' lastPasswordChangeDateTime become dates while a name like "datetime" in
                        ' lower case would not.
                        If SelectField.Contains("DateTime") Then IsDate = True
                        ' With SelectList "id,accountEnabled,createdDateTime" this creates three
                        ' actions in that order: id as plain text holding the sample,
                        ' accountEnabled as boolean, createdDateTime as date.
                        Dim ExtractAction As clsActionExtractField = ExtractedField(ThisAutomation, SelectField, SelectField, IsDate, IsBoolean, IsArray)
                        If Not Start Then
                            ExtractAction.HelperMessage = SampleUserJson
                            Start = True
                        End If
                    Next
                Case GraphDeltaResource.ChatMessages
                    ' The chat message branch mirrors the others: the id action takes the sample
                    ' message JSON, then the remaining paths follow.
                    Dim ExtractAction As clsActionExtractField = ExtractedField(ThisAutomation, "id", "id")
                    ExtractAction.HelperMessage = SampleTeamsJson
                    Call ExtractedField(ThisAutomation, "messageType", "messageType")
                    Call ExtractedField(ThisAutomation, "createdDateTime", "createdDateTime", True)
                    Call ExtractedField(ThisAutomation, "lastModifiedDateTime", "lastModifiedDateTime", True)
                    Call ExtractedField(ThisAutomation, "deletedDateTime", "deletedDateTime", True)
                    Call ExtractedField(ThisAutomation, "subject", "subject")
                    Call ExtractedField(ThisAutomation, "summary", "summary")
                    Call ExtractedField(ThisAutomation, "importance", "importance")
                    Call ExtractedField(ThisAutomation, "webUrl", "webUrl")
                    Call ExtractedField(ThisAutomation, "from.application", "fromApplication")
                    Call ExtractedField(ThisAutomation, "from.device", "fromDevice")
                    Call ExtractedField(ThisAutomation, "from.conversation", "fromConversation")
                    ' Reads the nested user object under from; the application, device and
                    ' conversation paths above read sibling values that the sample shows as null.
                    Call ExtractedField(ThisAutomation, "from.user.displayName", "fromUserDisplayName")
                    Call ExtractedField(ThisAutomation, "body.contentType", "bodyContentType")
                    Call ExtractedField(ThisAutomation, "body.content", "bodyContent")
            End Select
        Catch ex As Exception
            ' Reports the failure under a fixed location name; the exception object itself is not
            ' passed on.
            SystemError("clsMessageSourceGraphDelta.CreateExtractedFields", "")
        End Try
    End Sub

    ''' <summary>
    ''' Creates one extract-field action on ThisAutomation's ActionList that reads ExtractFrom as a
    ''' JSON path and stores the result under Name, used both as the action name and as the inserted
    ''' field name. Returns Nothing if creating or configuring the action throws.
    ''' </summary>
    Private Function ExtractedField(ThisAutomation As clsAutomation, ExtractFrom As String, Name As String, Optional IsDate As Boolean = False, Optional IsBoolean As Boolean = False, Optional ArrayCSV As Boolean = False) As clsActionExtractField
        'standardized way to add extract fields from action json
        Try
            ' The action is added to the list by Create before its properties are set here, so the
            ' order of calls to this function is the order of the actions.
            Dim Action As clsActionExtractField = TryCast(ThisAutomation.ActionList.Create("ExtractField", "").ActionObject, clsActionExtractField)
            Action.Name = Name
            ' Turns on JSON mode so ExtractJsonPath is used to find the value.
            Action.ExtractJson = True
            Action.ExtractJsonPath = ExtractFrom
            Action.InsertFieldName = Name
            Action.ExtractJsonArray = ArrayCSV
            ' The boolean check runs second, so if both IsDate and IsBoolean were True the field
            ' would end up boolean; when both are False FieldType keeps whatever value the new
            ' action starts with.
            If IsDate Then Action.FieldType = ExtractFieldType.TypeDate
            If IsBoolean Then Action.FieldType = ExtractFieldType.TypeBoolean
            Return Action
        Catch
            ' The bare Catch hides the cause; callers receive Nothing instead of an exception.
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Sample user document shown as the helper on the first action of the Users branch; its keys
    ''' are a subset of DefaultSelectFields, so some selected fields have no sample value.
    ''' </summary>
    Private ReadOnly Property SampleUserJson As String
        Get
            ' Built line by line with vbCrLf breaks and vbTab indentation; the whitespace is only
            ' for display, since JSON ignores it between tokens. This sample ends at the closing
            ' brace with no trailing line break.
            Return "{" & vbCrLf &
            vbTab & """businessPhones"": [" & vbCrLf &
            vbTab & vbTab & """+1 425 555 0109""" & vbCrLf &
            vbTab & "]," & vbCrLf &
            vbTab & """displayName"": ""Adele Vance""," & vbCrLf &
            vbTab & """givenName"": ""Adele""," & vbCrLf &
            vbTab & """jobTitle"": ""Retail Manager""," & vbCrLf &
            vbTab & """mail"": ""AdeleV@contoso.onmicrosoft.com""," & vbCrLf &
            vbTab & """mobilePhone"": ""+1 425 555 0109""," & vbCrLf &
            vbTab & """officeLocation"": ""18/2111""," & vbCrLf &
            vbTab & """preferredLanguage"": ""en-US""," & vbCrLf &
            vbTab & """surname"": ""Vance""," & vbCrLf &
            vbTab & """userPrincipalName"": ""AdeleV@contoso.onmicrosoft.com""," & vbCrLf &
            vbTab & """id"": ""87d349ed-44d7-43e1-9a83-5f2406dee5bd""" & vbCrLf &
            "}"
        End Get
    End Property

    ''' <summary>
    ''' Sample organization contact used as the helper for the contacts branch; its addresses array
    ''' has one element and its phones array three, matching the paths that read addresses[0] and
    ''' the whole phones array.
    ''' </summary>
    Private ReadOnly Property SampleContactJson As String
        Get
            ' Unlike the user and event samples, this string ends with a trailing vbCrLf after the
            ' closing brace.
            Return "{" & vbCrLf &
                   vbTab & """@odata.context"": ""https://graph.microsoft.com/v1.0/$metadata#contacts/$entity""," & vbCrLf &
                   vbTab & """id"": ""25caf6a2-d5cb-470d-8940-20ba795ef62d""," & vbCrLf &
                   vbTab & """companyName"": ""Adatum Corporation""," & vbCrLf &
                   vbTab & """department"": null," & vbCrLf &
                   vbTab & """displayName"": ""Adele Vance""," & vbCrLf &
                   vbTab & """givenName"": ""Adele""," & vbCrLf &
                   vbTab & """imAddresses"": [" & vbCrLf &
                   vbTab & "]," & vbCrLf &
                   vbTab & """jobTitle"": ""Engagement manager""," & vbCrLf &
                   vbTab & """mail"": ""AdeleVance@adatum.com""," & vbCrLf &
                   vbTab & """mailNickname"": ""AdeleVance""," & vbCrLf &
                   vbTab & """surname"": ""Vance""," & vbCrLf &
                   vbTab & """addresses"": [" & vbCrLf &
                   vbTab & vbTab & "{" & vbCrLf &
                   vbTab & vbTab & vbTab & """city"": null," & vbCrLf &
                   vbTab & vbTab & vbTab & """countryOrRegion"": ""United States""," & vbCrLf &
                   vbTab & vbTab & vbTab & """officeLocation"": null," & vbCrLf &
                   vbTab & vbTab & vbTab & """postalCode"": null," & vbCrLf &
                   vbTab & vbTab & vbTab & """state"": null," & vbCrLf &
                   vbTab & vbTab & vbTab & """street"": null" & vbCrLf &
                   vbTab & vbTab & "}" & vbCrLf &
                   vbTab & "]," & vbCrLf &
                   vbTab & """phones"": [" & vbCrLf &
                   vbTab & vbTab & "{" & vbCrLf &
                   vbTab & vbTab & vbTab & """number"": null," & vbCrLf &
                   vbTab & vbTab & vbTab & """type"": ""businessFax""" & vbCrLf &
                   vbTab & vbTab & "}," & vbCrLf &
                   vbTab & vbTab & "{" & vbCrLf &
                   vbTab & vbTab & vbTab & """number"": null," & vbCrLf &
                   vbTab & vbTab & vbTab & """type"": ""mobile""" & vbCrLf &
                   vbTab & vbTab & "}," & vbCrLf &
                   vbTab & vbTab & "{" & vbCrLf &
                   vbTab & vbTab & vbTab & """number"": null," & vbCrLf &
                   vbTab & vbTab & vbTab & """type"": ""business""" & vbCrLf &
                   vbTab & vbTab & "}" & vbCrLf &
                   vbTab & "]" & vbCrLf &
                   "}" & vbCrLf
        End Get
    End Property

    ''' <summary>
    ''' Sample calendar event used as the helper for the events branch; it holds every key the
    ''' events branch reads, including nested start, end, location, attendees and organizer objects.
    ''' </summary>
    Private ReadOnly Property SampleEventJson As String
        Get
            Return "{" & vbCrLf &
                   vbTab & """@odata.etag"": ""WZlnW4RIAV06KYYwlrfNZvQAAKGWwbw=""," & vbCrLf &
                   vbTab & """id"": ""AAMkAGIAAAoZDOFAAA=""," & vbCrLf &
                   vbTab & """subject"": ""Orientation""," & vbCrLf &
                   vbTab & """bodyPreview"": ""Dana, this Is the time you selected for our orientation. Please bring the notes I sent you.""," & vbCrLf &
                   vbTab & """body"": {" & vbCrLf &
                   vbTab & vbTab & """contentType"": ""html""," & vbCrLf &
                   vbTab & vbTab & """content"": ""<html><head></head><body><p>Dana, this Is the time you selected for our orientation. Please bring the notes I sent you.</p></body></html>""" & vbCrLf &
                   vbTab & "}," & vbCrLf &
                   "    ""categories"": [" & vbCrLf &
                   "        ""Meeting""" & vbCrLf &
                   "    ]," & vbCrLf &
                   vbTab & """start"": {" & vbCrLf &
                   vbTab & vbTab & """dateTime"": ""2017-04-21T10:00:00.0000000""," & vbCrLf &
                   vbTab & vbTab & """timeZone"": ""Pacific Standard Time""" & vbCrLf &
                   vbTab & "}," & vbCrLf &
                   vbTab & """end"": {" & vbCrLf &
                   vbTab & vbTab & """dateTime"": ""2017-04-21T12:00:00.0000000""," & vbCrLf &
                   vbTab & vbTab & """timeZone"": ""Pacific Standard Time""" & vbCrLf &
                   vbTab & "}," & vbCrLf &
                   vbTab & """location"": {" & vbCrLf &
                   vbTab & vbTab & """displayName"": ""Assembly Hall""," & vbCrLf &
                   vbTab & vbTab & """locationType"": ""default""," & vbCrLf &
                   vbTab & vbTab & """uniqueId"": ""Assembly Hall""," & vbCrLf &
                   vbTab & vbTab & """uniqueIdType"": ""private""" & vbCrLf &
                   vbTab & "}," & vbCrLf &
                   vbTab & """locations"": [" & vbCrLf &
                   vbTab & vbTab & "{" & vbCrLf &
                   vbTab & vbTab & vbTab & """displayName"": ""Assembly Hall""," & vbCrLf &
                   vbTab & vbTab & vbTab & """locationType"": ""default""," & vbCrLf &
                   vbTab & vbTab & vbTab & """uniqueIdType"": ""unknown""" & vbCrLf &
                   vbTab & vbTab & "}" & vbCrLf &
                   vbTab & "]," & vbCrLf &
                   vbTab & """attendees"": [" & vbCrLf &
                   vbTab & vbTab & "{" & vbCrLf &
                   vbTab & vbTab & vbTab & """type"": ""required""," & vbCrLf &
                   vbTab & vbTab & vbTab & """status"": {" & vbCrLf &
                   vbTab & vbTab & vbTab & vbTab & """response"": ""none""," & vbCrLf &
                   vbTab & vbTab & vbTab & vbTab & """time"": ""0001-01-01T00:00:00Z""" & vbCrLf &
                   vbTab & vbTab & vbTab & "}," & vbCrLf &
                   vbTab & vbTab & vbTab & """emailAddress"": {" & vbCrLf &
                   vbTab & vbTab & vbTab & vbTab & """name"": ""Samantha Booth""," & vbCrLf &
                   vbTab & vbTab & vbTab & vbTab & """address"": ""samanthab@a830edad905084922E17020313.onmicrosoft.com""" & vbCrLf &
                   vbTab & vbTab & vbTab & "}" & vbCrLf &
                   vbTab & vbTab & "}," & vbCrLf &
                   vbTab & vbTab & "{" & vbCrLf &
                   vbTab & vbTab & vbTab & """type"": ""required""," & vbCrLf &
                   vbTab & vbTab & vbTab & """status"": {" & vbCrLf &
                   vbTab & vbTab & vbTab & vbTab & """response"": ""none""," & vbCrLf &
                   vbTab & vbTab & vbTab & vbTab & """time"": ""0001-01-01T00:00:00Z""" & vbCrLf &
                   vbTab & vbTab & vbTab & "}," & vbCrLf &
                   vbTab & vbTab & vbTab & """emailAddress"": {" & vbCrLf &
                   vbTab & vbTab & vbTab & vbTab & """name"": ""Dana Swope""," & vbCrLf &
                   vbTab & vbTab & vbTab & vbTab & """address"": ""danas@a830edad905084922E17020313.onmicrosoft.com""" & vbCrLf &
                   vbTab & vbTab & vbTab & "}" & vbCrLf &
                   vbTab & vbTab & "}" & vbCrLf &
                   vbTab & "]," & vbCrLf &
                   vbTab & """organizer"": {" & vbCrLf &
                   vbTab & vbTab & """emailAddress"": {" & vbCrLf &
                   vbTab & vbTab & vbTab & """name"": ""Samantha Booth""," & vbCrLf &
                   vbTab & vbTab & vbTab & """address"": ""samanthab@a830edad905084922E17020313.onmicrosoft.com""" & vbCrLf &
                   vbTab & vbTab & "}" & vbCrLf &
                   vbTab & "}" & vbCrLf &
                   "}"
        End Get
    End Property

    ''' <summary>
    ''' Sample channel message used as the helper for the chat messages branch; the from object
    ''' nests a user object, which is what the from.user.displayName path reads.
    ''' </summary>
    Private ReadOnly Property SampleTeamsJson As String
        Get
            ' Several keys here are null, such as subject, summary and deletedDateTime, so the
            ' helper shows that those extract actions may yield no value; the string ends with a
            ' trailing vbCrLf.
            Return "{" & vbCrLf &
                   vbTab & """@odata.type"": ""#microsoft.graph.chatMessage""," & vbCrLf &
                   vbTab & """replyToId"": null," & vbCrLf &
                   vbTab & """etag"": ""1606515483514""," & vbCrLf &
                   vbTab & """messageType"": ""message""," & vbCrLf &
                   vbTab & """createdDateTime"": ""2020-11-27T22:18:03.514Z""," & vbCrLf &
                   vbTab & """lastModifiedDateTime"": ""2020-11-27T22:18:03.514Z""," & vbCrLf &
                   vbTab & """lastEditedDateTime"": null," & vbCrLf &
                   vbTab & """deletedDateTime"": null," & vbCrLf &
                   vbTab & """subject"": null," & vbCrLf &
                   vbTab & """summary"": null," & vbCrLf &
                   vbTab & """chatId"": null," & vbCrLf &
                   vbTab & """importance"": ""normal""," & vbCrLf &
                   vbTab & """locale"": ""en-us""," & vbCrLf &
                   vbTab & """webUrl"": """"," & vbCrLf &
                   vbTab & """policyViolation"": null," & vbCrLf &
                   vbTab & """eventDetail"": null," & vbCrLf &
                   vbTab & """id"": ""1606515483514""," & vbCrLf &
                   vbTab & """from"": {" & vbCrLf &
                   vbTab & vbTab & """application"": null," & vbCrLf &
                   vbTab & vbTab & """device"": null," & vbCrLf &
                   vbTab & vbTab & """conversation"": null," & vbCrLf &
                   vbTab & vbTab & """user"": {" & vbCrLf &
                   vbTab & vbTab & vbTab & """id"": ""8ea0e38b-efb3-4757-924a-5f94061cf8c2""," & vbCrLf &
                   vbTab & vbTab & vbTab & """displayName"": ""Robin Kline""," & vbCrLf &
                   vbTab & vbTab & vbTab & """userIdentityType"": ""aadUser""" & vbCrLf &
                   vbTab & vbTab & "}" & vbCrLf &
                   vbTab & "}," & vbCrLf &
                   vbTab & """body"": {" & vbCrLf &
                   vbTab & vbTab & """contentType"": ""text""," & vbCrLf &
                   vbTab & vbTab & """content"": ""Test""" & vbCrLf &
                   vbTab & "}," & vbCrLf &
                   vbTab & """channelIdentity"": {" & vbCrLf &
                   vbTab & vbTab & """teamId"": ""fbe2bf47-16c8-47cf-b4a5-4b9b187c508b""," & vbCrLf &
                   vbTab & vbTab & """channelId"": ""19:4a95f7d8db4c4e7fae857bcebe0623e6@thread.tacv2""" & vbCrLf &
                   vbTab & "}," & vbCrLf &
                   vbTab & """attachments"": [" & vbCrLf &
                   vbTab & "]," & vbCrLf &
                   vbTab & """mentions"": [" & vbCrLf &
                   vbTab & "]," & vbCrLf &
                   vbTab & """reactions"": [" & vbCrLf &
                   vbTab & "]" & vbCrLf &
                   "}" & vbCrLf
        End Get
    End Property

End Class
