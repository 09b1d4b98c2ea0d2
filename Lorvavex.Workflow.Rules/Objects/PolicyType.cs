/*
 * Two policy kinds numbered from 1, so a default zero matches neither.
 */
using NCalc;


namespace Lorvavex.Workflow.Rules.Objects
{
    public enum PolicyType
    {
        Scoring = 1,
        Analysis = 2
    }
}
