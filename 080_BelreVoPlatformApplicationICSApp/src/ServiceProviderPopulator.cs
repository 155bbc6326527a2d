/*
 * Builds the service graphs for the charting application. A MEF composition container over five
 * core assemblies is seeded with host objects, and then each service type listed for the UI and
 * Model providers is handed to that container through ExportService. Separate Register methods add
 * the data fetcher, date resolution, symbol and chartlist services directly to the providers, so
 * they rely on services already present there; RegisterDateResolutionService reads the DataFetcher
 * that RegisterDataFetcherService puts in the UI provider. The batching branch builds a third
 * provider on a batch dispatcher thread with its own copied State, coordinator, logger and data
 * fetcher, while reusing some UI, Model and process-wide instances. One startup timer times each
 * phase.
 */
using System;
using System.ComponentModel.Composition;
using System.ComponentModel.Composition.Hosting;
using System.ComponentModel.Composition.Primitives;
using System.Diagnostics.Contracts;
using BelreVo.Platform.Application.ICS.Application.Infrastructure;
using BelreVo.Platform.Application.ICS.Application.Services;
using BelreVo.Platform.Application.ICS.Application.TDI;
using BelreVo.Platform.Application.ICS.Core;
using BelreVo.Platform.Application.ICS.Core.Logging;
using BelreVo.Platform.Application.ICS.Core.Services;
using BelreVo.Platform.Application.ICS.General;
using BelreVo.Platform.Application.ICS.General.Benchmarks;
using BelreVo.Platform.Application.ICS.General.Composition;
using BelreVo.Platform.Application.ICS.General.EaTorvozoService;
using BelreVo.Platform.Application.ICS.General.FetcherCache.TickerMetadata;
using BelreVo.Platform.Application.ICS.General.IcsService;
using BelreVo.Platform.Application.ICS.General.TradingRecord;
using BelreVo.Platform.Application.ICS.ICS_Data_Fetcher;
using BelreVo.Platform.Application.ICS.Model;
using BelreVo.Platform.Application.ICS.Model.Batching;
using BelreVo.Platform.Application.ICS.Model.DocumentInfoCache;
using BelreVo.Platform.Application.ICS.Model.DocumentsManager;
using BelreVo.Platform.Application.ICS.Model.Drawings.ConfigurationOptions;
using BelreVo.Platform.Application.ICS.Model.FormulaMetadata;
using BelreVo.Platform.Application.ICS.Model.Logging;
using BelreVo.Platform.Application.ICS.Model.Perquency;
using BelreVo.Platform.Application.ICS.Model.Proxies;
using BelreVo.Platform.Application.ICS.Model.Services;
using BelreVo.Platform.Application.ICS.Model.Sliders;
using BelreVo.Platform.Application.ICS.Service;

namespace BelreVo.Platform.Application.ICS.Application
{
	/// <summary>
	/// Creates and fills the UI and Model service providers.
	/// </summary>
	internal class ServiceProviderPopulator : IServiceProviderPopulator
	{
		/// <summary>
		/// Injected startup timer; it times container creation and the UI, Model and batching
		/// phases through snapshot scope guards, and is itself exported into the container.
		/// </summary>
		private readonly IStartupTimer _timer;

		public ServiceProviderPopulator(IStartupTimer timer)
		{
			_timer = timer;
		}

