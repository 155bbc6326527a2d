using System.Collections.Generic;

using BelreVo.TaskPane.Lib;

namespace BelreVo.TaskPane.Panes.Debug.ViewModel
{
    /// <summary>
    /// The usage events the sidebar logged in this session, as the usage log viewer shows them.
    /// </summary>
    public class UsageLogViewModel
    {
        public UsageLogViewModel(List<UsageEntry> entries)
        {
            Entries = entries.AsReadOnly();
        }

        public IReadOnlyList<UsageEntry> Entries { get; }
    }
}
