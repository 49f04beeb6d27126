''' <summary>
''' The Operation setting of a Message Store Operation step.
''' </summary>
Public Enum MailStoreOperationEnum
    GetCurrentConversation
    GetConversation
    DropMessage
    DropCurrentConversation
    DropConversation
    PauseMessageSource
    ResumeMessageSource
    GetMessageSourceStatus
    Search
End Enum
