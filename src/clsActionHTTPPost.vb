''' <summary>
''' Holds the settings for one HTTP request action and turns them into display markup and JSON. The
''' constructor fills in labels, an empty clsAuthType and a fresh key. ActionDescription builds its
''' text from PostTypeName, Url, Auth and the assign targets, so changing PostType changes both the
''' label and whether the binary file path is shown. Properties marked JsonIgnore and BsonIgnore are
''' derived from other fields or set only by the constructor, so ToString and LiteDB storage leave
''' them out.
''' </summary>
Public Class clsActionHTTPPost

    ''' <summary>This class is used to post content to a web server or web URL.</summary>
    Public Sub New()
        ClassDesc = "HTTP Post"
        ClassGroup = "Web"
        Auth = New clsAuthType
        ' Every new instance gets its own key from TGlobals.UniqueKey, and a loader can later
        ' replace it through the public _id setter.
        _id = TGlobals.UniqueKey()
    End Sub

    Dim __id As String
    Public Property _id As String
        Get
            Return __id
        End Get
        Set(value As String)
            __id = value
        End Set
    End Property

    Public Property ClassName As String = "HTTPPost"
    Public Property ClassDesc As String
    ''' <summary>
    ''' ClassGroup is never written to JSON or LiteDB, so its value comes from the constructor
    ''' rather than from stored data.
    ''' </summary>
    <Newtonsoft.Json.JsonIgnoreAttribute>
    <LiteDB.BsonIgnoreAttribute>
    Public Property ClassGroup As String

    'get the text markup for UI
    <Newtonsoft.Json.JsonIgnoreAttribute>
    <LiteDB.BsonIgnoreAttribute>
    Public ReadOnly Property ActionDescription As String
        Get
            Dim sMarkup As String = TGlobals.MarkUp($"({PostTypeName})", TGlobals.Theme.SyntaxColor.Param1, False)
            ' Only the binary-file type shows a path, placed between the type label and the URL;
            ' for example, with PostType 5 the text reads "(Stream Binary File)", then the path,
            ' then "To", then the URL.
            If PostType = 5 Then
                'bin file
                sMarkup &= TGlobals.MarkUp(BinaryStreamFilePath, TGlobals.Theme.SyntaxColor.Param2, False)
            End If
            sMarkup &= TGlobals.MarkUp("To", "", False) & TGlobals.MarkUp(Url, TGlobals.Theme.SyntaxColor.Param1, False)
            ' Auth is a settable property and can be Nothing, so it is checked before AuthType is
            ' read, and authNone adds no text.
            If Auth IsNot Nothing AndAlso Auth.AuthType <> ActionAuthType.authNone Then
                sMarkup &= TGlobals.MarkUp($"({Auth.AuthTypeText})", TGlobals.Theme.SyntaxColor.Param2, False)
            End If
            sMarkup &= TGlobals.MarkUpAssignTo(Me.AssignStatusTo, "Assign Status Code To")
            sMarkup &= TGlobals.MarkUpAssignTo(Me.AssignBodyTo, "Assign To")
            Return sMarkup
        End Get
    End Property

    '------------------------------------------

    Public Property Url As String = ""
    Public Property FormVariables As String = ""
    Public Property Auth As clsAuthType
    ''' <summary>
    ''' PostTypeName maps these codes to labels, and any value outside 0 to 6 gives an empty label.
    ''' </summary>
    Public Property PostType As Integer  '0=form, 1=json post, 2=json put, 3=custom, 4=json patch, 5=stream bin file, 6=delete
    Public Property JSONData As String = ""
    Public Property CustomData As String = ""
    Public Property CustomHeaders As String = ""
    Public Property QueryStringParameters As String = ""
    Public Property AssignStatusTo As String = ""
    Public Property AssignHeadersTo As String = ""
    Public Property AssignBodyTo As String = ""
    Public Property ConnectionTimeout As Integer = 30
    Public Property ResponseTimeout As Integer = 30
    ''' <summary>
    ''' BinaryMethod and BinaryStreamFilePath have no default and stay Nothing until they are set.
    ''' </summary>
    Public Property BinaryMethod As String
    Public Property BinaryStreamFilePath As String
    Public Property ThrowErrorOnHttpError As Boolean = True

    '---------------------------------------------

    <Newtonsoft.Json.JsonIgnoreAttribute>
    <LiteDB.BsonIgnoreAttribute>
    Public ReadOnly Property PostTypeName As String
        Get
            Dim sType As String
            Select Case PostType
                Case 0
                    sType = "Form"
                Case 1
                    sType = "Json POST"
                Case 2
                    sType = "Json PUT"
                Case 3
                    sType = "Custom"
                Case 4
                    sType = "Json PATCH"
                Case 5
                    sType = "Stream Binary File"
                Case 6
                    sType = "DELETE"
                ' An unknown PostType gives an empty name, so ActionDescription then shows just
                ' "()".
                Case Else
                    sType = ""
            End Select
            Return sType
        End Get
    End Property

    <Newtonsoft.Json.JsonIgnoreAttribute>
    <LiteDB.BsonIgnoreAttribute>
    Public ReadOnly Property CustomHeadersFormatString As String
        Get
            ' Returns a constant; the same pipe-delimited pattern, with entries such as
            ' Name,String(150), is used by the other format strings here.
            Return "Header Name,String(150)|%Value"
        End Get
    End Property

    <Newtonsoft.Json.JsonIgnoreAttribute>
    <LiteDB.BsonIgnoreAttribute>
    Public ReadOnly Property FormVariablesFormatString As String
        Get
            Return "Name,String(150)|%Value,String(270)|Type,String(50)"
        End Get
    End Property

    Public Overrides Function ToString() As String
        ' Uses the shared TGlobals.JsonSettings, and members marked JsonIgnore are left out of the
        ' result.
        Return Newtonsoft.Json.JsonConvert.SerializeObject(Me, TGlobals.JsonSettings)
    End Function

End Class
