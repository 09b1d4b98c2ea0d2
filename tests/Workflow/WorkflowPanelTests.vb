Imports System.Web
Imports DrataVia.AccessManagement.AdvancedManagement
Imports DrataVia.WFWorkflow.Objects
Imports Services = DrataVia.WFWorkflow.Services
Imports Xunit
Imports WFO = DrataVia.WFWorkflow.Objects

Namespace Workflow

    ''' <summary>
    ''' The pending counters over the database (db/59_workflow_panel.sql): a started item is counted among the
    ''' pendencies of its owner in the SLA level the engine gave its step. (The control panel's own lists ask the
    ''' licence through the process managers' role check, so that job stops at the refusal.)
    ''' </summary>
    Public Class WorkflowPanelTests
        Inherits UsersTest

        ''' <summary>A process "Início" -> "Pedido" with an item started, after an SLA level that marks delay.</summary>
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
            Dim mgr As New Services.Manager(userId, Constantes.InterfaceType.API)
            mgr.CreateItem(userId, proc.Id, 0, proc.AreaId, "Pedido de compra", 1)
            Dim item As WFO.ItemProcesso = mgr.CurrentItem.ExecParams.ItemInfo.ItemProcesso
            mgr.ExecWorkflow()
            Return item
        End Function

        <Fact>
        Public Sub PendingCountersCountTheOwnersOpenItemInItsSLALevel()
            Dim userId As Integer = SignInNewUser("wfp")
            Dim item As WFO.ItemProcesso = StartItem(userId)
            ' the SLA level the engine gave the item's open step
            Dim stepSLAId As Integer = Services.ItemProcesso.EtapaItem.List(item.Id, -1, True).Single().EtapaSla.Id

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
