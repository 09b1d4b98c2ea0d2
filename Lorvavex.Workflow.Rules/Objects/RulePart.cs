/*
 * Describes one piece of a rule: an operator alias, its operands, a nesting level and a position.
 * ToString looks up the alias in Tools.AllOperators, formats the operands for their schema type
 * and asks the operator for the expression. ToText skips the formatting and asks for the display
 * text.
 */
using Lorvavex.Workflow.Rules.Objects.Expressions;
using DrataVia.WFWorkflow.Objects.Schema;
using System;
using System.Linq;

namespace Lorvavex.Workflow.Rules.Objects
{
    [Serializable]
    public class RulePart
    {
        public int Order { get; set; }

        public int Level { get; set; }

        public string OperatorAlias { get; set; }

        public string Variable { get; set; }

        public string Param1 { get; set; }

        public string Param2 { get; set; }

        public SchemaPropertyType ParamsType { get; set; }

        public override string ToString()
        {
            // The alias lookup ignores case, so "in" finds IN. An alias that is not in the
            // catalogue is returned as the part's whole text.
            Operator op = Tools.AllOperators()
                            .Where(o => o.Alias.Equals(OperatorAlias, StringComparison.InvariantCultureIgnoreCase))
                            .FirstOrDefault();

            if (op == null)
                return OperatorAlias;
            // A part with no variable or parameters, such as a "&&" connector, skips formatting
            // and goes straight to the operator.
            if (string.IsNullOrWhiteSpace(Variable) && string.IsNullOrWhiteSpace(Param1) && string.IsNullOrWhiteSpace(Param2))
                return op.ToExpression(Variable, Param1, Param2);

            // Formatted values are written back into the properties, so this call changes the
            // part; the string and date formatters leave values they have already formatted
            // unchanged. A Decimal part with operator ">", Variable "amount" and Param1 "10"
            // yields "amount > 10". A String part quotes the variable as well as the parameters,
            // and any other ParamsType keeps its operands as stored.
            switch (ParamsType)
            {
                case SchemaPropertyType.String:
                    Variable = Tools.FormatString(Variable);
                    Param1 = Tools.FormatString(Param1);
                    Param2 = Tools.FormatString(Param2);
                    break;
                case SchemaPropertyType.Decimal:
                case SchemaPropertyType.Integer:
                    Variable = Tools.FormatNumber(Variable);
                    Param1 = Tools.FormatNumber(Param1);
                    Param2 = Tools.FormatNumber(Param2);
                    break;
                case SchemaPropertyType.Date:
                case SchemaPropertyType.Time:
                case SchemaPropertyType.DateTime:
                    Variable = Tools.FormatDate(Variable);
                    Param1 = Tools.FormatDate(Param1);
                    Param2 = Tools.FormatDate(Param2);
                    break;
            }

            return op.ToExpression(Variable, Param1, Param2);
        }

        /// <summary>
        /// Passes the stored operands as they are, so the text shows them as entered unless
        /// ToString has already reformatted them.
        /// </summary>
        public string ToText()
        {
            Operator op = Tools.AllOperators()
                            .Where(o => o.Alias.Equals(OperatorAlias, StringComparison.InvariantCultureIgnoreCase))
                            .FirstOrDefault();

            if (op == null)
                return OperatorAlias;

            return op.ToText(Variable, Param1, Param2);
        }

        /// <summary>
        /// Equality compares the generated expressions ignoring case, so Order and Level play no
        /// part. Calling Equals or GetHashCode also reformats the operands of the parts involved.
        /// </summary>
        public override bool Equals(object obj)
        {
            return obj is RulePart && ((RulePart)obj).ToString().Equals(this.ToString(), StringComparison.InvariantCultureIgnoreCase);
        }

        public override int GetHashCode()
        {
            return StringComparer.InvariantCultureIgnoreCase.GetHashCode(ToString());
        }
    }
}
