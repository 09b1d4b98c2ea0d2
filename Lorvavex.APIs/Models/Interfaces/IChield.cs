/*
 * Generic contract for a model that exposes a settable list of children of type T.
 */
using System.Collections.Generic;

namespace Lorvavex.APIs.Models.Interfaces
{
    public interface IChield<T>
    {
        List<T> Children { get; set; }
    }
}
