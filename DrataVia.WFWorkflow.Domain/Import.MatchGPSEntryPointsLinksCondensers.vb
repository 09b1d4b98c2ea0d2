' Reconciles a list of import operations with what a process already holds, one component kind per
' method: GPS entries, module configs, entry points, links and condensers. Most methods load the
' stored records for the process and turn each incoming operation that finds a stored match into
' an Update whose MappedId is that record's Id. Each matched record is then taken out of the
' loaded list, and the leftovers are appended as Delete operations with Source Existing. The
' result is that one shared operations list describes the whole change set. Matched operations are
' removed and re-added, so they move to the end of the list.
Imports DrataVia.WFWorkflow.Objects
Imports DrataVia.WFWorkflow.Objects.Execucao.Export

Partial Public Module Import

    ''' <summary>
    ''' Matches GPS operations to stored GPS views by Identifier. When the import holds duplicate
    ''' identifiers, the first operation takes the stored view, and later duplicates keep their
    ''' original Operation.
    ''' </summary>
    Private Sub UpdateGPS(processId As Integer, ByRef operations As List(Of ImportExecution))

        Dim processGps = GetList(Of Objects.ProcessGPSView)(ProcessGPSView.[List](processId))

        ' This test looks at the import side. When there are no GPS operations, no matching
        ' happens and every stored view falls through to the Delete loop below.
        If GetArray(operations.Where(Function(o) o.Type = ImportComponent.GPS).Select(Function(o) o))?.Any Then

            If processGps?.Any Then

                ' The loop walks the GetArray result rather than operations itself, because the
                ' body removes items from operations and adds them back.
                For Each operation In GetArray(operations.Where(Function(o) o.Type = ImportComponent.GPS).Select(Function(o) o))

                    Dim vo = processGps.Where(Function(p) p.Identifier = operation.Identifier).FirstOrDefault

                    If vo IsNot Nothing Then
                        operations.Remove(operation)
                        operation.Operation = OperationType.Update
                        operation.MappedId = vo.Id
                        operations.Add(operation)
                        ' Removing the matched view keeps it out of the Delete pass and stops a
                        ' second operation from claiming it.
                        processGps.Remove(vo)
                    End If

                Next

            End If

        End If

        ' Example: the stored views are A and B and the import holds only A. A becomes an Update,
        ' and B is appended here as a Delete carrying its stored Id.
        If processGps?.Any Then

            For Each vo In processGps

                operations.Add(New ImportExecution With {
                    .Id = vo.Id,
                    .Identifier = vo.Identifier,
                    .Name = vo.Name,
                    .Operation = OperationType.Delete,
                    .Source = SourceType.Existing,
                    .Type = ImportComponent.GPS
                })

            Next

        End If


    End Sub


    ''' <summary>
    ''' Matching uses only the operations list. Each module-config operation takes the first
    ''' module-config operation whose nonzero MappedId equals its own. Example: two operations with
    ''' Ids 12 and 15 both have MappedId 5, so both become Updates with MappedId 12. Operations with
    ''' MappedId 0 never match, and no Delete operations are produced.
    ''' </summary>
    Private Sub UpdateModuleConfigs(processId As Integer, ByRef operations As List(Of ImportExecution))

        Dim operationConfigs = GetArray(operations.Where(Function(o) o.Type = ImportComponent.ModuleConfig And o.MappedId <> 0).Select(Function(o) o))

        If GetArray(operations.Where(Function(o) o.Type = ImportComponent.ModuleConfig).Select(Function(o) o))?.Any Then

            If operationConfigs?.Any Then

                For Each operation In GetArray(operations.Where(Function(o) o.Type = ImportComponent.ModuleConfig).Select(Function(o) o))

                    Dim moduleConfig = operationConfigs.Where(Function(cfg) cfg.MappedId = operation.MappedId).FirstOrDefault

                    If moduleConfig IsNot Nothing Then

                        operations.Remove(operation)
                        operation.Operation = OperationType.Update
                        operation.MappedId = moduleConfig.Id
                        operations.Add(operation)

                    End If

                Next

            End If
        End If
    End Sub

    ''' <summary>
    ''' Works like the GPS pass: stored entry points are fetched with a second argument of 0,
    ''' matching is by Identifier, and Name is copied from Nome.
    ''' </summary>
    Private Sub UpdateEntryPoints(processId As Integer, ByRef operations As List(Of ImportExecution))

        Dim repositoryEntrypoints = GetList(Of Objects.PontoEntrada)(PontoEntrada.[List](processId, 0))

        If GetArray(operations.Where(Function(o) o.Type = ImportComponent.EntryPoint).Select(Function(o) o))?.Any Then

            If repositoryEntrypoints?.Any Then

                For Each operation In GetArray(operations.Where(Function(o) o.Type = ImportComponent.EntryPoint).Select(Function(o) o))

                    Dim entrypoint = repositoryEntrypoints.Where(Function(e) e.Identifier = operation.Identifier).FirstOrDefault
                    If Not entrypoint Is Nothing Then
                        operations.Remove(operation)
                        operation.Operation = OperationType.Update
                        operation.MappedId = entrypoint.Id
                        operations.Add(operation)
                        repositoryEntrypoints.Remove(entrypoint)
                    End If

                Next

            End If

        End If

        ' When the import has no entry-point operations, this loop turns every stored entry point
        ' into a Delete.
        If repositoryEntrypoints?.Any Then

            For Each vo In repositoryEntrypoints

                operations.Add(New ImportExecution With {
                   .Id = vo.Id,
                   .Identifier = vo.Identifier,
                   .Name = vo.Nome,
                   .Operation = OperationType.Delete,
                   .Source = SourceType.Existing,
                   .Type = ImportComponent.EntryPoint
               })

            Next

        End If

    End Sub
    ''' <summary>
    ''' A stored link matches when its NodeIdentifier equals the operation's Identifier. Delete
    ''' entries below also carry NodeIdentifier as their Identifier.
    ''' </summary>
    Private Sub UpdateLinks(processId As Integer, ByRef operations As List(Of ImportExecution))

        Dim repositoryLinks = GetList(Of Objects.Atalho)(Atalho.[List](processId))

        If GetArray(operations.Where(Function(o) o.Type = ImportComponent.Link).Select(Function(o) o))?.Any Then

            If repositoryLinks?.Any Then

                For Each operation In GetArray(operations.Where(Function(o) o.Type = ImportComponent.Link).Select(Function(o) o))

                    Dim link = repositoryLinks.Where(Function(l) l.NodeIdentifier = operation.Identifier).FirstOrDefault
                    If Not link Is Nothing Then

                        operations.Remove(operation)
                        operation.Operation = OperationType.Update
                        operation.MappedId = link.Id
                        operations.Add(operation)
                        repositoryLinks.Remove(link)

                    End If

                Next

            End If

        End If

        If repositoryLinks?.Any Then

            For Each vo In repositoryLinks

                operations.Add(New ImportExecution With {
                       .Id = vo.Id,
                       .Identifier = vo.NodeIdentifier,
                       .Name = vo.Nome,
                       .Operation = OperationType.Delete,
                       .Source = SourceType.Existing,
                       .Type = ImportComponent.Link
                   })

            Next

        End If

    End Sub

    ''' <summary>
    ''' operations is passed ByVal, but it is a list reference, so the Remove and Add calls below
    ''' still change the caller's list.
    ''' </summary>
    Private Sub UpdateCondensers(processId As Integer, operations As List(Of ImportExecution))

        Dim repositoryCondensers = GetList(Of Objects.EtapaCondensador)(EtapaCondensador.ListAll(processId))

        ' Matching needs both condenser operations and at least one process operation with a
        ' nonzero MappedId. Without both, every stored condenser ends up as a Delete.
        If GetArray(operations.Where(Function(o) o.Type = ImportComponent.Condenser).Select(Function(o) o))?.Any _
            AndAlso GetArray(operations.Where(Function(o) o.Type = ImportComponent.Process And o.MappedId <> 0).Select(Function(o) o))?.Any Then

            If (repositoryCondensers?.Any) Then

                For Each operation In GetArray(operations.Where(Function(o) o.Type = ImportComponent.Condenser).Select(Function(o) o))

                    ' Example: a condenser operation with RelatedId 40 finds the process operation
                    ' whose MappedId is 40. The stored condenser with NodeId 40 and Id 7 then
                    ' turns the operation into an Update with MappedId 7.
                    Dim processCondo = GetArray(operations.Where(Function(o) o.Type = ImportComponent.Process And o.MappedId <> 0).Select(Function(o) o)).Where(Function(p) p.MappedId = operation.RelatedId).FirstOrDefault
                    If processCondo IsNot Nothing Then

                        Dim condenser = repositoryCondensers.Where(Function(c) c.NodeId = processCondo.MappedId).FirstOrDefault

                        If condenser IsNot Nothing Then

                            operations.Remove(operation)
                            operation.Operation = OperationType.Update
                            operation.MappedId = condenser.Id
                            operations.Add(operation)
                            ' Removing the matched condenser keeps it from being emitted as a
                            ' Delete below.
                            repositoryCondensers.Remove(condenser)

                        End If


                    End If

                Next

            End If

        End If

        If repositoryCondensers?.Any Then

            For Each vo In repositoryCondensers

                ' Identifier holds the NodeId as text, and Name is built from the stored Id, so Id
                ' 7 gives "Condenser [7]".
                operations.Add(New ImportExecution With {
                                .Id = vo.Id,
                                .Identifier = vo.NodeId.ToString,
                                .Name = String.Format("Condenser [{0}]", vo.Id),
                                .Operation = OperationType.Delete,
                                .Source = SourceType.Existing,
                                .Type = ImportComponent.Condenser
                            })

            Next

        End If

    End Sub

End Module
