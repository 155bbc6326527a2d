using System;
using BelreVo.Interop.EvdaRex;

namespace RtdServer.DataFeed
{
    /// <summary>
    ///   Class that wraps the BelreVo.Interop.FdsRt.FDF(3) class <br />
    ///   Adds most importantly the events around an FDSLive Datafeed connection(e.g. Messages and Status Changes)
    /// </summary>
    public interface IDataFeed : IFDF, IDisposable
    {
        /// <summary>
        ///   Event that gets raised when the Datafeed client receives a control message
        ///   (this might not always be connection related, e.g. license status updates)
        /// </summary>
        event Action<bool, IRT_Message> OnControl;

        /// <summary>
        ///   Event that gets raised when the Datafeed client receives an update to one or more tickers
        ///   that it is currently subscribed to
        /// </summary>
        event Action<int, IRT_Message> OnMessage;
    }
}
