' A comment action holds free text plus two flags. It shows the text as a // line with optional
' notification and log tags, and serializes itself to JSON through ToString.
Imports System.Runtime.CompilerServices
Imports Newtonsoft.Json
Public Class clsActionComment
    Public Property _id As String
    Public Property ClassName As String 'Class name is the name of the underlying class used to perform the action
    Public Property ClassDesc As String
    <JsonIgnore, LiteDB.BsonIgnore>
    Public Property ClassGroup As String 'Used mainly for Search
    Public Property Comment As String
    Public Property DontShowInLog As Boolean
    Public Property ShowStudioNotification As Boolean

    Public Sub New()
        Me.ClassName = "Comment"
        Me.ClassDesc = "Comment"
        Me.ClassGroup = "Common"
        Me.Comment = ""
        ' Logging is off by default, so the (Log) tag appears only after DontShowInLog is cleared.
        Me.DontShowInLog = True
        Me.ShowStudioNotification = False
        Me._id = TGlobals.UniqueKey
    End Sub
    <JsonIgnore, LiteDB.BsonIgnore>
    Public ReadOnly Property ActionDescription As String
        Get
            Dim sRet As String

            ' An empty comment gives an empty description and hides both tags. IIf evaluates both
            ' branches, so MarkUp runs even when a tag is dropped.
            If Me.Comment.Length > 0 Then
                sRet = TGlobals.MarkUp("// " & Me.Comment, TGlobals.Theme.SyntaxColor.Comment)
                sRet &= IIf(Me.ShowStudioNotification, TGlobals.MarkUp("(Show Notification)", TGlobals.Theme.SyntaxColor.Param1), "").ToString
                sRet &= IIf(Me.DontShowInLog = False, TGlobals.MarkUp("(Log)", TGlobals.Theme.SyntaxColor.Param3), "").ToString
            Else
                sRet = ""
            End If

            Return sRet
        End Get
    End Property

    Public Overrides Function ToString() As String
        Return JsonConvert.SerializeObject(Me, TGlobals.JsonSettings)
    End Function

End Class
