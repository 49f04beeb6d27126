''' <summary>
''' Enumerations shared by the message store classes.
''' </summary>
Public NotInheritable Class Enums
    ''' <summary>
    ''' The form clsServerMessageStoreConversations.ConversationData returns a conversation in.
    ''' </summary>
    Public Enum enumConversationDataReturnType
        MarkDown
        Json
        Csv
        HTML
    End Enum
End Class
