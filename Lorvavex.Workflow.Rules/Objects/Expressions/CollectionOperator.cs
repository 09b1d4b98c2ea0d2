/*
 * Renders collection tests as a function call named by the alias, such as "IN(code,'1;2')", where
 * a numeric or date list arrives already quoted as a whole by Tools.FormatArray. ToText uses the
 * formatter's {0} and {1} as the comparison operators do, and a missing alias, variable or first
 * parameter throws.
 */
using System;

namespace Lorvavex.Workflow.Rules.Objects.Expressions
{
    [Serializable]
    public class CollectionOperator : Operator
    {
        public CollectionOperator(string alias, string text, string formatter) : base(alias, text, formatter)
        {
        }

        public override bool HasParam1 => true;

        public override bool HasParam2 => false;

        public override string ToExpression(string variable, string param1, string param2 = null)
        {
            if (Alias == null || variable == null)
                throw new ArgumentNullException("Alias and Variable are required!");
            if (param1 == null)
                throw new ArgumentNullException("Param 1 is required!");

            return $"{Alias}({variable},{param1})";
        }

        public override string ToText(string variable, string param1, string param2 = null)
        {
            if (!string.IsNullOrWhiteSpace(TextFormatter))
                return string.Format(TextFormatter, variable, param1);
            else
                return ToExpression(variable, param1);
        }
    }
}
