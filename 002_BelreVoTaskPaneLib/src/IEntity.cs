/*
 * An item with an identity, a name, a category and a string map of extra fields.
 */
using System.Collections.Generic;

namespace BelreVo.TaskPane.Lib
{
    public interface IEntity
    {
        string Identity { get; }

        string Name { get; }

        string Category { get; }

        Dictionary<string, string> ExtraFields { get; }
    }
}
