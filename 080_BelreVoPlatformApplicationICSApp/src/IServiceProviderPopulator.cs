/*
 * Fills the UI and model service providers. PopulateInitialServices takes the coordinator,
 * application, window and fault listener for the first set. Each other method registers one group
 * of services: data fetching with a chart refresh callback, the lazy batching services, and
 * engine-backed date resolution and symbol services. The last covers chartlist services built on
 * the state wrapper and documents manager. The batching and symbol registrations also take a
 * cancellation token.
 */
using BelreVo.Platform.Application.ICS.Core;
using BelreVo.Platform.Application.ICS.Model;
using BelreVo.Platform.Application.ICS.Application;
using BelreVo.Platform.Application.ICS.Application.Services;
using System.Threading;

namespace BelreVo.Platform.Application.ICS.Application
{
    internal interface IServiceProviderPopulator
    {
        void PopulateInitialServices(ServiceProvider uiServiceProvider, ServiceProvider modelServiceProvider, ICoordinator coordinator, IChartingApplication application, IApplicationWindow window, IFaultListener listener);

        void RegisterDataFetcherService(ServiceProvider uiServiceProvider, ServiceProvider modelServiceProvider, System.Action chartRefreshAction);
        void RegisterLazyBatchingServices(ServiceProvider uiServiceProvider, ServiceProvider modelServiceProvider, IChartingApplication application, CancellationToken token);
        void RegisterDateResolutionService(ServiceProvider uiServiceProvider, ServiceProvider modelServiceProvider, ICS_Engine engine);
        void RegisterSymbolService(ServiceProvider uiServiceProvider, ServiceProvider modelServiceProvider, ICoordinator coordinator, ICS_Engine engine, IChartingApplication application, CancellationToken token);
        void RegisterChartlistServices(ServiceProvider uiServiceProvider, ControllerStateWrapper stateWrapper, Model.DocumentsManager.ChartlistDocumentsManager manager);
    }
}
