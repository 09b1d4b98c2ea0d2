' Groups the service classes for each part of a process definition under Processo.Configuration.
' Every method passes its arguments unchanged to the like-named Domain module and returns that
' module's result. No state is held here. Return and parameter types are written as Objects.X
' because the nested classes share those names, and inside Configuration an unqualified name would
' resolve to the nested service class instead. Keys vary by part: most reads take the part's own
' id, lists are scoped by process, step, activity or condenser id, and sub-process records are
' keyed by activity id.
Imports DrataVia.WFWorkflow.Objects

Partial Public Class Processo

    ''' <summary>
    ''' The parts a process is built of. Each nested class forwards to the domain module that
    ''' stores that part.
    ''' </summary>
    Public Class Configuration

        ''' <summary>
        ''' Activity services, together with the activity's outputs (Saida), which go to
        ''' Domain.AtividadeSaida rather than to a nested class of their own.
        ''' </summary>
        Public Class Atividade

            Public Shared Function GetInfo(atividadeId As Integer) As Objects.Atividade
                Return Domain.Atividade.GetInfo(atividadeId)
            End Function

            ''' <summary>
            ''' Every filter is optional and passed through as given, so a call with no arguments
            ''' forwards 0, two empty strings and Nothing. Which records those defaults select is
            ''' decided by Domain.Atividade.List.
            ''' </summary>
            Public Shared Function List(Optional processoId As Integer = 0, Optional aliasAnexo As String = "", Optional moduloGuid As String = "", Optional preloadProperties As List(Of String) = Nothing) As IEnumerable(Of Objects.Atividade)
                Return Domain.Atividade.List(processoId, aliasAnexo, moduloGuid, preloadProperties)
            End Function

            ''' <summary>
            ''' atividadeInfo is ByRef, so an object assigned by the domain call reaches the
            ''' caller's variable only if that call also takes its argument ByRef. The Integer is
            ''' the domain's result, returned unchanged.
            ''' </summary>
            Public Shared Function Create(ByRef atividadeInfo As Objects.Atividade) As Integer
                Return Domain.Atividade.Create(atividadeInfo)
            End Function

            Public Shared Sub Update(ByRef atividadeInfo As Objects.Atividade)
                Domain.Atividade.Update(atividadeInfo)
            End Sub

            ''' <summary>
            ''' Outputs are listed by their activity's id but are read, updated and deleted by their
            ''' own saida id.
            ''' </summary>
            Public Shared Function ListSaidas(atividadeId As Integer) As IEnumerable(Of Objects.AtividadeSaida)
                Return Domain.AtividadeSaida.List(atividadeId)
            End Function

            Public Shared Function GetSaida(saidaId As Integer) As Objects.AtividadeSaida
                Return Domain.AtividadeSaida.GetInfo(saidaId)
            End Function

            Public Shared Function CreateSaida(ByRef saidaInfo As Objects.AtividadeSaida) As Integer
                Return Domain.AtividadeSaida.Create(saidaInfo)
            End Function

            Public Shared Sub UpdateSaida(ByRef saidaInfo As Objects.AtividadeSaida)
                Domain.AtividadeSaida.Update(saidaInfo)
            End Sub

            Public Shared Sub DeleteSaida(saidaId As Integer)
                Domain.AtividadeSaida.Delete(saidaId)
            End Sub

        End Class

        ''' <summary>
        ''' Steps of a process, plus module message settings, which are looked up by process id or
        ''' module guid rather than by step.
        ''' </summary>
        Public Class Etapa

            Public Shared Function GetInfo(etapaId As Integer) As Objects.EtapaProcesso
                Return Domain.EtapaProcesso.GetInfo(etapaId)
            End Function

            Public Shared Function List(processoId As Integer) As IEnumerable(Of Objects.EtapaProcesso)
                Return Domain.EtapaProcesso.List(processoId)
            End Function

            ''' <summary>
            ''' Steps in the scope of the activity's node.
            ''' </summary>
            Public Shared Function ListOnScope(atividadeId As Integer) As IEnumerable(Of Objects.EtapaProcesso)
                ' Takes an activity id, unlike List, which takes a process id.
                Return Domain.EtapaProcesso.ListOnScope(atividadeId)
            End Function

            ''' <summary>
            ''' Returns ScopedSteps objects from a separate domain module, not EtapaProcesso
            ''' records.
            ''' </summary>
            Public Shared Function ListScoped(processoId As Integer) As IEnumerable(Of Objects.ScopedSteps)
                Return Domain.ScopedSteps.List(processoId)
            End Function

            Public Shared Function Create(ByRef etapaInfo As Objects.EtapaProcesso) As Integer
                Return Domain.EtapaProcesso.Create(etapaInfo)
            End Function

            ''' <summary>
            ''' Unlike Atividade.Update, the argument here is ByVal, so the caller's variable keeps
            ''' the same object whatever the domain call does.
            ''' </summary>
            Public Shared Sub Update(etapaInfo As Objects.EtapaProcesso)
                Domain.EtapaProcesso.Update(etapaInfo)
            End Sub

            ''' <summary>
            ''' Rebuilds the step's dependency records from its access rule and deadlines.
            ''' </summary>
            Public Shared Sub ProcessaDependencias(etapaId As Integer)
                ' Nothing in this class calls this after Create or Update, so deciding when it
                ' must run is left to the caller.
                Domain.Dependencias.ProcessaDependenciasEtapa(etapaId)
            End Sub

            ''' <summary>
            ''' The dictionary maps strings to strings as Domain.Modulo builds it. This method adds
            ''' no copying or filtering.
            ''' </summary>
            Public Shared Function ModulosMensagem(processoId As Integer) As Dictionary(Of String, String)
                Return Domain.Modulo.ListModulosMensagem(processoId)
            End Function

            Public Shared Function GetControleConfigMensagem(moduloGuid As String) As String
                Return Domain.Modulo.GetControleConfigMensagem(moduloGuid)
            End Function

            Public Shared Function GetControleMostraMensagem(moduloGuid As String) As String
                Return Domain.Modulo.GetControleMostraMensagem(moduloGuid)
            End Function

        End Class

        ''' <summary>
        ''' Entry points can be read, listed and updated here, but not created or deleted.
        ''' </summary>
        Public Class PontoEntrada

            Public Shared Function GetInfo(pontoEntradaId As Integer) As Objects.PontoEntrada
                Return Domain.PontoEntrada.GetInfo(pontoEntradaId)
            End Function

            ''' <summary>
            ''' Looks up by two guids, the item's and the process's. GetAllGuidEntries takes the
            ''' same pair and returns a sequence where this method returns a single entry.
            ''' </summary>
            Public Shared Function GetInfobyGuid(itemGuid As String, processGuid As String) As Objects.PontoEntrada
                Return Domain.PontoEntrada.GetInfobyGuid(itemGuid, processGuid)
            End Function

            Public Shared Function GetAllGuidEntries(itemGuid As String, processGuid As String) As IEnumerable(Of Objects.PontoEntrada)
                Return Domain.PontoEntrada.GetAllGuidEntries(itemGuid, processGuid)
            End Function

            ''' <summary>
            ''' etapaId defaults to 0 and is forwarded as is.
            ''' </summary>
            Public Shared Function List(processoId As Integer, Optional etapaId As Integer = 0) As IEnumerable(Of Objects.PontoEntrada)
                Return Domain.PontoEntrada.List(processoId, etapaId)
            End Function

            Public Shared Sub Update(pontoEntradaInfo As Objects.PontoEntrada)
                Domain.PontoEntrada.Update(pontoEntradaInfo)
            End Sub

        End Class

        ''' <summary>
        ''' List and GetDefault take no process or step argument, unlike the list and read methods
        ''' of the other parts here.
        ''' </summary>
        Public Class SLA

            Public Shared Function GetInfo(slaId As Integer) As Objects.EtapaSla
                Return Domain.EtapaSla.GetInfo(slaId)
            End Function

            Public Shared Function GetDefault() As Objects.EtapaSla
                Return Domain.EtapaSla.GetDefault()
            End Function

            Public Shared Function List() As IEnumerable(Of Objects.EtapaSla)
                Return Domain.EtapaSla.List()
            End Function

            Public Shared Function Create(ByRef slaInfo As Objects.EtapaSla) As Integer
                Return Domain.EtapaSla.Create(slaInfo)
            End Function

            Public Shared Sub Update(slaInfo As Objects.EtapaSla)
                Domain.EtapaSla.Update(slaInfo)
            End Sub

            Public Shared Sub Delete(slaId As Integer)
                Domain.EtapaSla.Delete(slaId)
            End Sub

        End Class

        ''' <summary>
        ''' Deadlines are listed per step id and are otherwise addressed by their own prazo id.
        ''' </summary>
        Public Class Prazo

            Public Shared Function GetInfo(prazoId As Integer) As Objects.Prazo
                Return Domain.Prazo.GetInfo(prazoId)
            End Function

            Public Shared Function List(etapaId As Integer) As IEnumerable(Of Objects.Prazo)
                Return Domain.Prazo.List(etapaId)
            End Function

            Public Shared Function Create(ByRef prazoInfo As Objects.Prazo) As Integer
                Return Domain.Prazo.Create(prazoInfo)
            End Function

            Public Shared Sub Update(prazoInfo As Objects.Prazo)
                Domain.Prazo.Update(prazoInfo)
            End Sub

            Public Shared Sub Delete(prazoId As Integer)
                Domain.Prazo.Delete(prazoId)
            End Sub

        End Class

        ''' <summary>
        ''' Diagram nodes, with full read and write access. The links between nodes are handled by
        ''' NodeLink.
        ''' </summary>
        Public Class Node

            Public Shared Function GetInfo(nodeId As Integer) As Objects.Node
                Return Domain.Node.GetInfo(nodeId)
            End Function

            Public Shared Function List(processoId As Integer) As IEnumerable(Of Objects.Node)
                Return Domain.Node.List(processoId)
            End Function

            Public Shared Function Create(ByRef nodeInfo As Objects.Node) As Integer
                Return Domain.Node.Create(nodeInfo)
            End Function

            Public Shared Sub Update(ByRef nodeInfo As Objects.Node)
                Domain.Node.Update(nodeInfo)
            End Sub

            Public Shared Sub Delete(nodeId As Integer)
                Domain.Node.Delete(nodeId)
            End Sub

        End Class

        ''' <summary>
        ''' Offers only writes: links are created, updated and deleted by their own id, and this
        ''' class has no read or list method for them.
        ''' </summary>
        Public Class NodeLink

            Public Shared Function Create(ByRef linkInfo As Objects.NodeLink) As Integer
                Return Domain.NodeLink.Create(linkInfo)
            End Function

            Public Shared Sub Update(ByRef linkInfo As Objects.NodeLink)
                Domain.NodeLink.Update(linkInfo)
            End Sub

            Public Shared Sub Delete(linkId As Integer)
                Domain.NodeLink.Delete(linkId)
            End Sub

        End Class

        ''' <summary>
        ''' Shortcuts can be read, listed and updated but not created or deleted here.
        ''' </summary>
        Public Class Atalho

            Public Shared Function GetInfo(atalhoId As Integer) As Objects.Atalho
                Return Domain.Atalho.GetInfo(atalhoId)
            End Function

            Public Shared Function List(processoId As Integer) As IEnumerable(Of Objects.Atalho)
                Return Domain.Atalho.List(processoId)
            End Function

            Public Shared Sub Update(ByRef atalhoInfo As Objects.Atalho)
                Domain.Atalho.Update(atalhoInfo)
            End Sub

        End Class

        Public Class SubProcess

            ''' <summary>
            ''' The sub-process configuration of an activity; its key is the activity id.
            ''' </summary>
            Public Shared Function GetInfo(atividadeId As Integer) As Objects.SubProcess
                Return Domain.SubProcess.GetInfo(atividadeId)
            End Function

            Public Shared Function List(processoId As Integer) As IEnumerable(Of Objects.SubProcess)
                Return Domain.SubProcess.List(processoId)
            End Function

            ''' <summary>
            ''' This is a Sub, so no key comes back. The record is addressed afterwards by the
            ''' activity id it belongs to, which is what GetInfo and Delete take.
            ''' </summary>
            Public Shared Sub Create(ByRef subProcessInfo As Objects.SubProcess)
                Domain.SubProcess.Create(subProcessInfo)
            End Sub

            Public Shared Sub Update(subProcessInfo As Objects.SubProcess)
                Domain.SubProcess.Update(subProcessInfo)
            End Sub

            Public Shared Sub Delete(atividadeId As Integer)
                Domain.SubProcess.Delete(atividadeId)
            End Sub

            ''' <summary>
            ''' Fills the activity of the item subprocesses that have antecessors but no activity yet
            ''' (migration); -1 takes every execution level. Returns how many were saved.
            ''' </summary>
            Public Shared Function UpdateAntecessors(Optional itemLevel As Integer = -1) As Integer
                ' The default of -1 is forwarded to Domain.ItemSubProcess, a different module from
                ' the one the rest of this class uses.
                Return Domain.ItemSubProcess.UpdateAllAntecessors(itemLevel)
            End Function

        End Class

        ''' <summary>
        ''' Decisions are listed by step id and read or updated by their own id.
        ''' </summary>
        Public Class Decisao

            Public Shared Function GetInfo(decisaoId As Integer) As Objects.Decisao
                Return Domain.Decisao.GetInfo(decisaoId)
            End Function

            Public Shared Function List(etapaId As Integer) As IEnumerable(Of Objects.Decisao)
                Return Domain.Decisao.List(etapaId)
            End Function

            Public Shared Sub Update(ByRef decisaoInfo As Objects.Decisao)
                Domain.Decisao.Update(decisaoInfo)
            End Sub

        End Class

        Public Class Filtro

            ''' <summary>
            ''' preloadProperties defaults to Nothing and is passed through unchanged.
            ''' </summary>
            Public Shared Function GetInfo(filtroId As Integer, Optional preloadProperties As List(Of String) = Nothing) As Objects.Filtro
                Return Domain.Filtro.GetInfo(filtroId, preloadProperties)
            End Function

            Public Shared Sub Update(filtroInfo As Objects.Filtro)
                Domain.Filtro.Update(filtroInfo)
            End Sub

            ''' <summary>
            ''' The rules (portal, area, access list) of a filter.
            ''' </summary>
            Public Class Item

                ''' <summary>
                ''' Rules are created and deleted one at a time by id. This class has no update
                ''' method for them.
                ''' </summary>
                Public Shared Function Create(ByRef itemInfo As Objects.FiltroItem) As Integer
                    Return Domain.FiltroItem.Create(itemInfo)
                End Function

                Public Shared Sub Delete(itemId As Integer)
                    Domain.FiltroItem.Delete(itemId)
                End Sub

            End Class

        End Class

        ''' <summary>
        ''' Observer records are only read and updated here.
        ''' </summary>
        Public Class Observador

            Public Shared Function GetInfo(observadorId As Integer) As Objects.Observador
                Return Domain.Observador.GetInfo(observadorId)
            End Function

            Public Shared Sub Update(observadorInfo As Objects.Observador)
                Domain.Observador.Update(observadorInfo)
            End Sub

        End Class

        Public Class Condensador

            ''' <summary>
            ''' ListEtapas takes the condenser's id, while DeleteEtapa takes the id of a single
            ''' EtapaCondensador record, so the two ids are not interchangeable.
            ''' </summary>
            Public Shared Function ListEtapas(condensadorId As Integer) As IEnumerable(Of Objects.EtapaCondensador)
                Return Domain.EtapaCondensador.List(condensadorId)
            End Function

            Public Shared Function CreateEtapa(ByRef etapaCondensadorInfo As Objects.EtapaCondensador) As Integer
                Return Domain.EtapaCondensador.Create(etapaCondensadorInfo)
            End Function

            Public Shared Sub DeleteEtapa(etapaCondensadorId As Integer)
                Domain.EtapaCondensador.Delete(etapaCondensadorId)
            End Sub

        End Class

        Public Class Evento

            Public Shared Function GetInfo(eventoId As Integer) As Objects.Evento
                Return Domain.Evento.GetInfo(eventoId)
            End Function

            ''' <summary>
            ''' Each optional filter defaults to 0. For the two ComponenteProcesso arguments, that
            ''' is the enum's zero value whether or not a member is named for it. All four filters
            ''' are forwarded unchanged.
            ''' </summary>
            Public Shared Function List(processoId As Integer,
                                        Optional origemId As Integer = 0, Optional origemTipo As Constantes.ComponenteProcesso = 0,
                                        Optional sucessorId As Integer = 0, Optional sucessorTipo As Constantes.ComponenteProcesso = 0) As IEnumerable(Of Objects.Evento)
                Return Domain.Evento.List(processoId, origemId, origemTipo, sucessorId, sucessorTipo)
            End Function

            Public Shared Sub Update(eventoInfo As Objects.Evento)
                Domain.Evento.Update(eventoInfo)
            End Sub

        End Class

    End Class

End Class
