/*
 * Adapts a component application to the channels wrapper interface. Selection calls are forwarded
 * to the application, and the channel lists and the display flag are read from it.
 */
using BelreVo.Platform.ApplicationInterface;
using System.Collections.Generic;

namespace BelreVo.Platform.Browser
{
    public class BroadcastChannelsWrapperImpl : BroadcastChannelsWrapper
    {
        private readonly ComponentApplication app;

        public BroadcastChannelsWrapperImpl(ComponentApplication app)
        {
            this.app = app;
        }

        public void SelectChannel(string name)
        {
            this.app.SelectChannelWithName(name);
        }

        public void UnselectChannel(string name)
        {
            this.app.UnSelectChannelWithName(name);
        }

        public IEnumerable<string> AvailableChannels
        {
            get
            {
                // The available channels and the display flag come from the broadcast menu object,
                // which is fetched anew on each read. The selected channels come from the
                // application directly.
                return this.app.GetBroadcastMenu().AvailableBroadcastChannels;
            }
        }

        public IEnumerable<string> SelectedChannels
        {
            get
            {
                return this.app.SelectedBroadcastChannels;
            }
        }

        public bool ShouldDisplay
        {
            get
            {
                return this.app.GetBroadcastMenu().ShouldDisplayChannelsMenu;
            }
        }
    }
}
