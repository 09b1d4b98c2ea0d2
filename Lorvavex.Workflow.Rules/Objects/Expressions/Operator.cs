/*
 * Base for the operator types. It holds the alias that is written into expressions and matched by
 * RulePart, the glossary text and the display formatter. Subclasses declare which operands they
 * take and how they render the expression and the readable text.
 */
using System;

namespace Lorvavex.Workflow.Rules.Objects.Expressions
{
    [Serializable]
    public abstract class Operator
    {
        public abstract bool HasParam1 { get; }

        public abstract bool HasParam2 { get; }

        public string Alias { get; }

        public string Text { get; }

        public string TextFormatter { get; }

        public string ExecFormatter { get; }

        public virtual bool HasVariable { get; } = true;

        public Operator(string alias, string text, string formatter)
        {
            Alias = alias;
            Text = text;
            TextFormatter = formatter;
        }

        public abstract string ToExpression(string variable, string param1, string param2);
        public abstract string ToText(string variable, string param1, string param2);
    }
}
