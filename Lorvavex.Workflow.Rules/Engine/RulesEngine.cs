/*
 * Evaluates a stored rule as a boolean NCalc expression after filling its placeholders.
 * ExecuteRule first builds a substituted copy of the rule through ReplaceContextStrings. That
 * method fills each condition's Variable, Param1 and Param2 in three passes: explicit parameters,
 * then context fields, then defaults. The copy's Expression is lowercased and evaluated, and
 * NCalcExtensions adds the in, notin, contains, null and notnull functions. Any failure is logged
 * and turns into a false result, so a broken rule never throws to the caller.
 */
using NCalc;
using NCalc.Handlers;
using DrataVia.Monitoring;
using DrataVia.WFWorkflow.Domain.Tools;
using DrataVia.WFWorkflow.Objects.Execucao;
using DrataVia.WFWorkflow.Objects.Schema;
using Newtonsoft.Json;
using System.Collections.Generic;
using System.Linq;
using System.Text.RegularExpressions;

namespace Lorvavex.Workflow.Rules.Engine
{
    internal static class RulesEngine
    {
        /// <summary>
        /// Executes a rule
        /// </summary>
        public static bool ExecuteRule(Lorvavex.Workflow.Rules.Objects.Rule rule, Dictionary<string, object> ruleparams, Dictionary<string, object> paramDefaults, ItemParametro itemParams)
        {
            // Every exception in substitution, parsing or evaluation ends in the catch below, so
            // callers only ever see true or false.
            try
            {
                //Get contextual params to rule
                var ruleparam = ReplaceContextStrings(rule, ruleparams, paramDefaults, itemParams);

                //Engine
                var ex = new Expression(ruleparam.Expression.ToLower(), ExpressionOptions.IgnoreCaseAtBuiltInFunctions);
                // Calls to functions NCalc does not know itself, such as in or notnull, go to this
                // handler.
                ex.EvaluateFunction += NCalcExtensions;

                // The result must print as "True" or "False". A number or string result makes
                // bool.Parse throw, and a null result throws on ToString, so both end as false
                // through the catch.
                return bool.Parse(ex.Evaluate().ToString());
            }
            catch (System.Exception error)
            {
                Events.Raise(EventTypes.Error, "RulesEngine.ExecuteRule", error.ToString(), EventCodes.InternalError_GenericError, null);
                return false;
            }

        }

        /// <summary>
        /// Replaces variables in "param" part of rules having context params.
        /// </summary>
        /// <param name="rule">Rule to be treated</param>
        /// <param name="ruleparams">Params to replace in rule</param>
        /// <param name="paramDefaults"> standard values to replace in rule</param>
        /// <param name="itemParams">Context params to replace in rule</param>
        /// <returns>Rule with replaced params</returns>
        private static Lorvavex.Workflow.Rules.Objects.Rule ReplaceContextStrings(Lorvavex.Workflow.Rules.Objects.Rule rule, Dictionary<string, object> ruleparams, Dictionary<string, object> paramDefaults, ItemParametro itemParams)
        {
            // A JSON round trip gives a separate copy, so the substitutions below never change the
            // rule object the caller passed in.
            var ruleReturn = JsonConvert.DeserializeObject<Lorvavex.Workflow.Rules.Objects.Rule>(JsonConvert.SerializeObject(rule));
            // A rule with a null or empty Content is returned as the unchanged copy.
            if (ruleReturn != null && ruleReturn.Content != null && ruleReturn.Content.Any())
            {
                foreach (var variableAndParams in ruleReturn.Content)
                {
                    // Explicit rule parameters come first, so they win over context values and
                    // defaults for the same placeholder.
                    variableAndParams.Variable = ReplaceParams(variableAndParams.Variable, ruleparams);

                    variableAndParams.Param1 = ReplaceParams(variableAndParams.Param1, ruleparams);

                    variableAndParams.Param2 = ReplaceParams(variableAndParams.Param2, ruleparams);

                    //Get contextual values
                    variableAndParams.Variable = Dados.TrataCamposDinamicos(variableAndParams.Variable, itemParams);

                    // Context values from the item are resolved after the explicit parameters and
                    // before the defaults.
                    variableAndParams.Param1 = Dados.TrataCamposDinamicos(variableAndParams.Param1, itemParams);

                    variableAndParams.Param2 = Dados.TrataCamposDinamicos(variableAndParams.Param2, itemParams);

                    // Defaults run last because ReplaceDefault strips the braces from any
                    // placeholder it cannot fill. Running it earlier would hide those placeholders
                    // from the steps above.
                    variableAndParams.Variable = ReplaceDefault(variableAndParams.Variable, paramDefaults);

                    variableAndParams.Param1 = ReplaceDefault(variableAndParams.Param1, paramDefaults);

                    variableAndParams.Param2 = ReplaceDefault(variableAndParams.Param2, paramDefaults);
                }
            }

            return ruleReturn;
        }