		/// <summary>
		/// Populates the service providers with the services defined in the core assemblies
		/// </summary>
		public void PopulateInitialServices(Core.ServiceProvider uiServiceProvider, Core.ServiceProvider modelServiceProvider, 
			ICoordinator coordinator, IChartingApplication application, Services.IApplicationWindow window, IFaultListener listener)
		{
			// The container is built first, so the catalog, the ViewFactory export and the
			// ComposeInitialServices hook are in place before the host objects below are added.
			var container = CreateContainer();

			// ComposeExportedValue adds each object as a ready export under the contract of its
			// static type, so catalog parts importing these types receive these exact instances
			// rather than new ones.
			container.ComposeExportedValue(_timer);
			container.ComposeExportedValue(coordinator);
			// The same coordinator is exported again under IOperationManager, so imports of either
			// contract share one instance; the cast throws InvalidCastException if the coordinator
			// does not implement IOperationManager.
			container.ComposeExportedValue((IOperationManager)coordinator);
			container.ComposeExportedValue(application);
			container.ComposeExportedValue(window);
			container.ComposeExportedValue(listener);
			// Both providers have the static type IServiceProvider, so the named contracts are
			// what let an import choose the UI provider or the Model provider.
			container.ComposeExportedValue<IServiceProvider>(CompositionContracts.UIServices, uiServiceProvider);
			container.ComposeExportedValue<IServiceProvider>(CompositionContracts.ModelServices, modelServiceProvider);
			// The shell view model is read from the application at this moment and exported under
			// the static type of ShellViewModel.
			container.ComposeExportedValue(application.ShellViewModel);

			// UI exports run before Model exports, and both work on the container seeded above.
			PopulateUIServices(uiServiceProvider, container);
			PopulateModelServices(modelServiceProvider, container);
		}

		/// <summary>
		/// Registers the data fetcher as a service.
		/// </summary>
		public void RegisterDataFetcherService(Core.ServiceProvider uiServiceProvider, Core.ServiceProvider modelServiceProvider, Action chartRefreshAction)
		{
			// State and IStaticResourceManager must already be in the UI provider, and
			// ICoordinator in the Model provider, before this is called; the wrapper pairs the UI
			// State with the resource manager.
			var state = new ControllerStateWrapper(uiServiceProvider.GetServiceOrThrow<State>(), uiServiceProvider.GetServiceOrThrow<IStaticResourceManager>());
			var coordinator = modelServiceProvider.GetServiceOrThrow<ICoordinator>();
			var stRes = uiServiceProvider.GetServiceOrThrow<IStaticResourceManager>();
			
			// The caller's chart refresh action is passed through to the fetcher unchanged.
			var dataFetcher = ConstructDataFetcher(state, coordinator, chartRefreshAction, uiServiceProvider);
			// The limit comes from the resource manager's configuration, so it is whatever
			// FullSubscriptionLimit holds at registration time.
			dataFetcher.SetSubscriptionLimit(stRes.ConfigInfo.FullSubscriptionLimit);
			dataFetcher.SetCalendar("FIVEDAY");

			// One fetcher instance goes into both providers, so UI and Model code share the same
			// cache and subscriptions.
			uiServiceProvider.Register(dataFetcher);
			modelServiceProvider.Register(dataFetcher);
		}

		/// <summary>
		/// Registers the batching services using a lazy instantiation method.
		/// </summary>
		public void RegisterLazyBatchingServices(Core.ServiceProvider uiServiceProvider, Core.ServiceProvider modelServiceProvider, IChartingApplication application, System.Threading.CancellationToken token)
		{
			// Only a factory is registered here. CreateBatchingServices runs each time the
			// reference manager invokes the lambda with a batch thread, and by then the Model
			// provider must hold IDateResolutionService.
			uiServiceProvider.Register(new Infrastructure.BatchingServicesReferenceManager(uiServiceProvider,
				batchThread => CreateBatchingServices(uiServiceProvider, modelServiceProvider, application, batchThread), token));
		}

		/// <summary>
		/// Registers the date resolution service.
		/// </summary>
		public void RegisterDateResolutionService(Core.ServiceProvider uiServiceProvider, Core.ServiceProvider modelServiceProvider,
			ICS_Engine engine)
		{
			// Relies on RegisterDataFetcherService having already put a DataFetcher in the UI
			// provider, and on TradingRecordCache and ICoordinator being in the Model provider.
			var dataFetcher = uiServiceProvider.GetServiceOrThrow<DataFetcher>();
			var dateResolutionService = new Services.DateResolutionService(engine,
				modelServiceProvider.GetServiceOrThrow<TradingRecordCache>(), modelServiceProvider.GetServiceOrThrow<ICoordinator>(),
				dataFetcher);
			// A single instance is registered under the interface in both providers; the batching
			// provider later takes it from the Model provider.
			uiServiceProvider.Register<Services.IDateResolutionService>(dateResolutionService);
			modelServiceProvider.Register<Services.IDateResolutionService>(dateResolutionService);
		}

