' Serves the workflow designer's process editing: it reads and saves processes, their nodes, node
' activities and links, switches a process active or inactive, and takes or releases its edit
' lock. Process, node, activity and link ids all pass through TryDecodeId, so the routes accept
' either a plain number or an EncNumber code. Every node, activity and link write first calls
' CheckIsEditing, which needs Edicao set and UsuAlterador equal to the current user. The designer
' must therefore call LockProcess before changing a diagram and UnlockProcess afterwards. Refusals
' come back as HTTP 400, 404 or 409 responses.
Imports System.Net
Imports System.Net.Http
Imports System.Web.Http
Imports DrataVia.Api
Imports DrataVia.Library
Imports DrataVia.WFWorkflow.Objects

''' <summary>
''' The Lorvavex process controller (routes "api/lorvavex/modules|procs/{id}/..." and "api/decnumber" of
''' LorvavexAppLoader): the modules and the processes of the workflow designer.
''' Ids travel encrypted (EncNumber); a plain number is also accepted.
''' </summary>
<LorvavexApiExceptionFilter>
Public Class LorvavexProcessController
    Inherits WFApiController

    ''' <summary>
    ''' Decodes an id sent by the designer: a plain number, else an EncNumber code. Blank or bad codes give 0.
    ''' </summary>
    Public Shared Function TryDecodeId(code As String) As Integer
        ' Stays 0 when code is blank, so a missing id maps to 0.
        Dim id As Integer = 0
        ' A code that parses as an Integer is used as it is, e.g. "42" gives 42; decryption is
        ' attempted only when parsing fails.
        If Not String.IsNullOrWhiteSpace(code) AndAlso Not Integer.TryParse(code, id) Then
            Try
                ' Any exception from decryption is caught and turns into 0, so a malformed code
                ' behaves like an absent one instead of failing the request.
                id = Encryption.DecNumber(code)
            Catch ex As Exception
                id = 0
            End Try
        End If
        Return id
    End Function

    ''' <summary>
    ''' The modules the designer can place (GET api/lorvavex/modules/).
    ''' </summary>
    <HttpGet>
    Public Function ListModules() As IEnumerable(Of Object)
        ' Builds an absolute URL for the WFWorkflow content folder from the scheme and host of the
        ' current request. VirtualPathUtility.ToAbsolute expects RootContent to begin with ~ or /.
        Dim baseURL As String = New Uri(Request.RequestUri, System.Web.VirtualPathUtility.ToAbsolute(ValdaRex.Management.Settings.AppSettings.Paths.RootContent & "WFWorkflow/")).ToString
        ' Each module is boxed with CObj into an anonymous shape. The port types are sent as their
        ' numeric enum values, and Icon joins baseURL with the module's icon path.
        Return Services.Configuration.Modulo.List(Nothing, True, Nothing, True, 0, 0).
            Select(Function(m) CObj(New With {.Id = m.Id, .Title = m.Titulo, .Category = m.Categoria, .AdminPage = m.ASPXAdm, .AdminHeight = m.PopAdmHeight, .AdminWidth = m.PopAdmWidth, .IsNode = m.UsoDesenho, .AllowedSuccessor = m.GuidSucessor, .AllowedPredecessor = m.GuidAntecessor, .IsTimedActivity = m.UsoPrazo, .InputPortType = CInt(m.TipoEntrada), .OutputPortType = CInt(m.TipoSaida), m.CanHaveMarker, .Icon = $"{baseURL}{m.Icone}", m.Guid})).
            ToArray
    End Function

    ''' <summary>
    ''' GET api/lorvavex/procs/{id}
    ''' </summary>
    <HttpGet>
    Public Function GetProcess(id As String) As HttpResponseMessage
        Dim process = Processo.GetInfo(TryDecodeId(id))
        ' A process with Id 0 counts as missing, just like Nothing; a blank or undecodable id
        ' decodes to 0.
        If process Is Nothing OrElse process.Id = 0 Then Return Request.CreateResponse(HttpStatusCode.NotFound, $"Process {id} not found")
        Return Request.CreateResponse(HttpStatusCode.OK, process)
    End Function

    ''' <summary>
    ''' POST/PUT api/lorvavex/procs/{id}: creates (no id) or updates a process; an update needs the process locked.
    ''' </summary>
    <AcceptVerbs("POST", "PUT")>
    Public Function SaveProcess(<FromBody> process As Objects.Processo, Optional id As String = Nothing) As HttpResponseMessage
        ' A body that cannot be bound arrives as Nothing and is refused before any field is
        ' touched.
        If process Is Nothing Then Return Request.CreateResponse(HttpStatusCode.BadRequest, "No process")
        Dim userId As Integer = ValdaRex.Management.Settings.CurrentUser.Id
        ' The route id overrides any Id in the body, so an absent or undecodable id leads to a
        ' create.
        process.Id = TryDecodeId(id)
        process.Alteracao = Date.Now
        process.UsuAlterador = userId
        ' A new process is created with Edicao True and its creator as UsuAlterador, so
        ' CheckIsEditing passes for that user straight away. A null title or description is stored
        ' as an empty string.
        If process.Id = 0 Then
            process.Edicao = True
            process.Criacao = Date.Now
            process.UsuCriador = userId
            process.TituloItem = If(process.TituloItem, String.Empty)
            process.Descricao = If(process.Descricao, String.Empty)
            Processo.Create(process)
        ElseIf CheckIsEditing(process.Id) Then
            process.Edicao = True
            Processo.Update(process)
        Else
            Return Request.CreateResponse(HttpStatusCode.Conflict, $"Process {id} is not locked for editing")
        End If
        ' Reads the process back by process.Id so the response shows what was stored.
        Return Request.CreateResponse(HttpStatusCode.OK, Processo.GetInfo(process.Id))
    End Function

    ''' <summary>
    ''' The Status field is False whenever UpdateProcessEditingState makes no change.
    ''' </summary>
    <AcceptVerbs("POST", "PUT")>
    Public Function LockProcess(id As String) As Object
        Return New With {.Status = UpdateProcessEditingState(id, True)}
    End Function

    <AcceptVerbs("POST", "PUT")>
    Public Function UnlockProcess(id As String) As Object
        Return New With {.Status = UpdateProcessEditingState(id, False)}
    End Function

    ''' <summary>
    ''' Locks the process for the current user, or frees it when he holds it.
    ''' </summary>
    Private Function UpdateProcessEditingState(code As String, isEditing As Boolean) As Boolean
        Dim currentUserId As Integer = ValdaRex.Management.Settings.CurrentUser.Id
        Dim process = Processo.GetInfo(TryDecodeId(code))
        If process Is Nothing Then Return False
        ' Locking succeeds only on an unlocked process. A process already locked, even by the same
        ' user, falls to the Else branch and gives False.
        If isEditing AndAlso process.Edicao = False Then
            process.Edicao = True
            process.UsuAlterador = currentUserId
        ElseIf isEditing = False AndAlso process.Edicao = True AndAlso process.UsuAlterador = currentUserId Then
            process.Edicao = False
        Else
            Return False
        End If
        ' Alteracao is stamped and Update is called only when the lock state actually changes.
        process.Alteracao = Date.Now
        Processo.Update(process)
        Return True
    End Function

    <AcceptVerbs("POST", "PUT")>
    Public Function ActivateProcess(id As String) As HttpResponseMessage
        Return SetActive(id, True)
    End Function

    <AcceptVerbs("POST", "PUT")>
    Public Function DeactivateProcess(id As String) As HttpResponseMessage
        Return SetActive(id, False)
    End Function

    ''' <summary>
    ''' Toggling Ativo needs no edit lock. Processo.Update gets True as a second argument here,
    ''' unlike in SaveProcess and UpdateProcessEditingState.
    ''' </summary>
    Private Function SetActive(code As String, active As Boolean) As HttpResponseMessage
        Dim process = Processo.GetInfo(TryDecodeId(code))
        If process Is Nothing Then Return Request.CreateResponse(HttpStatusCode.NotFound, $"Process {code} not found")
        process.Ativo = active
        process.Alteracao = Date.Now
        process.UsuAlterador = ValdaRex.Management.Settings.CurrentUser.Id
        Processo.Update(process, True)
        Return Request.CreateResponse(HttpStatusCode.OK, New With {.Status = process.Ativo})
    End Function

    ''' <summary>
    ''' GET api/lorvavex/procs/{id}/steps
    ''' </summary>
    <HttpGet>
    Public Function ListSteps(id As String) As IEnumerable(Of Object)
        ' The step's own lists load lazily (no session when the body is written): decisions and activities are read here.
        Return Processo.Configuration.Etapa.List(TryDecodeId(id)).Select(Function(s) CObj(New With {
            s.Id, s.Identifier, .Name = s.Nome, .Type = s.TipoEtapa, .Managers = s.Gestores, .Access = s.Acesso, s.AutoExec, s.Hidden,
            .Decisions = Processo.Configuration.Decisao.List(s.Id).Select(Function(d) New With {d.Id, .Name = d.Nome}).ToArray,
            .Activities = Processo.Configuration.Prazo.List(s.Id).Select(Function(a) New With {a.Id, .Name = a.Nome, a.Identifier, .ModuleId = a.ModuloId}).ToArray})).ToArray
    End Function

    ''' <summary>
    ''' GET api/lorvavex/procs/{id}/nodes
    ''' </summary>
    <HttpGet>
    Public Function ListNodes(id As String) As IEnumerable(Of ApiViewModels.LorvavexNode)
        ' Each node is converted to the view model with CType, and ToArray builds the list before
        ' the response is written.
        Return Processo.Configuration.Node.List(TryDecodeId(id)).Select(Function(n) CType(n, ApiViewModels.LorvavexNode)).ToArray
    End Function

    ''' <summary>
    ''' POST/PUT api/lorvavex/procs/{id}/nodes: creates or updates the nodes sent (process locked).
    ''' </summary>
    <AcceptVerbs("POST", "PUT")>
    Public Function SaveNodes(id As String, <FromBody> nodes As IEnumerable(Of ApiViewModels.LorvavexNode)) As HttpResponseMessage
        Dim processId As Integer = TryDecodeId(id)
        ' The lock is checked before any node is touched.
        If Not CheckIsEditing(processId) Then Return Request.CreateResponse(HttpStatusCode.Conflict, $"Process {id} is not locked for editing")
        Dim saved As New List(Of ApiViewModels.LorvavexNode)
        ' A missing body is treated as an empty list, so the call succeeds and returns an empty
        ' array.
        For Each item In If(nodes, New ApiViewModels.LorvavexNode() {})
            Dim node As Objects.Node = item
            ' The process id from the route overrides whatever the body holds for each node.
            node.ProcessId = processId
            ' An Id above 0 updates and anything else creates. Each node is added to the response
            ' after its save call.
            If node.Id > 0 Then
                Processo.Configuration.Node.Update(node)
            Else
                Processo.Configuration.Node.Create(node)
            End If
            saved.Add(CType(node, ApiViewModels.LorvavexNode))
        Next
        Return Request.CreateResponse(HttpStatusCode.OK, saved)
    End Function

    <AcceptVerbs("DELETE")>
    Public Function RemoveNode(id As String, nodeid As String) As HttpResponseMessage
        If Not CheckIsEditing(TryDecodeId(id)) Then Return Request.CreateResponse(HttpStatusCode.Conflict, $"Process {id} is not locked for editing")
        ' nodeid is decoded the same way as the process id, so a plain number or an EncNumber code
        ' both work.
        Processo.Configuration.Node.Delete(TryDecodeId(nodeid))
        Return Request.CreateResponse(HttpStatusCode.OK)
    End Function

    ''' <summary>
    ''' POST/PUT api/lorvavex/procs/{id}/nodes/{nodeid}/activities: adds the activities (deadlines) sent to the node's step.
    ''' </summary>
    <AcceptVerbs("POST", "PUT")>
    Public Function SaveActivities(id As String, nodeid As String, <FromBody> activities As IEnumerable(Of ApiViewModels.LorvavexNodeActivity)) As HttpResponseMessage
        If Not CheckIsEditing(TryDecodeId(id)) Then Return Request.CreateResponse(HttpStatusCode.Conflict, $"Process {id} is not locked for editing")
        Dim node = Processo.Configuration.Node.GetInfo(TryDecodeId(nodeid))
        ' The node is needed because its ActivityId names the step that new activities attach to.
        If node Is Nothing Then Return Request.CreateResponse(HttpStatusCode.NotFound, $"Node {nodeid} not found")
        Dim saved As New List(Of ApiViewModels.LorvavexNodeActivity)
        For Each activity In If(activities, New ApiViewModels.LorvavexNodeActivity() {})
            Dim item As Objects.Prazo = activity
            ' Existing activities are updated as sent. A new one needs ModuloId above 0; otherwise
            ' it is skipped without error.
            If item.Id > 0 Then
                Processo.Configuration.Prazo.Update(item)
            ElseIf item.ModuloId > 0 Then
                ' A new activity is attached to the node's step, its action, value, parameter and
                ' colour fields are cleared, and a null name becomes empty.
                item.Etapa = Processo.Configuration.Etapa.GetInfo(node.ActivityId)
                item.Valor = String.Empty
                item.ParamAcao = String.Empty
                item.Acao = 0
                item.Cor = String.Empty
                item.Nome = If(item.Nome, String.Empty)
                Processo.Configuration.Prazo.Create(item)
            End If
            ' Only entries with an Id above 0 after the save are returned, each re-read through
            ' Prazo.GetInfo. Skipped entries leave nothing in the response.
            If item.Id > 0 Then saved.Add(CType(Processo.Configuration.Prazo.GetInfo(item.Id), ApiViewModels.LorvavexNodeActivity))
        Next
        Return Request.CreateResponse(HttpStatusCode.OK, saved)
    End Function

    <AcceptVerbs("DELETE")>
    Public Function RemoveActivity(id As String, nodeid As String, atvid As String) As HttpResponseMessage
        If Not CheckIsEditing(TryDecodeId(id)) Then Return Request.CreateResponse(HttpStatusCode.Conflict, $"Process {id} is not locked for editing")
        Processo.Configuration.Prazo.Delete(TryDecodeId(atvid))
        Return Request.CreateResponse(HttpStatusCode.OK)
    End Function

    ''' <summary>
    ''' POST/PUT api/lorvavex/procs/{id}/links
    ''' </summary>
    <AcceptVerbs("POST", "PUT")>
    Public Function SaveLinks(id As String, <FromBody> links As IEnumerable(Of ApiViewModels.LorvavexLink)) As HttpResponseMessage
        If Not CheckIsEditing(TryDecodeId(id)) Then Return Request.CreateResponse(HttpStatusCode.Conflict, $"Process {id} is not locked for editing")
        Dim saved As New List(Of ApiViewModels.LorvavexLink)
        ' Unlike SaveNodes, no process id is written onto the links; each link keeps what the body
        ' sends.
        For Each item In If(links, New ApiViewModels.LorvavexLink() {})
            Dim link As Objects.NodeLink = item
            If link.Id > 0 Then
                Processo.Configuration.NodeLink.Update(link)
            Else
                Processo.Configuration.NodeLink.Create(link)
            End If
            saved.Add(CType(link, ApiViewModels.LorvavexLink))
        Next
        Return Request.CreateResponse(HttpStatusCode.OK, saved)
    End Function

    <AcceptVerbs("DELETE")>
    Public Function RemoveLink(id As String, linkid As String) As HttpResponseMessage
        If Not CheckIsEditing(TryDecodeId(id)) Then Return Request.CreateResponse(HttpStatusCode.Conflict, $"Process {id} is not locked for editing")
        ' linkid is decoded through TryDecodeId like the other ids.
        Processo.Configuration.NodeLink.Delete(TryDecodeId(linkid))
        Return Request.CreateResponse(HttpStatusCode.OK)
    End Function

    ''' <summary>
    ''' GET api/decnumber/{encNumber}/: the number an EncNumber code stands for.
    ''' </summary>
    <HttpGet>
    Public Function DecNumber(encNumber As String) As Integer
        ' Calls Encryption.DecNumber without TryDecodeId's catch, so a bad code raises an
        ' exception that is left to the class's LorvavexApiExceptionFilter.
        Return Encryption.DecNumber(encNumber)
    End Function

    ''' <summary>
    ''' True when the process is locked for editing by the current user.
    ''' </summary>
    Private Function CheckIsEditing(processId As Integer) As Boolean
        ' Loads the process fresh on every call, so a lock taken or released by another request is
        ' seen. A process that is not found counts as not locked.
        Dim process = Processo.GetInfo(processId)
        Return process IsNot Nothing AndAlso process.Edicao AndAlso process.UsuAlterador = ValdaRex.Management.Settings.CurrentUser.Id
    End Function

End Class
