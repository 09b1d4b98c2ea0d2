/*
 * A versioned member of a family keyed by a read-only FamilyIdentifier, which also carries
 * publisher details.
 */
using System;
using Lorvavex.Workflow.Rules.Interfaces;
using Lorvavex.Workflow.Rules.Objects;

namespace Lorvavex.APIs.Models.Interfaces
{
    /// <summary>
    /// IPublisher resolves to the one in this namespace, not the one in Lorvavex.APIs.Interfaces.
    /// </summary>
    public interface IFamilyMember : IPublisher
    {
        string FamilyIdentifier { get; }
        int Version { get; set; }
    }
}
