' Describes one kind of message source and derives its scheduling rules from Number. UsesSchedule
' says whether the kind is run on a schedule, and MinimumScheduleSeconds gives the shortest
' allowed interval. Both are computed and excluded from Json and LiteDB, so only Number, Name,
' Description and Icon are stored.
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

Public Class clsMessageSourceType
    ''' <summary>
    ''' Drives both computed properties, so changing it changes scheduling with no stored flag to
    ''' keep in step.
    ''' </summary>
    Public Property Number As MessageSourceType
    Public Property Name As String
    Public Property Description As String
    Public Property Icon As String

    <Newtonsoft.Json.JsonIgnore>
    <LiteDB.BsonIgnoreAttribute>
    Public ReadOnly Property UsesSchedule As Boolean
        Get
            ' Case Else returns True, so any enum member without its own case here is treated as
            ' scheduled.
            Select Case Number
                Case MessageSourceType.SourceTypeNone
                    Return False
                Case MessageSourceType.SourceTypeAzureQueue
                    Return True
                Case MessageSourceType.SourceTypeEmailExchange
                    Return True
                Case MessageSourceType.SourceTypeEmailImap
                    Return True
                Case MessageSourceType.SourceTypeEmailOffice365
                    Return True
                Case MessageSourceType.SourceTypeEmailPop3
                    Return True
                Case MessageSourceType.SourceTypeFilePickup
                    Return False
                Case MessageSourceType.SourceTypeGmail
                    Return True
                Case MessageSourceType.SourceTypeHttp
                    Return True
                Case MessageSourceType.SourceTypeDatabasePull
                    Return True
                Case MessageSourceType.SourceTypeStaticScheduled
                    Return True
                Case MessageSourceType.SourceTypeMicrosoftGraphDelta
                    Return True
                Case MessageSourceType.SourceTypeTwitter
                    Return True
                Case MessageSourceType.SourceTypeSendGrid
                    Return False
                Case MessageSourceType.SourceTypeMongo
                    Return True
                Case MessageSourceType.SourceTypeTwilio
                    Return False
                Case MessageSourceType.SourceTypeAmazonS3
                    Return True
                Case MessageSourceType.SourceTypeDynamicsOData
                    Return True
                Case MessageSourceType.SourceTypeWebForm
                    Return False
                Case MessageSourceType.SourceTypeTeamsWebHook
                    Return False
                Case MessageSourceType.SourceTypeSMTP
                    Return False
                ' SourceTypeALL counts as scheduled.
                Case MessageSourceType.SourceTypeALL
                    Return True
                Case MessageSourceType.SourceTypeWebChat
                    Return False
                Case Else
                    Return True
            End Select
        End Get
    End Property

    <Newtonsoft.Json.JsonIgnore>
    <LiteDB.BsonIgnoreAttribute>
    Public ReadOnly Property MinimumScheduleSeconds As Integer
        Get
            ' Values are seconds: Twitter must wait 300 seconds (five minutes) between checks,
            ' while HTTP may run every 10.
            Select Case Number
                Case MessageSourceType.SourceTypeDatabasePull
                    Return 10
                Case MessageSourceType.SourceTypeAzureQueue
                    Return 10
                Case MessageSourceType.SourceTypeEmailExchange
                    Return 30
                Case MessageSourceType.SourceTypeEmailImap
                    Return 30
                Case MessageSourceType.SourceTypeEmailOffice365
                    Return 30
                Case MessageSourceType.SourceTypeEmailPop3
                    Return 30
                Case MessageSourceType.SourceTypeGmail
                    Return 30
                Case MessageSourceType.SourceTypeHttp
                    Return 10
                Case MessageSourceType.SourceTypeMongo
                    Return 10
                Case MessageSourceType.SourceTypeStaticScheduled
                    Return 10
                Case MessageSourceType.SourceTypeMicrosoftGraphDelta
                    Return 30
                Case MessageSourceType.SourceTypeTwitter
                    Return 300
                ' Zero is also returned for some kinds where UsesSchedule is True, namely
                ' AmazonS3, DynamicsOData, SourceTypeALL and any unlisted kind. A zero here
                ' therefore does not mean the source is unscheduled.
                Case Else
                    Return 0
            End Select
        End Get
    End Property
End Class
