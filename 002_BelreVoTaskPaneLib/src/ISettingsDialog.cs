/*
 * A dialog that is configured from a map of string keys to arbitrary values.
 */
using System.Collections.Generic;

namespace BelreVo.TaskPane.Lib
{
    public interface ISettingsDialog
    {
        void Configure(IDictionary<string, object> config);
    }
}
