/*
 * Renders presence checks as a one-argument call such as "NOTNULL(email)", ignoring both
 * parameters. ToText passes only the variable as {0} to the formatter and falls back to the
 * expression when there is none. A null alias or variable throws ArgumentNullException.
 */
using System;

namespace Lorvavex.Workflow.Rules.Objects.Expressions
{
    [Serializable]
    public class NullOperator : Operator
    {
        public NullOperator(string alias, string text, string formatter) : base(alias, text, formatter)
        {
        }

        public override bool HasParam1 => false;

        public override bool HasParam2 => false;

        public override string ToExpression(string variable, string param1 = null, string param2 = null)
        {
            if (Alias == null || variable == null)
                throw new ArgumentNullException("Alias and Variable are required!");

            return $"{Alias}({variable})";
        }

        public override string ToText(string variable, string param1 = null, string param2 = null)
        {
            if (!string.IsNullOrWhiteSpace(TextFormatter))
                return string.Format(TextFormatter, variable);
            else
                return ToExpression(variable);
        }
    }
}
