Imports Newtonsoft.Json
#Disable Warning IDE1006 ' Naming Styles

''' <summary>
''' A NuGet package as the search service returns it (the property names follow its JSON).
''' </summary>
Public Class clsNugetPackage
    Public Property id As String = ""
    Public Property version As String = ""
    Public Property description As String = ""
    Public Property totalDownloads As Long
    Public Property versions As List(Of clsNugetPackageVersion)
    Public Property packageTypes As List(Of clsNugetPackageType)

    ''' <summary>
    ''' Reads one entry of the search service's "data" array. Returns False, keeping nothing,
    ''' when the entry has no id or no version.
    ''' </summary>
    Public Function SetFromChilkatObject(Package As Chilkat.JsonObject) As Boolean
        Try
            Dim Read = JsonConvert.DeserializeObject(Of clsNugetPackage)(Package.Emit)
            If Read Is Nothing OrElse String.IsNullOrEmpty(Read.id) OrElse String.IsNullOrEmpty(Read.version) Then Return False
            id = Read.id
            version = Read.version
            description = If(Read.description, "")
            totalDownloads = Read.totalDownloads
            versions = Read.versions
            packageTypes = Read.packageTypes
            Return True
        Catch
            Return False
        End Try
    End Function
End Class

''' <summary>
''' The NuGet packages a script references.
''' </summary>
Public Class clsNugetPackages
    Public Property Items As New List(Of clsNugetPackage)
End Class
#Enable Warning IDE1006 ' Naming Styles
