Imports Xunit
Imports WFD = DrataVia.WFWorkflow.Domain

Namespace Rules

    ''' <summary>
    ''' 037's setup provider registers the workflow modules found in the bin folder that are enabled, when the
    ''' setting Lorvavex.Workflow.EnableRules turns it on. The rules step is enabled only by the Rules Engine's
    ''' licence, which stays in force: without it there is nothing to install.
    ''' </summary>
    Public Class ModuleInstallTests
        Inherits UsersTest

        <Fact>
        Public Sub WithoutTheRulesLicenceSetupHasNothingToInstall()
            NewRequest()
            Dim setup As New Lorvavex.Workflow.Domain.ModuleInstall()
            Assert.False(setup.Enabled)

            Dim policy As New Lorvavex.Workflow.Rules.Engine.PolicyModule()
            Assert.False(policy.Enabled)
            Dim report = setup.ExecuteSetup(Nothing)
            Assert.DoesNotContain(report, Function(r) r.IsError OrElse r.ExecMessage = policy.Title)
            Assert.DoesNotContain(WFD.Modulo.List(), Function(m) m.Guid.Equals(policy.Identifier, StringComparison.InvariantCultureIgnoreCase))
        End Sub

    End Class

End Namespace
