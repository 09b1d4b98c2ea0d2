/*
 * A rule made of RulePartDTO parts, with an id and alias and a read-only Text.
 */
using Lorvavex.APIs.Models.Rules;
using Lorvavex.Workflow.Rules.Objects;

namespace Lorvavex.APIs.Models.Interfaces
{
    public interface IRule 
    {
        int Id { get; set; }
        string Alias { get; set; }
        RulePartDTO[] Content { get; set; }
        
        string Text { get; }
    }
}