		/// <summary>
		/// Registers the symbol service.
		/// </summary>
		public void RegisterSymbolService(Core.ServiceProvider uiServiceProvider, Core.ServiceProvider modelServiceProvider,
			ICoordinator coordinator, ICS_Engine engine, IChartingApplication application, System.Threading.CancellationToken token)
		{
			// A single symbol service is built from the caller's application, coordinator, engine
			// and cancellation token, and both providers share it.
			var service = new Services.SymbolService(
				application,
				coordinator,
				engine,
				token);

			modelServiceProvider.Register<ISymbolService>(service);
			uiServiceProvider.Register<ISymbolService>(service);
		}

		public void RegisterChartlistServices(Core.ServiceProvider uiServiceProvider, ControllerStateWrapper stateWrapper, ChartlistDocumentsManager manager)
		{
			// Registered in the UI provider only; the service receives that provider itself
			// together with the state wrapper and the documents manager.
			var chartlistService = new Services.ChartlistsServices(uiServiceProvider, stateWrapper, manager);
			uiServiceProvider.Register<Services.IChartlistsServices>(chartlistService);
		}

		/// <summary>
		/// Builds an isolated provider for one batch thread. The State copy, coordinator, logger,
		/// data fetcher, protocol factory, dialog, proxy and slider services are new instances
		/// bound to the batch dispatcher. Static resources and the label, frequency and date
		/// resolution services come from the UI or Model providers, and several caches are
		/// process-wide singletons. Order matters because later constructors pull earlier
		/// registrations back out of batchingServices.
		/// </summary>
		private Core.ServiceProvider CreateBatchingServices(IServiceProvider uiServiceProvider, IServiceProvider modelServiceProvider, 
			IChartingApplication application, Threading.AlvatecChartDispatcherThread batchThread)
		{
			#region Contract

			Contract.Requires(uiServiceProvider != null);
			Contract.Requires(modelServiceProvider != null);
			Contract.Requires(application != null);
			Contract.Requires(batchThread != null);

			#endregion

			// The whole batching build is timed with the application timer, while the batching
			// provider itself is given StartupTimer.None below.
			using (_timer.CreateSnapshotScopeGuard("Registering Batching Services"))
			{
				var uiState = uiServiceProvider.GetServiceOrThrow<State>();
				
				var batchingServices = new Core.ServiceProvider();
				batchingServices.Register<IStartupTimer>(General.StartupTimer.None);

				// A fresh State receives the UI state's workspace-level serialized settings, so
				// batch jobs start from the current workspace while later edits on either side
				// stay apart; a false result from SetState aborts the build with an exception.
				var batchingAppState = new State();
				if (!batchingAppState.SetState(uiState.GetSerialzedState(Globals.SettingsLevel_t.WS_LEVEL), Globals.SettingsLevel_t.WS_LEVEL) ||
					!batchingAppState.SetState(uiState.GetSerialzedState(Globals.SettingsLevel_t.WS_LEVEL), Globals.SettingsLevel_t.WS_LEVEL))
				{
					throw new InvalidOperationException("Failed copying application state.");
				}
				batchingServices.Register(batchingAppState);

				// The coordinator runs on the batch thread's dispatcher, so model work scheduled
				// by batch services runs on that thread rather than the UI thread.
				var coordinator = new Threading.Coordinator(batchThread.Dispatcher, "Batching Service");
				// Every task that fails on this coordinator is handed to Tasks.CrashOnException.
				coordinator.TaskFailed += (sender, args) =>
				{
					BelreVo.Platform.Application.ICS.Core.Tasks.CrashOnException(args.Task);
				};
				batchingServices.Register<ILoggingService>(new Model.Services.LoggingService(coordinator, new KibanaLogger()));

				ITimeSalesServerWrapper tsServiceWrapper;
				// The registry flag picks the time-and-sales backend; both wrappers read the
				// batching logger, so it must be registered before this point.
				if (Core.Registry.RegistryAccessor.Instance.UseChartingService)
				{
					tsServiceWrapper = new ChartingServiceWrapper(batchingServices.GetServiceOrThrow<ILoggingService>());
				}
				else
				{
					tsServiceWrapper = new TickHistoryWrapper(batchingServices.GetServiceOrThrow<ILoggingService>());
				}

				var devService = uiServiceProvider.GetServiceOrThrow<IDeveloperToolService>();
				// The developer tool service gives the cache lifetime in seconds, so a
				// DataCacheTime of 30 becomes TimeSpan.FromSeconds(30). Unlike
				// ConstructDataFetcher, the real-time factory builds new FDF, snapshot and fids
				// wrappers on each call, model work is scheduled through the batch coordinator,
				// and the refresh action does nothing.
				var dataFetcher = new DataFetcher(
					TimeSpan.FromSeconds(devService.DataCacheTime),
					devService.DataCacheMode,
					() => new FqlFetcher(batchingServices.GetServiceOrThrow<ILoggingService>()),
					() => new RTDataFetcher(
						new ICS_Data_Fetcher.FdfApiWrapper.FdfClassWrapper(General.StartupTimer.None, ConfigFileReader.OnlineConfigDirectory),
						new ICS_Data_Fetcher.SnapshotService.FdsSnapshotService(
							batchingServices.GetServiceOrThrow<ILoggingService>()),
						new ICS_Data_Fetcher.FdfApiWrapper.FidsInfoServiceWrapper(ConfigFileReader.OnlineConfigDirectory),
						true),
					() => new TimeSalesFetcher(tsServiceWrapper),
					ConfigFileReader.OnlineConfigDirectory,
					(a) => ((ICoordinator)coordinator).ScheduleOnModel(a),
					() => { });
				batchingServices.Register(dataFetcher);

				// The registry flag chooses between the two protocol factories; the one instance
				// chosen here is shared by the protocols, documents managers and caches built
				// below.
				IServiceProtocolFactory protoFactory = Core.Registry.RegistryAccessor.Instance.IsTorvozoConnectionAllowed
					? (IServiceProtocolFactory)new IcsServiceTorvozoProtocolFactory(batchingServices.GetServiceOrThrow<ILoggingService>())
					: new IcsServiceProtocolFactory(batchingServices.GetServiceOrThrow<ILoggingService>());

				// Create a dummy chart.  Batch dispatcher threads don't wait for initialization, thus we have to wait here.
				IChartWrapper chartWrapper = null;
				// InvokeInitialize returns the chart wrapper through the callback. The assert
				// checks that the callback has already run when the call returns, because the
				// dummy chart's underlying object is read from it a few lines later.
				batchThread.InvokeInitialize((cw) => chartWrapper = cw);
				Contract.Assert(chartWrapper != null);

				//  group all the plugins we want in the batch services
				batchingServices.Register<ICoordinator>(coordinator);
				batchingServices.Register<IOperationManager>(coordinator);
				// The lazy wrapper gets the underlying chart object and the batch coordinator, not
				// the dummy wrapper itself.
				batchingServices.Register<IChartWrapper>(new LazyChartWrapper(chartWrapper.GetUnderlyingChartObject(), coordinator));
				batchingServices.Register<IChartTabService>(new ChartTabService(uiServiceProvider));
				batchingServices.Register(new PluginDispatcher(coordinator));
				batchingServices.Register(modelServiceProvider.GetServiceOrThrow<ILabelService>());
				var hostService = new HostSettingsService(application.HostApplicationSettings, coordinator);
				batchingServices.Register<IHostSettingsService>(hostService);
				batchingServices.Register(new SelectionAPICreationService(false, hostService));
				batchingServices.Register(protoFactory);
				batchingServices.Register(new Services.BindableInstancePropertiesService());
				batchingServices.Register<IDialogServices>(new Application.BatchJobApplication.BatchJobDialogServices());
				batchingServices.Register<IProxyFactory>(new Infrastructure.ProxyFactory(coordinator));
				// Built from registrations already in this provider: StartupTimer.None, the
				// protocol factory registered just above, and the batching logger. Moving this
				// line above those registrations breaks the lookups.
				batchingServices.Register<IBenchmarkResolutionService>(new BenchmarkResolutionService(batchingServices.GetServiceOrThrow<IStartupTimer>(), batchingServices.GetServiceOrThrow<IServiceProtocolFactory>(), batchingServices.GetServiceOrThrow<ILoggingService>()));

				batchingServices.Register(uiServiceProvider.GetServiceOrThrow<IStaticResourceManager>());
				var sessionManager = SessionManager.IdResolutionDaoSessionManager.Instance;
				// The ticker metadata cache comes from GetOrCreateInstance using a DAO from the
				// shared session manager singleton; the batching provider registers whatever
				// instance that call returns.
				batchingServices.Register(TickerMetadataCache.GetOrCreateInstance(sessionManager.GetDao()));
				// Registered under the closed generic GroupFetcherCacheManager type that the UI
				// and Model exports also list, with its metadata protocol created from the chosen
				// factory.
				batchingServices.Register<General.FetcherCache.GroupFetcherCacheManager<FormulaDescriptor, FormulaMetadata>>(FormulaMetadataCacheManager.GetFormulaMetadataCache(protoFactory.CreateProtocol<FetchFormulaMetadataResponse>()));
				batchingServices.Register<IDocumentInfoManager>(DocumentInfoManager.Instance);
				// in the spirit of getting onto proper composition we have this service registered in the model and we pull it from the model container.
				batchingServices.Register(modelServiceProvider.GetServiceOrThrow<IDateResolutionService>());

				// A shared singleton instance is registered, not a per-batch copy.
				batchingServices.Register(TradingRecordCache.Instance);
				// Lazy registration: the widget resolution is created only when the lambda runs,
				// and HomeExchange is read from the host settings at that time.
				batchingServices.RegisterLazy(() =>IDResolutionWrapper.CreateWidgetResolution(application.HostApplicationSettings.HomeExchange));
				// The series library is tied to the batching State copy, so it sees the workspace
				// settings captured above.
				batchingServices.Register<ISeriesLibrary>(new SeriesLibrary(uiServiceProvider.GetServiceOrThrow<IStaticResourceManager>(), batchingAppState));
				batchingServices.Register<GalaSoft.MvvmLight.Messaging.IMessenger>(new Messenger(coordinator));

				batchingServices.Register(new StylesetDocumentsManager(protoFactory));
				// Each dependency is read back from batchingServices, so the resource manager,
				// document info manager, protocol factory and logger must all be registered before
				// this call.
				batchingServices.Register(new ChartDocumentsManager(batchingServices.GetServiceOrThrow<IStaticResourceManager>(), 
					batchingServices.GetServiceOrThrow<IDocumentInfoManager>(), batchingServices.GetServiceOrThrow<IServiceProtocolFactory>(),
					batchingServices.GetServiceOrThrow<ILoggingService>()));
				batchingServices.Register<ISliderStable>(new BatchSliderStable());
				batchingServices.Register(new EaServiceTorvozoProtocolFactory(batchingServices.GetServiceOrThrow<ILoggingService>()));
				
				// The service gets the batching provider and is initialized from the batching
				// State copy, and it is registered only after its defaults are loaded.
				var drawingToolConfigurationOptionService = new DrawingToolConfigurationOptionService(batchingServices);
				drawingToolConfigurationOptionService.InitializeDefaultOptionsFromApplicationState(batchingAppState, uiServiceProvider.GetServiceOrThrow<IStaticResourceManager>());
				batchingServices.Register<IDrawingToolConfigurationOptionService>(drawingToolConfigurationOptionService);
				batchingServices.Register(uiServiceProvider.GetServiceOrThrow<IFrequencyService>());

				batchingServices.Register(new ClientMetadataProtocol(protoFactory));
				batchingServices.Register(new FetchIrnCustomFieldsProtocol(protoFactory));

				// The provider is returned to the caller; this class keeps no reference to it.
				return batchingServices;
			}
		}

