using BelreVo.Chronos.Services.Monitoring;
using BelreVo.Chronos.Services.Sync;

namespace BelreVo.Chronos.Services
{
    /// <summary>
    /// This service provides a factory to allow users to create the following async services
    /// </summary>
    public static class ChronosFactory
    {
        /// <summary>
        /// Fetch the Subscription Manager
        /// </summary>
        /// <param name="context"></param>
        /// <returns></returns>
        public static SubscriptionManager FetchSubscriptionManager(ChronosContext context = null)
        {
            // Each fetch forwards the optional context to the service's GetInstance; the context
            // defaults to null when the caller omits it.
            return SubscriptionManager.GetInstance(context);
        }

        /// <summary>
        /// Fetch the Chronos Appointment Monitor Service
        /// </summary>
        /// <param name="context"></param>
        /// <returns></returns>
        public static AppointmentMonitorService FetchAppointmentMonitorService(ChronosContext context = null)
        {
            // Same pattern as the subscription manager: the optional context is passed through
            // unchanged.
            return AppointmentMonitorService.GetInstance(context);
        }
        
        /// <summary>
        /// Fetch the Chronos Appointment Syncing Service
        /// </summary>
        /// <param name="context"></param>
        /// <returns></returns>
        public static SyncService FetchSyncService(ChronosContext context = null)
        {
            // Same pattern again, forwarding the optional context to the sync service.
            return SyncService.GetInstance(context);
        }
    }
}
