/*
 * Exposes the publisher as a read-only integer plus a settable name string.
 */
using DrataVia.Objects.Interfaces;
using Lorvavex.Workflow.Rules.Interfaces;
using Lorvavex.Workflow.Rules.Objects;

namespace Lorvavex.APIs.Models.Interfaces
{
    public interface IPublisher
    {
        int Publisher { get; }
        string PublisherName { get; set; }
    }
}
