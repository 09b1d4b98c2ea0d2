Imports DrataVia.Library
Imports wfEngine = DrataVia.WFWorkflow.Domain.Engine
Imports lc = DrataVia.Library.CacheManagement
Imports DrataVia.WFWorkflow.Objects.Constantes
Imports DrataVia.WFWorkflow.Objects.Processamento
Imports DrataVia.WFWorkflow.Objects.Execucao
Imports DrataVia.WFWorkflow.Objects.Interfaces
Imports DrataVia.WFWorkflow.Domain.Engine
Imports DrataVia.WFWorkflow.Objects
Imports DrataVia.ValdaRex
Imports DrataVia.Monitoring

''' <summary>
''' Holds one processing session: the queue, the controls waiting for the interface and the
''' current item. Marked serializable, so any new field must be of a serializable type or the
''' object fails to serialize.
''' </summary>
<Serializable()>
Public Class Manager

    Private _HasInterface As Boolean
    Private _CurrentUserId As Integer
    Private _Itens As New List(Of ItemProcessamento)
    Private _Controls As New List(Of LoadedControl)
    Private _CurrentItem As ItemProcessamento
    Private _ItensLote As New List(Of ExecParametros)
    Private _itemProcessoId As Integer
    Private _deviceInterface As InterfaceType

    <Obsolete("This method is obsolete, Define the interface type on the new constructor!")>
    Public Sub New(UserId As Integer, Optional ByVal HasInterface As Boolean = True)
        _CurrentUserId = UserId
        _HasInterface = HasInterface

        If HasInterface = True Then
            _deviceInterface = InterfaceType.Browser
        Else
            _deviceInterface = InterfaceType.[Nothing]
        End If
    End Sub

    ''' <summary>
    ''' Only the Nothing interface clears _HasInterface; other values leave the field at its
    ''' default.
    ''' </summary>
    Public Sub New(UserId As Integer, Optional deviceInterface As InterfaceType = InterfaceType.Browser)
        _CurrentUserId = UserId
        _deviceInterface = deviceInterface

        If _deviceInterface = InterfaceType.[Nothing] Then
            _HasInterface = False
        End If
    End Sub

    Public ReadOnly Property CurrentItem As ItemProcessamento
        Get
            Return _CurrentItem
        End Get
    End Property

    Public ReadOnly Property LastExecItem As ItemProcessamento
        Get
            ' Nothing when no item has been queued; otherwise the most recently queued item,
            ' whatever its status.
            Return If(_Itens?.Any(), _Itens.Last(), Nothing)
        End Get
    End Property

    Public Event LoadControl(ControlName As String, ParamId As Integer, ByRef Item As ItemParametro)
    Public Event LoadControlLote(ControlName As String, Itens As List(Of ItemParametro))
    Public Event ProcessamentoFinalizado(ReturnMessage As String)

    ''' <summary>
    ''' Queues an item as a decision with origin 0 on an empty step item. ProcessoId 0 means the
    ''' workflow item's origin process.
    ''' </summary>
    Public Sub AddReadOnlyItem(ItemWorkflowId As Integer, Optional ByVal ProcessoId As Integer = 0)
        Dim itemInfo As New EtapaItem
        Dim fields As New List(Of String) From {"Processos(0).ProcessoId"}

        Dim readOnlyReturn = Domain.ItemWorkflow.GetInfo(ItemWorkflowId, fields)

        If ProcessoId = 0 Then
            ProcessoId = readOnlyReturn.ProcessoOrigem
        End If

        Dim process = readOnlyReturn.Processos.Where(Function(i) i.ProcessoId = ProcessoId).
                Select(Function(i) i).FirstOrDefault

        ' Falls back to finished workflow items when the process is not among the active ones.
        If process Is Nothing Then
            process = Domain.ItemWorkflowFinalizado.GetInfo(ItemWorkflowId, fields).Processos.Where(Function(i) i.ProcessoId = ProcessoId).
                Select(Function(i) i).FirstOrDefault
        End If

        If process Is Nothing Then
            Throw New Exception(String.Format("ItemProcess nor found form ItemWorkflow {0} and Process {1}", ItemWorkflowId, ProcessoId))
        End If

        Dim processInfo As Objects.Processo = Domain.Processo.GetInfo(process.ProcessoId)

        Dim parametros As New ItemParametro(process, itemInfo, processInfo, Domain.EtapaProcesso.GetInfo(itemInfo.EtapaId))
        Dim execParams As New ExecParametros(parametros, ComponenteProcesso.Decisao, 0, processInfo.SkipDuplicate)

        'Definição o id do usuário da thread
        execParams.UserId = _CurrentUserId
        execParams.DeviceInterface = _deviceInterface


        'inclusão do item numa fila para processamento
        Dim itemP As New ItemProcessamento

        itemP.ItemStatus = StatusProcessamento.Ocioso
        itemP.ExecParams = execParams

        _Itens.Add(itemP)

        ' Only the first queued item becomes current; later additions leave the current item
        ' unchanged.
        If _Itens.Count = 1 Then
            _CurrentItem = _Itens(0)
        End If
    End Sub

    Public Sub AddItem(EtapaItemId As Integer, Optional ByVal DecisaoId As Integer = 0)
        Dim itemInfo As EtapaItem = Domain.EtapaItem.GetInfo(EtapaItemId, False)
        Dim stepInfo As EtapaProcesso = Domain.EtapaProcesso.GetInfo(itemInfo.EtapaId)
        Dim process As Objects.ItemProcesso = Domain.ItemProcessoAtivo.GetInfo(itemInfo.ItemProcessoId)
        Dim processInfo As Objects.Processo = Domain.Processo.GetInfo(process.ProcessoId)

        Dim parametros As New ItemParametro(process, itemInfo, processInfo, Domain.EtapaProcesso.GetInfo(itemInfo.EtapaId))
        Dim execParams As ExecParametros

        ' An entry-point step other than the initial step must have exactly one entry point.
        ' The item is then queued through that entry point instead.
        If ((itemInfo.EtapaId <> processInfo.EtaInicial) AndAlso (stepInfo.TipoEtapa = TipoEtapa.PontoEntrada)) Then
            Dim entryPoints As IEnumerable(Of PontoEntrada) = Domain.PontoEntrada.List(stepInfo.ProcessoId, stepInfo.Id)

            If ((entryPoints Is Nothing) OrElse (entryPoints.Count <> 1)) Then
                Throw New Exception(String.Format("Could not find entry point for itemstep id {0}!", EtapaItemId))
            End If

            AddItem(process, entryPoints(0).Id, stepInfo.Id, itemInfo)

            Exit Sub
        ElseIf ((DecisaoId = 0) AndAlso (itemInfo.EtapaId = processInfo.EtaInicial)) Then
            execParams = New ExecParametros(parametros, ComponenteProcesso.View, itemInfo.EtapaId, processInfo.SkipDuplicate)
        Else
            execParams = New ExecParametros(parametros, ComponenteProcesso.Decisao, DecisaoId, processInfo.SkipDuplicate)
        End If

        'Definição o id do usuário da thread
        execParams.UserId = _CurrentUserId
        execParams.DeviceInterface = _deviceInterface

        AddItem(execParams)
    End Sub

    Public Sub AddItem(ByRef execParams As ExecParametros)
        'inclusão do item numa fila para processamento
        Dim itemP As New ItemProcessamento

        itemP.ItemStatus = StatusProcessamento.Ocioso
        itemP.ExecParams = execParams

        _Itens.Add(itemP)

        If _Itens.Count = 1 Then
            _CurrentItem = _Itens(0)
        End If
    End Sub

    ''' <summary>
    ''' Null or empty Saidas means all exits of the activity, read from AtividadeSaida.
    ''' </summary>
    Public Sub AddActivityItem(EtapaItemId As Integer, AtividadeId As Integer, Saidas As List(Of Integer))
        Dim itemInfo As EtapaItem = Domain.EtapaItem.GetInfo(EtapaItemId, False)
        Dim process As Objects.ItemProcesso = Domain.ItemProcessoAtivo.GetInfo(itemInfo.ItemProcessoId)
        Dim processInfo As Objects.Processo = Domain.Processo.GetInfo(process.ProcessoId)

        Dim parametros As New ItemParametro(process, itemInfo, processInfo,
                                            Domain.EtapaProcesso.GetInfo(itemInfo.EtapaId))
        ' Nothing as an Integer origin is 0.
        Dim execParams As New ExecParametros(parametros, ComponenteProcesso.Atividade, Nothing, processInfo.SkipDuplicate)

        If ((Saidas Is Nothing) OrElse (Saidas.Count = 0)) Then
            Saidas = New List(Of Integer)
            Dim outputs As IEnumerable(Of AtividadeSaida) =
                Domain.AtividadeSaida.List(AtividadeId)

            For Each output As AtividadeSaida In outputs
                Saidas.Add(output.Id)
            Next
        End If

        execParams.Saidas = Saidas
        'Definição o id do usuário da thread
        execParams.UserId = _CurrentUserId
        execParams.DeviceInterface = _deviceInterface

        'inclusão do item numa fila para processamento
        Dim itemP As New ItemProcessamento
        itemP.ItemStatus = StatusProcessamento.Ocioso
        itemP.ExecParams = execParams

        _Itens.Add(itemP)

        If _Itens.Count = 1 Then
            _CurrentItem = _Itens(0)
        End If
    End Sub

    Public Sub AddExecActivity(ByRef ItemProcesso As Objects.ItemProcesso, ByRef EtapaItem As EtapaItem, AtividadeId As Integer)
        Dim processo = Domain.Processo.GetInfo(ItemProcesso.ProcessoId)
        Dim Parametros As New ItemParametro(ItemProcesso, EtapaItem, processo, Domain.EtapaProcesso.GetInfo(EtapaItem.EtapaId))
        ' Skip-duplicate is always off for direct activity execution, whatever the process
        ' setting.
        Dim execParams As New ExecParametros(Parametros, ComponenteProcesso.Execucao, AtividadeId, False)

        'Definição o id do usuário da thread
        execParams.UserId = _CurrentUserId
        execParams.DeviceInterface = _deviceInterface

        'inclusão do item numa fila para processamento
        Dim itemP As New ItemProcessamento
        itemP.ItemStatus = StatusProcessamento.Ocioso
        itemP.ExecParams = execParams

        _Itens.Add(itemP)

        If _Itens.Count = 1 Then
            _CurrentItem = _Itens(0)
        End If
    End Sub

    Public Sub AddItem(ByRef ItemProcesso As Objects.ItemProcesso, PontoEntradaId As Integer)
        AddItem(ItemProcesso, PontoEntradaId, Nothing, New EtapaItem())
    End Sub

    Public Sub AddItem(ByRef ItemProcesso As Objects.ItemProcesso, PontoEntradaId As Integer, EtapaId As Integer, ByRef EtapaItemInfo As EtapaItem)
        Dim processo As Objects.Processo = Domain.Processo.GetInfo(ItemProcesso.ProcessoId)

        Dim parametros As ItemParametro

        ' Nothing for an Integer is 0, so EtapaId 0 uses an empty step.
        If (EtapaId = Nothing) Then
            parametros = New ItemParametro(ItemProcesso, EtapaItemInfo, processo, New EtapaProcesso())
        Else
            parametros = New ItemParametro(ItemProcesso, EtapaItemInfo, processo, Domain.EtapaProcesso.GetInfo(EtapaId))
        End If

        Dim execParams As New ExecParametros(parametros, ComponenteProcesso.PontoEntrada, PontoEntradaId, processo.SkipDuplicate)

        'Definição o id do usuário da thread
        execParams.UserId = _CurrentUserId
        execParams.DeviceInterface = _deviceInterface

        'inclusão do item numa fila para processamento
        Dim itemP As New ItemProcessamento
        itemP.ItemStatus = StatusProcessamento.Ocioso
        itemP.ExecParams = execParams

        _Itens.Add(itemP)

        If _Itens.Count = 1 Then
            _CurrentItem = _Itens(0)
        End If
    End Sub

    ''' <summary>
    ''' Only the first item with this ProcessingId is updated; an unknown id is ignored without
    ''' error.
    ''' </summary>
    Public Sub AddDecision(ProcessingId As String, DecisaoId As Integer)
        For i As Integer = 0 To _Itens.Count - 1

            If _Itens(i).ProcessingId = ProcessingId Then
                _Itens(i).ExecParams.OrigemId = DecisaoId
                Exit Sub
            End If
        Next
    End Sub

    Public Sub CreateItem(UserOwner As Integer, ProcessoId As Integer, LocalidadeId As Integer, Optional ByVal AreaOrigem As Integer = 1, Optional ByVal ItemName As String = "", Optional ByVal Prioridade As Integer = 0, Optional ByVal Status As String = "")
        CreateItem(UserOwner, ProcessoId, LocalidadeId, AreaOrigem, ItemName, Prioridade, Status, String.Empty, String.Empty, String.Empty)
    End Sub

    Public Sub CreateItem(UserOwner As Integer, ProcessoId As Integer, LocalidadeId As Integer, AreaOrigem As Integer, ItemName As String, Prioridade As Integer, Status As String, param1 As String, param2 As String, param3 As String)
        Dim retorno As Objects.Execucao.RetornoGeracao

        ' An empty status is replaced by the glossary text for "initialized".
        If Status = "" Then
            Status = Domain.MngGlossary.GetText("initialized")
        End If

        retorno = Domain.Engine.ControleItem.GeraItemProcesso(UserOwner, ProcessoId, LocalidadeId, AreaOrigem,
                                                              0, ItemName, Prioridade, Status, param1, param2, param3)

        ' Failures surface as exceptions carrying a code string. Any other result continues
        ' and queues the new item at its initial step.
        Select Case retorno.Resultado
            Case Objects.Constantes.RetornoGeracao.Erro
                Throw New Exception("ERROR")
            Case Objects.Constantes.RetornoGeracao.ProcessoInativo
                Throw New Exception("INACTIVE")
            Case Objects.Constantes.RetornoGeracao.ProcessoInvalido
                Throw New Exception("INVALIDPROCESS")
            Case Objects.Constantes.RetornoGeracao.UsuarioInvalido
                Throw New Exception("INVALIDUSER")
        End Select

        Dim processo As Objects.Processo = Domain.Processo.GetInfo(ProcessoId)

        Dim process As Objects.ItemProcesso = Domain.ItemProcessoAtivo.GetInfo(retorno.ItemProcessoId)

        Dim parametros As New _
            ItemParametro(process, New EtapaItem, processo, Domain.EtapaProcesso.GetInfo(processo.EtaInicial))
        Dim execParams As New ExecParametros(parametros, ComponenteProcesso.View, processo.EtaInicial, processo.SkipDuplicate)

        'Definição o id do usuário da thread
        execParams.UserId = _CurrentUserId
        execParams.DeviceInterface = _deviceInterface

        'inclusão do item numa fila para processamento
        Dim itemP As New ItemProcessamento
        itemP.ItemStatus = StatusProcessamento.Ocioso
        itemP.ExecParams = execParams

        _Itens.Add(itemP)

        If _Itens.Count = 1 Then
            _CurrentItem = _Itens(0)
        End If
    End Sub

    Public Sub CreateItemProcess(itemWorkflowId As Integer, processoId As Integer, localidadeId As Integer, userId As Integer, Optional ByVal entryPointId As Integer = 0, Optional ByVal prioridade As Integer = 0)
        Dim itemWF As Objects.ItemWorkflow = Domain.ItemWorkflowAtivo.GetInfo(itemWorkflowId)

        If itemWF Is Nothing Then
            Throw New Exception("INVALIDITEMWORKFLOW")
        Else
            Dim retorno As Objects.Execucao.RetornoGeracao = Domain.Engine.ControleItem.AdicionaItemProcesso(itemWF, processoId, localidadeId, userId, prioridade)

            Select Case retorno.Resultado
                Case Objects.Constantes.RetornoGeracao.Erro
                    Throw New Exception("ERROR")
                Case Objects.Constantes.RetornoGeracao.ProcessoInativo
                    Throw New Exception("INACTIVE")
                Case Objects.Constantes.RetornoGeracao.ProcessoInvalido
                    Throw New Exception("INVALIDPROCESS")
                Case Objects.Constantes.RetornoGeracao.UsuarioInvalido
                    Throw New Exception("INVALIDUSER")
            End Select

            Dim processo As Objects.Processo = Domain.Processo.GetInfo(processoId)

            Dim process As Objects.ItemProcesso = Domain.ItemProcessoAtivo.GetInfo(retorno.ItemProcessoId)

            Dim execParams As ExecParametros
            Dim itemP As ItemProcessamento

            ' entryPointId 0 starts at the initial step view; any other value starts at that
            ' entry point with an empty step.
            If entryPointId = 0 Then
                Dim parametros As New ItemParametro(process, New EtapaItem, processo, Domain.EtapaProcesso.GetInfo(processo.EtaInicial))
                execParams = New ExecParametros(parametros, ComponenteProcesso.View, processo.EtaInicial, processo.SkipDuplicate)
            Else
                Dim parametros As New ItemParametro(process, New EtapaItem, processo, New EtapaProcesso)
                execParams = New ExecParametros(parametros, ComponenteProcesso.PontoEntrada, entryPointId,
                                                processo.SkipDuplicate)
            End If

            'Definição o id do usuário da thread
            execParams.UserId = _CurrentUserId
            execParams.DeviceInterface = _deviceInterface

            'inclusão do item numa fila para processamento
            itemP = New ItemProcessamento
            itemP.ItemStatus = StatusProcessamento.Ocioso
            itemP.ExecParams = execParams

            _Itens.Add(itemP)

            If _Itens.Count = 1 Then
                _CurrentItem = _Itens(0)
            End If
        End If
    End Sub

    Public Shared Function CheckCreateItem(userID As Integer, processId As Integer) As Boolean
        Return Domain.Engine.ControleItem.PodeGerar(userID, processId)
    End Function

    Private Sub UpdateItemList()
        ' _CurrentItem must still be in _Itens. Otherwise IndexOf gives -1 and the assignment
        ' throws ArgumentOutOfRangeException.
        _Itens(_Itens.IndexOf(_CurrentItem)) = _CurrentItem
    End Sub

    Private Sub GetItemCorrente(ProcessingId As String)
        ' Left as Nothing when no item has this ProcessingId.
        _CurrentItem = Nothing
        _CurrentItem = (From i As ItemProcessamento In _Itens Where i.ProcessingId = ProcessingId Select i).FirstOrDefault
    End Sub

    Public Function GetExecItem(ProcessingId As String) As ItemProcessamento
        Return (From i As ItemProcessamento In _Itens Where i.ProcessingId = ProcessingId Select i).FirstOrDefault
    End Function

    Private Function GetItemParams(ProcessingId As String) As ItemParametro
        For i As Integer = 0 To _Itens.Count - 1
            If _Itens(i).ProcessingId = ProcessingId Then
                Return _Itens(i).ExecParams.ItemInfo
            End If
        Next
        Return Nothing
    End Function

    Public Function IsStepItemPending(stepItemId As Integer) As Boolean
        If _Itens Is Nothing OrElse _Itens.Count = 0 Then

            Return False
        End If

        ' Matches items in any status, finished ones included, because the queue keeps every
        ' entry.
        Return (From i As ItemProcessamento In _Itens Where i.ExecParams.ItemInfo.EtapaItem.Id = stepItemId Select i).Any
    End Function

    Public Sub ExecWorkflow()
        ' Pending controls are served before any new engine step, so an item waiting on the
        ' interface blocks the queue.
        If LoadControls() Then
            Exit Sub
        End If


        ' The loop keeps scanning after the first EmLote item so that an idle item later in
        ' the queue still takes precedence. The ElseIf keeps the first EmLote found.
        If _CurrentItem Is Nothing Then
            For i As Integer = 0 To _Itens.Count - 1
                If _Itens(i).ItemStatus = StatusProcessamento.Ocioso Then
                    ' Prioriza os itens ocioso para uma execução mais rápida
                    _CurrentItem = _Itens(i)
                    Exit For
                ElseIf (_CurrentItem Is Nothing) AndAlso (_Itens(i).ItemStatus = StatusProcessamento.EmLote) Then
                    ' Nenhum item ocioso, tratar o primeiro item em lote
                    _CurrentItem = _Itens(i)
                End If
            Next
        End If

        If Not _CurrentItem Is Nothing Then
            ' Any status other than Ocioso is handled as a batch, not only EmLote.
            If _CurrentItem.ItemStatus = StatusProcessamento.Ocioso Then
                ProcessaItem()
            Else
                ProcessaLote()
            End If
        Else
            ' Reached only when no item is current and none is idle or in batch, so this ends
            ' the session.
            FinalizaProcessamento()
        End If
    End Sub

    ''' <summary>
    ''' Runs a single engine step without loading controls. Returns True only when the item is
    ''' finished; every path clears the current item.
    ''' </summary>
    Public Function ExecWorkflowSync() As Boolean
        Dim executionRecord As String = String.Empty

        If (Not _CurrentItem Is Nothing) Then
            ' Carrega o identificador do processo do item
            _itemProcessoId = _CurrentItem.ExecParams.ItemInfo.ItemProcesso.Id
            Dim execReturn As RetornoExecucao = wfEngine.Execucao.ExecutaWF(_CurrentItem.ExecParams)

            Select Case execReturn.Retorno
                Case RetornoExecucao.TpRetorno.ObjetoFinalizado
                    ' Termino com sucesso do processo - Notificar o termino das tarefas para o servidor de aplicação

                    _CurrentItem.ItemStatus = StatusProcessamento.Finalizado

                    ' Retorna verdadeiro para que o item desapareça da agenda de itens a executar
                    _CurrentItem = Nothing

                    Return True
                Case RetornoExecucao.TpRetorno.ObjetoCancelado

                    _CurrentItem.ItemStatus = StatusProcessamento.Cancelado

                    executionRecord = "Process execution cancelled!"
                Case RetornoExecucao.TpRetorno.ObjetoComErro

                    _CurrentItem.ItemStatus = StatusProcessamento.Erro

                    executionRecord = "Process execution returned error!"
                Case RetornoExecucao.TpRetorno.Interact

                    ' Dentro das ações retornadas, descobrir se existem ações do tipo Controle
                    ' Controles devem ser processados seguindo uma ordem
                    ' Devemos ser capazes de prosseguir onde paramos caso recursos modais sejam 
                    ' colocados na tela ou ações manuais sejam requeridas

                    ' Verifica se a interface é compatível com as ações solicitadas
                    If Me.HasInterfaceProblems(execReturn) Then

                        _CurrentItem.ItemStatus = StatusProcessamento.ErroInterface
                        executionRecord = $"Interface Missing => Item:{_CurrentItem.ExecParams.ItemInfo.ItemProcesso.Item.Id} / Status:{_CurrentItem.ItemStatus} / Interface:{_deviceInterface}"
                    End If
            End Select
        End If

        ' Quando não tem item é porque esta executando tarefa automática. Então tem que zera o item para o sincronismo ocorrer
        _CurrentItem = Nothing

        ' Reached for every result except ObjetoFinalizado, including Ok results that need no
        ' interface.
        Events.Raise(DrataVia.Monitoring.EventTypes.BusinessRule, "Interface Error", executionRecord, DrataVia.Monitoring.EventCodes.BusinessRuleMessage, Nothing)

        Return False
    End Function


    Private Sub ProcessaItem()
        ' Carrega o identificador do processo do item
        _itemProcessoId = _CurrentItem.ExecParams.ItemInfo.ItemProcesso.Id

        Dim execReturn As RetornoExecucao = wfEngine.Execucao.ExecutaWF(_CurrentItem.ExecParams)

        Select Case execReturn.Retorno
            Case RetornoExecucao.TpRetorno.ObjetoFinalizado
                ' Termino com sucesso do processo - Notificar o termino das tarefas para o servidor de aplicação

                _CurrentItem.ItemStatus = StatusProcessamento.Finalizado
                ' Releasing the current item lets ExecWorkflow pick the next idle item from
                ' the queue.
                UpdateItemList()

                ' Requisita a liberação da thread 
                _CurrentItem = Nothing
            Case RetornoExecucao.TpRetorno.ObjetoCancelado

                _CurrentItem.ItemStatus = StatusProcessamento.Cancelado
                UpdateItemList()
                _CurrentItem = Nothing
            Case RetornoExecucao.TpRetorno.ObjetoComErro

                _CurrentItem.ItemStatus = StatusProcessamento.Erro
                UpdateItemList()
                _CurrentItem = Nothing
            Case RetornoExecucao.TpRetorno.Interact

                ' Dentro das ações retornadas, descobrir se existem ações do tipo Controle
                ' Controles devem ser processados seguindo uma ordem
                ' Devemos ser capazes de prosseguir onde paramos caso recursos modais sejam 
                ' colocados na tela ou ações manuais sejam requeridas

                ' Verifica se a interface é compatível com as ações solicitadas
                If Me.HasInterfaceProblems(execReturn) Then

                    _CurrentItem.ItemStatus = StatusProcessamento.ErroInterface
                    UpdateItemList()

                    Dim msg As String = "Item: {0} / Status: {1} / Interface: {2}"
                    Dim message As String =
                        String.Format(msg, _CurrentItem.ExecParams.ItemInfo.ItemProcesso.Item.Id,
                                      _CurrentItem.ItemStatus.ToString, _deviceInterface.ToString)

                    Events.Raise(DrataVia.Monitoring.EventTypes.BusinessRule, "Interface Error", message, DrataVia.Monitoring.EventCodes.BusinessRuleMessage, Nothing)


                    _CurrentItem = Nothing

                    ExecWorkflow()
                    Exit Sub
                End If

                ' -----------------------------------------------
                ' Verifica o retorno para cada uma das ações
                Dim releaseItem As Boolean = False
                For Each tp As RetornoExecucao.ActionDescription In execReturn.Acoes

                    ' Verifica se a interface suporta o processamento em lote
                    Dim UseBatch As Boolean = wfEngine.ModuleManager.HasBatchInterface(tp.ControlIdentifier)

                    ' Qdo o mobile solicita a renderização do block ele retorna a mobileview no nome do controle.
                    ' Neste caso não pode buscar o controle
                    Dim controlName As String

                    ' On mobile the identifier already names the view to render, so no module
                    ' lookup is done.
                    If _deviceInterface = InterfaceType.Mobile Then
                        controlName = tp.ControlIdentifier
                    Else
                        controlName = wfEngine.ModuleManager.GetControlName(tp.ControlIdentifier)
                    End If


                    ' Adicionar o controle a coleção de objetos a serem carregados
                    _Controls.Add(New LoadedControl(controlName, tp.ActionIdentifier, _CurrentItem.ProcessingId, UseBatch))

                    ' A batch action releases the current item and leaves loading to
                    ' ProcessaLote. Non-batch actions keep the item current and idle, so
                    ' LoadControls raises its control on the next pass.
                    If UseBatch Then
                        '   Status de lote
                        _CurrentItem.ItemStatus = StatusProcessamento.EmLote
                        UpdateItemList()

                        ' Não podemos carregar pois o suporte a lote pode ser assincrono
                        ' Requisita a liberação da thread
                        releaseItem = True
                    End If

                Next

                If releaseItem Then
                    _CurrentItem = Nothing
                End If

        End Select

        ' Recursive: each finished item calls ExecWorkflow again, so stack depth grows with
        ' the number of items run in one call.
        ExecWorkflow()
    End Sub

    Private ReadOnly Property HasInterfaceProblems(execReturn As RetornoExecucao) As Boolean
        Get
            ' Para console services não tem porque avaliar interface
            If (_deviceInterface = InterfaceType.[Nothing]) Then
                Return True
            End If

            ' An Ok result with no actions would leave nothing to load, so it is treated as an
            ' interface problem.
            If execReturn.Acoes.Any = False Then
                Events.Raise(DrataVia.Monitoring.EventTypes.BusinessRule, "Lorvavex Pending Tasks", "At least one action must be returned from Lorvavex engine!", DrataVia.Monitoring.EventCodes.LorvavexPendingTaskInform)
                Return True
            End If

            ' Varre todos as ações que deveriam ser executadas para validar a existência de um controle para tratamento
            For Each tp As RetornoExecucao.ActionDescription In execReturn.Acoes
                ' Every action needs a control for the current interface; one missing control
                ' fails the whole result. Interface types other than Browser and Mobile are
                ' not checked in this loop.
                If (_deviceInterface = InterfaceType.Browser AndAlso Not wfEngine.ModuleManager.HasBrowserInterface(
                                                        tp.ControlIdentifier)) OrElse
                 (_deviceInterface = InterfaceType.Mobile AndAlso Not wfEngine.ModuleManager.HasMobileInterface(
                                                        tp.ControlIdentifier)) Then
                    Return True
                End If
            Next
            Return False
        End Get
    End Property

    ''' <summary>
    ''' Returns True when a control was handed to the interface and processing must pause, and
    ''' False when nothing was raised. Controls are scanned in insertion order, so the first
    ''' pending non-batch control always wins.
    ''' </summary>
    Private Function LoadControls() As Boolean
        ' Strategy to solving recursivity on controls!
        ' First control to load must be processed so the engine
        ' only permitts one control per item.
        For i As Integer = 0 To _Controls.Count - 1
            If _Controls(i).ProcessarLote = False Then
                Dim controlByName = _Controls(i).ControlName

                ' With the enhancement of getting the ascx file we need to
                ' retireve only the control name and not the entire view loaded
                ' so we can determine if the interface suports batch or not
                If _Controls(i).ControlName.Contains(".") Then
                    controlByName = Domain.Modulo.GetInfobyASCXName(_Controls(i).ControlName).Guid
                End If

                If wfEngine.ModuleManager.HasBatchInterface(controlByName) = True Then

                    ' O suporte a processamento em lote requer que o item seja ajustado para lote
                    _Controls(i).ProcessarLote = True
                    _CurrentItem.ItemStatus = StatusProcessamento.EmLote
                    UpdateItemList()

                    _CurrentItem = Nothing

                    ' Exit Function returns False here, so ExecWorkflow does not wait. It goes
                    ' on to choose the next idle or batch item while this control stays queued
                    ' for ProcessaLote.
                    Exit Function
                Else
                    ' _CurrentItem must not be Nothing here. Switching to the control's own
                    ' item makes the later RetornaProcessamento identity check match the item
                    ' this control belongs to.
                    If (Not _CurrentItem.ProcessingId = _Controls(i).ProcessingId) Then
                        ' Obter o item a ser processado emm seguida
                        GetItemCorrente(_Controls(i).ProcessingId)
                    End If


                    RaiseEvent LoadControl(_Controls(i).ControlName.ToLower, _Controls(i).ParamId, _CurrentItem.ExecParams.ItemInfo)
                End If
                ' Only one non-batch control is raised per pass. Returning True makes
                ' ExecWorkflow stop until RetornaProcessamento resumes it.
                Return True
            End If

        Next

        Return False

    End Function

    Public Sub RetornaProcessamento(ByRef ItemInfo As ItemParametro, ControlName As String, Saidas As List(Of Integer))
        ' Is compares references, so the caller must hand back the same ItemParametro instance
        ' that LoadControl passed out. An equal copy counts as a mismatch and ends processing
        ' for the whole queue.
        If Not _CurrentItem.ExecParams.ItemInfo Is ItemInfo Then
            ' O item retornado não corresponde ao que estava sendo processado
            ' Algo inesperado aconteceu! Notificar o webservice e finalizar processamento
            Events.Raise(DrataVia.Monitoring.EventTypes.BusinessRule, "Workflow Processing", "Returned Item is not equal to current item", DrataVia.Monitoring.EventCodes.BusinessRuleMessage)
            FinalizaProcessamento()

            Exit Sub
        End If

        ' Retira o controle da lista de controles em processamento
        For i As Integer = 0 To _Controls.Count - 1
            ' Only the first control for this item and name is removed, compared
            ' case-insensitively. Exit For also keeps the loop from indexing past the
            ' shortened list.
            If _Controls(i).ProcessingId = _CurrentItem.ProcessingId And _Controls(i).ControlName.ToLower =
                ControlName.ToLower Then
                _Controls.Remove(_Controls(i))
                Exit For
            End If
        Next

        ' -----------------------------------------------
        ' Detectar se o controle retornado foi o livramento de decisão
        ' Caso contrário, a retomada de processamento deve se dar na execução da atividade que originou o processo
        ' Caso o controle seja o de ação manual, um indice de saída é requerido

        ' CUIDADO!! O tratamento aqui assume que o confirma decisão só carrega uma vez por item
        If ControlName.ToLower.EndsWith("confirmadecisao.ascx") Then

            _CurrentItem.ExecParams.Origem = ComponenteProcesso.Liberacao
            _CurrentItem.ItemStatus = StatusProcessamento.Ocioso
            UpdateItemList()

        ElseIf ControlName.ToLower.EndsWith("atribuietapa.ascx") Then
            ' View personalizada de atribuição de tarefa - Próxima saída será a que for retornada na lista de saídas - 1
            ' desde que exista pelo menos a atribuição de um usuário dono

            ' Como o controle de designação sempre manda liberar o PE pode colocar dois códigos de saída na
            ' lista de saída: o primeiro vai para o FluxoDeSaidaDeAtividade e o segundo como identidade para
            ' realocação de uma tarefa conforme definido na configuração do modelo
            If Saidas.Count = 0 Then
                Events.Raise(DrataVia.Monitoring.EventTypes.BusinessRule, "Workflow Processing", "The attached user id must be informed on return of atribuietapa.ascx", DrataVia.Monitoring.EventCodes.BusinessRuleMessage)
                FinalizaProcessamento()

                Exit Sub
            Else
                _CurrentItem.ExecParams.Saidas = Saidas
                _CurrentItem.ItemStatus = StatusProcessamento.Ocioso
                UpdateItemList()
            End If
        Else
            ' Saidas must not be Nothing, or Count throws. The caller's list is filled in
            ' place: with several activity exits and none chosen processing ends; one exit is
            ' used as is; no exits gives 0.
            If Saidas.Count = 0 Then
                Dim TodasAsSaidas As IEnumerable(Of AtividadeSaida) =
                        Domain.AtividadeSaida.List(_CurrentItem.ExecParams.ItemInfo.AtividadeId)

                If TodasAsSaidas.Count > 1 Then
                    Events.Raise(DrataVia.Monitoring.EventTypes.BusinessRule, "Workflow Processing", "No exit code informed for execution of " & ControlName, DrataVia.Monitoring.EventCodes.BusinessRuleMessage)
                    FinalizaProcessamento()

                    Exit Sub
                ElseIf TodasAsSaidas.Count = 1 Then
                    Saidas.Add(TodasAsSaidas(0).Id)
                Else
                    Saidas.Add(0)
                End If
            End If

            _CurrentItem.ExecParams.Origem = ComponenteProcesso.Atividade
            ' The first exit drives the resume point of the activity; the full list goes along
            ' in Saidas.
            _CurrentItem.ExecParams.OrigemId = Saidas(0)
            _CurrentItem.ExecParams.Saidas = Saidas
            _CurrentItem.ItemStatus = StatusProcessamento.Ocioso
            UpdateItemList()
        End If

        ExecWorkflow()
    End Sub

    ''' <summary>
    ''' Only a browser interface reports batch support. The flag comes from the first control
    ''' with that name, compared case-insensitively.
    ''' </summary>
    Private Function SuportaLote(NomeControle As String) As Boolean
        If _deviceInterface <> InterfaceType.Browser Then
            Return False
        End If

        For i As Integer = 0 To _Controls.Count - 1
            If _Controls(i).ControlName.ToLower = NomeControle.ToLower Then
                Return _Controls(i).ProcessarLote
            End If
        Next

        Return False
    End Function

    Private Sub ProcessaLote()
        Dim nome As String = ""
        Dim parametros As New List(Of ItemParametro)

        ' The batch is grouped by the name of the first batch control found. Batch controls
        ' with other names stay queued for a later round.
        For i As Integer = 0 To _Controls.Count - 1
            If _Controls(i).ProcessarLote Then
                If nome = "" Then
                    nome = _Controls(i).ControlName.ToLower()
                    ' GetItemParams returns Nothing when no queued item has that ProcessingId,
                    ' so the list can hold Nothing entries.
                    parametros.Add(GetItemParams(_Controls(i).ProcessingId))
                Else
                    If nome.ToLower = _Controls(i).ControlName.ToLower Then
                        parametros.Add(GetItemParams(_Controls(i).ProcessingId))
                    End If
                End If
            End If
        Next

        'Se não existe item para processar em lote, vai pro próximo
        If parametros.Count = 0 Then
            Events.Raise(DrataVia.Monitoring.EventTypes.BusinessRule, "Workflow Processing", "Batch processing encontered no items", DrataVia.Monitoring.EventCodes.BusinessRuleMessage)
            FinalizaProcessamento()
            Exit Sub
        End If

        ' Processing pauses here until RetornaProcessamentoLote is called.
        RaiseEvent LoadControlLote(nome, parametros)
    End Sub

    Public Sub RetornaProcessamentoLote(ControlName As String, Retorno As List(Of RetornoLote))
        Dim temRetorno As Boolean = False

        ' Descobre todos os itens que retornaram a orientação de prosseguir com o processamento
        ' Deixa os itens onde não foi retornado esta indicação pendentes
        For i As Integer = 0 To Retorno.Count - 1
            ' Only Cancelado, ReprovGlobal and ErroProcesamento change the status. Any other
            ' non-TareGeral value leaves the item EmLote, so it is offered again in the next
            ' batch.
            If Not Retorno(i).Retorno = RetornoAtividade.TareGeral Then

                For it As Integer = 0 To _Itens.Count - 1
                    ' Matching uses the step item id, so every queued entry for that step item
                    ' gets the same status.
                    If _Itens(it).ExecParams.ItemInfo.EtapaItem.Id = Retorno(i).Item.EtapaItem.Id Then
                        Select Case Retorno(i).Retorno
                            Case RetornoAtividade.Cancelado, RetornoAtividade.ReprovGlobal
                                _Itens(it).ItemStatus = StatusProcessamento.Cancelado
                                Exit Select
                            Case RetornoAtividade.ErroProcesamento
                                _Itens(it).ItemStatus = StatusProcessamento.Erro
                                Exit Select
                        End Select
                    End If
                Next
            Else
                temRetorno = True
            End If
        Next

        ' Não obteve nenhum retorno de tarefa geral - Encerra o processamento
        If Not temRetorno Then
            FinalizaProcessamento()

            Exit Sub
        End If

        ' Varre todos os retornos para obter o item corrente que retornou as orientações para o processamento
        For i As Integer = 0 To Retorno.Count - 1
            If Retorno(i).Retorno = RetornoAtividade.TareGeral Then

                If _CurrentItem Is Nothing OrElse _CurrentItem.ExecParams.ItemInfo.EtapaItem.Id <> Retorno(i).Item.EtapaItem.Id Then
                    ' Como pode ter mais de um item da lista que foi processada, é preciso localizar qual foi retornado
                    ' Após o retorno do processamento em lote, seleciona da lista de processamento o item correspondente ao que terminou o processamento com tarefa geral
                    ' Garante a retomada de processamento a partir do item correto
                    _CurrentItem = Nothing

                    For it As Integer = 0 To _Itens.Count - 1
                        If _Itens(it).ExecParams.ItemInfo.EtapaItem.Id = Retorno(i).Item.EtapaItem.Id Then
                            _CurrentItem = _Itens(it)
                            Exit For
                        End If
                    Next
                End If

                If _CurrentItem Is Nothing Then
                    ' Erro não esperado durante o processamento
                    Events.Raise(DrataVia.Monitoring.EventTypes.BusinessRule, "Workflow Processing", "Current item not found after batch processing", DrataVia.Monitoring.EventCodes.BusinessRuleMessage)
                    Me.FinalizaProcessamento()

                    Exit Sub
                End If

                ' Retira o controle da lista de controles em processamento
                For c As Integer = 0 To _Controls.Count - 1
                    If _Controls(c).ProcessingId = _CurrentItem.ProcessingId And _Controls(c).ControlName.ToLower =
                        ControlName.ToLower Then
                        _Controls.Remove(_Controls(c))
                        Exit For
                    End If
                Next

                ' Diferencia a forma de tratamento do controles

                ' Como o controle de lote não trata envio de PE, deve ser tratado o fluxo para links ou para
                ' realocação da etapa conforme definições do modelo para atribuir tarefa individual

                If Retorno(i).Saidas.Count = 0 Then

                    Dim TodasAsSaidas As IEnumerable(Of AtividadeSaida) =
                            Domain.AtividadeSaida.List(_CurrentItem.ExecParams.ItemInfo.AtividadeId)

                    If TodasAsSaidas.Count > 1 Then
                        Events.Raise(DrataVia.Monitoring.EventTypes.BusinessRule, "Workflow Processing", "No exit code informed for batch execution of " & ControlName, DrataVia.Monitoring.EventCodes.BusinessRuleMessage)
                        FinalizaProcessamento()

                        Exit Sub
                    ElseIf TodasAsSaidas.Count = 1 Then
                        Retorno(i).Saidas.Add(TodasAsSaidas(0).Id)
                    Else
                        Retorno(i).Saidas.Add(0)
                    End If
                End If

                _CurrentItem.ExecParams.Origem = ComponenteProcesso.Atividade

                _CurrentItem.ExecParams.Saidas = Retorno(i).Saidas

                _CurrentItem.ItemStatus = StatusProcessamento.Ocioso
                UpdateItemList()
            End If
        Next

        ' When several results are TareGeral, _CurrentItem ends as the last one handled.
        ' ExecWorkflow runs that item first, because it only searches the queue when no item
        ' is current; the others wait until it is released.
        ExecWorkflow()
    End Sub

    Public Function GetAttachmentFileName(ItemWorkflowId As Integer, ProcessId As Integer, AttachmentName As String, Optional ByVal UserId As Integer = 0, Optional ByVal Description As String = "", Optional ByVal Readers As String = "") As String
        Dim objItemWF As IWItemWorkflow = Domain.ItemWorkflow.GetInfo(ItemWorkflowId)
        ' Only the folder and the attachment record are created here; writing the file is left
        ' to the caller.
        Dim itemPath As String = Domain.Tools.Dados.GetItemPath(objItemWF)

        Folders.Create(itemPath)

        Dim objAttachment As New AnexoItem

        With objAttachment
            .AliasAtiv = ""
            .AtividadeId = 0
            .Ativo = True
            .Content = ""
            .Descricao = Description
            .Inclusao = Now
            .Item = objItemWF
            .ListaAcesso = Readers
            .Modulo = ""
            .Nome = If(AttachmentName.LastIndexOf(".") < 0, AttachmentName, AttachmentName.Substring(0, AttachmentName.LastIndexOf("."))).Replace("_", " ")
            .NomeArquivo = AttachmentName
            .ProcessoId = ProcessId
            .TipoAnexo = TipoAnexo.Arquivo
            .UserId = UserId
        End With

        ' An empty string signals that the record was not created. Otherwise the path is
        ' joined by plain concatenation, so any separator must come from GetItemPath.
        If Domain.AnexoItem.Create(objAttachment) < 1 Then
            Return ""
        Else
            Return itemPath & AttachmentName
        End If
    End Function

    Private Shared Function getCurrentUser() As Integer
        ' No user, or a non-positive id, gives 0.
        Return If(Management.Settings.CurrentUser Is Nothing OrElse
                  Management.Settings.CurrentUser.Id <= 0, 0, Management.Settings.CurrentUser.Id)
    End Function

    Public Shared Sub RestartExec(ByRef Item As Objects.ItemProcesso)
        ' A finished item is logged and reopened before its steps are removed, so the restart
        ' is recorded even if the item has no steps.
        If Item.Finalizado Then
            ItemWorkflow.Historico.Create(Nothing, Item, Domain.MngGlossary.GetText("itemrestarted"),
                                          HistoryLogLevel.Info, ComponenteProcesso.ZeraExecCancel,
                                          0, 0, getCurrentUser)

            Item.Finalizado = False
            Domain.ItemProcessoAtivo.Update(Item)
        End If

        Dim itemList As IEnumerable(Of EtapaItem) = Domain.EtapaItem.List(Item.Id)
        Dim stepInfo As EtapaProcesso

        For i As Integer = 0 To itemList.Count - 1
            Dim itemStep As EtapaItem = itemList(i)
            stepInfo = Domain.EtapaProcesso.GetInfo(itemStep.EtapaId)

            ' The history entry is written before the delete, while the step item still
            ' exists.
            Call ItemWorkflow.Historico.Create(itemStep, Item,
                                               String.Format(Domain.MngGlossary.GetText("cancelledstep"), stepInfo.Nome),
                                               HistoryLogLevel.Info, ComponenteProcesso.ZeraExecCancel, 0, 0, getCurrentUser)

            Call Domain.EtapaItem.Delete(itemStep.Id)
        Next

    End Sub

    Private Sub FinalizaProcessamento()
        Dim returnProc As New RetornoProcessamento
        returnProc.Items = New List(Of ItemRetorno)

        ' Reports every entry queued in this session; finished items are never removed from
        ' _Itens.
        For i As Integer = 0 To _Itens.Count - 1

            Dim itemRetorno = New ItemRetorno With {
                .ItemId = _Itens(i).ExecParams.ItemInfo.ItemProcesso.Item.Id,
                .ItemName = _Itens(i).ExecParams.ItemInfo.ItemProcesso.Item.Nome,
                .StatusRetorno = _Itens(i).ItemStatus
                }

            If _Itens(i).ExecParams.ChainedStepItemIds IsNot Nothing AndAlso _Itens(i).ExecParams.ChainedStepItemIds.Count > 0 Then
                itemRetorno.StatusRetorno = StatusProcessamento.RedirectChain
                ' For example, chained ids 12 and 15 give ReturnParams "12|15". The override
                ' applies only to the returned entry; the counters below use the queue status.
                itemRetorno.ReturnParams = String.Join("|", _Itens(i).ExecParams.ChainedStepItemIds)
            End If

            returnProc.Items.Add(itemRetorno)

            ' Every status not listed, including Ocioso, EmLote and Erro, counts as an error.
            If _Itens(i).ItemStatus = StatusProcessamento.Cancelado Then
                returnProc.CancelledItemCount += 1
            ElseIf _Itens(i).ItemStatus = StatusProcessamento.Finalizado OrElse _Itens(i).ItemStatus = StatusProcessamento.RedirectChain Then
                returnProc.SuccessItemCount += 1
            ElseIf _Itens(i).ItemStatus = StatusProcessamento.ErroInterface Then
                returnProc.InterfaceErrorItemCount += 1
            Else
                returnProc.ErrorItemCount += 1
            End If
        Next

        ' The summary reaches the caller only as a serialized string through this event.
        RaiseEvent ProcessamentoFinalizado(Library.Objects.ConvertObjectToString(returnProc))
    End Sub

    Friend Shared Sub InterrompeExecucaoAcoesAgendadas()
        Domain.Engine.Acao.InterrompeExecucaoAcoesAgendadas()
    End Sub

    Public Shared Sub ExecutaAcoesAgendadas()
        ' The cache is cleared first so the scheduled actions read current data.
        lc.ClearAllCache()
        Domain.Engine.Acao.ExecutaAcoesAgendadas(False)
    End Sub

    Public Shared Sub ReExecutaAcoesAgendadas()
        lc.ClearAllCache()
        Domain.Engine.Acao.ExecutaAcoesAgendadas(True)
    End Sub

    Public Shared Function ExecutaArquivamento(Optional ByVal logger As Action(Of String, String, Exception) = Nothing) As Boolean
        Return Domain.Engine.Arquivamento.ExecutaArquivamento(logger)
    End Function

    Public Sub WriteHistoryMessage(message As String)
        ' Does nothing when there is no current item or no workflow item; the process id stays
        ' 0 when the process is unknown.
        If (Not CurrentItem Is Nothing) Then

            Dim procId = 0
            Dim workflowItem As Objects.ItemWorkflow = Nothing

            If Not CurrentItem.ExecParams Is Nothing AndAlso
               Not CurrentItem.ExecParams.ItemInfo Is Nothing AndAlso
               Not CurrentItem.ExecParams.ItemInfo.ItemProcesso Is Nothing Then

                If Not CurrentItem.ExecParams.ItemInfo.ItemProcesso.Item Is Nothing Then
                    workflowItem = CurrentItem.ExecParams.ItemInfo.ItemProcesso.Item
                End If

                If Not CurrentItem.ExecParams.ItemInfo.Processo Is Nothing Then
                    procId = CurrentItem.ExecParams.ItemInfo.Processo.Id
                End If

            End If

            If Not workflowItem Is Nothing Then
                Domain.HistoricoItem.Create(workflowItem, message, HistoryLogLevel.Normal, procId, Nothing, 0)
            End If

        End If
    End Sub


End Class
