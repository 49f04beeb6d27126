' Holds the settings for one JSON-reading action: the source (a URL or inline data), auth,
' headers, query parameters, element paths and assignment targets. It builds a display description
' and serializes itself to JSON.
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Converters
Imports LiteDB

Public Class clsActionJSONGet
    Property _id As String
    Public Property ClassName As String = "JSONGet"
    Public Property ClassDesc As String = "Read JSON Document"
    ''' <summary>
    ''' Ignored by both JSON and LiteDB, so ClassGroup is not stored and keeps its initializer value
    ''' on load.
    ''' </summary>
    <JsonIgnore>
    <BsonIgnore>
    Public Property ClassGroup As String = "Json"

    Public Property URL As String = ""
    Public Property UseData As Boolean
    Public Property Data As String = ""
    Public Property Auth As clsAuthType

    Public Property AssignTo As String = ""
    Public Property AssignHttpStatusTo As String = ""
    Public Property ElementPaths As String = ""
    Public Property CustomHeaders As String = ""
    Public Property QueryStringParameters As String = ""

    Public Sub New()
        _id = TGlobals.UniqueKey
        Auth = New clsAuthType
    End Sub

    <JsonIgnore>
    <BsonIgnore>
    Public ReadOnly Property ActionDescription As String
        Get
            ' IIf returns Object and evaluates both branches, hence the ToString. When UseData is
            ' true, Data is shown instead of URL.
            Return TGlobals.MarkUp("From", "", False) & IIf(UseData, TGlobals.MarkUp(Data, TGlobals.Theme.SyntaxColor.Param1, False), TGlobals.MarkUp(URL, TGlobals.Theme.SyntaxColor.Param1, False)).ToString & TGlobals.MarkUpAssignTo(AssignTo, "Assign To")
        End Get
    End Property
    <JsonIgnore>
    <BsonIgnore>
    Public ReadOnly Property ElementPathsFormatString As String
        Get
            Return "Full XPath,String(200)|%Assign Value To"
        End Get
    End Property

    Overrides Function ToString() As String
        ' Uses the shared TGlobals settings, so the properties marked JsonIgnore are left out.
        Return JsonConvert.SerializeObject(Me, TGlobals.JsonSettings)
    End Function
End Class
