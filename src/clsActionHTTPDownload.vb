' Holds the settings of two web actions: downloading a file and issuing an HTTP GET. Each
' constructor creates a new key and an empty clsAuthType. Each class builds a marked-up, one-line
' description of itself for display from its settings. ToString serializes each class to JSON.
' ClassGroup and the computed properties carry JsonIgnore and BsonIgnore, so they are rebuilt from
' the stored settings rather than saved.
Imports Newtonsoft.Json
Imports LiteDB
Imports System.Dynamic
Imports System.Web

Public Class clsActionHTTPDownload
    Public Property _id As String
    Public Property ClassName As String = "HTTPDownload"
    Public Property ClassDesc As String = "Download File"
    <JsonIgnore, BsonIgnore>
    Public Property ClassGroup As String = "Web"
    Public Property URL As String = ""
    Public Property Auth As clsAuthType
    Public Property CustomHeaders As String = ""
    Public Property QueryStringParameters As String = ""
    Public Property AssignTo As String = ""
    Public Property DownloadPath As String = ""
    Public Property DownloadFile As String = ""
    Public Property MakeUnique As Boolean
    Public Property ConnectionTimeout As Integer = 30
    Public Property ResponseTimeout As Integer = 180
    Sub New()
        _id = UniqueKey()
        Auth = New clsAuthType
    End Sub

    <JsonIgnore, BsonIgnore>
    Public ReadOnly Property ActionDescription As String
        Get
            ' Builds "From <URL> To <path\file>". It adds "(Make Unique)" only when MakeUnique is
            ' set, and the assign label comes last. For example, DownloadPath "C:\Temp" with
            ' DownloadFile "a.txt" shows "C:\Temp\a.txt". IIf returns Object, which is why
            ' ToString is called on it.
            Return MarkUp("From", "", False) & MarkUp(URL, Theme.SyntaxColor.Param1, False) & MarkUp("To", "", False) & MarkUp(AppendSlash(DownloadPath) & DownloadFile, Theme.SyntaxColor.Param1, False) & IIf(MakeUnique, MarkUp("(Make Unique)", Theme.SyntaxColor.Param2, False), "").ToString & MarkUpAssignTo(AssignTo, "Assign Path To")
        End Get
    End Property
    ''' <summary>
    ''' Adds a trailing backslash only when one is missing, so "C:\Temp" becomes "C:\Temp\" and
    ''' "C:\Temp\" stays the same. An empty path becomes "\".
    ''' </summary>
    Private Function AppendSlash(Path As String) As String
        If Right(Path, 1) <> "\" Then
            Return Path & "\"
        Else
            Return Path
        End If
    End Function

    Overrides Function ToString() As String
        Return JsonConvert.SerializeObject(Me, JsonSettings)
    End Function
End Class

Public Class clsActionHTTPGet
    Public Property _id As String
    Public Property ClassName As String = "HTTPGet"
    Public Property ClassDesc As String = "HTTP Get"
    <JsonIgnore, BsonIgnore>
    Public Property ClassGroup As String = "Web"
    Public Property URL As String = ""
    Public Property Auth As clsAuthType
    Public Property CustomHeaders As String = ""
    Public Property QueryStringParameters As String = ""
    Public Property AssignTo As String = ""
    Public Property AssignTitleTo As String = ""
    Public Property AssignDescriptionTo As String = ""
    Public Property AssignHttpStatusTo As String = ""
    Public Property AssignHeadersTo As String = ""
    Public Property ConvertOption As Integer
    Public Property Cache As Boolean
    Public Property CacheMinutes As Integer = 1440
    Public Property ConnectionTimeout As Integer = 30
    Public Property ResponseTimeout As Integer = 30
    Public Property ThrowErrorOnHttpError As Boolean = True
    Sub New()
        _id = UniqueKey()
        Auth = New clsAuthType
    End Sub
    <JsonIgnore, BsonIgnore>
    Public ReadOnly Property ActionDescription As String
        Get
            Dim s As String = MarkUp("From", "", False) & MarkUp(URL, Theme.SyntaxColor.Param1, False)
            ' Auth is checked for Nothing before use. The auth type text is shown only for a type
            ' other than authNone.
            If Auth IsNot Nothing Then
                If Auth.AuthType <> ActionAuthType.authNone Then
                    s &= MarkUp($"({Auth.AuthTypeText})", Theme.SyntaxColor.Param2, False)
                End If
            End If
            ' A ConvertOption of 0 means no conversion and adds nothing. For example, 2 appends
            ' "Convert" followed by the unquoted "To XML". A positive value above 9 still adds the
            ' "Convert" label, but with empty text.
            If ConvertOption > 0 Then
                s &= MarkUp("Convert", "", False) & MarkUpUnQuoted(ConvertType, Theme.SyntaxColor.Param3, False)
            End If
            ' Status, title and description targets are listed before the main AssignTo target.
            ' AssignHeadersTo does not appear in the description.
            s &= MarkUpAssignTo(AssignHttpStatusTo, "Assign Status Code To")
            s &= MarkUpAssignTo(AssignTitleTo, "Assign Title To")
            s &= MarkUpAssignTo(AssignDescriptionTo, "Assign Description To")
            s &= MarkUpAssignTo(AssignTo, "Assign To")
            Return s
        End Get
    End Property
    <JsonIgnore, BsonIgnore>
    Public ReadOnly Property ConvertType As String
        Get
            ' Maps the stored integer to display text. 0, negative numbers and numbers above 9 all
            ' give an empty string.
            Select Case ConvertOption
                Case 1
                    Return "To Plain Text"
                Case 2
                    Return "To XML"
                Case 3
                    Return "CSS To InLine Styles"
                Case 4
                    Return "Relative Links To Absolute Links"
                Case 5
                    Return "CSS To Inline And Relative Links To Absolute"
                Case 6
                    Return "To XML (Drop Formatting)"
                Case 7
                    Return "To Json (Drop Formatting)"
                Case 8
                    Return "XML To Json"
                Case 9
                    Return "To Markdown"
                Case Else
                    Return ""
            End Select
        End Get
    End Property
    Overrides Function ToString() As String
        Return JsonConvert.SerializeObject(Me, JsonSettings)
    End Function
End Class
