using System;
using BelreVo.Interop.EvdaRex;
using BelreVo.Utilities.Atlas;

namespace RtdServer.DataFeed
{
    /// <summary>
    ///   Wrapper class for the BelreVo.Interop.FdsRt.FDF(3) class, which defines Common implementation helpers
    ///   for Real Time settings and hooks up C++ style events (OnMessage/OnControl) to C# style proper events
    /// </summary>
    public sealed partial class DataFeed : FDFClass, IDataFeed
    {
        /// <summary>
        ///   Event type for ticker data messages
        /// </summary>
        public event Action<int, IRT_Message> OnMessage;

        /// <summary>
        ///   Event type for notifications about changes in the connection status
        /// </summary>
        public event Action<bool, IRT_Message> OnControl;

        /// <summary>
        ///   Handles messages from Datafeed
        /// </summary>
        /// <param name = "tag">Internal tag given to each topic used for identifying the subscription in datafeed</param>
        /// <param name = "msg">Real-Time Message about an update to a previously subscribed to ticker</param>
        private void OnMessageImpl(int tag, IRT_Message msg)
        {
            try
            {
                // Copying the delegate first means a handler removed on another thread between the
                // check and the call cannot cause a null call.
                var onMessage = OnMessage;
                if (onMessage != null)
                    onMessage(tag, msg);
            }
            catch (Exception ex)
            {
                // Exceptions are logged and swallowed here so a failing handler never propagates
                // back into the Datafeed callback.
                Log.Error("Exception caught while receiving data from Datafeed", ex);
            }
        }

        /// <summary>
        ///   Handles Datafeed control messages
        /// </summary>
        /// <param name = "isConnected">Whether the connection was open or closed</param>
        /// <param name = "message">Real-Time Message containing more information about the update and connection</param>
        private void OnControlImpl(bool isConnected, IRT_Message message)
        {
            // Same copy-then-invoke pattern as OnMessageImpl; control handler failures are logged,
            // not rethrown.
            try
            {
                var onControl = OnControl;
                if (onControl != null)
                    onControl(isConnected, message);
            }
            catch (Exception ex)
            {
                Log.Error("Exception caught while receiving a control message from Datafeed", ex);
            }
        }
    }
}
