''' <summary>
''' Holds the settings for a call to a SOAP web service: the endpoint address, method name, URIs,
''' parameter text and where to put the results. The constructor sets labels, a new clsAuthType and
''' a unique key. ActionDescription shows only the endpoint and the method, while ToString writes
''' every stored property to JSON.
''' </summary>
Public Class clsActionHTTPSoap

    ''' <summary>This class is used to call a soap web service</summary>
    Public Sub New()
        ClassDesc = "Call A Soap Web Service"
        ClassGroup = "Web"
        ' Auth is created here even though ActionDescription never reads it, so a new action
        ' always has a non-null auth object until something replaces it.
        Auth = New clsAuthType
        _id = TGlobals.UniqueKey
    End Sub

    'field defines
    Dim __id As String
    Public Property _id As String
        Get
            Return __id
        End Get
        Set(value As String)
            __id = value
        End Set
    End Property

    Public Property ClassName As String = "HTTPSoap"
    Public Property ClassDesc As String
    <Newtonsoft.Json.JsonIgnoreAttribute>
    <LiteDB.BsonIgnoreAttribute>
    Public Property ClassGroup As String

    'get the text markup for UI
    <Newtonsoft.Json.JsonIgnoreAttribute>
    <LiteDB.BsonIgnoreAttribute>
    Public ReadOnly Property ActionDescription As String
        Get
            'markup for script display
            Return TGlobals.MarkUp("At", "", False) & TGlobals.MarkUp(AsmxURL, TGlobals.Theme.SyntaxColor.Param1, False) & TGlobals.MarkUp($"({Method})", TGlobals.Theme.SyntaxColor.Param2, False)
        End Get
    End Property

    ''' <summary>
    ''' Unlike the HTTP post action, this description does not mention the auth type.
    ''' </summary>
    Public Property Auth As clsAuthType
    Public Property Method As String = ""
    Public Property MethodURI As String = ""
    Public Property ActionURI As String = ""
    Public Property AsmxURL As String = ""
    Public Property Parameters As String = ""
    Public Property ReturnedAssign As String = ""
    Public Property AssignTo As String = ""
    Public Property NameSpacePrefix As String = ""
    Public Property SOAPPacket As String = ""
    ''' <summary>
    ''' ValueFormat has no default and starts at 0; no mapping of its values appears in this class.
    ''' </summary>
    Public Property ValueFormat As Integer


    '-------------------------------------

    <Newtonsoft.Json.JsonIgnoreAttribute>
    <LiteDB.BsonIgnoreAttribute>
    Public ReadOnly Property ParametersFormatString As String
        Get
            ' Column layout string for Parameters, in the same pipe-delimited pattern as
            ' ReturnAssignFormatString.
            Return "Name,String(150)|%Value"
        End Get
    End Property

    <Newtonsoft.Json.JsonIgnoreAttribute>
    <LiteDB.BsonIgnoreAttribute>
    Public ReadOnly Property ReturnAssignFormatString As String
        Get
            ' Same layout as ParametersFormatString, except that the second column is labelled
            ' Assign To.
            Return "Name,String(150)|%Assign To"
        End Get
    End Property

    '------------------------------------------------------------

    Public Overrides Function ToString() As String
        ' The output leaves out ClassGroup, ActionDescription and the two format strings, because
        ' they are marked JsonIgnore.
        Return Newtonsoft.Json.JsonConvert.SerializeObject(Me, TGlobals.JsonSettings)
    End Function

End Class
