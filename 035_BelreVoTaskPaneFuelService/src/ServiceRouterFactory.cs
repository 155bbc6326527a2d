/*
 * Builds a ServiceRouter from ServiceInfo and always returns it. An Initialize exception is
 * logged, and any map not yet assigned leaves its services on the router's fallback.
 */
using System;

namespace BelreVo.TaskPane.FuelService
{
    public class ServiceRouterFactory
    {
        public static ServiceRouter GetServiceRouter(ServiceInfo info)
        {
            var serviceRouter = new ServiceRouter();
            try
            {
                serviceRouter.Initialize(info);
            }
            catch (Exception error)
            {
                FuelServiceLogger.Error("Error initializing service router", error);
            }

            return serviceRouter;
        }
    }
}
