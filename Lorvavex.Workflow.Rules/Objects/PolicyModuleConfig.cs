/*
 * Refers to a policy by repository id and alias, and carries parameter values as string pairs.
 */
using System;
using System.Collections.Generic;

namespace Lorvavex.Workflow.Rules.Objects
{
    [Serializable]
    public class PolicyModuleConfig
    {
        public int PolicyRepositoryId { get; set; }

        public string PolicyAlias { get; set; }

        public Dictionary<string, string> ParameterValues { get; set; }
    }
}
