/*
 * Links an item to a rules repository by id and name.
 */
using Lorvavex.Workflow.Rules.Interfaces;

namespace Lorvavex.APIs.Models.Interfaces
{
    public interface IRulesRepository
    {
        int RulesRepositoryId { get; set; }
        string RulesRepositoryName { get; set; }
    }
}
