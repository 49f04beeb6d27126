' Stand-in for Chilkat's Hashtable (Chilkat .NET is not served here): string keys and values in a framework
' Dictionary, filled from URL query parameters.
Namespace Chilkat

    Public Class Hashtable
        Private ReadOnly Items As New Dictionary(Of String, String)

        ''' <summary>Adds the name=value pairs of a query string ("a=1&amp;b=x%20y"), URL-decoded.</summary>
        Public Function AddQueryParams(QueryParams As String) As Boolean
            If QueryParams Is Nothing Then Return False
            Dim parsed = System.Web.HttpUtility.ParseQueryString(QueryParams.TrimStart("?"c))
            For Each key As String In parsed.AllKeys
                If key IsNot Nothing Then Items(key) = parsed(key)
            Next
            Return True
        End Function

        Public Function Contains(Key As String) As Boolean
            Return Key IsNot Nothing AndAlso Items.ContainsKey(Key)
        End Function

        ''' <summary>The value for the key, or Nothing.</summary>
        Public Function LookupStr(Key As String) As String
            Dim value As String = Nothing
            If Key IsNot Nothing AndAlso Items.TryGetValue(Key, value) Then Return value
            Return Nothing
        End Function
    End Class

End Namespace
