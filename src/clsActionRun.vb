''' <summary>
''' Holds the settings for an action that starts a program: its path, arguments, credentials,
''' environment and output options, how long to wait, and whether to run it through Studio.
''' ActionDescription builds a marked-up summary from the path, the parameters, the Studio option
''' and the output target. ToString serialises the whole object to JSON using the shared settings.
''' The constructor gives each instance a fresh _id.
''' </summary>
Public Class clsActionRun

    Public Property _id As String
    <Newtonsoft.Json.JsonIgnore>
    <LiteDB.BsonIgnore>
    Public ReadOnly Property ActionDescription As String
        Get
            ' If any markup step throws, that step is skipped and the getter returns whatever text
            ' has been built so far, instead of raising an error.
            On Error Resume Next

            Dim _desc As String = ""
            _desc &= TGlobals.MarkUp(FilePath, TGlobals.Theme.SyntaxColor.Param1)
            _desc &= TGlobals.MarkUp(Parameters, TGlobals.Theme.SyntaxColor.Param2)

            ' The Studio note appears only when RunViaStudio is true, and the user part only when
            ' a user name is set, so a user of "svc" gives "(Run Via Studio User svc)".
            If RunViaStudio Then _desc &= TGlobals.MarkUp($"(Run Via Studio{IIf(Not String.IsNullOrEmpty(RunViaStudioUserName), $" User {RunViaStudioUserName}", "")})", TGlobals.Theme.SyntaxColor.Param3)
            _desc &= TGlobals.MarkUpAssignTo(AssignOutputTo, "Assign Output To")

            Return _desc

        End Get
    End Property
    Public Property ClassName As String = "Run"
    Public Property ClassDesc As String = "Run A Program"
    <Newtonsoft.Json.JsonIgnore>
    <LiteDB.BsonIgnore>
    Public Property ClassGroup As String = "System"

    Public Property FilePath As String = ""
    Public Property UserName As String = ""
    Public Property Password As String = ""
    Public Property Domain As String = ""
    Public Property Parameters As String = ""
    Public Property SetEnvironmentVars As Boolean
    Public Property RedirectOutput As Boolean
    Public Property WaitForExit As Boolean
    ''' <summary>
    ''' The default is 30000 milliseconds, which is 30 seconds.
    ''' </summary>
    Public Property WaitForMs As Integer = 30000
    Public Property RunViaStudio As Boolean
    Public Property RunViaStudioUserName As String = ""
    Public Property AssignOutputTo As String = ""

    ''' <summary>
    ''' These RunVia fields are marked only with BsonIgnore, so LiteDB leaves them out but the JSON
    ''' from ToString still includes them.
    ''' </summary>
    <LiteDB.BsonIgnore>
    Public Property RunViaMessageProcessorConnectionId As String = ""
    <LiteDB.BsonIgnore>
    Public Property RunViaMessageStoreId As String = ""
    <LiteDB.BsonIgnore>
    Public Property RunViaResult As String = ""
    <LiteDB.BsonIgnore>
    Public Property RunViaError As String = ""
    <LiteDB.BsonIgnore>
    Public Property RunViaComplete As Boolean

    Public Overrides Function ToString() As String
        Return Newtonsoft.Json.JsonConvert.SerializeObject(Me, TGlobals.JsonSettings)
    End Function
    Sub New()
        _id = TGlobals.UniqueKey
    End Sub

End Class
