' Applies one import's changes for events, shortcuts (links), observers and entry points to a
' process. Each routine selects its entries from importDefs.ExecutionData by component type. For
' each entry it either deletes by Id, or finds the matching imported object, rewrites its ids
' through mappingInfo, and inserts or updates it. Each saved item is then recorded in mappingInfo
' from its source Id to its stored Id, so later items and later steps can resolve references to
' it. The routines read part, activity and other mappings that must already be in mappingInfo, and
' a failing item is logged and reported without stopping the rest.
Imports DrataVia.WFWorkflow.Objects
Imports DrataVia.WFWorkflow.Objects.Constantes.Importacao
Imports DrataVia.WFWorkflow.Objects.Execucao.Export
Imports DrataVia.WFWorkflow.Objects.Abstractions

Partial Public Module Import

#Region "Events Import Functions"

    ''' <summary>
    ''' Imports event entries in ExecutionData order and ends by adding the "impevents" OK message
    ''' to returnValue.
    ''' </summary>
    Private Sub ImportEvents(ByVal importDefs As ImportParameters,
                             ByRef mappingInfo As ImportMapping,
                             ByRef returnValue As ImportResult)
        ' Only entries of type EventInfo are handled here; every other component type is ignored
        ' by this routine.
        Dim events = importDefs.ExecutionData _
                                             .Where(Function(d) d.Type = ImportComponent.EventInfo) _
                                             .Select(Function(d) d)
        Dim exec = GetArray(events)
        Dim msgDesc As String = Nothing
        If exec IsNot Nothing AndAlso exec.Any Then
            For Each evExec In exec
                Try
                    ' Set before any work so the Catch can name the failing item in both the log
                    ' and the user message.
                    msgDesc = String.Format("EVENT: {0} [{1}] / {2}", evExec.Name, evExec.Id, evExec.Operation)
                    If evExec.Operation = OperationType.Delete Then
                        ' Deletes by the entry's own Id, with no mapping lookup, and records
                        ' nothing in mappingInfo.
                        Evento.Delete(evExec.Id)
                    Else
                        Dim evi = importDefs.ImportedInfo.ImpEvents _
                                                         .Where(Function(e) e.Id = evExec.Id) _
                                                         .Select(Function(e) e) _
                                                         .FirstOrDefault
                        ' The edits below are made on the object CloneObject returns rather than
                        ' on the entry held in ImportedInfo.ImpEvents.
                        evi = CloneObject(evi)
                        ' The source Id is kept so the mapping at the end can link it to the
                        ' stored Id.
                        Dim cpId = evi.Id
                        ' Cleared before saving; Insert replaces it with the new Id and Update
                        ' with MappedId.
                        evi.Id = 0
                        ' Events take their part from the EventPart mapping, while shortcuts,
                        ' observers and entry points use PortalPart.
                        evi.PartId = mappingInfo.GetMappedValue(TipoMapeamento.EventPart, evi.PartId)
                        evi.ProcessoId = importDefs.ProcessId
                        ' A Nothing or whitespace-only Status is saved as an empty string.
                        If String.IsNullOrWhiteSpace(evi.Status) Then evi.Status = String.Empty
                        ' Only positive origin ids are remapped; 0 or a negative value is saved
                        ' unchanged.
                        If evi.OrigemId > 0 Then
                            ' OrigemTipo tells GetMappedItemId which kind of item the origin is,
                            ' so the matching mapping is used.
                            evi.OrigemId = GetMappedItemId(mappingInfo, evi.OrigemTipo, evi.OrigemId)
                        End If
                        If evi.SucessorId > 0 Then
                            evi.SucessorId = GetMappedItemId(mappingInfo, evi.SucessorTipo, evi.SucessorId)
                        End If
                        ' With another operation value nothing is saved, Id stays 0, and the
                        ' source Id is mapped to 0. On Insert, source Id 15 with Create returning
                        ' 230 gives the mapping Evento 15 -> 230.
                        If evExec.Operation = OperationType.Insert Then
                            evi.Id = Evento.Create(evi)
                        ElseIf evExec.Operation = OperationType.Update Then
                            evi.Id = evExec.MappedId
                            Evento.Update(evi)
                        End If

                        mappingInfo.AddMappedValue(TipoMapeamento.Evento, cpId, evi.Id)
                    End If
                Catch ex As Exception
                    ' Builds the log text from msgDesc plus the full exception after a line break.
                    Dim msg = String.Format("## ERROR ON IMPORT - {0} ##:{1}{2}", msgDesc, vbNewLine, ex)
                    Monitoring.Events.Raise(Monitoring.EventTypes.ErrorEvent,
                                            "Process Import",
                                            msg,
                                            Monitoring.EventCodes.ImportError)
                    ' The user-facing error uses the "imperrevt" glossary text with msgDesc filled
                    ' in, and the loop moves on to the next event.
                    returnValue.AddMessage(ImportResult.MessageType.Error,
                                           String.Format(MngGlossary.GetText("imperrevt"), msgDesc))
                End Try
            Next

        End If

        ' Added whether or not any event failed and also when there were no event entries.
        returnValue.AddMessage(ImportResult.MessageType.OK, MngGlossary.GetText("impevents"))

    End Sub

