' Describes a file held in a built-in store, located by a database, collection and slash-separated
' Id that may begin with "$/", plus its size, upload date and MIME type. FileName, Parent and
' Parents derive path pieces from Id and are left out of JSON. Parents builds its list once and
' keeps it in strParentIds, so a later change to Id is not reflected there.
Imports Newtonsoft.Json
Public Class clsActionBuiltInStoreFileLink
    Public Property DatabaseName As String = ""
    Public Property CollectionName As String = ""
    Public Property Password As String = ""
    Public Property Id As String = ""
    Public Property Size As Long
    Public Property UploadDate As Date
    Public Property MimeType As String = ""
    ''' <summary>
    ''' Cache for Parents; Nothing until the first read.
    ''' </summary>
    Private strParentIds As List(Of String)
    <JsonIgnore>
    Public ReadOnly Property FileName As String
        Get
            Dim strId As String = Id
            ' For "$/docs/a/report.pdf" the prefix is dropped, leaving "docs/a/report.pdf", and
            ' the text after the last slash gives "report.pdf"; an Id with no slash is returned
            ' whole.
            If strId.StartsWith("$/") Then strId = strId.Substring(2)
            Dim i = strId.LastIndexOf("/")
            If i <> -1 Then
                Return strId.Substring(i + 1)
            Else
                Return strId
            End If
        End Get
    End Property

    <JsonIgnore>
    Public ReadOnly Property Parent As String
        Get
            Try
                Dim strParentId As String = Id.TrimStartIfEqualTo("$")
                Dim i = strParentId.LastIndexOf("/")
                ' Everything before the last slash is the parent; no slash gives an empty string,
                ' and any exception also yields an empty string.
                If i <> -1 Then
                    Return strParentId.Substring(0, i)
                Else
                    Return ""
                End If
            Catch
                Return ""
            End Try

        End Get
    End Property

    <JsonIgnore>
    Public ReadOnly Property Parents As List(Of String)
        Get
            Try
                If strParentIds Is Nothing Then
                    strParentIds = New List(Of String)
                    Dim strParentId As String = Id.TrimStartIfEqualTo("$")
                    Dim i = strParentId.LastIndexOf("/")
                    If i <> -1 Then
                        ' Each pass cuts at the last slash and records the prefix:
                        ' "docs/a/report.pdf" adds "docs/a", then "docs", and stops when no slash
                        ' is left; with a leading slash the loop stops at index 0, so an empty
                        ' root is not added.
                        Do
                            strParentId = strParentId.Substring(0, i)
                            strParentIds.Add(strParentId)
                            i = strParentId.LastIndexOf("/")
                        Loop While i > 0
                    End If

                End If
                Return strParentIds
            Catch
                ' On an exception a new empty list is returned and nothing is cached.
                Return New List(Of String)
            End Try
        End Get
    End Property

    Public Overrides Function ToString() As String
        Return JsonConvert.SerializeObject(Me, TGlobals.JsonSettings)
    End Function
End Class
