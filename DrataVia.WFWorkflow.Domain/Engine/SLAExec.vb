' Keeps the SLA deadlines of a process item and its step items in line with their SLA settings by
' creating, moving or deleting scheduled SLA actions. AtualizaAcoesSLA walks each configured SLA
' value and computes its deadline through Acao.GetDateTimeExec. It then either applies an overdue
' SLA at once, reschedules an AcaoItem tagged with the SLA id in Parametro, or, for a step SLA
' with no step item, writes an AgendamentoItem. ExecUpdateSLA reads an action's Parametro back as
' an SLA id, the same field CriaAcaoSLA fills, and records that SLA on the process or step item
' with a history entry. UpdateProcessSLA and UpdateStepSLA set the starting SLA and deadline on
' the objects they receive but do not save them.
Imports DrataVia.Monitoring
Imports DrataVia.WFWorkflow.Objects

Namespace Engine

    Friend Module SLAExec

        ''' <summary>
        ''' Each SLA definition is handled on its own, and definitions with a blank SLAValue are
        ''' skipped. Only the first EtapaSla whose GeraAtraso is set counts as the active SLA, and
        ''' only that one may change DataLimite or Deadline.
        ''' </summary>
        Public Sub AtualizaAcoesSLA(ByRef itemParams As Objects.Execucao.ItemParametro,
                                    ByRef etapaItemInfo As Objects.EtapaItem,
                                    slaDefinitions As Objects.Execucao.SLAExecInfo)

            Dim etapaItemId As Integer = 0
            ' Zero stands for no step item. It is stored on actions created in that case, and the
            ' step-scope match below then looks for actions whose EtapaItemId is 0.
            If etapaItemInfo IsNot Nothing Then etapaItemId = etapaItemInfo.Id

            ' Existing SLA actions for this process item and etapa are fetched once, before the
            ' loop, and filtered per SLA inside it.
            Dim actionsInfo As IEnumerable(Of Objects.AcaoItem) = AcaoItem.ListSLAs(itemParams.ItemProcesso.Id, slaDefinitions.EtapaId)

            Dim selAction As Objects.AcaoItem = Nothing
            Dim startDate As DateTime? = Nothing
            For Each slaInfo In slaDefinitions.SLAValues
                If Not String.IsNullOrWhiteSpace(slaInfo.SLAValue) Then

                    'Seleciona ação executora do SLA
                    If slaDefinitions.IsProcessSLA Then
                        ' Matching uses the SLA id stored as text in Parametro, as CriaAcaoSLA
                        ' writes it; CInt throws if a non-blank Parametro is not numeric.
                        ' Process-scope actions are told apart by PrazoProcesso, step-scope ones
                        ' by EtapaItemId.
                        selAction = (From a In actionsInfo
                                     Where (Not String.IsNullOrWhiteSpace(a.Parametro)) AndAlso
                                           (CInt(a.Parametro) = slaInfo.SLAId) AndAlso a.PrazoProcesso).FirstOrDefault()
                        ' Process SLAs count from the process start and step SLAs from the step
                        ' item start; with no step item, startDate stays Nothing.
                        startDate = itemParams.ItemProcesso.DataInicio
                    Else
                        selAction = (From a In actionsInfo
                                     Where (Not String.IsNullOrWhiteSpace(a.Parametro)) AndAlso
                                           (CInt(a.Parametro) = slaInfo.SLAId) AndAlso a.EtapaItemId = etapaItemId).FirstOrDefault()
                        If etapaItemInfo IsNot Nothing Then
                            startDate = etapaItemInfo.DataInicio
                        End If
                    End If

                    'Obtem novo deadline do SLA
                    Dim deadlineInfo As DateTime? = Acao.GetDateTimeExec(itemParams, slaDefinitions.EtapaId, slaInfo.SLAId,
                                                                         slaInfo.SLAValue,
                                                                         slaInfo.SLAType, "SLA", startDate, Nothing)

                    ' With no computable deadline, a warning is raised and the deadline is pushed
                    ' five years out, so every later step has a value and the .Value calls below
                    ' cannot fail.
                    If Not deadlineInfo.HasValue Then
                        Events.Raise(EventTypes.EventWarning, "AtualizaAcoesSLA",
                                     "Cannot fetch due actions exec date !",
                                     EventCodes.AgendamentoDataExecInvalida, Nothing)
                        deadlineInfo = Now.AddYears(5)
                    End If


                    'Se o prazo foi removido, apaga ação
                    If slaInfo.SLAValue = "%%EMPTY%%" Then
                        'Cancela ação
                        If Not selAction Is Nothing Then AcaoItem.Delete(selAction.Id)
                    Else

                        'Verifica se o prazo de disparo já passou e executa o disparo direto
                        Dim nowTime As Boolean? = deadlineInfo <= Now

                        ' Because deadlineInfo always has a value here, nowTime does too, so the
                        ' test reduces to a deadline not in the future plus either a process SLA
                        ' or a step item to update. Example: deadline 10:00, now 10:05, so the SLA
                        ' is applied immediately. A step SLA with no step item never takes this
                        ' path and falls through to scheduling.
                        If (Not nowTime.HasValue OrElse
                            (nowTime.HasValue AndAlso nowTime.Value)) AndAlso
                           (slaDefinitions.IsProcessSLA OrElse etapaItemInfo IsNot Nothing) AndAlso
                           nowTime.HasValue Then
                            'A ação já está atrasada, executa agora
                            If slaDefinitions.IsProcessSLA Then

                                'O deadline já passou, atualiza a data de deadline do processo e já tentar processar o prazo
                                itemParams.ItemProcesso.SLAAtual = slaInfo.SLAId
                                ' An overdue process SLA becomes the current SLA straight away and
                                ' is saved, instead of waiting for an action to fire.
                                ItemProcessoAtivo.Update(itemParams.ItemProcesso)
                            Else
                                ' The step item gets the full EtapaSla record for this id, not
                                ' just the id, before it is saved.
                                etapaItemInfo.EtapaSla = EtapaSla.GetInfo(slaInfo.SLAId)
                                EtapaItem.Update(etapaItemInfo)
                            End If

                            'Como a ação de agendamento é processada apenas uma vez, 
                            'cancela a ação de agendamento, pois o prazo já irá ser processado os dando um novo agendamente se necessário
                            If Not selAction Is Nothing Then
                                AcaoItem.Delete(selAction.Id)
                            End If
                        Else

                            If slaDefinitions.IsProcessSLA Then

                                'Verifica se é o SLA atual do processo
                                Dim currentSLA As Objects.EtapaSla = (From s As Objects.EtapaSla In EtapaSla.List()
                                                                      Where s.GeraAtraso
                                                                      Select s).FirstOrDefault()

                                ' Only the GeraAtraso SLA moves the process DataLimite; any other
                                ' SLA just has its action scheduled below.
                                If Not currentSLA Is Nothing Then
                                    If currentSLA.Id = slaInfo.SLAId Then
                                        itemParams.ItemProcesso.DataLimite = deadlineInfo
                                        ItemProcessoAtivo.Update(itemParams.ItemProcesso)
                                    End If
                                End If


                                If selAction Is Nothing Then
                                    ' With no matching action, a new one is created; otherwise the
                                    ' existing action is moved to the new deadline, so each SLA
                                    ' keeps at most the one action found here.
                                    CriaAcaoSLA(itemParams.ItemProcesso.Id, etapaItemId, slaDefinitions, deadlineInfo.Value, slaInfo.SLAId)
                                Else
                                    selAction.Execucao = deadlineInfo
                                    AcaoItem.Update(selAction)
                                End If

                            Else 'another SLA scope

                                'Verifica o item principal possui alguma configuracao de SLA, 
                                'nao permitindo que prazos sejam alterados para uma etapaItem
                                If etapaItemInfo Is Nothing Then

                                    ' Dynamic-field placeholders are resolved before the value is
                                    ' stored in the agendamento config, and the resolved text is
                                    ' written back into slaInfo.
                                    slaInfo.SLAValue = Tools.Dados.TrataCamposDinamicos(slaInfo.SLAValue, itemParams)
                                    CriaAgendamentoSLA(itemParams.ItemProcesso.Id, slaDefinitions.EtapaId, slaInfo, deadlineInfo.Value, etapaItemId, slaDefinitions.IsProcessSLA)

                                Else

                                    'Verifica se é o SLA ativo
                                    Dim currentSLA As Objects.EtapaSla = (From s As Objects.EtapaSla In EtapaSla.List()
                                                                          Where s.GeraAtraso
                                                                          Select s).FirstOrDefault()

                                    If Not currentSLA Is Nothing Then
                                        If currentSLA.Id = slaInfo.SLAId Then
                                            etapaItemInfo.Deadline = deadlineInfo
                                            EtapaItem.Update(etapaItemInfo)
                                        End If
                                    End If

                                    ' An action with Id 0 also counts as missing, so a new one is
                                    ' created for it.
                                    If selAction Is Nothing OrElse
                                       selAction.Id = 0 Then
                                        CriaAcaoSLA(itemParams.ItemProcesso.Id, etapaItemId, slaDefinitions, deadlineInfo.Value, slaInfo.SLAId)
                                    Else
                                        selAction.Execucao = deadlineInfo
                                        AcaoItem.Update(selAction)
                                    End If
                                End If
                            End If

                        End If
                    End If
                End If
            Next

        End Sub

        ''' <summary>
        ''' Builds an ExecuteSLA action whose name and Parametro carry the SLA id. Example: slaId 7
        ''' gives Nome "SLA_7" and Parametro "7", which is what AtualizaAcoesSLA matches on and
        ''' ExecUpdateSLA reads back.
        ''' </summary>
        Private Sub CriaAcaoSLA(itemProcessoId As Integer, etapaItemId As Integer, slaDefinitions As Objects.Execucao.SLAExecInfo, dataExecucao As DateTime, slaId As Integer)
            Dim slaAction As New Objects.AcaoItem
            With slaAction
                .EtapaId = slaDefinitions.EtapaId
                .EtapaItemId = etapaItemId
                .Execucao = dataExecucao
                .ItemProcessoId = itemProcessoId
                .PrazoId = 0
                .PrazoProcesso = slaDefinitions.IsProcessSLA
                .Tipo = Constantes.TipoAcao.ExecuteSLA

                .Nome = $"SLA_{slaId}"
                .Parametro = slaId.ToString
            End With

            AcaoItem.Create(slaAction)
        End Sub

        ''' <summary>
        ''' Writes a scheduling record instead of an action. Example: etapaId 3, SLA id 7, type
        ''' value 2 and SLAValue "48" give SLAId "3_7" and AgendamentoConfig "2;48;".
        ''' </summary>
        Private Sub CriaAgendamentoSLA(itemProcessoId As Integer, etapaId As Integer, slaInfo As Objects.Execucao.SLAExecInfo.SLAValueDefinition, dataExecucao As DateTime, etapaItemId As Integer, slaProcesso As Boolean)
            Dim item As New Objects.AgendamentoItem
            With item
                .Execucao = dataExecucao
                .ItemProcessoId = itemProcessoId
                .PrazoId = 0
                .Tipo = "SLA"
                .SLAId = $"{etapaId}_{slaInfo.SLAId}"
                .AgendamentoConfig = $"{CInt(slaInfo.SLAType)};{slaInfo.SLAValue};"
            End With
            AgendamentoItem.Create(item)
        End Sub

        ''' <summary>
        ''' Sets the process item's starting SLA and, when the active SLA is configured on the
        ''' current etapa, its DataLimite. Nothing here saves the item, so the caller must persist
        ''' it.
        ''' </summary>
        Friend Sub UpdateProcessSLA(ByRef itemParams As Objects.Execucao.ItemParametro)
            Try

                ' The first EtapaSla in the list, unfiltered, is taken as the initial SLA; with no
                ' SLAs at all, nothing changes.
                Dim etapaInicialProcesso As Objects.EtapaSla = (From s As Objects.EtapaSla In EtapaSla.List()
                                                                ).FirstOrDefault()
                If etapaInicialProcesso Is Nothing Then Return

                'Verifica se é o SLA ativo
                Dim currentSLA As Objects.EtapaSla = (From s As Objects.EtapaSla In EtapaSla.List()
                                                      Where s.GeraAtraso
                                                      Select s).FirstOrDefault()

                ' This is assigned before the active-SLA check, so the initial SLA is set even
                ' when no SLA has GeraAtraso.
                itemParams.ItemProcesso.SLAAtual = etapaInicialProcesso.Id
                If currentSLA Is Nothing Then Return


                ' The "-1" default lets a missing key and an explicit -1 be treated alike, and
                ' both leave DataLimite untouched.
                Dim SLAConfig As String = itemParams.Etapa.GetConfig($"SLA_{currentSLA.Id}", "-1")
                Dim typeConfig As String = itemParams.Etapa.GetConfig($"SLA_{currentSLA.Id}_TYPE", "-1")

                If String.IsNullOrWhiteSpace(SLAConfig) OrElse SLAConfig = "-1" Then Return
                If String.IsNullOrWhiteSpace(typeConfig) OrElse typeConfig = "-1" Then Return

                ' No start date is passed here, unlike in AtualizaAcoesSLA.
                itemParams.ItemProcesso.DataLimite = Acao.GetDateTimeExec(itemParams, itemParams.Etapa.Id, currentSLA.Id,
                                                                          SLAConfig, typeConfig, "SLA", Nothing, Nothing)

            Catch ex As Exception
                ' Exceptions are logged as error events and swallowed, and any field already
                ' assigned before the failure keeps its new value.
                Events.Raise(EventTypes.EventError, "SLA.UpdateProcessSLA",
                            ex.ToString, EventCodes.ExceptionRaised, Nothing)
            End Try
        End Sub

        ''' <summary>
        ''' Works like UpdateProcessSLA, but it sets the step item's EtapaSla and Deadline and reads
        ''' the config from the step's own EtapaProcesso. Missing keys default to an empty string
        ''' rather than "-1". Nothing is saved here.
        ''' </summary>
        Friend Sub UpdateStepSLA(ByRef etapaItemInfo As Objects.EtapaItem,
                                 itemParams As Objects.Execucao.ItemParametro)
            Try

                Dim etapaInicialProcesso As Objects.EtapaSla = (From s As Objects.EtapaSla In EtapaSla.List()
                                                                ).FirstOrDefault()
                If etapaInicialProcesso Is Nothing Then Return

                'Verifica se é o SLA ativo
                Dim currentSLA As Objects.EtapaSla = (From s As Objects.EtapaSla In EtapaSla.List()
                                                      Where s.GeraAtraso
                                                      Select s).FirstOrDefault()

                etapaItemInfo.EtapaSla = etapaInicialProcesso
                If currentSLA Is Nothing Then Return

                ' The etapa is loaded fresh by the step item's EtapaId rather than taken from
                ' itemParams.Etapa.
                Dim etapaInfo As Objects.EtapaProcesso = EtapaProcesso.GetInfo(etapaItemInfo.EtapaId, Nothing)
                Dim SLAConfig As String = etapaInfo.GetConfig($"SLA_{currentSLA.Id}", "")
                Dim typeConfig As String = etapaInfo.GetConfig($"SLA_{currentSLA.Id}_TYPE", "")

                If String.IsNullOrWhiteSpace(SLAConfig) OrElse
                    String.IsNullOrWhiteSpace(typeConfig) Then Return

                etapaItemInfo.Deadline = Acao.GetDateTimeExec(itemParams, etapaInfo.Id, currentSLA.Id,
                                                              SLAConfig, typeConfig, "SLA", Nothing, Nothing)

            Catch ex As Exception
                Events.Raise(EventTypes.EventError, "SLA.UpdateSLAInfoStep",
                            ex.ToString, EventCodes.ExceptionRaised, Nothing)
            End Try
        End Sub

        ''' <summary>
        ''' Applies a fired SLA action. A blank Parametro means nothing happens; otherwise Parametro
        ''' is read as the EtapaSla id. Process-scope actions change SLAAtual, and step-scope
        ''' actions change only a step item whose Id is above zero. Each change is saved and logged
        ''' as a warning-level history entry.
        ''' </summary>
        Friend Sub ExecUpdateSLA(slaAction As Objects.AcaoItem, itemParams As Objects.Execucao.ItemParametro)

            'Atualiza o SLA no registro do processo / etapa
            If Not String.IsNullOrWhiteSpace(slaAction.Parametro) Then
                Dim SLAInfo As Objects.EtapaSla = EtapaSla.GetInfo(CInt(slaAction.Parametro))

                If slaAction.PrazoProcesso Then

                    itemParams.ItemProcesso.SLAAtual = SLAInfo.Id
                    ItemProcessoAtivo.Update(itemParams.ItemProcesso)

                    'Atualiza log 
                    HistoricoItem.Create(itemParams.EtapaItem, itemParams.ItemProcesso,
                                         $"SLA do processo alterado para {SLAInfo.Nome}",
                                         Constantes.HistoryLogLevel.Warning,
                                         Constantes.ComponenteProcesso.SLA,
                                         SLAInfo.Id, 0, 0)

                ElseIf Not itemParams.EtapaItem Is Nothing AndAlso itemParams.EtapaItem.Id > 0 Then

                    ' The step item stores the whole SLA record, as in the overdue path of
                    ' AtualizaAcoesSLA.
                    itemParams.EtapaItem.EtapaSla = SLAInfo
                    EtapaItem.Update(itemParams.EtapaItem)

                    'Atualiza log 
                    HistoricoItem.Create(itemParams.EtapaItem, itemParams.ItemProcesso,
                                         $"SLA da etapa alterado para {SLAInfo.Nome}",
                                         Constantes.HistoryLogLevel.Warning,
                                         Constantes.ComponenteProcesso.Etapa,
                                         SLAInfo.Id, 0, 0)

                End If
            End If
        End Sub

    End Module

End Namespace
