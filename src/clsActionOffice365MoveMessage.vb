' Stores the target folder for moving an incoming message, both as FolderId and as FolderName.
' Only FolderName appears in ActionDescription, and ClassGroup is "Common" rather than
' "Office365", which keeps it out of serialization.
Imports System.Collections.Concurrent
Imports System.Net.Http
Public Class clsActionOffice365MoveMessage
    Public Property _id As String = TGlobals.UniqueKey
    Public Property ClassName As String = "Office365MoveMessage"
    Public Property ClassDesc As String = "Move Incoming Message"
    <Newtonsoft.Json.JsonIgnore>
    <LiteDB.BsonIgnore>
    Public Property ClassGroup As String = "Common"
    Public Property FolderId As String = ""
    Public Property FolderName As String = ""
    Public Sub New()
    End Sub
    <Newtonsoft.Json.JsonIgnore>
    <LiteDB.BsonIgnore>
    Public ReadOnly Property ActionDescription As String
        Get
            Return TGlobals.MarkUp("To") &
   TGlobals.MarkUp(FolderName, TGlobals.Theme.SyntaxColor.Param1)
        End Get
    End Property
    Public Overrides Function ToString() As String
        Return Newtonsoft.Json.JsonConvert.SerializeObject(Me, TGlobals.JsonSettings)
    End Function
End Class
