/*
 * Turns typed rule operands into the literal text NCalc reads, and splits list values back into
 * typed lists. RulePart formats its variable and parameters through FormatString, FormatNumber or
 * FormatDate. The number and date formatters quote list-like values as a whole through
 * FormatArray, and the Get...Array methods split such lists on a separator chosen by GetSeparator.
 * AllOperators supplies the operator catalogue that RulePart searches by alias, with display texts
 * read through MngGlossary's one shared glossary. GlobalAreaId caches a single area id in a static
 * field for the life of the process.
 */
using Lorvavex.Workflow.Rules.Objects.Expressions;
using DrataVia.WFWorkflow.Objects.Schema;
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;

namespace Lorvavex.Workflow.Rules
{
    /// <summary>
    /// All members are static, and the only state is the cached _globalAreaId.
    /// </summary>
    public static class Tools
    {
        #region Comparison Functions

        /// <summary>
        /// Wraps a value in single quotes unless it already starts with one, so formatting twice
        /// does not double-quote; backslashes and quotes inside are escaped as NCalc reads them.
        /// </summary>
        public static string FormatString(string value)
        {
            // Null in gives null out, so RulePart can pass an absent Param2 through without a
            // check.
            if (value == null)
            {
                return null;
            }
            else
            {
                return value.StartsWith("'") ? value : $"'{value.Replace("\\", "\\\\").Replace("'", "\\'")}'";
            }
        }

        /// <summary>
        /// Writes a numeric value with "." as the decimal separator, so the expression reads the
        /// same under any current culture. List-like input is quoted as one string, and anything
        /// that is not a number passes through unchanged.
        /// </summary>
        public static string FormatNumber(object value)
        {
            if (value == null)
            {
                return null;
            }
            else if (IsArray(value.ToString()))
            {
                return FormatArray(value.ToString());
            }
            else
            {
                NumberFormatInfo decimalFormat = new NumberFormatInfo()
                {
                    NumberDecimalSeparator = "."
                };

                // The value is checked with float.TryParse but parsed and printed as a double, and
                // both steps use the current culture. Under a culture with comma decimals, "2,5"
                // gives "2.5".
                if (float.TryParse(value.ToString(), out float number))
                {
                    return double.Parse(value.ToString()).ToString(decimalFormat);
                }
                else
                {
                    return value.ToString();
                }
            }
        }

        /// <summary>
        /// Values that already start with "#" are taken as formatted dates and returned unchanged,
        /// so formatting a value twice does not wrap it again.
        /// </summary>
        public static string FormatDate(object value)
        {
            if (value == null)
            {
                return null;
            }
            else if (value.ToString().StartsWith("#"))
            {
                return value.ToString();
            }
            else if (IsArray(value.ToString()))
            {
                return FormatArray(value.ToString());
            }
            else
            {
                // A parsable date becomes "#yyyy/MM/dd HH:mm:ss#" (the form NCalc reads), for example 3 March 2021 gives
                // "#2021/03/03 00:00:00#"; anything unparsable is passed through as is.
                return DateTime.TryParse(value.ToString(), out DateTime date) && !value.ToString().StartsWith("#") ? $"#{DateTime.Parse(value.ToString()).ToString("yyyy/MM/dd HH:mm:ss", CultureInfo.InvariantCulture)}#" : value.ToString();
            }
        }

        /// <summary>
        /// Treats text as a list if it holds either bracket or any of the three separator
        /// characters. A plain string that contains ";" or "|" therefore also counts as a list.
        /// </summary>
        public static bool IsArray(string content)
        {
            return content.IndexOfAny("[;þ|]".ToCharArray()) != -1;
        }

        /// <summary>
        /// Returns null for null or blank input. Otherwise it strips every bracket, splits the text
        /// and yields distinct lowercase trimmed items, so "[A; b ;a]" gives "a" and "b".
        /// </summary>
        public static IEnumerable<string> GetStringArray(string content)
        {
            if (string.IsNullOrWhiteSpace(content))
            {
                return null;
            }

            // Trim brackets
            content = content.Replace("[", string.Empty).Replace("]", string.Empty);

            List<string> parts = new List<string>();
            foreach (string part in content.Split(GetSeparator(content)))
            {
                string nPart = part.ToLower().Trim();
                // Whitespace-only items are dropped, and repeats are detected only after
                // lowercasing and trimming.
                if(!string.IsNullOrWhiteSpace(part) && !parts.Contains(nPart)) 
                {
                    parts.Add(nPart);
                }
            }

            return parts;
        }

