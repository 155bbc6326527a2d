using BelreVo.Interop.EvdaRex;

namespace RtdServer.DataFeed
{
    public sealed partial class DataFeed
    {
        /// <summary>
        ///   Hooks the Datafeed's messages and control messages to this wrapper's events.
        /// </summary>
        public DataFeed()
        {
            base.OnMessage += (tag, msg) => OnMessageImpl(tag, msg);
            base.OnControl += (isConnected, msg) => OnControlImpl(isConnected, msg);
        }

        public void Dispose()
        {
            OnMessage = null;
            OnControl = null;
        }
    }
}
