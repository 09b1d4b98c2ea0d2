/*
 * Holds a named scenario with its order, conditions, a MinValidConditions count, and a result with
 * its description. ToString concatenates these fields, then the conditions joined by ";".
 * Policy.ToString and the repository equality check build on that text.
 */
using System;
using System.Linq;
using System.Text;

namespace Lorvavex.Workflow.Rules.Objects
{
    [Serializable]
    public class Scenario
    {
        public string Name { get; set; }

        public int Order { get; set; }

        public Condition[] Conditions { get; set; }

        public int MinValidConditions { get; set; }

        public string Result { get; set; } // ZNQP-3464

        public string ResultDescription { get; set; }//WFLOW-4983

        public override string ToString()
        {
            StringBuilder sb = new StringBuilder();
            sb.Append(Name);
            sb.Append(Order);
            sb.Append(MinValidConditions);
            sb.Append(Result);
            sb.Append(ResultDescription);//WFLOW-4983
            if (Conditions != null && Conditions.Any())
                sb.Append(string.Join(";", Conditions.Select(s => s.ToString())));
            return sb.ToString();
        }
    }
}
