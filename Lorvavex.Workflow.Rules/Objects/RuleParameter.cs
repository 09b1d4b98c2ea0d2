using DrataVia.WFWorkflow.Objects.Schema;
using Newtonsoft.Json;
using System;

namespace Lorvavex.Workflow.Rules.Objects
{
    /// <summary>
    /// Parameters are matched by name ignoring case.
    /// </summary>
    [Serializable]
    public class RuleParameter
    {
        public string Name { get; set; }

        public object DefaultValue { get; set; }

        public SchemaPropertyType Type { get; set; }

        public override bool Equals(object obj)
        {
            RuleParameter parameter = obj as RuleParameter;

            if (parameter == null)
                return false;

            return Name.Equals(parameter.Name, StringComparison.OrdinalIgnoreCase);
        }

        /// <summary>
        /// The hash ignores case, as Equals does, so "A" and "a" compare equal and
        /// hash the same.
        /// </summary>
        public override int GetHashCode()
        {
            return StringComparer.OrdinalIgnoreCase.GetHashCode(Name);
        }
    }
}
