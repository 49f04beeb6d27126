' Holds the settings for an Office 365 action that either reads or updates one contact, picked by
' Email, over its own connection object. Update decides both which field list ContactFields offers
' and which verb ActionDescription shows. Instances round-trip through Newtonsoft JSON and LiteDB,
' and the computed and grouping members are left out of both.
Imports System.Collections.Concurrent
Imports System.Net.Http
Public Class clsActionOffice365Contact
    Public Property _id As String = TGlobals.UniqueKey
    Public Property ClassName As String = "Office365Contact"
    Public Property ClassDesc As String = "Get Or Update Contact"
    <Newtonsoft.Json.JsonIgnore>
    <LiteDB.BsonIgnore>
    Public Property ClassGroup As String = "Office365"
    Public Property Connection As clsActionOffice365Connection
    Public Property Update As Boolean
    Public Property Email As String = ""
    Public Property Assignments As String = ""
    ''' <summary>
    ''' Field names separated by pipes, with a pipe before every name including the first. Only the
    ''' read list has Id, ChangeKey, LastModifiedDateTime, ParentFolderId and the plural or
    ''' whole-address forms such as BusinessPhones and HomeAddress. Only the update list has
    ''' DisplayName, Generation, HomePhone and the singular BusinessPhone, Category and ImAddress.
    ''' </summary>
    <Newtonsoft.Json.JsonIgnore>
    <LiteDB.BsonIgnore>
    Public ReadOnly Property ContactFields As String
        Get
            If Update Then
                Return ("|AssistantName|Birthday|BusinessPhone|BusinessAddressCity|BusinessAddressCountry|BusinessAddressPostalCode|BusinessAddressState|BusinessAddressStreet|BusinessHomePage|Category|CompanyName|Department|DisplayName|Email1Address|Email1Name|Email2Address|Email2Name|Email3Address|Email3Name|FileAs|Generation|GivenName|HomePhone|HomeAddressCity|HomeAddressCountry|HomeAddressPostalCode|HomeAddressState|HomeAddressStreet|ImAddress|Initials|JobTitle|Manager|MiddleName|MobilePhone|Surname|NickName|OfficeLocation|OtherAddressCity|OtherAddressCountry|OtherAddressPostalCode|OtherAddressState|OtherAddressStreet|PersonalNotes|Profession|SpouseName|Title|YomiCompanyName|YomiGivenName|YomiSurname")
            Else
                Return ("|AssistantName|Birthday|BusinessPhones|BusinessAddress|BusinessAddressCity|BusinessAddressCountry|BusinessAddressPostalCode|BusinessAddressState|BusinessAddressStreet|BusinessHomePage|Categories|ChangeKey|Children|CompanyName|Department|Email1Address|Email1Name|Email2Address|Email2Name|Email3Address|Email3Name|FileAs|GivenName|HomeAddress|HomeAddressCity|HomeAddressCountry|HomeAddressPostalCode|HomeAddressState|HomeAddressStreet|Id|IMAddresses|Initials|JobTitle|LastModifiedDateTime|Manager|Surname|MiddleName|MobilePhone|NickName|OfficeLocation|OtherAddress|OtherAddressCity|OtherAddressCountry|OtherAddressPostalCode|OtherAddressState|OtherAddressStreet|ParentFolderId|PersonalNotes|Profession|SpouseName|Title|YomiCompanyName|YomiGivenName|YomiSurname")
            End If
        End Get
    End Property
    Public Sub New()
        ' Created here so that ActionDescription can read Connection on a fresh object; a
        ' deserialized Connection replaces it.
        Connection = New clsActionOffice365Connection
    End Sub
    <Newtonsoft.Json.JsonIgnore>
    <LiteDB.BsonIgnore>
    Public ReadOnly Property ActionDescription As String
        Get
            Return TGlobals.MarkUp(IIf(Update, "Update", "Get").ToString) &
                TGlobals.MarkUp(Email, TGlobals.Theme.SyntaxColor.Param1) &
                Connection.ActionDescription
        End Get
    End Property
    Public Overrides Function ToString() As String
        Return Newtonsoft.Json.JsonConvert.SerializeObject(Me, TGlobals.JsonSettings)
    End Function
End Class
