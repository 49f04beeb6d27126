''' <summary>
''' ListItems and DriveItemsSite share value 4; DriveItemsUser is 5, Messages 6.
''' </summary>
Public Enum GraphDeltaResource
    Events
    ContactsOrg
    Users
    ChatMessages
    ListItems
    DriveItemsSite = 4
    DriveItemsUser
    Messages
End Enum
