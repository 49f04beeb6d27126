' Five action definitions are held here: an SSH command, a text file read or write, a translation,
' a language detection and a text-to-speech request. Each class keeps its settings as public
' properties, and its constructor fills in defaults plus a new _id from UniqueKey.
' ActionDescription joins MarkUp and MarkUpAssignTo pieces into a one-line summary of the
' settings. ToString turns the whole object into JSON using the shared JsonSettings. ClassGroup
' and ActionDescription are marked to be skipped by both JSON and LiteDB, so stored copies carry
' neither.
#Region "Imports"
Imports Microsoft.VisualBasic

Imports System
Imports System.IO
Imports System.Web
Imports System.Drawing
Imports System.ServiceProcess

Imports LiteDB
Imports Newtonsoft.Json
#End Region

'Action SSH
Public Class clsActionSSH
    ''' <summary>
    ''' Filled from UniqueKey in the constructor and serialized with the other properties, so a
    ''' stored action keeps its key.
    ''' </summary>
    Public Property _id As String
    Public Property ClassName As String
    Public Property ClassDesc As String
    ''' <summary>
    ''' Left out of JSON and LiteDB documents, so its value comes from the constructor rather than
    ''' from stored data.
    ''' </summary>
    <JsonIgnore> <BsonIgnore>
    Public Property ClassGroup As String
    Public Property Host As String
    ''' <summary>
    ''' Held as a string rather than a number, with a default of "22".
    ''' </summary>
    Public Property Port As String
    Public Property UserName As String
    Public Property Password As String
    Public Property Command As String
    ''' <summary>
    ''' The constructor does not set this, so it stays at the Integer default of 0.
    ''' </summary>
    Public Property AuthType As Integer
    Public Property AssignTo As String
    ''' <summary>
    ''' ActionDescription shows AssignTo but not this error target.
    ''' </summary>
    Public Property AssignErrorTo As String

    Public Sub New()
        ClassName = "SSH"
        ClassDesc = "Execute Secure Shell Command"
        ClassGroup = "Network"
        Host = ""
        Port = "22"
        UserName = ""
        Password = ""
        Command = ""
        AssignTo = ""
        AssignErrorTo = ""
        Me._id = UniqueKey()
    End Sub

    <JsonIgnore> <BsonIgnore>
    Public ReadOnly Property ActionDescription As String
        Get
            ' The summary reads as command, "On", host, then the assign target; for example,
            ' Command "ls" and Host "srv" give the marked-up pieces "ls", "On", "srv".
            Return MarkUp(Command, Theme.SyntaxColor.Param1) _
            & MarkUp("On") _
            & MarkUp(Host, Theme.SyntaxColor.Param2) _
            & MarkUpAssignTo(AssignTo, "Assign Return To")
        End Get
    End Property

    Public Overrides Function ToString() As String
        ' Properties marked JsonIgnore are left out, so the output has no ClassGroup or
        ' ActionDescription.
        Return JsonConvert.SerializeObject(Me, JsonSettings)
    End Function

End Class


'Action TextFile
Public Class clsActionTextFile
    Public Property _id As String
    Public Property ClassName As String
    Public Property ClassDesc As String
    <JsonIgnore> <BsonIgnore>
    Public Property ClassGroup As String
    Public Property FileName As String
    Public Property Append As Boolean
    Public Property Backup As Boolean
    Public Property Text As String
    ''' <summary>
    ''' Selects the mode: True (the default) writes and False reads, and ActionDescription branches
    ''' on it.
    ''' </summary>
    Public Property WriteTo As Boolean
    ''' <summary>
    ''' Kept as strings; an empty value is shown as "Start" or "End" in the summary.
    ''' </summary>
    Public Property ReadLineFrom As String
    Public Property ReadLineTo As String
    Public Property Format As Integer
    Public Property LineTerminator As String
    Public Property AssignTo As String
    Public Property AssignLineCountTo As String
    ''' <summary>
    ''' The constructor does not set this, so it stays False.
    ''' </summary>
    Public Property Binary As Boolean

    Public Sub New()
        ClassName = "TextFile"
        ClassDesc = "Read Or Write Text File"
        ClassGroup = "General"
        FileName = ""
        Append = True
        Backup = False
        Text = ""
        WriteTo = True
        ReadLineFrom = ""
        ReadLineTo = ""
        Format = 3
        LineTerminator = "CRLF"
        AssignTo = ""
        AssignLineCountTo = ""
        Me._id = UniqueKey()
    End Sub
    <JsonIgnore> <BsonIgnore>
    Public ReadOnly Property ActionDescription As String
        Get
            Dim str As String = MarkUp(FileName, Theme.SyntaxColor.Param1)
            ' In write mode only the Append and Backup flags are shown; the line range and
            ' line-count target appear only in read mode.
            If WriteTo Then
                str = str & MarkUp("(Write)", Theme.SyntaxColor.Param2)
                If Append Then str = str & MarkUp("(Append)", Theme.SyntaxColor.Param3)
                If Backup Then str = str & MarkUp("(Make Backup)", Theme.SyntaxColor.Param3)
            Else
                If Not String.IsNullOrEmpty(ReadLineFrom) Or Not String.IsNullOrEmpty(ReadLineTo) Then
                    str = str & MarkUp("Lines")
                    If Not String.IsNullOrEmpty(ReadLineFrom) Then
                        str = str & MarkUp(ReadLineFrom, Theme.SyntaxColor.Param2)
                    Else
                        str = str & MarkUp("Start", Theme.SyntaxColor.Param2)
                    End If
                    str = str & MarkUp("-")
                    If Not String.IsNullOrEmpty(ReadLineTo) Then
                        str = str & MarkUp(ReadLineTo, Theme.SyntaxColor.Param2)
                    Else
                        str = str & MarkUp("End", Theme.SyntaxColor.Param2)
                    End If
                End If
                ' Added even when no range is set, so a read always lists its line-count target.
                str = str & MarkUpAssignTo(AssignLineCountTo, "Assign Line Count")
            End If
            ' Appended in both modes, after the mode-specific parts.
            str = str & MarkUpAssignTo(AssignTo, "Assign To")
            Return str
        End Get
    End Property
    Public Overrides Function ToString() As String
        Return JsonConvert.SerializeObject(Me, JsonSettings)
    End Function

End Class


'Action Translate
Public Class clsActionTranslate
    Public Property _id As String
    Public Property ClassName As String
    Public Property ClassDesc As String
    <JsonIgnore> <BsonIgnore>
    Public Property ClassGroup As String
    Public Property FromLang As String
    Public Property ToLang As String
    Public Property Text As String
    Public Property IsHTML As Boolean
    Public Property PreservePlainTextFormatting As Boolean
    Public Property AssignTo As String


    Public Sub New()
        ClassName = "Translate"
        ClassDesc = "Translate"
        ClassGroup = "Location"
        FromLang = "en"
        ToLang = ""
        Text = ""
        AssignTo = ""
        Me._id = UniqueKey()
    End Sub

    <JsonIgnore> <BsonIgnore>
    Public ReadOnly Property ActionDescription As String
        Get
            ' Text under 100 characters is shown with a leading space, and longer text as a count,
            ' so 250 characters shows "250 Characters". IIf returns Object, hence the ToString
            ' calls. An empty FromLang is shown as "Auto" instead of being passed to LanguageName.
            Return MarkUp(IIf(Text.Length < 100, " " & Text, Text.Length.ToString & " Characters").ToString, Theme.SyntaxColor.Param1) _
            & MarkUp("From Language") _
            & MarkUp(IIf(FromLang.Length > 0, LanguageName(FromLang), "Auto").ToString, Theme.SyntaxColor.Param2) _
            & MarkUp("To") _
            & MarkUp(LanguageName(ToLang), Theme.SyntaxColor.Param2) _
            & MarkUpAssignTo(AssignTo, "Assign To")
        End Get
    End Property

    Public Overrides Function ToString() As String
        Return JsonConvert.SerializeObject(Me, JsonSettings)
    End Function

End Class


'Action Translate Detect
Public Class clsActionTranslateDetect
    Public Property _id As String
    Public Property ClassName As String
    Public Property ClassDesc As String
    <JsonIgnore> <BsonIgnore>
    Public Property ClassGroup As String
    Public Property Text As String
    Public Property AssignTo As String

    Public Sub New()
        ClassName = "TranslateDetect"
        ClassDesc = "Detect Language"
        ClassGroup = "Location"
        Text = ""
        AssignTo = ""
        Me._id = UniqueKey()
    End Sub

    <JsonIgnore> <BsonIgnore>
    Public ReadOnly Property ActionDescription As String
        Get
            ' Uses the same 100-character cut-off as the Translate summary: short text is shown in
            ' full and long text as a character count.
            Return MarkUp(IIf(Text.Length < 100, " " & Text, Text.Length.ToString & " Characters").ToString, Theme.SyntaxColor.Param1) _
            & MarkUpAssignTo(AssignTo, "Assign Language Code To")
        End Get
    End Property

    Public Overrides Function ToString() As String
        Return JsonConvert.SerializeObject(Me, JsonSettings)
    End Function

End Class

'Action Translate Speak
Public Class clsActionTranslateSpeak
    Public Property _id As String
    Public Property ClassName As String
    Public Property ClassDesc As String
    <JsonIgnore> <BsonIgnore>
    Public Property ClassGroup As String
    Public Property ToLang As String
    Public Property Text As String
    Public Property AssignTo As String
    ''' <summary>
    ''' The constructor does not set this, so it stays at 0.
    ''' </summary>
    Public Property Format As Integer
    Public Property Gender As String

    Public Sub New()
        ClassName = "TranslateSpeak"
        ClassDesc = "Speak Text"
        ClassGroup = "Location"
        ToLang = ""
        Text = ""
        AssignTo = ""
        Gender = "Female"
        Me._id = UniqueKey()
    End Sub

    <JsonIgnore> <BsonIgnore>
    Public ReadOnly Property ActionDescription As String
        Get
            Return MarkUp(IIf(Text.Length < 100, " " & Text, Text.Length.ToString & " Characters").ToString, Theme.SyntaxColor.Param1) _
            & MarkUp("In") _
            & MarkUp(LanguageName(ToLang), Theme.SyntaxColor.Param2) _
            & MarkUpAssignTo(AssignTo, "Assign URL To")
        End Get
    End Property

    Public Overrides Function ToString() As String
        Return JsonConvert.SerializeObject(Me, JsonSettings)
    End Function

End Class