		/// <summary>
		/// Virtual, so a subclass can change which UI services reach the container. Each call
		/// passes one service type and the UI provider to ExportService.
		/// </summary>
		protected virtual void PopulateUIServices(Core.ServiceProvider uiServiceProvider, System.ComponentModel.Composition.Hosting.CompositionContainer container)
		{
			using (_timer.CreateSnapshotScopeGuard("Registering UI Services"))
			{
				container.ExportService<ICoordinator>(uiServiceProvider);

				container.ExportService<IOperationManager>(uiServiceProvider);

				container.ExportService<IProxyFactory>(uiServiceProvider);

				container.ExportService<IChartWrapper>(uiServiceProvider);

				container.ExportService<FdsChartDebuggerService>(uiServiceProvider);

				container.ExportService<IChartingApplication>(uiServiceProvider);

				container.ExportService<Services.IApplicationWindow>(uiServiceProvider);

				container.ExportService<IDialogServices>(uiServiceProvider);

				container.ExportService<GalaSoft.MvvmLight.Messaging.IMessenger>(uiServiceProvider);

				container.ExportService<MessageManagers.IMessageManager>(uiServiceProvider);

				container.ExportService<PluginDispatcher>(uiServiceProvider);

				container.ExportService<IStartupTimer>(uiServiceProvider);

				container.ExportService<IStaticResourceManager>(uiServiceProvider);

				container.ExportService<SeriesBrowser.SeriesHierarchy>(uiServiceProvider);

				container.ExportService<BindableInstancePropertiesService>(uiServiceProvider);

				container.ExportService<TickerMetadataCache>(uiServiceProvider);

				container.ExportService<IDocumentInfoManager>(uiServiceProvider);

				container.ExportService<Application.Services.IChartActivatedService>(uiServiceProvider);

				container.ExportService<IChartTabService>(uiServiceProvider);

				container.ExportService<State>(uiServiceProvider);

				container.ExportService<IDeveloperToolService>(uiServiceProvider);

				container.ExportService<ISeriesLibrary>(uiServiceProvider);

				container.ExportService<IBenchmarkResolutionService>(uiServiceProvider);

				container.ExportService<IApplicationService>(uiServiceProvider);

				container.ExportService<IViewFactory>(uiServiceProvider);

				container.ExportService<Application.Panes.IPaneManager>(uiServiceProvider);

				container.ExportService<IHostSettingsService>(uiServiceProvider);
				container.ExportService<IStylesetsServices>(uiServiceProvider);
				container.ExportService<IChartsServices>(uiServiceProvider);

				container.ExportService<Application.Exporting.IChartExportService>(uiServiceProvider);
				container.ExportService<Application.Parameters.IParameterRegistry>(uiServiceProvider);

				container.ExportService<ISliderStable>(uiServiceProvider);

				container.ExportService<IDrawingToolConfigurationOptionService>(uiServiceProvider);

				container.ExportService<IFrequencyService>(uiServiceProvider);

				container.ExportService<IClientMachineSettings>(uiServiceProvider);
				container.ExportService<ILoggingService>(uiServiceProvider);

				container.ExportService<General.FetcherCache.GroupFetcherCacheManager<FormulaDescriptor, FormulaMetadata>>(uiServiceProvider);

				container.ExportService<EaServiceTorvozoProtocolFactory>(uiServiceProvider);

				container.ExportService<ClientMetadataProtocol>(uiServiceProvider);

				container.ExportService<FetchIrnCustomFieldsProtocol>(uiServiceProvider);
			}
		}

