/*
 * Renders binary comparisons as infix text such as "age >= 18", taking operands that RulePart has
 * already formatted. ToText fills the glossary formatter's {0} with the variable and {1} with the
 * first parameter, and falls back to the expression when no formatter is set. A null alias,
 * variable or first parameter throws ArgumentNullException.
 */
using System;

namespace Lorvavex.Workflow.Rules.Objects.Expressions
{
    [Serializable]
    public class BaseOperator : Operator
    {
        public BaseOperator(string alias, string text, string formatter) : base(alias, text, formatter)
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

            return $"{variable} {Alias} {param1}";
        }

        public override string ToText(string variable, string param1, string param2 = null)
        {
            if (!string.IsNullOrWhiteSpace(TextFormatter))
                return string.Format(TextFormatter, variable, param1);
            else // Generic fallback if no text formatter is set.
                return ToExpression(variable, param1);
        }
    }
}
