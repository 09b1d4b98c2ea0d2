Imports System.Runtime.Remoting

''' <summary>
''' The program's cache. Values live in this process's ASP.NET cache, or in the shared one when the
''' remoting configuration registers CacheRemote. Removals are also sent to the other servers of
''' the farm (WFFramework.Cache.ServersInFarm).
''' </summary>
Public NotInheritable Class CacheManagement

    ''' <summary>
    ''' How long a saved value is kept. The several names callers use for one kind share its value.
    ''' </summary>
    Public Enum CacheType
        ' Kept while in use: sliding expiry of WFFramework.Cache.TimeSpan minutes (30).
        Standard = 0
        [Default] = Standard
        Smart = Standard
        Both = Standard
        BothLevels = Standard
        SecondLevel = Standard
        Local = Standard
        Memory = Standard
        MemoryOnly = Standard
        Runtime = Standard
        [System] = Standard
        SystemCache = Standard
        Core = Standard
        AllowCache = Standard
        Site = Standard
        Identity = Standard
        Collection = Standard
        Dictionary = Standard
        ListCache = Standard
        FullObject = Standard
        CloneOnRead = Standard
        DataCache = Standard
        SessionCache = Standard
        PerRequest = Standard
        RequestCache = Standard
        ThreadCache = Standard
        TemporaryCache = Standard
        ' Not cached: nothing is saved, and DataMapper reads go to the database.
        NoCache = 1
        None = NoCache
        Null = NoCache
        [Nothing] = NoCache
        Undefined = NoCache
        OnlyNew = NoCache
        Renew = NoCache
        ' Kept while the database's rows stand (the inbox's reads): no dependency on the rows is kept here, so it is read anew.
        Sql = NoCache
        ' Kept a fixed time: absolute expiry of WFFramework.Cache.Static minutes (30).
        [Static] = 2
        StaticServer = [Static]
        Application = [Static]
        ApplicationCache = [Static]
        AppCache = [Static]
        LongTime = [Static]
        Enduring = [Static]
        ' Kept one hour from saving.
        OneHour = 3
    End Enum

    Private Shared _Engine As ICache

    Private Sub New()
    End Sub

    Private Shared ReadOnly Property Engine As ICache
        Get
            If _Engine Is Nothing Then
                If RemotingConfiguration.IsWellKnownClientType(GetType(CacheRemote)) IsNot Nothing Then
                    _Engine = New CacheRemoteEngine
                Else
                    _Engine = New CacheEngine
                End If
            End If
            Return _Engine
        End Get
    End Property

    Public Shared Function CacheContains(cacheKey As String) As Boolean
        Return Engine.CacheContains(cacheKey)
    End Function

    ''' <summary>
    ''' Nothing when the key is not cached.
    ''' </summary>
    Public Shared Function GetFromCache(cacheKey As String) As Object
        Return Engine.GetFromCache(cacheKey)
    End Function

    ''' <summary>
    ''' Saves value for the time its cache type gives. dependencyKey lists cache keys separated by
    ''' ";" whose removal also removes this entry. Nothing is not saved, as the cache cannot hold
    ''' it; a time setting of 0 saves nothing either.
    ''' </summary>
    Public Shared Sub SaveToCache(cacheKey As String, value As Object, Optional cache As CacheType = CacheType.Standard, Optional dependencyKey As String = Nothing)
        If value Is Nothing OrElse cache = CacheType.NoCache Then Return

        Dim minutes As Integer
        Select Case cache
            Case CacheType.Static
                minutes = Settings.GetSetting(Of Integer)("WFFramework.Cache.Static", 30)
                If minutes > 0 Then Engine.SaveToCache(cacheKey, value, Now.AddMinutes(minutes), System.Web.Caching.Cache.NoSlidingExpiration, dependencyKey)
            Case CacheType.OneHour
                Engine.SaveToCache(cacheKey, value, Now.AddHours(1), System.Web.Caching.Cache.NoSlidingExpiration, dependencyKey)
            Case Else
                minutes = Settings.GetSetting(Of Integer)("WFFramework.Cache.TimeSpan", 30)
                If minutes > 0 Then Engine.SaveToCache(cacheKey, value, System.Web.Caching.Cache.NoAbsoluteExpiration, TimeSpan.FromMinutes(minutes), dependencyKey)
        End Select
    End Sub

    ''' <summary>
    ''' Saves value for cacheSeconds from now; 0 or less saves nothing.
    ''' </summary>
    Public Shared Sub SaveToCache(cacheKey As String, value As Object, cacheSeconds As Integer, Optional dependencyKey As String = Nothing)
        If value Is Nothing OrElse cacheSeconds <= 0 Then Return
        Engine.SaveToCache(cacheKey, value, Now.AddSeconds(cacheSeconds), System.Web.Caching.Cache.NoSlidingExpiration, dependencyKey)
    End Sub

    ''' <summary>
    ''' Removes the key here and on the other servers of the farm.
    ''' </summary>
    Public Shared Sub RemoveFromCache(cacheKey As String)
        RemoveFromCacheInternal(cacheKey)
        BroadcastClearKey(cacheKey)
    End Sub

    ''' <summary>
    ''' Removes every key that begins with keyPattern (all keys when it is empty), here and on the
    ''' other servers of the farm.
    ''' </summary>
    Public Shared Sub ClearAllCache(Optional keyPattern As String = "")
        ClearAllCacheInternal(keyPattern)
        BroadcastClearPattern(keyPattern)
    End Sub

    ''' <summary>
    ''' This server only: what a farm broadcast runs (CacheConsistencyHandler).
    ''' </summary>
    Friend Shared Sub RemoveFromCacheInternal(cacheKey As String)
        Engine.RemoveFromCache(cacheKey)
    End Sub

    Friend Shared Sub ClearAllCacheInternal(keyPattern As String)
        Engine.ClearAllCache(keyPattern)
    End Sub

End Class
