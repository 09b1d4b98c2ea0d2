' Serves JSON endpoints to a workflow designer and a mobile client: the module catalog, loading
' and saving processes, locking a process for editing, managing nodes, links and activities,
' searching identities, and mobile inbox, detail and execution calls. Each action returns its data
' through JsonContent. Node and link writes first call CheckIsEditing, which reads the editing
' flag that LockProcess sets and UnlockProcess clears, so a client locks a process before editing
' it and unlocks it afterwards. Process ids arrive either as plain integers or as encrypted
' strings decoded with DecNumber. Workflow execution goes through a nested helper that listens for
' the manager's completion event and keeps the returned status.
Imports System.Web.Mvc
Imports DrataVia.Monitoring
Imports DrataVia.ValdaRex.Management
Imports DrataVia.WFWorkflow.Objects
Imports DrataVia.WFWorkflow.Objects.ViewModels

''' <summary>
''' Serviços reservados para o app Lorvavex
''' </summary>
<CacheControl(System.Web.HttpCacheability.NoCache)>
Public Class LorvavexServicesController
	Inherits System.Web.Mvc.Controller

	''' <summary>
	''' Serializes to a plain ContentResult rather than a JsonResult, so GET actions need no
	''' JsonRequestBehavior setting. A Nothing argument is written as the JSON literal null.
	''' </summary>
	Protected Function JsonContent(ByVal data As Object) As System.Web.Mvc.ContentResult
		' Raising MaxJsonLength to Integer.MaxValue keeps large module or process payloads from
		' failing the serializer's default length check.
		Dim serializer As New System.Web.Script.Serialization.JavaScriptSerializer() With {.MaxJsonLength = Integer.MaxValue}

		Return New System.Web.Mvc.ContentResult() With {.Content = serializer.Serialize(data), .ContentType = "application/json"}
	End Function

#Region " Modules "
	<ActionName("Modules")> _
	Public Function ListModules() As System.Web.Mvc.ActionResult
		' Resolves the content path against the current request URL to get an absolute address, so
		' each icon below becomes that base followed by the module's icon file name.
		Dim baseURL As String = New Uri(Request.Url, Url.Content(Settings.AppSettings.Paths.RootContent & "WFWorkflow/")).ToString
		' Maps each module to an anonymous object with English property names. CanHaveMarker and
		' Guid keep their source names, and the port types are sent as integers.
		Dim modules = Services.Configuration.Modulo.List(Nothing, True, Nothing, True, 0, 0).
		  Select(Function(m) New With {.Id = m.Id, .Title = m.Titulo, .Category = m.Categoria, .AdminPage = m.ASPXAdm, .AdminHeight = m.PopAdmHeight, .AdminWidth = m.PopAdmWidth, .IsNode = m.UsoDesenho, .AllowedSuccessor = m.GuidSucessor, .AllowedPredecessor = m.GuidAntecessor, .IsTimedActivity = m.UsoPrazo, .InputPortType = CInt(m.TipoEntrada), .OutputPortType = CInt(m.TipoSaida), m.CanHaveMarker, .Icon = $"{baseURL}{m.Icone}", m.Guid}).
		  ToArray

		Return JsonContent(modules)
	End Function

#End Region

#Region " Process "

	<ActionName("CurrentUser")>
	Public Function GetCurrentUser() As System.Web.Mvc.ActionResult
		Dim user = Settings.CurrentUser.ToIdentity

		Return JsonContent(user)
	End Function

	''' <summary>
	''' Retorna um processo pelo Id. 
	''' Se o processo estiver com inconsistências, tenta recuperar e retornar do BD, mas a maioria das propriedades ficará nula
	''' </summary>
	<ActionName("Process")> _
	Public Function GetProcess(ByVal id As String) As System.Web.Mvc.ActionResult
		Dim _id As Integer
		Dim result As ViewModels.WorkflowProcess = Nothing

		Try
			' The id may be a plain number such as "42", which is used as is. Any other text is
			' treated as an encrypted id and decoded.
			If Not String.IsNullOrWhiteSpace(id) Then
				If Not Integer.TryParse(id, _id) Then
					_id = DrataVia.Library.Encryption.DecNumber(id)
				End If

				' A blank id or a non-positive id returns null without any service call.
				If _id > 0 Then
					result = Services.Processo.GetInfo(_id).ToWorkflowProcess()
					If result IsNot Nothing Then
						' Nodes and priorities are loaded only when the process was found. If one
						' of these lookups throws, the process is still returned, just without
						' them.
						result.Items = Services.Processo.Configuration.Node.List(_id)
						result.Priorities = Services.Configuration.Prioridade.List()
					End If
				End If
			End If

		Catch ex As Exception
			' Exceptions are logged rather than rethrown, so the client gets whatever result held
			' when the error occurred, possibly null.
			Events.Raise(EventTypes.Reject, "LorvavexServicesController.GetProcess", ex.ToString, EventCodes.DefaultException, Nothing)
		End Try

		Return JsonContent(result)
	End Function

	<HttpPost> _
	<ActionName("Process")>
	Function SaveProcess(ByVal wfprocess As ViewModels.WorkflowProcess) As System.Web.Mvc.ActionResult
		Dim result As ViewModels.WorkflowProcess = Nothing

		' A missing request body returns null and saves nothing.
		If wfprocess IsNot Nothing Then
			Dim process As Processo = wfprocess.ToProcesso()
			Dim CurrentUserId As Integer = Settings.CurrentUser.Id

			' An Id of 0 marks a new process. It is created already flagged as being edited, with
			' the current user as both creator and last changer, and null title or description
			' replaced by empty strings.
			If process.Id = 0 Then
				process.Edicao = True
				process.Criacao = Date.Now
				process.Alteracao = Date.Now
				process.UsuCriador = CurrentUserId
				process.UsuAlterador = CurrentUserId
				process.TituloItem = If(process.TituloItem, String.Empty)
				process.Descricao = If(process.Descricao, String.Empty)

				Services.Processo.Create(process, wfprocess.IsActiveButtonClick)
			Else
				' An existing process is saved only while the submitted object reports that it is
				' being edited. Otherwise nothing is persisted, but the response still echoes the
				' submitted data.
				If process.CheckIsEditing() Then
					Services.Processo.Update(process, wfprocess.IsActiveButtonClick)

					' Working hours are stored against the process's initial stage. The record is
					' looked up by stage and then updated when it already has an Id, or created
					' when it does not.
					If process.EtaInicial > 0 Then
						Dim workdays = Services.Configuration.WorkDays.GetInfoByEtapa(process.EtaInicial)

						If workdays Is Nothing Then
							workdays = New Workdays
						End If
						workdays.ProcessoId = process.Id
						workdays.EtapaId = process.EtaInicial
						workdays.DomingoFim = wfprocess.SundayEnd
						workdays.DomingoIni = wfprocess.SundayStart
						workdays.SabadoFim = wfprocess.SaturdayEnd
						workdays.SabadoIni = wfprocess.SaturdayStart
						workdays.SegSexFim = wfprocess.WeekdayEnd
						workdays.SegSexIni = wfprocess.WeekdayStart

						If workdays.Id > 0 Then
							Services.Configuration.WorkDays.Update(workdays)
						Else
							Services.Configuration.WorkDays.Create(workdays)
						End If
					End If
				End If
			End If

			' The response is built from the mapped process, and the six working-hour fields are
			' copied from the request so the client gets back the values it sent.
			result = process.ToWorkflowProcess()

			If result IsNot Nothing Then
				result.SundayStart = wfprocess.SundayStart
				result.SundayEnd = wfprocess.SundayEnd
				result.SaturdayStart = wfprocess.SaturdayStart
				result.SaturdayEnd = wfprocess.SaturdayEnd
				result.WeekdayStart = wfprocess.WeekdayStart
				result.WeekdayEnd = wfprocess.WeekdayEnd
			End If
			result.Priorities = Services.Configuration.Prioridade.List()

		End If

		Return JsonContent(result)
	End Function

#End Region

	<ActionName("MessageTemplates")>
	Public Function ListMessageTemplates() As System.Web.Mvc.ActionResult
		Dim templates As String() = Nothing
		' Only .htm files directly in this folder are listed. They are sorted by full path and
		' returned as bare file names. A missing folder returns null.
		Dim resourcePath = Server.MapPath("~/WFResources/Templates/Process/Messages")

		If IO.Directory.Exists(resourcePath) Then
			Dim templateFiles As String() = IO.Directory.GetFiles(resourcePath, "*.htm")

			If templateFiles IsNot Nothing Then
				templates = (From f In templateFiles Order By f Select IO.Path.GetFileName(f)).ToArray()
			End If
		End If

		Return JsonContent(templates)
	End Function

	<HttpPost>
	Public Function LockProcess(ByVal id As String) As System.Web.Mvc.ActionResult
		Return UpdateProcessEditingState(id, True)
	End Function

	<HttpPost>
	Public Function UnlockProcess(ByVal id As String) As System.Web.Mvc.ActionResult
		Return UpdateProcessEditingState(id, False)
	End Function

	''' <summary>
	''' Unlike GetProcess, the code here must be an encrypted id and is not tried as a plain
	''' integer. Locking succeeds only when the process is not already flagged, and it records the
	''' current user as the last changer. Unlocking succeeds only for that same user. In every other
	''' case the status is false; for example, locking an already locked process returns false even
	''' for the user who locked it. Exceptions are logged and also give false.
	''' </summary>
	Private Function UpdateProcessEditingState(ByVal code As String, ByVal isEditing As Boolean) As System.Web.Mvc.ActionResult
		Dim result As Boolean = False

		Try
			If Not String.IsNullOrWhiteSpace(code) Then
				Dim id As Integer = Library.Encryption.DecNumber(code)
				Dim currentUserId As Integer = Settings.CurrentUser.Id
				Dim process = Services.Processo.GetInfo(id)

				If process IsNot Nothing Then
					If isEditing AndAlso process.Edicao = False Then
						process.Edicao = True
						process.Alteracao = Date.Now
						process.UsuAlterador = currentUserId

						Services.Processo.Update(process)
						result = True
					ElseIf isEditing = False AndAlso process.Edicao = True AndAlso process.UsuAlterador = currentUserId Then
						process.Edicao = False
						process.Alteracao = Date.Now

						Services.Processo.Update(process)
						result = True
					End If
				End If
			End If

		Catch ex As Exception
			Events.Raise(EventTypes.Reject, "LorvavexServicesController.UpdateProcessEditingState", ex.ToString, EventCodes.DefaultException, Nothing)
		End Try

		Return JsonContent(New With {.status = result})
	End Function