        /// <summary>
        /// Items that do not parse as double under the current culture are dropped silently, and
        /// each repeat is kept once, so "[1|2|2|x]" gives 1 and 2. Blank input returns null, but
        /// input with no parsable item returns an empty list.
        /// </summary>
        public static IEnumerable<double> GetNumberArray(string content)
        {
            if (string.IsNullOrWhiteSpace(content))
            {
                return null;
            }

            // Trim brackets
            content = content.Replace("[", string.Empty).Replace("]", string.Empty);

            List<double> parts = new List<double>();
            foreach (string part in content.Split(GetSeparator(content)))
            {
                if(double.TryParse(part, out double number) && !parts.Contains(number))
                {
                    parts.Add(number);
                }
            }

            return parts;
        }

        /// <summary>
        /// Works like GetNumberArray with dates: blank input gives null, and unparsable or repeated
        /// items are skipped using current-culture parsing.
        /// </summary>
        public static IEnumerable<DateTime> GetDateArray(string content)
        {
            if (string.IsNullOrWhiteSpace(content))
            {
                return null;
            }

            // Trim brackets
            content = content.Replace("[", string.Empty).Replace("]", string.Empty);

            List<DateTime> parts = new List<DateTime>();
            foreach (string part in content.Split(GetSeparator(content)))
            {
                if (DateTime.TryParse(part, out DateTime date) && !parts.Contains(date))
                {
                    parts.Add(date);
                }
            }

            return parts;
        }

        /// <summary>
        /// Picks one separator per string in the order þ, then |, then ;, so "a|b;c" is split on
        /// "|" and "b;c" stays one item.
        /// </summary>
        private static char GetSeparator(string content)
        {
            return content.Contains("þ") ? 'þ' : content.Contains("|") ? '|' : ';';
        }

        /// <summary>
        /// Quotes the whole list as one string literal without escaping its contents, and leaves
        /// values that already start with a quote as they are.
        /// </summary>
        public static string FormatArray(string value)
        {
            return value.StartsWith("'") ? value : $"'{value}'";
        }

        #endregion

        /// <summary>
        /// Builds new operator instances, with their glossary texts, on every call. RulePart takes
        /// the first operator whose alias matches, so the aliases in this list must stay distinct.
        /// </summary>
        public static Operator[] AllOperators()
        {
            return new List<Operator>()
            {
                new BaseOperator("==", MngGlossary.GetText("equal"), MngGlossary.GetText("fmtequal")),
                new BaseOperator("!=", MngGlossary.GetText("different"), MngGlossary.GetText("fmtdiff")),
                new BaseOperator(">", MngGlossary.GetText("gt"), MngGlossary.GetText("fmtgt")),
                new BaseOperator("<", MngGlossary.GetText("lt"), MngGlossary.GetText("fmtlt")),
                new BaseOperator(">=", MngGlossary.GetText("ge"), MngGlossary.GetText("fmtge")),
                new BaseOperator("<=", MngGlossary.GetText("le"), MngGlossary.GetText("fmtle")),
                new NullOperator("NOTNULL", MngGlossary.GetText("provided"), MngGlossary.GetText("fmtnotnull")),
                new NullOperator("NULL", MngGlossary.GetText("notprovided"), MngGlossary.GetText("fmtnull")),
                new RangeOperator("BETWEEN", MngGlossary.GetText("between"), MngGlossary.GetText("fmtbetween"), "({2}<={1} && {1}<={3})"),
                new CollectionOperator("CONTAINS", MngGlossary.GetText("contains"), MngGlossary.GetText("fmtcontains")),
                new CollectionOperator("IN", MngGlossary.GetText("in"), MngGlossary.GetText("fmtin")),
                new CollectionOperator("NOTIN", MngGlossary.GetText("notin"), MngGlossary.GetText("fmtnotin")),
                new LogicalOperator("&&", MngGlossary.GetText("and")),
                new LogicalOperator("||", MngGlossary.GetText("or"))
            }.ToArray();
        }

        /// <summary>
        /// Zero marks the value as not yet loaded.
        /// </summary>
        private static int _globalAreaId;
        public static int GlobalAreaId()
        {
            // If the portal returns 0, the lookup runs again on every call, because 0 is also the
            // unloaded marker.
            if (_globalAreaId == 0)
            {
                _globalAreaId = DrataVia.ValdaRex.Management.Portal.GetInfo(-1).RootAreaId;
            }
            return _globalAreaId;
        }
    }

    /// <summary>
    /// Adds no members to GlossaryFactory; MngGlossary creates the one instance used for lookups.
    /// </summary>
    public class LocalGlossary : DrataVia.Globalization.GlossaryFactory
    {
    }

    public class MngGlossary
    {
        /// <summary>
        /// One static instance serves every GetText call, including the operator texts built in
        /// AllOperators.
        /// </summary>
        private static LocalGlossary myGlossary = new LocalGlossary();
        public static string GetText(string textKey)
        {
            return myGlossary.GetText(textKey);
        }
    }
}
