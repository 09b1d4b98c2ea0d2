/*
 * Holds a named policy with its alias and scenarios. ToString concatenates the name and alias,
 * then the scenarios joined by ";", and PolicyRepository hashes that text when it compares
 * repositories.
 */
using System;
using System.Linq;
using System.Text;

namespace Lorvavex.Workflow.Rules.Objects
{
    [Serializable]
    public class Policy
    {
        public string Name { get; set; }

        public string Alias { get; set; }

        public Scenario[] Scenarios { get; set; }

        public override string ToString()
        {
            StringBuilder sb = new StringBuilder();
            sb.Append(Name);
            sb.Append(Alias);
            if (Scenarios != null && Scenarios.Any())
                sb.Append(string.Join(";", Scenarios.Select(s => s.ToString())));
            return sb.ToString();
        }
    }
}
