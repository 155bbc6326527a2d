/*
 * Describes which broadcast menu entries to show, built from a flags value plus display switches,
 * all fixed at construction. Every Has check is gated on ShouldDisplayBroadcastMenu, so when it is
 * false they all report false whatever the flags.
 */
using System.Collections.Generic;

namespace BelreVo.Platform.ApplicationInterface
{
    public class BroadcastMenu
    {
        private readonly BroadcastMenuItem _items;

        internal BroadcastMenu(BroadcastMenuItem items, bool shouldDisplayBroadcastMenu, bool shouldDisplayChannelsMenu, IEnumerable<string> availableBroadcastChannels)
        {
            _items = items;
            AvailableBroadcastChannels = availableBroadcastChannels;
            ShouldDisplayBroadcastMenu = shouldDisplayBroadcastMenu;
            ShouldDisplayChannelsMenu = shouldDisplayChannelsMenu;
        }

        public bool ShouldDisplayChannelsMenu { get; private set; }

        public IEnumerable<string> AvailableBroadcastChannels { get; private set; }

        public bool ShouldDisplayBroadcastMenu { get; private set; }

        /// <summary>
        /// True only when the menu is displayed and at least one of the four entries is flagged.
        /// </summary>
        public bool HasItems()
        {
            return ShouldDisplayBroadcastMenu 
                   && (HasSend() || HasReceive() || HasSendAndReceive() || HasOff());
        }

        /// <summary>
        /// The mask test needs every bit of the member to be set, so a multi-bit member matches
        /// only when all of its bits are present.
        /// </summary>
        public bool HasSend()
        {
            return ShouldDisplayBroadcastMenu 
                   && (_items & BroadcastMenuItem.Send) == BroadcastMenuItem.Send;
        }
        public bool HasReceive()
        {
            return ShouldDisplayBroadcastMenu 
                   && (_items & BroadcastMenuItem.Receive) == BroadcastMenuItem.Receive;
        }
        public bool HasSendAndReceive()
        {
            return ShouldDisplayBroadcastMenu 
                   && (_items & BroadcastMenuItem.SendAndReceive) == BroadcastMenuItem.SendAndReceive;
        }
        public bool HasOff()
        {
            return ShouldDisplayBroadcastMenu 
                   && (_items & BroadcastMenuItem.Off) == BroadcastMenuItem.Off;
        }

    }
}
