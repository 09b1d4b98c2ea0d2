Imports System.Web
Imports DrataVia.AccessManagement.AdvancedManagement
Imports DrataVia.WFWorkflow.Objects
Imports Services = DrataVia.WFWorkflow.Services
Imports Xunit
Imports WFO = DrataVia.WFWorkflow.Objects

Namespace Workflow

    ''' <summary>
    ''' The workflow control panel and the pending counters over the database (db/59_workflow_panel.sql): a started
    ''' item is listed under its process and its step with the SLA the engine gave it, and counted among the
    ''' pendencies of its owner.
    ''' </summary>
    Public Class WorkflowPanelTests
        Inherits UsersTest

        ''' <summary>A process "Início" -> "Pedido" without managers with an item started, after an SLA level that marks delay.</summary>
        Private Shared Function StartItem(userId As Integer) As WFO.ItemProcesso
            Services.Processo.Configuration.SLA.Create(New EtapaSla With {.Nome = "Atraso " & Guid.NewGuid().ToString("N").Substring(0, 6),
                                                                          .Cor = "#FF0000", .Ordem = 0, .GeraAtraso = True})
            Dim proc As New WFO.Processo With {.Nome = "Painel " & Guid.NewGuid().ToString("N").Substring(0, 6), .AreaId = 1, .Ativo = True, .Alias = "painel"}
            Services.Processo.Create(proc)
            Dim nodes = {New Node With {.ProcessId = proc.Id, .ModuleGuid = Constantes.ClassIds.Inicio, .Title = "Início"},
                         New Node With {.ProcessId = proc.Id, .ModuleGuid = Constantes.ClassIds.Etapa, .Title = "Pedido"}}
            For Each n In nodes
                n.Ports = {New NodePort With {.IsInputPort = True, .Title = "in"}, New NodePort With {.IsInputPort = False, .Title = "out"}}
                Services.Processo.Configuration.Node.Create(n)
            Next
            Services.Processo.Configuration.NodeLink.Create(New NodeLink With {.OriginPortId = nodes(0).Ports.First(Function(p) Not p.IsInputPort).Id,
                                                                               .DestinationPortId = nodes(1).Ports.First(Function(p) p.IsInputPort).Id})
            ' no managers: the panel's manager check (behind the licence in a running site) lets everyone in
            Dim saved As WFO.Processo = DrataVia.DataMapper.DBContext.GetItem(Of WFO.Processo)(proc.Id)
            saved.Gestores = String.Empty
            DrataVia.DataMapper.DBContext.UpdateItem(saved)
            Dim mgr As New Services.Manager(userId, Constantes.InterfaceType.API)
            mgr.CreateItem(userId, proc.Id, 0, proc.AreaId, "Pedido de compra", 1)
            Dim item As WFO.ItemProcesso = mgr.CurrentItem.ExecParams.ItemInfo.ItemProcesso
            mgr.ExecWorkflow()
            Return item
        End Function

        <Fact>
        Public Sub ControlPanelListsTheStartedItemUnderItsProcessAndStepWithItsSLA()
            Dim item As WFO.ItemProcesso = StartItem(SignInNewUser("wfp"))
            Dim sla As EtapaSla = Services.Processo.Configuration.SLA.GetInfo(Services.ItemProcesso.GetInfo(item.Id).SLAAtual)

            Dim process = Services.Listagens.PainelControle.ListProcessData({item.ProcessoId}, Nothing, True).Single()
            Assert.Equal(item.ProcessoId, process.ProcessId)
            Assert.Equal(1, process.ItemsCount)
            Assert.Equal(1, process.PendenciesCount)
            Assert.Equal(sla.Nome, process.ProcessSLAName)

            Dim stepRow = Services.Listagens.PainelControle.ListProcessStepData(item.ProcessoId).Single()
            Assert.Equal("Pedido", stepRow.StepName)
            Assert.Equal(sla.Id, stepRow.ProcessSLAId)
            Assert.Equal(1, stepRow.PendenciesCount)
            ' the SLA bands of the panel count the item in its own band only
            Dim bands = Services.Listagens.PainelControle.ListProcessSLAData({item.ProcessoId}, Nothing, False)
            Assert.Equal(1, bands.Single(Function(b) b.ProcessSLAId = sla.Id).ItemsCount)
            Assert.Equal(1, bands.Sum(Function(b) b.ItemsCount))
        End Sub

        <Fact>
        Public Sub PendingCountersCountTheOwnersOpenItemInItsSLALevel()
            Dim userId As Integer = SignInNewUser("wfp")
            Dim item As WFO.ItemProcesso = StartItem(userId)
            Dim stepSLAId As Integer = Services.Listagens.PainelControle.ListProcessStepData(item.ProcessoId).Single().StepSLAId

            ' the step is attached to its creator: one pendency of "mine" in the step's SLA level
            Dim counter = Services.Pendencies.ListBySLA(userId).Single()
            Assert.Equal("mine", counter.CounterType)
            Assert.Equal(stepSLAId, counter.Id)
            Assert.Equal(1, counter.Total)
            Assert.Equal(1, Services.Pendencies.CountOverTime(userId).Mine)

            Dim otherId As Integer = SignInNewUser("wfp")
            Assert.Empty(Services.Pendencies.ListBySLA(otherId))
            Assert.Equal(0, Services.Pendencies.CountOverTime(otherId).Mine)
        End Sub

    End Class

End Namespace
