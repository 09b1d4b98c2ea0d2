Imports System.Web
Imports DrataVia.AccessManagement.AdvancedManagement
Imports DrataVia.WFWorkflow.Objects
Imports Services = DrataVia.WFWorkflow.Services
Imports Xunit
Imports WFO = DrataVia.WFWorkflow.Objects

Namespace Workflow

    ''' <summary>
    ''' The periodic tasks' jobs over the database (db/58_workflow_tasks.sql): item execution and re-execution take
    ''' the scheduled actions that are due and run each once; the markers update keeps the marker results whose
    ''' executors the work area lists.
    ''' </summary>
    Public Class WorkflowTasksTests
        Inherits UsersTest

        ''' <summary>A process "Início" -> "Pedido" with an item started; returns the item.</summary>
        Private Shared Function StartItem(userId As Integer, Optional markerName As String = Nothing) As WFO.ItemProcesso
            Dim proc As New WFO.Processo With {.Nome = "Tasks " & Guid.NewGuid().ToString("N").Substring(0, 6), .AreaId = 1, .Ativo = True, .Alias = "tasks"}
            Services.Processo.Create(proc)
            Dim nodes = {New Node With {.ProcessId = proc.Id, .ModuleGuid = Constantes.ClassIds.Inicio, .Title = "Início"},
                         New Node With {.ProcessId = proc.Id, .ModuleGuid = Constantes.ClassIds.Etapa, .Title = "Pedido"}}
            For Each n In nodes
                n.Ports = {New NodePort With {.IsInputPort = True, .Title = "in"}, New NodePort With {.IsInputPort = False, .Title = "out"}}
                Services.Processo.Configuration.Node.Create(n)
            Next
            Services.Processo.Configuration.NodeLink.Create(New NodeLink With {.OriginPortId = nodes(0).Ports.First(Function(p) Not p.IsInputPort).Id,
                                                                               .DestinationPortId = nodes(1).Ports.First(Function(p) p.IsInputPort).Id})
            If markerName IsNot Nothing Then
                Dim request = Services.Processo.Configuration.Etapa.List(proc.Id).Single(Function(s) s.Nome = "Pedido")
                Services.Configuration.Marker.Create(New WFO.Marker With {.NodeId = nodes(1).Id, .Nome = markerName, .Valor = "Em pedido", .ProcessId = proc.Id,
                                                                          .Componente = Constantes.ComponenteProcesso.Etapa, .IdComponente = request.Id})
            End If
            Dim mgr As New Services.Manager(userId, Constantes.InterfaceType.API)
            mgr.CreateItem(userId, proc.Id, 0, proc.AreaId, "Pedido de compra", 1)
            Dim item As WFO.ItemProcesso = mgr.CurrentItem.ExecParams.ItemInfo.ItemProcesso
            mgr.ExecWorkflow()
            Return item
        End Function

        ''' <summary>An action of the item that only sets its status, due at the time, in the state given.</summary>
        Private Shared Function Schedule(item As WFO.ItemProcesso, status As String, due As Date, state As Constantes.StatusAcao) As Integer
            Dim action As New AcaoItem With {.ItemProcessoId = item.Id, .Execucao = due, .Nome = status, .Tipo = Constantes.TipoAcao.Nenhuma,
                                             .Parametro = $"<CHSTATUS>{status}</CHSTATUS>", .Status = state}
            DrataVia.DataMapper.DBContext.AddItem(action)
            Return action.Id
        End Function

        Private Shared Function StatusOf(item As WFO.ItemProcesso) As String
            Return Services.ItemWorkflow.GetInfo(item.Item.Id).Status
        End Function

        <Fact>
        Public Sub ExecutionTaskRunsTheDueActionOnceAndLeavesTheLaterOne()
            Dim item As WFO.ItemProcesso = StartItem(SignInNewUser("wft"))
            Dim due As Integer = Schedule(item, "Em análise", Now.AddMinutes(-1), Constantes.StatusAcao.Nova)
            Dim later As Integer = Schedule(item, "Atrasado", Now.AddHours(1), Constantes.StatusAcao.Nova)

            Call New Services.ExecWorkflow().Execute()

            Assert.Equal("Em análise", StatusOf(item))
            Assert.Null(DrataVia.DataMapper.DBContext.GetItem(Of AcaoItem)(due))
            Assert.Equal(Constantes.StatusAcao.Nova, DrataVia.DataMapper.DBContext.GetItem(Of AcaoItem)(later).Status)
        End Sub

        <Fact>
        Public Sub ReexecutionTaskRunsOnlyTheActionsToRunAgain()
            Dim item As WFO.ItemProcesso = StartItem(SignInNewUser("wft"))
            Dim again As Integer = Schedule(item, "Repetida", Now.AddMinutes(-5), Constantes.StatusAcao.FalhaTentarNovamente)
            Dim failed As Integer = Schedule(item, "Falhou", Now.AddMinutes(-5), Constantes.StatusAcao.Erro)

            Call New Services.ReexecuteTasks().Execute()

            Assert.Equal("Repetida", StatusOf(item))
            Assert.Null(DrataVia.DataMapper.DBContext.GetItem(Of AcaoItem)(again))
            Assert.Equal(Constantes.StatusAcao.Erro, DrataVia.DataMapper.DBContext.GetItem(Of AcaoItem)(failed).Status)
        End Sub

        <Fact>
        Public Sub MarkerUpdateListsTheStepsExecutorAmongTheMarkersExecutors()
            Dim userId As Integer = SignInNewUser("wft")
            Dim name As String = "Fase" & Guid.NewGuid().ToString("N").Substring(0, 6).ToUpper()
            StartItem(userId, name)

            Call New Services.MarkersProxy().UpdateMarkerValues(name)

            ' the update runs on a task of its own
            Dim executors As IEnumerable(Of String) = Nothing
            For i As Integer = 1 To 50
                executors = DrataVia.WFWorkflow.Domain.Markers.Values.List("MKR:" & name & "EXEC").Select(Function(v) v.Value).ToArray()
                If executors.Any() Then Exit For
                Threading.Thread.Sleep(100)
            Next
            Assert.Equal({DrataVia.WFWorkflow.Domain.Tools.Dados.GetUserName(userId)}, executors)
        End Sub

        <Fact>
        Public Sub WorkAreaCountsTheOwnersItemAndTheItemOfTheProcessAnObserverWatches()
            Dim watcher As String = NewLogin("wfobs")
            Dim watcherId As Integer = CInt(CreateUser(watcher, "Secret#123").ProviderUserKey)
            Dim role = NewRole(NewLogin("Auditoria"))
            NewRequest()
            Security.Roles.AddUserToRole(watcher, role.Name)
            Dim ownerId As Integer = SignInNewUser("wft")
            Dim item As WFO.ItemProcesso = StartItem(ownerId)
            DrataVia.WFWorkflow.Domain.Observador.Create(New Observador With {.ProcessoId = item.ProcessoId, .Nome = "Auditoria", .ListaAcesso = role.Id & ";"})

            Assert.Equal(1, Services.Configuration.AreaDeTrabalho.GetMyItemsCount(ownerId, False))
            Assert.Equal(item.ProcessoId, Services.Listagens.MeusProcessos.ListProcessos(ownerId).Single().Id)
            Assert.Equal(1, Services.Configuration.AreaDeTrabalho.GetOutlookCount(watcherId, True))
            Assert.Equal(0, Services.Configuration.AreaDeTrabalho.GetOutlookCount(ownerId, True))
            Assert.Equal(0, Services.Configuration.AreaDeTrabalho.GetMyItemsCount(watcherId, True))
        End Sub

    End Class

End Namespace
