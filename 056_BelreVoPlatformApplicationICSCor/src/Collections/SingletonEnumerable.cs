/*
 * Wraps one value in a lazily evaluated sequence that yields it exactly once, even when null.
 */
using System.Collections;
using System.Collections.Generic;
using System.Diagnostics.Contracts;

namespace BelreVo.Platform.Application.ICS.Core.Collections
{
    public static class SingletonEnumerable
    {
        public static IEnumerable<T> Create<T>(T t)
        {
            // Runs only when enumerated, and again on each new enumeration.
            yield return t;
        }
    }
}
