/*
 * Runs a policy from a repository against a set of parameter values and reports which scenario
 * matched. ExecutePolicy loads the repository through GetPolicyRepInfo and finds the policy by
 * alias with GetPolicyInfo. It then walks the policy's scenarios in Order, evaluating each
 * scenario's conditions through RulesEngine.ExecuteRule, until one scenario passes. Every scenario
 * tried is recorded as a ScenarioResult with its score and per-condition outcomes, and
 * PolicyExecutionResult carries them back to the caller. The two static managers are shared by
 * every call.
 */
using System;
using System.Linq;
using System.Collections.Generic;
using DrataVia.Library;
using Lorvavex.Workflow.Rules.Objects;
using DrataVia.WFWorkflow.Domain.Tools;
using DrataVia.Objects;
using Lorvavex.Workflow.Rules.Domain;
using DrataVia.WFWorkflow.Objects.Execucao;
using DrataVia.WFWorkflow.Objects.Schema;
using DrataVia.WFWorkflow.Domain;
using DrataVia.Monitoring;
using Lorvavex.Workflow.Exceptions;

namespace Lorvavex.Workflow.Rules.Engine
{
	public static class PolicyEngine
	{
		public static RuleManagement rules = new RuleManagement();
		public static PolicyManagement policies = new PolicyManagement();

		public static void TestPolicyExecute(int policyid)
		{
			PolicyRepositoryInfo polRep = policies.Get(policyid);
			RuleRepositoryInfo repInfo = rules.Get(polRep.RulesRepositoryId);
			Dictionary<string, object> testValues = new Dictionary<string, object>();
			// Each repository parameter is given its default value; Add throws if two parameters
			// share a name.
			foreach (RuleParameter p in repInfo.Parameters) { testValues.Add(p.Name, p.DefaultValue); };
			foreach (Policy p in polRep.Policies)
			{
				// Every policy in the repository runs with the same test values and no item
				// parameters, and the results are not kept.
				ExecutePolicy(policyid, p.Alias, testValues, null);
			}
		}

		public static PolicyRepositoryInfo GetPolicyRepInfo(int repositoryId)
		{
			var repInfo = policies.Get(repositoryId);
			// Unlike GetPolicyInfo, a missing repository is an exception that stops the caller.
			if (repInfo == null) { throw new Lorvavex.Workflow.Exceptions.NotFoundException(string.Format("The policy repository [{0}] was not found!", repositoryId)); }
			return repInfo;
		}

		public static Policy GetPolicyInfo(PolicyRepositoryInfo polRep, string policyAlias, ItemParametro itemParams)
		{
			policyAlias = Dados.TrataCamposDinamicos(policyAlias, itemParams);
			// Matching ignores case and surrounding spaces, so ' Credit ' finds a policy aliased
			// 'credit'; with duplicate aliases the first in list order wins.
			var polInfo = polRep.Policies.Where(p => p.Alias.ToLower().Trim().Equals(policyAlias.ToLower().Trim())).FirstOrDefault();
			// A missing policy only raises an error event; the null return makes ExecutePolicy
			// report 'N/A' with no scenarios.
			if (polInfo == null)	{Events.Raise(EventTypes.Error, "Rules Engine Execution", string.Format("The policy '{0}' was not found on the repository {1} [{2}]!", policyAlias, polRep.Name, polRep.Id), EventCodes.WF_RULES_ENGINE, null); }
			return polInfo;
		}

