/*
 * Operator for range tests that take a variable and two bounds; it renders an executable
 * expression with ExecutionFormatter and display text with the base TextFormatter.
 */
using System;
using Lorvavex.Workflow.Rules.Objects;
using DrataVia.WFWorkflow.Objects.Execucao;

namespace Lorvavex.Workflow.Rules.Objects.Expressions
{
	[Serializable()]
	public class RangeOperator : Operator
	{
		/// <summary>
		/// Format string for ToExpression, with {0} the alias, {1} the variable, and {2} and {3}
		/// the two bounds.
		/// </summary>
		string ExecutionFormatter;

		public RangeOperator(string alias, string text, string formatter, string execFormatter) : base(alias, text, formatter)
		{
			this.ExecutionFormatter = execFormatter;
		}

		public override bool HasParam1 { get { return true; } }

		public override bool HasParam2 { get { return true; } }

		public override string ToExpression(string variable, string param1, string param2)
		{
			if (this.Alias == null || variable == null) { throw new ArgumentNullException("Alias and Variable are required!"); }
			if (param1 == null || param2 == null) { throw new ArgumentNullException("Param 1 and Param 2 are required!"); }
			return string.Format(this.ExecutionFormatter, this.Alias, variable, param1, param2);
		}

		public override string ToText(string variable, string param1, string param2)
		{
			if (this.Alias == null || variable == null) { throw new ArgumentNullException("Alias and Variable are required!"); }
			if (param1 == null || param2 == null) { throw new ArgumentNullException("Param 1 and Param 2 are required!"); }
			// Without a TextFormatter the text falls back to the variable, the alias and the
			// bracketed bounds: 'age', 'between', '18' and '65' give 'age between[18, 65]'.
			if (!string.IsNullOrWhiteSpace(this.TextFormatter)) { return string.Format(this.TextFormatter, variable, param1, param2); } else { return variable + " " + this.Alias + "[" + param1 + ", " + param2 + "]"; };
		}
	}
}
