' Starts or resumes a workflow item for an API request and reports the outcome as an HTTP-style
' code, a message and an item id. The public StartRequest authenticates the caller, resolves the
' target process, creates an item, optionally imports an attachment and then runs a Manager. The
' Friend overload takes a known user and, through GetItemId and GetStartType, creates, restarts,
' re-enters or skips an item. Both overloads attach ManagerProcessamentoFinalizado before
' ExecWorkflow, because only that handler sets ReturnStatus, which is then mapped to 200 or 500.
' CheckChainedActions then runs any chained step items left by the last execution. A failed run
' deletes the item the request created.
Imports DrataVia.Monitoring
Imports DrataVia.WFWorkflow.Objects.Execucao
Imports DrataVia.WFWorkflow.Domain
Imports DrataVia.WFWorkflow.Objects
Imports DrataVia.WFWorkflow.Objects.Interfaces
Imports DrataVia.WFWorkflow.Objects.ViewModels
Imports DrataVia.WFWorkflow.Objects.Constantes

Public Class LorvavexProcessExec

    ''' <summary>
    ''' Replaced on every request and on every chained step. The status handler is attached to each
    ''' new instance before it runs, and CreateItem relies on the instance being fresh.
    ''' </summary>
    Private MyManager As Manager
    ''' <summary>
    ''' Written only by ManagerProcessamentoFinalizado. If the manager pauses on a control without
    ''' raising that event, the field keeps its earlier value, which is Nothing on a new instance,
    ''' and the status check falls to its error branch.
    ''' </summary>
    Private ReturnStatus As String
    ''' <summary>
    ''' Chained step item ids after the first one. They are kept across CheckChainedActions calls on
    ''' this instance and consumed from the front, one per call.
    ''' </summary>
    Private _chainedIds As New List(Of Integer)

    Public Function StartRequest(startParams As ViewModels.LorvavexItemStart) As LorvavexItemStartResult

        Dim retVal As LorvavexItemStartResult
        Dim newItemId As Integer = 0

        Try

            '1. Check authentication keys and/or login
            Dim userId As Integer = LorvavexAuthenticate(startParams)
            ' LorvavexAuthenticate returns 0 for every failure. The logged login is the value
            ' after ParseNumericLogin changed it in place, and a key that was supplied is masked
            ' as ***.
            If userId = 0 Then
                Events.RaiseSecurity("Lorvavex.StartRequest.AuthFailed", String.Format("ZURIKEY:{0}|Login:{1}|WinLogon:{2}|UserId:{3}", If(String.IsNullOrEmpty(startParams.LorvavexKey), "", "***"), startParams.Login, startParams.WinLogon, startParams.UserId), "API Authentication Failed")
                Return New LorvavexItemStartResult(403, "Authentication failed for user!", 0)
            End If

            '1a. Get process info from input params
            Dim processTargetId As Integer = GetProcessId(startParams)
            ' GetProcessId returns 0 only when nothing matches. For an inactive or ambiguous
            ' process it throws, so those cases end in the Catch with 500 rather than 404.
            If processTargetId = 0 Then
                Return New LorvavexItemStartResult(404, "Process not found!", 0)
            Else

                ' This lookup only feeds the security log; a missing user does not stop the
                ' request.
                Dim us = DrataVia.AccessManagement.UserManager.GetUser(userId.ToString(), False)
                If us IsNot Nothing Then
                    Events.RaiseSecurity("Lorvavex.StartRequest", us.FullName, "Start Request Access Granted")
                End If

            End If

            '2. Create passed item (by calling API GenerateItem point)
            MyManager = New Manager(userId, InterfaceType.API)

            ' No entry point is passed, so the Manager queues the item at the process's initial
            ' step view. newItemId is set here so the Catch can delete the item if a later step
            ' throws.
            newItemId = CreateItem(userId, processTargetId).Item.Id

            '2a. Attach file information to item
            If Not String.IsNullOrWhiteSpace(startParams.AttachmentAlias) Then

                ' The provider is checked before any attachment work, and the item created just
                ' above is removed so that a rejected request leaves nothing behind.
                If Not LorvavexAttachmentService.ContainsProvider(startParams.AttachmentProvider) Then
                    DeleteItem(newItemId)
                    Return New LorvavexItemStartResult(404, "Attachment import provider not found!", 0)
                End If

                'check if the attachment alias and param data matches provider requirements
                If Not CheckAttachmentProvider(newItemId, processTargetId, startParams.AttachmentProvider, startParams.AttachmentAlias) Then
                    Events.Raise(Monitoring.EventTypes.Alert, "LORVAVEX API StartRequest", $"Item {newItemId} deleted due to invalid provider name!")
                    DeleteItem(newItemId)
                    Return New LorvavexItemStartResult(400, "Attachment provider cannot be created!", 0)
                End If

                'import file, saving a draft item with attachment
                AddAttachment(newItemId, processTargetId, startParams.AttachmentProvider, startParams.AttachmentAlias, startParams.ParamData)

            End If

            ' The handler must be attached before ExecWorkflow, which raises
            ' ProcessamentoFinalizado synchronously when its queue ends.
            AddHandler MyManager.ProcessamentoFinalizado, AddressOf ManagerProcessamentoFinalizado
            MyManager.ExecWorkflow()

            ' Runs after the main execution, so ReturnStatus ends up describing the last chained
            ' step that ran, if any.
            CheckChainedActions(userId)

            'Check execution status
            Select Case ReturnStatus

                ' OK means no interface or process error was counted in the last summary.
                Case "OK"

                    retVal = New LorvavexItemStartResult(200, "Item created successfully!", newItemId)

                Case "INTERFACEERROR"

                    DeleteItem(newItemId)
                    retVal = New LorvavexItemStartResult(500, "The process execution needs interface interaction, cannot run as a service!", newItemId)

                Case Else

                    DeleteItem(newItemId)
                    retVal = New LorvavexItemStartResult(500, "The process execution resulted an error condition. Check the application log.", newItemId)

            End Select


        Catch ex As Exception

            ' If CreateItem itself threw, newItemId is still 0 and nothing is deleted.
            Events.Raise(Monitoring.EventTypes.Exception, "LORVAVEX API StartRequest", ex.ToString)
            If newItemId <> 0 Then
                Events.Raise(Monitoring.EventTypes.Alert, "LORVAVEX API StartRequest", $"Item {newItemId} deleted due to creation error!")
                DeleteItem(newItemId)
            End If
            Return New LorvavexItemStartResult(500, "Error on request processing!", 0)

        End Try

        Return retVal

    End Function

    ''' <summary>
    ''' Unlike the public overload, this one may work on an existing workflow item. It deletes only
    ''' items it created itself.
    ''' </summary>
    Friend Function StartRequest(userInfo As DrataVia.Objects.Interfaces.IUserInfo, processId As Integer, execParams As LorvavexItemExec) As LorvavexItemStartResult

        Dim retVal As LorvavexItemStartResult
        Dim newItemId As Integer = 0
        Dim isNewItem As Boolean = False

        Try

            '3. Select the startup start entry point (from parameter or hardcoded) OR control the sequence to restart execution
            MyManager = New Manager(userInfo.Id, InterfaceType.API)
            ' Evaluated before GetItemId, because GetItemId can add a new unfinished process entry
            ' that the same lookup would then count as an active item.
            isNewItem = Me.IsNewItem(processId, execParams)

            '1. Get item id of item to start execution
            newItemId = GetItemId(userInfo, processId, execParams)

            ' -999 is the Skip sentinel from GetItemId. It means an active item exists and the
            ' start type asks neither for a restart nor for re-entry, and it is reported as 200.
            If newItemId = -999 Then
                Return New LorvavexItemStartResult(200, "Creation skipped, item already exists on process!", newItemId)
            End If
            ' newItemId is a workflow item id. For example, ItemWorkflowId 0 that produces new
            ' item 57 stays new. ItemWorkflowId 40 that receives a new process entry returns 40,
            ' so it counts as existing and is never deleted.
            isNewItem = isNewItem AndAlso newItemId <> execParams.ItemWorkflowId

            '2. Attach file information to item
            If Not String.IsNullOrWhiteSpace(execParams.AttachmentAlias) Then

                If Not LorvavexAttachmentService.ContainsProvider(execParams.AttachmentProvider) Then
                    If isNewItem Then DeleteItem(newItemId)
                    Return New LorvavexItemStartResult(400, "Attachment import provider not found!", 0)
                End If

                'check if the attachment alias and param data matches provider requirements
                If Not CheckAttachmentProvider(newItemId, processId, execParams.AttachmentProvider, execParams.AttachmentAlias) Then
                    Events.Raise(Monitoring.EventTypes.Alert, "LORVAVEX API StartRequest", $"Item {newItemId} deleted due to invalid provider name!")
                    If isNewItem Then DeleteItem(newItemId)
                    Return New LorvavexItemStartResult(400, "Attachment provider cannot be created!", 0)
                End If

                'import file, saving a draft item with attachment
                AddAttachment(newItemId, processId, execParams.AttachmentProvider, execParams.AttachmentAlias, execParams.ParamData)

            End If

            '3. Start processing the item by adding it to manager or restarting it
            AddHandler MyManager.ProcessamentoFinalizado, AddressOf ManagerProcessamentoFinalizado
            MyManager.ExecWorkflow()

            CheckChainedActions(userInfo.Id)

            'Check execution status
            Select Case ReturnStatus

                Case "OK"

                    Return New LorvavexItemStartResult(200, "Item created successfully!", newItemId)

                Case "INTERFACEERROR"

                    If isNewItem Then DeleteItem(newItemId)
                    Return New LorvavexItemStartResult(500, "The process execution needs interface interaction, cannot run as a service!", newItemId)

                Case Else

                    If isNewItem Then DeleteItem(newItemId)
                    Return New LorvavexItemStartResult(500, "The process execution resulted an error condition. Check the application log.", newItemId)

            End Select


        Catch ex As Exception

            Events.Raise(Monitoring.EventTypes.Exception, "LORVAVEX API StartRequest", ex.ToString)
            If newItemId <> 0 Then
                Events.Raise(Monitoring.EventTypes.Alert, "LORVAVEX API StartRequest", $"Item {newItemId} deleted due to creation error!")
                ' The alert is raised whenever an id exists, but only an item created by this
                ' request is actually deleted.
                If isNewItem Then DeleteItem(newItemId)
            End If
            Return New LorvavexItemStartResult(500, "Error on request processing!", 0)

        End Try

        Return retVal

    End Function

    ''' <summary>
    ''' Repeats GetItemId's search for the first unfinished process entry. ItemWorkflowId 0 always
    ''' yields NovoItem.
    ''' </summary>
    Private Function IsNewItem(processId As Integer, execParams As LorvavexItemExec) As Boolean

        Dim itemProcesso As IWItemProcesso = Nothing

        'COMPLEMENTO: VERIFICAR SE A EXECUÇÃO VAI RESULTAR EM UM NOVO ITEM (que sempre é o caso, exceto para o restart)
        If execParams.ItemWorkflowId <> 0 Then

            Dim itensProcesso = Services.ItemProcesso.List(execParams.ItemWorkflowId, processId)

            If itensProcesso IsNot Nothing AndAlso itensProcesso.Any Then

                ' Only unfinished entries count as active. A workflow item whose entries in this
                ' process are all finished is treated as having no active item.
                itemProcesso = itensProcesso.Where(Function(i) Not i.Finalizado).Select(Function(i) i).FirstOrDefault

            End If

        End If

        Return GetStartType(execParams, itemProcesso IsNot Nothing) = TipoExecucao.NovoItem

    End Function

    ''' <summary>
    ''' Requires MyManager to exist already. Returns the workflow item id to run (new, or the active
    ''' one queued on the manager), -999 for Skip, or 0 when no item results.
    ''' </summary>
    Private Function GetItemId(userInfo As DrataVia.Objects.Interfaces.IUserInfo, processId As Integer, execParams As LorvavexItemExec) As Integer

        Dim itemProcesso As IWItemProcesso = Nothing
        Dim execType As TipoExecucao

        'CHECK IF A NEW ITEM OR AN EXISTING ITEM MUST BE EXECUTED
        If execParams.ItemWorkflowId <> 0 Then

            Dim itensProcesso = Services.ItemProcesso.List(execParams.ItemWorkflowId, processId)

            If itensProcesso IsNot Nothing AndAlso itensProcesso.Any Then

                itemProcesso = itensProcesso.Where(Function(i) Not i.Finalizado).Select(Function(i) i).FirstOrDefault

            End If

        End If

        'CHECK IF THE ITEM EXECUTION TYPE: NEW, RESTART OR IGNORE
        execType = GetStartType(execParams, itemProcesso IsNot Nothing)

        ' Resolved before the start type is acted on, so an unknown non-blank identifier throws
        ' even for Skip.
        Dim pontoEntrada As Objects.PontoEntrada = GetEntryPoint(processId, execParams.EntryPointIdentifier)

        '4. Initiate processing
        'O PONTO DE ENTRADA NÃO PODE SER O INICIO ON MACHINE. O ON MACHINE DEVE SER ACIONADO PELA ROTINA ADDITEM DO MANAGER.
        Select Case execType

            Case TipoExecucao.NovoItem

                If pontoEntrada Is Nothing Then
                    ' Without an entry point, CreateItem queues the item at the initial step.
                    itemProcesso = CreateItem(userInfo.Id, processId, execParams.ItemWorkflowId)
                Else
                    itemProcesso = CreateItem(userInfo.Id, processId, execParams.ItemWorkflowId, 1, pontoEntrada.Id)
                End If

            Case TipoExecucao.Restart

                ' Restart removes the active entry's step items before queueing it again through
                ' the entry point.
                Dim etapas = Domain.EtapaItem.List(itemProcesso.Id, -1, False, 0, False)

                For Each etapa In etapas
                    Domain.EtapaItem.Delete(etapa.Id)
                Next

                MyManager.AddItem(CType(itemProcesso, Objects.ItemProcesso), pontoEntrada.Id, 0, New Objects.EtapaItem())
                MyManager.WriteHistoryMessage(MngGlossary.GetText("apirestart"))

            Case TipoExecucao.Ignore

                ' Ignore keeps the existing step items and queues the entry again through the
                ' entry point.
                MyManager.AddItem(CType(itemProcesso, Objects.ItemProcesso), pontoEntrada.Id, 0, New Objects.EtapaItem())

            Case TipoExecucao.Skip

                ' The sentinel is returned before the final check, so the caller can tell it apart
                ' from 0.
                Return -999

        End Select

        'Ponto de passagem para retorno valido
        If itemProcesso IsNot Nothing Then
            Return itemProcesso.Item.Id
        Else
            Return 0
        End If

    End Function

    ''' <summary>
    ''' A blank identifier means no entry point. A numeric identifier is looked up directly as an
    ''' id. Any other text is matched case-insensitively against the process's entry points, first
    ''' by Identifier and then by Nome.
    ''' </summary>
    Private Function GetEntryPoint(processid As Integer, identifier As String) As Objects.PontoEntrada

        If String.IsNullOrWhiteSpace(identifier) Then Return Nothing

        Dim entrypoint As Objects.PontoEntrada = Nothing

        'CHAMADA DIRETA PELO ID
        If IsNumeric(identifier) Then

            entrypoint = Domain.PontoEntrada.GetInfo(CInt(identifier))

        Else

            'CHAMADA PELO NOME
            Dim pontos = Domain.PontoEntrada.List(processid, 0)
            entrypoint = pontos.Where(Function(p) p.Identifier.Equals(identifier, StringComparison.InvariantCultureIgnoreCase)).Select(Function(p) p).FirstOrDefault

            If entrypoint Is Nothing Then
                entrypoint = pontos.Where(Function(p) p.Nome.Equals(identifier, StringComparison.InvariantCultureIgnoreCase)).Select(Function(p) p).FirstOrDefault
            End If

        End If

        'THROW ERROR IF THE ENTRY POINT IS NOT FOUND
        If entrypoint Is Nothing Then
            ' Nothing is therefore returned only for a blank identifier.
            Throw New Exception($"ENTRY POINT {identifier} CANNOT BE FOUND ON PROCESS {processid}")
        End If

        Return entrypoint

    End Function

    ''' <summary>
    ''' Values are cast straight from the request's StartType, so their order is part of the API: 0
    ''' Indefinido, 1 NovoItem, 2 Restart, 3 Ignore, 4 Skip.
    ''' </summary>
    Public Enum TipoExecucao
        Indefinido
        NovoItem
        Restart
        Ignore
        Skip 'JA EXISTE UM ITEM ATIVO NO FLUXO. SOMENTE ACIONADO QUANDO NÃO EMITE MENSAGEM DE ERRO NO FLUXO
    End Enum

    ''' <summary>
    ''' Without an active item every request gives NovoItem. With one, NovoItem and Restart become
    ''' Restart, Ignore survives only when an entry point identifier is given, and everything else
    ''' becomes Skip. For example, StartType 3 gives Skip without an identifier and Ignore with one,
    ''' and StartType 0 gives Skip.
    ''' </summary>
    Private Function GetStartType(execParams As ViewModels.LorvavexItemExec, hasActiveItem As Boolean) As TipoExecucao

        Dim execType As TipoExecucao = TipoExecucao.Indefinido

        If execParams.StartType > 0 And execType < 5 Then
            execType = CType(execParams.StartType, TipoExecucao)
        End If

        If hasActiveItem Then

            'RESTART ITEM: START TYPE=2 E POINT PREENCHIDO
            '   -TRATA O RESTART
            'IGNORA: START TYPE=3 E POINT=NOME
            ' -TRATA A CRIAÇÃO DE NOVA ETAPA

            If String.IsNullOrWhiteSpace(execParams.EntryPointIdentifier) Then

                Select Case execType

                    Case TipoExecucao.NovoItem, TipoExecucao.Restart
                        Return TipoExecucao.Restart

                    Case Else
                        Return TipoExecucao.Skip

                End Select

            Else

                Select Case execType

                    Case TipoExecucao.NovoItem, TipoExecucao.Restart

                        Return TipoExecucao.Restart

                    Case TipoExecucao.Ignore

                        Return TipoExecucao.Ignore

                    Case Else

                        Return TipoExecucao.Skip

                End Select


            End If

        Else

            Return TipoExecucao.NovoItem

        End If

    End Function

    ''' <summary>
    ''' Example: chained ids 12, 15 and 18. Ids 15 and 18 are stored and 12 is run. The recursive
    ''' call then takes 15 from the store, unless the new run itself chains, and the next call takes
    ''' 18.
    ''' </summary>
    Private Sub CheckChainedActions(userId As Integer)

        Dim nextStep As Objects.EtapaItem = Nothing

        If MyManager.LastExecItem IsNot Nothing AndAlso
           MyManager.LastExecItem.ExecParams IsNot Nothing AndAlso
           MyManager.LastExecItem.ExecParams.ChainedStepItemIds IsNot Nothing AndAlso
           MyManager.LastExecItem.ExecParams.ChainedStepItemIds.Count > 0 Then

            ' Only the ids after the first are stored, because the first one is run right away.
            If MyManager.LastExecItem.ExecParams.ChainedStepItemIds.Count > 1 Then
                _chainedIds.AddRange(MyManager.LastExecItem.ExecParams.ChainedStepItemIds.Skip(1))
            End If

            nextStep = ItemProcesso.EtapaItem.GetInfo(MyManager.LastExecItem.ExecParams.ChainedStepItemIds(0), Nothing)

        ElseIf _chainedIds.Count > 0 Then

            nextStep = ItemProcesso.EtapaItem.GetInfo(_chainedIds(0), Nothing)
            _chainedIds.RemoveAt(0)

        End If

        If nextStep IsNot Nothing Then

            Dim decisions = Processo.Configuration.Decisao.List(nextStep.EtapaId)
            ' A step runs only when its step has exactly one decision, which becomes the decision
            ' taken. Otherwise the chain stops, and any ids left in _chainedIds remain for a later
            ' call.
            If decisions IsNot Nothing AndAlso decisions.Count = 1 Then

                ' A fresh manager is needed because a queued manager keeps its first item as the
                ' current one.
                MyManager = New Manager(userId, InterfaceType.API)
                MyManager.AddItem(nextStep.Id, decisions.First.Id)
                AddHandler MyManager.ProcessamentoFinalizado, AddressOf ManagerProcessamentoFinalizado
                MyManager.ExecWorkflow()

                ' Recursion ends when no stored id is left or a step does not qualify to run.
                CheckChainedActions(userId)

            End If

        End If

    End Sub

    ''' <summary>
    ''' Turns the serialized summary from FinalizaProcessamento back into counts.
    ''' </summary>
    Private Sub ManagerProcessamentoFinalizado(ByVal ReturnMessage As String)

        Dim RetorProcessamento As RetornoProcessamento = CType(Library.Objects.GetObjectFromString(GetType(RetornoProcessamento), ReturnMessage), RetornoProcessamento)

        ' Interface errors are checked first, so a summary with one of each reports
        ' INTERFACEERROR.
        If RetorProcessamento.InterfaceErrorItemCount = 1 Then
            ReturnStatus = "INTERFACEERROR"
        ElseIf RetorProcessamento.ErrorItemCount = 1 Then
            ReturnStatus = "PROCESSERROR"
        Else
            ReturnStatus = "OK"
        End If

    End Sub

    ''' <summary>
    ''' When a login and password are given, only the membership check is tried, and a failure there
    ''' returns 0 without trying the key. Otherwise a configured client key lets the caller act as
    ''' an approved user chosen by UserId, then Login, then WinLogon, and the first match wins.
    ''' </summary>
    Private Function LorvavexAuthenticate(startParams As ViewModels.LorvavexItemStart) As Integer

        'Authenticate users
        If Not String.IsNullOrWhiteSpace(startParams.Login) AndAlso Not String.IsNullOrWhiteSpace(startParams.UserPWD) Then

            ' With the setting on, which is its default, the password arrives encrypted and is
            ' decrypted in place in startParams.
            If Library.Settings.GetSetting("Lorvavex.API.UseEncryptedPWD", True) Then
                startParams.UserPWD = Library.Encryption.Decrypt(startParams.UserPWD)
            End If

            ' The login is normalized in place before validation and lookup.
            startParams.Login = Library.User.ParseNumericLogin(startParams.Login)

            If Web.Security.Membership.ValidateUser(startParams.Login, startParams.UserPWD) Then

                Dim user = DrataVia.AccessManagement.UserManager.FindUser("Login", startParams.Login)

                If user IsNot Nothing AndAlso user.IsApproved Then
                    Return user.Id
                End If

            End If

            Return 0

        End If

        'Authenticate clients
        If Not String.IsNullOrWhiteSpace(startParams.LorvavexKey) Then

            Dim serviceKeys As String = Library.Settings.GetSetting("Lorvavex.API.AuthKeys", "")
            Dim authKeys As New List(Of String)

            ' The setting holds keys separated by semicolons. A value without a separator is used
            ' whole.
            If serviceKeys.Contains(";") Then
                authKeys.AddRange(serviceKeys.Split(";"c))
            Else
                authKeys.Add(serviceKeys)
            End If

            ' List.Contains compares whole strings exactly and case-sensitively.
            If authKeys.Contains(startParams.LorvavexKey) Then

                If startParams.UserId <> 0 Then
                    Dim user = DrataVia.AccessManagement.UserManager.GetUser(startParams.UserId.ToString, False)
                    If user IsNot Nothing AndAlso user.IsApproved Then Return user.Id
                End If

                If Not String.IsNullOrWhiteSpace(startParams.Login) Then
                    Dim user = DrataVia.AccessManagement.UserManager.FindUser("Login", startParams.Login)
                    If user IsNot Nothing AndAlso user.IsApproved Then Return user.Id
                End If

                If Not String.IsNullOrWhiteSpace(startParams.WinLogon) Then
                    Dim user = DrataVia.AccessManagement.UserManager.FindUser("WinLogon", startParams.WinLogon)
                    If user IsNot Nothing AndAlso user.IsApproved Then Return user.Id
                End If

            End If

        End If

        Return 0

    End Function

    ''' <summary>
    ''' Resolution order: numeric ProcessId, then ProcessIdentifier as a GUID, then as a
    ''' case-insensitive process name. An inactive or duplicated match throws instead of returning
    ''' 0.
    ''' </summary>
    Private Function GetProcessId(startParams As ViewModels.LorvavexItemStart) As Integer

        '1. If the API introduces processid, use it to create an item in the process
        If startParams.ProcessId <> 0 Then

            Dim process = Processo.GetInfo(startParams.ProcessId)

            ' An inactive process throws rather than returning 0, so the caller reports 500
            ' instead of 404.
            If Not process.Ativo Then
                Throw New Exception($"The process {startParams.ProcessId} is not activated!")
            End If

            Return process.Id

        End If

        'Returns here if the value is nothing and the ID was returned otherwise
        If String.IsNullOrWhiteSpace(startParams.ProcessIdentifier) Then Return 0

        'GUID Support - 24.08.2018
        Dim proc As Objects.Processo = Processo.GetInfobyGuid(startParams.ProcessIdentifier)

        If proc IsNot Nothing AndAlso proc.Id > 0 Then
            If proc.Ativo Then
                Return proc.Id
            Else
                Throw New Exception($"The process {startParams.ProcessIdentifier} is not activated!")
            End If
        End If
        'EndOf GUID Support

        'Find the numeric ID using the process name, since we don't have another ID.
        Dim processList = Processo.List(0, True)
        Dim targetProcess = processList.Where(Function(p) p.Nome.Equals(startParams.ProcessIdentifier, StringComparison.InvariantCultureIgnoreCase)).Select(Function(p) p)

        ' One name match returns its id, more than one throws, and none falls through to 0.
        If targetProcess IsNot Nothing AndAlso targetProcess.Any AndAlso targetProcess.Count = 1 Then
            Return targetProcess.First.Id
        ElseIf targetProcess IsNot Nothing AndAlso targetProcess.Any AndAlso targetProcess.Count > 1 Then
            Throw New Exception($"The process {startParams.ProcessIdentifier} is not unique!")
        End If

        Return 0

    End Function

    ''' <summary>
    ''' With an entry point and no workflow item, a new item is generated and queued at the entry
    ''' point. With both, this process is added to the existing workflow item at the entry point.
    ''' Without an entry point, the manager creates the item at the initial step. The result is read
    ''' from the manager's current item, which is the first item queued.
    ''' </summary>
    Private Function CreateItem(userId As Integer, processId As Integer, Optional itemWorkflowId As Integer = 0, Optional locationId As Integer = 1, Optional entrypointId As Integer = 0) As IWItemProcesso

        If entrypointId <> 0 Then

            If itemWorkflowId = 0 Then

                ' Any nonzero Resultado counts as failure here, while Manager.CreateItem throws
                ' only for the codes it lists.
                Dim resultado = Domain.Engine.ControleItem.GeraItemProcesso(userId, processId, locationId, 1, 0, "", 0, "", "", "", "")

                If resultado.Resultado <> 0 Then
                    Throw New Exception("The new item cannot be created")
                End If

                ' The history message is written after queueing, because WriteHistoryMessage needs
                ' a current item.
                MyManager.AddItem(ItemProcessoAtivo.GetInfo(resultado.ItemProcessoId, Nothing), entrypointId)
                MyManager.WriteHistoryMessage(MngGlossary.GetText("apisenttoentry"))

            Else

                MyManager.CreateItemProcess(itemWorkflowId, processId, locationId, userId, entrypointId, 0)
                MyManager.WriteHistoryMessage(MngGlossary.GetText("apisenttoentry"))

            End If

        Else

            MyManager.CreateItem(userId, processId, locationId, 1, "", 0, "")

        End If

        ' Guards every path, including a manager whose queue stayed empty.
        If MyManager.CurrentItem Is Nothing OrElse MyManager.CurrentItem.ExecParams.ItemInfo.ItemProcesso.Item.Id = 0 Then
            Throw New Exception("ITEM CANNOT BE CREATED")
        End If

        Return MyManager.CurrentItem.ExecParams.ItemInfo.ItemProcesso

    End Function

    ''' <summary>
    ''' Deletes the whole workflow item, which is why only request-created items are passed here.
    ''' </summary>
    Private Sub DeleteItem(itemId As Integer)

        ItemWorkflow.Delete(itemId)

    End Sub

    ''' <summary>
    ''' Called after ContainsProvider and before AddAttachment, so a provider that rejects the alias
    ''' stops the request before any import.
    ''' </summary>
    Private Function CheckAttachmentProvider(itemId As Integer, processId As Integer, attProviderName As String, attAlias As String) As Boolean

        Return LorvavexAttachmentService.CanAddAttachment(attProviderName, itemId, processId, attAlias)

    End Function

    ''' <summary>
    ''' Imports through the named provider with the request's parameter data, attaching the file to
    ''' the item in this process.
    ''' </summary>
    Private Sub AddAttachment(itemId As Integer, processId As Integer, providerName As String, aliasIdentifier As String, paramData As IEnumerable(Of ParamDetail))

        LorvavexAttachmentService.AddAttachment(providerName, itemId, processId, aliasIdentifier, paramData)

    End Sub


End Class
