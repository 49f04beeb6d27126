' Holds a sentiment classification action, made of the value it works on and an assignment target,
' which is persisted as a database document and as JSON and shown as marked-up text.
Imports System.ComponentModel
Imports Newtonsoft.Json
Imports LiteDB

Public Class clsActionSentimentClassify

    ' _id is a common property for db
    Public Property _id As String
    Public Property ClassName As String
    Public Property ClassDesc As String
    <BsonIgnore()>
    <JsonIgnore()>
    Public Property ClassGroup As String
    Public Property Value As String
    Public Property AssignTo As String

    Public Sub New()
        ClassName = "SentimentClassify"
        ClassDesc = "Classify Sentiment"
        ClassGroup = "AI"
        Value = ""
        AssignTo = ""
        _id = UniqueKey
    End Sub
    <BsonIgnore()>
    <JsonIgnore()>
    Public ReadOnly Property ActionDescription As String
        Get
            Return MarkUp("For", "", False) & MarkUp(Value, Theme.SyntaxColor.Param1, False) &
                   MarkUpAssignTo(AssignTo, "Assign To")

        End Get
    End Property

    ''' <summary>
    ''' Serializes to JSON with the shared JsonSettings; ClassGroup and ActionDescription are
    ''' excluded by their JsonIgnore attributes.
    ''' </summary>
    Public Overrides Function ToString() As String
        Return JsonConvert.SerializeObject(Me, JsonSettings)
    End Function

End Class
