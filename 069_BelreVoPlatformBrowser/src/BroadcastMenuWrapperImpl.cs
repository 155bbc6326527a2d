/*
 * Passes broadcast menu state through to the ComponentApplication given at construction. Mode and
 * channel audit read and write the application's own properties. The menu queries call
 * GetBroadcastMenu afresh on every read, so nothing is cached here and each answer reflects the
 * menu at that moment.
 */
using BelreVo.Platform.ApplicationInterface;

namespace BelreVo.Platform.Browser
{
    /// <summary>
    /// The broadcast menu of the hosting application: its mode, channel audit and the items its
    /// host offers.
    /// </summary>
    public class BroadcastMenuWrapperImpl : BroadcastMenuWrapper
    {
        private readonly ComponentApplication app;

        /// <summary>
        /// app must be non-null, since every member dereferences it without a check.
        /// </summary>
        public BroadcastMenuWrapperImpl(ComponentApplication app)
        {
            this.app = app;
        }

        public bool ShouldDisplayMenu => this.app.GetBroadcastMenu().HasItems();

        public BroadcastMode BroadcastMode
        {
            get { return this.app.BroadcastMode; }
            set { this.app.BroadcastMode = value; }
        }

        public bool AuditEnabled
        {
            get { return this.app.IsChannelAuditTurnedOn; }
            set { this.app.IsChannelAuditTurnedOn = value; }
        }

        public bool HasSend => this.app.GetBroadcastMenu().HasSend();

        public bool HasReceive => this.app.GetBroadcastMenu().HasReceive();

        public bool HasSendAndReceive => this.app.GetBroadcastMenu().HasSendAndReceive();

        public bool HasOff => this.app.GetBroadcastMenu().HasOff();
    }
}
