' Stores the Subject, Body, Color and Dimensions of an Office 365 note as plain strings, with an
' Office 365 connection that the property initializer creates. ActionDescription shows only the
' subject, followed by the connection's description. ToString serializes the whole object with the
' shared JSON settings.
Imports System.Collections.Concurrent
Imports System.Net.Http
Public Class clsActionOffice365Note
    Public Property _id As String = TGlobals.UniqueKey
    Public Property ClassName As String = "Office365Note"
    Public Property ClassDesc As String = "Office 365 Note"
    <Newtonsoft.Json.JsonIgnore>
    <LiteDB.BsonIgnore>
    Public Property ClassGroup As String = "Office365"
    Public Property Connection As New clsActionOffice365Connection
    Public Property Subject As String = ""
    Public Property Body As String = ""
    Public Property Color As String = ""
    Public Property Dimensions As String = ""
    Public Sub New()
    End Sub
    <Newtonsoft.Json.JsonIgnore>
    <LiteDB.BsonIgnore>
    Public ReadOnly Property ActionDescription As String
        Get
            Return TGlobals.MarkUp(Subject, TGlobals.Theme.SyntaxColor.Param1) &
                    Connection.ActionDescription
        End Get
    End Property
    Public Overrides Function ToString() As String
        Return Newtonsoft.Json.JsonConvert.SerializeObject(Me, TGlobals.JsonSettings)
    End Function

End Class
