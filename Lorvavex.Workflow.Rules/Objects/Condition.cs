/*
 * Links a scenario step to a rule by id, with its order, a failure flag and pass and fail scores.
 * ToString joins the five values without separators, so 5, 1, true, 10, 0 gives "51True100". That
 * text feeds into the repository equality check.
 */
using System;
using System.Text;

namespace Lorvavex.Workflow.Rules.Objects
{
    [Serializable]
    public class Condition
    {
        public int RuleId { get; set; }

        public int Order { get; set; }

        public bool CausesScenarioFailure { get; set; }

        public int PassScoringValue { get; set; }

        public int FailScoringValue { get; set; }

        public override string ToString()
        {
            StringBuilder sb = new StringBuilder();
            sb.Append(RuleId);
            sb.Append(Order);
            sb.Append(CausesScenarioFailure);
            sb.Append(PassScoringValue);
            sb.Append(FailScoringValue);
            return sb.ToString();
        }
    }
}
