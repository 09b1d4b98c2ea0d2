/*
 * Holds one rule as a list of parts and renders it two ways: Expression builds the evaluable
 * string from each part's ToString, and Text builds the readable form from each part's ToText.
 * Both sort the parts by Order and turn each part's Level into nested parentheses. Equality and
 * hashing use only Id.
 */
using Newtonsoft.Json;
using System;
using System.Linq;
using System.Text;

namespace Lorvavex.Workflow.Rules.Objects
{
    [Serializable]
    public class Rule
    {
        public int Id { get; set; }

        public string Alias { get; set; }

        public RulePart[] Content { get; set; }

        [JsonIgnore]
        public string Expression
        {
            // For example, three parts at level 1, "x > 1", "&&" and "y < 2", give "(x > 1 && y <
            // 2)". The first part opens one parenthesis, the next two are joined by spaces, and
            // the closing step ends the level still open. A level-0 first part gets a leading
            // space. Reading this property also reformats each part's operands in place, through
            // RulePart.ToString.
            get
            {
                if (Content != null && Content.Any())
                {
                    StringBuilder sb = new StringBuilder();

                    // Properly add Open and Close Parenthesis
                    int currentLevel = 0; // Last level appended
                    foreach (RulePart part in Content.OrderBy(c => c.Order))
                    {
                        // A jump of several levels opens several parentheses at once, so going
                        // from 0 to 2 adds "((". No space is written after a parenthesis.
                        if (part.Level > currentLevel)
                        {
                            sb.Append(new string('(', part.Level - currentLevel));
                            currentLevel = part.Level;
                        }
                        else if (part.Level < currentLevel)
                        {
                            sb.Append(new string(')', currentLevel - part.Level));
                            currentLevel = part.Level;
                        }
                        else
                        {
                            sb.Append(" ");
                        }

                        sb.Append(part.ToString());
                    }
                    // Close remaining parenthesis
                    sb.Append(new string(')', currentLevel));

                    return sb.ToString();
                }
                // Null or empty Content yields null, not an empty string.
                return null;
            }
        }

        [JsonIgnore]
        public string Text
        {
            get
            {
                // Uses the same nesting as Expression but calls each part's ToText, which leaves
                // the operands unformatted and uses the glossary wording.
                if (Content != null && Content.Any())
                {
                    StringBuilder sb = new StringBuilder();

                    // Properly add Open and Close Parenthesis
                    int currentLevel = 0; // Last level appended
                    foreach (RulePart part in Content.OrderBy(c => c.Order))
                    {
                        if (part.Level > currentLevel)
                        {
                            sb.Append(new string('(', part.Level - currentLevel));
                            currentLevel = part.Level;
                        }
                        else if (part.Level < currentLevel)
                        {
                            sb.Append(new string(')', currentLevel - part.Level));
                            currentLevel = part.Level;
                        }
                        else
                        {
                            sb.Append(" ");
                        }

                        sb.Append(part.ToText());
                    }
                    // Close remaining parenthesis
                    sb.Append(new string(')', currentLevel));

                    return sb.ToString();
                }
                return null;
            }
        }

        /// <summary>
        /// Compares the string forms of the Ids, which gives the same result as comparing the
        /// integers, and GetHashCode hashes the same string so the two stay consistent.
        /// </summary>
        public override bool Equals(object obj)
        {
            Rule rule = obj as Rule;

            if (rule == null)
                return false;

            return Id.ToString().Equals(rule.Id.ToString());
        }

        public override int GetHashCode()
        {
            return Id.ToString().GetHashCode();
        }
    }
}
