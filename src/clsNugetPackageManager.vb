' Searches a NuGet v3 feed for packages. The service index at the source URL is fetched once, and
' its "resources" array is deserialized into endpoint records that stay cached until a different
' source URL is passed in. Search resolves the SearchQueryService endpoint, sends a GET with the
' search text, take=20 and prerelease=false, and builds a package from each entry of the returned
' "data" array that loads. Search returns Nothing on failure and leaves a message in LastError,
' while the endpoint helpers swallow exceptions and return False or an empty string.
Imports Newtonsoft.Json

Public Class clsNugetEndpoint
    <JsonProperty("@id")>
    Public Property Url As String
    <JsonProperty("@type")>
    Public Property Name As String
    Public Property Comment As String

End Class

Public Class clsNugetPackageManager

    Private strSourceUrl As String = "https://api.nuget.org/v3/index.json"
    Private strLastError As String = ""

    ''' <summary>
    ''' Cached endpoint list; Nothing or empty means the index must be fetched again.
    ''' </summary>
    Private EndPoints As List(Of clsNugetEndpoint)


    Private ReadOnly Property GetEndPoints As Boolean
        Get
            Try
                ' A populated cache short-circuits, so only the first lookup per source URL hits
                ' the network.
                If EndPoints IsNot Nothing AndAlso EndPoints.Count > 0 Then Return True
                Dim http As New clsHttpRest With {.Verb = "GET", .Accept = "application/json", .URL = strSourceUrl}
                Dim strJson = http.SendRequest()
                If http.LastStatusSuccess Then
                    Dim ObjJson As New Chilkat.JsonObject()
                    If ObjJson.Load(strJson) AndAlso ObjJson.HasMember("resources") Then
                        strJson = ObjJson.ArrayOf("resources").Emit
                        EndPoints = JsonConvert.DeserializeObject(Of List(Of clsNugetEndpoint))(strJson)
                        If EndPoints.Count > 0 Then Return True
                    End If
                End If
                Return False
            Catch ex As Exception
                Return False
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Returns the first endpoint whose type matches ignoring case, e.g. "searchqueryservice"
    ''' matches "SearchQueryService" but not "SearchQueryService/3.0.0-beta", and returns "" when
    ''' nothing matches or the index can't be loaded.
    ''' </summary>
    Private ReadOnly Property GetEndPointURL(Name As String) As String
        Get
            Try
                If GetEndPoints Then
                    For Each Endpoint In EndPoints
                        If Endpoint.Name.ToLower = Name.ToLower Then Return Endpoint.Url
                    Next
                End If
                Return ""
            Catch ex As Exception
                Return ""
            End Try
        End Get
    End Property

    Public ReadOnly Property Search(SourceUrl As String, SearchText As String) As List(Of clsNugetPackage)
        Get
            Try
                strLastError = ""
                ' Switching sources clears the cache so the next lookup loads the new feed's
                ' index; an empty or unchanged URL keeps the cache.
                If Not String.IsNullOrEmpty(SourceUrl) AndAlso SourceUrl <> strSourceUrl Then
                    strSourceUrl = SourceUrl
                    EndPoints = Nothing
                End If
                Dim strSearchQueryService As String = GetEndPointURL("SearchQueryService")
                If strSearchQueryService.Length = 0 Then
                    strLastError = "No endpoint"
                    Return Nothing
                End If
                Dim http As New clsHttpRest
                http.AddQueryStringParameter("q", SearchText)
                http.AddQueryStringParameter("take", "20")
                http.AddQueryStringParameter("prerelease", "false")
                http.Verb = "GET"
                http.Accept = "application/json"
                http.URL = strSearchQueryService
                Dim strJson = http.SendRequest()
                If http.LastStatusSuccess Then
                    Dim ObjJson As New Chilkat.JsonObject()
                    If ObjJson.Load(strJson) Then
                        If ObjJson.HasMember("data") Then
                            Dim arrJson As Chilkat.JsonArray = ObjJson.ArrayOf("data")
                            Dim ObjPackage As Chilkat.JsonObject
                            Dim objProc As clsNugetPackage
                            Dim lstProcs As New List(Of clsNugetPackage)
                            strJson = arrJson.Emit
                            ' Entries that aren't objects or that SetFromChilkatObject rejects are
                            ' skipped, so the list can be shorter than the array, and an empty
                            ' "data" array gives an empty list rather than Nothing.
                            For intPackage As Integer = 0 To arrJson.Size - 1
                                ObjPackage = arrJson.ObjectAt(intPackage)
                                If ObjPackage IsNot Nothing Then
                                    objProc = New clsNugetPackage
                                    If objProc.SetFromChilkatObject(ObjPackage) Then lstProcs.Add(objProc)
                                End If
                            Next
                            Return lstProcs
                        Else
                            strLastError = "Nothing returned"
                        End If
                    Else
                        strLastError = "Could not load results"
                    End If
                Else
                    strLastError = http.LastError
                End If
                ' Nothing marks failure, unlike an empty list, and callers read LastError for the
                ' reason.
                Return Nothing
            Catch ex As Exception
                strLastError = Err.Description
                Return Nothing
            End Try
        End Get
    End Property

    Public ReadOnly Property LastError As String
        Get
            Return strLastError
        End Get
    End Property
End Class
