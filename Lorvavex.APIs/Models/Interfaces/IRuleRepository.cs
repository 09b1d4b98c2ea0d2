/*
 * Rule repository contract with a read-only id, identifier, publish date and policy names, and a
 * settable name, area, parameters and rules.
 */
using DrataVia.Objects.Interfaces;
using DrataVia.WFWorkflow.Objects.Schema;
using Lorvavex.APIs.Models.Rules;
using Lorvavex.Workflow.Rules.Interfaces;
using Lorvavex.Workflow.Rules.Objects;

namespace Lorvavex.APIs.Models.Interfaces
{
    /// <summary>
    /// IFamilyMember already extends IPublisher, so naming IPublisher here again adds no members.
    /// </summary>
    public interface IRuleRepository : IPublisher, IFamilyMember
    {
        int Id { get; }
        string Identifier { get; }        
        string Name { get; set; }
        string PublishDate { get; }
        RuleParameter[] Parameters { get; set; }
        RuleDTO[] Rules { get; set; }
        int AreaId { get; set; }
        string[] Policies { get; }

    }
}