		public static PolicyExecutionResult ExecutePolicy(int repositoryId, string policyAlias, Dictionary<string, object> paramValues, ItemParametro itemParams)
		{
			PolicyRepositoryInfo polRep = GetPolicyRepInfo(repositoryId);
			Policy policy = GetPolicyInfo(polRep, policyAlias, itemParams);
			PolicyExecutionResult result = new PolicyExecutionResult();
			// TestedScenarios stays null on this path, which the caller treats as no scenario
			// tested.
			if (policy == null) { result.ExecutedPolicyName = "N/A"; return result; }
            result.ExecutedPolicyName = policy.Name;
			int scount = policy.Scenarios.Count();
			int i = 0;
			bool scenarioFound = false;
			RuleRepositoryInfo repInfo = rules.Get(polRep.RulesRepositoryId);
			List<ScenarioResult> scenarios = new List<ScenarioResult>();
			// Scenarios are tried until the first one passes; later scenarios are never evaluated.
			while (i < scount && !scenarioFound)
			{
				try
				{
					// Sorting again and skipping i picks the i-th scenario by Order on each pass.
					var scenario = policy.Scenarios.OrderBy(s => s.Order).Skip(i).First();
					ScenarioResult scResult = new ScenarioResult();
					scResult.Name = scenario.Name;
					scResult.Score = 0;
					var conditionsOk = 0;
					var conditionPos = 0;
					var failedByCondition = false;
					// c counts the failure-causing conditions; they are evaluated first, in Order,
					// and the other conditions follow.
					int c = scenario.Conditions.Where(s => s.CausesScenarioFailure).Count();
					// A zero minimum means every condition must pass; the count is written back
					// onto the scenario object itself.
					if (scenario.MinValidConditions == 0) { scenario.MinValidConditions = scenario.Conditions.Count(); }
					// For non-scoring policies the loop stops at the first failed failure-causing
					// condition, or once all failure-causing conditions are checked and the
					// minimum of passes is reached. Example: c = 2, five conditions, minimum 3,
					// and both failure-causing conditions pass; the next passing condition brings
					// conditionsOk to 3 and ends the loop. Scoring policies evaluate every
					// condition.
					while (conditionPos < scenario.Conditions.Count() && !failedByCondition && (conditionPos < c || conditionsOk < scenario.MinValidConditions || polRep.Type == PolicyType.Scoring) )
					{
						Condition tc;
						if (conditionPos < c)
							tc = scenario.Conditions.Where(s => s.CausesScenarioFailure).OrderBy(s => s.Order).Skip(conditionPos).First();
						else
							tc = scenario.Conditions.Where(s => !s.CausesScenarioFailure).OrderBy(s => s.Order).Skip(conditionPos - c).First();
						Rule r = repInfo.GetRule(tc.RuleId);
						// A condition pointing at a rule missing from the repository throws; the
						// catch below logs it and moves on to the next scenario.
						if (r == null) { throw new NotFoundException(string.Format("The rule {0} was not found for scenario {1} on policy {2}!", tc.RuleId, scenario.Name, polRep.Name)); }
						Dictionary<string, object> ruleTestValues = new Dictionary<string, object>();
						// Fallback values for every repository parameter are the configured
						// default when it is non-blank or the parameter is enumerable; otherwise
						// they are the default for the schema type.
						if (repInfo.Parameters != null && repInfo.Parameters.Any())
						{
							foreach(RuleParameter p in repInfo.Parameters)
							{
								if(p.Type == SchemaPropertyType.Enumerable || !string.IsNullOrWhiteSpace(p.DefaultValue?.ToString()))
									ruleTestValues.Add(p.Name, p.DefaultValue);
								else
									ruleTestValues.Add(p.Name, SchemaTools.GetDefaultValue(p.Type));
							}
						};
						// Pass and fail both add their scoring value, so a scenario's Score is the
						// sum over the conditions actually evaluated.
						if (RulesEngine.ExecuteRule(r, paramValues, ruleTestValues, itemParams))
						{
							conditionsOk++;
							scResult.Score += tc.PassScoringValue;
							scResult.AddConditionResult(r.Text, true);
						}
						else
						{
							scResult.Score += tc.FailScoringValue;
							scResult.AddConditionResult(r.Text, false);
							// In scoring policies a failed failure-causing condition does not stop
							// the scenario.
							if (tc.CausesScenarioFailure) { failedByCondition = polRep.Type != PolicyType.Scoring; }
						}
						conditionPos++;
					}
					
					// A scenario passes with enough passing conditions and no blocking failure; a
					// scoring policy with exactly one scenario marks it passed regardless, so that
					// its score is reported.
					if ((conditionsOk >= scenario.MinValidConditions && !failedByCondition) || (polRep.Type == PolicyType.Scoring && policy.Scenarios.Count() == 1))
					{
						scResult.Result = scenario.Result != null ? scenario.Result : null;
						scResult.Description = scenario.ResultDescription != null ? scenario.ResultDescription : null;
						scResult.Passed = true;
						scenarioFound = true;
					};
					scenarios.Add(scResult);
				}
				catch (Exception ex)
				{
					// An exception drops this scenario from the results, and the loop continues
					// with the next one.
					Events.Raise(DrataVia.Monitoring.EventTypes.Error, "Lorvavex.RulesEngine.ExecutePolicy", ex.ToString(), EventCodes.WF_RULES_ENGINE);
				}
				i++;
			};
			result.TestedScenarios = scenarios.ToArray();
			return result;
		}
	}

	/// <summary>
	/// Outcome of one ExecutePolicy call: the policy name, or 'N/A' when it was not found, and the
	/// scenarios tried in Order.
	/// </summary>
	public class PolicyExecutionResult
	{
		public string ExecutedPolicyName { get; set; }
		public ScenarioResult[] TestedScenarios { get; set; }
	}

	/// <summary>
	/// Evaluation record of one scenario; Result and Description are set only when the scenario
	/// passes.
	/// </summary>
	public class ScenarioResult
	{
		public string Name { get; set; }
		public bool Passed { get; set; }
        public double Score { get; set; }
        public string Result { get; set; }
		public string Description { get; set; }
		public List<ConditionResult> ConditionsTested { get; set; }
		
		/// <summary>
		/// The list starts empty so AddConditionResult can append without a null check.
		/// </summary>
		public ScenarioResult()
		{
			ConditionsTested = new List<ConditionResult>();
		}

		public void AddConditionResult(string expression, bool result)
		{
			ConditionsTested.Add(new ConditionResult() { Expression = expression, Result = result });
		}
	}

	public class ConditionResult
	{
		public string Expression { get; set; }
		public bool Result { get; set; }
	}
}
