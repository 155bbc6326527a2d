using BelreVo.Platform.Application.ICS.ICS_Data_Fetcher.FdfApiWrapper;
using BelreVo.Interop.EvdaRex;

namespace BelreVo.Platform.Application.ICS.ICS_Data_Fetcher.RealTime
{
    /// <summary>
    /// Delegate for RT OnApplModeAfter event signature
    /// </summary>
    /// <param name="fdfRequest">Current FDF active request subscription</param>
    /// <param name="rtMessage">Raw API message</param>
    public delegate void OnRequestMessageEventHandler(FdfRequest fdfRequest, IRT_Message rtMessage);

    /// <summary>
    /// FDF subscription limit controller interface
    /// </summary>
    internal interface IFullSubscriptionLimitController
    {
        /// <summary>
        /// Changes server behavior to Fs or FsDelayed
        /// </summary>
        /// <param name="fs">If true, server sets FS mode, and FsDelayed otherwise.</param>
        void SetDefaultUpdateToFs(bool fs);

        /// <summary>
        /// Sets FDF server limit of active subscriptions
        /// </summary>
        /// <param name="limit"> Limit to be set on the connection</param>
        void SetSubscriptionLimit(int limit);
    }
}
