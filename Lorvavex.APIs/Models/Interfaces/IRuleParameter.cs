/*
 * A named rule parameter with a schema property type and an untyped default value.
 */
using DrataVia.WFWorkflow.Objects.Schema;

namespace Lorvavex.APIs.Models.Interfaces
{
    public interface IRuleParameter
    {
        string Name { get; set; }
        object DefaultValue { get; set; }
        SchemaPropertyType Type { get; set; }
    }
}
