/*
 * Describes a versioned, named rule set with family grouping, publisher details, an area, and the
 * parameters and rules it holds.
 */
using System;

using Lorvavex.Workflow.Rules.Objects;

namespace Lorvavex.Workflow.Rules.Interfaces
{
    public interface IRuleRepository
    {
        Int32 Id { get; set; }
        String Identifier { get; set; }
        String FamilyIdentifier { get; set; }
        String Name { get; set; }
        DateTimeOffset? PublishDate { get; set; }
        Int32 Publisher { get; set; }
        String PublisherName { get; set; }
        Int32 Version { get; set; }
        /// <summary>
        /// Parameters and Rules have no setter, so callers cannot swap the arrays but can still
        /// change their elements.
        /// </summary>
        RuleParameter[] Parameters { get; }
        Rule[] Rules { get; }
        Int32 AreaId { get; set; }
    }
}
