/*
 * Channel wrapper with nothing behind it. Selection calls do nothing, both channel lists are null
 * rather than empty, and the menu is never shown.
 */
using System.Collections.Generic;

namespace BelreVo.Platform.Browser
{
    public class NullBroadcastChannelsWrapper : BroadcastChannelsWrapper
    {
        public void SelectChannel(string name)
        {
        }

        public void UnselectChannel(string name)
        {
        }

        public IEnumerable<string> AvailableChannels
        {
            get
            {
                // Callers that enumerate these lists must handle null.
                return null;
            }
        }

        public IEnumerable<string> SelectedChannels
        {
            get
            {
                return null;
            }
        }

        public bool ShouldDisplay
        {
            get
            {
                return false;
            }
        }
    }
}
