using System.Collections.Generic;

namespace BelreVo.Platform.ApplicationInterface
{
    /// <summary>
    /// A state that is read and written by key and can also be walked as a dictionary.
    /// </summary>
    public interface IApplicationStateEnumerable : IApplicationState, IDictionary<string, object>
    {
    }
}
