' Builds the inbox history listing for one workflow item. It reads history records from either the
' open-item store or the finished-item store, depending on Finalizado, and turns each record into
' a listing row. Each row gets a stage name, process and subprocess names, the executor, the time
' and an action label. Stage names are cached per call, so each distinct stage id is looked up
' only once. Activity-type records take their action label from the module title, and other listed
' component types take theirs from glossary text.
Imports DrataVia.WFWorkflow.Objects
Imports DrataVia.WFWorkflow.Objects.Constantes
Imports DrataVia.WFWorkflow.Objects.Interfaces

Namespace Listagens

Public Module HistoricoCaixaEntrada
    Public Function List(ItemWorkflowId As Integer, Finalizado As Boolean, Optional ProcessoId As Integer = -1, Optional Nivel As HistoryLogLevel = HistoryLogLevel.Operational) As List(Of Listagem.HistoricoCaixaEntrada)
        Dim historicos As IEnumerable(Of IWHistorico)
        ' Both stores get -1 for the same three filters; the open-item call also passes an extra
        ' False argument.
        If Finalizado = False Then
            historicos = Domain.HistoricoItem.List(ItemWorkflowId, -1, -1, -1, ProcessoId, False, Nivel)
        Else
            historicos = Domain.HistoricoFinalizado.List(ItemWorkflowId, -1, -1, -1, ProcessoId, Nivel)
        End If
        ' The cache lives only for this call. A missing stage is stored as "N/A" too, so it is not
        ' looked up again.
        Dim nomesEtapas As New Dictionary(Of Integer, String)
        Dim nomeEtapa As String

        Dim res As New List(Of Listagem.HistoricoCaixaEntrada)
        Dim etapaInfo As DrataVia.WFWorkflow.Objects.EtapaProcesso
        For Each r As IWHistorico In historicos
            If nomesEtapas.ContainsKey(r.EtapaId) Then
                nomeEtapa = nomesEtapas(r.EtapaId)
            Else
                etapaInfo = DrataVia.WFWorkflow.Domain.EtapaProcesso.GetInfo(r.EtapaId, Nothing)
                If etapaInfo IsNot Nothing Then
                    nomeEtapa = etapaInfo.Nome
                Else
                    nomeEtapa = "N/A"
                End If
                nomesEtapas.Add(r.EtapaId, nomeEtapa)
            End If
            Dim Current As New Listagem.HistoricoCaixaEntrada
            With Current
                ' Id, Finalizado and ProcessoId come from the arguments, not from the record, so
                ' every row repeats them.
                .Id = ItemWorkflowId
                .Finalizado = Finalizado
                .ProcessoId = ProcessoId
                ' The process name is looked up again for each row, although ProcessoId is the
                ' same for all of them.
                .NomeProcesso = GetProcessName(ProcessoId)
                .SubProcesso = GetSubProcessName(r.SubProcessId)

                .Descricao = r.Descricao
                .Etapa = nomeEtapa
                ' The code assumes Gravacao holds a value, because .Value on an empty Nullable
                ' throws. The date and time are joined with one space, using the current culture's
                ' short formats.
                .Execucao = r.Gravacao.Value.ToShortDateString & " " & r.Gravacao.Value.ToShortTimeString
                .Executor = Domain.Estatistica.GetUserName(r.UsrExecutor)
                .Status = r.Status
                .Tipo = r.TipoAcao
                ' "N/A" stays when TipoAcao matches no case below or when a lookup fails.
                .Acao = "N/A"
                Select Case r.TipoAcao
                    Case ComponenteProcesso.Atividade
                        Dim ativInfo As DrataVia.WFWorkflow.Objects.Atividade = DrataVia.WFWorkflow.Domain.Atividade.GetInfo(r.AcaoId)
                        ' An activity counts only if it is non-null with a positive Id. The same
                        ' rule then applies to its module.
                        If Not ativInfo Is Nothing AndAlso ativInfo.Id > 0 Then
                            Dim moduloInfo As DrataVia.WFWorkflow.Objects.Modulo = DrataVia.WFWorkflow.Domain.Modulo.GetInfo(ativInfo.ModuloId)
                            If Not moduloInfo Is Nothing AndAlso moduloInfo.Id > 0 Then
                                .Acao = moduloInfo.Titulo
                            End If
                        End If
                    Case ComponenteProcesso.AtividadeSaida
                        ' An activity output reaches its module through its parent activity's
                        ' ModuloId.
                        Dim saidaInfo As DrataVia.WFWorkflow.Objects.AtividadeSaida = DrataVia.WFWorkflow.Domain.AtividadeSaida.GetInfo(r.AcaoId)
                        If Not saidaInfo Is Nothing AndAlso saidaInfo.Id > 0 Then
                            Dim moduloInfo As DrataVia.WFWorkflow.Objects.Modulo = DrataVia.WFWorkflow.Domain.Modulo.GetInfo(saidaInfo.Atividade.ModuloId)
                            If Not moduloInfo Is Nothing AndAlso moduloInfo.Id > 0 Then
                                .Acao = moduloInfo.Titulo
                            End If
                        End If
                    ' MergeGateway and Decisao share the "decision" label.
                    Case ComponenteProcesso.MergeGateway, ComponenteProcesso.Decisao
                        .Acao = MngGlossary.GetText("decision")
                    Case ComponenteProcesso.IntermediateCancel
                        .Acao = MngGlossary.GetText("cancel")
                    Case ComponenteProcesso.Condenser
                        .Acao = MngGlossary.GetText("condenser")
                    Case ComponenteProcesso.EventoTimer
                        .Acao = MngGlossary.GetText("distrib")
                    Case ComponenteProcesso.Fork
                        .Acao = MngGlossary.GetText("wfstep")
                    Case ComponenteProcesso.Gateway
                        .Acao = MngGlossary.GetText("filter")
                    Case ComponenteProcesso.Event
                        .Acao = MngGlossary.GetText("observ")
                    Case ComponenteProcesso.EndEvent
                        .Acao = MngGlossary.GetText("wfstop")
                    Case ComponenteProcesso.EntryPoint
                        .Acao = MngGlossary.GetText("entrypnt")
                    Case ComponenteProcesso.Wait
                        .Acao = MngGlossary.GetText("noreturn")

                End Select
            End With
            res.Add(Current)
        Next
        Return res
    End Function
    Private Function GetSubProcessName(subprocessId As Integer) As String
        ' A subprocess id of 0 skips the lookup and gives an empty name, as does a subprocess that
        ' is not found.
        If subprocessId = 0 Then Return String.Empty
        Dim subProcessoInfo As DrataVia.WFWorkflow.Objects.Interfaces.IWSubprocess = DrataVia.WFWorkflow.Domain.ItemSubProcess.GetInfo(subprocessId)
        If subProcessoInfo Is Nothing Then
            Return String.Empty
        End If

        Return subProcessoInfo.Title
    End Function
    Private Function GetProcessName(processId As Integer) As String
        ' Only 0 skips the lookup. The default -1 is still passed to Processo.GetInfo, and a null
        ' result gives an empty name.
        If processId = 0 Then Return String.Empty
        Dim processoInfo As DrataVia.WFWorkflow.Objects.Processo = DrataVia.WFWorkflow.Domain.Processo.GetInfo(processId)
        If processoInfo Is Nothing Then
            Return String.Empty
        End If

        Return processoInfo.Nome
    End Function
End Module
End Namespace
