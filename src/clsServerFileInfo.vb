' Records a file's full name, length and modified date for compact JSON. Name returns the text
' after the last backslash, so "C:\a\b.txt" gives "b.txt".
Imports Newtonsoft.Json

Public Class clsServerFileInfo
    Public Property FullName As String
    Public Property Length As Long
    Public Property ModifiedDate As Date

    Public ReadOnly Property Name As String
        Get
            Dim i As Integer = FullName.LastIndexOf("\")
            ' A backslash at position zero, or no backslash at all, returns the full name
            ' unchanged.
            If i > 0 Then
                Return FullName.Substring(i + 1)
            Else
                Return FullName
            End If
        End Get
    End Property

    Public Overrides Function ToString() As String
        Return JsonConvert.SerializeObject(Me, TGlobals.JsonSettingsCompressed)
    End Function

End Class
