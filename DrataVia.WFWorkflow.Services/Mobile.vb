' Mobile workflow service: logs users in with forms authentication, lists their work items, and
' drives step execution through MobileManager. A request normally starts in GetItem, CreateItem or
' ExecuteWorkflow. Each builds a MobileItemExecDetail with GetReturnObject or
' GetItemProcessDetail, or with GetFinishProcessResult when the manager does not return OK.
' Decision steps are marked by a fixed identifier string: GetItemProcessDetail sends it to the
' client, and ExecuteWorkflow routes it back to ExecuteDecisionReturn. Any other identifier names
' a mobile module that ExecuteActivityReturn processes. Failed logins and step classification are
' kept in the shared cache between requests.
Imports System.Web.Security
Imports System.Web
Imports HtmlAgilityPack
Imports DrataVia.WFWorkflow.Objects.Constantes
Imports DrataVia.WFWorkflow.Objects.ViewModels
Imports DrataVia.WFWorkflow.Objects.Execucao
Imports DrataVia.WFWorkflow.Objects.Interfaces
Imports DrataVia.WFWorkflow.Objects.AreaDeTrabalho
Imports System.Net
Imports System.Data
Imports Newtonsoft.Json.Linq
Imports DrataVia.Monitoring
Imports DrataVia.AccessManagement.AdvancedManagement
Imports DrataVia.WFWorkflow.Domain
Imports DrataVia.WFWorkflow.Domain.Processo
Imports DrataVia.WFWorkflow.Domain.ItemProcesso
Imports DrataVia.WFWorkflow.Domain.Engine
Imports DrataVia.Library
Imports DrataVia.Objects.Interfaces
Imports DrataVia.WFWorkflow.Objects

Public Class Mobile

#Region "Authenticate"

    ''' <summary>
    ''' Returns a forms authentication cookie on success, or Nothing on failure. Failed attempts are
    ''' throttled per user name through a cache counter that doubles up to 8 seconds and is cleared
    ''' on the next success.
    ''' </summary>
    Public Shared Function [Authenticate](userName As String, password As String, Optional persistAuthentication As Boolean = False) As System.Web.HttpCookie

        ' With numeric login enabled, a purely numeric name is wrapped in brackets before
        ' validation, so "12345" is checked as "[12345]". The throttle key below uses the wrapped
        ' name too.
        If DrataVia.Library.Settings.GetSetting(Of Boolean)("WFFramework.EnableNumericLogin", False) AndAlso IsNumeric(userName) Then
            userName = String.Format("[{0}]", userName)
        End If


        Dim result As System.Web.HttpCookie

        ' The cache key includes the user name, so each login name has its own delay regardless of
        ' who sends the request.
        Dim _loginRetryControl As String = "WFLogin.Fail." & userName
        Dim currentUser As System.Web.HttpCookie = Nothing

        If Not System.Web.Security.Membership.ValidateUser(userName, password) Then

            Dim wait As Integer
            ' With no cache entry this is a first failure and the wait starts at 1.
            If CacheManagement.GetFromCache(_loginRetryControl) IsNot Nothing Then
                wait = CType(DrataVia.Library.CacheManagement.GetFromCache(_loginRetryControl), Integer)
            Else
                wait = 1
            End If

            ' The failing request itself is held before returning. Starting from no entry,
            ' successive failures sleep 1, 2, 4 and 8 seconds, and then 8 seconds on every later
            ' failure. The stored value never exceeds 8.
            Threading.Thread.Sleep(1000 * Math.Min(wait, 8))
            wait = Math.Min(wait * 2, 8)
            DrataVia.Library.CacheManagement.SaveToCache(_loginRetryControl, wait)

            result = Nothing
        Else
            ' A valid login removes the counter, so the next failure waits only 1 second again.
            DrataVia.Library.CacheManagement.RemoveFromCache(_loginRetryControl)

            currentUser = SetAuthCookie(userName, persistAuthentication)

            result = currentUser

        End If


        Return result

    End Function


    ''' <summary>
    ''' Builds the auth cookie and optionally binds it to the session and client address.
    ''' Persistence is applied only through the cookie expiry, not through the ticket, which is
    ''' always issued as non-persistent.
    ''' </summary>
    Private Shared Function SetAuthCookie(userLogin As String, persistAuthentication As Boolean) As System.Web.HttpCookie
        Dim cookie As System.Web.HttpCookie = FormsAuthentication.GetAuthCookie(userLogin, False)

        ' With the whitelist setting on, the ticket's user data is replaced with the encrypted
        ' "SessionID_RemoteAddress" pair. This needs HttpContext.Current and its Session to be
        ' available; otherwise the SessionID read fails.
        If DrataVia.Library.Settings.GetSetting(Of Boolean)("WFFramework.Security.UseWhitelist", False) Then
            Dim ticket As FormsAuthenticationTicket = FormsAuthentication.Decrypt(cookie.Value)

            Dim requestSignature As String = HttpContext.Current.Session.SessionID & "_" & HttpContext.Current.Request.ServerVariables("REMOTE_ADDR")
            ' A new ticket is built because the ticket's user data is read-only. Version, name,
            ' dates and persistence are copied unchanged.
            Dim signedCookie As FormsAuthenticationTicket = New FormsAuthenticationTicket(ticket.Version, ticket.Name, ticket.IssueDate, ticket.Expiration, ticket.IsPersistent, DrataVia.Library.Encryption.Encrypt(requestSignature, True))

            cookie.Value = FormsAuthentication.Encrypt(signedCookie)
        End If

        If persistAuthentication Then
            ' A persistent login keeps the cookie for one year from now, regardless of the ticket
            ' expiration.
            cookie.Expires = Now().AddYears(1)
        End If

        Return cookie
    End Function

    Public Shared Function ClearHtml(msg As String) As String
        Return msg
    End Function

