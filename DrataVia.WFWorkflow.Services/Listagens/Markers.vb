' Exposes marker-list operations by sending each call to one of two places. Configuration storage,
' value formatting, field setup, sensitive-source checks and last-run lookups go to the in-process
' Domain.Markers classes. Counting, listing, grouping, distinct values and report-data upkeep go
' to a MarkersProxy configured as a remoting client. That proxy is created on the first use of
' Manager and is then shared by every caller for the life of the module. Filter sequences are
' passed through ToList before most proxy calls, so the proxy gets a list even when the caller
' passes Nothing.
Option Strict On
Imports DrataVia.WFWorkflow.Objects.MarkerList
Imports DrataVia.WFWorkflow.Objects.Listagem
Imports DrataVia.WFWorkflow.Domain

Namespace Listagens
    Public Module Markers
        ''' <summary>
        ''' Shared by all threads. It stays Nothing until the first call that reads Manager.
        ''' </summary>
        Private _manager As MarkersProxy = Nothing
        ''' <summary>
        ''' Lock object used only to serialize the one-time creation of the proxy.
        ''' </summary>
        Private syncObj As New Object()

        ''' <summary>
        ''' Double-checked lazy creation. The outer test skips the lock once the proxy exists. The
        ''' inner test stops a thread that waited on the lock from registering remoting again and
        ''' creating a second proxy.
        ''' </summary>
        Private ReadOnly Property Manager As MarkersProxy
            Get
                If (_manager Is Nothing) Then
                    SyncLock syncObj
                        If (_manager Is Nothing) Then
                            ' Reads the "DrataVia/Remoting" configuration section and registers
                            ' MarkersProxy as a remoting client type. This must happen before the
                            ' New below, so the construction picks up that registration.
                            Dim RemotingMarkers As New DrataVia.Remoting.Config("DrataVia/Remoting")
                            RemotingMarkers.ConfigRemotingClient(GetType(MarkersProxy))
                            _manager = New MarkersProxy()
                        End If
                    End SyncLock
                End If

                Return _manager
            End Get
        End Property

#Region "- Configuração do lançador -"

        Public Function ListDefinitions() As IEnumerable(Of Configuracao)
            Return Domain.Markers.Configuration.List()
        End Function

        Public Function GetMarkerConfiguration(contentId As Int32) As Configuracao
            Dim markerConfig As Configuracao = Domain.Markers.Configuration.GetInfo(contentId)
            ' When Processos is Nothing, the null-conditional yields Nothing, and the If treats
            ' that as False. A configuration whose Processos is Nothing or empty is therefore
            ' returned as loaded, without the field update.
            If (markerConfig.Processos?.Any() = True) Then
                ' The argument is passed to a ByRef parameter, so the object returned below is
                ' whatever the field update left in the variable.
                UpdateFieldConfiguration(markerConfig)
            End If
            Return markerConfig
        End Function

        Public Sub SaveInfo(configInfo As Configuracao)
            Domain.Markers.Configuration.SaveInfo(configInfo)
        End Sub

        Public Function GetSerializedConfig(contentId As Int32) As String
            Return Domain.Markers.Configuration.GetSerializedConfig(contentId)
        End Function

        Public Function DeserializeConfig(configInfo As String) As Configuracao
            Return Domain.Markers.Configuration.DeserializeConfig(configInfo)
        End Function

        Public Sub DeleteInfo(contentId As Int32)
            Domain.Markers.Configuration.DeleteInfo(contentId)
        End Sub

        ''' <summary>
        ''' Runs through the remote proxy, not the domain layer, unlike the other members of this
        ''' region.
        ''' </summary>
        Public Function ListPossibleValues(processIds As List(Of Integer), markerName As String) As IEnumerable(Of String)
            Return Manager.ListPossibleValues(processIds, markerName)
        End Function
#End Region 'Fim da configuração do lançador

#Region "- Rotina do lançador -"

#Region "- Métodos do Lançador -"

        ''' <summary>
        ''' ToList turns a Nothing filter into an empty list, so the proxy never counts with a
        ''' Nothing filter argument.
        ''' </summary>
        Public Function Count(markerConfig As Configuracao, filtros As IEnumerable(Of FiltroListagem)) As Integer
            Return Manager.Count(markerConfig, ToList(filtros))
        End Function

        Public Function GetFormattedValue(valor As String, formato As TipoFormato) As String
            Return Domain.Markers.List.GetFormattedValue(valor, formato)
        End Function

        ''' <summary>
        ''' ByRef lets the domain call's result reach the caller's variable, which
        ''' GetMarkerConfiguration relies on.
        ''' </summary>
        Public Sub UpdateFieldConfiguration(ByRef markerConfig As Configuracao)
            Domain.Markers.List.UpdateFieldConfiguration(markerConfig)
        End Sub

        ''' <summary>
        ''' maximumRows and startRowIndex go to the proxy unchanged. This wrapper applies no paging
        ''' rules of its own.
        ''' </summary>
        Public Function List(markerConfig As Configuracao, filtros As IEnumerable(Of FiltroListagem), maximumRows As Int32, startRowIndex As Int32) As IEnumerable(Of Objects.Listagem.MarkerItem)
            Return Manager.List(markerConfig, ToList(filtros), maximumRows, startRowIndex)
        End Function

        ''' <summary>
        ''' Lista os dados agrupados para o formato dos relatórios
        ''' </summary>
        ''' <param name="markerConfig"></param>
        ''' <param name="filtros"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function ListGrouped(markerConfig As Configuracao, filtros As List(Of FiltroListagem)) As List(Of GroupedMarkers)
            ' filtros skips ToList here, so a Nothing argument reaches the proxy as Nothing rather
            ' than as an empty list.
            Return Manager.ListGrouped(markerConfig, filtros)
        End Function

        ''' <summary>
        ''' Obtém os valores distintos de um cabeçalho
        ''' </summary>
        ''' <param name="markerConfig"></param>
        ''' <param name="identificador">Identificador do cabeçalho</param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        <Obsolete("This method has been replaced by GetDistinctCollectionValues()")>
        Public Function GetDistinctListValues(markerConfig As Configuracao, identificador As String, ByRef hasMultipleValues As Boolean) As IEnumerable(Of String)
            ' hasMultipleValues is passed by reference to the proxy, so after the call it holds
            ' whatever value the proxy left.
            Return Manager.GetDistinctListValues(markerConfig, identificador, hasMultipleValues)
        End Function

        <Obsolete("This method has been replaced by GetDistinctCollectionValues()")>
        Public Function GetDistinctItemValues(markerConfig As Configuracao, identificador As String) As Dictionary(Of String, String)
            Return Manager.GetDistinctItemValues(markerConfig, identificador)
        End Function

        ''' <summary>
        ''' Same inputs as the two obsolete lookups above, returning identifier-to-value pairs from
        ''' the proxy.
        ''' </summary>
        Public Function GetDistinctCollectionValues(markerConfig As Configuracao, identificador As String) As Dictionary(Of String, String)
            Return Manager.GetDistinctCollectionValues(markerConfig, identificador)
        End Function

        Public Sub UpdateReportData(markerConfig As Configuracao)
            Manager.UpdateReportData(markerConfig)
        End Sub

        ''' <summary>
        ''' Normalizes filters for the proxy. Nothing or an empty sequence gives a new empty list;
        ''' anything else is copied into a new List. A lazy sequence is enumerated twice: once by
        ''' Any and once by ToList.
        ''' </summary>
        Private Function ToList(filter As IEnumerable(Of FiltroListagem)) As List(Of FiltroListagem)
            If ((filter IsNot Nothing) AndAlso (filter.Any())) Then
                Return filter.ToList()
            Else
                Return New List(Of FiltroListagem)
            End If
        End Function

        Public Sub ClearReportData(markerConfig As Configuracao)
            Manager.ClearReportData(markerConfig)
        End Sub
