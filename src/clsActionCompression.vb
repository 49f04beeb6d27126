' A compression action holds the settings for zipping files into an archive or unpacking one, with
' Compress choosing the direction. ActionDescription turns the settings for that direction into
' marked-up text, and ToString serializes them to JSON. ClassGroup and the description are kept
' out of JSON and LiteDB storage.
Imports Newtonsoft.Json
''' <summary>
''' Compress files into ZIP file
''' </summary>
''' <remarks></remarks>
Public Class clsActionCompression
    Public Property _id As String
    Public Property ClassName As String 'Class name is the name of the underlying class used to perform the action
    Public Property ClassDesc As String
    <JsonIgnore, LiteDB.BsonIgnore>
    Public Property ClassGroup As String 'Used mainly for Search
    ''' <summary>
    ''' The defaults describe a compression of files matching *.* into a new zip file.
    ''' </summary>
    Public Property Compress As Boolean = True 'False means decompress
    Public Property ZipPath As String = ""
    Public Property ZipFile As String = ""
    Public Property FileMask As String = "*.*"
    Public Property FilePath As String = ""
    Public Property Attachments As Boolean
    Public Property SubFolders As Boolean


    Public Property CreateNew As Boolean = True
    Public Property Exclusions As String = ""
    Public Property Password As String = ""
    Public Property AssignTo As String = ""
    Public Property DeleteAfter As Boolean

    Public Sub New()
        Me.ClassName = "Compression"
        Me.ClassDesc = "Compression"
        Me.ClassGroup = "General"
        Me._id = TGlobals.UniqueKey
    End Sub

    <JsonIgnore, LiteDB.BsonIgnore>
    Public ReadOnly Property ActionDescription As String
        Get
            Dim sRet As String = ""

            If Me.Compress Then
                sRet = TGlobals.MarkUp("Compress")

                ' With Attachments set, only the mask follows the word Attachments. Otherwise
                ' FilePath and FileMask are joined through AppendBackSlashIfMissing, and a
                ' subfolder note is added when SubFolders is set.
                If Me.Attachments Then
                    sRet &= TGlobals.MarkUp("Attachments") & TGlobals.MarkUp(Me.FileMask, TGlobals.Theme.SyntaxColor.Param2)
                Else
                    sRet &= TGlobals.MarkUp((Me.FilePath.AppendBackSlashIfMissing() & Me.FileMask), TGlobals.Theme.SyntaxColor.Param2) & IIf(Me.SubFolders, TGlobals.MarkUp("(Including Subfolders)", TGlobals.Theme.SyntaxColor.Param3), "").ToString
                End If

                sRet &= TGlobals.MarkUp("To " & IIf(Me.CreateNew, "New ", "").ToString & "Zip File In")
                sRet &= TGlobals.MarkUp(Me.ZipPath.AppendBackSlashIfMissing() & Me.ZipFile, TGlobals.Theme.SyntaxColor.Param1)
            Else
                ' Decompression uses the same fields the other way round. ZipPath and ZipFile name
                ' the archive, FileMask follows Unzip, and FilePath is the target. Attachments,
                ' SubFolders and CreateNew are not shown here.
                sRet = TGlobals.MarkUp("Decompress Zip File")
                sRet &= TGlobals.MarkUp(Me.ZipPath.AppendBackSlashIfMissing() & Me.ZipFile, TGlobals.Theme.SyntaxColor.Param1)

                sRet &= TGlobals.MarkUp("Unzip")
                sRet &= TGlobals.MarkUp((Me.FileMask), TGlobals.Theme.SyntaxColor.Param2)
                sRet &= TGlobals.MarkUp("To")
                sRet &= TGlobals.MarkUp((Me.FilePath.AppendBackSlashIfMissing()), TGlobals.Theme.SyntaxColor.Param2)
            End If


            ' The assign label and the delete note both name the zip file when compressing and the
            ' decompressed files otherwise. For example, Compress False with DeleteAfter gives
            ' (Delete Decompressed Files After).
            sRet &= TGlobals.MarkUpAssignTo(Me.AssignTo, "Assign " & IIf(Me.Compress, "Zip File", "Decompressed Files").ToString & " To")

            If Me.DeleteAfter Then
                sRet &= TGlobals.MarkUp("(Delete " & IIf(Me.Compress, "Zip File", "Decompressed Files").ToString & " After)", TGlobals.Theme.SyntaxColor.Param3)
            End If

            Return sRet
        End Get
    End Property

    Public Overrides Function ToString() As String
        Return JsonConvert.SerializeObject(Me, TGlobals.JsonSettings)
    End Function

End Class
