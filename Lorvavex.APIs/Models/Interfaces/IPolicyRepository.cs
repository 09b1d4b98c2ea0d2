/*
 * Policy repository contract that combines publisher details, a link to a rules repository and
 * versioned family membership. It adds an id, identifier, name, type, area, policies and a string
 * publish date, with Processes kept read-only.
 */
using System;
using DrataVia.WFWorkflow.Objects.Schema;
using Lorvavex.APIs.Models.Rules;
using Lorvavex.Workflow.Rules.Interfaces;
using Lorvavex.Workflow.Rules.Objects;

namespace Lorvavex.APIs.Models.Interfaces
{
    /// <summary>
    /// The base interfaces resolve to the versions in this namespace, because types in the
    /// enclosing namespace take precedence over imported ones.
    /// </summary>
    public interface IPolicyRepository : IPublisher, IRulesRepository, IFamilyMember
    {
        int Id { get; set; }
        string Identifier { get; set; }
        string Name { get; set; }
        PolicyType Type { get; set; }
        bool ShowInferenceResult { get; set; }
        string PublishDate { get; set; }
        int AreaId { get; set; }
        Policy[] Policies { get; set; }
        string[] Processes { get; }
    }
}
