' Tests the rules engine directly, without HTTP. Single- and multi-part rules are evaluated by
' RulesEngine.ExecuteRule from a dictionary of given values and one of defaults. Rule and policy
' repositories are then created, versioned and read back through the Managers classes and the
' RuleManagement and PolicyManagement services. OnePart, AdultRule, NewRuleRepository and
' NewPolicyRepository build the fixtures; repositories get fresh GUID identifiers so each test
' finds its own rows. Policy runs need Licence.Grant to be active, and the policy repository
' refers to the rule repository's rule 1 (age >= 18).
Imports DrataVia.WFWorkflow.Objects.Abstractions
Imports DrataVia.WFWorkflow.Objects.Schema
Imports Lorvavex.Workflow.Rules.Domain
Imports Lorvavex.Workflow.Rules.Engine
Imports Lorvavex.Workflow.Rules.Objects
Imports Newtonsoft.Json
Imports Xunit
Imports Managers = Lorvavex.Workflow.Rules.Managers

Namespace Rules

    ''' <summary>
    ''' The rules engine (Lorvavex.Workflow.Rules): a rule's parts, filled from the given values or the repository
    ''' defaults, are evaluated as an NCalc expression; rule and policy repositories are kept by
    ''' version in the WFWorkflow database. The management entry points and the policy run stand
    ''' behind the Rules Engine licence (the policy module's identifier): a run is tried behind it (Licence.Grant).
    ''' </summary>
    Public Class RulesEngineTests

        ''' <summary>
        ''' The exact message a policy run throws when no licence is granted; the test compares it
        ''' in full.
        ''' </summary>
        Private Const LicenceRefused As String = "The license for the Rules Engine Module was not found!"

        ''' <summary>
        ''' A one-entry dictionary; the engine reads the key without braces, so "age" here feeds
        ''' "{age}" in a rule.
        ''' </summary>
        Private Shared Function Values(name As String, value As Object) As Dictionary(Of String, Object)
            Return New Dictionary(Of String, Object) From {{name, value}}
        End Function

        ''' <summary>
        ''' An empty dictionary: passed as the given values it makes the rule fall back to the
        ''' defaults, and passed as the defaults it leaves only the given values.
        ''' </summary>
        Private Shared Function NoValues() As Dictionary(Of String, Object)
            Return New Dictionary(Of String, Object)
        End Function

        ''' <summary>
        ''' A single-part rule with Id 1 and Order 1; the Id matters because the policies below
        ''' refer to rule 1 by RuleId.
        ''' </summary>
        Private Shared Function OnePart(op As String, variable As String, param1 As String, type As SchemaPropertyType) As Rule
            Return New Rule With {.Id = 1, .Alias = "r", .Content = {
                New RulePart With {.Order = 1, .OperatorAlias = op, .Variable = variable, .Param1 = param1, .ParamsType = type}}}
        End Function

        ' {age} >= 18
        Private Shared Function AdultRule() As Rule
            Return OnePart(">=", "{age}", "18", SchemaPropertyType.Integer)
        End Function

        ''' <summary>
        ''' 25 &gt;= 18 passes and 15 &gt;= 18 fails.
        ''' </summary>
        <Fact>
        Public Sub ExecuteRule_ComparesTheGivenValue()
            Assert.True(RulesEngine.ExecuteRule(AdultRule(), Values("age", 25), NoValues(), Nothing))
            Assert.False(RulesEngine.ExecuteRule(AdultRule(), Values("age", 15), NoValues(), Nothing))
        End Sub

        <Fact>
        Public Sub ExecuteRule_ComparesATextWithAnApostrophe()
            ' The apostrophe in Param1 must not break the quoted text in the expression: the exact
            ' value passes and a shorter one fails.
            Dim sameName = OnePart("==", "{surname}", "O'Brien", SchemaPropertyType.String)
            Assert.True(RulesEngine.ExecuteRule(sameName, Values("surname", "O'Brien"), NoValues(), Nothing))
            Assert.False(RulesEngine.ExecuteRule(sameName, Values("surname", "Brien"), NoValues(), Nothing))
        End Sub

        <Fact>
        Public Sub ExecuteRule_WithoutAValueTakesTheDefault()
            ' With no given value, the default supplies age: 30 passes and 12 fails.
            Assert.True(RulesEngine.ExecuteRule(AdultRule(), NoValues(), Values("age", 30), Nothing))
            Assert.False(RulesEngine.ExecuteRule(AdultRule(), NoValues(), Values("age", 12), Nothing))
        End Sub

        ' ({state} IN [SP;RJ] && {since} < 2022-01-01)
        <Fact>
        Public Sub ExecuteRule_JoinsListAndDateParts()
            ' Three parts at the same level form one group: an IN part, an operator-only part
            ' carrying && with no variable, and a date comparison, in Order. State "rj" matches RJ
            ' in [SP;RJ] despite the case, and 2021-06-30 is before 2022-01-01, so the rule
            ' passes.
            Dim rule As New Rule With {.Id = 2, .Content = {
                New RulePart With {.Order = 1, .Level = 1, .OperatorAlias = "IN", .Variable = "{state}", .Param1 = "[SP;RJ]", .ParamsType = SchemaPropertyType.String},
                New RulePart With {.Order = 2, .Level = 1, .OperatorAlias = "&&"},
                New RulePart With {.Order = 3, .Level = 1, .OperatorAlias = "<", .Variable = "{since}", .Param1 = "2022-01-01", .ParamsType = SchemaPropertyType.Date}}}
            Dim values As New Dictionary(Of String, Object) From {{"state", "rj"}, {"since", "2021-06-30"}}
            Assert.True(RulesEngine.ExecuteRule(rule, values, NoValues(), Nothing))
            ' Only the state changes, on the same dictionary, so the IN part alone causes the
            ' failure of the whole conjunction.
            values("state") = "MG"
            Assert.False(RulesEngine.ExecuteRule(rule, values, NoValues(), Nothing))
        End Sub

        <Fact>
        Public Sub CustomFunctions_InNotInContainsNullNotNull()
            Dim inList = OnePart("IN", "{state}", "[SP;RJ]", SchemaPropertyType.String)
            ' Matching trims and ignores case, so " Rj " is found in [SP;RJ].
            Assert.True(RulesEngine.ExecuteRule(inList, Values("state", " Rj "), NoValues(), Nothing))
            Assert.False(RulesEngine.ExecuteRule(inList, Values("state", "MG"), NoValues(), Nothing))

            Dim notIn = OnePart("NOTIN", "{state}", "[SP;RJ]", SchemaPropertyType.String)
            ' NOTIN is IN's opposite: MG lies outside and passes, while sp counts as SP and fails.
            Assert.True(RulesEngine.ExecuteRule(notIn, Values("state", "MG"), NoValues(), Nothing))
            Assert.False(RulesEngine.ExecuteRule(notIn, Values("state", "sp"), NoValues(), Nothing))

            ' CONTAINS takes the list first: the variable holds the list, the parameter the value.
            Dim contains = OnePart("CONTAINS", "{tags}", "vip", SchemaPropertyType.String)
            ' The value is a list separated by |; vip is found in gold|VIP despite the case, while
            ' gold|new lacks it.
            Assert.True(RulesEngine.ExecuteRule(contains, Values("tags", "gold|VIP"), NoValues(), Nothing))
            Assert.False(RulesEngine.ExecuteRule(contains, Values("tags", "gold|new"), NoValues(), Nothing))

            ' A number's default (0) counts as not given.
            Dim isNull = OnePart("NULL", "{amount}", Nothing, SchemaPropertyType.Integer)
            ' With no given amount, the default 0 is used and counts as null, so NULL passes; a
            ' given 7 is not null.
            Assert.True(RulesEngine.ExecuteRule(isNull, NoValues(), Values("amount", 0), Nothing))
            Assert.False(RulesEngine.ExecuteRule(isNull, Values("amount", 7), NoValues(), Nothing))

            Dim notNull = OnePart("NOTNULL", "{amount}", Nothing, SchemaPropertyType.Integer)
            ' NOTNULL mirrors NULL: 7 passes, and the default 0 fails.
            Assert.True(RulesEngine.ExecuteRule(notNull, Values("amount", 7), NoValues(), Nothing))
            Assert.False(RulesEngine.ExecuteRule(notNull, NoValues(), Values("amount", 0), Nothing))
        End Sub

        <Fact>
        Public Sub ExecuteRule_ABrokenRuleNeverPasses()
            ' An empty list gives false for IN and NOTIN alike; an expression that is no boolean too.
            Assert.False(RulesEngine.ExecuteRule(OnePart("NOTIN", "{state}", "[SP;RJ]", SchemaPropertyType.String), Values("state", ""), Values("state", ""), Nothing))
            ' An alias of "1 + 1" with no variable gives a numeric expression; its non-boolean
            ' result comes back as false instead of raising.
            Assert.False(RulesEngine.ExecuteRule(New Rule With {.Id = 3, .Content = {New RulePart With {.Order = 1, .OperatorAlias = "1 + 1"}}}, NoValues(), NoValues(), Nothing))
        End Sub

#Region " Repositories "

        ''' <summary>
        ''' A version-1 rule repository in area 1, with an age parameter defaulting to 18 and the
        ''' single adult rule; CreateNew returns the stored repository, whose Id and identifiers the
        ''' tests use.
        ''' </summary>
        Private Shared Function NewRuleRepository() As RuleRepository
            Dim repository As New RuleRepository With {
                .Identifier = Guid.NewGuid().ToString(), .FamilyIdentifier = Guid.NewGuid().ToString(),
                .Name = "Credit " & Guid.NewGuid().ToString("N").Substring(0, 8), .Version = 1, .AreaId = 1,
                .Parameters = {New RuleParameter With {.Name = "age", .DefaultValue = 18, .Type = SchemaPropertyType.Integer}},
                .Rules = {AdultRule()}}
            Return New Managers.RuleRepository().CreateNew(repository)
        End Function

        <Fact>
        Public Sub RuleRepository_IsCreatedAndVersioned()
            Dim created = NewRuleRepository()
            ' A positive Id shows that the database assigned one.
            Assert.True(created.Id > 0)
            Dim management As New RuleManagement()

            ' The newest version is unpublished, so it is the one to edit.
            Dim edit = management.GetCurrentEdit(created.FamilyIdentifier)
            Assert.Equal(created.Id, edit.Id)
            ' Variable, operator and parameter are joined with spaces so one comparison checks
            ' that all three survived storage.
            Assert.Equal("{age} >= 18", edit.Rules.Single().Content.Single().Variable & " " & edit.Rules.Single().Content.Single().OperatorAlias & " " & edit.Rules.Single().Content.Single().Param1)
            Assert.Equal("age", edit.Parameters.Single().Name)

            ' A new version copies the content under a new identifier, in the same family.
            Dim second = management.GetNewVersion(created.Identifier)
            Assert.Equal(2, second.Version)
            Assert.Equal(created.FamilyIdentifier, second.FamilyIdentifier)
            Assert.NotEqual(created.Identifier, second.Identifier)
            Assert.Null(second.PublishDate)
            ' Once a second draft exists, the family's current edit moves to it.
            Assert.Equal(second.Id, management.GetCurrentEdit(created.FamilyIdentifier).Id)
        End Sub

        <Fact>
        Public Sub RuleRepository_APublishedVersionIsNotEditedInPlace()
            Dim created = NewRuleRepository()
            Dim rules As New Managers.RuleRepository()
            ' Setting a publish date and a publisher, then calling Update, publishes version 1 in
            ' place, keeping its Id.
            created.PublishDate = DateTimeOffset.Now
            created.Publisher = 1
            rules.Update(created)

            ' The edit of a published family is a new draft: a different Id, version 2, no publish
            ' date and publisher 0.
            Dim edit = New RuleManagement().GetCurrentEdit(created.FamilyIdentifier)
            Assert.NotEqual(created.Id, edit.Id)
            Assert.Equal(2, edit.Version)
            Assert.Null(edit.PublishDate)
            Assert.Equal(0, edit.Publisher)
            ' the published version stays the active one while its draft is edited
            Assert.Equal(created.Id, New RuleManagement().GetCurrentActive(created.FamilyIdentifier).Id)
        End Sub

        ''' <summary>
        ''' Links to the given rule repository through RulesRepositoryId; both scenarios refer to
        ''' its rule 1 (age &gt;= 18). Adult passes when the rule holds and scores 10, while Minor
        ''' requires no valid conditions but fails whenever the rule fails.
        ''' </summary>
        Private Shared Function NewPolicyRepository(rules As RuleRepository) As PolicyRepository
            Dim repository As New PolicyRepository With {
                .Identifier = Guid.NewGuid().ToString(), .FamilyIdentifier = Guid.NewGuid().ToString(),
                .Name = "Credit policy", .Version = 1, .AreaId = 1, .RulesRepositoryId = rules.Id, .Type = PolicyType.Analysis,
                .Policies = {New Policy With {.Name = "Credit", .Alias = "credit", .Scenarios = {
                    New Scenario With {.Name = "Adult", .Order = 1, .Result = "Approved", .ResultDescription = "of age",
                        .Conditions = {New Condition With {.RuleId = 1, .Order = 1, .PassScoringValue = 10}}},
                    New Scenario With {.Name = "Minor", .Order = 2, .Result = "Refused", .MinValidConditions = 0,
                        .Conditions = {New Condition With {.RuleId = 1, .Order = 1, .CausesScenarioFailure = True}}}}}}}
            Return New Managers.PolicyRepository().CreateNew(repository)
        End Function

        <Fact>
        Public Sub PolicyRepository_KeepsItsScenariosAndConditions()
            Dim rules = NewRuleRepository()
            Dim created = NewPolicyRepository(rules)
            Dim management As New PolicyManagement()

            Dim edit = management.GetCurrentEdit(created.FamilyIdentifier)
            Assert.Equal(created.Id, edit.Id)
            Assert.Equal(rules.Id, edit.RulesRepositoryId)
            Dim policy = edit.Policies.Single()
            ' Scenarios come back in their Order, Adult before Minor.
            Assert.Equal({"Adult", "Minor"}, policy.Scenarios.Select(Function(s) s.Name))
            Assert.Equal("Approved", policy.Scenarios(0).Result)
            Assert.Equal(10, policy.Scenarios(0).Conditions.Single().PassScoringValue)
            Assert.True(policy.Scenarios(1).Conditions.Single().CausesScenarioFailure)

            ' An export of the same content is found again on import (PolicyModule.ImportFiles).
            Dim exported = JsonConvert.SerializeObject(New ExportedPolicy With {.Policy = New Managers.PolicyRepository().Get(created.Id), .Rule = rules})
            Assert.Equal(created.Id, management.ExistingPolicy(exported, 1).Id)
            ' Changing one scenario result makes the content differ, so no stored policy matches
            ' and Nothing comes back.
            exported = exported.Replace("""Approved""", """Accepted""")
            Assert.Null(management.ExistingPolicy(exported, 1))
        End Sub

        <Fact>
        Public Sub PolicyRun_StopsAtTheFirstScenarioThatPasses()
            Dim created = NewPolicyRepository(NewRuleRepository())
            Using Licence.Grant(Lorvavex.Workflow.Rules.Engine.PolicyModule.ModuleIdentifier)
                ' Age 30 passes Adult, so Minor is never tried and TestedScenarios holds exactly
                ' one entry.
                Dim run = PolicyEngine.ExecutePolicy(created.Id, "credit", Values("age", 30), Nothing)
                Assert.Equal("Credit", run.ExecutedPolicyName)
                Dim adult = Assert.Single(run.TestedScenarios)
                ' Name, outcome, result, description and score are compared together as strings;
                ' 10 is Adult's PassScoringValue.
                Assert.Equal({"Adult", "True", "Approved", "of age", "10"}, {adult.Name, adult.Passed.ToString(), adult.Result, adult.Description, adult.Score.ToString()})

                ' a minor passes neither: the second scenario's condition fails it
                run = PolicyEngine.ExecutePolicy(created.Id, "credit", Values("age", 15), Nothing)
                ' Age 15 fails Adult, so Minor is tried in its Order; although its
                ' MinValidConditions is 0, its failing condition still fails it.
                Assert.Equal({"Adult", "Minor"}, run.TestedScenarios.Select(Function(s) s.Name))
                Assert.DoesNotContain(run.TestedScenarios, Function(s) s.Passed)
            End Using
            ' without the licence the run is refused
            Assert.Equal(LicenceRefused, Assert.Throws(Of Exception)(Sub() PolicyEngine.ExecutePolicy(created.Id, "credit", Values("age", 30), Nothing)).Message)
        End Sub

        <Fact>
        Public Sub PolicyRun_AFailedConditionThatCausesScenarioFailureFailsTheScenario()
            Dim rules = NewRuleRepository()
            ' A second rule, age >= 0, gets Id 2 and is saved into the same repository with
            ' Update, so the policy can refer to both rules.
            Dim anyAge = OnePart(">=", "{age}", "0", SchemaPropertyType.Integer)
            anyAge.Id = 2
            rules.Rules = {AdultRule(), anyAge}
            Call New Managers.RuleRepository().Update(rules)
            ' One scenario needing one valid condition: rule 1 may cause failure, and rule 2
            ' passes for any nonnegative age.
            Dim created = New Managers.PolicyRepository().CreateNew(New PolicyRepository With {
                .Identifier = Guid.NewGuid().ToString(), .FamilyIdentifier = Guid.NewGuid().ToString(),
                .Name = "Adults only", .Version = 1, .AreaId = 1, .RulesRepositoryId = rules.Id, .Type = PolicyType.Analysis,
                .Policies = {New Policy With {.Name = "Adults", .Alias = "adults", .Scenarios = {
                    New Scenario With {.Name = "Adult", .Order = 1, .Result = "Approved", .MinValidConditions = 1, .Conditions = {
                        New Condition With {.RuleId = 1, .Order = 1, .CausesScenarioFailure = True},
                        New Condition With {.RuleId = 2, .Order = 2}}}}}}})
            Using Licence.Grant(Lorvavex.Workflow.Rules.Engine.PolicyModule.ModuleIdentifier)
                ' one passing condition meets the minimum, but the failed one that causes failure fails the scenario
                Assert.False(PolicyEngine.ExecutePolicy(created.Id, "adults", Values("age", 15), Nothing).TestedScenarios.Single().Passed)
                ' Age 30 passes both conditions, so the scenario passes.
                Assert.True(PolicyEngine.ExecutePolicy(created.Id, "adults", Values("age", 30), Nothing).TestedScenarios.Single().Passed)
            End Using
        End Sub

        <Fact>
        Public Sub PolicyModule_ReturnsItsErrorInsteadOfThrowing()
            Dim activity As New DrataVia.WFWorkflow.Objects.Atividade With {.Id = 1}
            Dim module1 As New Lorvavex.Workflow.Rules.Engine.PolicyModule()

            ' The context has only an activity with Id 1 and no configuration. Execute returns a
            ' result with Error status that carries the exception, and ExecException is read
            ' through IModuleExecutionError.
            Dim result = module1.Execute(New DrataVia.WFWorkflow.Domain.Engine.ModuleExecutionContext(Nothing, Nothing, Nothing, activity, Nothing))
            Assert.Equal(Enums.ModuleReturnStatus.Error, result.Status)
            Assert.Equal("Cannot find configuration for policy module activity!", DirectCast(result, IModuleExecutionError).ExecException.Message)
        End Sub

#End Region

    End Class

End Namespace
