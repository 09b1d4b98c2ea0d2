/*
 * Plain data shapes for policies: a policy holds scenarios, each scenario holds conditions, and
 * PolicyModuleConfigDTO pairs a repository id and policy alias with parameter values.
 */
using System.Collections.Generic;
using Lorvavex.APIs.Models.Interfaces;

namespace Lorvavex.APIs.Models.Rules
{
    /// <summary>
    /// The same shape as PolicyRequest, without its Delete flag.
    /// </summary>
    public class PolicyDTO : IPolicy
    {
        public string Name { get; set; }
        public string Alias { get; set; }
        public ScenarioDTO[] Scenarios { get; set; }
    }

    public class ScenarioDTO
    {
        public string Name { get; set; }
        public int Order { get; set; }
        public ConditionDTO[] Conditions { get; set; }
        public int MinValidConditions { get; set; }
        public string Result { get; set; }
        public string ResultDescription { get; set; }
    }

    public class ConditionDTO
    {
        public int RuleId { get; set; }
        public int Order { get; set; }
        public bool CausesScenarioFailure { get; set; }
        public int PassScoringValue { get; set; }
        public int FailScoringValue { get; set; }
    }

    /// <summary>
    /// The policy an activity of the policy module runs, with its parameter values by name.
    /// </summary>
    public class PolicyModuleConfigDTO
    {
        public int PolicyRepositoryId { get; set; }
        public string PolicyAlias { get; set; }
        /// <summary>
        /// Each value is text keyed by parameter name, whereas PolicyModuleConfigRequest sends
        /// RuleParameterRequest objects whose DefaultValue is an object.
        /// </summary>
        public Dictionary<string, string> ParameterValues { get; set; }
    }
}
