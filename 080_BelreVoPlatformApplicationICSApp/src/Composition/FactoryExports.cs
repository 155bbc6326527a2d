/*
 * Serves application-wide services to MEF through exported property getters, most of them tagged
 * [OnlineService]. The part is shared, and its imported startup timer, fault listener, charting
 * application, chart wrapper and coordinator feed several getters. Some getters build a new object
 * on every read, while others hand out static instances or results of GetOrCreate-style calls. A
 * few exports depend on each other: the selection service reads HostSettingsService, and the
 * formula metadata cache reads FormulaMetadataProtocol.
 */
using System.ComponentModel.Composition;
using BelreVo.Platform.Application.ICS.Application.SessionManager;
using BelreVo.Platform.Application.ICS.General;
using BelreVo.Platform.Application.ICS.General.Composition;
using BelreVo.Platform.Application.ICS.General.FetcherCache;
using BelreVo.Platform.Application.ICS.General.FetcherCache.TickerMetadata;
using BelreVo.Platform.Application.ICS.General.TradingRecord;
using BelreVo.Platform.Application.ICS.ICS_Data_Fetcher.BelrevoApiWrapper;
using BelreVo.Platform.Application.ICS.Model;
using BelreVo.Platform.Application.ICS.Model.DocumentInfoCache;
using BelreVo.Platform.Application.ICS.Model.Logging;
using BelreVo.Platform.Application.ICS.Model.FormulaMetadata;
using BelreVo.Platform.Application.ICS.Model.Services;
using BelreVo.Platform.Application.ICS.Service;
using BelreVo.Platform.Application.ICS.Application.Services;
using BelreVo.Platform.Application.ICS.Core;
using BelreVo.Platform.Application.ICS.Core.Logging;
using BelreVo.Platform.Application.ICS.Core.Services;
using BelreVo.Platform.Application.ICS.ICS_Data_Fetcher;

namespace BelreVo.Platform.Application.ICS.Application.Composition
{
	[PartCreationPolicy(CreationPolicy.Shared)]
	class FactoryExports
	{
		/// <summary>
		/// These imports are filled by MEF composition and read inside the getters, so a getter can
		/// only work once they are satisfied.
		/// </summary>
		[Import] private IStartupTimer _startupTimer;
		[Import] private IFaultListener _faultListener;
		[Import] private IChartingApplication _chartingApplication;
		[Import] private IChartWrapper _chartWrapper;
	    [Import] private ICoordinator _coordinator;

	    [Export]
		[OnlineService]
		public IStaticResourceManager StaticResourceManager
		{
			// Wraps a freshly created static resource manager, which is given the startup timer,
			// in a session object that also receives the fault listener.
			get { return new StaticResourceSession(Model.StaticResourceManager.CreateInstance(_startupTimer), _faultListener); }
		}

		[Export]
		[OnlineService]
		public TickerMetadataCache TicherMetadataCache
		{
			// The cache is built from the DAO that IdResolutionDaoSessionManager hands out.
			get { return TickerMetadataCache.GetOrCreateInstance(IdResolutionDaoSessionManager.Instance.GetDao()); }
		}

		[Export]
		public FdsChartDebuggerService ChartDebuggerService
		{
			get
			{
				// The debugger service is shared with the chart wrapper only when that wrapper is
				// a LazyChartWrapper. Otherwise every read returns a separate new service.
				var chartWrapper = _chartWrapper as LazyChartWrapper;
				return chartWrapper == null ? new FdsChartDebuggerService() : chartWrapper.DebuggerService;
			}
		}

		[Export]
		[OnlineService]
		public IDocumentInfoManager DocumentInfoManager
		{
			get { return Model.DocumentInfoCache.DocumentInfoManager.Instance; }
		}

		[Export]
		public IHostSettingsService HostSettingsService
		{
			// A new HostSettingsService is built from the host application's settings and the
			// coordinator on every read.
			get { return new HostSettingsService(_chartingApplication.HostApplicationSettings, _coordinator); }
		}

		[Export]
		[OnlineService]
		public IServiceProtocol<FetchFormulaMetadataResponse> FormulaMetadataProtocol
		{
            get
            {
                // The environment flag chooses between a PC-side protocol and one built by the
                // service protocol factory. The factory path creates its own DefaultLoggingService
                // each time.
                if (EnvironmentFlag.UsePcSideFormulaMetadataFetcher)
                {
                    return new PcSideFormulaMetadataProtocol();
                }

                return new IcsServiceTorvozoProtocolFactory(new DefaultLoggingService()).CreateProtocol<FetchFormulaMetadataResponse>();
            }
		}

		[Export]
		[OnlineService]
		public GroupFetcherCacheManager<FormulaDescriptor, FormulaMetadata> FormulaMetadataCache
		{
            // The getter reads FormulaMetadataProtocol, so the same environment flag decides which
            // protocol backs the cache.
            get { return FormulaMetadataCacheManager.GetFormulaMetadataCache(FormulaMetadataProtocol); }
		}

		[Export]
		[OnlineService]
		public SelectionAPICreationService SelectionAPICreationService
		{
            // This reads the HostSettingsService property, so the selection service gets its own
            // new settings instance rather than one shared with other importers.
            get { return new SelectionAPICreationService(forUnitTests: false, hostSettingsService: HostSettingsService); }
        }

		[Export]
		[OnlineService]
		public TradingRecordCache TradingRecordCache
		{
			get { return TradingRecordCache.Instance; }
		}

		[Export]
		[OnlineService]
		public IWidgetResolution WidgetResolutionService
		{
			// Widget resolution is keyed on the home exchange from the host application settings.
			get { return IDResolutionWrapper.CreateWidgetResolution(_chartingApplication.HostApplicationSettings.HomeExchange); }
		}

		[Export]
		[OnlineService]
		public IRunAppWrapper RunAppWrapper
		{
			// Both wrapper exports come straight from FetcherWrapper's static members.
			get { return FetcherWrapper.RunAppWrapper; }
		}

		[Export]
		[OnlineService]
		public IThirdPipeWrapper ThirdPipeWrapper
		{
			get { return FetcherWrapper.ThirdPipeWrapper; }
		}

		[Export]
		[OnlineService]
		public ILogger Logger
		{
			// A new logger instance is returned on every read.
			get { return new KibanaLogger(); }
		}
	}
}
