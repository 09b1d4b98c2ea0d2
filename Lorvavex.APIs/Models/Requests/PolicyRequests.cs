using Lorvavex.APIs.Models.Interfaces;
using Lorvavex.APIs.Models.Rules;
using Lorvavex.Workflow.Rules.Objects;

namespace Lorvavex.APIs.Models.Requests
{
    /// <summary>
    /// Body of POST/PUT api/policyrepository. Name and Policies keep the stored values when null,
    /// AreaId and RulesRepositoryId when not positive.
    /// </summary>
    public class PolicyRepositoryRequest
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
    }

    /// <summary>
    /// Body of POST/PUT api/policyrepository/{id}/policy; the policy is found by Alias.
    /// </summary>
    public class PolicyRequest : IPolicy
    {
        public string Name { get; set; }
        public string Alias { get; set; }
        public ScenarioDTO[] Scenarios { get; set; }
        public bool Delete { get; set; }
    }

    /// <summary>
    /// Body of POST/PUT api/policymodule/{activityId}: the policy an activity runs and the values
    /// of its parameters.
    /// </summary>
    public class PolicyModuleConfigRequest
    {
        public string Title { get; set; }
        public string AttachmentAlias { get; set; }
        public int PolicyRepositoryId { get; set; }
        public string PolicyAlias { get; set; }
        public RuleParameterRequest[] Params { get; set; }
    }
}
