' Exposes workflow operations as ASMX web methods: creating items, looking up item and entry-point
' ids, starting processes, executing step decisions, finalizing items and closing finished items
' in batches. Each execution method builds a Manager for the calling user and loads or creates an
' item. It then attaches ManagerProcessamentoFinalizado to the completion event and runs
' ExecWorkflow; the handler turns the engine's serialized result into the XML reply kept in
' returnContent. CheckChainedActions then keeps executing chained step items that have a single
' decision, queuing extra ids in _chainedIds. Web methods pass through CheckExecuteRate, a
' cache-backed per-minute throttle, and the decision methods also refuse a repeat of the same call
' for 60 seconds.
Imports System.ComponentModel
Imports System.IO
Imports System.Web.Services
Imports System.Xml
Imports DrataVia.WFWorkflow.Services
Imports DrataVia.WFWorkflow.Objects
Imports DrataVia.WFWorkflow.Objects.Execucao
Imports DrataVia.WFWorkflow.Domain
Imports DrataVia.Monitoring

''' <summary>
''' ASMX builds a new instance of this class for each request, so the instance fields below hold
''' per-call state, while the shared lock and the cache entries carry state between calls.
''' </summary>
<System.Web.Services.WebService(Namespace:="http://tempuri.org/")> _
<System.Web.Services.WebServiceBinding(ConformsTo:=WsiProfiles.BasicProfile1_1)> _
<ToolboxItem(False)> _
Public Class LorvavexControls
    Inherits System.Web.Services.WebService
    ''' <summary>
    ''' XML reply of the most recent execution, written only by ManagerProcessamentoFinalizado; if
    ''' ExecWorkflow never raises the event, the execution methods return this empty string.
    ''' </summary>
    Dim returnContent As String = String.Empty
    ''' <summary>
    ''' Replaced by every execution, including each step run by CheckChainedActions, so after
    ''' chaining it refers to the last Manager run, whose LastExecItem drives the next chaining
    ''' decision.
    ''' </summary>
    Dim MyManager As Manager
    ''' <summary>
    ''' This starting value is discarded: CheckExecuteRate overwrites it with the cached counter or
    ''' a fresh one.
    ''' </summary>
    Dim execCounter As New ExecCount()
    ''' <summary>
    ''' Step item ids still waiting to be run by CheckChainedActions; extra chained ids are appended
    ''' at the end and taken from the front.
    ''' </summary>
    Dim _chainedIds As New List(Of Integer)

    ''' <summary>
    ''' Lock taken around the lookup and saving of the duplicate-call cache key in the three
    ''' decision methods.
    ''' </summary>
    Dim skipObject As New Object
    ''' <summary>
    ''' Shared by all instances, so throttle updates from concurrent requests run one at a time,
    ''' including any sleep inside them.
    ''' </summary>
    Private Shared ReadOnly execCounterLock As New Object

    ''' <summary>
    ''' Maximum number of calls per 60-second window, read from settings on every access; the
    ''' default 0 turns throttling off.
    ''' </summary>
    Private ReadOnly Property ExecuteRate As Integer
        Get
            Return DrataVia.Library.Settings.GetSetting(Of Integer)("Lorvavex.WSExecuteRate", 0)
        End Get
    End Property

    ''' <summary>
    ''' Waits until the next period when the configured execution rate is reached
    ''' </summary>
    Private Sub CheckExecuteRate()
        If ExecuteRate <> 0 Then
            ' The sleep below happens inside this lock, so every other throttled request waits for
            ' it as well.
            SyncLock execCounterLock
                Dim diff As Long
                Try
                    ' DirectCast of Nothing yields Nothing, so a missing or expired cache entry
                    ' leads to the fresh counter below.
                    execCounter = DirectCast(DrataVia.Library.CacheManagement.GetFromCache("Lorvavex_WSExecuteRate"), ExecCount)

                    If execCounter Is Nothing Then
                        execCounter = New ExecCount() With {.StartDate = Now, .Count = 0}
                    End If

                    ' The current call is counted before the age of the window is checked.
                    execCounter.Count += 1
                    diff = DateDiff(DateInterval.Second, execCounter.StartDate, Now)

                    ' A window older than a minute is restarted with count zero and age zero, so
                    ' the expiry used below becomes the full 60 seconds.
                    If diff > 60 Then
                        execCounter = New ExecCount() With {.StartDate = Now, .Count = 0}
                        diff = 0
                    End If

                    ' Example: limit 100 and the 101st call arrives 20 seconds into the window, so
                    ' diff is 20 and the thread sleeps (60 - 20) * 1000 = 40000 ms.
                    If execCounter.Count > ExecuteRate Then
                        System.Threading.Thread.Sleep((60 - diff) * 1000)
                    Else
                        ' Saved with an expiry equal to the rest of the window, e.g. 60 - 20 = 40
                        ' seconds, so the entry disappears when the window ends and the next call
                        ' starts a new one.
                        DrataVia.Library.CacheManagement.SaveToCache("Lorvavex_WSExecuteRate", execCounter, CInt(60 - diff), Nothing)
                    End If

                Catch ex As Exception
                    ' Errors are only traced; the web method then goes on without throttling.
                    DrataVia.Library.Trace.Write("CheckExecuteRate", ex.ToString())
                End Try
            End SyncLock
        End If
    End Sub

    ''' <summary>
    ''' Creates a new process item
    ''' </summary>
    ''' <param name="userId">LorvavexCreate user id</param>
    ''' <param name="processId">Process id</param>
    ''' <returns>-1 on fail and the item workflow id on success</returns>
    <WebMethod(Description:="Cria um item de processo em nome do usuário informado. Não inicia a execução do item. Retorna o id do item workflow.")> _
    Public Function CriaItem(ByVal userId As Integer, ByVal processId As Integer) As Integer
        ' Any failure, including the missing-item check below, is reported to monitoring and
        ' turned into -1, so callers get -1 rather than a fault.
        Try
            Me.CheckExecuteRate()

            MyManager = New Manager(userId, Constantes.InterfaceType.WEBSERVICE)
            ' Same fixed arguments as IniciaProcesso, but only the item is created; ExecWorkflow
            ' is never called here.
            MyManager.CreateItem(userId, processId, 1, 1, String.Empty, 0, String.Empty)

            ' A missing current item or an item id of 0 counts as a failed creation.
            If MyManager.CurrentItem Is Nothing OrElse MyManager.CurrentItem.ExecParams.ItemInfo.ItemProcesso.Item.Id = 0 Then
                Throw New Exception("ITEM CANNOT BE CREATED")
            End If

            Return MyManager.CurrentItem.ExecParams.ItemInfo.ItemProcesso.Item.Id
        Catch ex As Exception
            Monitoring.Events.Raise(EventTypes.Exception, "Integration.CriaItem", ex.ToString, EventCodes.Integration, Nothing)
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Obtém o id de ItemProcesso relacionado com o ItemWorkflow passado
    ''' obs: não retorna o item de subprocesso relacionado a processo
    ''' </summary>
    ''' <param name="processId"></param>
    ''' <returns>Id do item processo ou 0 no caso de não existir o item no processo passado </returns>
    <WebMethod(Description:="Obtém o id de item processo, com base no id de item workflow e id do processo informados.")> _
    Public Function BuscaIdItemProcesso(ByVal itemWorkflowId As Integer, ByVal processId As Integer) As Integer
        Try
            Me.CheckExecuteRate()

            Dim initem As Objects.ItemWorkflow = Services.ItemWorkflow.GetInfo(itemWorkflowId, Nothing)
            Dim initemprocesso As Objects.ItemProcesso = Services.ItemProcesso.GetItemRelacionado(initem, processId, True)

            ' 0 means the workflow item has no item in processId, while -1 below means an
            ' exception, so callers must tell the two apart.
            If initemprocesso Is Nothing Then Return 0
            Return initemprocesso.Id

        Catch ex As Exception
            Monitoring.Events.Raise(EventTypes.Exception, "Integration.BuscaIdItemProcesso", ex.ToString(), EventCodes.Integration, Nothing)
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Creates and execute a new item 
    ''' </summary>
    ''' <param name="userId">User id, on behalf wich the item will be executed</param>
    ''' <param name="processId">Process id</param>
    ''' <returns>Process log information concerning the process execution and final mensagem as an xml string</returns>
    <WebMethod(Description:="Cria e inicia um item de processo em nome do usuário informado. Retorna um texto indicando se houve sucesso ou falha.")> _
    Public Function IniciaProcesso(ByVal userId As Integer, ByVal processId As Integer) As String
        Try
            Me.CheckExecuteRate()

            MyManager = New Manager(userId, Constantes.InterfaceType.WEBSERVICE)
            MyManager.CreateItem(userId, processId, 1, 1, String.Empty, 0, String.Empty)

            If MyManager.CurrentItem Is Nothing OrElse MyManager.CurrentItem.ExecParams.ItemInfo.ItemProcesso.Item.Id = 0 Then
                Throw New Exception("ITEM CANNOT BE CREATED")
            End If

            ' The handler must be attached before ExecWorkflow, because it is what fills
            ' returnContent when processing ends.
            AddHandler MyManager.ProcessamentoFinalizado, AddressOf ManagerProcessamentoFinalizado
            MyManager.ExecWorkflow()

            ' Chained executions overwrite returnContent, so the reply reflects the last execution
            ' in the chain.
            CheckChainedActions(userId)

            Return returnContent

        Catch ex As Exception
            Monitoring.Events.Raise(EventTypes.Exception, "Integration.IniciaProcesso", ex.ToString, EventCodes.Integration, Nothing)
            ' Failures come back as the same XML shape with ExecResult ERROR and the exception
            ' message, not as a fault.
            Return GetExecMessage("ERROR", ex.Message, String.Empty, String.Empty)
        End Try

    End Function

    ''' <summary>
    ''' Creates and execute a new item with the given name and optional parameters
    ''' </summary>
    <WebMethod(Description:="Cria e inicia um item de processo em nome do usuário informado. Permite definir o nome do item assim como os parâmetros opcionais 1, 2 e 3. Retorna um texto indicando se houve sucesso ou falha.")> _
    Public Function IniciaProcessoDetalhado(ByVal userId As Integer, ByVal processId As Integer, ByVal itemName As String, ByVal param1 As String, ByVal param2 As String, ByVal param3 As String) As String
        Try
            Me.CheckExecuteRate()

            MyManager = New Manager(userId, Constantes.InterfaceType.WEBSERVICE)
            ' Same flow as IniciaProcesso, except that the item name and the three optional
            ' parameters are passed on to CreateItem.
            MyManager.CreateItem(userId, processId, 1, 1, itemName, 0, String.Empty, param1, param2, param3)

            If MyManager.CurrentItem Is Nothing OrElse MyManager.CurrentItem.ExecParams.ItemInfo.ItemProcesso.Item.Id = 0 Then
                Throw New Exception("ITEM CANNOT BE CREATED")
            End If

            AddHandler MyManager.ProcessamentoFinalizado, AddressOf ManagerProcessamentoFinalizado
            MyManager.ExecWorkflow()

            CheckChainedActions(userId)

            Return returnContent

        Catch ex As Exception
            Monitoring.Events.Raise(EventTypes.Exception, "Integration.IniciaProcessoDetalhado", ex.ToString, EventCodes.Integration, Nothing)
            Return GetExecMessage("ERROR", ex.Message, String.Empty, String.Empty)
        End Try
    End Function

    ''' <summary>
    ''' The next step item comes from the last run's chained ids or, when it has none, from the
    ''' front of _chainedIds; it runs only if its step has exactly one decision, then the method
    ''' recurses. Example: last run chained [5, 7, 9], so 7 and 9 are appended to _chainedIds and 5
    ''' is run; if that run chains nothing, the next call takes 7. Chaining stops when no id is left
    ''' or a step has zero or several decisions, leaving queued ids unrun.
    ''' </summary>
    Private Sub CheckChainedActions(ByVal userId As Integer)
        Dim nextitem As Objects.EtapaItem = Nothing

        ' Each level is guarded against Nothing: the last executed item, its parameters and its id
        ' list.
        If Not MyManager.LastExecItem Is Nothing AndAlso _
           Not MyManager.LastExecItem.ExecParams Is Nothing AndAlso _
           Not MyManager.LastExecItem.ExecParams.ChainedStepItemIds Is Nothing AndAlso _
           MyManager.LastExecItem.ExecParams.ChainedStepItemIds.Count > 0 Then

            'if there are more goto actions, incorporate their ids into chainedids
            If MyManager.LastExecItem.ExecParams.ChainedStepItemIds.Count > 1 Then
                ' Appended after ids already queued, so earlier pending ids run before these.
                _chainedIds.AddRange(MyManager.LastExecItem.ExecParams.ChainedStepItemIds.Skip(1))
            End If

            'execute the first one in chainedids
            nextitem = Services.ItemProcesso.EtapaItem.GetInfo(MyManager.LastExecItem.ExecParams.ChainedStepItemIds(0), Nothing)

        Else
            'get next id from interface chained list when there is no sub goto
            If _chainedIds.Count > 0 Then
                ' Take the front id and then remove it, so each queued id is tried once.
                nextitem = Services.ItemProcesso.EtapaItem.GetInfo(_chainedIds(0), Nothing)
                _chainedIds.RemoveAt(0)
            End If
        End If

        If Not nextitem Is Nothing Then
            ' The single decision of the step is applied automatically; with zero or several
            ' decisions nothing is executed and the recursion ends.
            Dim decisoes As IEnumerable(Of Decisao) = Services.Processo.Configuration.Decisao.List(nextitem.EtapaId)
            If Not decisoes Is Nothing AndAlso decisoes.Count() = 1 Then
                ' A new Manager per chained step, with the handler attached again so this run's
                ' completion updates returnContent.
                MyManager = New Manager(userId, Constantes.InterfaceType.WEBSERVICE)
                MyManager.AddItem(nextitem.Id, decisoes.First().Id)
                AddHandler MyManager.ProcessamentoFinalizado, AddressOf ManagerProcessamentoFinalizado
                MyManager.ExecWorkflow()

                'Loop over the call if has any other chained interfaces
                CheckChainedActions(userId)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Returns the entry point id for a given entry point name
    ''' </summary>    
    <WebMethod(Description:="Encontra o id de um ponto de entrada a partir do seu nome e id do processo.")> _
    Public Function BuscaIdPontodeEntrada(ByVal processid As Integer, ByVal nomePontoEntrada As String) As Integer
        Try
            CheckExecuteRate()

            ' Names are compared trimmed and case-insensitively, so " Start " matches "start"; the
            ' filter runs lazily when FirstOrDefault enumerates it, still inside the Try.
            Dim pes As IEnumerable(Of Objects.PontoEntrada) = Services.Processo.Configuration.PontoEntrada.List(processid, 0).Where(Function(p) p.Nome.Trim().Equals(nomePontoEntrada.Trim(), StringComparison.InvariantCultureIgnoreCase))
            ' The Select is an identity projection; when several entry points share a name, the
            ' first listed wins.
            Dim pe As Objects.PontoEntrada = pes.Select(Function(p As Objects.PontoEntrada) p).FirstOrDefault()

            ' 0 means no match; -1 is reserved for exceptions.
            If pe Is Nothing Then
                Return 0
            Else
                Return pe.Id
            End If
        Catch ex As Exception
            Monitoring.Events.Raise(EventTypes.Exception, "Integration.BuscaIdPontodeEntrada", ex.ToString(), EventCodes.Integration, Nothing)
            Return -1
        End Try

    End Function

    ''' <summary>
    ''' Creates and execute a new item form a given process entry point
    ''' </summary>
    ''' <param name="userId">User id, on behalf wich the item will be executed</param>
    ''' <param name="processId">Process id</param>
    ''' <param name="itemWorkflowId">Workflow item id</param>
    ''' <param name="entryPointId">Process entry point id</param>
    ''' <returns>Process log information concerning the process execution and final mensagem as an xml string</returns>
    <WebMethod(Description:="Executa um item a partir do ponto de entrada informado. Retorna um texto em formato xml com informações do item e indicando o sucesso ou falha na execução.")> _
    Public Function ExecutaPontoEntrada(ByVal userId As Integer, ByVal processId As Integer, ByVal itemWorkflowId As Integer, ByVal entryPointId As Integer) As String
        Try
            Me.CheckExecuteRate()

            MyManager = New Manager(userId, Constantes.InterfaceType.WEBSERVICE)
            ' Resolves the item processo the same way as BuscaIdItemProcesso, then entryPointId
            ' picks where execution starts.
            Dim initemprocesso As Objects.ItemProcesso = Services.ItemProcesso.GetItemRelacionado(Services.ItemWorkflow.GetInfo(itemWorkflowId, Nothing), processId, True)
            MyManager.AddItem(initemprocesso, entryPointId)

            ' The check comes after AddItem, since CurrentItem is only set by loading the item.
            If MyManager.CurrentItem Is Nothing OrElse MyManager.CurrentItem.ExecParams.ItemInfo.ItemProcesso.Item.Id = 0 Then
                Throw New Exception("ITEM CANNOT BE EXECUTED")
            End If

            AddHandler MyManager.ProcessamentoFinalizado, AddressOf ManagerProcessamentoFinalizado
            MyManager.ExecWorkflow()

            CheckChainedActions(userId)

            Return returnContent

        Catch ex As Exception
            Monitoring.Events.Raise(EventTypes.Exception, "Integration.ExecutaPontoEntrada", ex.ToString, EventCodes.Integration, Nothing)
            Return GetExecMessage("ERROR", ex.Message, String.Empty, String.Empty)
        End Try
    End Function

    ''' <summary>
    ''' Executes a decision action
    ''' </summary>
    ''' <param name="etapaId">Step id which the decision belongs to, must be the id of the step that generated the decision menu</param>
    ''' <param name="userId">User id, on behalf wich the item will be executed</param>
    ''' <param name="decisaoId">Decision id</param>
    ''' <returns>Process log information concerning the process execution and final mensagem as an xml string</returns>
    <WebMethod(Description:="Executa uma decisão de uma etapa. Recebe como parâmetros o id do usuário, id da etapa, id do item workflow e id da decisão a executar. Retorna um texto em formato xml com informações do item e indicando o sucesso ou falha na execução.")> _
    Public Function ExecutarDecisao(ByVal userId As Integer, ByVal etapaId As Integer, ByVal itemWorkflowId As Integer, ByVal decisaoId As Integer) As String
        ' None of the decision methods catch exceptions: lookup failures and execution errors
        ' reach the caller as faults.
        Me.CheckExecuteRate()

        SyncLock skipObject
            ' Key built from step, workflow item and decision; a second identical call within 60
            ' seconds gets the plain text DUPLICATED CALL instead of XML. The key is saved before
            ' any work and not removed on failure, so a retry of a failed call is also refused
            ' until it expires.
            Dim key As String = String.Format("LorvavexControls.ExecutarDecisao.{0}.{1}.{2}", etapaId, itemWorkflowId, decisaoId)
            If DrataVia.Library.CacheManagement.GetFromCache(key) IsNot Nothing Then
                Return "DUPLICATED CALL"
            Else
                DrataVia.Library.CacheManagement.SaveToCache(key, True, 60, Nothing)
            End If
        End SyncLock

        ' The step configuration supplies the process id used to pick the right item processo of
        ' the workflow item.
        Dim etapaproc As Objects.EtapaProcesso = Services.Processo.Configuration.Etapa.GetInfo(etapaId)

        If etapaproc Is Nothing Then Throw New Exception(String.Format("STEP [{0}] NOT FOUND!", etapaId))

        Dim initemproc = Services.ItemProcesso.List(itemWorkflowId).Where(Function(i) i.ProcessoId = etapaproc.ProcessoId).Select(Function(i) i).FirstOrDefault()

        If initemproc Is Nothing Then Throw New Exception(String.Format("ITEM [{0}] On PROCESS [{1}] NOT FOUND!", itemWorkflowId, etapaproc.ProcessoId))

        ' Only the first step item for this item processo and step is used.
        Dim inetapaitem As Objects.EtapaItem = Services.ItemProcesso.EtapaItem.List(initemproc.Id, etapaId, False, 0, Nothing).FirstOrDefault()

        If inetapaitem Is Nothing Then Throw New Exception(String.Format("ITEM [{0}] ON STEP[{1}] OF PROCESS [{2}] NOT FOUND!", itemWorkflowId, etapaId, etapaproc.ProcessoId))

        MyManager = New Manager(userId, Constantes.InterfaceType.WEBSERVICE)

        MyManager.AddItem(inetapaitem.Id, decisaoId)

        If MyManager.CurrentItem Is Nothing OrElse MyManager.CurrentItem.ExecParams.ItemInfo.ItemProcesso.Item.Id = 0 Then
            Throw New Exception("ITEM CANNOT BE EXECUTED")
        End If

        AddHandler MyManager.ProcessamentoFinalizado, AddressOf ManagerProcessamentoFinalizado
        MyManager.ExecWorkflow()

        CheckChainedActions(userId)

        ' GetExecMessage writes attributes in double quotes, so this text test detects an ERROR
        ' reply; it is turned into an exception with no message so the caller gets a fault instead
        ' of the XML.
        If returnContent.Contains("ExecResult=""ERROR""") Then Throw New Exception
        Return returnContent

    End Function

    ''' <summary>
    ''' Executes a decision action
    ''' </summary>
    ''' <param name="etapaId">Step id which the decision belongs to, must be the id of the step that generated the decision menu</param>
    ''' <param name="userId">User id, on behalf wich the item will be executed</param>
    ''' <param name="subProcessoId">Subprocess id</param>
    ''' <param name="decisaoId">Decision id</param>
    ''' <returns>Process log information concerning the process execution and final mensagem as an xml string</returns>
    <WebMethod(Description:="Executa uma decisão de uma etapa dentro de um contexto de subprocesso. Recebe como parâmetros o id do usuário, id da etapa, id do item workflow, id do subprocesso e id a decisão a executar. Retorna um texto em formato xml com informações do item e indicando o sucesso ou falha na execução.")> _
    Public Function ExecutaDecisaoSub(ByVal userId As Integer, ByVal etapaId As Integer, ByVal itemWorkflowId As Integer, ByVal subProcessoId As Integer, ByVal decisaoId As Integer) As String
        Me.CheckExecuteRate()

        SyncLock skipObject
            ' The key adds subProcessoId, so the same decision in different subprocesses is not
            ' treated as a duplicate.
            Dim key As String = String.Format("LorvavexControls.ExecutaDecisaoSub.{0}.{1}.{2}.{3}", etapaId, itemWorkflowId, subProcessoId, decisaoId)
            If DrataVia.Library.CacheManagement.GetFromCache(key) IsNot Nothing Then
                Return "DUPLICATED CALL"
            Else
                DrataVia.Library.CacheManagement.SaveToCache(key, True, 60, Nothing)
            End If
        End SyncLock

        Dim etapaproc As Objects.EtapaProcesso = Services.Processo.Configuration.Etapa.GetInfo(etapaId)

        If etapaproc Is Nothing Then Throw New Exception(String.Format("STEP [{0}] NOT FOUND!", etapaId))

        Dim initemproc = Services.ItemProcesso.List(itemWorkflowId).Where(Function(i) i.ProcessoId = etapaproc.ProcessoId).Select(Function(i) i).FirstOrDefault()

        If initemproc Is Nothing Then Throw New Exception(String.Format("ITEM [{0}] On PROCESS [{1}] NOT FOUND!", itemWorkflowId, etapaproc.ProcessoId))

        'composite itemprocess etapaitem intipo subprocessoid
        Dim inetapaitem As Objects.EtapaItem = (From ei In Services.ItemProcesso.EtapaItem.List(initemproc.Id, etapaId, False, 0, Nothing)
                                        Where ei.SubProcessId = subProcessoId
                                        Select ei).FirstOrDefault()

        ' Unlike ExecutarDecisao, the step item must also belong to subProcessoId; the first such
        ' match is used.
        If inetapaitem Is Nothing Then Throw New Exception(String.Format("ITEM [{0}] ON STEP[{1}] OF PROCESS [{2}] AND SUBPROCESS [{3}] NOT FOUND!", itemWorkflowId, etapaId, etapaproc.ProcessoId, subProcessoId))

        MyManager = New Manager(userId, Constantes.InterfaceType.WEBSERVICE)

        MyManager.AddItem(inetapaitem.Id, decisaoId)

        If MyManager.CurrentItem Is Nothing OrElse MyManager.CurrentItem.ExecParams.ItemInfo.ItemProcesso.Item.Id = 0 Then
            Throw New Exception("ITEM CANNOT BE EXECUTED")
        End If

        AddHandler MyManager.ProcessamentoFinalizado, AddressOf ManagerProcessamentoFinalizado
        MyManager.ExecWorkflow()

        CheckChainedActions(userId)

        If returnContent.Contains("ExecResult=""ERROR""") Then Throw New Exception
        Return returnContent

    End Function

    ''' <summary>
    ''' Executes a decision action
    ''' </summary>
    ''' <param name="etapaItemId">Step item id which the decision belongs to, must be the id of the step item that generated the decision menu</param>
    ''' <param name="userId">User id, on behalf wich the item will be executed</param>
    ''' <param name="decisaoId">Decision id</param>
    ''' <returns>Process log information concerning the process execution and final mensagem as an xml string</returns>
    <WebMethod(Description:="Executa uma decisão de uma etapa. Recebe como parâmetros o id do usuário, id da etapa item e id a decisão a executar. Retorna um texto em formato xml com informações do item e indicando o sucesso ou falha na execução.")> _
    Public Function ExecutaDecisao(ByVal userId As Integer, ByVal etapaItemId As Integer, ByVal decisaoId As Integer) As String
        Me.CheckExecuteRate()

        SyncLock skipObject
            ' Keyed only by step item and decision, since the step item id already identifies the
            ' item and the step.
            Dim key As String = String.Format("LorvavexControls.ExecutaDecisao.{0}.{1}", etapaItemId, decisaoId)
            If DrataVia.Library.CacheManagement.GetFromCache(key) IsNot Nothing Then
                Return "DUPLICATED CALL"
            Else
                DrataVia.Library.CacheManagement.SaveToCache(key, True, 60, Nothing)
            End If
        End SyncLock

        MyManager = New Manager(userId, Constantes.InterfaceType.WEBSERVICE)

        ' No lookups here: the caller supplies the step item id directly.
        MyManager.AddItem(etapaItemId, decisaoId)

        If MyManager.CurrentItem Is Nothing OrElse MyManager.CurrentItem.ExecParams.ItemInfo.ItemProcesso.Item.Id = 0 Then
            Throw New Exception("ITEM CANNOT BE EXECUTED")
        End If

        AddHandler MyManager.ProcessamentoFinalizado, AddressOf ManagerProcessamentoFinalizado
        MyManager.ExecWorkflow()

        CheckChainedActions(userId)

        If returnContent.Contains("ExecResult=""ERROR""") Then Throw New Exception
        Return returnContent

    End Function

    ''' <summary>
    ''' Finaliza um item em todos os processos que ele fizer parte.
    ''' </summary>
    ''' <param name="itemWorkflowId">Workflow Id</param>
    ''' <param name="userId">User id</param>
    <WebMethod(Description:="Finaliza um item em todos or processos que ele fizer parte.")>
    Public Sub FinalizaItem(ByVal itemWorkflowId As Integer, ByVal userId As Integer)
        ' Throttling runs before validation, so rejected calls still count toward the rate.
        Me.CheckExecuteRate()

        If itemWorkflowId <= 0 Then
            Throw New ArgumentException("itemWorkflowId")
        End If

        If userId <= 0 Then
            Throw New ArgumentException("userId")
        End If

        ' Every item processo of the workflow item is visited; those already finalized are
        ' skipped.
        Dim inItensProc As IEnumerable(Of Objects.Interfaces.IWItemProcesso) = Services.ItemProcesso.List(itemWorkflowId)

        If inItensProc IsNot Nothing AndAlso inItensProc.Count <> 0 Then
            For Each inProc As Objects.Interfaces.IWItemProcesso In inItensProc

                If Not inProc.Finalizado Then

                    ' The first returned step item becomes the current step used for history and
                    ' engine finalization.
                    Dim EtapaItemCollection As IEnumerable(Of Objects.EtapaItem) = Services.ItemProcesso.EtapaItem.List(inProc.Id, -1, False, 0, Nothing)
                    ' A new, empty EtapaItem is the fallback when no step item is listed.
                    Dim EtapaCorrente As New Objects.EtapaItem
                    If EtapaItemCollection IsNot Nothing AndAlso EtapaItemCollection.Any Then
                        EtapaCorrente = EtapaItemCollection.FirstOrDefault
                    End If

                    ' Deletion happens after the current step has been captured, because
                    ' EtapaCorrente is still needed below.
                    For Each etapaItemExcluir As Objects.EtapaItem In EtapaItemCollection
                        Services.ItemProcesso.EtapaItem.Delete(etapaItemExcluir.Id)
                    Next
                    'atualiza para finalizado = true
                    inProc.Finalizado = True

                    ' The finalized flag is stored before the history entry and the engine call.
                    Services.ItemProcesso.Update(inProc)
                    ' The history text comes from the glossary entry servicefinish and is logged
                    ' on behalf of userId.
                    Services.ItemWorkflow.Historico.Create(EtapaCorrente, inProc, Services.MngGlossary.GetText("servicefinish"), Constantes.HistoryLogLevel.INFO, Constantes.ComponenteProcesso.NONE, 0, 0, userId)

                    Dim processoItem As Objects.Processo = Services.Processo.GetInfo(inProc.ProcessoId)
                    ' Step configuration is looked up from the captured step's EtapaId.
                    Dim etapaProcessoItem As Objects.EtapaProcesso = Services.Processo.Configuration.Etapa.GetInfo(EtapaCorrente.EtapaId)
                    Dim execParams As New ExecParametros(New ItemParametro(inProc, EtapaCorrente, processoItem, etapaProcessoItem), Constantes.ComponenteProcesso.WEBSERVICE, 0, False)
                    ' The engine receives parameters built from the item processo, captured step,
                    ' process and step configuration, marked as coming from WEBSERVICE.
                    Services.Engine.FinalizaItem(execParams)
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Deserializes ReturnMessage into RetornoProcessamento and writes the matching XML into
    ''' returnContent. A missing interface is tested before an execution error, each for a count of
    ''' exactly one; otherwise the id and name of the first entry in Items are reported as success.
    ''' </summary>
    Private Sub ManagerProcessamentoFinalizado(ByVal ReturnMessage As String)
        Dim retorno As RetornoProcessamento = CType(DrataVia.Library.Objects.GetObjectFromString(GetType(RetornoProcessamento), ReturnMessage), RetornoProcessamento)

        If retorno.InterfaceErrorItemCount = 1 Then
            returnContent = GetExecMessage("ERROR", "PROCESS DESIGN ERROR CANNOT START USING SERVICE - INTERFACE MISSING", String.Empty, String.Empty)
        ElseIf retorno.ErrorItemCount = 1 Then
            returnContent = GetExecMessage("ERROR", "PROCESS EXECUTION ERROR", String.Empty, String.Empty)
        Else
            returnContent = GetExecMessage("OK", "EXECUTION COMPLETED SUCCESSFULLY", CStr(retorno.Items(0).ItemId), retorno.Items(0).ItemName)
        End If
    End Sub

    ''' <summary>
    ''' Builds a root element with one RESULT child carrying ExecResult, ExecMessage, ItemId and
    ''' ItemName attributes, indented and without an XML declaration. The decision methods search
    ''' this text for ExecResult="ERROR", so that attribute name and its quoting must stay as
    ''' written.
    ''' </summary>
    Private Function GetExecMessage(ByVal execResult As String, ByVal execMessage As String, ByVal itemId As String, ByVal itemName As String) As String
        Dim sw As New StringWriter()
        Dim writer As New XmlTextWriter(sw) With {.Formatting = Formatting.Indented}

        writer.WriteStartElement("ZURICREATE")
        writer.WriteStartElement("RESULT")
        writer.WriteAttributeString("ExecResult", execResult)
        writer.WriteAttributeString("ExecMessage", execMessage)
        writer.WriteAttributeString("ItemId", itemId)
        writer.WriteAttributeString("ItemName", itemName)
        writer.WriteEndElement()
        writer.Flush()
        writer.WriteEndElement()
        writer.Flush()
        ' Closing the writer flushes everything into the StringWriter before its text is read.
        writer.Close()

        Return sw.ToString()
    End Function

    ''' <summary>
    ''' Closes a batch of item processos from ListClosed, sized by
    ''' Lorvavex.Workflow.CloseItemBatchSize (default 10), and returns an HTML fragment with one
    ''' line per item. There is no catch: an exception on one item ends the batch and reaches the
    ''' caller.
    ''' </summary>
    <WebMethod(Description:="")>
    Public Function ExecBatchItemClose() As String
        Dim itens As IEnumerable(Of Objects.ItemProcesso) = Domain.ItemProcessoAtivo.ListClosed(DrataVia.Library.Settings.GetSetting(Of Integer)("Lorvavex.Workflow.CloseItemBatchSize", 10))
        Dim sb As New System.Text.StringBuilder()

        If itens IsNot Nothing AndAlso itens.Any() Then
            sb.AppendLine(String.Format("Itens a processar:{0}<br />", itens.Count()))
            For Each item As Objects.ItemProcesso In itens
                ' START and END events bracket each item, so a START with no matching END in
                ' monitoring marks the item whose close failed.
                Monitoring.Events.Raise(EventTypes.Information, "MoveFinishedItems", String.Format("Item Close [{0}/{1}] - START -", item.Item.Id, item.Id), EventCodes.Integration, Nothing)
                Domain.Engine.ControleItem.FinalizaItemProcesso(item, False)
                sb.AppendLine(String.Format("Itens finalizado:{0}/{1}<br />", item.Item.Id, item.Id))
                Monitoring.Events.Raise(EventTypes.Information, "MoveFinishedItems", String.Format("Item Close [{0}/{1}] - END -", item.Item.Id, item.Id), EventCodes.Integration, Nothing)
            Next
        Else
            sb.AppendLine("Nenhum item pendente<br />")
        End If

        Return sb.ToString()
    End Function

    ''' <summary>
    ''' Throttle window state: when the window started and how many calls it has counted; instances
    ''' are kept in the cache under Lorvavex_WSExecuteRate.
    ''' </summary>
    <Serializable()>
    Public Class ExecCount
        Public Property StartDate As DateTime
        Public Property Count As Integer
    End Class

End Class
