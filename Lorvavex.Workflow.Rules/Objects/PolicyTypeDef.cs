/*
 * Describes a policy type with its display name and the maximum number of scenarios it allows.
 */
using System;

namespace Lorvavex.Workflow.Rules.Objects
{
    [Serializable]
    public class PolicyTypeDef
    {
        public PolicyType Type { get; set; }

        public string Name { get; set; }

        public int MaxScenarios { get; set; }
    }
}
