' Describes a directory by its path, with lists of files and subdirectories that are both typed as
' clsServerFileInfo. The constructor starts both lists empty rather than Nothing.
Imports Newtonsoft.Json

''' <summary>
''' Defines a directory info object.
''' </summary>
Public Class clsServerDirectoryInfo
    Public Sub New()
        Path = ""
        Files = New List(Of clsServerFileInfo)
        SubDirectories = New List(Of clsServerFileInfo)
    End Sub

    Public Property Path As String

    Public Property Files As List(Of clsServerFileInfo)
    Public Property SubDirectories As List(Of clsServerFileInfo)

    Public Overrides Function ToString() As String
        Return JsonConvert.SerializeObject(Me, TGlobals.JsonSettingsCompressed)
    End Function

End Class
