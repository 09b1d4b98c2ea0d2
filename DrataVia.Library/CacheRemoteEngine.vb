' Combines two caches behind ICache: a local CacheEngine and a remote CacheRemote, both held in
' shared fields so every instance uses the same pair. Saves go to the remote engine and fall back
' to the local one on failure. Reads and existence checks try local first and ask remote only on a
' miss, while removes and clears hit both. A Win32Exception replaces the shared remote engine with
' a new CacheEngine, so later remote calls from any instance stay in-process.
Imports System.ComponentModel

Public Class CacheRemoteEngine
  Implements ICache

  Private Shared syncObj As New Object
  ''' <summary>
  ''' Created once when the type initializes and never replaced; in the shown code it receives
  ''' values only through the fallback in SaveToCache.
  ''' </summary>
  Private Shared myLocalEngine As ICache = New CacheEngine
  ''' <summary>
  ''' Left as Nothing until first use, so CacheRemote is built only when a remote call is actually
  ''' made.
  ''' </summary>
  Private Shared myRemoteEngine As ICache = Nothing

  Private ReadOnly Property LocalEngine As ICache

    Get
      Return myLocalEngine
    End Get

  End Property

  Private ReadOnly Property RemoteEngine As ICache

    Get

      ' Double-checked locking: the outer test skips the lock once the engine exists, and the
      ' inner test stops two threads that both saw Nothing from each building a CacheRemote.
      If myRemoteEngine Is Nothing Then
        SyncLock syncObj
          If myRemoteEngine Is Nothing Then
            myRemoteEngine = New CacheRemote
          End If
        End SyncLock
      End If

      Return myRemoteEngine

    End Get

  End Property

  Public Sub SaveToCache(cacheKey As String, ByRef value As Object, absoluteExpiration As Date, slidingExpiration As TimeSpan, dependencyKey As String) Implements ICache.SaveToCache
    Try
      RemoteEngine.SaveToCache(cacheKey, value, absoluteExpiration, slidingExpiration, dependencyKey)
    Catch excW As Win32Exception
      Monitoring.Events.Raise(Monitoring.EventTypes.NonCriticalError, "Cache Management - SavedLocally", excW.ToString, Monitoring.EventCodes.CacheCode, Nothing)
      ' Because the field is shared, this reroutes every later RemoteEngine call, from all
      ' instances, to a new CacheEngine instance.
      myRemoteEngine = New CacheEngine
    Catch exc As Exception
      ' Any other failure keeps the remote engine in place and stores the value locally, where
      ' GetFromCache looks first.
      LocalEngine.SaveToCache(cacheKey, value, absoluteExpiration, slidingExpiration, dependencyKey)
      Monitoring.Events.Raise(Monitoring.EventTypes.NonCriticalError, "Cache Management - SavedLocally", exc.ToString, Monitoring.EventCodes.CacheCode, Nothing)
    End Try
  End Sub

  Public Sub RemoveFromCache(cacheKey As String) Implements ICache.RemoveFromCache
    ' The local remove runs first, so a remote failure leaves no local copy behind.
    LocalEngine.RemoveFromCache(cacheKey)
    RemoteEngine.RemoveFromCache(cacheKey)
  End Sub

  Public Sub ClearAllCache(keyPattern As String) Implements ICache.ClearAllCache
    LocalEngine.ClearAllCache(keyPattern)
    RemoteEngine.ClearAllCache(keyPattern)
  End Sub

  Public Function CacheContains(cacheKey As String) As Boolean Implements ICache.CacheContains
    Dim blnExists As Boolean = LocalEngine.CacheContains(cacheKey)
    ' A local hit short-circuits, so the remote engine is created and queried only when the local
    ' tier misses.
    If blnExists = False Then blnExists = RemoteEngine.CacheContains(cacheKey)
    Return blnExists
  End Function

  Public Function GetFromCache(cacheKey As String) As Object Implements ICache.GetFromCache
    Try
      Dim objReturn As Object = LocalEngine.GetFromCache(cacheKey)
      ' A Nothing from the local tier counts as a miss and falls through to the remote engine.
      If objReturn Is Nothing Then objReturn = RemoteEngine.GetFromCache(cacheKey)
      Return objReturn
    Catch excW As Win32Exception
      Monitoring.Events.Raise(Monitoring.EventTypes.NonCriticalError, "Cache Management", excW.ToString, Monitoring.EventCodes.CacheCode, Nothing)
      ' Same swap as in SaveToCache; the caller sees a miss instead of the exception.
      myRemoteEngine = New CacheEngine
      Return Nothing
    Catch exc As Exception
      Monitoring.Events.Raise(Monitoring.EventTypes.NonCriticalError, "Cache Management", exc.ToString, Monitoring.EventCodes.CacheCode, Nothing)
      Return Nothing
    End Try
  End Function

End Class
