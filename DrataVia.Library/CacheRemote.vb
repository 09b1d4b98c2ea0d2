''' <summary>
''' The shared cache of a farm. When the remoting configuration registers this type as a
''' well-known client type, New CacheRemote connects to the instance kept by the remoting server;
''' otherwise it is a local object over this process's cache.
''' </summary>
Public Class CacheRemote
    Inherits MarshalByRefObject
    Implements ICache

    Private ReadOnly store As ICache = New CacheEngine

    Public Function CacheContains(cacheKey As String) As Boolean Implements ICache.CacheContains
        Return store.CacheContains(cacheKey)
    End Function

    Public Function GetFromCache(cacheKey As String) As Object Implements ICache.GetFromCache
        Return store.GetFromCache(cacheKey)
    End Function

    Public Sub SaveToCache(cacheKey As String, ByRef value As Object, absoluteExpiration As Date, slidingExpiration As TimeSpan, dependencyKey As String) Implements ICache.SaveToCache
        store.SaveToCache(cacheKey, value, absoluteExpiration, slidingExpiration, dependencyKey)
    End Sub

    Public Sub RemoveFromCache(cacheKey As String) Implements ICache.RemoveFromCache
        store.RemoveFromCache(cacheKey)
    End Sub

    Public Sub ClearAllCache(keyPattern As String) Implements ICache.ClearAllCache
        store.ClearAllCache(keyPattern)
    End Sub

    ''' <summary>
    ''' The server keeps the instance for the life of its process.
    ''' </summary>
    Public Overrides Function InitializeLifetimeService() As Object
        Return Nothing
    End Function

End Class
