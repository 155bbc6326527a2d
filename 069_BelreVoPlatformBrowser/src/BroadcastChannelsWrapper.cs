/*
 * Lists available and selected channel names, selects or unselects channels by name, and reports
 * whether they should be displayed.
 */
using System.Collections.Generic;

namespace BelreVo.Platform.Browser
{
    public interface BroadcastChannelsWrapper
    {
        bool ShouldDisplay { get; }
        void SelectChannel(string name);
        void UnselectChannel(string name);
        IEnumerable<string> AvailableChannels { get; }
        IEnumerable<string> SelectedChannels { get; }
    }
}