#End Region 'Authenticate


#Region "Inbox"

    ''' <summary>
    ''' Maps each work area entry of the given list type to a MobileInboxItem. The mobile config is
    ''' read once and reused for every row. Select is deferred, so the per-row lookups and template
    ''' resolution run only when the caller enumerates the result.
    ''' </summary>
    Private Shared Function ListItems(mode As ListType, userId As Integer, Optional processoId As Integer = 0, Optional addFinished As Boolean = False) As IEnumerable(Of MobileInboxItem)
        Dim cfg = WFWorkflow.Domain.MobileConfig.GetConfig()

        ' SortInfo and Info come from config templates resolved against each item's step item and
        ' item process. SortInfo passes checkdate True, so a value that resolves to a date is
        ' returned as a UTC ISO 8601 string.
        Return Domain.Listagens.WorkArea.List(New ListParameters With {.ListType = mode, .AddFinished = addFinished, .CurrentUser = userId, .ProcessId = processoId}).Select(
            Function(i) New MobileInboxItem With {.UserId = i.OwnerId,
                                                  .ProcessId = i.IdProcesso,
                                                  .ProcessName = i.NomeProcesso,
                                                  .ItemProcessId = i.ItemProcessoId,
                                                  .ItemWorkflowId = i.ItemWorkflowId,
                                                  .ItemName = i.NomeItem,
                                                  .Status = i.ItemStatus,
                                                  .StepId = i.EtapaId,
                                                  .StepItemId = i.EtapaItemId,
                                                  .StepName = i.NomeEtapa,
                                                  .StepSLA = i.SLAEtapa,
                                                  .StepDeadline = i.DeadlineEtapa,
                                                  .ItemSLA = i.SLAProcesso,
                                                  .ItemDeadline = i.DeadlineProcesso,
                                                  .AssignedTo = i.Responsavel,
                                                  .SortInfo = TrataParametros(cfg.InboxSortInfo, i.EtapaItemId, i.ItemProcessoId, True),
                                                  .Info = TrataParametros(cfg.DetailsInfo, i.EtapaItemId, i.ItemProcessoId, False),
                                                  .StepInfo = Tools.TrataCamposDinamicos(i.ApelidoEtapa, i.EtapaItemId, i.ItemProcessoId)
                                                  })
    End Function

    ''' <summary>
    ''' Inbox entries for the user, optionally restricted to one process. A processoId of 0 is
    ''' passed through as the default.
    ''' </summary>
    Public Shared Function ListInbox(userId As Integer, Optional processoId As Integer = 0) As IEnumerable(Of MobileInboxItem)
        Return ListItems(ListType.Inbox, userId, processoId, False)
    End Function


    Friend Shared Function ListMyItems(userId As Integer, Optional processoId As Integer = 0, Optional finished As Boolean = False) As IEnumerable(Of MobileInboxItem)
        Return ListItems(ListType.MyItems, userId, processoId, False)
    End Function


    ''' <summary>
    ''' Items the user observes, listed with ListType.Observers.
    ''' </summary>
    Friend Shared Function ListFollowingItems(userId As Integer, Optional processoId As Integer = 0) As IEnumerable(Of MobileInboxItem)
        Return ListItems(ListType.Observers, userId, processoId, False)
    End Function

    ''' <summary>
    ''' Resolves dynamic field placeholders in a template for one item and step item. A null or
    ''' blank template is returned as is, except that null becomes an empty string.
    ''' </summary>
    Private Shared Function TrataParametros(texto As String, etapaItemId As Integer, itemProcessoId As Integer, Optional checkdate As Boolean = False) As String
        Dim result As String = texto

        Try
            If Not String.IsNullOrWhiteSpace(texto) Then

                ' Loads the item process and its step item on each call, so resolving several
                ' templates per row repeats these lookups.
                Dim item As IWItemProcesso = ItemProcesso.GetInfo(itemProcessoId)
                Dim parametros As New ItemParametro With {.EtapaItem = ItemProcesso.EtapaItem.GetInfo(etapaItemId), .ItemProcesso = item}
                result = Tools.TrataCamposDinamicos(texto, parametros)

                ' In date mode, a result that parses as a date is converted to UTC and formatted
                ' with "o". For example, a local date becomes "yyyy-MM-ddTHH:mm:ss.fffffffZ",
                ' which also sorts correctly as text.
                If checkdate AndAlso Not String.IsNullOrWhiteSpace(result) AndAlso IsDate(result) Then
                    Dim oData As Date = CDate(result)
                    oData = oData.ToUniversalTime()
                    result = oData.ToString("o")
                End If

            End If

        Catch ex As Exception
            ' Errors are logged and not rethrown. The caller then gets the text as it stood before
            ' the failing step, usually the raw template.
            Events.Raise(EventTypes.Critical, "LorvavexServicesController.TrataParametros", ex.ToString, EventCodes.General)
        End Try

        Return If(result, String.Empty)

    End Function


