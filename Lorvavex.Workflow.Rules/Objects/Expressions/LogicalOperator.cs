/*
 * Represents the connectors between conditions, which take no variable or parameters. ToExpression
 * returns the alias, such as "&&", and ToText returns the glossary text; each throws if its value
 * is null. HasVariable is overridden to false, and no formatter is needed.
 */
using System;

namespace Lorvavex.Workflow.Rules.Objects.Expressions
{
    public class LogicalOperator : Operator
    {
        public LogicalOperator(string alias, string text, string formatter = null) : base(alias, text, formatter)
        {
        }

        public override bool HasVariable => false;

        public override bool HasParam1 => false;

        public override bool HasParam2 => false;
        public override string ToExpression(string variable = null, string param1 = null, string param2 = null)
        {
            if (Alias == null)
                throw new ArgumentNullException("Alias is required!");

            return Alias;
        }

        public override string ToText(string variable = null, string param1 = null, string param2 = null)
        {
            if (Text == null)
                throw new ArgumentNullException("Text is required!");

            return Text;
        }
    }
}
