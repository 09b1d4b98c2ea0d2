' Exposes marker operations to callers as shared methods that each forward straight to the domain
' layer, with no validation or state of their own. Single-marker reads, writes and listings go to
' the domain Marker type. Markers and fields shared across several processes go to the marker
' configuration type, update settings go to the marker update type, and observer validation goes
' to the item cache.
Imports DrataVia.WFWorkflow.Objects
Imports DrataVia.WFWorkflow.Domain

Namespace Configuration
Public Class Marker

    Public Shared Sub ValidateObservers(contentId As Integer)
        ItemCache.Observers.ValidateObservers(contentId)
    End Sub

    Public Shared Function GetInfo(itemId As Integer) As Objects.Marker

        Return DrataVia.WFWorkflow.Domain.Marker.GetInfo(itemId)

    End Function

    Public Shared Sub Delete(itemId As Integer)
        DrataVia.WFWorkflow.Domain.Marker.Delete(itemId)
    End Sub

    Public Shared Function List(processoId As Integer) As IEnumerable(Of Objects.Marker)
        Return DrataVia.WFWorkflow.Domain.Marker.List(processoId)
    End Function

    Public Shared Function ListbyNode(nodeId As Integer) As IEnumerable(Of Objects.Marker)
        Return DrataVia.WFWorkflow.Domain.Marker.ListbyNode(nodeId)
    End Function

    Public Shared Function ListValues(markerName As String) As IEnumerable(Of String)
        ' Always passes 0 as the second argument of the domain ListValues, so callers cannot
        ' choose it here.
        Return DrataVia.WFWorkflow.Domain.Marker.ListValues(markerName, 0)
    End Function

    Public Shared Function ListNames() As IEnumerable(Of String)
        Return DrataVia.WFWorkflow.Domain.Marker.ListNames
    End Function

    ''' <summary>
    ''' The parameter is ByRef, so any object the domain Create assigns to it reaches the caller's
    ''' variable.
    ''' </summary>
    Public Shared Sub Create(ByRef itemInfo As Objects.Marker)
        DrataVia.WFWorkflow.Domain.Marker.Create(itemInfo)
    End Sub

    Public Shared Sub Update(itemInfo As Objects.Marker)
        DrataVia.WFWorkflow.Domain.Marker.Update(itemInfo)
    End Sub

    ''' <summary>
    ''' Takes a set of process ids; the logic for finding shared markers lives in the domain
    ''' configuration type.
    ''' </summary>
    Public Shared Function ListCommonMarkers(processos As IEnumerable(Of Integer)) As IEnumerable(Of Objects.Marker)
        Return DrataVia.WFWorkflow.Domain.Markers.Configuration.ListCommonMarkers(processos)
    End Function

    Public Shared Function ListFields(processos As IEnumerable(Of Integer)) As IEnumerable(Of Objects.MarkerList.CampoMarcador)
        Return DrataVia.WFWorkflow.Domain.Markers.Configuration.ListFields(processos)
    End Function

    Public Shared Sub SaveUpdateConfig(config As MarkerList.MarkerUpdateConfig)
        DrataVia.WFWorkflow.Domain.Markers.MarkersUpdate.SaveUpdateConfig(config)
    End Sub

    Public Shared Function GetUpdateConfig() As MarkerList.MarkerUpdateConfig
        Return DrataVia.WFWorkflow.Domain.Markers.MarkersUpdate.GetUpdateConfig()
    End Function

    Public Shared Function HasGlobalOnlineMarkers() As Boolean
        Return DrataVia.WFWorkflow.Domain.Markers.Settings.HasGlobalOnlineMarkers()
    End Function


End Class
End Namespace
