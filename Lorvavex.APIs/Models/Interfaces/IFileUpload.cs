/*
 * Describes an upload: an attachment, a target URL, an item id, and parameters held as key/value
 * string tuples.
 */
using DrataVia.WFWorkflow.Objects.Schema;
using Lorvavex.APIs.Models.Rules;
using Lorvavex.Workflow.Rules.Objects;

namespace Lorvavex.APIs.Models.Interfaces
{
    public interface IFileUpload
    {
        string Attachment { get; set; }
        string Url { get; set; }
        (string key, string value)[] Parameters { get; set; }
        string Itemid { get; set; }
    }
}
