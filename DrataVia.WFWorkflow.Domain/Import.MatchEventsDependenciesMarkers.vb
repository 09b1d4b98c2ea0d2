' Reconciles the import operation list with the events, dependencies and markers already stored
' for a process, changing the shared operations list in place. Event and marker operations that
' match a stored record become updates carrying the stored Id in MappedId, and stored records left
' unmatched are appended as inserts from existing data. Dependencies are appended as inserts
' without any matching. CheckNodelinksAndEvents reads the Operation values that UpdateEvents
' writes, so its outcome depends on whether it runs before or after that pass.
Imports DrataVia.WFWorkflow.Objects
Imports DrataVia.WFWorkflow.Objects.Execucao.Export
Imports DrataVia.Objects
Imports DrataVia.Providers
Imports DrataVia.WFWorkflow

Partial Public Module Import
    ''' <summary>
    ''' Verifica se os eventos do processo pertencem aos nos relacionados. Quando encontrados, a operacao e marcada como sincronizada
    ''' e o evento e removido da lista, para evitar duplicidade na execucao da versao de atualizacao. Os eventos restantes
    ''' sao adicionados como inseridos.
    ''' </summary>
    Private Sub UpdateEvents(processId As Integer, ByRef operations As List(Of ImportExecution))

        ' Stored events for the process; a matched event is removed from this list so it can map
        ' to at most one operation, and whatever remains is inserted below.
        Dim events = GetList(Evento.List(processId, 0, Nothing, 0, Nothing))

        Dim eventOperations = GetArray(From o In operations Where o.Type = ImportComponent.EventInfo Select o)
        Dim nodeLinks = GetArray(From o In operations Where o.Type = ImportComponent.NodeLink Select o)

        If eventOperations?.Any() AndAlso events?.Any() AndAlso nodeLinks?.Any() Then
            For Each item In eventOperations

                ' Only the first node link sharing the event's source node is used; the stored
                ' event must start at that link's target node and have an end component as its
                ' successor.
                Dim nodelink = (From nl In nodeLinks Where nl.FlowNodesSourceId = item.FlowNodesSourceId Select nl).FirstOrDefault()

                If nodelink IsNot Nothing Then

                    Dim remoteEvent = events.FirstOrDefault(Function(e2) e2.OrigemId = nodelink.FlowNodesTargetId AndAlso e2.SucessorTipo = Constantes.ComponenteProcesso.Fim)

                    If remoteEvent IsNot Nothing Then

                        ' Remove then Add moves the item to the end of the list, with its
                        ' operation switched to Update and MappedId pointing at the stored event.
                        operations.Remove(item)
                        item.Operation = OperationType.Update
                        item.MappedId = remoteEvent.Id
                        operations.Add(item)
                        events.Remove(remoteEvent)

                    End If

                End If

            Next
        End If

        If events?.Any() Then
            For Each item In events

                ' Identifier is the PartId text, and Name joins origin id and origin type, e.g.
                ' OrigemId 12 with type T gives "12-T".
                operations.Add(New ImportExecution With {
                               .Id = item.Id,
                               .Identifier = item.PartId.ToString(),
                               .Name = String.Format("{0}-{1}", item.OrigemId, item.OrigemTipo),
                               .Operation = OperationType.Insert,
                               .Source = SourceType.Existing,
                               .Type = ImportComponent.EventInfo})

            Next
        End If

    End Sub

    Private Sub CheckNodelinksAndEvents(ByRef operations As List(Of ImportExecution))

        Dim events = GetArray(From e In operations Where e.Type = ImportComponent.EventInfo Select e)
        Dim flowNodeLinks = GetArray(From nl In operations Where nl.Type = ImportComponent.NodeLink Select nl)

        If flowNodeLinks?.Any() AndAlso events?.Any() Then

            ' Snapshot taken before any removal, so removing events does not change which node
            ' links count as related.
            Dim allOperations = GetArray(operations)
            Dim relatedEvents = GetArray(From e In events Where IsRelated(e, allOperations) Select e)

            If relatedEvents?.Any() Then

                For Each relatedEvent In relatedEvents

                    operations.Remove(relatedEvent)

                Next

            End If

            Dim relatedNodeLinks = GetArray(From nl In flowNodeLinks Where IsRelated(nl, allOperations) Select nl)

            If relatedNodeLinks?.Any() Then

                For Each relatedNodeLink In relatedNodeLinks

                    operations.Remove(relatedNodeLink)

                Next

            End If

        End If

    End Sub

    ''' <summary>
    ''' Returns true only when dataInfo is an updated event or node link and the sequence holds an
    ''' inserted Node from an existing item.
    ''' </summary>
    Private Function IsRelated(dataInfo As ImportExecution, related As IEnumerable(Of ImportExecution)) As Boolean

        ' The test on e ignores which item dataInfo is, so every updated event or node link counts
        ' as related as soon as any existing node is being inserted anywhere in the list.
        Return related.Where(Function(e) (dataInfo.Type = ImportComponent.NodeLink AndAlso dataInfo.Operation = OperationType.Update AndAlso (e.Type = ImportComponent.Node) AndAlso e.Source = SourceType.Existing AndAlso e.Operation = OperationType.Insert) OrElse
                              (dataInfo.Type = ImportComponent.EventInfo AndAlso dataInfo.Operation = OperationType.Update AndAlso (e.Type = ImportComponent.Node) AndAlso e.Source = SourceType.Existing AndAlso e.Operation = OperationType.Insert)).Any()

    End Function

    Private Sub UpdateDependencies(processId As Integer, ByRef operations As List(Of ImportExecution))

        ' Each stored dependency is appended as an insert without checking the list for a matching
        ' operation.
        Dim dependencies = Dependencias.List(processId)

        If dependencies?.Any() Then
            For Each item In dependencies

                operations.Add(New ImportExecution With {
                               .Id = item.Id,
                               .Identifier = [String].Format("{0}-{1}", item.DependenteId, item.AtividadeId),
                               .Name = item.DependenteTipo.ToString(),
                               .Operation = OperationType.Insert,
                               .Source = SourceType.Existing,
                               .Type = ImportComponent.Dependency})


            Next
        End If

    End Sub

    Private Sub UpdateMarkers(processId As Integer, ByRef operations As List(Of ImportExecution))

        Dim markers = GetList(Marker.List(processId))

        Dim markerOperations = GetArray(operations.Where(Function(o) o.Type = ImportComponent.Marker))

        If markerOperations?.Any() AndAlso markers?.Any() Then
            For Each item In markerOperations

                ' Markers match on an exact Identifier comparison; stored markers with no
                ' Identifier never match and are inserted below.
                Dim remoteMarker = markers.FirstOrDefault(
                    Function(rm) (rm.Identifier IsNot Nothing AndAlso rm.Identifier.Equals(item.Identifier)))

                If remoteMarker Is Nothing Then
                    Continue For
                End If

                ' This is the same Remove and Add move as for events: the operation ends up last
                ' in the list as an Update mapped to the stored marker.
                operations.Remove(item)

                item.Operation = OperationType.Update
                item.MappedId = remoteMarker.Id

                operations.Add(item)
                ' Removing the match stops a second operation with the same Identifier from
                ' mapping to the same stored marker; that operation stays unchanged.
                markers.Remove(remoteMarker)

            Next
        End If

        If markers?.Any() Then
            For Each item In markers

                operations.Add(New ImportExecution With {
                               .Id = item.Id,
                               .Identifier = item.Identifier,
                               .Name = item.Nome,
                               .Operation = OperationType.Insert,
                               .Source = SourceType.Existing,
                               .Type = ImportComponent.Marker})

            Next
        End If

    End Sub
End Module