#End Region

#Region "Shortcuts Import Functions"

    ''' <summary>
    ''' Imports shortcuts in two passes over the same array so that every top-level shortcut is
    ''' mapped before any child needs its parent's new Id.
    ''' </summary>
    Private Sub ImportLinks(ByVal importDefs As ImportParameters,
                            ByRef mappingInfo As ImportMapping,
                            ByRef returnValue As ImportResult)

        'order links to create parents first
        Dim exec = importDefs.ExecutionData _
                                             .Where(Function(d) d.Type = ImportComponent.Link) _
                                             .Select(Function(d) d)
        ' Materialised once because both passes iterate it.
        Dim lnks = GetArray(exec)
        Dim msgDesc As String = Nothing

        ' With no link entries neither pass runs and no message is added.
        If lnks IsNot Nothing AndAlso lnks.Any Then
            For Each lnkExec In lnks
                Try
                    msgDesc = String.Format("LINK: {0} [{1}] / {2}", lnkExec.Name, lnkExec.Id, lnkExec.Operation)
                    If lnkExec.Operation = OperationType.Delete Then
                        Atalho.Delete(lnkExec.Id)
                    Else
                        Dim lnk = importDefs.ImportedInfo.ImpLinks _
                                                         .Where(Function(l) l.Id = lnkExec.Id) _
                                                         .Select(Function(l) l) _
                                                         .FirstOrDefault
                        ' First pass: deletes and top-level shortcuts only; children wait for the
                        ' second pass.
                        If lnk.ParentId <> 0 Then Continue For
                        ImportEvent(lnkExec, lnk, importDefs, mappingInfo)

                    End If
                Catch ex As Exception
                    Dim msg = String.Format("## ERROR ON IMPORT - {0} ##:{1}{2}", msgDesc, vbNewLine, ex)
                    Monitoring.Events.Raise(Monitoring.EventTypes.ErrorEvent,
                                            "Process Import",
                                            msg,
                                            Monitoring.EventCodes.ImportError)
                    returnValue.AddMessage(ImportResult.MessageType.Error,
                                           String.Format(MngGlossary.GetText("imperrstc"), msgDesc))
                End Try
            Next

            ' Second pass: only children. A child whose parent is itself a child needs that parent
            ' earlier in this list, or its parent lookup will not find it.
            For Each lnkExec In lnks
                Try
                    msgDesc = String.Format("LINK: {0} [{1}] / {2}", lnkExec.Name, lnkExec.Id, lnkExec.Operation)
                    If lnkExec.Operation = OperationType.Delete Then
                        ' Deletes were already done in the first pass.
                        Continue For
                    Else
                        Dim lnk = importDefs.ImportedInfo.ImpLinks _
                                                         .Where(Function(l) l.Id = lnkExec.Id) _
                                                         .Select(Function(l) l) _
                                                         .FirstOrDefault
                        ' Top-level shortcuts were already saved in the first pass.
                        If lnk.ParentId = 0 Then Continue For
                        ImportEvent(lnkExec, lnk, importDefs, mappingInfo)

                    End If
                Catch ex As Exception
                    Dim msg = String.Format("## ERROR ON IMPORT - {0} ##:{1}{2}", msgDesc, vbNewLine, ex)
                    Monitoring.Events.Raise(Monitoring.EventTypes.ErrorEvent,
                                            "Process Import",
                                            msg,
                                            Monitoring.EventCodes.ImportError)
                    returnValue.AddMessage(ImportResult.MessageType.Error,
                                           String.Format(MngGlossary.GetText("imperrstc"), msgDesc))
                End Try
            Next

        End If
    End Sub

    ''' <summary>
    ''' Saves one shortcut and records it under TipoMapeamento.Atalho. Its exceptions go up to the
    ''' caller's Catch, which logs them with the caller's msgDesc.
    ''' </summary>
    Private Sub ImportEvent(ByVal lnkExec As ImportExecution,
                            ByVal lnkInfo As Objects.Atalho,
                            ByVal importDefs As ImportParameters,
                            ByRef mappingInfo As ImportMapping)

        ' Taken before CloneObject so the mapping always uses the Id from ImportedInfo.
        Dim cloneId = lnkInfo.Id
        lnkInfo = CloneObject(lnkInfo)
        lnkInfo.Id = 0
        ' PartId is translated through the PortalPart mapping, which must already be filled.
        lnkInfo.PartId = mappingInfo.GetMappedValue(TipoMapeamento.PortalPart, lnkInfo.PartId)
        lnkInfo.ProcessoId = importDefs.ProcessId
        ' The parent is resolved through the Atalho mapping filled by earlier calls of this
        ' method. A result of 0 means the parent has not been mapped, and the shortcut is rejected
        ' instead of being saved under parent 0.
        If lnkInfo.ParentId <> 0 Then
            Dim mappedParentId = mappingInfo.GetMappedValue(TipoMapeamento.Atalho, lnkInfo.ParentId)
            If mappedParentId = 0 Then Throw New Exception("Shortcut parent not found !!!")
            lnkInfo.ParentId = mappedParentId
        End If

        If lnkExec.Operation = OperationType.Insert Then
            lnkInfo.Id = Atalho.Create(lnkInfo)
            ' A Create result below 1 is treated as a failed insert; throwing here prevents
            ' mapping the shortcut to an invalid Id.
            If lnkInfo.Id < 1 Then Throw New Exception("Error on shortcut insert!")
        ElseIf lnkExec.Operation = OperationType.Update Then
            ' Update writes onto the already mapped target record given by the execution entry.
            lnkInfo.Id = lnkExec.MappedId
            Atalho.Update(lnkInfo)
        End If

        ' Must come before child shortcuts are processed, because their parent lookup reads this
        ' mapping.
        mappingInfo.AddMappedValue(TipoMapeamento.Atalho, cloneId, lnkInfo.Id)

        ' Runs for both Insert and Update with the mapped part and the stored shortcut Id.
        UpdateNodeActivity(lnkInfo.PartId, lnkInfo.Id)
    End Sub

