' Stores and queries execution records of workflow actions, activities, events and stages for a
' process item, along with the per-workflow user links and execution history they rely on. Every
' query builds an AND chain of field filters and passes it to DBContext.ListItems, and most
' answers come from the count or the first row of that list. The "was this executed" checks share
' one pattern: match the item and action, then accept a record whose subprocess is zero, equal to
' the requested one, or among the ids ItemSubProcess.GetRelatedIds returns. Activities also count
' as executed through the CampoUpdate records of their AtividadeSaida outputs.
Imports DrataVia.DataMapper
Imports DrataVia.DataMapper.DMPAttributes
Imports DrataVia.DataMapper.DMPAttributes.Interfaces
Imports DrataVia.WFWorkflow.Objects
Imports DrataVia.WFWorkflow.Objects.Constantes
Imports DrataVia.Library.CacheManagement

Public Module ItemExecucao

    Public Function Create(ByRef itemInfo As Objects.ItemExecucao, itemWorkflowId As Integer) As Integer
        ' A Nothing item yields 0 and nothing is written. Otherwise the returned value is whatever
        ' Id the item carries after AddItem.
        If itemInfo Is Nothing Then Return 0
        DBContext.AddItem(itemInfo, Nothing)
        ' The user link is recorded only when both ids are positive, so an item with no user or no
        ' workflow only stores the execution row.
        If itemInfo.UserId > 0 AndAlso itemWorkflowId > 0 Then
            UpdateItemUser(itemInfo.UserId, itemWorkflowId)
        End If
        Return itemInfo.Id
    End Function

    ''' <summary>
    ''' An empty or whitespace retorno adds no Retorno filter, while a non-empty one matches by
    ''' containment rather than equality. No sort is given, so when several rows match, the choice
    ''' of the first is left to ListItems.
    ''' </summary>
    Public Function GetInfo(etapaItemId As Integer, tipoAcao As ComponenteProcesso, acaoId As Integer, Optional retorno As String = "") As Objects.ItemExecucao
        Dim itemFilter As FilterItem = Filter.CreateFilter(Expressions.CreateFilter("AcaoId", 0, acaoId, True))
        itemFilter.AndFilter.Add(Filter.CreateFilter(Expressions.CreateFilter("EtapaItemId", 0, etapaItemId, True)))
        itemFilter.AndFilter.Add(Filter.CreateFilter(Expressions.CreateFilter("TipoAcao", 0, CInt(tipoAcao), True)))

        If Not String.IsNullOrWhiteSpace(retorno) Then
            itemFilter.AndFilter.Add(Filter.CreateFilter(Expressions.CreateFilter("Retorno", IListFilter.CompareType.Contains, retorno, True)))
        End If

        Dim exec = DBContext.ListItems(Of Objects.ItemExecucao)(Nothing, itemFilter, Nothing, 0, 0, Nothing, True, CacheType.Undefined)

        If exec.Count > 0 Then Return exec(0)
        Return Nothing
    End Function

    ''' <summary>
    ''' Creates the ItemUsers row for this workflow and user only when none exists, so repeated
    ''' Create calls for the same user and workflow leave a single link.
    ''' </summary>
    Private Sub UpdateItemUser(userId As Integer, itemWorkflowId As Integer)
        Dim itemFilter As FilterItem = Filter.CreateFilter(Expressions.CreateFilter("ItemWorkflowId", 0, itemWorkflowId, True))
        itemFilter.AndFilter.Add(Filter.CreateFilter(Expressions.CreateFilter("UserId", 0, userId, True)))
        Dim iul = DBContext.ListItems(Of Objects.ItemUsers)(Nothing, itemFilter, Nothing, 0, 0, Nothing, True, CacheType.Undefined)
        If iul.Count = 0 Then
            Dim iu As New Objects.ItemUsers
            With iu
                .ItemWorkflowId = itemWorkflowId
                .UserId = userId
            End With
            DBContext.AddItem(iu, Nothing)
        End If
    End Sub

    Public Function List(itemProcessoId As Integer) As IEnumerable(Of Objects.ItemExecucao)
        Dim itemFilter As FilterItem = Filter.CreateFilter(Expressions.CreateFilter("ItemProcessoId", 0, itemProcessoId, True))
        ' This list passes True as the sort flag on DataExecucao, while the other queries here
        ' pass False, so its order is the reverse of theirs.
        Return DBContext.ListItems(Of Objects.ItemExecucao)(
                            Sort.CreateSortList("DataExecucao", True), itemFilter, Nothing, 0, 0, Nothing, True, CacheType.Undefined)
    End Function

    ''' <summary>
    ''' The search widens step by step. It first tries the exact subprocess; for subprocess 0 it
    ''' falls back to -1, which GetExecId treats as any subprocess; for other subprocesses it tries
    ''' each id from GetParentIds in turn, and the first positive user wins. 0 means no executor was
    ''' found.
    ''' </summary>
    Public Function GetExecutor(itemProcessoId As Integer, etapaId As Integer, subProcessId As Integer) As Integer
        Dim userId As Integer = GetExecId(itemProcessoId, etapaId, subProcessId)

        If userId > 0 Then
            Return userId
        ElseIf subProcessId = 0 Then
            Return GetExecId(itemProcessoId, etapaId, -1)
        Else
            For Each sp In ItemSubProcess.GetParentIds(subProcessId)
                userId = GetExecId(itemProcessoId, etapaId, sp)
                If userId > 0 Then Return userId
            Next
        End If
        Return 0
    End Function

    Private Function GetExecId(itemProcessoId As Integer, etapaId As Integer, subProcessId As Integer) As Integer
        Dim itemFilter As FilterItem = Filter.CreateFilter(Expressions.CreateFilter("ItemProcessoId", 0, itemProcessoId, True))
        itemFilter.AndFilter.Add(Filter.CreateFilter(Expressions.CreateFilter("EtapaId", 0, etapaId, True)))
        ' Any negative subProcessId leaves out the subprocess filter, so rows from every
        ' subprocess of the item and stage qualify.
        If subProcessId >= 0 Then
            itemFilter.AndFilter.Add(Filter.CreateFilter(Expressions.CreateFilter("SubProcessId", 0, subProcessId, True)))
        End If
        Dim list = DBContext.ListItems(Of Objects.ItemExecucao)(
                            Sort.CreateSortList("DataExecucao", False), itemFilter, Nothing, 0, 0, Nothing, True, CacheType.Undefined)
        If list IsNot Nothing AndAlso list.Count > 0 Then
            ' Takes the user of the first row in DataExecucao order. A row whose UserId is 0 also
            ' gives 0, which callers cannot tell apart from no row.
            Return list(0).UserId
        Else
            Return 0
        End If
    End Function

    Public Function AcaoExecutada(itemWorkflowId As Integer, itemProcessoId As Integer, subProcessId As Integer, tipoAcao As ComponenteProcesso, acaoId As Integer) As Boolean
        ' The workflow history is checked before the execution table, and the first match ends the
        ' search.
        If CheckHistory(itemWorkflowId, subProcessId, tipoAcao, acaoId) Then Return True

        Return CheckExec(itemProcessoId, subProcessId, tipoAcao, acaoId)
    End Function

    Public Function AtividadeExecutada(itemWorkflowId As Integer, atividadeId As Integer, subProcessId As Integer, stepItemId As Integer) As Boolean
        If CheckHistory(itemWorkflowId, subProcessId, ComponenteProcesso.Atividade, atividadeId) Then Return True
        ' The execution check uses the ItemProcessoId and SubProcessId of the step item, not the
        ' subProcessId argument. A non-positive or unknown stepItemId leaves the history result as
        ' the only answer.
        If stepItemId > 0 Then
            Dim ieito As Objects.EtapaItem = EtapaItem.GetInfo(stepItemId, False)
            If ieito IsNot Nothing Then
                Return CheckExec(ieito.ItemProcessoId, ieito.SubProcessId, ComponenteProcesso.Atividade, atividadeId)
            End If
        End If
        Return False
    End Function

    Private Function CheckHistory(itemWorkflowId As Integer, subProcessId As Integer, tipoAcao As ComponenteProcesso, acaoId As Integer) As Boolean
        Dim itemFilter As FilterItem = Filter.CreateFilter(Expressions.CreateFilter("ItemWorkflowId", 0, itemWorkflowId, True))
        itemFilter.AndFilter.Add(Filter.CreateFilter(Expressions.CreateFilter("TipoAcao", 0, CInt(tipoAcao), True)))
        itemFilter.AndFilter.Add(Filter.CreateFilter(Expressions.CreateFilter("AcaoId", 0, acaoId, True)))

        Dim histList = DBContext.ListItems(Of Objects.HistoricoExec)(Nothing, itemFilter, Nothing, 0, 0, Nothing, True, CacheType.Undefined)

        If histList IsNot Nothing AndAlso histList.Count > 0 Then
            ' Subprocess 0 accepts a match from any subprocess.
            If subProcessId = 0 Then Return True
            ' Rows with subprocess 0 or the same subprocess match directly. Related ids are only
            ' fetched when neither is found; for example, request 5 against rows with subprocess 3
            ' is true only if GetRelatedIds(5) contains 3.
            If histList.Where(Function(ip) ip.SubProcessId = 0 OrElse ip.SubProcessId = subProcessId).Select(Function(ip) ip).Any Then Return True
            Dim sps = ItemSubProcess.GetRelatedIds(subProcessId)
            If histList.Where(Function(ip) sps.Contains(ip.SubProcessId)).Select(Function(ip) ip).Any Then Return True
        End If
        Return False
    End Function

    Private Function CheckExec(itemProcessoId As Integer, subProcessId As Integer, tipoAcao As ComponenteProcesso, acaoId As Integer) As Boolean
        Dim itemFilter As FilterItem = Filter.CreateFilter(Expressions.CreateFilter("ItemProcessoId", 0, itemProcessoId, True))
        itemFilter.AndFilter.Add(Filter.CreateFilter(Expressions.CreateFilter("TipoAcao", 0, CInt(tipoAcao), True)))
        itemFilter.AndFilter.Add(Filter.CreateFilter(Expressions.CreateFilter("AcaoId", 0, acaoId, True)))

        Dim execList = DBContext.ListItems(Of Objects.ItemExecucao)(Nothing, itemFilter, Nothing, 0, 0, Nothing, True, CacheType.Undefined)

        ' Uses the same subprocess rules as CheckHistory, applied to the execution rows of the
        ' process item.
        If execList IsNot Nothing AndAlso execList.Count > 0 Then
            If subProcessId = 0 Then Return True
            If execList.Where(Function(ip) ip.SubProcessId = 0 OrElse ip.SubProcessId = subProcessId).Select(Function(ip) ip).Any Then Return True
            Dim sps = ItemSubProcess.GetRelatedIds(subProcessId)
            If execList.Where(Function(ip) sps.Contains(ip.SubProcessId)).Select(Function(ip) ip).Any Then Return True
        End If

        'listar todos os itens de execucao de acao do tipo update de campo relacionada com a acao e com o  subprocesso
        If tipoAcao = ComponenteProcesso.Atividade Then
            Dim saidaList As IEnumerable(Of Objects.AtividadeSaida) = AtividadeSaida.List(acaoId)
            If saidaList Is Nothing OrElse saidaList.Count = 0 Then Return False
            For Each saida In saidaList
                If CheckExec(itemProcessoId, subProcessId, ComponenteProcesso.CampoUpdate, saida.Id) Then
                    Return True
                End If
            Next
            Return False
        End If

        Return False
    End Function

    Public Function ContaExecucoesAtividade(itemProcessoId As Integer, atividadeId As Integer) As Integer
        Dim itemFilter As FilterItem = Filter.CreateFilter(Expressions.CreateFilter("ItemProcessoId", 0, itemProcessoId, True))
        itemFilter.AndFilter.Add(Filter.CreateFilter(Expressions.CreateFilter("TipoAcao", 0, CInt(ComponenteProcesso.Atividade), True)))
        itemFilter.AndFilter.Add(Filter.CreateFilter(Expressions.CreateFilter("AcaoId", 0, atividadeId, True)))

        Dim execList = DBContext.ListItems(Of Objects.ItemExecucao)(
                            Sort.CreateSortList("DataExecucao", False), itemFilter, Nothing, 0, 0, Nothing, True, CacheType.Undefined)

        ' Output-based CampoUpdate rows are counted only when there are no direct activity
        ' executions, so the two kinds are never added together.
        If execList Is Nothing OrElse execList.Count = 0 Then
            itemFilter = Filter.CreateFilter(Expressions.CreateFilter("ItemProcessoId", 0, itemProcessoId, True))
            itemFilter.AndFilter.Add(Filter.CreateFilter(Expressions.CreateFilter("TipoAcao", 0, CInt(ComponenteProcesso.CampoUpdate), True)))
            Dim saidas As IEnumerable(Of Objects.AtividadeSaida) = AtividadeSaida.List(atividadeId)
            Dim orFilter As FilterItem = Nothing
            If saidas IsNot Nothing AndAlso saidas.Count > 0 Then
                For Each s In saidas
                    ' The first output becomes the base filter and the rest hang off its OrFilter,
                    ' giving AcaoId = s1 OR s2 OR ..., which is then ANDed with the item and
                    ' CampoUpdate type.
                    If orFilter Is Nothing Then
                        orFilter = Filter.CreateFilter(Expressions.CreateFilter("AcaoId", 0, s.Id, True))
                    Else
                        orFilter.OrFilter.Add(Filter.CreateFilter(Expressions.CreateFilter("AcaoId", 0, s.Id, True)))
                    End If
                Next
            End If
            ' An activity without outputs has nothing left to match, so the count is 0.
            If orFilter Is Nothing Then Return 0
            itemFilter.AndFilter.Add(orFilter)
            execList = DBContext.ListItems(Of Objects.ItemExecucao)(
                            Sort.CreateSortList("DataExecucao", False), itemFilter, Nothing, 0, 0, Nothing, True, CacheType.Undefined)
        End If

        If execList Is Nothing Then Return 0
        Return execList.Count
    End Function

    Public Function EtapaExecutada(itemWorkflowId As Integer, etapaId As Integer) As Boolean
        'verificar se existem duas ocorrencias de inicio de atividade do item
        Dim historico = HistoricoItem.List(itemWorkflowId, etapaId, -1, -1, -1, True, HistoryLogLevel.EventosEtapas)

        ' An empty history for the stage is reported as executed.
        If historico.Count = 0 Then
            Return True
        End If
        Dim started As Integer = 0

        ' Returns True at the second history entry of type Etapa; one or none of them gives False.
        ' Example: types Etapa, Atividade, Etapa return True on the third entry.
        For ctr As Integer = 0 To historico.Count - 1
            If historico(ctr).TipoAcao = ComponenteProcesso.Etapa Then
                If started = 1 Then Return True
                started = 1
            End If
        Next

        Return False
    End Function

    Public Function EventoExecutado(itemProcessoId As Integer, eventoId As Integer, subProcessID As Integer) As Boolean
        Dim itemFilter As FilterItem = Filter.CreateFilter(Expressions.CreateFilter("ItemProcessoId", 0, itemProcessoId, True))
        itemFilter.AndFilter.Add(Filter.CreateFilter(Expressions.CreateFilter("EventoId", 0, eventoId, True)))

        ' Unlike GetExecId, a subprocess of 0 or less adds no filter here, so an event run in any
        ' subprocess counts.
        If subProcessID > 0 Then itemFilter.AndFilter.Add(Filter.CreateFilter(Expressions.CreateFilter("SubProcessId", 0, subProcessID, True)))

        Dim list = DBContext.ListItems(Of Objects.ItemExecucao)(
                                       Sort.CreateSortList("DataExecucao", False), itemFilter, Nothing, 0, 0, Nothing, True, CacheType.Undefined)

        If list.Count > 0 Then Return True
        Return False
    End Function

    ''' <summary>
    ''' Uses the same filters as GetInfo plus an optional subprocess filter for positive ids, and
    ''' returns every match in DataExecucao order instead of one row.
    ''' </summary>
    Public Function AcoesExecutadas(etapaItemId As Integer, tipoAcao As ComponenteProcesso, acaoId As Integer, subprocessID As Integer, Optional retorno As String = "") As IEnumerable(Of Objects.ItemExecucao)
        Dim itemFilter As FilterItem = Filter.CreateFilter(Expressions.CreateFilter("EtapaItemId", 0, etapaItemId, True))
        itemFilter.AndFilter.Add(Filter.CreateFilter(Expressions.CreateFilter("TipoAcao", 0, CInt(tipoAcao), True)))
        itemFilter.AndFilter.Add(Filter.CreateFilter(Expressions.CreateFilter("AcaoId", 0, acaoId, True)))

        If Not String.IsNullOrWhiteSpace(retorno) Then
            itemFilter.AndFilter.Add(Filter.CreateFilter(Expressions.CreateFilter("Retorno", IListFilter.CompareType.Contains, retorno, True)))
        End If
        If subprocessID > 0 Then itemFilter.AndFilter.Add(Filter.CreateFilter(Expressions.CreateFilter("SubProcessId", 0, subprocessID, True)))

        Return DBContext.ListItems(Of Objects.ItemExecucao)(Sort.CreateSortList("DataExecucao", False), itemFilter, Nothing, 0, 0, Nothing, True, CacheType.Undefined)
    End Function

    Public Function EtapasUsuario(itemProcessoId As Integer, userId As Integer) As IEnumerable(Of Objects.EtapaProcesso)
        Dim itemFilter As FilterItem = Filter.CreateFilter(Expressions.CreateFilter("ItemProcessoId", 0, itemProcessoId, True))
        itemFilter.AndFilter.Add(Filter.CreateFilter(Expressions.CreateFilter("UserId", 0, userId, True)))

        Dim iec = DBContext.ListItems(Of Objects.ItemExecucao)(Sort.CreateSortList("DataExecucao", False), itemFilter, Nothing, 0, 0, Nothing, True, CacheType.Undefined)
        Dim ipc As New List(Of Objects.EtapaProcesso)
        Dim etapasId As New List(Of Integer)
        ' Each stage is listed once, in the order of its first execution row. Example: rows with
        ' EtapaId 7, 7, 3 give stages 7 and 3, and 7 is looked up once.
        For Each ie In iec
            If Not etapasId.Contains(ie.EtapaId) Then
                Dim etapaInfo As Objects.EtapaProcesso = EtapaProcesso.GetInfo(ie.EtapaId, Nothing)
                ' An id is only marked as seen when its stage is found, so a stage that GetInfo
                ' cannot find is looked up again on each row and never listed.
                If etapaInfo IsNot Nothing Then
                    ipc.Add(etapaInfo)
                    etapasId.Add(ie.EtapaId)
                End If
            End If
        Next

        Return ipc
    End Function

End Module
