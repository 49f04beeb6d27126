Imports Newtonsoft.Json
''' <summary>
''' Summary of a signed-in user as handed back to the client. It holds plain properties only, so
''' Newtonsoft.Json serialises it as it is. MessageStoreFlags starts as an empty list, and Rights
''' and the strings start as Nothing until set.
''' </summary>
Public Class clsUserAuthorised

    ''' <summary>
    ''' The UserName 
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property UserName As String

    ''' <summary>
    ''' The Users Name
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property Name As String

    ''' <summary>
    ''' The users Email
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property Email As String


    ''' <summary>
    ''' The authentication key
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property AuthKey As String

    ''' <summary>
    ''' The rights
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property Rights As clsUserRights

    ''' <summary>
    ''' The originally registered user
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property RegisteredUser As String

    ''' <summary>
    ''' The flags in the message store
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property MessageStoreFlags As New List(Of clsSettingsMessageStoreFlag)


End Class

''' <summary>
''' One solution the user may reach, with its message sources and automations. Both lists start
''' empty rather than Nothing, so a solution with none of either still serialises them as empty
''' arrays.
''' </summary>
Public Class clsUserAuthorisedSolution

    ''' <summary>
    ''' The Id
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property Id As String

    ''' <summary>
    ''' The Name
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property Name As String

    ''' <summary>
    ''' Whether enabled
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property Enabled As Boolean

    ''' <summary>
    ''' The message sources
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property MessageSources As New List(Of clsUserAuthorisedMessageSource)


    ''' <summary>
    ''' The automations
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property Automations As New List(Of clsUserAuthorisedAutomation)

End Class

''' <summary>
''' Snapshot of one message source. MessagesToday and BytesReceived are Long, like the counters in
''' clsMessageSourceProcessInfo, so values copy across without narrowing.
''' </summary>
Public Class clsUserAuthorisedMessageSource

    ''' <summary>
    ''' The Id
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property Id As String

    ''' <summary>
    ''' The Name
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property Name As String

    ''' <summary>
    ''' The description
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property SourceDescription As String

    ''' <summary>
    ''' Whether enabled
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property Enabled As Boolean

    ''' <summary>
    ''' The message today value
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property MessagesToday As Long

    ''' <summary>
    ''' The message bytes received total value
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property BytesReceived As Long

    ''' <summary>
    ''' The Last error value
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property LastError As String

End Class
''' <summary>
''' Totals for one automation. Unlike the other lists in this file, Folders has no initialiser and
''' stays Nothing until assigned, so check it before enumerating or adding to it.
''' </summary>
Public Class clsUserAuthorisedAutomation

    ''' <summary>
    ''' The Id of the automation
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property Id As String

    ''' <summary>
    ''' The Name 
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property Name As String

    ''' <summary>
    ''' Whether enabled
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property Enabled As Boolean

    ''' <summary>
    ''' The total number of messages
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property MessagesTotal As Long

    ''' <summary>
    ''' The total number of messages today
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property MessagesToday As Long

    ''' <summary>
    ''' The total number of out messages
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property MessagesOut As Long


    ''' <summary>
    ''' The total number of failed messages
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property MessagesFailed As Long


    ''' <summary>
    ''' The last error
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property LastError As String

    ''' <summary>
    ''' The folders under the automation
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property Folders As List(Of clsUserAuthorisedAutomationFolder)

End Class

''' <summary>
''' The folders are held in a flat list on the automation. ParentId is the only field here that can
''' express nesting between them.
''' </summary>
Public Class clsUserAuthorisedAutomationFolder

    ''' <summary>
    ''' The Id of the folder
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property Id As String


    ''' <summary>
    ''' The Parent Id of the folder
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property ParentId As String

    ''' <summary>
    ''' The Name of the folder
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property Name As String

    ''' <summary>
    ''' The total number of messages
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property MessagesTotal As Long

End Class