#End Region

#Region "Observers Import Functions"

    ''' <summary>
    ''' Imports observers one by one. Like events, but the part comes from PortalPart, the access
    ''' list is rewritten, and a failed insert throws.
    ''' </summary>
    Private Sub ImportObservers(ByVal importDefs As ImportParameters,
                                ByRef mappingInfo As ImportMapping,
                                ByRef returnValue As ImportResult)

        Dim observers = importDefs.ExecutionData _
                                             .Where(Function(d) d.Type = ImportComponent.Observer) _
                                             .Select(Function(d) d)
        Dim exec = GetArray(observers)
        Dim msgDesc As String = Nothing
        If exec IsNot Nothing AndAlso exec.Any Then
            For Each ovExec In exec
                Try
                    msgDesc = String.Format("OBSERVER: {0} [{1}] / {2}", ovExec.Name, ovExec.Id, ovExec.Operation)
                    If ovExec.Operation = OperationType.Delete Then
                        Observador.Delete(ovExec.Id)
                    Else
                        Dim ovi = importDefs.ImportedInfo.ImpObservers _
                                                         .Where(Function(e) e.Id = ovExec.Id) _
                                                         .Select(Function(e) e) _
                                                         .FirstOrDefault
                        ovi = CloneObject(ovi)
                        Dim cpId = ovi.Id
                        ovi.Id = 0
                        ' Unlike events, observers map their part through PortalPart.
                        ovi.PartId = mappingInfo.GetMappedValue(TipoMapeamento.PortalPart, ovi.PartId)
                        ovi.ProcessoId = importDefs.ProcessId
                        ' The access list is rewritten through mappingInfo. The label "observer"
                        ' plus the observer's name and returnValue are passed so ReplaceAccessList
                        ' can identify this observer when it reports on the list.
                        ovi.ListaAcesso = ReplaceAccessList(ovi.ListaAcesso, mappingInfo,
                                                            String.Format("{0} {1}", MngGlossary.GetText("observer"), ovi.Nome),
                                                            returnValue)

                        If ovExec.Operation = OperationType.Insert Then
                            ovi.Id = Observador.Create(ovi)
                            ' A Create result below 1 raises an exception so the Catch reports it
                            ' and no mapping is recorded.
                            If ovi.Id < 1 Then Throw New Exception("Error on observer insert!")
                        ElseIf ovExec.Operation = OperationType.Update Then
                            ovi.Id = ovExec.MappedId
                            Observador.Update(ovi)
                        End If

                        ' Records source Id -> stored Id under Observador; with an operation other
                        ' than Insert or Update this maps to 0.
                        mappingInfo.AddMappedValue(TipoMapeamento.Observador, cpId, ovi.Id)
                        ' Runs after the mapping is recorded and uses the mapped part Id.
                        UpdateNodeActivity(ovi.PartId, ovi.Id)
                    End If
                Catch ex As Exception
                    Dim msg = String.Format("## ERROR ON IMPORT - {0} ##:{1}{2}", msgDesc, vbNewLine, ex)
                    Monitoring.Events.Raise(Monitoring.EventTypes.ErrorEvent,
                                            "Process Import",
                                            msg,
                                            Monitoring.EventCodes.ImportError)
                    returnValue.AddMessage(ImportResult.MessageType.Error,
                                           String.Format(MngGlossary.GetText("imperrobs"), msgDesc))
                End Try
            Next

        End If
    End Sub

