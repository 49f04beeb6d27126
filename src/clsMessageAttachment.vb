' Describes one attachment of a clsMessage: its display name, MIME type, file location on disk,
' and whether it is an attached message or a related inline item. Size, extension and base64
' content are worked out on demand from Name and Location. File operations report failures back to
' the owning message through AttachmentError. Properties marked JsonIgnore are left out when the
' attachment is serialized with Newtonsoft.Json.
Option Strict On
Imports System.IO
Imports Newtonsoft.Json
Public Class clsMessageAttachment
    ''' <summary>
    ''' Scratch index shared by FileNameWithoutExtension and FileExtension; it carries no meaning
    ''' between calls.
    ''' </summary>
    Dim DOT As Integer
    Dim intSize As Integer
    Dim strName As String = ""
    Private ReadOnly ThisMessage As clsMessage
    Public Property Name As String
        Get
            Return strName
        End Get
        Set(value As String)
            ' Null and empty input both store an empty string, so Name never returns Nothing.
            If String.IsNullOrEmpty(value) = False Then
                strName = value
            Else
                strName = ""
            End If
        End Set
    End Property
    Public Property ContentType As String = "" 'Such as 'image/jpeg' for jpegs
    '-----------------------------------------------------
    Public Property Location As String = ""
    Public Property SavedTo As String = ""
    Public Property RenameTo As String = ""
    Public Property Size As Integer
        Get
            ' Zero means unknown, so the length of the file at Location is looked up and cached; a
            ' genuinely zero-length file is looked up again on every read.
            If intSize = 0 Then intSize = CInt(GetFileLen(Location))
            Return intSize
        End Get
        Set(value As Integer)
            intSize = value
        End Set
    End Property
    '-----------------------------------------------------
    Public Property IsAttachedMessage As Boolean 'Indicates if attachment is attached message (otherwise it's an attached file)
    Public Property IsRelatedItem As Boolean
    Public Property RelatedContentID As String = ""
    <JsonIgnore>
    Public Property TempFileDeleted As Boolean
    '-----------------------------------------------------
    Public Sub New(ForMessage As clsMessage)
        ThisMessage = ForMessage
    End Sub
    Public ReadOnly Property NameAndSize As String
        Get
            ' A name such as "a.pdf" gets FormatFileSize's text appended in parentheses only when
            ' Size is above zero; otherwise the bare name is returned.
            If Size > 0 Then
                Return String.Format("{0} ({1})", Name, FormatFileSize(Size))
            Else
                Return Name
            End If
        End Get
    End Property
    Public ReadOnly Property FileNameWithoutExtension As String
        Get
            Try
                Dim TempName As String = ExtensionMethods.FileNameWithoutExtension(Name)
                ' Any "_(" found after the first character is cut off from there on, so a base
                ' name of "photo_(2)" yields "photo"; any exception yields an empty string.
                DOT = TempName.LastIndexOf("_(")
                If DOT > 0 Then
                    Return TempName.Substring(0, DOT)
                Else
                    Return TempName
                End If
            Catch
                Return ""
            End Try
        End Get
    End Property
    Public ReadOnly Property FileExtension As String
        Get
            DOT = Name.LastIndexOf(".")
            ' A dot at position zero does not count, so ".profile" gives "" while "report.pdf"
            ' gives "pdf".
            If DOT > 0 Then
                Return Name.Substring(DOT + 1) 'NO DOT
            Else
                Return ""
            End If
        End Get
    End Property
    <JsonIgnore>
    Public ReadOnly Property FileExists As Boolean
        Get
            Try
                If Location.Length > 0 Then
                    Return File.Exists(Location)
                Else
                    Return False
                End If
            Catch
                Return False
            End Try
        End Get
    End Property
    '-----------------------------------------------------
    Public Function Delete() As Boolean
        Try
            If FileExists = True Then
                File.Delete(Location)
                ' Set only after a successful delete; a missing file returns False and leaves the
                ' flag unchanged.
                TempFileDeleted = True
                Return True
            Else
                Return False
            End If
        Catch
            AttachmentError("Delete")
            Return False
        End Try
    End Function
    <JsonIgnore>
    Public ReadOnly Property Base64Data As String
        Get
            Try
                Return ReadFileToBase64(Location)
            Catch ex As Exception
                TGlobals.SystemError("clsMessageAttachment.Base64Data", "")
                Return ""
            End Try
        End Get
    End Property
    Private Sub AttachmentError(ByVal FromProc As String)
        ' Err holds the exception caught by the calling Catch block, so this must be called from
        ' inside that block.
        ThisMessage.LastError = String.Format("{0} From {1}", Err.Description, FromProc)
        ThisMessage.LastErrorNumber = Err.Number
    End Sub
End Class
