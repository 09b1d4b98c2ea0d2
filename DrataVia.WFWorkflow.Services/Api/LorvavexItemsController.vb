Imports System.Net
Imports System.Net.Http
Imports System.Net.Http.Headers
Imports System.Web.Http
Imports DrataVia.WFWorkflow.Objects
Imports DrataVia.WFWorkflow.Objects.Interfaces
Imports DrataVia.WFWorkflow.Objects.ViewModels

''' <summary>
''' The actions of the Lorvavex items controller (routes "api/lorvavex/procs/", "api/lorvavex/items/..." and
''' "api/lorvavex/gps/{code}/" of LorvavexAppLoader): the processes and items of the current user, as the
''' mobile app shows and runs them (Services.Mobile).
''' </summary>
<LorvavexApiExceptionFilter>
Partial Public Class LorvavexItemsController

    Private ReadOnly Property CurrentUserId As Integer
        Get
            Return ValdaRex.Management.Settings.CurrentUser.Id
        End Get
    End Property

    ''' <summary>
    ''' GET api/lorvavex/procs/: the processes the current user may start.
    ''' </summary>
    <HttpGet>
    Public Function ListProcesses() As IEnumerable(Of Objects.Processo)
        Return Processo.ListProcessosUser(CurrentUserId)
    End Function

    ''' <summary>
    ''' GET api/lorvavex/items/inbox/?procid=42 (procid optional).
    ''' </summary>
    <HttpGet>
    Public Function ListItemsInbox(Optional procid As Integer = 0) As IEnumerable(Of MobileInboxItem)
        Return Mobile.ListInbox(CurrentUserId, procid)
    End Function

    <HttpGet>
    Public Function ListItemsMine(Optional procid As Integer = 0) As IEnumerable(Of MobileInboxItem)
        Return Mobile.ListMyItems(CurrentUserId, procid)
    End Function

    <HttpGet>
    Public Function ListItemsFollowing(Optional procid As Integer = 0) As IEnumerable(Of MobileInboxItem)
        Return Mobile.ListFollowingItems(CurrentUserId, procid)
    End Function

    ''' <summary>
    ''' GET api/lorvavex/items/{id}/events/{scope}: the history of item process id; with a scope, only the
    ''' events of that scope's runs (sub-processes).
    ''' </summary>
    <HttpGet>
    Public Function ListItemExecutedEvents(id As Integer, Optional scope As String = Nothing) As IEnumerable(Of ProcessItemHistory)
        If String.IsNullOrWhiteSpace(scope) Then Return ItemProcesso.ListaEventosExecutados(id)
        Return ItemProcesso.ListSubProcessesByScope(id, scope).
            SelectMany(Function(s) If(Domain.Listagens.EventosItem.ListaEventosExecutados(id, Constantes.HistoryLogLevel.Full, s.Id), New ProcessItemHistory() {})).ToArray
    End Function

    ''' <summary>
    ''' GET api/lorvavex/items/{id}/scope-executions/{scope}: the runs of a scope of item process id (the GPS
    ''' draws their count and loads this list on a click).
    ''' </summary>
    <HttpGet>
    Public Function ListItemScopeExecutions(id As Integer, Optional scope As String = Nothing) As IEnumerable(Of ItemSubprocessStatus)
        Return Domain.ItemSubProcess.ListScopeExecutionStatus(id, scope)
    End Function

    ''' <summary>
    ''' GET api/lorvavex/items/{id}/{stepid}/: item workflow id at its step item stepid, ready to run.
    ''' </summary>
    <HttpGet>
    Public Function GetItem(id As Integer, stepid As Integer) As HttpResponseMessage
        Dim result = Mobile.GetItem(id, stepid)
        If result Is Nothing Then Return Request.CreateResponse(HttpStatusCode.NotFound, $"Item {id}/{stepid} not found")
        Return Request.CreateResponse(HttpStatusCode.OK, result)
    End Function

    ''' <summary>
    ''' GET api/lorvavex/items/{itemWorkflowId}/details/
    ''' </summary>
    <HttpGet>
    Public Function GetItemDetails(itemWorkflowId As Integer) As HttpResponseMessage
        Dim item = ItemWorkflow.GetInfo(itemWorkflowId)
        If item Is Nothing Then Return Request.CreateResponse(HttpStatusCode.NotFound, $"Item {itemWorkflowId} not found")
        Return Request.CreateResponse(HttpStatusCode.OK, item)
    End Function

    ''' <summary>
    ''' GET api/lorvavex/items/{itemWorkflowId}/fulldetails/: the item with each of its process items, their
    ''' history, open steps and GPS views.
    ''' </summary>
    <HttpGet>
    Public Function GetItemFullDetails(itemWorkflowId As Integer) As HttpResponseMessage
        Dim item = ItemWorkflow.GetInfo(itemWorkflowId)
        If item Is Nothing Then Return Request.CreateResponse(HttpStatusCode.NotFound, $"Item {itemWorkflowId} not found")
        Dim processes = ItemProcesso.List(itemWorkflowId).Select(Function(p) New With {
                            p.Id, p.ProcessoId,
                            .History = ItemProcesso.ListaEventosExecutados(p.Id),
                            .Steps = ItemProcesso.EtapaItem.List(p.Id, -1, True).Select(Function(e) New With {e.Id, .StepId = e.EtapaId, .StepName = Processo.Configuration.Etapa.GetInfo(e.EtapaId)?.Nome, .AttachedUserId = e.UsuVinculado, .Start = e.DataInicio, e.Deadline, e.SubProcessId}).ToArray,
                            .Gps = Mobile.GetGPSViews(p.Id, CurrentUserId)}).ToArray
        Return Request.CreateResponse(HttpStatusCode.OK, New With {.Item = item, .Processes = processes})
    End Function

    ''' <summary>
    ''' GET/HEAD api/lorvavex/gps/{code}/: the GPS picture of a link made by GPS.GetURL.
    ''' </summary>
    <AcceptVerbs("GET", "HEAD")>
    Public Function GetGPS(code As GPS.GPSInfo) As HttpResponseMessage
        Dim picture = GPS.GetGPS(code)
        If picture Is Nothing Then Return Request.CreateResponse(HttpStatusCode.NotFound)
        Dim response = Request.CreateResponse(HttpStatusCode.OK)
        response.Content = New StreamContent(picture)
        response.Content.Headers.ContentType = New MediaTypeHeaderValue(code.ContentType)
        Return response
    End Function

    ''' <summary>
    ''' PUT/POST api/lorvavex/items/{id}/{stepitemid}/exec: runs the decision or activity sent
    ''' ({activityId, execIdentifier, execData}) on step item stepitemid of item workflow id.
    ''' </summary>
    <AcceptVerbs("PUT", "POST")>
    Public Function ExecuteItem(id As Integer, stepitemid As Integer, <FromBody> execInfo As MobileExecInfo) As MobileItemExecDetail
        execInfo.ItemWorkflowId = id
        execInfo.StepItemId = stepitemid
        Return Mobile.ExecuteWorkflow(execInfo)
    End Function

    ''' <summary>
    ''' POST api/lorvavex/procs/{procid}/items/: starts a new item of process procid ({name, priority, ...}).
    ''' </summary>
    <HttpPost>
    Public Function CreateItem(procid As Integer, <FromBody> newItem As MobileNewItemInfo) As MobileItemExecDetail
        newItem = If(newItem, New MobileNewItemInfo())
        newItem.ProcId = procid
        Return Mobile.CreateItem(newItem)
    End Function

End Class
