/*
 * One part of a rule: its order, level, operator alias, variable and two untyped parameters.
 */
namespace Lorvavex.APIs.Models.Interfaces
{
    public interface IRulePart
    {
        int Order { get; set; }
        int Level { get; set; }
        string OperatorAlias { get; set; }
        string Variable { get; set; }
        object Param1 { get; set; }
        object Param2 { get; set; }
    }
}
