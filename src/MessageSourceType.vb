''' <summary>
''' SourceTypeNone is 0, the default; members run to 23, so append new sources.
''' </summary>
Public Enum MessageSourceType
    SourceTypeNone
    SourceTypeEmailImap
    SourceTypeEmailPop3
    SourceTypeEmailExchange
    SourceTypeEmailOffice365
    SourceTypeFilePickup
    SourceTypeDatabasePull
    SourceTypeAzureQueue
    SourceTypeTwilio
    SourceTypeSendGrid
    SourceTypeXero
    SourceTypeGmail
    SourceTypeMongo
    SourceTypeHttp
    SourceTypeStaticScheduled
    SourceTypeWebForm
    SourceTypeTeamsWebHook
    SourceTypeSMTP
    SourceTypeTwitter
    SourceTypeMicrosoftGraphDelta
    SourceTypeWebChat
    SourceTypeAmazonS3
    SourceTypeDynamicsOData
    SourceTypeALL
End Enum
