' Applies an import's condenser, marker, GPS and dependency entries to the target process. Each
' routine filters ExecutionData by component type. For each entry it either deletes by Id, or
' finds the matching imported record, rewrites its ids through mappingInfo and creates or updates
' it. Translated ids are only read from mappingInfo and never added to it. A failing entry is
' caught, raised as a monitoring error event and recorded as a warning in returnValue, and the
' loop then moves on to the next entry.
Imports DrataVia.WFWorkflow.Domain
Imports DrataVia.WFWorkflow.Objects
Imports DrataVia.WFWorkflow.Objects.Execucao
Imports DrataVia.WFWorkflow.Objects.Execucao.Export
Imports DrataVia.WFWorkflow.Objects.Abstractions

Namespace Global.DrataVia.WFWorkflow.Domain
Partial Public Module Import

#Region "import manager - complete process"
#Region "import manager - import data & blueprint checks"
    ''' <summary>
    ''' Deletes use comp.Id unchanged, while updates target comp.MappedId. If no imported condenser
    ''' has comp.Id, condenser is Nothing, and the resulting exception ends in the Catch as a
    ''' warning.
    ''' </summary>
    Private Sub ImportCondensers(importDefs As ImportParameters, ByRef mappingInfo As ImportMapping, ByRef returnValue As ImportResult)
        Dim currComponent As String = Nothing
        Dim condensers() = GetArray(From d In importDefs.ExecutionData Where d.Type = ImportComponent.Condenser Select d)
        If (condensers IsNot Nothing) AndAlso (condensers.Any()) Then
            For Each comp In condensers
                Try
                    ' Set before any work, so the Catch message names the entry that failed even
                    ' though the variable outlives the loop.
                    currComponent = $"CONDENSER: {comp.Name} [{comp.Id}] / {comp.Operation}"
                    If comp.Operation = OperationType.Delete Then
                        EtapaCondensador.Delete(comp.Id)
                    Else
                        Dim condenser = (From c In importDefs.ImportedInfo.ImpCondensers Where c.Id = comp.Id Select c).FirstOrDefault()
                        ' Clears the source id so the record carries no foreign key of its own.
                        ' Insert replaces it with the id returned by Create.
                        condenser.Id = 0
                        condenser.NodeId = mappingInfo.GetMappedValue(Constantes.Importacao.TipoMapeamento.md_NODE, condenser.NodeId)
                        ' Reloads the node details from the mapped node id, so the condenser
                        ' refers to the target-side node.
                        condenser.Condensador = Node.GetInfo(condenser.NodeId)
                        If comp.Operation = OperationType.Insert Then
                            ' Only inserts translate EtapaId. An update keeps the EtapaId exactly
                            ' as it came in the imported data.
                            condenser.EtapaId = mappingInfo.GetMappedValue(Constantes.Importacao.TipoMapeamento.md_OBJETO, condenser.EtapaId)
                            condenser.Id = EtapaCondensador.Create(condenser)
                        ElseIf comp.Operation = OperationType.Update Then
                            condenser.Id = comp.MappedId
                            EtapaCondensador.Update(condenser)
                        End If

                    End If
                Catch ex As Exception
                    Dim msg = $"## error on import - {currComponent} ##:{vbCrLf}{ex}"
                    DrataVia.Monitoring.Events.Raise(DrataVia.Monitoring.EventTypes.Error, "process import", msg, DrataVia.Monitoring.EventCodes.PublicacaoComProblemas, Nothing)
                    returnValue.AddMessage(ImportResult.MessageType.Warning, $"{MngGlossary.GetText("imperrcond")} / {currComponent}")
                End Try
            Next
        End If
    End Sub
    Private Sub ImportMarkers(importDefs As ImportParameters, ByRef mappingInfo As ImportMapping, ByRef returnValue As ImportResult)
        Dim currComponent As String = Nothing
        Dim markers() = GetArray(From d In importDefs.ExecutionData Where d.Type = ImportComponent.Marker Select d)
        If (markers IsNot Nothing) AndAlso (markers.Any()) Then
            ' Existing markers of the process are read once before the loop. Deletes made during
            ' the loop do not refresh this list.
            Dim allMarkers = Marker.List(importDefs.ProcessId)
            For Each comp In markers
                Try
                    currComponent = $"MARKER: {comp.Name} [{comp.Id}] / {comp.Operation}"
                    If comp.Operation = OperationType.Delete Then
                        Marker.Delete(comp.Id)
                    Else
                        Dim markerInfo = (From m In importDefs.ImportedInfo.ImpMarkers Where m.Id = comp.Id Select m).FirstOrDefault()
                        markerInfo.Id = 0
                        markerInfo.ProcessId = importDefs.ProcessId
                        markerInfo.NodeId = mappingInfo.GetMappedValue(Constantes.Importacao.TipoMapeamento.md_NODE, markerInfo.NodeId)
                        ' The marker's Componente value, cast to a mapping kind, picks which
                        ' mapping table translates IdComponente.
                        markerInfo.IdComponente = mappingInfo.GetMappedValue(CType(markerInfo.Componente, Constantes.Importacao.TipoMapeamento), markerInfo.IdComponente)
                        ' End markers whose component did not map fall back to their mapped node.
                        ' For example, IdComponente 0 with NodeId 7 becomes IdComponente 7.
                        If (markerInfo.TipoInt = Constantes.ComponenteProcesso.Fim) AndAlso (markerInfo.IdComponente = 0) Then
                            markerInfo.IdComponente = markerInfo.NodeId
                        End If
                        ' An Update whose comp.Id is not among the existing marker ids becomes an
                        ' Insert. This overwrites comp.Operation on the entry itself.
                        If comp.Operation = OperationType.Update AndAlso Not (From m In allMarkers Where m.Id = comp.Id Select m).Any() Then
                            comp.Operation = OperationType.Insert
                        End If
                        If comp.Operation = OperationType.Insert Then
                            ' The new marker is created with Id 0, and the returned value is not
                            ' kept.
                            Marker.Create(markerInfo)
                        ElseIf comp.Operation = OperationType.Update Then
                            markerInfo.Id = comp.MappedId
                            Marker.Update(markerInfo)
                        End If
                    End If
                Catch ex As Exception
                    Dim msg = $"## error on import - {currComponent} ##:{vbCrLf}{ex}"
                    DrataVia.Monitoring.Events.Raise(DrataVia.Monitoring.EventTypes.Error, "process import", msg, DrataVia.Monitoring.EventCodes.PublicacaoComProblemas, Nothing)
                    returnValue.AddMessage(ImportResult.MessageType.Warning, $"{MngGlossary.GetText("imperrmkr")} / {currComponent}")
                End Try
            Next
            ' Added once after the loop, whether or not any entry produced a warning.
            returnValue.AddMessage(ImportResult.MessageType.OK, MngGlossary.GetText("impmarkers"))
        End If
    End Sub
    Private Sub ImportGPS(importDefs As ImportParameters, ByRef mappingInfo As ImportMapping, ByRef returnValue As ImportResult)
        Dim currComponent As String = Nothing
        Dim gpsInfo() = GetArray(From d In importDefs.ExecutionData Where d.Type = ImportComponent.GPS Select d)
        If (gpsInfo IsNot Nothing) AndAlso (gpsInfo.Any()) Then
            For Each comp In gpsInfo
                Try
                    currComponent = $"GPS: {comp.Name} [{comp.Id}] / {comp.Operation}"
                    If comp.Operation = OperationType.Delete Then
                        ProcessGPSView.Remove(comp.Id)
                    Else
                        ' GPS entries are matched by Identifier rather than by numeric Id.
                        Dim gps = (From g In importDefs.ImportedInfo.ImpGPS Where g.Identifier = comp.Identifier Select g).FirstOrDefault()
                        Dim info As New DrataVia.WFWorkflow.Objects.ProcessGPSView With {
                            .AccessList = ReplaceAccessList(gps.Access, mappingInfo, $"GPS {gps.Name}", returnValue),
                            .Configuration = gps.Config,
                            .Identifier = gps.Identifier,
                            .Name = gps.Name,
                            .Priority = gps.Priority,
                            .ProcessId = importDefs.ProcessId,
                            .ProviderIdentifier = gps.Provider
                        }
                        ' Both branches call Save. An insert leaves Id at its default, and an
                        ' update first sets it to the mapped id of the existing row.
                        If comp.Operation = OperationType.Insert Then
                            ProcessGPSView.Save(info)
                        ElseIf comp.Operation = OperationType.Update Then
                            info.Id = comp.MappedId
                            ProcessGPSView.Save(info)
                        End If
                    End If
                Catch ex As Exception
                    Dim msg = $"## error on import - {currComponent} ##:{vbCrLf}{ex}"
                    DrataVia.Monitoring.Events.Raise(DrataVia.Monitoring.EventTypes.Error, "process import", msg, DrataVia.Monitoring.EventCodes.PublicacaoComProblemas, Nothing)
                    returnValue.AddMessage(ImportResult.MessageType.Warning, $"{MngGlossary.GetText("imperrGPS")} / {currComponent}")
                End Try
            Next
        End If
    End Sub
    Private Sub ImportDependencies(importDefs As ImportParameters, ByRef mappingInfo As ImportMapping, ByRef returnValue As ImportResult)
        Dim currComponent As String = Nothing
        Dim deps() = GetArray(From d In importDefs.ExecutionData Where d.Type = ImportComponent.Dependency Select d)
        If (deps IsNot Nothing) AndAlso (deps.Any()) Then
            For Each comp In deps
                Try
                    currComponent = $"DEPENDENCIES: {comp.Name} [{comp.Id}] / {comp.Operation}"
                    If comp.Operation = OperationType.Delete Then
                        Dependencias.Delete(comp.Id)
                    Else
                        ' Each foreign key is translated through its own mapping kind. The stage
                        ' uses objects, the activity uses activity objects, and the dependent id
                        ' uses the kind stored in DependenteTipo.
                        Dim dep = (From d In importDefs.ImportedInfo.ImpDependencies Where d.Id = comp.Id Select d).FirstOrDefault()
                        dep.Id = 0
                        dep.EtapaId = mappingInfo.GetMappedValue(Constantes.Importacao.TipoMapeamento.md_OBJETO, dep.EtapaId)
                        dep.AtividadeId = mappingInfo.GetMappedValue(Constantes.Importacao.TipoMapeamento.md_ATIVIDADE_OBJ, dep.AtividadeId)
                        dep.DependenteId = mappingInfo.GetMappedValue(CType(dep.DependenteTipo, Constantes.Importacao.TipoMapeamento), dep.DependenteId)
                        dep.ProcessoId = importDefs.ProcessId
                        ' Only an Insert writes the record. Update entries are mapped and then
                        ' left unsaved here.
                        If comp.Operation = OperationType.Insert Then
                            Dependencias.Create(dep)
                        End If
                    End If
                Catch ex As Exception
                    Dim msg = $"## error on import - {currComponent} ##:{vbCrLf}{ex}"
                    DrataVia.Monitoring.Events.Raise(DrataVia.Monitoring.EventTypes.Error, "process import", msg, DrataVia.Monitoring.EventCodes.PublicacaoComProblemas, Nothing)
                    ' Unlike the other routines, the glossary text is used as a format string
                    ' here, with currComponent filling its first placeholder.
                    returnValue.AddMessage(ImportResult.MessageType.Warning, String.Format(MngGlossary.GetText("imperrdep"), currComponent))
                End Try
            Next
        End If
    End Sub
#End Region
#End Region
End Module
End Namespace
