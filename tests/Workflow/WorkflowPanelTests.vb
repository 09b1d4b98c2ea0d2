Imports System.Web
Imports DrataVia.AccessManagement.AdvancedManagement
Imports DrataVia.WFWorkflow.Objects
Imports Services = DrataVia.WFWorkflow.Services
Imports Xunit
Imports WFO = DrataVia.WFWorkflow.Objects

Namespace Workflow

    ''' <summary>
    ''' The pending counters over the database (the setup script's wpr_CountPendingBySLA/OverTime): a started item is
    ''' counted among the pendencies of its step's editors in the SLA level the engine gave its step. The control panel's own lists ask the
    ''' licence through the process managers' role check, so their case is handed a licence in force.
    ''' </summary>
    Public Class WorkflowPanelTests
        Inherits UsersTest

        ''' <summary>A process "Início" -> "Pedido" with an item started, after an SLA level that marks delay.</summary>
        Private Shared Function StartItem(userId As Integer, Optional managers As String = Nothing) As WFO.ItemProcesso
            Services.Processo.Configuration.SLA.Create(New EtapaSla With {.Nome = "Atraso " & Guid.NewGuid().ToString("N").Substring(0, 6),
                                                                          .Cor = "#FF0000", .Ordem = 0, .GeraAtraso = True})
            Dim proc As New WFO.Processo With {.Nome = "Painel " & Guid.NewGuid().ToString("N").Substring(0, 6), .AreaId = 1, .Ativo = True, .Alias = "painel", .Gestores = managers}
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
        Public Sub PendingCountersCountTheOpenItemOfItsStepsEditorsInItsSLALevel()
            ' the step's editors are the site's administrators (its default access), of whom the one made here is the last
            Dim adminId As Integer
            NewAdministrator("wfa", adminId)
            Dim userId As Integer = SignInNewUser("wfp")
            Dim item As WFO.ItemProcesso = StartItem(userId)
            ' the SLA level the engine gave the item's open step
            Dim stepSLAId As Integer = Services.ItemProcesso.EtapaItem.List(item.Id, -1, True).Single().EtapaSla.Id

            ' the step is attached to no one: one pendency of the administrator's group in the step's SLA level
            Dim counter = Services.Pendencies.ListBySLA(adminId).Single()
            Assert.Equal("group", counter.CounterType)
            Assert.Equal(stepSLAId, counter.Id)
            Assert.Equal(1, counter.Total)
            ' the owner, no editor of the step, has no pendency, and one unfinished item of its own
            Assert.Empty(Services.Pendencies.ListBySLA(userId))
            Assert.Equal(1, Services.Pendencies.CountOverTime(userId).Mine)
            Assert.Equal(0, Services.Pendencies.CountOverTime(adminId).Mine)
        End Sub

        <Fact>
        Public Sub TwoManagersListTheItemsOfTheirOwnProcesses()
            ' a licence in force for the managers' role check
            Licence.HandIn({})
            Try
                Dim firstId As Integer = SignInNewUser("wfp")
                Dim firstUser As HttpContext = HttpContext.Current
                Dim secondId As Integer = SignInNewUser("wfp")
                Dim secondUser As HttpContext = HttpContext.Current
                Dim first As WFO.ItemProcesso = StartItem(firstId, "u" & firstId)
                Dim second As WFO.ItemProcesso = StartItem(secondId, "u" & secondId)

                HttpContext.Current = firstUser
                Assert.Contains(Services.Listagens.PainelControle.ListItens(sortField:=Nothing), Function(i) i.ItemWorkflowId = first.Item.Id)
                HttpContext.Current = secondUser
                Assert.Contains(Services.Listagens.PainelControle.ListItens(sortField:=Nothing), Function(i) i.ItemWorkflowId = second.Item.Id)
            Finally
                SELVILOR.License.Manager.ResetLicense()
            End Try
        End Sub

    End Class

End Namespace
