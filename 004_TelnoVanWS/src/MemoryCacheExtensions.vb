' MemoryCache helpers: Clear empties the cache key by key, and SafeSet caches a value only when it
' is not Nothing.
Imports System.Runtime.Caching
Imports System.Runtime.CompilerServices

Public Module MemoryCacheExtensions
    <Extension()> _
    Public Sub Clear([Me] As MemoryCache)
        ' ToList takes a snapshot, so removing entries does not disturb the enumeration.
        For Each entry As KeyValuePair(Of String, Object) In [Me].ToList()
            [Me].Remove(entry.Key)
        Next
    End Sub

    <Extension()> _
    Public Sub SafeSet([Me] As MemoryCache, key As String, value As Object, Expiry As DateTimeOffset)
        ' MemoryCache.Set rejects a null value, so Nothing is skipped without caching.
        If value Is Nothing Then Return
        [Me].[Set](key, value, Expiry)
    End Sub

End Module
