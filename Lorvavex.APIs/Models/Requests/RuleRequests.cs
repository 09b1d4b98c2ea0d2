using DrataVia.WFWorkflow.Objects.Schema;
using Lorvavex.APIs.Models.Interfaces;
using Lorvavex.APIs.Models.Rules;
using Lorvavex.Workflow.Rules.Objects;

namespace Lorvavex.APIs.Models.Requests
{
    /// <summary>
    /// Body of POST/PUT api/rulerepository. Null members keep the stored values.
    /// </summary>
    public class RuleRepositoryRequest
    {
        public int AreaId { get; set; }
        public string Name { get; set; }
        public string PublisherName { get; set; }
        public RuleParameter[] Parameters { get; set; }
        public RuleDTO[] Rules { get; set; }
    }

    /// <summary>
    /// One parameter of PUT api/rulerepository/{id}/params, or a value of a policy module.
    /// </summary>
    public class RuleParameterRequest : IRuleParameter
    {
        public string Name { get; set; }
        public object DefaultValue { get; set; }
        public SchemaPropertyType Type { get; set; }
    }

    /// <summary>
    /// Body of POST/PUT api/rulerepository/{id}/rule. Id 0 adds the rule; Delete removes rule Id.
    /// </summary>
    public class RuleRequest
    {
        public int Id { get; set; }
        public string Alias { get; set; }
        public RulePartDTO[] Content { get; set; }
        public bool Delete { get; set; }
    }
}
