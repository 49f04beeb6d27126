''' <summary>
''' Holds the settings for an action that encrypts or decrypts either a text value or a file, chosen
''' by Encrypt and IsFile. In text mode, Value, EncodingMode and AssignTo apply. In file mode, the
''' source and save file names and paths, DeleteAfter and AssignTo apply. ActionDescription reads
''' IsFile at each step, so the summary shows only the fields for the current mode. ToString gives
''' the JSON form, without the ignored properties.
''' </summary>
Public Class clsActionEncryption

    Public Property _id As String
    Public Property ClassName As String = "Encryption"
    Public Property ClassDesc As String = "Encryption"
    <Newtonsoft.Json.JsonIgnore>
    <LiteDB.BsonIgnore>
    Public Property ClassGroup As String = "General"

    Public Property Encrypt As Boolean = True
    Public Property Value As String = ""
    Public Property IsFile As Boolean
    Public Property KeyLength As Integer = 256
    Public Property EncodingMode As String = "base64"

    Public Property SecretKey As String = ""
    Public Property AssignTo As String = ""

    Public Property FileName As String = ""
    Public Property FilePath As String = ""
    Public Property SaveFileName As String = ""
    Public Property SaveFilePath As String = ""
    Public Property DeleteAfter As Boolean

    Sub New()
        _id = UniqueKey()
    End Sub

    <Newtonsoft.Json.JsonIgnore>
    <LiteDB.BsonIgnore>
    Public ReadOnly Property ActionDescription() As String
        Get

            ' IIf evaluates both of its branches, so both MarkUp calls run whichever mode is set.
            ' Only the chosen result is kept.
            Dim desc As String = MarkUp(IIf(Encrypt, "Encrypt", "Decrypt").ToString, "") &
                IIf(IsFile,
                    MarkUp(AppendBackSlashIfMissing(FilePath) & FileName, Theme.SyntaxColor.Param1),
                    MarkUp(Value, Theme.SyntaxColor.Param1)).ToString() &
                IIf(IsFile,
                    MarkUp("Save To") &
                    MarkUp(AppendBackSlashIfMissing(SaveFilePath) & SaveFileName, Theme.SyntaxColor.Param2),
                    "").ToString

            ' The encoding mode is shown only for text values, since the file branch describes its
            ' output by its save path.
            If IsFile = False Then desc += MarkUp("With") & MarkUp(EncodingMode, Theme.SyntaxColor.Param3) & MarkUp("Encoding")

            If IsFile Then desc += IIf(DeleteAfter, MarkUp("(Delete After)", Theme.SyntaxColor.Param3), "").ToString

            ' The same AssignTo label reads differently by mode. In file mode it says a filename
            ' is assigned.
            If IsFile Then
                desc += MarkUpAssignTo(AssignTo, "Assign Filename To")
            Else
                desc += MarkUpAssignTo(AssignTo, "Assign To")
            End If

            Return desc
        End Get
    End Property

    Public Overrides Function ToString() As String
        Return Newtonsoft.Json.JsonConvert.SerializeObject(Me, JsonSettings)
    End Function

End Class