        /// <summary>
        /// Replaces all objects captured in expression with enumerated params
        /// </summary>
        private static string ReplaceParams(string expression, Dictionary<string, object> ruleparams)
        {
            // Null, empty or whitespace text is passed through as it is.
            if (string.IsNullOrWhiteSpace(expression)) { return expression; }

            // Each "{name}" match is looked up by its full braced form, ignoring case. For
            // example, "{Limit} > 5" with a parameter "limit" = 10 becomes "10 > 5", and
            // String.Replace changes every copy of that placeholder.
            foreach (Match param in Regex.Matches(expression, @"\{([^\}]*)\}"))
            {
                //Get param in enumerated params
                var value = ruleparams.Where(p => ('{' + p.Key + '}').Equals(param.Value, System.StringComparison.InvariantCultureIgnoreCase))
                                        .Select(p => p.Value.ToString()).FirstOrDefault();

                // A missing, empty or whitespace value leaves the placeholder in place for the
                // context and default passes.
                if (!string.IsNullOrWhiteSpace(value))
                    expression = expression.Replace(param.Value, value);
            }

            return expression;
        }

        /// <summary>
        /// Replaces all objects captured in expression with enumerated default params
        /// </summary>
        private static string ReplaceDefault(string expression, Dictionary<string, object> paramDefaults)
        {
            // Null, empty or whitespace text is passed through as it is.
            if (string.IsNullOrWhiteSpace(expression)) { return expression; }

            foreach (Match param in Regex.Matches(expression, @"\{([^\}]*)\}"))
            {
                //Get param in enumerated default params
                var value = paramDefaults.Where(p => ('{' + p.Key + '}').Equals(param.Value, System.StringComparison.InvariantCultureIgnoreCase))
                                        .Select(p => p.Value.ToString()).FirstOrDefault();

                // A default set to an empty string is still applied, unlike in ReplaceParams. When
                // there is no default at all, the braces of that placeholder are stripped, so a leftover
                // "{x}" becomes the bare token "x".
                if (value != null)
                    expression = expression.Replace(param.Value, value);
                else
                    expression = expression.Replace(param.Value, param.Groups[1].Value);
            }

            return expression;
        }

        /// <summary>
        /// Extends NCalc functionalities
        /// </summary>
        /// <param name="name">Functions</param>
        /// <param name="functionArgs">NCalc arguments object</param>
        private static void NCalcExtensions(string name, FunctionEventArgs functionArgs)
        {
            // The whole expression was lowercased before evaluation, so function names and string
            // literals here are already lowercase. The value is lowercased and trimmed too before
            // it is compared with the list.
            if (name.ToLower() == "in")
            {
                var value = functionArgs.Parameters.Evaluate(0);
                var list = functionArgs.Parameters.Evaluate(1);
                // An empty value or empty list gives false, even for notin.
                if (value == null || list == null || string.IsNullOrWhiteSpace(value.ToString()) || string.IsNullOrWhiteSpace(list.ToString()))
                {
                    functionArgs.Result = false;
                    return;
                }
                // The list argument arrives as one string, and Tools.GetStringArray splits it into
                // the items to search.
                var stringArray = Tools.GetStringArray(list.ToString());
                functionArgs.Result = stringArray.Contains(value.ToString().ToLower().Trim());
            }
            else if (name.ToLower() == "notin")
            {
                var value = functionArgs.Parameters.Evaluate(0);
                var list = functionArgs.Parameters.Evaluate(1);
                if (value == null || list == null || string.IsNullOrWhiteSpace(value.ToString()) || string.IsNullOrWhiteSpace(list.ToString()))
                {
                    functionArgs.Result = false;
                    return;
                }
                var stringArray = Tools.GetStringArray(list.ToString());
                functionArgs.Result = !stringArray.Contains(value.ToString().ToLower().Trim());
            }
            else if (name.ToLower() == "contains")
            {
                // The argument order is the reverse of in: the list comes first and the value
                // second.
                var list = functionArgs.Parameters.Evaluate(0);
                var value = functionArgs.Parameters.Evaluate(1);
                if (list == null || value == null || string.IsNullOrWhiteSpace(list.ToString()) || string.IsNullOrWhiteSpace(value.ToString()))
                {
                    functionArgs.Result = false;
                    return;
                }
                var stringArray = Tools.GetStringArray(list.ToString());
                functionArgs.Result = stringArray.Contains(value.ToString().ToLower().Trim());
            }
            else if (name.ToLower() == "notnull")
            {
                // notnull is the exact negation of IsDefaultValue, so empty text and schema
                // defaults count as null.
                functionArgs.Result = !IsDefaultValue(functionArgs.Parameters.Evaluate(0));
            }
            else if (name.ToLower() == "null")
            {
                functionArgs.Result = IsDefaultValue(functionArgs.Parameters.Evaluate(0));
            }
        }

        /// <summary>
        /// A value counts as empty when it is null, blank, or, once trimmed, equal to the text form
        /// of the schema default for the String, Object, Integer or Decimal type.
        /// </summary>
        private static bool IsDefaultValue(object value)
        {
            if (value == null) { return true; }
            if (string.IsNullOrWhiteSpace(value.ToString())) { return true; }
            var valueString = value.ToString().Trim();
            if (valueString == SchemaTools.GetDefaultValue(SchemaPropertyType.String)?.ToString()) { return true; }
            if (valueString == SchemaTools.GetDefaultValue(SchemaPropertyType.Object)?.ToString()) { return true; }
            if (valueString == SchemaTools.GetDefaultValue(SchemaPropertyType.Integer)?.ToString()) { return true; }
            if (valueString == SchemaTools.GetDefaultValue(SchemaPropertyType.Decimal)?.ToString()) { return true; }
            return false;
        }
    }
}
