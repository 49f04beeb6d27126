' Holds a shareable record of an automation for an online library: descriptive fields, author
' details, publish state and the automation itself as compressed text in Json. A new instance gets
' a fresh key, the registered user as author and the current local time. SetFromAutomation then
' overwrites the identity and metadata from a live automation.
Imports Newtonsoft.Json
Imports LiteDB

Public Class clsAutomationOnlineLibraryTemplate
    Public Property _id As String = ""
    Public Property Name As String = ""
    Public Property GroupName As String = ""
    Public Property Details As String = ""
    Public Property CreatedDate As Date
    Public Property Author As String = ""
    Public Property Email As String = ""
    Public Property LastEditedDate As Date
    Public Property Published As Boolean
    Public Property Json As String = ""

    ''' <summary>
    ''' Kept in memory only; neither JSON output nor the LiteDB document includes it.
    ''' </summary>
    <JsonIgnore()>
    <BsonIgnore()>
    Public Property Automation As clsAutomation

    Public Sub New()
        _id = UniqueKey
        LastEditedDate = Now
        Author = LocalSettings.RegisteredUser
        CreatedDate = Now
    End Sub

    ''' <summary>
    ''' Replaces the key assigned in the constructor with the automation's own _id. Author, Email
    ''' and Published are left as they were.
    ''' </summary>
    Public Sub SetFromAutomation(ThisAutomation As clsAutomation)
        _id = ThisAutomation._id
        Name = ThisAutomation.Name
        Details = ThisAutomation.Details
        GroupName = ThisAutomation.GroupName
        CreatedDate = ThisAutomation.CreatedDate
        LastEditedDate = ThisAutomation.LastEditedDate
        Json = ThisAutomation.ToStringCompressed
    End Sub

    Public Overrides Function ToString() As String
        Return JsonConvert.SerializeObject(Me, JsonSettings)
    End Function

End Class
