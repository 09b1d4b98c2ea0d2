/*
 * Pairs a policy repository with a rule repository in one serializable object.
 */
using System;

namespace Lorvavex.Workflow.Rules.Objects
{
    [Serializable]
    public class ExportedPolicy
    {
        public PolicyRepository Policy { get; set; }

        public RuleRepository Rule { get; set; }
    }
}
