/*
 * Internal contract for an item with a settable name and integer id.
 */
using DrataVia.Monitoring;
using DrataVia.Objects.Interfaces;
using Lorvavex.Workflow.Rules.Interfaces;
using Lorvavex.Workflow.Rules.Objects;

namespace Lorvavex.APIs.Models
{
    internal interface ITest
    {
        string Name { get; set; }
        int Id { get; set; }
    }
}