#Region " Node "

	''' <summary>
	''' An id of zero or less returns null without a lookup.
	''' </summary>
	<ActionName("Node")> _
	Public Function GetNode(ByVal id As Integer) As System.Web.Mvc.ActionResult
		Dim node As Node = Nothing

		If id > 0 Then
			node = Services.Processo.Configuration.Node.GetInfo(id)
		End If

		Return JsonContent(node)
	End Function

	<HttpPost> _
	<ActionName("Node")>
	Public Function SaveNode(ByVal processId As String, node As Node) As System.Web.Mvc.ActionResult
		Dim result As Node = Nothing

		' processId is the encrypted process id. The node's ProcessId is replaced with the decoded
		' value, so the node is saved under the same process whose editing flag was checked.
		If Not String.IsNullOrWhiteSpace(processId) AndAlso node IsNot Nothing AndAlso CheckIsEditing(processId) Then
			node.ProcessId = DrataVia.Library.Encryption.DecNumber(processId)

			' A positive Id updates an existing node; otherwise a new node is created.
			If node.Id > 0 Then
				Services.Processo.Configuration.Node.Update(node)
			Else
				Services.Processo.Configuration.Node.Create(node)
			End If

			result = node
		End If

		Return JsonContent(result)
	End Function

	<HttpPost()>
	Public Function RemoveNode(ByVal id As Integer) As System.Web.Mvc.ActionResult
		Dim node As Node = Nothing

		If id > 0 Then
			node = Services.Processo.Configuration.Node.GetInfo(id)

			' The editing check uses the ProcessId stored on the node, through the integer
			' overload. The node is returned whether or not it was deleted, so a non-null reply
			' does not prove the node was removed.
			If node IsNot Nothing AndAlso CheckIsEditing(node.ProcessId) Then
				Services.Processo.Configuration.Node.Delete(id)
			End If
		End If


		Return JsonContent(node)
	End Function

#End Region

#Region " Link "

	<HttpPost> _
	<ActionName("Link")>
	Public Function SaveLink(ByVal processId As String, nodelink As NodeLink) As System.Web.Mvc.ActionResult
		' The link is echoed back whether or not it was saved. Its process id is not taken from
		' processId, which is used only for the editing check.
		If Not String.IsNullOrWhiteSpace(processId) AndAlso nodelink IsNot Nothing AndAlso CheckIsEditing(processId) Then
			If nodelink.Id > 0 Then
				Services.Processo.Configuration.NodeLink.Update(nodelink)
			Else
				Services.Processo.Configuration.NodeLink.Create(nodelink)
			End If
		End If

		Return JsonContent(nodelink)
	End Function

	<HttpPost()>
	Public Function RemoveLink(ByVal processId As String, ByVal id As Integer) As System.Web.Mvc.ActionResult
		' Always returns null, so the client cannot tell from the reply whether the link was
		' deleted.
		If Not String.IsNullOrWhiteSpace(processId) AndAlso id > 0 AndAlso CheckIsEditing(processId) Then
			Services.Processo.Configuration.NodeLink.Delete(id)
		End If

		Return JsonContent(Nothing)
	End Function

#End Region

#Region " Activity "

	<HttpPost> _
	<ActionName("Activity")>
	Public Function SaveActivity(ByVal EtapaId As Integer, ByVal item As Objects.Prazo) As System.Web.Mvc.ActionResult
		If EtapaId > 0 AndAlso item IsNot Nothing Then
			' Only new activities (Id 0) with a positive ModuloId are created. Value, action
			' fields and color are reset to empty or zero, and the stage is loaded from EtapaId.
			' Any other item is echoed back unchanged.
			If item.Id = 0 AndAlso item.ModuloId > 0 Then
				item.Etapa = Services.Processo.Configuration.Etapa.GetInfo(EtapaId)
				item.Valor = String.Empty
				item.ParamAcao = String.Empty
				item.Acao = 0
				item.Cor = String.Empty
				item.Nome = If(item.Nome, String.Empty)

				Services.Processo.Configuration.Prazo.Create(item)
			End If
		End If

		Return JsonContent(item)
	End Function

	Public Function Activity(ByVal id As Integer) As System.Web.Mvc.ActionResult
		Dim item As Prazo = Nothing

		If id > 0 Then
			item = Services.Processo.Configuration.Prazo.GetInfo(id)
		End If

		Return JsonContent(item)
	End Function

	<HttpPost()>
	Public Function RemoveActivity(ByVal id As Integer) As System.Web.Mvc.ActionResult
		' Returns the record as it was before deletion. If the lookup or the delete throws, null
		' is returned and nothing is logged.
		Dim result As Prazo = Nothing

		Try
			If id > 0 Then
				result = Services.Processo.Configuration.Prazo.GetInfo(id)

				If result IsNot Nothing Then
					Services.Processo.Configuration.Prazo.Delete(id)
				End If
			End If

		Catch ex As Exception
			result = Nothing
		End Try

		Return JsonContent(result)
	End Function

#End Region

	<ActionName("ProcessItem")> _
	Public Function GetProcessItem(ByVal code As String) As System.Web.Mvc.ActionResult
		Dim processItem As ViewModels.ProcessItem = Nothing
		' code must be encrypted. A decoded id of zero or less returns null.
		Dim id As Integer = DrataVia.Library.Encryption.DecNumber(code)

		If id > 0 Then
			Dim item = Services.ItemProcesso.GetInfo(id)
			If item Is Nothing Then Return JsonContent(processItem)
			Dim stages = Services.ItemProcesso.EtapaItem.List(id, -1, False, 0, Nothing)

			processItem = item.Item.ToProcessItem()
			processItem.History = Services.ItemProcesso.ListaEventosExecutados(id, Constantes.HistoryLogLevel.Any)
			If processItem.History IsNot Nothing Then
				Dim baseURL As String = New Uri(Request.Url, Settings.AppSettings.Paths.RootContent & "Users/").ToString

				' Each executor's picture is built from their user id. For example, id 7 becomes
				' the Users base URL followed by "7/Image1.jpg".
				For Each hitem In processItem.History
					hitem.Executor.Picture = $"{baseURL}{hitem.Executor.Id}/Image1.jpg"
				Next

			End If

			If stages IsNot Nothing Then
				' StoppedAt holds a deferred query that only runs when JsonContent serializes the
				' result.
				processItem.StoppedAt = stages.Select(Function(ei) ei.ToProcessItemStage)
			End If
		End If


		Return JsonContent(processItem)
	End Function

	''' <summary>
	''' t is a set of letters that chooses the sources, checked without regard to case: U for users,
	''' G for roles, P for role groups. For example, "ug" searches users and roles. The results are
	''' merged and sorted by Name. A blank t returns an empty array.
	''' </summary>
	Function SearchIdentity(ByVal q As String, ByVal t As String) As System.Web.Mvc.ActionResult
		Dim result As New List(Of ViewModels.Identity)

		If Not String.IsNullOrWhiteSpace(t) Then
			q = If(q, String.Empty)
			' Any % typed by the user is removed before the term is wrapped for a LIKE match. For
			' example, "ana" becomes "%ana%", and a null term becomes "%%".
			q = "%" & q.Replace("%", String.Empty) & "%"

			If t.ToUpper.Contains("U") Then
				Dim users = AccessManagement.AdvancedManagement.UserInfoManager.FindUsers(q, 100, 0, 0, False)

				If users IsNot Nothing AndAlso users.Any Then
					For Each user As Global.DrataVia.Objects.Interfaces.IUserInfo In users
						result.Add(user.ToIdentity)
					Next
				End If
			End If

			' One filter, Name LIKE the term and Id at least -1, is shared by the role search and
			' the role-group search.
			Dim nameFilter As DataMapper.DMPAttributes.FilterItem = DataMapper.Filter.CreateFilter(DataMapper.Expressions.CreateFilter("Name", DataMapper.DMPAttributes.Interfaces.IListFilter.CompareType.Like, q, True))
			nameFilter.AndFilter.Add(DataMapper.Filter.CreateFilter(DataMapper.Expressions.CreateFilter("Id", DataMapper.DMPAttributes.Interfaces.IListFilter.CompareType.GreaterOrEqual, -1, True)))

			If t.ToUpper.Contains("G") Then
				Dim roles = AccessManagement.RoleManager.RoleManagement.ListRoles(Nothing, nameFilter, 100, 0, Nothing)

				If roles IsNot Nothing AndAlso roles.Any Then
					For Each role In roles
						result.Add(role.ToIdentity)
					Next
				End If
			End If

			If t.ToUpper.Contains("P") Then
				Dim roleGroups = AccessManagement.RoleManager.RoleGroupManagement.ListRoleGroups(Nothing, nameFilter, 100, 0, Nothing)

				If roleGroups IsNot Nothing AndAlso roleGroups.Any Then
					For Each rolegroup In roleGroups
						result.Add(rolegroup.ToIdentity)
					Next
				End If
			End If
		End If

		Return JsonContent(result.OrderBy(Function(item) item.Name).Select(Function(item) item).ToArray)
	End Function

	''' <summary>
	''' Decodes the encrypted id and delegates to the integer overload.
	''' </summary>
	Private Function CheckIsEditing(ByVal processId As String) As Boolean
		Dim id As Integer = DrataVia.Library.Encryption.DecNumber(processId)

		Return CheckIsEditing(id)
	End Function

	Private Function CheckIsEditing(ByVal id As Integer) As Boolean
		Dim process = Services.Processo.GetInfo(id)

		Return process.CheckIsEditing()
	End Function

#Region "Mobile"


	Function Authenticate(ByVal userName As String, ByVal password As String) As System.Web.Mvc.ActionResult
		' On success the returned cookie is added to the response, and the client receives true;
		' on failure it receives false.
		Dim cookie = Services.Mobile.Authenticate(userName, password, False)
		Dim result As Boolean

		If cookie Is Nothing Then
			result = False
		Else
			result = True
			Response.Cookies.Add(cookie)
		End If

		Return JsonContent(result)
	End Function

	Function ListInbox(Optional id As Integer = 0) As System.Web.Mvc.ActionResult
		Dim result = Services.Mobile.ListInbox(Settings.CurrentUser.Id, id)

		Return JsonContent(result)
	End Function

	Function ListProcess(Optional id As Integer = 0, Optional showStages As Boolean = False) As System.Web.Mvc.ActionResult
		Dim result As Object = Nothing

		Dim resumos = Services.Configuration.AreaDeTrabalho.ListResumos(Settings.CurrentUser.Id, True, False, False, False)

		' Per-stage rows are produced only when showStages is true. A non-zero id limits both sets
		' to that one process.
		Dim processos = From r In resumos Where showStages = True AndAlso (id = 0 OrElse r.ProcessoId = id) Select New With {.Id = r.ProcessoId, .StageId = r.EtapaId, .StageName = r.NomeEtapa, .ProcessName = r.NomeProcesso, .Total = r.ItemCount}
		' One total row per process, with StageId 0 and an empty StageName, holding the sum of
		' ItemCount over its stages.
		Dim stages = From g In (From r In resumos Where (id = 0 OrElse r.ProcessoId = id) Select r Group By ProcessoId = r.ProcessoId Into g = Group)
					 Select New With {.Id = g.g(0).ProcessoId, .StageId = 0, .StageName = String.Empty, .ProcessName = g.g(0).NomeProcesso, .Total = g.g.Sum(Function(p) p.ItemCount)}

		' Empty stage names sort first, so each process's total row comes before its stage rows.
		' For example, process A with stages X (3) and Y (2) and showStages set gives A total 5,
		' then A X 3, then A Y 2.
		result = processos.Union(stages).OrderBy(Function(p) p.ProcessName).ThenBy(Function(p) p.Id).ThenBy(Function(p) If(p.StageName, String.Empty)).ToArray

		Return JsonContent(result)
	End Function

	Function GetProcessItemStepInfo(ByVal workflowItemId As Integer, ByVal stepId As Integer, ByVal processItemId As Integer) As System.Web.Mvc.ActionResult
		Dim result As ViewModels.MobileItemExecDetail
		' Takes the first stage item of this process item for the given step. If there is none,
		' the reply is null.
		Dim processItem = Services.ItemProcesso.EtapaItem.List(processItemId, stepId, False, 0, Nothing).FirstOrDefault
		If processItem Is Nothing Then Return JsonContent(Nothing)

		result = Services.Mobile.GetItemProcessDetail(workflowItemId, processItem.Id, "b4aa1704-c8b5-46ae-8e70-ce00253ee023", Nothing, 0)
		result.Gps = Services.GPS.ListURLs(processItemId, 0)

		If Not String.IsNullOrWhiteSpace(result.Message) Then
			' Turns br tags into new lines and collapses doubled new lines, then strips the
			' remaining tags and decodes entities. For example, "Hi<br/><b>Ana</b>&amp;co" becomes
			' "Hi", a new line, "Ana&co".
			Dim message As String = System.Text.RegularExpressions.Regex.Replace(result.Message, "(?i)<br.*?>", vbNewLine).Replace($"{vbNewLine}{vbNewLine}", vbNewLine)
			message = System.Text.RegularExpressions.Regex.Replace(message, "(?i)</{0,1}[0-1a-z]+.*?>", String.Empty)
			message = Server.HtmlDecode(message)

			' Dynamic fields are filled in after the HTML has been removed, so the substituted
			' values are not stripped.
			message = TrataParametros(message, result.StepItemId, result.ItemProcessId)

			result.Message = message
		End If


		Return JsonContent(result)
	End Function

	''' <summary>
	''' If anything fails, the error is logged and the text is returned unchanged.
	''' </summary>
	Private Function TrataParametros(texto As String, etapaItemId As Integer, itemProcessoId As Integer) As String
		Dim retorno As String = texto

		Try
			Dim item As Objects.Interfaces.IWItemProcesso
			item = Services.ItemProcesso.GetInfo(itemProcessoId)
			Dim ItemParametro As New Objects.Execucao.ItemParametro With {.EtapaItem = Services.ItemProcesso.EtapaItem.GetInfo(etapaItemId, Nothing), .ItemProcesso = item}
			retorno = Services.Tools.TrataCamposDinamicos(texto, ItemParametro)
		Catch ex As Exception
			Events.Raise(EventTypes.Reject, "LorvavexServicesController.TrataParametros", ex.ToString, EventCodes.DefaultException, Nothing)
		End Try

		Return retorno
	End Function


	Function ExecuteWorkflow(ByVal stepItemId As Integer, ByVal decisionId As Integer) As System.Web.Mvc.ActionResult
		Dim bReturn As String = Nothing
		bReturn = ExecWorkflow(stepItemId, decisionId)

		Return JsonContent(bReturn)
	End Function

	''' <summary>
	''' Returns only what the completion handler stored by the time the manager's ExecWorkflow
	''' returns. If the event has not fired by then, the result is Nothing.
	''' </summary>
	Public Shared Function ExecWorkflow(ByVal stepItemId As Integer, ByVal decisionId As Integer) As String
		Dim execucao As New ExecucaoItem(stepItemId, decisionId)

		execucao.ExecWorkflow()
		Return execucao.ExecutionResult
	End Function


	''' <summary>
	''' Holds the step item and decision for one run, and receives the status through the manager's
	''' completion event.
	''' </summary>
	Private Class ExecucaoItem
		Private _stepItemId As Integer
		Private _decisionId As Integer
		Private _ExecutionResult As String
		Public Property ExecutionResult() As String
			Get
				Return _ExecutionResult
			End Get
			Set(ByVal value As String)
				_ExecutionResult = value
			End Set
		End Property

		Public Sub New(ByVal stepItemId As Integer, ByVal decisionId As Integer)
			_stepItemId = stepItemId
			_decisionId = decisionId
		End Sub

		Public Sub ExecWorkflow()
			Dim Manager As New Services.Manager(Settings.CurrentUser.Id, Constantes.InterfaceType.Web_Mobile)
			' The handler is attached before the item is queued and run, so a completion event
			' raised during the run is not missed.
			AddHandler Manager.ProcessamentoFinalizado, AddressOf ManagerProcessamentoFinalizado

			Manager.AddItem(_stepItemId, _decisionId)
			Manager.ExecWorkflow()
		End Sub

		Private Sub ManagerProcessamentoFinalizado(ReturnMessage As String)
			' The message is deserialized into a processing result, and only the first item's
			' status is kept, as text.
			Dim oRetorno As Execucao.RetornoProcessamento = Library.Objects.GetObjectFromString(GetType(Execucao.RetornoProcessamento), ReturnMessage)
			Me.ExecutionResult = oRetorno.Items(0).StatusRetorno.ToString()
		End Sub
	End Class

	<ActionName("StartItem")>
	<HttpPost>
	Public Function StartItem(ByVal startParams As LorvavexItemStart) As System.Web.Mvc.ActionResult
		' Starting an item is delegated entirely to a new LorvavexProcessExec, and its reply is
		' serialized as is.
		Return JsonContent(New Services.LorvavexProcessExec().StartRequest(startParams))
	End Function

#End Region
End Class
