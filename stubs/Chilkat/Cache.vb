' Stand-in for Chilkat's Cache (Chilkat .NET is not served here): items saved under a key until they expire,
' with an eTag text beside the bytes, held in memory by the framework's System.Runtime.Caching.MemoryCache.
Imports System.Runtime.Caching

Namespace Chilkat

    Public Class Cache
        Private ReadOnly Store As New MemoryCache("ChilkatCache")

        ''' <summary>True when the key is saved and has not expired.</summary>
        Public Function IsCached(Key As String) As Boolean
            Return Key IsNot Nothing AndAlso Store.Contains(Key)
        End Function

        ''' <summary>Saves the data under the key until ExpireDateTime (UTC), replacing what the key held.</summary>
        Public Function SaveToCache(Key As String, ExpireDateTime As DateTime, ETag As String, Data As Byte()) As Boolean
            If Key Is Nothing OrElse Data Is Nothing Then Return False
            Dim expires As New DateTimeOffset(DateTime.SpecifyKind(ExpireDateTime, DateTimeKind.Utc))
            If expires <= DateTimeOffset.UtcNow Then Return False
            Store.Set(Key, Tuple.Create(If(ETag, ""), DirectCast(Data.Clone, Byte())), expires)
            Return True
        End Function
    End Class

End Namespace