		/// <summary>
		/// Model-side counterpart of PopulateUIServices. The protocol factory is exported under the
		/// TorvozoProtocolFactory contract name, not the default one.
		/// </summary>
		protected virtual void PopulateModelServices(Core.ServiceProvider modelServiceProvider, System.ComponentModel.Composition.Hosting.CompositionContainer container)
		{
			// The Model export phase is timed separately from the UI phase on the same timer.
			using (_timer.CreateSnapshotScopeGuard("Registering Model Services"))
			{
				container.ExportService<ICoordinator>(modelServiceProvider);

				container.ExportService<IChartWrapper>(modelServiceProvider);

				container.ExportService<PluginDispatcher>(modelServiceProvider);

				container.ExportService<IStartupTimer>(modelServiceProvider);

				container.ExportService<SelectionAPICreationService>(modelServiceProvider);

				container.ExportService<IStaticResourceManager>(modelServiceProvider);

				container.ExportService<TickerMetadataCache>(modelServiceProvider);

				container.ExportService<General.FetcherCache.GroupFetcherCacheManager<FormulaDescriptor, FormulaMetadata>>(modelServiceProvider);

				container.ExportService<IDocumentInfoManager>(modelServiceProvider);

				container.ExportService<TradingRecordCache>(modelServiceProvider);

				container.ExportService<IErrorNotifier>(modelServiceProvider);

				container.ExportService<ILabelService>(modelServiceProvider);

				container.ExportService<IWidgetResolution>(modelServiceProvider);

				container.ExportService<State>(modelServiceProvider);

				container.ExportService<ISeriesLibrary>(modelServiceProvider);

				container.ExportService<ICS_Data_Fetcher.BelrevoApiWrapper.IRunAppWrapper>(modelServiceProvider);

				container.ExportService<ICS_Data_Fetcher.BelrevoApiWrapper.IThirdPipeWrapper>(modelServiceProvider);

				container.ExportService<IServiceProtocolFactory>(modelServiceProvider, CompositionContracts.TorvozoProtocolFactory);

				container.ExportService<EaServiceTorvozoProtocolFactory>(modelServiceProvider);

				container.ExportService<IBenchmarkResolutionService>(modelServiceProvider);

				container.ExportService<IHostSettingsService>(modelServiceProvider);
				container.ExportService<StylesetDocumentsManager>(modelServiceProvider);
				container.ExportService<ChartDocumentsManager>(modelServiceProvider);
				container.ExportService<ISliderStable>(modelServiceProvider);

				container.ExportService<IDrawingToolConfigurationOptionService>(modelServiceProvider);

				container.ExportService<IFrequencyService>(modelServiceProvider);

				container.ExportService<GalaSoft.MvvmLight.Messaging.IMessenger>(modelServiceProvider);

				container.ExportService<ILoggingService>(modelServiceProvider);

				container.ExportService<ClientMetadataProtocol>(modelServiceProvider);

				container.ExportService<FetchIrnCustomFieldsProtocol>(modelServiceProvider);
			}
		}

