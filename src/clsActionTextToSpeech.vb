''' <summary>
''' Holds the settings for a text-to-speech step: the text, voice, target folder and file name, a
''' delete-after flag, a MakeUnique flag, and the variable that receives the saved path.
''' ActionDescription builds a marked-up summary of these settings. Text under 100 characters is
''' shown in full after a leading space, while longer text is shown as its length, so 250 characters
''' display as "250 Characters". The folder gets a backslash appended if missing before the file
''' name, and "(Delete After)" appears only when DeleteAfter is set. ToString serializes the
''' settings with the shared JSON settings.
''' </summary>
Public Class clsActionTextToSpeech
    Public Property _id As String = ThinkAutomationCoreClasses.TGlobals.UniqueKey
    Public Property ClassName As String = "TextToSpeech"
    Public Property ClassDesc As String = "Text To Speech"
    <Newtonsoft.Json.JsonIgnore()> <LiteDB.BsonIgnore()> Public Property ClassGroup As String = "General"
    Public Property Text As String = ""
    Public Property Voice As String = ""
    Public Property SaveToFolder As String = ""
    Public Property SaveToName As String = ""
    Public Property AssignTo As String = ""
    Public Property DeleteAfter As Boolean
    Public Property MakeUnique As Boolean
    <Newtonsoft.Json.JsonIgnore()> <LiteDB.BsonIgnore()> Public ReadOnly Property ActionDescription As String
        Get
            Return ThinkAutomationCoreClasses.TGlobals.MarkUp(IIf(Me.Text.Length < 100, " " & Me.Text, Me.Text.Length.ToString & " Characters").ToString, ThinkAutomationCoreClasses.TGlobals.Theme.SyntaxColor.Param1) &
                ThinkAutomationCoreClasses.TGlobals.MarkUp("With Voice") & ThinkAutomationCoreClasses.TGlobals.MarkUp(Me.Voice, ThinkAutomationCoreClasses.TGlobals.Theme.SyntaxColor.Param2) &
                ThinkAutomationCoreClasses.TGlobals.MarkUp("Save To") & ThinkAutomationCoreClasses.TGlobals.MarkUp(Me.SaveToFolder.AppendBackSlashIfMissing & Me.SaveToName, ThinkAutomationCoreClasses.TGlobals.Theme.SyntaxColor.Param2) &
                IIf(Me.DeleteAfter, ThinkAutomationCoreClasses.TGlobals.MarkUp("(Delete After)", ThinkAutomationCoreClasses.TGlobals.Theme.SyntaxColor.Param3), "").ToString() & ThinkAutomationCoreClasses.TGlobals.MarkUpAssignTo(Me.AssignTo, "Assign Saved Path To")
        End Get
    End Property
    Public Overrides Function ToString() As String
        Return Newtonsoft.Json.JsonConvert.SerializeObject(Me, ThinkAutomationCoreClasses.TGlobals.JsonSettings)
    End Function
End Class
