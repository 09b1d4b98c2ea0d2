using DrataVia.WFWorkflow.Objects.Schema;
using Lorvavex.APIs.Models.Interfaces;

namespace Lorvavex.APIs.Models.Rules
{
    /// <summary>
    /// A rule as the API gives it: its parts, typed again by ParamsType, and its readable text.
    /// </summary>
    public class RuleDTO : IRule
    {
        public int Id { get; set; }
        public string Alias { get; set; }
        public RulePartDTO[] Content { get; set; }
        public string Text { get; set; }
    }

    public class RulePartDTO : IRulePart
    {
        public int Order { get; set; }
        public int Level { get; set; }
        public string OperatorAlias { get; set; }
        public string Variable { get; set; }
        public object Param1 { get; set; }
        public object Param2 { get; set; }
        public SchemaPropertyType ParamsType { get; set; }
    }

    public class RuleParameterDTO : IRuleParameter
    {
        public string Name { get; set; }
        public object DefaultValue { get; set; }
        public SchemaPropertyType Type { get; set; }
    }

    /// <summary>
    /// An operator of the rule editor; Expression shows its form with the tokens {variable},
    /// {param1} and {param2}.
    /// </summary>
    public class Operator
    {
        public Operator(string alias, string text)
        {
            Alias = alias;
            Text = text;
        }

        public string Alias { get; set; }
        public string Text { get; set; }
        public string Expression { get; set; }
        public bool HasParam1 { get; set; }
        public bool HasParam2 { get; set; }
    }

    /// <summary>
    /// A parameter type with the HTML input that edits it (InputType, its options and Step).
    /// </summary>
    public class ParamTypeDef
    {
        public string Name { get; set; }
        public SchemaPropertyType Type { get; set; }
        public string InputType { get; set; }
        public InputOptions[] InputOptions { get; set; }
        public string Step { get; set; }
    }

    public class InputOptions
    {
        public string Text { get; set; }
        public string Value { get; set; }
    }
}
