' Exposes marker listing, grouping, counting, formatting and refresh operations by forwarding each
' call to the Domain.Markers classes List, ListSteps, Values, MarkerListTools and UpdateCheck. The
' class keeps no fields, so calls need no particular order. Several list methods turn an empty or
' missing result into Nothing, so callers must test for Nothing rather than for an empty list. A
' WaitingResults result is handed back as that type, without a ToList copy.
Imports DrataVia.WFWorkflow.Objects.MarkerList
Imports DrataVia.WFWorkflow.Objects.Listagem
Imports DrataVia.WFWorkflow.Objects
Imports DrataVia.WFWorkflow.Domain
Imports DrataVia.WFWorkflow.Domain.Markers

''' <summary>
''' Because the class inherits MarshalByRefObject, a caller in another application domain gets a
''' proxy and the calls run in the domain that created the object.
''' </summary>
<Serializable()>
Public Class MarkersProxy
    Inherits MarshalByRefObject
    Public Function ListPossibleValues(processIds As List(Of Integer), markerName As String) As List(Of String)
        Dim result = Domain.Markers.List.ListPossibleValues(processIds, markerName)
        ' Both a Nothing result and an empty result come back as Nothing.
        If result IsNot Nothing AndAlso result.Any Then
            Return result.ToList
        End If
        Return Nothing
    End Function
    Public Function List(markerConfig As Configuracao, filtros As List(Of FiltroListagem), maximumRows As Integer, startRowIndex As Integer) As List(of MarkerItem)
        Dim result = Domain.Markers.List.ListItems(markerConfig, filtros, maximumRows, startRowIndex)
        ' This type test runs before the emptiness test, so even an empty WaitingResults reaches
        ' the caller instead of becoming Nothing. Calling ToList on it would drop the
        ' WaitingResults type.
        If TypeOf (result) Is WaitingResults(of MarkerItem) Then
            Return CType(result, WaitingResults(Of MarkerItem))
        ElseIf result IsNot Nothing AndAlso result.Any Then
            Return result.ToList
        End If
        Return Nothing
    End Function
    Public Function ListDetailed(markerConfig As Configuracao, filtros As List(Of FiltroListagem), maximumRows As Integer, startRowIndex As Integer) As IEnumerable(of MarkerItem)
        ' The domain result is returned unchanged, so unlike List an empty sequence is not mapped
        ' to Nothing here.
        Return Domain.Markers.ListSteps.ListDetailed(markerConfig, filtros, maximumRows, startRowIndex)
    End Function
    ''' <summary>
    ''' The count comes from ListSteps.CountDetailed, the same class that serves ListDetailed, not
    ''' from the List path.
    ''' </summary>
    Public Function Count(markerConfig As Configuracao, filtros As List(Of FiltroListagem)) As Integer
        Return Domain.Markers.ListSteps.CountDetailed(markerConfig, filtros)
    End Function
    Public Function GetGroupedDetailedList(markerConfig As Configuracao, filtros As List(Of FiltroListagem)) As IEnumerable(Of GroupedMarkers)
        Return Domain.Markers.ListSteps.GetGroupedDetailedList(markerConfig, filtros)
    End Function
    Public Function RemoveUngroupableFields(campos As IEnumerable(Of CampoListagem)) As IEnumerable(Of CampoListagem)
        Return Domain.Markers.ListSteps.RemoveUngroupableFields(campos)
    End Function
    Public Function GetSortExpression(fieldName As String, markerConfig As Configuracao) As String
        Return Domain.Markers.ListSteps.GetSortExpression(fieldName, markerConfig)
    End Function
    Public Function GetElapsedTimeText(minutes As Double) As string
        Return Domain.Markers.ListSteps.GetElapsedTimeText(minutes)
    End Function
    Public Function GetStepFinishedText(finished As Boolean) As String
        Return Domain.Markers.ListSteps.GetStepFinishedText(finished)
    End Function
    Public Function GetSlaName(id As Integer) As String
        Return Domain.Markers.ListSteps.GetSlaName(id)
    End Function
    Public Function FormatDateTime(dt As DateTime?) As String
        ' Nothing is passed as the format, so this overload leaves the choice of format to
        ' ListSteps.FormatDateTime.
        Return Domain.Markers.ListSteps.FormatDateTime(dt, Nothing)
    End Function
    Public Function FormatDateTime(dt As DateTime?, format As String) As String
        Return Domain.Markers.ListSteps.FormatDateTime(dt, format)
    End Function
Public Function ListGrouped(markerConfig As Configuracao, filtros As List(Of FiltroListagem)) As List(Of GroupedMarkers)
        Dim result = Domain.Markers.List.ListGrouped(markerConfig, filtros)
        ' This follows the same order as List: a WaitingResults is passed through even when empty,
        ' and other empty results become Nothing.
        If TypeOf (result) Is WaitingResults(Of GroupedMarkers) Then
            Return CType(result, WaitingResults(Of GroupedMarkers))
        ElseIf result IsNot Nothing AndAlso result.Any Then
            Return result.ToList
        End If
        Return Nothing
    End Function
    Public Function GetDistinctListValues(markerConfig As Configuracao, identificador As String, ByRef hasMultipleValues As Boolean) As List(Of String)
        ' hasMultipleValues is forwarded ByRef, so the domain call sets it even when the returned
        ' list is then replaced by Nothing.
        Dim result = Domain.Markers.List.GetDistinctListValues(markerConfig, identificador, hasMultipleValues)
        If result IsNot Nothing AndAlso result.Any Then
            Return result.ToList
        End If
        Return Nothing
    End Function
Public Function GetDistinctItemValues(markerConfig As Configuracao, identificador As String) As Dictionary(Of String, String)
        Return Domain.Markers.List.GetDistinctItemValues(markerConfig, identificador)
    End Function
    Public Function GetDistinctCollectionValues(markerConfig As Configuracao, identificador As String) As Dictionary(Of String, String)
        Return Domain.Markers.ListSteps.GetDistinctCollectionValues(markerConfig, identificador)
    End Function
Public Sub UpdateReportData(markerConfig As Configuracao)
        ' A new UpdateCheck is built on each call, so nothing carries over between
        ' UpdateReportData and ClearReportData.
        Dim check = new UpdateCheck(markerConfig)
check.UpdateValues(False, False)
End Sub
    Public Sub ClearReportData(markerConfig As Configuracao)
        Dim check = new UpdateCheck(markerConfig)
        check.ClearCacheValues()
    End Sub
Public Function UpdateMarkersData() As Boolean
        ' This refresh covers marker data without a name, while UpdateMarkerValues forces the
        ' refresh of a single named marker.
        Return Domain.Markers.Values.UpdateMarkersData
    End Function
    Public Function UpdateMarkerValues(markerName As String) As Boolean
        Return Domain.Markers.Values.ForceUpdate(markerName)
    End Function
    Public Function GetFieldName(fieldIdentifier As String, markerConfig As Configuracao) As String
        ' The arguments go through in the same order, with the identifier first and the
        ' configuration second.
        Return Domain.Markers.MarkerListTools.GetFieldName(fieldIdentifier, markerConfig)
    End Function
End Class