#End Region


#End Region

        ''' <summary>
        ''' Returns the proxy's Boolean result unchanged.
        ''' </summary>
        Public Function UpdateMarkersData() As Boolean
            Return Manager.UpdateMarkersData()
        End Function

        Public Function UpdateMarkerValues(markerName As String) As Boolean
            Return Manager.UpdateMarkerValues(markerName)
        End Function

        Public Function ListDetailed(markerConfig As Configuracao, filtros As IEnumerable(Of FiltroListagem), maximumRows As Int32, startRowIndex As Int32) As IEnumerable(Of Objects.Listagem.MarkerItem)
            Return Manager.ListDetailed(markerConfig, ToList(filtros), maximumRows, startRowIndex)
        End Function

        Public Function GetGroupedDetailedList(markerConfig As Configuracao, filtros As IEnumerable(Of FiltroListagem)) As IEnumerable(Of Objects.Listagem.GroupedMarkers)
            Return Manager.GetGroupedDetailedList(markerConfig, ToList(filtros))
        End Function

        <Obsolete("This method has been replaced by GetGroupedList()")>
        Public Function ListAllStepsGrouped(markerConfig As Configuracao, filtros As IEnumerable(Of FiltroListagem)) As IEnumerable(Of Objects.Listagem.GroupedMarkers)
            ' Forwards to the same proxy method as GetGroupedDetailedList, so both return the same
            ' result for the same arguments.
            Return Manager.GetGroupedDetailedList(markerConfig, ToList(filtros))
        End Function

        Public Function RemoveUngroupableFields(campos As IEnumerable(Of CampoListagem)) As IEnumerable(Of CampoListagem)
            Return Manager.RemoveUngroupableFields(campos)
        End Function

        Public Function GetSortExpression(fieldName As String, markerConfig As Configuracao) As String
            Return Manager.GetSortExpression(fieldName, markerConfig)
        End Function

        Public Function GetElapsedTimeText(minutes As Double) As String
            Return Manager.GetElapsedTimeText(minutes)
        End Function

        Public Function GetStepFinishedText(finished As Boolean) As String
            Return Manager.GetStepFinishedText(finished)
        End Function

        Public Function GetSlaName(id As Integer) As String
            Return Manager.GetSlaName(id)
        End Function

        Public Function FormatDateTime(dt As Date?) As String
            Return Manager.FormatDateTime(dt)
        End Function

        ''' <summary>
        ''' Overload that also passes a format string to the proxy. The other overload leaves the
        ''' format choice to the proxy.
        ''' </summary>
        Public Function FormatDateTime(dt As Date?, format As String) As String
            Return Manager.FormatDateTime(dt, format)
        End Function

        Public Function GetFieldName(fieldIdentifier As String, markerConfig As Configuracao) As String
            Return Manager.GetFieldName(fieldIdentifier, markerConfig)
        End Function

        Public Function IsSensibleDataSource(identifier As String) As Boolean
            ' Answered in-process by the domain tools, so it works without contacting the remote
            ' proxy.
            Return Domain.Markers.MarkerListTools.IsSensibleDataSource(identifier)
        End Function

        Public Function GetMarkerExec(markerName As String) As DateTime
            Dim info As Objects.MarkerExec = Domain.Markers.Values.GetMarkerExec(markerName)
            ' With no execution record, the current local time is returned. A marker that has
            ' never been run therefore reads as updated at the moment of the call.
            If IsNothing(info) Then
                Return Now
            Else
                Return info.LastUpdated
            End If
        End Function


    End Module
End Namespace
