' Stores the settings of a browser-info action: a user agent string and the names of variables
' that receive the browser, version, OS, mobile and spider results. It is persisted through
' Newtonsoft JSON and LiteDB, and ToString returns that same JSON; ClassGroup and
' ActionDescription are left out of both.
Imports Newtonsoft.Json

Public Class clsActionBrowserCaps
    Public Property _id As String
    Public Property ClassName As String = "BrowserCaps"
    Public Property ClassDesc As String = "Get Browser Info"
    <JsonIgnore>
    <LiteDB.BsonIgnore>
    Public Property ClassGroup As String = "Web"

    Public Property UserAgent As String = ""
    Public Property AssignBrowserTo As String = "" 'browser capability  (action=..., result=value), etc (Ipad=ipad, iPhone=iphone, BlackBerry=blackberry, us_dc=us_dc, arch=..., bits=..., typephone=..., typeos=..., major=..., minor=..., v=...)
    Public Property AssignVersionTo As String = ""
    Public Property AssignOSTo As String = ""
    Public Property AssignMobileTo As String = ""
    Public Property AssignSpiderTo As String = ""

    Public Sub New()
        ' Every new instance gets a fresh key; when loading from JSON, the stored _id overwrites
        ' it after construction.
        _id = TGlobals.UniqueKey
    End Sub

    <JsonIgnore>
    <LiteDB.BsonIgnore>
    Public ReadOnly Property ActionDescription As String
        Get
            ' The summary uses only UserAgent and AssignBrowserTo, so the other Assign targets
            ' never appear in it.
            Return _
                TGlobals.MarkUp("For", "", False) &
                TGlobals.MarkUp(UserAgent, TGlobals.Theme.SyntaxColor.Param1, False) &
                TGlobals.MarkUpAssignTo(AssignBrowserTo, "Assign To")
        End Get
    End Property

    Public Overrides Function ToString() As String
        Return JsonConvert.SerializeObject(Me, TGlobals.JsonSettings)
    End Function

End Class
