' Settings that say which files, and optionally which message attachments, an action works on,
' along with a password and three yes/no options. Files can be filled directly or through
' FilesCommaSeparated, whose setter splits, trims and de-duplicates the entries and drops
' attachment placeholder tokens when the matching attachment flag is set. ActionDescription and
' HasFiles read the same state to produce display markup and a yes/no answer. Members marked
' JsonIgnore and BsonIgnore are computed and kept out of JSON and LiteDB storage.
Imports LiteDB
Imports Newtonsoft.Json

Public Class clsActionFileSelection

    ''' <summary>
    ''' Backing list for Files; the constructor creates an empty one so Count, Clear and Add work
    ''' from the start.
    ''' </summary>
    Dim _Files As List(Of String)
    Property Files As List(Of String)

        Get
            Return _Files
        End Get
        Set(value As List(Of String))
            _Files = value
        End Set
    End Property
    Dim _Password As String = ""
    Property Password As String
        Get
            Return _Password
        End Get
        Set(value As String)
            _Password = value
        End Set
    End Property
    Dim _IncludeAttachments As Boolean

    Property IncludeAttachments As Boolean
        Get
            Return _IncludeAttachments
        End Get
        Set(value As Boolean)
            _IncludeAttachments = value
        End Set
    End Property
    ''' <summary>
    ''' The default mask "*.*" counts as non-empty, so switching on either attachment flag is enough
    ''' for HasFiles to return True.
    ''' </summary>
    Dim _AttachmentsMask As String = "*.*"

    Property AttachmentsMask As String
        Get
            Return _AttachmentsMask
        End Get
        Set(value As String)
            _AttachmentsMask = value
        End Set
    End Property
    Dim _AttachmentsIncludeInline As Boolean

    Property AttachmentsIncludeInline As Boolean
        Get
            Return _AttachmentsIncludeInline
        End Get
        Set(value As Boolean)
            _AttachmentsIncludeInline = value
        End Set
    End Property
    Dim _EnsureUnique As Boolean

    Property EnsureUnique As Boolean
        Get
            Return _EnsureUnique
        End Get
        Set(value As Boolean)
            _EnsureUnique = value
        End Set
    End Property
    Dim _SkipIfSame As Boolean
    Property SkipIfSame As Boolean

        Get
            Return _SkipIfSame
        End Get
        Set(value As Boolean)
            _SkipIfSame = value
        End Set
    End Property
    Dim _DeleteAfterProcessing As Boolean
    Property DeleteAfterProcessing As Boolean
        Get
            Return _DeleteAfterProcessing
        End Get
        Set(value As Boolean)
            _DeleteAfterProcessing = value
        End Set
    End Property
    Sub New()

        Files = New List(Of String)

    End Sub
    <JsonIgnore, BsonIgnore>
    Public ReadOnly Property ActionDescription As String

        Get

            ' Builds the text from MarkUp pieces: "File" or "Files" followed by the
            ' comma-separated list, then "And" only when files are already present, then
            ' "Attachments" with the mask. Inline attachments are not mentioned. With no files and
            ' IncludeAttachments off, the result is an empty string.
            Dim sRet As String = ""

            If Files.Count > 0 Then
                sRet = TGlobals.MarkUp("File" & IIf(Files.Count > 1, "s", "").ToString, "", False) & TGlobals.MarkUp(FilesCommaSeparated, TGlobals.Theme.SyntaxColor.Param2, False)
            End If

            If IncludeAttachments Then
                If Files.Count > 0 Then
                    sRet &= TGlobals.MarkUp("And", "", False)
                End If
                sRet &= TGlobals.MarkUp("Attachments", "", False) & TGlobals.MarkUp(AttachmentsMask, TGlobals.Theme.SyntaxColor.Param2, False)
            End If

            Return sRet

        End Get

    End Property
    ''' <summary>
    ''' True when the list has entries, or when either attachment flag is on with a non-empty mask.
    ''' For example, no files plus AttachmentsIncludeInline with mask "*.pdf" gives True. Any
    ''' exception, such as a mask of Nothing, gives False.
    ''' </summary>
    <JsonIgnore, BsonIgnore>
    Public ReadOnly Property HasFiles As Boolean
        Get
            Try
                If Files IsNot Nothing Then
                    If Files.Count > 0 Then Return True
                End If
                If (IncludeAttachments = True Or AttachmentsIncludeInline = True) AndAlso AttachmentsMask.Length > 0 Then Return True
                Return False
            Catch
                Return False
            End Try
        End Get
    End Property
    <JsonIgnore, BsonIgnore> Public Property FilesCommaSeparated As String
        Get
            Return ExtensionMethods.CSVFromList(Files, "")
        End Get
        Set(value As String)
            ' The setter replaces the list instead of appending to it, and a null or empty value
            ' leaves the list empty.
            Files.Clear()
            If Not String.IsNullOrEmpty(value) Then
                Dim arr As List(Of String) = ExtensionMethods.SplitCSVToList(value, False, ",")
                For Each Element As String In arr
                    ' When a flag is on with a non-empty mask, its placeholder tokens are matched
                    ' without regard to case and blanked, so the length check below drops them.
                    If IncludeAttachments And AttachmentsMask.Length > 0 Then
                        Select Case Element.ToLower
                            Case "%msg_attachments%", "%msg_attachmentssavedto%"
                                Element = ""
                        End Select
                    End If
                    If AttachmentsIncludeInline And AttachmentsMask.Length > 0 Then
                        Select Case Element.ToLower
                            Case "%msg_attachmentsinline%", "%msg_attachmentsinlinesavedto%"
                                Element = ""
                        End Select
                    End If
                    Element = Element.Trim
                    ' The Contains check is case-sensitive, so "A.txt" and "a.txt" are both kept,
                    ' while a repeated "a.txt" is added only once.
                    If Element.Length > 0 AndAlso Not Files.Contains(Element) Then Files.Add(Element)
                Next
            End If
        End Set
    End Property
End Class
