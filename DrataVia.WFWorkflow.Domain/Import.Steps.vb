' Imports the steps of a process package into a target process in two passes. ImportSteps handles
' each step entry in turn. A delete first backs up and removes the step's orphaned items and then
' removes the step. An insert or update saves a cloned step with its actor and access lists
' remapped, records the package-to-target step id, and then creates or reconciles its decisions.
' UpdateStepConfigs later reloads each kept step to rewrite references that need the step and
' attachment mappings, and it reconciles the step's deadlines. Each entry has its own Try, so a
' failure is logged and reported and the loop goes on.
Imports System.Reflection
Imports DrataVia.WFWorkflow.Objects
Imports Newtonsoft.Json
Imports DrataVia.DataMapper
Imports DrataVia.WFWorkflow.Objects.Constantes
Imports DrataVia.WFWorkflow.Objects.Constantes.Importacao
Imports DrataVia.WFWorkflow.Objects.Execucao.Export
Imports DrataVia.WFWorkflow.Objects.Abstractions
Imports DrataVia.WFWorkflow.Objects.ImportResult

Partial Public Module Import
  ''' <summary>
  ''' Whatever happens to individual entries, the OK message is added at the end, so the result can
  ''' hold per-step errors alongside a success line.
  ''' </summary>
  Private Sub ImportSteps(ByVal importDefs As ImportParameters, ByRef mappingInfo As ImportMapping, ByRef returnValue As ImportResult)
    Dim actStps = GetArray(importDefs.ExecutionData.Where(Function(d) d.Type = ImportComponent.StepInfo).
                                                              Select(Function(d) d))

    Dim logInfo As String
    Dim stpCode As Integer
    If actStps IsNot Nothing AndAlso actStps.Any Then
      For Each up As ImportExecution In actStps
        logInfo = String.Format("STEP: {0} [{1}] / {2}", up.Name, up.Id, up.Operation)
        Try
          If up.Operation = OperationType.Delete Then
            If up.OrphansCount > 0 Then
              ' The backup file name replaces ".wex" in the package backup name. For example,
              ' "pkg.wex" with step id 42 becomes "pkg_STPITEM_42.bkp". The file is written before
              ' any item is deleted.
              Dim stpItems As EtapaItemBackup() = EtapaItem.List(-1, up.Id, False, 0, True).Select(Function(s) Import.GetStepItemBackup(s)).ToArray
              Call DrataVia.Library.Files.WriteFile(importDefs.BackupFileName.Replace(".wex", $"_STPITEM_{up.Id}.bkp"), JsonConvert.SerializeObject(stpItems), Nothing, Nothing)
              For Each stpItem In stpItems
                Call EtapaItem.Delete(stpItem.EtapaItemInfo.Id)
              Next
            End If
            ' The step is deleted only after its items have been removed.
            Call EtapaProcesso.Delete(up.Id)

          Else
            Dim stpInfo As Objects.EtapaProcesso = importDefs.ImportedInfo.ImpSteps.Where(Function(s) s.Id = up.Id).
                                                                          Select(Function(n) n).
                                                                          FirstOrDefault
            ' Id is overwritten below, while UpdateStepConfigs later finds the package step by its
            ' original Id in ImpSteps. That is why the edits go to the object returned by
            ' CloneObject and not to the package entry.
            stpInfo = CloneObject(stpInfo)
            ' Keeps the package id before Id is replaced, because it is the key of the Step
            ' mapping recorded after saving.
            stpCode = stpInfo.Id

            stpInfo.ProcessoId = importDefs.ProcessId
            stpInfo.PartId = mappingInfo.GetMappedValue(TipoMapeamento.Actor, stpInfo.PartId)
            stpInfo.GrpDelegavel = ReplaceAccessList(stpInfo.GrpDelegavel, mappingInfo, $"{MngGlossary.GetText("step")} {stpInfo.Nome}", returnValue)
            stpInfo.PerfilRestricao = ReplaceAccessList(stpInfo.PerfilRestricao.ToString(), mappingInfo, $"{MngGlossary.GetText("step")} {stpInfo.Nome}", returnValue)
            stpInfo.Gestores = ReplaceAccessList(stpInfo.Gestores, mappingInfo, $"{MngGlossary.GetText("step")} {stpInfo.Nome}", returnValue)
            ' Access lists starting with AcessoExecEtapa are left for UpdateStepConfigs, which
            ' rewrites exactly that prefix through ReplaceMappedValue after all steps have their
            ' mapped ids.
            If Not stpInfo.Acesso.StartsWith(AgentesProcesso.AcessoExecEtapa) Then
              stpInfo.Acesso = ReplaceAccessList(stpInfo.Acesso, mappingInfo, $"{MngGlossary.GetText("step")} {stpInfo.Nome}", returnValue)
            End If

            If up.Operation = OperationType.Insert Then
              ' AddMappedValue below reads stpInfo.Id after AddItem, so the insert path depends on
              ' the new key being written back into the object.
              stpInfo.Id = 0
              DBContext.AddItem(stpInfo, Nothing)

            ElseIf up.Operation = OperationType.Update Then
              ' An update targets the existing step given by MappedId and keeps that id.
              stpInfo.Id = up.MappedId
              DBContext.UpdateItem(stpInfo, Nothing)

            End If

            Call mappingInfo.AddMappedValue(TipoMapeamento.Step, stpCode, stpInfo.Id)
            Call Import.UpdateNodeActivity(stpInfo.PartId, stpInfo.Id)

            ' Decisions are saved only after the step has its target id, since each decision is
            ' linked to stpInfo.
            If up.Operation = OperationType.Insert Then
              Call Import.AddDecisions(stpInfo, mappingInfo)
            ElseIf up.Operation = OperationType.Update Then
              Call Import.UpdateDecisions(stpInfo, mappingInfo)
            End If

          End If

        Catch ex As Exception
          Dim msg As String = String.Format("## ERROR ON IMPORT - {0} ##:{1}{2}", logInfo, vbCrLf, ex)
          Call Monitoring.Events.Raise(Monitoring.EventTypes.Error, "Process Import", msg, Monitoring.EventCodes.LogError111000, Nothing)

          returnValue.AddMessage(ImportResult.MessageType.Error, $"{MngGlossary.GetText("imperrstp")} / {logInfo}")
        End Try
      Next

    End If

    Call returnValue.AddMessage(ImportResult.MessageType.OK, MngGlossary.GetText("impsteps"))
  End Sub

  ''' <summary>
  ''' Stores the distinct user ids in UsersArray; for example, users 5, 5, 7 become [5, 7].
  ''' AcoesItem is set only when the item has actions.
  ''' </summary>
  Private Function GetStepItemBackup(ByVal stpItem As Objects.EtapaItem) As EtapaItemBackup
    Dim itemBackup As EtapaItemBackup

    If stpItem.Users?.Any Then stpItem.UsersArray = stpItem.Users.Select(Function(u) u.UserId).Distinct.ToArray

    itemBackup = New EtapaItemBackup
    itemBackup.BackupTime = Now
    itemBackup.EtapaItemInfo = stpItem

    Dim actions As IEnumerable(Of Objects.AcaoItem) = AcaoItem.List(stpItem.Id)
    If actions?.Any Then itemBackup.AcoesItem = actions.ToList

    Return itemBackup
  End Function

  ''' <summary>
  ''' Each decision is linked to the new step and gets its actor remapped. The mapping is then keyed
  ''' by the package id saved before Create, because dec.Id is read afterwards as the created id.
  ''' </summary>
  Private Sub AddDecisions(ByVal stpInfo As Objects.EtapaProcesso, ByRef mappingInfo As ImportMapping)
    Dim decId As Integer
    If stpInfo.Decisoes IsNot Nothing Then
      For Each dec In stpInfo.Decisoes
        decId = dec.Id
        dec.Etapa = stpInfo
        dec.PartId = mappingInfo.GetMappedValue(TipoMapeamento.Actor, dec.PartId)
        Call Decisao.Create(dec)
        Call Import.UpdateNodeActivity(dec.PartId, dec.Id)
        Call mappingInfo.AddMappedValue(TipoMapeamento.Decision, decId, dec.Id)
      Next
    End If

  End Sub

  ''' <summary>
  ''' Package decisions are matched to stored ones by Nome. A matched stored decision is removed
  ''' from dbDec, so two package decisions with the same name cannot both claim it. Unmatched ones
  ''' are created. Example: stored A(10) and B(11), package A and C: A is updated as 10, C is
  ''' created, and B is deleted below.
  ''' </summary>
  Private Sub UpdateDecisions(ByVal stpInfo As Objects.EtapaProcesso, ByRef mappingInfo As ImportMapping)
    Dim dbDec As List(Of Objects.Decisao) = GetList(Of Objects.Decisao)(Decisao.List(stpInfo.Id))
    Dim mapDec As Objects.Decisao

    If stpInfo.Decisoes IsNot Nothing Then
      For Each dec In stpInfo.Decisoes
        mapDec = Nothing
        Dim id = dec.Id
        dec.Etapa = stpInfo
        dec.PartId = mappingInfo.GetMappedValue(TipoMapeamento.Actor, dec.PartId)
        If dbDec?.Any Then mapDec = dbDec.Where(Function(d) d.Nome = dec.Nome).Select(Function(d) d).FirstOrDefault
        If mapDec IsNot Nothing Then
          dec.Id = mapDec.Id
          dbDec.Remove(mapDec)
          Call Decisao.Update(dec)
        Else
          Call Decisao.Create(dec)
        End If
        Call Import.UpdateNodeActivity(dec.PartId, dec.Id)
        Call mappingInfo.AddMappedValue(TipoMapeamento.Decision, id, dec.Id)
      Next

      ' remove as decisoes que não estão no pacote
      dbDec = GetList(Of Objects.Decisao)(Decisao.List(stpInfo.Id))
      If dbDec?.Any Then
        For Each d In dbDec
          If Not stpInfo.Decisoes.Any(Function(t) t.Id = d.Id) Then Call Decisao.Delete(d.Id)
        Next
      End If
    End If
  End Sub

  ''' <summary>
  ''' Needs ImportSteps to have run first: inserted steps have MappedId 0 and are found through the
  ''' Step mapping recorded there. Deleted entries are skipped.
  ''' </summary>
  Private Sub UpdateStepConfigs(ByVal importDefs As ImportParameters, ByRef mappingInfo As ImportMapping, ByRef returnValue As ImportResult)
    Dim actStps = GetArray(importDefs.ExecutionData.Where(Function(d) d.Type = ImportComponent.StepInfo And d.Operation <> OperationType.Delete).
                                                              Select(Function(d) d))
    Dim logInfo As String = String.Empty
    Dim valueUpdate As Boolean = False
    Dim mappedStp As Integer
    Dim updActivities As Objects.EtapaProcesso
    Dim impActivity As Objects.EtapaProcesso
    Dim stpDeadlines As IList(Of Objects.Prazo)

    If actStps IsNot Nothing AndAlso actStps.Any Then
      For Each up As ImportExecution In actStps
        Try
          valueUpdate = False
          logInfo = String.Format("STEPCONFIGS: {0} [{1}] / {2}", up.Name, up.Id, up.Operation)

          mappedStp = up.MappedId
          If mappedStp = 0 Then mappedStp = mappingInfo.GetMappedValue(TipoMapeamento.Step, up.Id)

          updActivities = EtapaProcesso.GetInfo(mappedStp, Nothing)
          ' These access lists reference other steps and are resolved here through the mapping,
          ' not in ImportSteps.
          If updActivities.Acesso.StartsWith(AgentesProcesso.AcessoExecEtapa) Then
            updActivities.Acesso = ReplaceMappedValue(updActivities.Acesso, False, mappingInfo, $"{MngGlossary.GetText("step")} {updActivities.Nome}", returnValue)
            valueUpdate = True
          End If

          If Not String.IsNullOrWhiteSpace(updActivities.Mensagem) Then
            updActivities.Mensagem = ReplaceActivityIds(updActivities.Mensagem, mappingInfo, $"{MngGlossary.GetText("step")} {updActivities.Nome}", returnValue)

            ' Atualiza o anexo da mensagem da etapa ao realizar o import de processo
            If updActivities.Mensagem.Contains("<ATTALIAS>") Then

              ' Only the first ATTALIAS content is read. A numeric id with no Attachment mapping
              ' reports an error and leaves the message as it was.
              Dim ID_MSG As String = DrataVia.Library.Text.GetEnclosedContent(updActivities.Mensagem, "<ATTALIAS>", "</ATTALIAS>", 0, False)

              If IsNumeric(ID_MSG) Then
                Dim ID_MSG_MAPPED As String = mappingInfo.GetMappedValue(TipoMapeamento.Attachment, ID_MSG)

                If String.IsNullOrWhiteSpace(ID_MSG_MAPPED) Then
                  returnValue.AddMessage(ImportResult.MessageType.Error, String.Format(MngGlossary.GetText("imperrstp"), updActivities.Nome))
                Else
                  ' Replace swaps every occurrence of that exact tag, not just the first one.
                  updActivities.Mensagem = updActivities.Mensagem.Replace(String.Format("<ATTALIAS>{0}</ATTALIAS>", ID_MSG), String.Format("<ATTALIAS>{0}</ATTALIAS>", ID_MSG_MAPPED))
                End If

              End If

            End If

            ' Any non-blank message marks the step for update, even if no text changed.
            valueUpdate = True
          End If

          If valueUpdate Then Call EtapaProcesso.Update(updActivities)

          impActivity = importDefs.ImportedInfo.ImpSteps.Where(Function(s) s.Id = up.Id).
                                                         Select(Function(n) n).
                                                         FirstOrDefault

          ' Existing deadlines are matched to package deadlines by Acao. A match keeps the stored
          ' id and is removed from stpDeadlines, and whatever is left after the loop is deleted.
          ' Example: stored actions X and Y, package X: X is updated and Y is deleted.
          stpDeadlines = GetList(Of Objects.Prazo)(Prazo.List(updActivities.Id))
          If impActivity.Prazos?.Any Then
            Dim filterId As Integer
            For Each d In impActivity.Prazos
              ' Package deadlines with action Nenhuma are neither saved nor matched.
              If d.Acao <> Constantes.TipoAcao.Nenhuma Then ' primeiro cria os ativos conforme esta no pacote
                filterId = d.Id
                ' Reassigning the loop variable to the clone keeps the package entry untouched
                ' while Id is reset below.
                d = CloneObject(d)

                d.Id = 0
                Dim exist As Objects.Prazo = Nothing
                If stpDeadlines?.Any Then exist = stpDeadlines.Where(Function(s) s.Acao = d.Acao).
                                                                Select(Function(p) p).FirstOrDefault
                If exist IsNot Nothing Then
                  stpDeadlines.Remove(exist)
                  d.Id = exist.Id
                End If

                d.Etapa = updActivities

                d.PrioridadeId = mappingInfo.GetMappedValue(TipoMapeamento.Priority, d.PrioridadeId)
                ' A ModuloId of 0 means no module and is kept unmapped.
                If d.ModuloId <> 0 Then d.ModuloId = mappingInfo.GetMappedValue(TipoMapeamento.Module, d.ModuloId)
                If String.IsNullOrWhiteSpace(d.Cor) Then d.Cor = String.Empty

                ' ParamAcao holds a step id, an attachment id, or an access list, depending on the
                ' action, so each case is remapped through a different mapping.
                Select Case d.Acao

                  Case Constantes.TipoAcao.IniciaEtapa
                    d.ParamAcao = mappingInfo.GetMappedValue(TipoMapeamento.Step, d.ParamAcao)

                  Case Constantes.TipoAcao.DeleteObjectoOficio
                    d.ParamAcao = mappingInfo.GetMappedValue(TipoMapeamento.Attachment, d.ParamAcao)

                  Case Else
                    If Not String.IsNullOrWhiteSpace(d.ParamAcao) Then d.ParamAcao = ReplaceAccessList(d.ParamAcao, mappingInfo, $"{MngGlossary.GetText("step")} {updActivities.Nome}", returnValue) _
                    Else d.ParamAcao = String.Empty

                End Select

                If d.Id > 0 Then
                  Call Prazo.Update(d)
                Else
                  Call Prazo.Create(d)
                End If
                ' Keyed by filterId, the package id captured before the clone and the Id reset.
                Call mappingInfo.AddMappedValue(TipoMapeamento.Deadline, filterId, d.Id)
              End If

            Next
          End If

          If stpDeadlines?.Any Then
            For Each d In stpDeadlines
              Call Prazo.Delete(d.Id)
            Next
          End If

        Catch ex As Exception
          Dim msg As String = String.Format("## ERROR ON IMPORT - {0} ##:{1}{2}", logInfo, vbCrLf, ex)
          Call Monitoring.Events.Raise(Monitoring.EventTypes.Error, "Process Import", msg, Monitoring.EventCodes.LogError111000, Nothing)

          ' The deadline error text is formatted with logInfo, which is reset for each entry at
          ' the start of the Try.
          returnValue.AddMessage(ImportResult.MessageType.Error, String.Format(MngGlossary.GetText("imperratvdue"), logInfo))
        End Try
      Next
    End If

  End Sub

End Module
