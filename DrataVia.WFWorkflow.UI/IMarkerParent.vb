''' <summary>
''' Contract for a host that holds a data list's loaded state and sort settings, shows waiting or
''' empty states per mode, and formats cache dates.
''' </summary>
Public Interface IMarkerParent

    Property DataListInitialized As Boolean

    Property DataListLoaded As Boolean

    Property DataSortField As String

    Property DataSortAscending As Boolean

    Sub ShowWaiting(ByVal mode As String)

    Sub ShowNoItems(ByVal mode As String)

    Function GetCacheDate(ByVal cacheDate As DateTimeOffset) As String

    ReadOnly Property CacheToolTip As String

End Interface
