' Defines a stored message source: the settings for one inbound channel that feeds messages to an
' automation, with one settings object per channel type and MessageSourceType choosing which one
' counts. Save writes it to a LiteDB collection and ToString writes it as JSON. The JsonIgnore and
' BsonIgnore attributes decide what reaches each store, so Paused, PausedForDay and ProcessInfo
' appear in JSON but not in the database. SetSolution must link the parent solution before members
' that read it give real results. Several derived values are cached in private fields and cleared
' by SetSolution or the SMTP address setter.
Imports Newtonsoft.Json
Imports LiteDB

''' <summary>
''' The constructor gives each new instance a fresh _id, and Save uses that _id to choose between
''' update and insert.
''' </summary>
Public Class clsMessageSource
    ''' <summary>
    ''' LiteDB treats _id as the document key, and Save's Update matches on it. Changing it makes
    ''' the next Save insert a new document instead of updating the old one.
    ''' </summary>
    Public Property _id As String = ""
    ''' <summary>
    ''' SetSolution copies the parent solution's _id into this field, and Save indexes the
    ''' collection on it.
    ''' </summary>
    Public Property SolutionId As String = ""
    ''' <summary>
    ''' A fixed type tag that is serialized with the object; nothing in this class reads it.
    ''' </summary>
    Public Property ClassName As String = "MessageSource"

    ''' <summary>
    ''' IsActive checks this together with the parent solution's own Enabled flag, and both status
    ''' outputs append (Disabled) when it is false.
    ''' </summary>
    Public Property Enabled As Boolean
    ''' <summary>
    ''' The constructor replaces this with a new clsSchedule, so a freshly built source starts with
    ''' a schedule object.
    ''' </summary>
    Public Property Schedule As clsSchedule
    Public Property Name As String = ""
    Public Property Details As String = ""
    Public Property CreatedDate As DateTime
    Public Property CreatedByUsername As String = ""
    Public Property LastEditedByUsername As String = ""
    Public Property LastEditedDate As DateTime
    ''' <summary>
    ''' Key into the parent solution's Automations. IsActive requires it to be non-empty, and
    ''' AutomationName resolves it to a name.
    ''' </summary>
    Public Property AutomationId As String = ""
    Public Property ToRemove As Boolean

    Public Property UnzipAttachments As Boolean = False
    Public Property DropAttachments As Boolean = False
    Public Property PreserveLinks As Boolean
    Public Property AppendTextAttachmentsToBody As Boolean = False
    Public Property AppendPDFFormData As Boolean = False
    Public Property MarkAsReadType As Integer = 0
    Public Property AutoPause As Boolean = True
    Public Property AutoPauseMessageSource As Boolean = True
    Public Property SendErrorNotifications As Boolean = True
    ''' <summary>
    ''' Kept out of the database by BsonIgnore, so a source loaded from LiteDB has it at its default
    ''' False. While set, IsActive is false and the status outputs show (Paused).
    ''' </summary>
    <BsonIgnore>
    Public Property Paused As Boolean
    ''' <summary>
    ''' Also kept out of the database; nothing in this class reads it.
    ''' </summary>
    <BsonIgnore>
    Public Property PausedForDay As Boolean
    Public Property MaxMessagesPerRun As Integer
    Public Property RestrictToNodeName As String = ""
    ''' <summary>
    ''' Starts at the sentinel date set in the constructor. HasDateRestriction counts only later
    ''' dates as a restriction, and RestrictAfter uses this value only when RestrictLastDays is not
    ''' positive.
    ''' </summary>
    Public Property RestrictToAfterDate As DateTime
    ''' <summary>
    ''' When positive, this replaces RestrictToAfterDate with a rolling window of that many days
    ''' back from the current time.
    ''' </summary>
    Public Property RestrictLastDays As Integer
    ''' <summary>
    ''' Comma- or semicolon-separated sender patterns for IsMessageRestricted. Both sides are
    ''' lowercased and then compared with the VB Like operator.
    ''' </summary>
    Public Property RestrictToFromAddress As String = ""


    ''' <summary>
    ''' Picks which of the per-type settings objects below is meaningful. The others may be Nothing,
    ''' so the describing members check for Nothing before reading them.
    ''' </summary>
    Public Property MessageSourceType As MessageSourceType
    Public Property IMAP As clsMessageSourceTypeImap
    Public Property EWS As clsMessageSourceTypeEws
    Public Property Office365 As clsMessageSourceTypeOffice365
    Public Property Gmail As clsMessageSourceTypeGmail
    Public Property FilePickup As clsMessageSourceTypeFilePickup
    Public Property DBPull As clsMessageSourceTypeDBPull
    Public Property MongoDB As clsMessageSourceTypeMongo
    Public Property Azure As clsMessageSourceTypeAzure
    Public Property POP3 As clsMessageSourceTypePop3
    Public Property Twilio As clsMessageSourceTypeTwilio
    Public Property Http As clsMessageSourceTypeHttp
    Public Property StaticScheduled As clsMessageSourceTypeStatic
    Public Property WebForm As clsMessageSourceTypeWebForm
    Public Property WebChat As clsMessageSourceTypeWebChat
    Public Property Teams As clsMessageSourceTypeTeams
    Public Property Twitter As clsMessageSourceTypeTwitter
    Public Property GraphDelta As clsMessageSourceTypeGraphDelta
    Public Property WebHookTemplateId As String = ""

    ''' <summary>
    ''' When set, APIEnabled returns False whatever IsActive says, and GatewayNeedsMessageSource
    ''' returns True.
    ''' </summary>
    Public Property APIDisabled As Boolean
    ''' <summary>
    ''' Reading APIProperties sets this as a side effect. It has no ignore attribute, so it persists
    ''' through Save and keeps GatewayNeedsMessageSource True after that.
    ''' </summary>
    Public Property APIPropertiesUsed As Boolean
    Public Property APIAllowedOrigins As String = ""
    ''' <summary>
    ''' APIAllowedMethodsString and APIMethodAllowed decode this as follows: 1 allows only POST, 2
    ''' allows only GET, and any other value allows both.
    ''' </summary>
    Public Property APIAllowedMethods As Integer
    Public Property APIAuthType As Integer
    Public Property APIAuthKey As String = ""
    Public Property APIAuthValue As String = ""
    Public Property APIFriendlyPath As String = ""
    Public Property APIFormFriendlyPath As String = ""
    Public Property APIRejectBlankOrigin As Boolean
    ''' <summary>
    ''' Per-run counters read by the status outputs. BsonIgnore keeps them out of the database, but
    ''' they still appear in the JSON from ToString.
    ''' </summary>
    <BsonIgnore>
    Public Property ProcessInfo As clsMessageSourceProcessInfo

    ''' <summary>
    ''' Excluded from both JSON and the database, so it exists only on the in-memory instance;
    ''' nothing in this class sets or reads it.
    ''' </summary>
    <JsonIgnore>
    <BsonIgnore>
    Public Property IsNew As Boolean

    ''' <summary>
    ''' Excluded from both stores like IsNew; nothing in this class sets or reads it.
    ''' </summary>
    <JsonIgnore>
    <BsonIgnore>
    Public Property LastNotification As DateTime


    ''' <summary>
    ''' Parent Solution, linked by pointer
    ''' </summary>
    Private ThisSolution As clsSolution

    Private objFieldReplace As clsFieldReplacements
    ''' <summary>
    ''' Filled once by the constructor and handed out by MessageSourceTypesList and
    ''' MessageSourceTypeSelected. ReadOnly fixes only the reference, so callers holding the list
    ''' can still change its contents.
    ''' </summary>
    Private ReadOnly lstMessageSourceTypes As List(Of clsMessageSourceType)

    ''' <summary>
    ''' Stamps a new unique id, creation and edit times and the current user, then builds the
    ''' catalogue of selectable source types.
    ''' </summary>
    Public Sub New()
        ' On Error Resume Next skips any failing statement and carries on. A failure in one step
        ' therefore leaves that member at its default instead of aborting construction.
        On Error Resume Next
        ' A fresh _id matches no stored document, so the first Save falls through from Update to
        ' Insert.
        _id = UniqueKey
        CreatedDate = Now
        CreatedByUsername = CurrentUserName
        LastEditedDate = Now
        Schedule = New clsSchedule
        lstMessageSourceTypes = New List(Of clsMessageSourceType)
        ProcessInfo = New clsMessageSourceProcessInfo
        ' HasDateRestriction compares against this same sentinel, so a new source has no date
        ' restriction until a later date or a day count is set.
        RestrictToAfterDate = New DateTime(2000, 1, 1)
        ' Walks every index below the number of enum names and treats each index as an enum value.
        ' The list matches the enum only when its values run from zero without gaps. Name,
        ' description and icon come from the three lookup properties below.
        For I As Integer = 0 To MessageSourceTypeCount - 1
            Dim ThisMessageSource As New clsMessageSourceType
            ThisMessageSource.Number = I
            ThisMessageSource.Name = MessageSourceTypeText(I)
            ThisMessageSource.Description = MessageSourceTypeDescription(I)
            ThisMessageSource.Icon = MessageSourceTypeFontAwesomIcon(I)
            ' One enum value is left out of the catalogue. MessageSourceTypeSelected therefore
            ' returns Nothing for a source of that type, although the text, description and icon
            ' lookups still handle it.
            If ThisMessageSource.Number <> MessageSourceType.SourceTypeXero Then lstMessageSourceTypes.Add(ThisMessageSource)
        Next
    End Sub

    ''' <summary>
    ''' Empties only the web form's survey field list and leaves every other per-type setting alone.
    ''' It does nothing when WebForm is Nothing.
    ''' </summary>
    Public Sub ClearListsForReload()
        If WebForm IsNot Nothing Then WebForm.SurveyFields.Clear()
    End Sub
    ''' <summary>
    ''' Links the parent solution and keeps SolutionId in step with it. Call it before members that
    ''' read ThisSolution or Solution, and again whenever the parent changes.
    ''' </summary>
    Public Sub SetSolution(ForOrg As clsSolution)
        ThisSolution = ForOrg
        SolutionId = ThisSolution._id
        ' Resets both lazily built caches, so IsMessageRestricted and BotEmailAddress rebuild them
        ' on next use. The bot address draws on the newly linked solution's contact email.
        lstFromAddressRestrictions = Nothing
        strBotEmail = ""
    End Sub

    <JsonIgnore>
    <BsonIgnore>
    Public Property MessageSourceTypeSelected() As ThinkAutomationCoreClasses.ThinkAutomation.clsMessageSourceType
        Get
            ' Searches the catalogue one entry at a time for the entry whose Number equals the
            ' current type, and returns Nothing when none matches. The setter stores only
            ' Value.Number, so it needs a non-Nothing value.
            For Each ThisMessageSource As clsMessageSourceType In lstMessageSourceTypes
                If ThisMessageSource.Number = MessageSourceType Then Return ThisMessageSource
            Next
            Return Nothing
        End Get
        Set(ByVal Value As ThinkAutomationCoreClasses.ThinkAutomation.clsMessageSourceType)
            MessageSourceType = Value.Number
        End Set
    End Property

    <JsonIgnore>
    <BsonIgnore>
    Public ReadOnly Property MessageSourceTypeShortText As String
        Get
            ' Groups types under a short label, with every email-like type mapped to Email. Any
            ' type not listed, for example SourceTypeMongo, falls to the default API label.
            Select Case MessageSourceType
                Case MessageSourceType.SourceTypeEmailImap, MessageSourceType.SourceTypeEmailPop3, MessageSourceType.SourceTypeEmailExchange, MessageSourceType.SourceTypeEmailOffice365, MessageSourceType.SourceTypeSendGrid, MessageSourceType.SourceTypeGmail, MessageSourceType.SourceTypeSMTP
                    Return "Email"
                Case MessageSourceType.SourceTypeHttp
                    Return "Http"
                Case MessageSourceType.SourceTypeAzureQueue
                    Return "Azure"
                Case MessageSourceType.SourceTypeDatabasePull
                    Return "Database"
                Case MessageSourceType.SourceTypeFilePickup
                    Return "File"
                Case MessageSourceType.SourceTypeMicrosoftGraphDelta
                    Return "Graph"
                Case MessageSourceType.SourceTypeStaticScheduled
                    Return "Static"
                Case MessageSourceType.SourceTypeTeamsWebHook
                    Return "Teams"
                Case MessageSourceType.SourceTypeTwilio
                    Return "SMS"
                Case MessageSourceType.SourceTypeWebChat
                    Return "WebChat"
                Case MessageSourceType.SourceTypeWebForm
                    Return "WebForm"
                Case MessageSourceType.SourceTypeXero
                    Return "Xero"
                Case Else
                    Return "API"
            End Select
        End Get
    End Property


    ''' <summary>
    ''' Default property, so an instance can be indexed directly with a type number to get its
    ''' display name. It accepts any integer, not only the current type, and returns API for
    ''' anything unmatched, including numbers outside the enum.
    ''' </summary>
    <JsonIgnore>
    <BsonIgnore>
    Default Public ReadOnly Property MessageSourceTypeText(ByVal SourceType As Integer) As String
        Get
            Select Case SourceType
                Case MessageSourceType.SourceTypeAzureQueue
                    Return "Azure Queue"
                Case MessageSourceType.SourceTypeDatabasePull
                    Return "Database Query"
                Case MessageSourceType.SourceTypeMongo
                    Return "Mongo DB Query"

                Case MessageSourceType.SourceTypeEmailExchange
                    Return "Email Exchange"
                Case MessageSourceType.SourceTypeEmailImap
                    Return "Email IMAP"
                Case MessageSourceType.SourceTypeEmailOffice365
                    Return "Office 365"
                Case MessageSourceType.SourceTypeEmailPop3
                    Return "Email POP3"
                Case MessageSourceType.SourceTypeFilePickup
                    Return "File Pickup"
                Case MessageSourceType.SourceTypeSendGrid
                    Return "SendGrid"
                Case MessageSourceType.SourceTypeTwilio
                    Return "Twilio"
                Case MessageSourceType.SourceTypeXero
                    Return "Xero"
                Case MessageSourceType.SourceTypeGmail
                    Return "Gmail"
                Case MessageSourceType.SourceTypeHttp
                    Return "Http Get"
                Case MessageSourceType.SourceTypeStaticScheduled
                    Return "Static Scheduled"
                Case MessageSourceType.SourceTypeWebForm
                    Return "Web Form"
                Case MessageSourceType.SourceTypeWebChat
                    Return "Web Chat"
                Case MessageSourceType.SourceTypeTeamsWebHook
                    Return "Microsoft Teams"
                Case MessageSourceType.SourceTypeSMTP
                    Return "SMTP"
                Case MessageSourceType.SourceTypeTwitter
                    Return "Twitter"
                Case MessageSourceType.SourceTypeMicrosoftGraphDelta
                    Return "Microsoft Graph Change"
                Case Else
                    Return "API"
            End Select
        End Get
    End Property
    ''' <summary>
    ''' Maps type numbers to one-line descriptions the same way as the text lookup, with unmatched
    ''' numbers getting the generic API description. The constructor uses it to fill the catalogue.
    ''' </summary>
    Public ReadOnly Property MessageSourceTypeDescription(ByVal SourceType As Integer) As String
        Get
            Select Case SourceType
                Case MessageSourceType.SourceTypeAzureQueue
                    Return "Reads new items from an Azure Queue."
                Case MessageSourceType.SourceTypeDatabasePull
                    Return "Reads new or updated records from a SQL database query."
                Case MessageSourceType.SourceTypeMongo
                    Return "Reads documents from a MongoDB query."

                Case MessageSourceType.SourceTypeEmailExchange
                    Return "Syncs new email items from a Microsoft Exchange account."
                Case MessageSourceType.SourceTypeEmailImap
                    Return "Reads new email items from any IMAP source."
                Case MessageSourceType.SourceTypeEmailOffice365
                    Return "Syncs email items from a Microsoft Office 365 account."
                Case MessageSourceType.SourceTypeEmailPop3
                    Return "Reads new email items from any POP3 source."
                Case MessageSourceType.SourceTypeFilePickup
                    Return "Reads new or updated files from any local folder."
                Case MessageSourceType.SourceTypeSendGrid
                    Return "Receives new emails received from SendGrid."
                Case MessageSourceType.SourceTypeTwilio
                    Return "Receives new inbound SMS messages from Twilio."
                Case MessageSourceType.SourceTypeXero
                    Return "Monitor changes in Xero Accounts."
                Case MessageSourceType.SourceTypeGmail
                    Return "Syncs email items from a Gmail account"
                Case MessageSourceType.SourceTypeHttp
                    Return "Monitors a HTTP source for changes."
                Case MessageSourceType.SourceTypeStaticScheduled
                    Return "Executes An Automation On A Predefined Scheduled."
                Case MessageSourceType.SourceTypeWebForm
                    Return "A public web form."
                Case MessageSourceType.SourceTypeWebChat
                    Return "A public web chat form."
                Case MessageSourceType.SourceTypeTeamsWebHook
                    Return "Receives messages from a Microsoft Teams webhook."
                Case MessageSourceType.SourceTypeSMTP
                    Return "Receives email via the local ThinkAutomation SMTP Server."
                Case MessageSourceType.SourceTypeTwitter
                    Return "Reads new tweets from a Twitter feed."
                Case MessageSourceType.SourceTypeMicrosoftGraphDelta
                    Return "Reads changes to Microsoft Graph Items."
                Case Else
                    Return "No specific source. Messages can be added via the ThinkAutomation API."
            End Select
        End Get
    End Property
    ''' <summary>
    ''' Returns an icon key for each type number, with Solid_User for unmatched numbers. Several
    ''' types share a key; for example, three types return Brands_Microsoft.
    ''' </summary>
    Public ReadOnly Property MessageSourceTypeFontAwesomIcon(ByVal SourceType As Integer) As String
        Get
            Select Case SourceType
                Case MessageSourceType.SourceTypeAzureQueue
                    Return "Brands_Microsoft"
                Case MessageSourceType.SourceTypeDatabasePull
                    Return "Solid_Database"
                Case MessageSourceType.SourceTypeMongo
                    Return "Solid_Table"

                Case MessageSourceType.SourceTypeEmailExchange
                    Return "Solid_Inbox"
                Case MessageSourceType.SourceTypeEmailImap
                    Return "Solid_MailBulk"
                Case MessageSourceType.SourceTypeEmailOffice365
                    Return "Solid_Inbox"
                Case MessageSourceType.SourceTypeEmailPop3
                    Return "Solid_MailBulk"
                Case MessageSourceType.SourceTypeFilePickup
                    Return "Solid_FolderOpen"
                Case MessageSourceType.SourceTypeSendGrid
                    Return "Solid_At"
                Case MessageSourceType.SourceTypeTwilio
                    Return "Solid_CommentDots"
                Case MessageSourceType.SourceTypeXero
                    Return "Solid_FileInvoice"
                Case MessageSourceType.SourceTypeGmail
                    Return "Brands_Google"
                Case MessageSourceType.SourceTypeHttp
                    Return "Solid_Code"
                Case MessageSourceType.SourceTypeStaticScheduled
                    Return "Solid_Clock"
                Case MessageSourceType.SourceTypeWebForm
                    Return "Solid_UserShield"
                Case MessageSourceType.SourceTypeWebChat
                    Return "Solid_Comment"
                Case MessageSourceType.SourceTypeTeamsWebHook
                    Return "Brands_Microsoft"
                Case MessageSourceType.SourceTypeSMTP
                    Return "Solid_Server"
                Case MessageSourceType.SourceTypeTwitter
                    Return "Brands_Twitter"
                Case MessageSourceType.SourceTypeMicrosoftGraphDelta
                    Return "Brands_Microsoft"
                Case Else
                    Return "Solid_User"
            End Select
        End Get
    End Property

    <JsonIgnore>
    <BsonIgnore>
    Public ReadOnly Property MessageSourceTypeUsesOAuth As Boolean
        Get
            ' True only for the three types whose settings carry a Token. MessageSourceDescription
            ' reads the display name from that token for two of them and the user name for the
            ' third.
            Select Case MessageSourceType
                Case MessageSourceType.SourceTypeEmailOffice365, MessageSourceType.SourceTypeGmail, MessageSourceType.SourceTypeMicrosoftGraphDelta
                    Return True
                Case Else
                    Return False
            End Select
        End Get
    End Property
    <JsonIgnore>
    <BsonIgnore>
    Public ReadOnly Property MessageSourceTypesList() As List(Of clsMessageSourceType)
        Get
            ' Returns the list built by the constructor itself, not a copy. Changes a caller makes
            ' are therefore seen by MessageSourceTypeSelected.
            Try
                Return lstMessageSourceTypes
            Catch ex As Exception
                Return Nothing
            End Try
        End Get
    End Property

    <JsonIgnore>
    <BsonIgnore>
    Public ReadOnly Property MessageSourceTypeCount() As Integer
        Get
            ' Counts the enum's names by reflection on every call; the constructor reads it once
            ' to bound its loop.
            Dim ThisEnum As Array = System.Enum.GetNames(GetType(MessageSourceType))
            Return ThisEnum.Length
        End Get
    End Property


    ''' <summary>
    ''' Displays Message source name and other connection information, e.g. email address or database table name
    ''' </summary>
    <JsonIgnore>
    <BsonIgnore>
    Public ReadOnly Property MessageSourceDescription() As String
        Get
            ' Builds a display string of Result followed by Undertext in parentheses, taking both
            ' from the current type's settings object. For example, an IMAP source with server S
            ' and account A gives "S (A)", while an Http source gives just its Url. Types without
            ' a case, or with a Nothing settings object, give an empty string.
            Try
                Dim Result As String = ""
                Dim Undertext As String = ""

                Select Case Me.MessageSourceType
                    Case MessageSourceType.SourceTypeAzureQueue
                        If Azure IsNot Nothing Then
                            Result = Azure.QueueAccount
                            Undertext = Azure.QueueName
                        End If
                    Case MessageSourceType.SourceTypeDatabasePull
                        If DBPull IsNot Nothing Then
                            If DBPull.Connection IsNot Nothing Then
                                ' Shows the connection string with its password masked, and only
                                ' when a connection object exists; the table name is still shown
                                ' without one.
                                Undertext = DBPull.Connection.ConnectionString.ConnectionStringPasswordMasked
                            End If
                            Result = DBPull.SQL.SqlTableNameFromSelect
                        End If
                    Case MessageSourceType.SourceTypeMongo
                        If MongoDB IsNot Nothing Then
                            Undertext = MongoDB.Connection.ConnectionStringMongoDBPasswordMasked
                            Result = MongoDB.Collection
                        End If
                    Case MessageSourceType.SourceTypeEmailExchange
                        If EWS IsNot Nothing Then
                            Undertext = EWS.Url
                            ' When another mailbox is configured, the description shows that
                            ' mailbox reached through the login user instead of the login user
                            ' alone.
                            If EWS.OtherMailbox.Length > 0 Then
                                Result = $"{EWS.OtherMailbox} Via {EWS.Username}"
                            Else
                                Result = EWS.Username
                            End If
                        End If
                    Case MessageSourceType.SourceTypeEmailImap
                        If IMAP IsNot Nothing Then
                            Result = IMAP.Server
                            Undertext = IMAP.Account
                        End If
                    Case MessageSourceType.SourceTypeEmailPop3
                        If POP3 IsNot Nothing Then
                            Result = POP3.Server
                            Undertext = POP3.UserName
                        End If
                    Case MessageSourceType.SourceTypeFilePickup
                        If FilePickup IsNot Nothing Then
                            Result = FilePickup.Folder
                            Undertext = FilePickup.Mask
                        End If
                    Case MessageSourceType.SourceTypeEmailOffice365
                        If Office365 IsNot Nothing Then
                            If Office365.Token IsNot Nothing Then Result = Office365.Token.user_displayName
                            If Not String.IsNullOrEmpty(Office365.ForSharedUserName) Then
                                Undertext = $"{Office365.ForSharedUserName} {Office365.MailFolder}"
                            Else
                                Undertext = Office365.MailFolder
                            End If
                        End If
                    Case MessageSourceType.SourceTypeMicrosoftGraphDelta
                        If GraphDelta IsNot Nothing Then
                            Result = GraphDelta.ResourceDescription
                            Undertext = ""
                            ' Undertext is set in up to two steps. It starts as the token's user
                            ' name. Chat-message resources then replace it with team-channel, and
                            ' mail-message resources replace it with the configured user name when
                            ' one is given. Other resource types keep the token user name.
                            If GraphDelta.Token IsNot Nothing Then
                                Undertext = GraphDelta.Token.user_name
                            End If
                            Select Case GraphDelta.ResourceType
                                Case GraphDeltaResource.ChatMessages
                                    Undertext = $"{GraphDelta.TeamName}-{GraphDelta.ChannelName}"
                                Case Else
                                    If Not String.IsNullOrEmpty(GraphDelta.UserName) Then
                                        Select Case GraphDelta.ResourceType
                                            Case GraphDeltaResource.Messages
                                                Undertext = GraphDelta.UserName
                                        End Select
                                    End If
                            End Select
                        End If
                    Case MessageSourceType.SourceTypeGmail
                        If Gmail IsNot Nothing Then
                            If Gmail.Token IsNot Nothing Then Result = Gmail.Token.user_displayName
                            Undertext = Gmail.Folder
                        End If
                    Case MessageSourceType.SourceTypeHttp
                        If Http IsNot Nothing Then
                            Result = Http.Url
                        End If
                    Case MessageSourceType.SourceTypeWebForm
                        If WebForm IsNot Nothing Then
                            Result = WebForm.Title
                        End If
                    Case MessageSourceType.SourceTypeWebChat
                        If WebChat IsNot Nothing Then
                            Result = WebChat.BotName
                        End If
                    Case MessageSourceType.SourceTypeTeamsWebHook
                        If Teams IsNot Nothing Then Result = Teams.Name
                    Case MessageSourceType.SourceTypeTwitter
                        If Twitter IsNot Nothing Then
                            ' Feed types outside 0 to 2 leave both parts empty, so the description
                            ' comes back empty.
                            Select Case Twitter.FeedType
                                Case 0 'User Timeline
                                    Undertext = Twitter.UserName
                                    Result = "Timeline"
                                Case 1 'Mentions
                                    Undertext = Twitter.UserName
                                    Result = "Mentions"
                                Case 2 'Search
                                    Undertext = Twitter.FeedSearchTerm
                                    Result = "Search"
                            End Select
                        End If
                End Select
                ' Parentheses are added only when there is something to put in them, so Result
                ' alone is returned when Undertext is empty.
                If Not String.IsNullOrEmpty(Undertext) Then
                    Result = $"{Result} ({Undertext})"
                End If
                Return Result
            Catch
                Return ""
            End Try
        End Get
    End Property


    ''' <summary>
    ''' Used for simple displays only and should not be used n code
    ''' </summary>
    <JsonIgnore>
    <BsonIgnore>
    Public ReadOnly Property AutomationName As String
        Get
            Try
                ' And does not short-circuit, so both tests are always evaluated. An empty
                ' AutomationId, no linked solution, an id the solution does not resolve, or any
                ' exception all give an empty string.
                If Not String.IsNullOrEmpty(AutomationId) And ThisSolution IsNot Nothing Then
                    Dim ThisAutomation As clsAutomation = ThisSolution.Automations(AutomationId)
                    If ThisAutomation IsNot Nothing Then
                        Return ThisAutomation.Name
                    End If
                End If
                Return ""
            Catch
                Return ""
            End Try
        End Get
    End Property
    ''' <summary>
    ''' TR HTML output for status screens
    ''' </summary>
    <JsonIgnore>
    <BsonIgnore>
    Public ReadOnly Property StatusTableRow As String
        Get
            ' Writes one HTML table row with eight cells: solution name, source name with paused
            ' and disabled markers, type text, automation name, messages today, formatted bytes
            ' received, error count and last error. Text cells are HTML-encoded and numeric cells
            ' are written as they are. With no linked solution the first cell throws, and the
            ' whole row comes back empty.
            Try
                Dim StringOutput As New Text.StringBuilder
                StringOutput.AppendLine("  <tr>")
                ' IIf evaluates both branch values before choosing. That makes no difference here
                ' because both branches are constant strings.
                StringOutput.AppendLine(String.Format("   <td>{0}{1}</td>", ThisSolution.Name.HTMLEncode, IIf(Not ThisSolution.Enabled, " (Disabled)", "")))
                StringOutput.AppendLine(String.Format("   <td>{0}{1}{2}</td>", Name.HTMLEncode, IIf(Paused, " (Paused)", ""), IIf(Not Enabled, " (Disabled)", "")))
                StringOutput.AppendLine(String.Format("   <td>{0}</td>", MessageSourceTypeText(MessageSourceType).HTMLEncode))
                StringOutput.AppendLine(String.Format("   <td>{0}</td>", AutomationName.HTMLEncode))
                StringOutput.AppendLine(String.Format("   <td>{0}</td>", ProcessInfo.MessagesToday))
                StringOutput.AppendLine(String.Format("   <td>{0}</td>", ProcessInfo.BytesReceived.FormatFileSize))
                StringOutput.AppendLine(String.Format("   <td>{0}</td>", ProcessInfo.ErrorsCount))
                StringOutput.AppendLine(String.Format("   <td>{0}</td>", ProcessInfo.LastError.HTMLEncode))
                StringOutput.AppendLine("  </tr>")
                Return StringOutput.ToString
            Catch
                Return ""
            End Try
        End Get
    End Property
    <JsonIgnore>
    <BsonIgnore>
    Public ReadOnly Property StatusTableMarkdown As String
        Get
            ' Has the same columns as StatusTableRow minus the solution name, written as one
            ' Markdown table line with a leading pipe per cell and a closing pipe. Values are not
            ' HTML-encoded, and any exception returns an empty string.
            Try
                Dim StringOutput As New Text.StringBuilder
                StringOutput.Append(String.Format("| {0}{1}{2} ", Name, IIf(Paused, " (Paused)", ""), IIf(Not Enabled, " (Disabled)", "")))
                StringOutput.Append(String.Format("| {0} ", MessageSourceTypeText(MessageSourceType)))
                StringOutput.Append(String.Format("| {0} ", AutomationName))
                StringOutput.Append(String.Format("| {0} ", ProcessInfo.MessagesToday))
                StringOutput.Append(String.Format("| {0} ", ProcessInfo.BytesReceived.FormatFileSize))
                StringOutput.Append(String.Format("| {0} ", ProcessInfo.ErrorsCount))
                StringOutput.Append(String.Format("| {0} ", ProcessInfo.LastError))
                StringOutput.Append(" |")
                Return StringOutput.ToString
            Catch
                Return ""
            End Try
        End Get
    End Property

    <JsonIgnore>
    <BsonIgnore>
    Public ReadOnly Property Solution As clsSolution
        Get
            ' The back-pointer set by SetSolution, which is Nothing until then. It is not
            ' serialized, so a loaded source must be linked again before solution-dependent
            ' members work.
            Return ThisSolution
        End Get
    End Property
    <JsonIgnore>
    <BsonIgnore>
    Public ReadOnly Property IsActive As Boolean
        Get
            Try
                If ThisSolution IsNot Nothing Then
                    ' A source is active only when all four hold: the parent solution is enabled,
                    ' this source is enabled, it is not paused, and an automation is assigned. No
                    ' linked solution, or any exception, means inactive.
                    If ThisSolution.Enabled And Enabled And Not Paused And AutomationId.Length > 0 Then Return True Else Return False
                Else
                    Return False
                End If
            Catch
                Return False
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Opens the LiteDB file for this one call, tries an update by _id and inserts when no document
    ''' matched, so one call serves both new and existing sources. Members marked BsonIgnore are not
    ''' written. It returns True on success; any exception is logged through SystemError and returns
    ''' False.
    ''' </summary>
    Public Function Save(MetaDataFile As String) As Boolean

        Try
            ' The Using block disposes the database after the write, so the file is not held open
            ' between saves.
            Using db As LiteDatabase = New LiteDatabase(MetaDataFile)
                Dim col = db.GetCollection(Of clsMessageSource)("MessageSources")
                ' Runs on every save; once the SolutionId index exists, LiteDB leaves it in place.
                col.EnsureIndex("SolutionId")
                Dim bDone As Boolean
                ' Update returns False when no document with this _id exists, which is the signal
                ' to insert instead.
                bDone = col.Update(Me)
                If Not bDone Then
                    col.Insert(Me)
                End If
                Return True
            End Using
        Catch
            SystemError("clsMessageSource.Save", "")
            Return False
        End Try


    End Function


    ''' <summary>
    ''' Replaces just the first level of Solution Constants
    ''' </summary>
    Public ReadOnly Property ReplaceSolutionConstants(ByVal data As String) As String
        Get
            ' Passes non-empty text to the parent solution's own replacement. Empty or Nothing
            ' input, no linked solution, or an exception all return the input unchanged.
            Try
                If Not String.IsNullOrEmpty(data) Then
                    If Me.Solution IsNot Nothing Then
                        Return Me.Solution.ReplaceSolutionConstants(data)
                    Else
                        Return data
                    End If
                Else
                    Return data
                End If
            Catch
                Return data
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Replaces a connection string and handles a Devart OLEDB provider
    ''' </summary>
    Public ReadOnly Property ReplaceSolutionConstantsConnectionString(ByVal data As String, ByVal DBType As DatabaseType) As String
        Get
            ' Unlike ReplaceSolutionConstants, this calls the solution constants'
            ' ReplaceFieldValues directly. Empty input or an exception returns an empty string
            ' instead of the input.
            Try
                If Not String.IsNullOrEmpty(data) Then
                    Dim Result As String
                    If Me.Solution IsNot Nothing Then
                        Result = Me.Solution.Constants.ReplaceFieldValues(data)
                    Else
                        Result = data
                    End If
                    ' The provider rewrite runs after constant replacement, so it sees the final
                    ' connection string, and it applies only to OleDB connections.
                    If DBType = DatabaseType.OleDB Then Result = Result.ConnectionStringOLEDBProviderReplaced
                    Return Result
                Else
                    Return ""
                End If
            Catch
                Return ""
            End Try
        End Get
    End Property

    ''' <summary>
    ''' All constants + full field replacments list
    ''' </summary>
    Public ReadOnly Property ConstantsNamesList(ByVal Globals As clsThinkAutomationLocalSettings, Optional ByVal IncludeFixedFields As Boolean = True, Optional ByVal AddEnclosings As Boolean = False) As List(Of String)
        Get
            ' Adds the linked solution's constant names first, trimmed, then the fixed field
            ' replacement names when IncludeFixedFields is set. Duplicates are skipped, so each
            ' name keeps its first position. With no linked solution the loop throws, the error is
            ' logged and Nothing is returned.
            Try
                Dim lstResult As New List(Of String)

                Dim strValue As String
                For Each ThisField In ThisSolution.Constants.Items
                    strValue = ThisField.Value.Name.Trim
                    If AddEnclosings Then strValue = $"{ReplaceEncloseStart}{strValue}{ReplaceEncloseEnd}"
                    ' The duplicate check runs after any enclosing is added, so a name that is
                    ' both a constant and a fixed field appears only once either way.
                    If Not lstResult.Contains(strValue) Then lstResult.Add(strValue)
                Next

                If IncludeFixedFields Then
                    For Each FixedField In FixedFieldReplacements
                        strValue = FixedField
                        If AddEnclosings Then strValue = $"{ReplaceEncloseStart}{strValue}{ReplaceEncloseEnd}"
                        If Not lstResult.Contains(strValue) Then lstResult.Add(strValue)
                    Next
                End If

                Return lstResult
            Catch
                SystemError("clsMessageSource.ConstantsNamesList")
                Return Nothing
            End Try
        End Get
    End Property

    <JsonIgnore>
    <BsonIgnore>
    Public ReadOnly Property RestrictAfter As DateTime
        Get
            ' Example: RestrictLastDays = 7 gives the current local time minus seven days,
            ' recomputed on every read. Otherwise the fixed RestrictToAfterDate is returned, even
            ' when it is still the unrestricted sentinel.
            If RestrictLastDays > 0 Then
                Return Now.AddDays(0 - RestrictLastDays)
            Else
                Return RestrictToAfterDate
            End If
        End Get
    End Property
    <JsonIgnore>
    <BsonIgnore>
    Public ReadOnly Property HasDateRestriction As Boolean
        Get
            ' True when either restriction is set: a fixed date later than the constructor's
            ' sentinel, or a positive day count. A date equal to or earlier than the sentinel
            ' counts as no restriction.
            If RestrictToAfterDate > New DateTime(2000, 1, 1) _
                    Or RestrictLastDays > 0 Then Return True Else Return False
        End Get
    End Property

    ''' <summary>
    ''' Lowercased sender patterns parsed from RestrictToFromAddress on first use in
    ''' IsMessageRestricted. The list is reused until SetSolution resets it, so a later change to
    ''' RestrictToFromAddress takes effect only after that reset.
    ''' </summary>
    Dim lstFromAddressRestrictions As List(Of String)



    ''' <summary>
    ''' Returns True when a MIME message should be skipped because it fails the sender or date
    ''' restriction, and False when it passes. No restrictions at all, MIME text that cannot be
    ''' parsed, or any exception all return False, so those messages are let through.
    ''' </summary>
    ReadOnly Property IsMessageRestricted(Mime As String) As Boolean
        Get
            Try
                If String.IsNullOrEmpty(RestrictToFromAddress) And Not HasDateRestriction Then Return False

                ' Chilkat parses the raw MIME text to give the From address and the message's
                ' local date for the two checks below.
                Dim Msg As New Chilkat.Email

                If Not Msg.SetFromMimeText(Mime) Then
                    Return False
                End If

                Dim bFrom As Boolean
                Dim bDate As Boolean

                If Not String.IsNullOrEmpty(RestrictToFromAddress) Then
                    If lstFromAddressRestrictions Is Nothing Then
                        lstFromAddressRestrictions = New List(Of String)
                        ' Commas become semicolons, so either separator works, and the whole
                        ' string is lowercased before splitting.
                        lstFromAddressRestrictions = RestrictToFromAddress.Replace(",", ";").ToLower.SplitToList(";")
                    End If
                    Dim strFrom As String = Msg.FromAddress.ToLower
                    ' Patterns are tried in order, blank entries are skipped, and matching stops
                    ' at the first hit. Like treats * and ? as wildcards: a pattern of * then @
                    ' then a domain admits every sender at that domain, while a pattern with no
                    ' wildcard must equal the whole address.
                    For Each FromSearch In lstFromAddressRestrictions
                        If FromSearch.Trim.Length > 0 Then
                            bFrom = strFrom Like FromSearch
                            If bFrom Then Exit For
                        End If
                    Next
                Else
                    ' With no sender restriction, every sender passes this check.
                    bFrom = True
                End If

                If HasDateRestriction Then
                    ' Uses greater-or-equal, so a message dated exactly at RestrictAfter still
                    ' passes.
                    If Msg.LocalDate >= RestrictAfter Then
                        bDate = True
                    Else
                        bDate = False
                    End If
                Else
                    bDate = True
                End If

                ' The message is restricted unless both checks passed. For example, a matching
                ' sender with a date before the limit is restricted.
                If bFrom And bDate Then
                    Return False
                Else
                    Return True
                End If

            Catch
                Return False
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Returns an IMAP formatted search term for date restrictions
    ''' This CAN be used as a TN_Search query
    ''' </summary>
    <JsonIgnore><BsonIgnore>
    Public ReadOnly Property IMAPSentSince As String
        Get
            ' Builds an IMAP SENTSINCE search criterion from RestrictAfter. The date format uses
            ' the invariant culture, so the month abbreviation is in English whatever the
            ' machine's locale. With no date restriction it returns an empty string, so callers
            ' can leave the criterion out.
            If HasDateRestriction Then
                Return $"SENTSINCE {RestrictAfter.ToString("dd-MMM-yyyy", System.Globalization.CultureInfo.InvariantCulture)}"
            Else
                Return ""
            End If
        End Get
    End Property

    ''' <summary>
    ''' Backing text for SMTPEmailAddresses; lstSMTPIncoming holds its parsed form for
    ''' SMTPIncomingAddresses.
    ''' </summary>
    Private strSMTPIncoming As String = ""
    Private lstSMTPIncoming As List(Of String)
    Public Property SMTPEmailAddresses As String
        Get
            Return strSMTPIncoming
        End Get
        Set(value As String)
            ' The parsed cache is dropped only when the text actually changes, so assigning the
            ' same value again keeps it.
            If value <> strSMTPIncoming Then
                strSMTPIncoming = value
                lstSMTPIncoming = Nothing
            End If
        End Set
    End Property

    ''' <summary>
    ''' Parsed list of Email Source addresses
    ''' </summary>
    <JsonIgnore>
    <BsonIgnore>
    Public ReadOnly Property SMTPIncomingAddresses As List(Of String)
        Get
            ' Parses the address text on the first read after a change. Commas and semicolons
            ' become line feeds, each entry is trimmed, and blank entries are dropped. A bare name
            ' without @ gets @ and the configured SMTP server host appended, and duplicates keep
            ' their first position. For example, "sales; sales" yields one entry for sales at that
            ' host. An exception returns Nothing.
            Try
                If lstSMTPIncoming Is Nothing Then
                    lstSMTPIncoming = New List(Of String)
                    If Not String.IsNullOrEmpty(strSMTPIncoming) Then
                        Dim lstDomain As List(Of String) = strSMTPIncoming.Replace(",", vbLf).Replace(";", vbLf).SplitToListCrLf(False)
                        For Each strItem As String In lstDomain
                            strItem = strItem.TrimBlanks
                            If strItem.Length > 0 Then
                                ' The host is read from the global local settings when the cache
                                ' is built, so a later change to that setting is not reflected
                                ' until the text changes.
                                If Not strItem.Contains("@") Then strItem &= $"@{TGlobals.LocalSettings.Settings.SMTPServerHost}"
                                If Not lstSMTPIncoming.Contains(strItem) Then lstSMTPIncoming.Add(strItem)
                            End If
                        Next
                    End If
                End If
                Return lstSMTPIncoming
            Catch
                Return Nothing
            End Try
        End Get
    End Property

    <JsonIgnore><BsonIgnore>
    Public ReadOnly Property IsWebForm As Boolean
        Get
            ' Web chat counts as a web form here too, but either type needs its settings object to
            ' be present.
            If Me.MessageSourceType = MessageSourceType.SourceTypeWebForm Then
                If WebForm IsNot Nothing Then Return True
            ElseIf Me.MessageSourceType = MessageSourceType.SourceTypeWebChat Then
                If WebChat IsNot Nothing Then Return True
            End If
            Return False
        End Get
    End Property

    <JsonIgnore><BsonIgnore>
    Public ReadOnly Property GatewayNeedsMessageSource As Boolean
        Get
            ' True when the gateway has to be given this source's settings. That is the case once
            ' APIProperties has been read, when any API setting differs from its default, or when
            ' the web form lists allowed origins. Exceptions give False.
            Try
                If APIPropertiesUsed Then Return True
                If Not String.IsNullOrEmpty(APIAllowedOrigins) _
                    Or APIDisabled _
                    Or APIAllowedMethods > 0 _
                    Or APIAuthType > 0 _
                    Or Not String.IsNullOrEmpty(APIFriendlyPath) _
                    Or Not String.IsNullOrEmpty(APIFormFriendlyPath) _
                    Or APIRejectBlankOrigin Then
                    Return True
                End If
                If WebForm IsNot Nothing Then
                    If Not String.IsNullOrEmpty(WebForm.AllowedOrigins) Then Return True
                End If
                Return False
            Catch
                Return False
            End Try
        End Get
    End Property

    <JsonIgnore><BsonIgnore>
    Public ReadOnly Property APIEnabled As Boolean
        Get
            ' The API-specific switch wins; otherwise the API is available exactly when the source
            ' is active.
            If APIDisabled Then
                Return False
            Else
                Return IsActive
            End If
        End Get
    End Property
    <JsonIgnore><BsonIgnore>
    Public ReadOnly Property APIAllowedMethodsString As String
        Get
            Select Case APIAllowedMethods
                Case 1
                    Return "POST"
                Case 2
                    Return "GET"
                Case Else
                    Return "GET,POST"
            End Select
        End Get
    End Property
    <JsonIgnore><BsonIgnore>
    Public ReadOnly Property APIMethodAllowed(ByVal Method As String) As Boolean
        Get
            ' The method comparison ignores case because of ToUpper. When both methods are
            ' allowed, any method string is accepted, including ones other than GET and POST.
            Select Case APIAllowedMethods
                Case 1
                    If Method.ToUpper = "POST" Then Return True Else Return False
                Case 2
                    If Method.ToUpper = "GET" Then Return True Else Return False
                Case Else
                    Return True
            End Select
        End Get
    End Property

    <JsonIgnore><BsonIgnore>
    Public ReadOnly Property APIProperties As String
        Get
            ' Builds the indented JSON document that describes this source to the API gateway. The
            ' source's own allowed origins and the web form's are merged, with semicolons turned
            ' into commas. Reading it sets APIPropertiesUsed, so later GatewayNeedsMessageSource
            ' checks return True. Any exception returns an empty string.
            Try
                Dim AllowedOrigins As String = ""
                If Not String.IsNullOrEmpty(APIAllowedOrigins) Then AllowedOrigins = APIAllowedOrigins.Replace(";", ",")

                If WebForm IsNot Nothing Then
                    If Not String.IsNullOrEmpty(WebForm.AllowedOrigins) Then AllowedOrigins = AllowedOrigins.AppendToEndIfCharMissing(",") & WebForm.AllowedOrigins.Replace(";", ",")
                End If

                Dim objJson As New Chilkat.JsonObject
                objJson.EmitCompact = False

                ' AddStringAt with index -1 appends each member at the end, so the JSON keeps this
                ' order. The document _id joins the server uid with this source's _id, so the same
                ' source id on different server instances gives different keys. Both parts are
                ' also written as separate members.
                objJson.AddStringAt(-1, "_id", $"{LocalSettings.Settings.ServerUid}{Me._id}")
                objJson.AddStringAt(-1, "instanceid", LocalSettings.Settings.ServerUid)
                objJson.AddStringAt(-1, "messagesourceid", Me._id)
                objJson.AddStringAt(-1, "taid", LocalSettings.WebApiTaId(Me._id))
                objJson.AddStringAt(-1, "name", Me.Name)
                objJson.AddBoolAt(-1, "enabled", Me.APIEnabled)
                objJson.AddStringAt(-1, "origins", AllowedOrigins)
                objJson.AddStringAt(-1, "methods", Me.APIAllowedMethodsString)
                objJson.AddIntAt(-1, "authtype", Me.APIAuthType)
                objJson.AddStringAt(-1, "authkey", Me.APIAuthKey)
                objJson.AddStringAt(-1, "authvalue", Me.APIAuthValue)
                objJson.AddStringAt(-1, "addmessagepath", Me.APIFriendlyPath)
                objJson.AddStringAt(-1, "formpath", Me.APIFormFriendlyPath)
                objJson.AddBoolAt(-1, "rejectblankorigin", Me.APIRejectBlankOrigin)
                ' A getter with a side effect: once read, this source is marked as having
                ' published its API properties.
                APIPropertiesUsed = True
                Return objJson.Emit()
            Catch
                Return ""
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Cache for BotEmailAddress, cleared by SetSolution; an empty value means it has not been
    ''' built yet.
    ''' </summary>
    Private strBotEmail As String = ""
    <JsonIgnore><BsonIgnore>
    Public ReadOnly Property BotEmailAddress As String
        Get
            ' For a web chat source, a bot name that already contains @ is used as the whole
            ' address. Otherwise it becomes the display name in "Name <address>", using the
            ' solution's contact email, or the global from address when that is empty. That path
            ' needs a linked solution. Without WebChat the cache stays empty and is retried on
            ' each read.
            If strBotEmail.Length = 0 Then
                If WebChat IsNot Nothing Then
                    If Not WebChat.BotName.Contains("@") Then
                        Dim strEmail = Solution.ContactEmail.JustEmailAddress
                        If strEmail.Length = 0 Then strEmail = LocalSettings.EmailFromAddress
                        strBotEmail = $"{WebChat.BotName} <{strEmail}>"
                    Else
                        strBotEmail = WebChat.BotName
                    End If
                End If
            End If
            Return strBotEmail
        End Get
    End Property
    Public ReadOnly Property ContainsPropertyValue(ByVal SearchText As String) As Boolean
        Get
            Try
                ' Serializes the whole object to JSON through ToString and searches its property
                ' values, so any serialized setting can match. Members marked JsonIgnore are not
                ' searched, and errors give False.
                Return ToString.JsonContainsPropertyValue(SearchText)
            Catch
                Return False
            End Try
        End Get
    End Property


    ''' <summary>
    ''' Replaces the automation's action list with a generated AI workflow. A non-empty
    ''' UseKnowledgeStoreCollection always produces the knowledge-store email reply flow, whatever
    ''' AutomationType is. Only with an empty name do types 1, 2 and 3 produce the classifier,
    ''' summarizer or contact extractor. AutomationType also picks the opening comments and the
    ''' shape of the EmailMessage text. Type 0 with no collection stops after the shared preparation
    ''' steps.
    ''' </summary>
    Public Sub CreateChatGPTAutomation(ThisAutomation As clsAutomation, UseKnowledgeStoreCollection As String, AutomationType As Integer)
        Try
            Dim objActionSet As clsActionSet
            Dim strAIBotName As String = UseKnowledgeStoreCollection & " Bot"
            ' This local variable hides the class's strBotEmail field. It holds the automation's
            ' default from address and leaves the cached BotEmailAddress untouched.
            Dim strBotEmail As String = ThisAutomation.DefaultFromAddress
            Dim strAIResponseFieldName As String = "AIResponse"

            ' Clearing first means that running this again on the same automation rebuilds the
            ' list instead of adding duplicate actions.
            ThisAutomation.ActionList.Clear()
            Select Case AutomationType
                Case 0
                    ThisAutomation.ActionList.AddComment($"This Automation replies to incoming emails using AI and the {UseKnowledgeStoreCollection} Knowledge Store.")
                    ThisAutomation.ActionList.AddComment($"Add articles to the {UseKnowledgeStoreCollection} Knowledge Store to improve responses.")
                    ThisAutomation.ActionList.AddComment("")
                Case 1
                    ThisAutomation.ActionList.AddComment($"This Automation classifies incoming emails using AI.")
                Case 2
                    ThisAutomation.ActionList.AddComment($"This Automation summarizes incoming emails using AI.")
                Case 3
                    ThisAutomation.ActionList.AddComment($"This Automation extracts contact information from emails using AI.")
            End Select


            'Get body text
            ThisAutomation.ActionList.AddComment("Get the email last reply text")
            ' The next three Set actions all work on the EmailMessage variable. The first defines
            ' it from the last reply body, with the subject first for type 0. The second strips
            ' bot signatures and the third removes URL parameters. Each later step reads the
            ' previous result through %EmailMessage%, so their order matters.
            objActionSet = ThisAutomation.ActionList.Create(strAction_Set).ActionObject
            objActionSet.Name = "EmailMessage"
            If AutomationType = 0 Then
                objActionSet.Value = $"Subject:{vbCrLf}%Msg_Subject%{vbCrLf}{vbCrLf}Message:{vbCrLf}%Msg_LastReplyBody%"
            Else
                objActionSet.Value = "%Msg_LastReplyBody%"
            End If
            objActionSet.Operation = clsActionSet.SetActionOperationType.DefineMultiLine

            'Remove Bot Signatures
            objActionSet = ThisAutomation.ActionList.Create(strAction_Set).ActionObject
            objActionSet.Name = "EmailMessage"
            objActionSet.Value = "%EmailMessage%"
            objActionSet.Operation = clsActionSet.SetActionOperationType.RemoveBotSignature

            'Remove any urls
            objActionSet = ThisAutomation.ActionList.Create(strAction_Set).ActionObject
            objActionSet.Name = "EmailMessage"
            objActionSet.Value = "%EmailMessage%"
            objActionSet.Operation = clsActionSet.SetActionOperationType.RemoveUrlParameters

            ThisAutomation.ActionList.AddComment("")
            ' A non-empty collection name selects the knowledge-store reply flow.
            If UseKnowledgeStoreCollection.Length > 0 Then
                ThisAutomation.ActionList.AddComment("Set your bot name and bot reply from email address here")
                ' These variables are defined before the AI actions, so the %BotName% and
                ' %BotEmail% placeholders in the context text and the reply's From line have
                ' values.
                objActionSet = ThisAutomation.ActionList.Create(strAction_Set).ActionObject
                objActionSet.Name = "BotName"
                objActionSet.Value = strAIBotName
                objActionSet = ThisAutomation.ActionList.Create(strAction_Set).ActionObject
                objActionSet.Name = "BotEmail"
                objActionSet.Value = strBotEmail
                ThisAutomation.ActionList.AddComment("")

                Dim objOpenAI As clsActionOpenAI
                ThisAutomation.ActionList.AddComment("Add our default context")
                ' First of three AI actions that share the %Msg_ConversationId% conversation. It
                ' adds fixed instructions as required context, with its token limit taken from the
                ' provider's default.
                objOpenAI = ThisAutomation.ActionList.Create(strAction_OpenAI).ActionObject
                objOpenAI.Provider = LocalSettings.Settings.AIProviders.AIProviderDefault  'you can also specify providers here if you need a different provider, e.g. perhaps not the default for some reason.
                objOpenAI.AddContext = True
                objOpenAI.AddContextTextRequired = True
                objOpenAI.AddContextText = $"Your name is %BotName%. You are a very enthusiastic representative working for {LocalSettings.RegisteredUser} answering emails about {UseKnowledgeStoreCollection}.{vbCrLf}{vbCrLf}Given the provided context from our {UseKnowledgeStoreCollection} documentation, answer the user's email using only that information, outputted in markdown format.{vbCrLf}{vbCrLf}Add a friendly greeting and sign off message to your response. Your email address is '%BotEmail%'.{vbCrLf}{vbCrLf}My email address is %Msg_FromEmail%"
                objOpenAI.ConversationId = "%Msg_ConversationId%"
                objOpenAI.AddContextMaxTokens = objOpenAI.Provider.DefaultMaxTokens

                ThisAutomation.ActionList.AddComment("")
                ThisAutomation.ActionList.AddComment($"Add context from the local knowledge store collection {UseKnowledgeStoreCollection}")
                ' Second AI action: adds context from the knowledge store. It searches with the
                ' cleaned email text and takes the top 6 matches above the provider's similarity
                ' threshold, within the provider's context token limit.
                objOpenAI = ThisAutomation.ActionList.Create(strAction_OpenAI).ActionObject
                objOpenAI.Provider = LocalSettings.Settings.AIProviders.AIProviderDefault
                objOpenAI.AddContext = True
                objOpenAI.AddContextFromKB = True
                objOpenAI.AddContextCollectionName = UseKnowledgeStoreCollection
                objOpenAI.AddContextForSearch = "%EmailMessage%"
                objOpenAI.AddContextReturnTop = 6
                objOpenAI.AddContextSearchSimilartyThreshold = objOpenAI.Provider.EmbeddingsDefaultThreshold
                objOpenAI.AddContextMaxTokens = objOpenAI.Provider.AddContextDefaultMaxTokens
                objOpenAI.ConversationId = "%Msg_ConversationId%"


                ThisAutomation.ActionList.AddComment("")
                ThisAutomation.ActionList.AddComment("Send to AI to get the response")
                ThisAutomation.ActionList.AddBlankVariable(strAIResponseFieldName)
                ' Third AI action: sends the question and assigns the answer to AIResponse, which
                ' is declared blank just before. It includes up to 10 previous lines from the
                ' shared conversation.
                objOpenAI = ThisAutomation.ActionList.Create(strAction_OpenAI).ActionObject
                objOpenAI.Provider = LocalSettings.Settings.AIProviders.AIProviderDefault  'you can also specify providers here if you need a different provider, e.g. perhaps not the default for some reason.
                objOpenAI.Prompt = $"Question: '''{vbCrLf}%EmailMessage%{vbCrLf}'''{vbCrLf}{vbCrLf}Answer:"
                ' Swapping every apostrophe for a double quote turns the ''' delimiters into
                ' triple double quotes, matching the system prompt's wording. The email itself is
                ' still a placeholder at this point, so its text is not affected.
                objOpenAI.Prompt = objOpenAI.Prompt.Replace("'", """") 'replace apostrophes in JSON.
                objOpenAI.SystemPrompt = "Use the provided articles delimited by triple quotes to answer the email."
                objOpenAI.AssignTo = $"%{strAIResponseFieldName}%"
                objOpenAI.ConversationId = "%Msg_ConversationId%"
                objOpenAI.MaxPreviousChatLines = 10


                ThisAutomation.ActionList.AddComment("")
                Dim objReplace As clsActionReplace
                objReplace = ThisAutomation.ActionList.Create(strAction_Replace).ActionObject
                ' Chr(91) and Chr(93) are the square brackets. These two Replace actions swap the
                ' literal [Your Name] and [Your Company] in the AI answer for the bot name and the
                ' registered user, writing the result back into AIResponse.
                objReplace.Find = Chr(91) & "Your Name" & Chr(93)
                objReplace.ReplaceWith = "%BotName%"
                objReplace.Field = $"%{strAIResponseFieldName}%"
                objReplace.AssignTo = $"%{strAIResponseFieldName}%"
                objReplace = ThisAutomation.ActionList.Create(strAction_Replace).ActionObject
                objReplace.Find = Chr(91) & "Your Company" & Chr(93)
                objReplace.ReplaceWith = LocalSettings.RegisteredUser
                objReplace.Field = $"%{strAIResponseFieldName}%"
                objReplace.AssignTo = $"%{strAIResponseFieldName}%"


                ThisAutomation.ActionList.AddComment("")
                ThisAutomation.ActionList.AddComment("Reply to the incoming email with the response")
                Dim objMessage As clsActionMessage
                ' The reply goes to the original sender, with the AI answer above a divider and
                ' the cleaned original text below it; the automation then returns the AI answer.
                objMessage = ThisAutomation.ActionList.Create(strAction_Message).ActionObject
                objMessage.From = "%BotName% <%BotEmail%>"
                objMessage.SendTo = "%Msg_From%"
                objMessage.Subject = "RE: %Msg_Subject%"
                objMessage.Body = $"%{strAIResponseFieldName}%{vbCrLf}{vbCrLf}---{vbCrLf}{vbCrLf}### Original message below:{vbCrLf}{vbCrLf}%EmailMessage%"
                ThisAutomation.ActionList.AddComment("")
                ThisAutomation.ActionList.AddReturn($"%{strAIResponseFieldName}%")
            Else
                ' Reached only with an empty collection name. AutomationType 0, and any value
                ' above 3, adds nothing more here.
                Select Case AutomationType
                    Case 1 'Classifier

                        'add your classifications here
                        ThisAutomation.ActionList.AddComment("Set your classifications here (separated by commas)")
                        ' The Classifications value holds the labels plus an extra instruction,
                        ' and the prompt takes in the whole value through %Classifications%.
                        objActionSet = ThisAutomation.ActionList.Create(strAction_Set).ActionObject
                        objActionSet.Name = "Classifications"
                        objActionSet.Value = $"Sales Enquiry, Support Enquiry, Urgent Support Enquiry, Accounts Enquiry, Inbound Marketing, Meeting Request, Reminder, Recruitment, Follow Up, Spam, Other{vbCrLf}{vbCrLf}If the email appears to be a business trying to sell us a product or service, you should classify it as 'Inbound Marketing'."

                        'Set up the prompt
                        Dim sbPrompt As New Text.StringBuilder
                        sbPrompt.AppendLine("Please classify the following email into one of the following classifications:")
                        sbPrompt.AppendLine("%Classifications%")
                        sbPrompt.AppendLine()
                        sbPrompt.AppendLine("Reply only with the classification and no other information.")
                        sbPrompt.AppendLine()
                        sbPrompt.AppendLine("Email Follows:")
                        sbPrompt.AppendLine("From: %Msg_From%")
                        sbPrompt.AppendLine("To: %Msg_To%")
                        sbPrompt.AppendLine("Subject: %Msg_Subject%")
                        sbPrompt.AppendLine("")
                        sbPrompt.AppendLine("Body:")
                        sbPrompt.AppendLine("%EmailMessage%")

                        ThisAutomation.ActionList.AddComment("")
                        ThisAutomation.ActionList.AddComment("Send to AI to get the classification")
                        Dim strClassifcationVariable As String = "Classification"
                        ThisAutomation.ActionList.AddBlankVariable(strClassifcationVariable)
                        Dim objOpenAI As clsActionOpenAI
                        objOpenAI = ThisAutomation.ActionList.Create(strAction_OpenAI).ActionObject
                        objOpenAI.Provider = LocalSettings.Settings.AIProviders.AIProviderDefault  'you can also specify providers here if you need a different provider, e.g. perhaps not the default for some reason.
                        ' The prompt text sits between the ''' delimiters, which the apostrophe
                        ' swap below turns into triple double quotes. An empty ConversationId and
                        ' zero previous lines make each classification a separate call with no
                        ' chat history.
                        objOpenAI.Prompt = $"Question: '''{vbCrLf}{sbPrompt}{vbCrLf}'''{vbCrLf}{vbCrLf}Answer:"
                        objOpenAI.Prompt = objOpenAI.Prompt.Replace("'", """") 'replace apostrophes in JSON.
                        objOpenAI.AssignTo = $"%{strClassifcationVariable}%"
                        objOpenAI.ConversationId = ""
                        objOpenAI.MaxPreviousChatLines = 0

                        ThisAutomation.ActionList.AddComment("")
                        ThisAutomation.ActionList.AddComment("Add other actions below based on the classification")
                        ThisAutomation.ActionList.AddComment("")
                        ThisAutomation.ActionList.AddReturn($"%{strClassifcationVariable}%")
                    Case 2 'Summarizer
                        Dim sbPrompt As New Text.StringBuilder
                        sbPrompt.AppendLine("Please summarize the following email:")
                        sbPrompt.AppendLine("Respond only with the summarized text and no other information.")
                        sbPrompt.AppendLine()
                        sbPrompt.AppendLine("Email Follows:")
                        sbPrompt.AppendLine("From: %Msg_From%")
                        sbPrompt.AppendLine("To: %Msg_To%")
                        sbPrompt.AppendLine("Subject: %Msg_Subject%")
                        sbPrompt.AppendLine("")
                        sbPrompt.AppendLine("Body:")
                        sbPrompt.AppendLine("%EmailMessage%")

                        ThisAutomation.ActionList.AddComment("Send to AI to summarize")
                        Dim strSummaryField As String = "Summary"
                        ThisAutomation.ActionList.AddBlankVariable(strSummaryField)
                        Dim objOpenAI As clsActionOpenAI
                        ' Follows the same single-call pattern as the classifier, with no
                        ' conversation or history, and assigns the summary to the Summary variable
                        ' that the automation returns.
                        objOpenAI = ThisAutomation.ActionList.Create(strAction_OpenAI).ActionObject
                        objOpenAI.Provider = LocalSettings.Settings.AIProviders.AIProviderDefault  'you can also specify providers here if you need a different provider, e.g. perhaps not the default for some reason.
                        objOpenAI.Prompt = $"Question: '''{vbCrLf}{sbPrompt}{vbCrLf}'''{vbCrLf}{vbCrLf}Answer:"
                        objOpenAI.Prompt = objOpenAI.Prompt.Replace("'", """") 'replace apostrophes in JSON.
                        objOpenAI.AssignTo = $"%{strSummaryField}%"
                        objOpenAI.ConversationId = ""
                        objOpenAI.MaxPreviousChatLines = 0

                        ThisAutomation.ActionList.AddComment("")
                        ThisAutomation.ActionList.AddReturn($"%{strSummaryField}%")
                    Case 3 'Contact Extractor
                        Dim sbPrompt As New Text.StringBuilder
                        sbPrompt.AppendLine("Please extract contact information from the following email. The response should be in Json format with only with the contact fields and their values and no other information.")
                        sbPrompt.AppendLine("")
                        sbPrompt.AppendLine("The following contact fields should be extracted where available:")
                        sbPrompt.AppendLine("Full Name, First Name, Last Name, Known As, Job Title, Company Name, Phone Number, Website, Address, Post Code (Or ZIP Code), Country")
                        sbPrompt.AppendLine("The corresponding Json field names must be: fullname,firstname,lastname,knownas,jobtitle,company,phone,website,address,postcode,country")
                        sbPrompt.AppendLine()
                        sbPrompt.AppendLine("Email Follows:")
                        sbPrompt.AppendLine("From: %Msg_From%")
                        sbPrompt.AppendLine("Subject: %Msg_Subject%")
                        sbPrompt.AppendLine("Body:")
                        sbPrompt.AppendLine("%EmailMessage%")

                        ThisAutomation.ActionList.AddComment("Send to AI to extract")
                        Dim strContactJSONField As String = "ContactJson"
                        ThisAutomation.ActionList.AddBlankVariable(strContactJSONField)
                        Dim objOpenAI As clsActionOpenAI

                        ' Asks for JSON both through the system prompt and through JsonResponse,
                        ' with a low temperature of 0.1. The field names listed in the prompt are
                        ' the JSON paths the extract actions below read.
                        objOpenAI = ThisAutomation.ActionList.Create(strAction_OpenAI).ActionObject
                        objOpenAI.Provider = LocalSettings.Settings.AIProviders.AIProviderDefault  'you can also specify providers here if you need a different provider, e.g. perhaps not the default for some reason.
                        objOpenAI.SystemPrompt = "Respond in Json Format"
                        objOpenAI.JsonResponse = True
                        objOpenAI.Prompt = $"Question: '''{vbCrLf}{sbPrompt}{vbCrLf}'''{vbCrLf}{vbCrLf}Answer:"
                        objOpenAI.Prompt = objOpenAI.Prompt.Replace("'", """") 'replace apostrophes in JSON.
                        objOpenAI.AssignTo = $"%{strContactJSONField}%"
                        objOpenAI.ConversationId = ""
                        objOpenAI.MaxPreviousChatLines = 0
                        objOpenAI.Temperature = 0.1

                        ThisAutomation.ActionList.AddComment("")
                        ThisAutomation.ActionList.AddComment("Extract values from the returned Json")

                        Dim objExtract As clsActionExtractField
                        ' The sender's email comes from the built-in sender field, not from the AI
                        ' output. The other eleven variables are each extracted from ContactJson
                        ' by JSON path.
                        objExtract = ThisAutomation.ActionList.Create(strAction_ExtractField).ActionObject
                        objExtract.Name = "Email"
                        objExtract.ExtractBuiltIn = True
                        objExtract.ExtractBuiltInField = "%Msg_FromEmail%"
                        objExtract = ThisAutomation.ActionList.Create(strAction_ExtractField).ActionObject
                        ' Name reads the fullname path. This is the only variable whose name
                        ' differs from its JSON path by more than capitalization.
                        objExtract.Name = "Name"
                        objExtract.ExtractJson = True
                        objExtract.ExtractFrom = $"%{strContactJSONField}%"
                        objExtract.ExtractJsonPath = "fullname"

                        objExtract = ThisAutomation.ActionList.Create(strAction_ExtractField).ActionObject
                        objExtract.Name = "FirstName"
                        objExtract.ExtractJson = True
                        objExtract.ExtractFrom = $"%{strContactJSONField}%"
                        objExtract.ExtractJsonPath = "firstname"

                        objExtract = ThisAutomation.ActionList.Create(strAction_ExtractField).ActionObject
                        objExtract.Name = "LastName"
                        objExtract.ExtractJson = True
                        objExtract.ExtractFrom = $"%{strContactJSONField}%"
                        objExtract.ExtractJsonPath = "lastname"

                        objExtract = ThisAutomation.ActionList.Create(strAction_ExtractField).ActionObject
                        objExtract.Name = "KnownAs"
                        objExtract.ExtractJson = True
                        objExtract.ExtractFrom = $"%{strContactJSONField}%"
                        objExtract.ExtractJsonPath = "knownas"

                        objExtract = ThisAutomation.ActionList.Create(strAction_ExtractField).ActionObject
                        objExtract.Name = "JobTitle"
                        objExtract.ExtractJson = True
                        objExtract.ExtractFrom = $"%{strContactJSONField}%"
                        objExtract.ExtractJsonPath = "jobtitle"

                        objExtract = ThisAutomation.ActionList.Create(strAction_ExtractField).ActionObject
                        objExtract.Name = "Company"
                        objExtract.ExtractJson = True
                        objExtract.ExtractFrom = $"%{strContactJSONField}%"
                        objExtract.ExtractJsonPath = "company"

                        objExtract = ThisAutomation.ActionList.Create(strAction_ExtractField).ActionObject
                        objExtract.Name = "Phone"
                        objExtract.ExtractJson = True
                        objExtract.ExtractFrom = $"%{strContactJSONField}%"
                        objExtract.ExtractJsonPath = "phone"

                        objExtract = ThisAutomation.ActionList.Create(strAction_ExtractField).ActionObject
                        objExtract.Name = "WebSite"
                        objExtract.ExtractJson = True
                        objExtract.ExtractFrom = $"%{strContactJSONField}%"
                        objExtract.ExtractJsonPath = "website"

                        objExtract = ThisAutomation.ActionList.Create(strAction_ExtractField).ActionObject
                        objExtract.Name = "Address"
                        objExtract.ExtractJson = True
                        objExtract.ExtractFrom = $"%{strContactJSONField}%"
                        objExtract.ExtractJsonPath = "address"

                        objExtract = ThisAutomation.ActionList.Create(strAction_ExtractField).ActionObject
                        objExtract.Name = "PostCode"
                        objExtract.ExtractJson = True
                        objExtract.ExtractFrom = $"%{strContactJSONField}%"
                        objExtract.ExtractJsonPath = "postcode"

                        objExtract = ThisAutomation.ActionList.Create(strAction_ExtractField).ActionObject
                        objExtract.Name = "Country"
                        objExtract.ExtractJson = True
                        objExtract.ExtractFrom = $"%{strContactJSONField}%"
                        objExtract.ExtractJsonPath = "country"

                        ThisAutomation.ActionList.AddComment("")
                        ' Returns the built-in extracted-fields placeholder, not the raw
                        ' ContactJson.
                        ThisAutomation.ActionList.AddReturn($"%Msg_ExtractedFieldsJson%")
                End Select
            End If
        Catch
            ' Errors are only logged. The caller gets no signal, and the automation keeps whatever
            ' actions were added before the failure.
            SystemError("clsMessageSource.CreateChatGPTAutomation")
        End Try
    End Sub


    ''' <summary>
    ''' Serializes with the shared TGlobals.JsonSettings. JsonIgnore members are left out, but
    ''' BsonIgnore alone does not exclude anything here, so runtime state such as Paused and
    ''' ProcessInfo appears in the output. ContainsPropertyValue searches this text.
    ''' </summary>
    Overrides Function ToString() As String
        Return JsonConvert.SerializeObject(Me, TGlobals.JsonSettings)
    End Function

End Class
