Imports Newtonsoft.Json
#Disable Warning IDE1006 ' Naming Styles

Public Class clsNugetPackageType
    Public Property name As String
End Class

Public Class clsNugetPackageVersion
    Public Property version As String
    Public Property downloads As Integer
    <JsonProperty("@id")>Public Property Id As String
End Class
#Enable Warning IDE1006 ' Naming Styles
