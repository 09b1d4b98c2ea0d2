using System.Collections.Generic;
using Lorvavex.APIs.Models.Interfaces;
using Lorvavex.APIs.Models.Rules;
using Lorvavex.Workflow.Rules.Objects;

namespace Lorvavex.APIs.Data.Rules
{
    /// <summary>
    /// One version of a rule repository as the API gives it. Dates are text (StringExtensions),
    /// Policies the names of the policy repositories that use it.
    /// </summary>
    public class RuleRepositoryChild : IRuleRepository
    {
        public int Id { get; set; }
        public string Identifier { get; set; }
        public string FamilyIdentifier { get; set; }
        public string Name { get; set; }
        public string PublishDate { get; set; }
        public int Publisher { get; set; }
        public string PublisherName { get; set; }
        public int Version { get; set; }
        public int AreaId { get; set; }
        public RuleParameter[] Parameters { get; set; }
        public RuleDTO[] Rules { get; set; }
        public string[] Policies { get; set; }
    }

    /// <summary>
    /// A rule repository; in a grouped list, the family's other versions are its Children.
    /// </summary>
    public class RuleRepository : RuleRepositoryChild, IChield<RuleRepositoryChild>
    {
        public List<RuleRepositoryChild> Children { get; set; }
    }

    /// <summary>
    /// One version of a policy repository as the API gives it; Processes are the names of the
    /// processes whose activities run it.
    /// </summary>
    public class PolicyRepositoryChild : IPolicyRepository
    {
        public int Id { get; set; }
        public string Identifier { get; set; }
        public string FamilyIdentifier { get; set; }
        public string Name { get; set; }
        public PolicyType Type { get; set; }
        public bool ShowInferenceResult { get; set; }
        public string PublishDate { get; set; }
        public int Publisher { get; set; }
        public string PublisherName { get; set; }
        public int Version { get; set; }
        public int AreaId { get; set; }
        public int RulesRepositoryId { get; set; }
        public string RulesRepositoryName { get; set; }
        public Policy[] Policies { get; set; }
        public string[] Processes { get; set; }
    }

    /// <summary>
    /// A policy repository; in a grouped list, the family's other versions are its Children.
    /// </summary>
    public class PolicyRepository : PolicyRepositoryChild, IChield<PolicyRepositoryChild>
    {
        public List<PolicyRepositoryChild> Children { get; set; }
    }

    /// <summary>
    /// A published policy repository, as offered to the policy module of an activity.
    /// </summary>
    public class PublishedPolicyRepository
    {
        public int Id { get; set; }
        public string Identifier { get; set; }
        public string FamilyIdentifier { get; set; }
        public string Name { get; set; }
        public int Version { get; set; }
        public int AreaId { get; set; }
        public int RulesRepositoryId { get; set; }
        public Policy[] Policies { get; set; }
    }
}
