''' <summary>
''' Returns the mail-merge field names of a .doc or .docx file as one string, each name followed by
''' a tab; a missing file, any other extension or any exception gives a text starting with "Error:".
''' </summary>
Public Class clsDocumentMergeGetFields
    Default Public ReadOnly Property [GetFields](ByVal InputDocument As String) As String
        Get
            Try
                If Not IO.File.Exists(InputDocument) Then
                    Return "Error: File Not Found"
                End If
                Dim sFields As String = ""
                ' The extension is compared in lower case, so "DOCX" is accepted too.
                Select Case FileNameExtension(InputDocument).ToLower
                    Case "doc", "docx"
                        GemBox.Document.ComponentInfo.SetLicense("YOUR-GEMBOX-DOCUMENT-LICENSE-KEY")

                        Dim aDocMergeFields As IEnumerable(Of String) = GemBox.Document.DocumentModel.Load(InputDocument).MailMerge.GetMergeFieldNames
                        For Each sActField As String In aDocMergeFields
                            sFields &= sActField & vbTab
                        Next
                        Return sFields
                End Select
                Return "Error: Document not supported."
            Catch
                Return String.Format("Error: {0}", Err.Description)
            End Try
        End Get
    End Property
End Class