		/// <summary>
		/// Builds the fetcher shared by the UI and Model providers. The time-and-sales backend
		/// follows the same registry flag as the batching path, and EnvironmentFlag.UseMockRTSource
		/// decides between a mock and the real FDF wrapper as the real-time source.
		/// </summary>
		private static DataFetcher ConstructDataFetcher(ControllerStateWrapper wrapper, ICoordinator coordinator, Action refreshChartAction, Core.ServiceProvider uiServices)
		{
			ITimeSalesServerWrapper tsServiceWrapper;

			if (Core.Registry.RegistryAccessor.Instance.UseChartingService)
			{
				tsServiceWrapper = new ChartingServiceWrapper(uiServices.GetServiceOrThrow<ILoggingService>());
			}
			else
			{
				tsServiceWrapper = new TickHistoryWrapper(uiServices.GetServiceOrThrow<ILoggingService>());
			}
			ICS_Data_Fetcher.FdfApiWrapper.IFdfWrapper fdfWrapper = null;
			if (General.EnvironmentFlag.UseMockRTSource)
			{
				// The mock is also registered in the UI provider under its concrete type, so other
				// code can reach the same instance the fetcher uses.
				var mockFdfClassWrapper = new MockFdfClassWrapper(ConfigFileReader.OnlineConfigDirectory);
				fdfWrapper = mockFdfClassWrapper;
				uiServices.Register(mockFdfClassWrapper);
			}
			else
			{
				fdfWrapper = new ICS_Data_Fetcher.FdfApiWrapper.FdfClassWrapper(General.StartupTimer.None, ConfigFileReader.OnlineConfigDirectory);
			}

			// The snapshot and fids wrappers are created once here and captured by the real-time
			// factory below, so each RTDataFetcher it produces shares them along with the single
			// FDF wrapper.
			ICS_Data_Fetcher.SnapshotService.IFdsSnapshotService snapshotService = new ICS_Data_Fetcher.SnapshotService.FdsSnapshotService(uiServices.GetServiceOrThrow<ILoggingService>());
			ICS_Data_Fetcher.FdfApiWrapper.FidsInfoServiceWrapper fidsInfoService = new ICS_Data_Fetcher.FdfApiWrapper.FidsInfoServiceWrapper(ConfigFileReader.OnlineConfigDirectory);

			var devService = uiServices.GetServiceOrThrow<IDeveloperToolService>();
			// Model work is scheduled through the given coordinator, and the caller's refresh
			// action is passed through as the last argument.
			return new DataFetcher(
				TimeSpan.FromSeconds(devService.DataCacheTime),
				devService.DataCacheMode,
				() => new FqlFetcher(uiServices.GetServiceOrThrow<ILoggingService>()),
				() => new RTDataFetcher(fdfWrapper, snapshotService, fidsInfoService, true),
				() => new TimeSalesFetcher(tsServiceWrapper),
				ConfigFileReader.OnlineConfigDirectory,
				(a) => coordinator.ScheduleOnModel(a),
				refreshChartAction);
		}

