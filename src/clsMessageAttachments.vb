Imports Newtonsoft.Json

''' <summary>
''' The attached files (or the inline related items) of a message.
''' </summary>
Public Class clsMessageAttachments
    Public Property Items As New List(Of clsMessageAttachment)

    Public Sub Add(Attachment As clsMessageAttachment)
        Items.Add(Attachment)
    End Sub

    Public Sub Clear()
        Items.Clear()
    End Sub

    <JsonIgnore>
    Public ReadOnly Property Count As Integer
        Get
            Return Items.Count
        End Get
    End Property

    ''' <summary>
    ''' The file names, one a line (CRLF between them).
    ''' </summary>
    <JsonIgnore>
    Public ReadOnly Property FileListCR As String
        Get
            Return String.Join(vbCrLf, Items.Select(Function(A) A.Name))
        End Get
    End Property

    ''' <summary>
    ''' The paths the files were saved to, one a line. Files not saved are left out.
    ''' </summary>
    <JsonIgnore>
    Public ReadOnly Property SavedToCR As String
        Get
            Return String.Join(vbCrLf, Items.Where(Function(A) Not String.IsNullOrEmpty(A.SavedTo)).Select(Function(A) A.SavedTo))
        End Get
    End Property

    ''' <summary>
    ''' Comma-separated names with their sizes, for example "a.pdf (1.2 KB),b.txt".
    ''' </summary>
    <JsonIgnore>
    Public ReadOnly Property FileListWithSize As String
        Get
            Return String.Join(",", Items.Select(Function(A) A.NameAndSize))
        End Get
    End Property
End Class
