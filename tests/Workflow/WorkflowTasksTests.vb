' Tests the workflow's periodic jobs against the database by building a two-node process in code,
' starting an item through the engine, then calling each job directly and reading back what it
' changed. StartItem is shared by the job tests: it creates the process and its "Início" and
' "Pedido" nodes, links them, and optionally adds deadlines and a marker on "Pedido". It creates
' and runs the item only after these are in place, so the engine finds them when the step opens.
' The on-demand service test instead posts over HTTP to the hosted site.
Imports System.Web
Imports DrataVia.AccessManagement.AdvancedManagement
Imports DrataVia.WFWorkflow.Objects
Imports Services = DrataVia.WFWorkflow.Services
Imports Xunit
Imports WFO = DrataVia.WFWorkflow.Objects

Namespace Workflow

    ''' <summary>
    ''' The periodic tasks' jobs over the database (db/58_workflow_tasks.sql): item execution takes the scheduled
    ''' actions that are due and runs each once; the markers update keeps the marker results whose executors the work
    ''' area lists. (Re-execution takes actions in the state FalhaTentarNovamente, which no code of the program
    ''' writes, so it has no job to try.)
    ''' </summary>
    Public Class WorkflowTasksTests
        Inherits UsersTest

        ''' <summary>
        ''' A process "Início" -> "Pedido" with an item started; returns the item. Deadlines of "Pedido" (each a status the
        ''' item takes at a date and time, as the deadline editor saves it) are scheduled by the engine as the step starts.
        ''' </summary>
        Private Shared Function StartItem(userId As Integer, Optional markerName As String = Nothing, Optional deadlines As Tuple(Of String, Date)() = Nothing) As WFO.ItemProcesso
            ' The six-character Guid suffix keeps process names apart when tests share one
            ' database.
            Dim proc As New WFO.Processo With {.Nome = "Tasks " & Guid.NewGuid().ToString("N").Substring(0, 6), .AreaId = 1, .Ativo = True, .Alias = "tasks"}
            Services.Processo.Create(proc)
            Dim nodes = {New Node With {.ProcessId = proc.Id, .ModuleGuid = Constantes.ClassIds.Inicio, .Title = "Início"},
                         New Node With {.ProcessId = proc.Id, .ModuleGuid = Constantes.ClassIds.Etapa, .Title = "Pedido"}}
            ' Ports are set before Create because the link below reads their Id values after
            ' Create returns.
            For Each n In nodes
                n.Ports = {New NodePort With {.IsInputPort = True, .Title = "in"}, New NodePort With {.IsInputPort = False, .Title = "out"}}
                Services.Processo.Configuration.Node.Create(n)
            Next
            ' Joins the start node's output port to the step's input port, so running the item
            ' moves it into "Pedido".
            Services.Processo.Configuration.NodeLink.Create(New NodeLink With {.OriginPortId = nodes(0).Ports.First(Function(p) Not p.IsInputPort).Id,
                                                                               .DestinationPortId = nodes(1).Ports.First(Function(p) p.IsInputPort).Id})
            ' The step record behind the "Pedido" node; deadlines and the marker hang off it, not
            ' off the node.
            Dim request = Services.Processo.Configuration.Etapa.List(proc.Id).Single(Function(s) s.Nome = "Pedido")
            ' If(deadlines, {}) treats Nothing as no deadlines. Each deadline is a fixed date with
            ' no action (TipoAcao.Nenhuma), so firing it only sets the item's status to the
            ' deadline's own name.
            For Each d In If(deadlines, {})
                Services.Processo.Configuration.Prazo.Create(New WFO.Prazo With {.Etapa = request, .Nome = d.Item1, .PrioridadeId = -1, .Tipo = Constantes.TipoPrazo.Data,
                                                                                 .Valor = d.Item2.ToString("yyyy-MM-dd HH:mm:ss"), .Acao = Constantes.TipoAcao.Nenhuma,
                                                                                 .ParamAcao = "", .Intervalo = "", .Status = d.Item1})
            Next
            If markerName IsNot Nothing Then
                Services.Configuration.Marker.Create(New WFO.Marker With {.NodeId = nodes(1).Id, .Nome = markerName, .Valor = "Em pedido", .ProcessId = proc.Id,
                                                                          .Componente = Constantes.ComponenteProcesso.Etapa, .IdComponente = request.Id})
            End If
            ' The item is read before ExecWorkflow, which opens "Pedido" and schedules the
            ' deadlines as AcaoItem rows.
            Dim mgr As New Services.Manager(userId, Constantes.InterfaceType.API)
            mgr.CreateItem(userId, proc.Id, 0, proc.AreaId, "Pedido de compra", 1)
            Dim item As WFO.ItemProcesso = mgr.CurrentItem.ExecParams.ItemInfo.ItemProcesso
            mgr.ExecWorkflow()
            Return item
        End Function

        Private Shared Function StatusOf(item As WFO.ItemProcesso) As String
            Return Services.ItemWorkflow.GetInfo(item.Item.Id).Status
        End Function

        <Fact>
        Public Sub ExecutionTaskRunsTheDueActionOnceAndLeavesTheLaterOne()
            ' Example: started at 12:00:00, the first action is due at 12:00:10, the second at
            ' 13:00:00, and the sleep below lasts until 12:00:11.
            Dim dueAt As Date = Now.AddSeconds(10)
            Dim item As WFO.ItemProcesso = StartItem(SignInNewUser("wft"), Nothing, {Tuple.Create("Em análise", dueAt), Tuple.Create("Atrasado", Now.AddHours(1))})
            Dim scheduled = Services.ItemProcesso.AcaoItem.List(item.Id).ToArray()
            Assert.Equal({"Atrasado", "Em análise"}, scheduled.Select(Function(a) a.Nome).OrderBy(Function(n) n))
            Dim due As Integer = scheduled.Single(Function(a) a.Nome = "Em análise").Id
            Dim later As Integer = scheduled.Single(Function(a) a.Nome = "Atrasado").Id
            ' Waiting one second past dueAt leaves exactly one action due when the job runs.
            Threading.Thread.Sleep(dueAt.AddSeconds(1) - Now)

            ' Runs one pass of the execution job in this process.
            Call New Services.ExecWorkflow().Execute()

            Assert.Equal("Em análise", StatusOf(item))
            ' A run action's row is deleted rather than marked done, so it cannot run a second
            ' time.
            Assert.Null(DrataVia.DataMapper.DBContext.GetItem(Of AcaoItem)(due))
            ' The action that is not yet due keeps its initial status Nova.
            Assert.Equal(Constantes.StatusAcao.Nova, DrataVia.DataMapper.DBContext.GetItem(Of AcaoItem)(later).Status)
        End Sub

        <Fact>
        Public Sub TheServiceThatRunsTheScheduledActionsOnDemandTurnsAVisitorAway()
            ' TestService.asmx's method, as a visitor of the site calls it
            Dim request = CType(Net.WebRequest.Create($"http://127.0.0.1:{SiteHost.Current.Listen()}/WFContent/Modules/WFWorkflow/TestService.asmx"), Net.HttpWebRequest)
            request.Method = "POST"
            request.ContentType = "text/xml; charset=utf-8"
            request.Headers.Add("SOAPAction", """http://tempuri.org/ExecService""")
            ' Without this the client would follow the redirect, and the Location header checked
            ' below would be lost.
            request.AllowAutoRedirect = False
            ' A SOAP 1.1 envelope that calls ExecService with no arguments.
            Using body As New IO.StreamWriter(request.GetRequestStream())
                body.Write("<soap:Envelope xmlns:soap=""http://schemas.xmlsoap.org/soap/envelope/""><soap:Body><ExecService xmlns=""http://tempuri.org/"" /></soap:Body></soap:Envelope>")
            End Using
            Using answer = request.GetResponse()
                Assert.Equal("/AccessDenied.htm", answer.Headers("Location"))
            End Using
        End Sub

        <Fact>
        Public Sub MarkerUpdateListsTheStepsExecutorAmongTheMarkersExecutors()
            Dim userId As Integer = SignInNewUser("wft")
            ' The upper-cased suffix keeps the marker name unique, and it also forms the key read
            ' below.
            Dim name As String = "Fase" & Guid.NewGuid().ToString("N").Substring(0, 6).ToUpper()
            StartItem(userId, name)

            Call New Services.MarkersProxy().UpdateMarkerValues(name)

            ' the update runs on a task of its own
            Dim executors As IEnumerable(Of String) = Nothing
            ' Polls up to 50 times at 100 ms, about five seconds, and stops at the first non-empty
            ' result.
            For i As Integer = 1 To 50
                executors = DrataVia.WFWorkflow.Domain.Markers.Values.List("MKR:" & name & "EXEC").Select(Function(v) v.Value).ToArray()
                If executors.Any() Then Exit For
                Threading.Thread.Sleep(100)
            Next
            ' The only executor listed is the owner, who holds the open step.
            Assert.Equal({DrataVia.WFWorkflow.Domain.Tools.Dados.GetUserName(userId)}, executors)
        End Sub

        <Fact>
        Public Sub WorkAreaCountsTheOwnersItemAndTheItemOfTheProcessAnObserverWatches()
            Dim watcher As String = NewLogin("wfobs")
            Dim watcherId As Integer = CInt(CreateUser(watcher, "Secret#123").ProviderUserKey)
            Dim role = NewRole(NewLogin("Auditoria"))
            NewRequest()
            ' The watcher receives the observer's rights through this role alone.
            Security.Roles.AddUserToRole(watcher, role.Name)
            Dim ownerId As Integer = SignInNewUser("wft")
            Dim item As WFO.ItemProcesso = StartItem(ownerId)
            ' ListaAcesso holds role ids, each followed by ";".
            DrataVia.WFWorkflow.Domain.Observador.Create(New Observador With {.ProcessoId = item.ProcessoId, .Nome = "Auditoria", .ListaAcesso = role.Id & ";"})

            ' The owner sees one item of its own and none in the outlook count; the watcher sees
            ' the owner's item only through the observer.
            Assert.Equal(1, Services.Configuration.AreaDeTrabalho.GetMyItemsCount(ownerId, False))
            Assert.Equal(item.ProcessoId, Services.Listagens.MeusProcessos.ListProcessos(ownerId).Single().Id)
            Assert.Equal(1, Services.Configuration.AreaDeTrabalho.GetOutlookCount(watcherId, True))
            Assert.Equal(0, Services.Configuration.AreaDeTrabalho.GetOutlookCount(ownerId, True))
            Assert.Equal(0, Services.Configuration.AreaDeTrabalho.GetMyItemsCount(watcherId, True))
        End Sub

    End Class

End Namespace
