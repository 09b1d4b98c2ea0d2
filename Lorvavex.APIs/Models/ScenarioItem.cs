using DrataVia.Monitoring;
using Lorvavex.APIs.Models.Rules;
using Lorvavex.Workflow.Rules.Objects;

namespace Lorvavex.APIs.Models
{
}
