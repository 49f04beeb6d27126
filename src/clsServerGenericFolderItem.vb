''' <summary>
''' Describes one file or directory in a folder listing and derives display texts from its fields.
''' Size text appears only for positive sizes, date text only for files, and folders get a fixed
''' type name.
''' </summary>
Public Class clsServerGenericFolderItem

    Public Property Id As String
    Public Property ParentId As String
    Public Property IsDirectory As Boolean
    Public Property Name As String = ""
    Public Property LastModified As Date
    Public Property Size As Long

    Dim strPath As String = ""
    Public Property Path As String
        Get
            ' A directory path gets a trailing forward slash if it lacks one, and an empty
            ' directory path stays empty. File paths come back exactly as set.
            If IsDirectory Then
                If strPath.Length > 0 Then
                    Return strPath.AppendForwardSlashIfMissing
                Else
                    Return ""
                End If
            Else
                Return strPath
            End If
        End Get
        Set(value As String)
            strPath = value
        End Set
    End Property

    Public ReadOnly Property SizeText As String
        Get
            If Size > 0 Then
                Return Size.FormatFileSize
            Else
                Return ""
            End If
        End Get
    End Property

    Public ReadOnly Property LastModifiedText As String
        Get
            If IsDirectory = False Then
                ' The "g" format gives the short date and short time in the current culture.
                Return LastModified.ToString("g")
            Else
                Return ""
            End If
        End Get
    End Property


    Public ReadOnly Property FileType As String
        Get
            If IsDirectory Then
                Return "File folder"
            Else
                Return Name.FileTypeName
            End If
        End Get
    End Property
End Class
