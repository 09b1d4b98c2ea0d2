''' <summary>
''' Periodic task that refreshes the cached marker listing data on each processing run.
''' </summary>
Public Class MarkersService
    Inherits LorvavexPeriodicTaskBase

    Protected Overrides Function ProcessItem() As Boolean

        ' The cache refresh's Boolean result is returned unchanged as this run's outcome.
        Return Listagens.Markers.UpdateCacheData()

    End Function

End Class
