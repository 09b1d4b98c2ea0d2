Imports DrataVia.WFWorkflow.Objects
Imports Lorvavex.Workflow.Rules.Domain
Imports Lorvavex.Workflow.Rules.Objects
Imports Xunit
Imports Services = DrataVia.WFWorkflow.Services
Imports WFO = DrataVia.WFWorkflow.Objects

Namespace Rules

    ''' <summary>
    ''' The rules step (Lorvavex.Workflow.Rules' policy module) in a workflow item: registered by the setup's workflow-module install
    ''' (Lorvavex.Workflow's ModuleInstall), configured on its activity as the designer's policy panel saves it (api/policymodule), it
    ''' runs its policy when the item reaches it and sends the item on by the exit of the passing scenario's result.
    ''' The module, like the rules engine, stands behind the Rules Engine licence (its identifier): tried behind it.
    ''' </summary>
    Public Class PolicyStepTests
        Inherits UsersTest

        Private Shared Function AddNode(processId As Integer, classId As String, title As String) As Node
            Dim item As New Node With {.ProcessId = processId, .ModuleGuid = classId, .Title = title,
                                       .Ports = {New NodePort With {.IsInputPort = True, .Title = "in"}, New NodePort With {.IsInputPort = False, .Title = "out"}}}
            Services.Processo.Configuration.Node.Create(item)
            Return item
        End Function

        Private Shared Sub Link(origin As NodePort, destination As Node)
            Services.Processo.Configuration.NodeLink.Create(New NodeLink With {.OriginPortId = origin.Id, .DestinationPortId = destination.Ports.First(Function(p) p.IsInputPort).Id})
        End Sub

        ''' <summary>A published rule repository ({age} >= 18) and a published policy of it whose scenario "Adult" results in "Approved".</summary>
        Private Shared Function PublishedPolicy(areaId As Integer) As PolicyRepositoryInfo
            Dim rules As New RuleManagement()
            Dim ruleRep = rules.Save(New RuleRepositoryInfo With {.AreaId = areaId, .Name = "Idade",
                .Parameters = {New RuleParameter With {.Name = "age", .DefaultValue = 0, .Type = DrataVia.WFWorkflow.Objects.Schema.SchemaPropertyType.Integer}},
                .Rules = {New Rule With {.Id = 1, .Alias = "adult", .Content = {New RulePart With {.Order = 1, .OperatorAlias = ">=", .Variable = "{age}", .Param1 = "18", .ParamsType = DrataVia.WFWorkflow.Objects.Schema.SchemaPropertyType.Integer}}}}})
            rules.Publish(ruleRep.Id)
            Dim policies As New PolicyManagement()
            Dim policyRep = policies.Save(New PolicyRepositoryInfo With {.AreaId = areaId, .Name = "Credito", .RulesRepositoryId = ruleRep.Id, .Type = PolicyType.Analysis,
                .Policies = {New Policy With {.Name = "Credit", .Alias = "credit", .Scenarios = {
                    New Scenario With {.Name = "Adult", .Order = 1, .Result = "Approved", .ResultDescription = "of age", .Conditions = {New Condition With {.RuleId = 1, .Order = 1}}}}}}})
            policies.Publish(policyRep.Id)
            Return policies.Get(policyRep.Id)
        End Function

        <Fact>
        Public Sub PolicyStepSendsTheItemOnByTheScenarioThatPassed()
            Dim area = NewArea("Politica")
            Using Licence.Grant(Lorvavex.Workflow.Rules.Engine.PolicyModule.ModuleIdentifier)
                Dim userId As Integer = SignInNewUser("pol")
                Call New Lorvavex.Workflow.Domain.ModuleInstall().ExecuteSetup("")
                Dim policy = PublishedPolicy(area.Id)

                Dim proc As New WFO.Processo With {.Nome = "Credito " & Guid.NewGuid().ToString("N").Substring(0, 6), .AreaId = area.Id, .Ativo = True, .Alias = "credito"}
                Services.Processo.Create(proc)
                Dim start = AddNode(proc.Id, Constantes.ClassIds.Inicio, "Início")
                Dim rulesStep = AddNode(proc.Id, Lorvavex.Workflow.Rules.Engine.PolicyModule.ModuleIdentifier, "Crédito")
                Dim approved = AddNode(proc.Id, Constantes.ClassIds.Etapa, "Aprovado")
                Dim other = AddNode(proc.Id, Constantes.ClassIds.Etapa, "Analisar")
                Link(start.Ports.First(Function(p) Not p.IsInputPort), rulesStep)
                ' the policy panel's save (api/policymodule/{activity}): the policy and the value of its parameter
                Call New PolicyModule().SaveConfiguration(rulesStep.ActivityId, "Crédito", Nothing,
                    New PolicyModuleConfig With {.PolicyRepositoryId = policy.Id, .PolicyAlias = "credit", .ParameterValues = New Dictionary(Of String, String) From {{"age", "30"}}})
                ' its exits, one a result and one for no scenario, link on to the steps
                Dim ports = DrataVia.WFWorkflow.Domain.Node.ListNodePorts(rulesStep.Id)
                Link(ports.Single(Function(p) p.Title = "Approved"), approved)
                Link(ports.Single(Function(p) p.OutputActivityId > 0 AndAlso p.Title <> "Approved"), other)

                Dim mgr As New Services.Manager(userId, Constantes.InterfaceType.API)
                mgr.CreateItem(userId, proc.Id, 0, proc.AreaId, "Pedido de crédito", 1)
                Dim item As WFO.ItemProcesso = mgr.CurrentItem.ExecParams.ItemInfo.ItemProcesso
                mgr.ExecWorkflow()

                Dim waiting = Services.ItemProcesso.EtapaItem.List(item.Id, -1, True)
                Assert.Equal({"Aprovado"}, waiting.Select(Function(s) Services.Processo.Configuration.Etapa.GetInfo(s.EtapaId).Nome))
                ' the result, kept for the item as the data the activity defines (its attachment, saved with the activity)
                Dim result = Assert.Single(DrataVia.WFWorkflow.Domain.AnexoItem.List(item.Item.Id, -1, True, True), Function(a) a.AliasAtiv = "POLICY_CREDIT")
                Assert.Contains("<RESULT>", result.Content)
                Assert.Contains("<![CDATA[Approved]]>", result.Content)
            End Using
        End Sub

    End Class

End Namespace
