/*
 * Contract for a policy with a name, an alias and an array of ScenarioDTO scenarios.
 */
using DrataVia.Monitoring;
using DrataVia.Objects.Interfaces;
using Lorvavex.APIs.Models.Rules;
using Lorvavex.Workflow.Rules.Objects;

namespace Lorvavex.APIs.Models.Interfaces
{
    public interface IPolicy
    {
        string Name { get; set; }
        string Alias { get; set; }
        ScenarioDTO[] Scenarios { get; set; }
    }
}
