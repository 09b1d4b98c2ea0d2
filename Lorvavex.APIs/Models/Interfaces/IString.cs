/*
 * Holds a value string together with replace-from and replace-to strings.
 */
namespace Lorvavex.APIs.Models.Interfaces
{
    public interface IString
    {
        string Value { get; set; }
        string Replacefrom { get; set; }
        string Replaceto { get; set; }
    }

}