#End Region

#Region "EntryPoints Import Functions"

    ''' <summary>
    ''' Imports entry points one by one. Besides the part, each entry point's step (EtapaID) is
    ''' translated through the Activity mapping, so activities must be imported before this runs.
    ''' </summary>
    Private Sub ImportEntryPoints(ByVal importDefs As ImportParameters,
                                  ByRef mappingInfo As ImportMapping,
                                  ByRef returnValue As ImportResult)


        Dim entryPoints = importDefs.ExecutionData _
                                             .Where(Function(d) d.Type = ImportComponent.EntryPoint) _
                                             .Select(Function(d) d)
        Dim exec = GetArray(entryPoints)
        Dim msgDesc As String = Nothing
        If exec IsNot Nothing AndAlso exec.Any Then
            For Each entExec In exec
                Try
                    msgDesc = String.Format("ENTRYPOINT: {0} [{1}] / {2}", entExec.Name, entExec.Id, entExec.Operation)
                    If entExec.Operation = OperationType.Delete Then
                        PontoEntrada.Delete(entExec.Id)
                    Else
                        Dim entpi = importDefs.ImportedInfo.ImpEntryPoints _
                                                         .Where(Function(e) e.Id = entExec.Id) _
                                                         .Select(Function(e) e) _
                                                         .FirstOrDefault
                        entpi = CloneObject(entpi)
                        Dim cpId = entpi.Id
                        entpi.Id = 0
                        entpi.PartId = mappingInfo.GetMappedValue(TipoMapeamento.PortalPart, entpi.PartId)
                        entpi.ProcessoId = importDefs.ProcessId
                        ' Relies on the Activity mapping already holding the source step Id.
                        entpi.EtapaID = mappingInfo.GetMappedValue(TipoMapeamento.Activity, entpi.EtapaID)

                        If entExec.Operation = OperationType.Insert Then
                            entpi.Id = PontoEntrada.Create(entpi)
                            ' A non-positive Id from Create aborts this entry point so no bad
                            ' mapping is recorded.
                            If entpi.Id < 1 Then Throw New Exception("Error on Entry Point insert!")
                        ElseIf entExec.Operation = OperationType.Update Then
                            entpi.Id = entExec.MappedId
                            PontoEntrada.Update(entpi)
                        End If

                        ' Records source Id -> stored Id under EntryPoint before
                        ' UpdateNodeActivity is called.
                        mappingInfo.AddMappedValue(TipoMapeamento.EntryPoint, cpId, entpi.Id)

                        UpdateNodeActivity(entpi.PartId, entpi.Id)
                    End If
                Catch ex As Exception
                    Dim msg = String.Format("## error on import - {0} ##:{1}{2}", msgDesc, vbNewLine, ex)
                    Monitoring.Events.Raise(Monitoring.EventTypes.ErrorEvent,
                                            "process import",
                                            msg,
                                            Monitoring.EventCodes.ImportError)
                    ' The user-facing error uses the "imperrepnt" glossary text, and processing
                    ' continues with the next entry point.
                    returnValue.AddMessage(ImportResult.MessageType.Error,
                                           String.Format(MngGlossary.GetText("imperrepnt"), msgDesc))
                End Try
            Next

        End If
    End Sub

#End Region

End Module