		/// <summary>
		/// The catalog builds the container, then the ViewFactory export is added, then the
		/// subclass hook runs; the scope guard times all three steps.
		/// </summary>
		private CompositionContainer CreateContainer()
		{
			using (_timer.CreateSnapshotScopeGuard("Creating CompositionContainer"))
			{
				var container = new CompositionContainer(CreateCatalog());
				RegisterCompositorServices(container);
				ComposeInitialServices(container);
				return container;
			}
		}

		/// <summary>
		/// The ViewFactory receives the same container it is exported into.
		/// </summary>
		private void RegisterCompositorServices(CompositionContainer container)
		{
			#region Contract

			Contract.Requires(container != null);

			#endregion
			container.ComposeExportedValue<IViewFactory>(new ViewFactory(container));
		}

		/// <summary>
		/// Virtual, so a subclass can change which assemblies are scanned. Each
		/// OptimizedAssemblyCatalog is located by a type it contains, the AggregateCatalog merges
		/// all five, and the Ensures contract requires overrides to return a non-null catalog.
		/// </summary>
		protected virtual ComposablePartCatalog CreateCatalog()
		{
			Contract.Ensures(Contract.Result<ComposablePartCatalog>() != null);

			var result = new AggregateCatalog
			{
				Catalogs =
				{
					new OptimizedAssemblyCatalog(typeof (ObservableBase).Assembly),
					new OptimizedAssemblyCatalog(typeof (IHistoricalFetcher).Assembly),
					new OptimizedAssemblyCatalog(typeof (General.Globals).Assembly),
					new OptimizedAssemblyCatalog(typeof (ICS_Object).Assembly),
					new OptimizedAssemblyCatalog(typeof (IcsComponentApplication).Assembly)
				}
			};

			return result;
		}

		/// <summary>
		/// Empty extension point, called after the ViewFactory export and before
		/// PopulateInitialServices adds the host objects, so overrides can add exports ahead of
		/// them.
		/// </summary>
		protected virtual void ComposeInitialServices(CompositionContainer container)
		{
		}
	}
}
