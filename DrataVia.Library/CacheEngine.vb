Imports System.Web
Imports System.Web.Caching

''' <summary>
''' The local cache: this process's ASP.NET cache (HttpRuntime.Cache, which also works outside a
''' request).
''' </summary>
Public Class CacheEngine
    Implements ICache

    Public Function CacheContains(cacheKey As String) As Boolean Implements ICache.CacheContains
        Return HttpRuntime.Cache(cacheKey) IsNot Nothing
    End Function

    Public Function GetFromCache(cacheKey As String) As Object Implements ICache.GetFromCache
        Return HttpRuntime.Cache(cacheKey)
    End Function

    ''' <summary>
    ''' dependencyKey holds cache keys separated by ";". A key that is not in the cache yet gets a
    ''' marker entry first, as the cache drops at once an entry that depends on a missing key;
    ''' removing the marker (ClearAllCache with its prefix) then expires the entry.
    ''' </summary>
    Public Sub SaveToCache(cacheKey As String, ByRef value As Object, absoluteExpiration As Date, slidingExpiration As TimeSpan, dependencyKey As String) Implements ICache.SaveToCache
        Dim dependency As CacheDependency = Nothing
        If Not String.IsNullOrWhiteSpace(dependencyKey) Then
            Dim keys() As String = dependencyKey.Split(New Char() {";"c}, StringSplitOptions.RemoveEmptyEntries)
            For Each key As String In keys
                If HttpRuntime.Cache(key) Is Nothing Then HttpRuntime.Cache.Insert(key, Now.ToString())
            Next
            dependency = New CacheDependency(Nothing, keys)
        End If

        HttpRuntime.Cache.Insert(cacheKey, value, dependency, absoluteExpiration, slidingExpiration)
    End Sub

    Public Sub RemoveFromCache(cacheKey As String) Implements ICache.RemoveFromCache
        HttpRuntime.Cache.Remove(cacheKey)
    End Sub

    ''' <summary>
    ''' Removes every entry whose key begins with keyPattern; an empty pattern removes them all.
    ''' </summary>
    Public Sub ClearAllCache(keyPattern As String) Implements ICache.ClearAllCache
        Dim keys As New List(Of String)
        Dim entries As IDictionaryEnumerator = HttpRuntime.Cache.GetEnumerator()
        While entries.MoveNext()
            Dim key As String = CStr(entries.Key)
            ' Mono's cache enumerator can hand out an entry without a key while another thread changes the cache.
            If key IsNot Nothing AndAlso (String.IsNullOrEmpty(keyPattern) OrElse key.StartsWith(keyPattern, StringComparison.Ordinal)) Then keys.Add(key)
        End While

        For Each key As String In keys
            HttpRuntime.Cache.Remove(key)
        Next
    End Sub

End Class
