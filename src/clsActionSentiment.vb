''' <summary>
''' Two action records, one for scoring sentiment and one for training it, each holding string
''' settings, building a coloured one-line summary through the TGlobals markup helpers, and
''' serializing itself to JSON in ToString. clsActionSentimentGet scores Value against
''' SentimentClassName and has three assignment targets. clsActionSentimentLearn feeds LearnValue
''' into the class under a numbered LearnOption. Both mark ClassGroup and ActionDescription to be
''' skipped by Newtonsoft.Json and LiteDB, so those come from code rather than from stored data.
''' </summary>
Public Class clsActionSentimentGet
    Public Property _id As String
    Public Property ClassName As String = "SentimentGet"
    Public Property ClassDesc As String = "Score Sentiment"
    <Newtonsoft.Json.JsonIgnore(), LiteDB.BsonIgnore()> _
    Public Property ClassGroup As String = "AI"
    Public Property SentimentClassName As String = ""
    Public Property Value As String = ""
    Public Property AssignTo As String = ""
    Public Property AssignTokensTo As String = ""
    Public Property AssignHTMLTo As String = ""

    Public Sub New()
        _id = TGlobals.UniqueKey
    End Sub

    <Newtonsoft.Json.JsonIgnore(), LiteDB.BsonIgnore()> _
    Public ReadOnly Property ActionDescription As String

        Get
            ' The parts are joined in a fixed order: value, class, then the tokens, HTML and main
            ' assignment targets. Each part is passed separately to MarkUp or MarkUpAssignTo with
            ' its own theme colour.
            ActionDescription = TGlobals.MarkUp("For", "", False) & TGlobals.MarkUp(Value, TGlobals.Theme.SyntaxColor.Param1, False) & TGlobals.MarkUp("In Class", "", False) & TGlobals.MarkUp(SentimentClassName, TGlobals.Theme.SyntaxColor.Param3, False) &
                TGlobals.MarkUpAssignTo(AssignTokensTo, "Assign Relevant Tokens To") & _
                TGlobals.MarkUpAssignTo(AssignHTMLTo, "Assign HTML To") & _
                TGlobals.MarkUpAssignTo(AssignTo, "Assign To")

        End Get
    End Property

    Public Overrides Function ToString() As String
        Return Newtonsoft.Json.JsonConvert.SerializeObject(Me, TGlobals.JsonSettings)
    End Function

End Class

Public Class clsActionSentimentLearn
    Public Property _id As String
    Public Property ClassName As String = "SentimentLearn"
    Public Property ClassDesc As String = "Train Sentiment"
    <Newtonsoft.Json.JsonIgnore(), LiteDB.BsonIgnore()>
    Public Property ClassGroup As String = "AI"
    Public Property SentimentClassName As String = ""
    Public Property LearnValue As String = ""
    Public Property LearnOption As Integer
    Public Property AssignTo As String = ""


    Public Sub New()
        _id = TGlobals.UniqueKey
    End Sub
    <Newtonsoft.Json.JsonIgnore(), LiteDB.BsonIgnore()>
    Public ReadOnly Property ActionDescription As String
        Get
            ' Under On Error Resume Next, a failing markup call skips only its own statement. The
            ' text already built in the implicit ActionDescription variable is still returned.
            On Error Resume Next

            ActionDescription = TGlobals.MarkUp("With", "", False) & TGlobals.MarkUp(LearnValue, TGlobals.Theme.SyntaxColor.Param1, False)
            ' LearnOption values 0 to 3 name the training mode. Any other number adds no mode
            ' text, so the summary goes straight from the value to the class; for example,
            ' LearnOption 7 gives only the With and In Class parts.
            Select Case LearnOption
                Case 0
                    ActionDescription += TGlobals.MarkUp("As Positive", TGlobals.Theme.SyntaxColor.Param2, False)
                Case 1
                    ActionDescription += TGlobals.MarkUp("As Negative", TGlobals.Theme.SyntaxColor.Label, False)
                Case 2
                    ActionDescription += TGlobals.MarkUp("Add Ignore Words", TGlobals.Theme.SyntaxColor.Param2, False)
                Case 3
                    ActionDescription += TGlobals.MarkUp("Clear All Tokens", TGlobals.Theme.SyntaxColor.Param2, False)
            End Select

            ActionDescription += TGlobals.MarkUp("In Class", "", False) & TGlobals.MarkUp(SentimentClassName, TGlobals.Theme.SyntaxColor.Param3, False)

            ActionDescription += TGlobals.MarkUpAssignTo(AssignTo, "Assign To")
        End Get
    End Property
    Public Overrides Function ToString() As String
        Return Newtonsoft.Json.JsonConvert.SerializeObject(Me, TGlobals.JsonSettings)
    End Function



End Class
