''' <summary>
''' Holds a piece of JSON text and the name of the target it should be assigned to, with a flag for
''' assigning it compressed. The constructor sets labels and a unique key. ActionDescription shows
''' the JSON and the target, and ToString serializes the action itself.
''' </summary>
Public Class clsActionJSON

    ''' <summary>This class is used to create json objects</summary>
    Public Sub New()
        ClassDesc = "Create JSON"
        ClassGroup = "Json"
        ' Unlike the other actions, this one has no Auth property, so none is created.
        _id = TGlobals.UniqueKey()
    End Sub

    '------------------------------------------------

    Dim __id As String
    Public Property _id As String
        Get
            Return __id
        End Get
        Set(value As String)
            __id = value
        End Set
    End Property

    Public Property ClassName As String = "JSON"
    Public Property ClassDesc As String
    <Newtonsoft.Json.JsonIgnoreAttribute>
    <LiteDB.BsonIgnoreAttribute>
    Public Property ClassGroup As String

    Public Property JSON As String = ""
    Public Property Helper As String = ""
    Public Property AssignTo As String = ""
    Public Property AssignCompressed As Boolean

    'get the text markup for UI
    <Newtonsoft.Json.JsonIgnoreAttribute>
    <LiteDB.BsonIgnoreAttribute>
    Public ReadOnly Property ActionDescription As String
        Get
            ' The whole JSON text is put into the markup with no shortening, so long JSON gives a
            ' long description.
            Return TGlobals.MarkUp(JSON, TGlobals.Theme.SyntaxColor.Param1, False) & TGlobals.MarkUpAssignTo(AssignTo, "Assign To")
        End Get
    End Property

    Public Overrides Function ToString() As String
        ' This serializes the action object, including its JSON string property, not the JSON
        ' content it holds.
        Return Newtonsoft.Json.JsonConvert.SerializeObject(Me, TGlobals.JsonSettings)
    End Function

End Class