#End Region 'Inbox


#Region "Item Detail"

    ''' <summary>
    ''' Thrown by GetReturnObject when the step item or workflow item does not exist. GetItem,
    ''' GetItemProcessDetail and ExecuteWorkflow let it propagate to their callers.
    ''' </summary>
    Public Class ItemNotFoundException
        Inherits Exception

        Public Sub New(message As String)
            MyBase.New(message)
        End Sub

        Public Sub New(message As String, inner As Exception)
            MyBase.New(message, inner)
        End Sub
    End Class


    ''' <summary>
    ''' Returns Nothing unless both ids are positive. For a step that CheckExecStep marks as
    ''' executable, the workflow runs immediately. Otherwise the detail is returned with the
    ''' decision identifier, so the client can choose a decision.
    ''' </summary>
    Public Shared Function GetItem(itemWorkflowId As Integer, stepItemId As Integer) As ViewModels.MobileItemExecDetail
        Dim result As MobileItemExecDetail = Nothing

        If itemWorkflowId > 0 AndAlso stepItemId > 0 Then
            Dim execStep As StartStepReturn = CheckExecStep(Processo.Configuration.Etapa.GetInfo(ItemProcesso.EtapaItem.GetInfo(stepItemId).EtapaId))

            If execStep.IsExecStep Then
                ' The manager is given the step item and, for an auto-executing step with a single
                ' decision, that decision's id. For the initial step the id is 0.
                Dim manager As New MobileManager(stepItemId, execStep.DecisionId)
                Dim itemParams As ItemParametro
                itemParams = manager.ExecWorkflow()
                If manager.ReturnStatus = MobileItemExecDetail.ExecuteStatus.OK Then
                    result = GetItemProcessDetail(itemWorkflowId, stepItemId, manager.ExecIdentifier, manager.ExecData, itemParams.AtividadeId)
                Else
                    ' A non-OK status, such as Fail or ScheduledWait, returns a reduced result
                    ' built from the manager's item parameters and message.
                    result = GetFinishProcessResult(itemParams, manager.ReturnStatus, manager.ReturnMessage)
                End If
            Else
                result = GetItemProcessDetail(itemWorkflowId, stepItemId, "b4aa1704-c8b5-46ae-8e70-ce00253ee023", Nothing, 0)

            End If
        End If

        Return result
    End Function


    ''' <summary>
    ''' Cached classification of a step. A structure is unboxed as a copy when read back from the
    ''' cache, so callers cannot change the cached value.
    ''' </summary>
    Private Structure StartStepReturn
        Public IsExecStep As Boolean
        Public DecisionId As Integer
    End Structure

    ''' <summary>
    ''' Decides whether opening a step should execute it at once, and caches the answer per process
    ''' and step. The answer is true for the process's initial step. It is also true for an
    ''' auto-exec step with exactly one decision, or for a step reached directly by an event from
    ''' the initial step that has exactly one decision.
    ''' </summary>
    Private Shared Function CheckExecStep(stepInfo As WFWorkflow.Objects.EtapaProcesso) As StartStepReturn
        Dim cacheItemName As String = $"ALVITIX.MOBILE.CHECKEXECSTEP.{stepInfo.ProcessoId}.{stepInfo.Id}"
        Dim result As StartStepReturn

        ' The cache is read a second time on the next line, so an entry that expires between the
        ' two reads makes CType receive Nothing.
        If CacheManagement.GetFromCache(cacheItemName) IsNot Nothing Then
            result = CType(CacheManagement.GetFromCache(cacheItemName), StartStepReturn)
        Else
            result.IsExecStep = False
            result.DecisionId = 0

            Try
                Dim process As WFWorkflow.Objects.Processo = Processo.GetInfo(stepInfo.ProcessoId)

                If process.EtaInicial = stepInfo.Id Then
                    result.IsExecStep = True
                Else
                    'Validar se a etapa tem um evento de auto execucao
                    Dim evento As IEnumerable(Of WFWorkflow.Objects.Evento)
                    Dim decision As IEnumerable(Of WFWorkflow.Objects.Decisao)

                    If stepInfo.AutoExec Then
                        decision = Processo.Configuration.Decisao.List(stepInfo.Id)
                        If decision.Count = 1 Then
                            result.DecisionId = decision.ElementAt(0).Id
                            result.IsExecStep = True
                            ' This Return and the one below still pass through Finally, so early
                            ' results are cached like all others.
                            Return result
                        End If
                    End If

                    ' Events are listed for the process's initial step, not for this step. Only a
                    ' direct link from the initial step to this one counts below.
                    evento = Processo.Configuration.Evento.List(stepInfo.ProcessoId, process.EtaInicial, ComponenteProcesso.Etapa)
                    If Not evento?.Any Then 'Processo Mal configurado. 
                        Return result
                    End If

                    ' A step reached this way with two or more decisions, or none, stays
                    ' non-executable with DecisionId 0.
                    If evento.Where(Function(e) e.SucessorTipo = ComponenteProcesso.Etapa AndAlso e.SucessorId = stepInfo.Id).Select(Function(e) e)?.Any Then
                        decision = Processo.Configuration.Decisao.List(stepInfo.Id)
                        If decision.Count = 1 Then
                            result.DecisionId = decision.ElementAt(0).Id
                            result.IsExecStep = True
                        End If
                    End If
                End If
            Finally
                ' Runs even when a lookup throws, so the default non-executable result is cached
                ' and the exception still propagates. Later calls then return that cached value.
                CacheManagement.SaveToCache(cacheItemName, result)
            End Try
        End If


        Return result
    End Function

    ''' <summary>
    ''' True only when a user is logged in and appears in the step item's user list. A step item
    ''' with no users, or one that is not found, gives False.
    ''' </summary>
    Friend Shared Function CanRunStep(stepItemId As Integer) As Boolean
        Dim currentUser As IUserInfo = UserInfoManager.CurrentUser
        Dim stepItem As WFWorkflow.Objects.EtapaItem = ItemProcesso.EtapaItem.GetInfo(stepItemId, True)
        Dim result As Boolean = False

        If currentUser IsNot Nothing Then
            If stepItem?.Users?.Any Then
                result = stepItem.Users.Where(Function(u) u.UserId = currentUser.Id).Any
            End If
        End If
        Return result
    End Function


    ''' <summary>
    ''' Builds the detail for a step item. For the decision identifier, it attaches the step's
    ''' decisions and resolved message; for any other identifier, it passes the module's exec data
    ''' through unchanged.
    ''' </summary>
    Public Shared Function GetItemProcessDetail(itemWorkflowId As Integer, stepItemId As Integer, execIdentifier As String, execData As Object, activityId As Integer) As MobileItemExecDetail
        Dim canExec As Boolean = CanRunStep(stepItemId)

        Dim result As MobileItemExecDetail = GetReturnObject(itemWorkflowId, stepItemId, activityId)

        result.ExecStatus = MobileItemExecDetail.ExecuteStatus.OK
        result.ExecIdentifier = execIdentifier
        result.ActivityId = activityId

        'Tratando decisao 
        If execIdentifier.Equals("b4aa1704-c8b5-46ae-8e70-ce00253ee023", StringComparison.InvariantCultureIgnoreCase) Then
            ' Decisions are listed by the step configuration id, not by step item, so every item
            ' on the same step sees the same set.
            Dim decision As IEnumerable(Of WFWorkflow.Objects.Decisao) = Domain.Decisao.List(result.StepId)

            If Not decision.Any Then
                Events.Raise(EventTypes.Critical, "Mobile Exec", $"Item decisions not found. Step: {result.StepName} [{result.StepId}] / Item:{result.ItemWorkflowId}.", EventCodes.Mobile)
                result.ExecStatus = MobileItemExecDetail.ExecuteStatus.Fail
            Else
                ' A single decision on an auto-exec step is executed immediately. The JSON {id:N}
                ' matches the shape ExecuteDecisionReturn expects, with N being that decision's
                ' id.
                If decision.Count = 1 AndAlso Domain.EtapaProcesso.GetInfo(result.StepId).AutoExec Then
                    ExecuteDecisionReturn(
                        New MobileExecInfo With {.ItemWorkflowId = result.ItemWorkflowId,
                                                 .StepItemId = result.StepItemId,
                                                 .ActivityId = activityId,
                                                 .ExecData = JObject.Parse($"{{id:{decision(0).Id}}}")
                                                 }, result)
                End If
            End If

            ' This also runs after an auto-executed decision, replacing the exec data that
            ' ExecuteDecisionReturn stored with the decision list.
            If decision IsNot Nothing AndAlso decision.Count > 0 Then
                Dim defaultMsg As String = GetFullDecisionMessage(stepItemId, decision.First.Etapa.Mensagem)
                ' The canExec filter is the same for every row. A user who cannot run the step
                ' gets an empty Decisions list but still receives the message.
                result.ExecData = New With {.Message = defaultMsg, .Decisions = decision.Where(Function(r) canExec).OrderBy(Function(d) d.Ordem).Select(Function(d) New DecisionInfo With {.Id = d.Id, .Name = d.Nome})}
            End If

            If result IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(result.Message) Then
                ' Placeholders in the step message are resolved without date conversion.
                result.Message = TrataParametros(result.Message, result.StepItemId, result.ItemProcessId)
            End If

        Else
            result.ExecData = execData
        End If

        Return result
    End Function

    ''' <summary>
    ''' Used in two ways: as the JSON shape the client sends back for a chosen decision, read
    ''' through ToObject, and as the Id/Name pairs listed in the decision exec data.
    ''' </summary>
    Private Structure DecisionInfo
        Public Property Id As Integer
        Public Property Name As String
    End Structure

    ''' <summary>
    ''' Loads the step item, step configuration, item process and process, in that order, to build
    ''' the parameters for resolving placeholders in the decision message.
    ''' </summary>
    Private Shared Function GetFullDecisionMessage(etapaItemId As Integer, decisionMessage As String) As String
        Dim stepItem As DrataVia.WFWorkflow.Objects.EtapaItem = ItemProcesso.EtapaItem.GetInfo(etapaItemId)
        Dim etapaInfo As DrataVia.WFWorkflow.Objects.EtapaProcesso = Processo.Configuration.Etapa.GetInfo(stepItem.EtapaId)
        Dim itemProcessoInfo As DrataVia.WFWorkflow.Objects.Interfaces.IWItemProcesso = ItemProcesso.GetInfo(stepItem.ItemProcessoId)
        Dim processoInfo As DrataVia.WFWorkflow.Objects.Processo = Processo.GetInfo(itemProcessoInfo.ProcessoId)
        Dim itemParams As New WFWorkflow.Objects.Execucao.ItemParametro(itemProcessoInfo, stepItem, processoInfo, etapaInfo)

        ' ClearHtml returns the resolved text unchanged.
        Return ClearHtml(Tools.TrataCamposDinamicos(decisionMessage, itemParams))

    End Function

