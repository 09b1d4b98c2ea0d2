using System;
using Lorvavex.Workflow.Rules.Objects;

namespace Lorvavex.Workflow.Rules.Interfaces
{
    /// <summary>
    /// Contract for one version of a policy set. RulesRepositoryId links it to the rule repository
    /// its policies evaluate.
    /// </summary>
    public interface IPolicyRepository
    {
        int Id { get; set; }
        string Identifier { get; set; }
        string FamilyIdentifier { get; set; }
        string Name { get; set; }
        int RulesRepositoryId { get; set; }
        /// <summary>
        /// Type of the policy
        /// </summary>
        PolicyType Type { get; set; }
        /// <summary>
        /// Show the result of the infer on the log or not
        /// </summary>
        bool ShowInferenceResult { get; set; }
        DateTimeOffset? PublishDate { get; set; }
        int Publisher { get; set; }
        int Version { get; set; }
        int AreaId { get; set; }
        Policy[] Policies { get; set; }

    }
}