#End Region 'Item Detail



#Region " Novo Item "

    ''' <summary>
    ''' Creates a new item through MobileManager. On OK it returns the detail of the resulting step
    ''' item, with the manager's exec identifier and data.
    ''' </summary>
    Public Shared Function CreateItem(newItem As ViewModels.MobileNewItemInfo) As ViewModels.MobileItemExecDetail
        Dim result As MobileItemExecDetail
        Dim manager As New MobileManager()
        Dim itemParams As ItemParametro

        itemParams = manager.CreateItem(newItem)

        If manager.ReturnStatus = MobileItemExecDetail.ExecuteStatus.OK Then
            result = GetItemProcessDetail(itemParams.ItemProcesso.Item.Id, itemParams.EtapaItem.Id, manager.ExecIdentifier, manager.ExecData, itemParams.AtividadeId)
        Else
            result = GetFinishProcessResult(itemParams, manager.ReturnStatus, manager.ReturnMessage)
        End If


        Return result
    End Function

#End Region 'Novo Item


    ''' <summary>
    ''' Builds a minimal result for runs that did not return OK. When the item is unknown, the
    ''' status is set to "ERROR" and the ids to 0.
    ''' </summary>
    Private Shared Function GetFinishProcessResult(itemParams As ItemParametro, returnStatus As MobileItemExecDetail.ExecuteStatus, returnMessage As String) As MobileItemExecDetail
        Dim currentUser As IUserInfo = UserInfoManager.CurrentUser
        Dim result As New MobileItemExecDetail
        result.ExecStatus = returnStatus

        If itemParams IsNot Nothing AndAlso itemParams.ItemProcesso IsNot Nothing AndAlso itemParams.ItemProcesso.Item IsNot Nothing Then
            result.ItemStatus = itemParams.ItemProcesso.Item.Status
            result.ItemProcessId = itemParams.ItemProcesso.Id
            result.ItemWorkflowId = itemParams.ItemProcesso.Item.Id
            ' Requires a logged-in user; the GPS views here are filtered by the current user's id.
            result.Gps = GetGPSViews(itemParams.ItemProcesso.Id, currentUser.Id)
        Else
            result.ItemStatus = "ERROR"
            result.ItemProcessId = 0
            result.ItemWorkflowId = 0
            result.Gps = Nothing
        End If

        result.Message = returnMessage

        Return result
    End Function

    ''' <summary>
    ''' Delegates to GPS.ListURLs. A userid of 0 is passed on as given.
    ''' </summary>
    Public Shared Function GetGPSViews(processitem As Integer, Optional userid As Integer = 0) As IEnumerable(Of GPSView)
        Return GPS.ListURLs(processitem, userid)
    End Function

    ''' <summary>
    ''' Entry point for a client's answer to a step. The decision identifier, compared ignoring
    ''' case, routes to the decision path; any other value is treated as a mobile module identifier.
    ''' </summary>
    Public Shared Function ExecuteWorkflow(returnInfo As MobileExecInfo) As MobileItemExecDetail
        Dim result As MobileItemExecDetail = GetReturnObject(returnInfo.ItemWorkflowId, returnInfo.StepItemId, returnInfo.ActivityId)

        If "b4aa1704-c8b5-46ae-8e70-ce00253ee023".Equals(returnInfo.ExecIdentifier, StringComparison.OrdinalIgnoreCase) Then
            ExecuteDecisionReturn(returnInfo, result)
        Else
            ExecuteActivityReturn(returnInfo, result)
        End If

        Return result
    End Function


    ''' <summary>
    ''' Fills the step, item process and workflow fields shared by every detail response. It throws
    ''' ItemNotFoundException before any other lookup when the step item or workflow item is
    ''' missing.
    ''' </summary>
    Private Shared Function GetReturnObject(itemWorkflowId As Integer, stepItemId As Integer, activityId As Integer) As MobileItemExecDetail
        Dim item As WFWorkflow.Objects.EtapaItem = ItemProcesso.EtapaItem.GetInfo(stepItemId)
        Dim itemWf As IWItemWorkflow = DrataVia.WFWorkflow.Domain.ItemWorkflow.GetInfo(itemWorkflowId)
        Dim itemProc As IWItemProcesso
        Dim stepProcess As WFWorkflow.Objects.EtapaProcesso

        If item Is Nothing OrElse itemWf Is Nothing Then
            Throw New ItemNotFoundException("Item não encontrado.")
        End If

        itemProc = ItemProcesso.GetInfo(item.ItemProcessoId)
        stepProcess = DrataVia.WFWorkflow.Domain.EtapaProcesso.GetInfo(item.EtapaId)

        ' Message starts as the raw step message. Later code may replace it with a resolved
        ' message or the manager's message.
        Return New MobileItemExecDetail With {.StepId = stepProcess.Id, _
                                              .StepName = stepProcess.Nome, _
                                              .StepItemId = item.Id, _
                                              .ProcessId = itemWf.ProcessoOrigem, _
                                              .ItemProcessId = item.ItemProcessoId, _
                                              .Message = stepProcess.Mensagem, _
                                              .StepType = stepProcess.TipoEtapa, _
                                              .StepTypeId = stepProcess.TipoEtapaInt, _
                                              .ItemWorkflowId = itemWf.Id, _
                                              .ItemName = itemWf.Nome, _
                                              .ItemStatus = itemWf.Status, _
                                              .ActivityId = activityId, _
                                              .StepSLA = item.EtapaSla.Id, _
                                              .StepDeadline = item.Deadline, _
                                              .ItemSLA = itemProc.SLAAtual, _
                                              .ItemDeadline = itemProc.DataLimite, _
                                              .AssignedTo = Tools.GetUserName(item.UsuVinculado), _
                                              .Gps = GetGPSViews(item.ItemProcessoId)}

    End Function

    ''' <summary>
    ''' Runs the workflow with the decision the client chose. Result is ByRef because a chained step
    ''' replaces the whole object.
    ''' </summary>
    Private Shared Sub ExecuteDecisionReturn(returnInfo As MobileExecInfo, ByRef result As MobileItemExecDetail)
        ' ExecData must be a JToken with an id property, such as {id:5}, which gives
        ' DecisionInfo.Id = 5.
        Dim decisionInfo As DecisionInfo = CType(returnInfo.ExecData, JToken).ToObject(Of DecisionInfo)

        Dim manager As New MobileManager(returnInfo.StepItemId, decisionInfo.Id)
        Dim itemParams As ItemParametro

        itemParams = manager.ExecWorkflow()

        ' The step message is kept unless the run failed or was scheduled to wait. In those cases
        ' the manager's message is shown instead.
        If manager.ReturnStatus = MobileItemExecDetail.ExecuteStatus.Fail OrElse manager.ReturnStatus = MobileItemExecDetail.ExecuteStatus.ScheduledWait Then
            result.Message = manager.ReturnMessage
        End If

        result.ActivityId = itemParams.AtividadeId
        result.StepItemId = itemParams.EtapaItem.Id
        result.ItemStatus = itemParams.ItemProcesso.Item.Status
        result.ExecStatus = manager.ReturnStatus
        result.ExecMessage = manager.ReturnMessage
        result.ExecData = manager.ExecData
        result.ExecIdentifier = manager.ExecIdentifier

        ' When execution moves straight into another step item, the response becomes that step's
        ' full GetItem result. That step may itself auto-execute, so a chain can run several steps
        ' in one call.
        If manager.ChainedStepItemId > 0 AndAlso manager.ReturnStatus = WFWorkflow.Objects.ViewModels.MobileItemExecDetail.ExecuteStatus.OK Then
            result = GetItem(returnInfo.ItemWorkflowId, manager.ChainedStepItemId)
        End If


    End Sub


    ''' <summary>
    ''' Hands the client's answer to the module registered for ExecIdentifier, then continues the
    ''' workflow with the activity exits the module reports.
    ''' </summary>
    Private Shared Sub ExecuteActivityReturn(returnInfo As MobileExecInfo, ByRef result As MobileItemExecDetail)
        Dim moduleExec As IWFLMobile = ModuleManager.GetMobileInterface(returnInfo.ExecIdentifier)

        ' Defaults to Fail with empty data, so an unknown identifier or a failed module returns a
        ' failure without advancing the workflow.
        result.ExecStatus = MobileItemExecDetail.ExecuteStatus.Fail
        result.ExecMessage = ""
        result.ExecData = Nothing

        If moduleExec IsNot Nothing Then
            Dim moduleReturn As ModuleExecResult = moduleExec.Process(returnInfo)

            If Not moduleReturn.Success Then
                Events.Raise(EventTypes.Critical, "Mobile Exec", $"Error executing the mobile component {returnInfo.ExecIdentifier} for item {returnInfo.ItemWorkflowId}.", EventCodes.Mobile)
                Return
            End If

            ' The manager resumes from the given activity on this step item, using the exits the
            ' module chose.
            Dim manager As New MobileManager(returnInfo.StepItemId, returnInfo.ActivityId, moduleReturn.ActivityExits)
            Dim itemParams As ItemParametro

            itemParams = manager.ExecWorkflow()

            If manager.ReturnStatus = MobileItemExecDetail.ExecuteStatus.Fail OrElse manager.ReturnStatus = MobileItemExecDetail.ExecuteStatus.ScheduledWait Then
                result.Message = manager.ReturnMessage
            End If

            result.StepItemId = itemParams.EtapaItem.Id
            result.ItemStatus = itemParams.ItemProcesso.Item.Status
            result.ExecStatus = manager.ReturnStatus
            result.ExecMessage = manager.ReturnMessage
            result.ExecData = manager.ExecData
            result.ActivityId = itemParams.AtividadeId
            result.ExecIdentifier = manager.ExecIdentifier

            ' Same chaining rule as the decision path: an OK run that lands on another step item
            ' returns that step's full detail instead.
            If manager.ChainedStepItemId > 0 AndAlso manager.ReturnStatus = WFWorkflow.Objects.ViewModels.MobileItemExecDetail.ExecuteStatus.OK Then
                result = GetItem(returnInfo.ItemWorkflowId, manager.ChainedStepItemId)
            End If
        End If
    End Sub


End Class
