/*
 * Renders a chart once per call for a batch job, using a private ICS_Engine created in batch mode.
 * Each UpdateChartAsync call holds the coordinator's synchronization while it loads the job's
 * styleset (once per instance), opens the chart document, sets the PDF font mode, applies the
 * ticker, updates the chart and builds a view model. It then raises UpdateChartCompleted on the
 * UI. When the target is the document open in the interactive session, that in-memory
 * ChartDocument is reused instead of opening the path. Failures in styleset or document loading
 * end the call early with an exception-carrying completion event.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics.Contracts;
using System.Linq;
using BelreVo.Platform.Application.ICS.Application.FdsChart;
using BelreVo.Platform.Application.ICS.Application.IcsChart;
using BelreVo.Platform.Application.ICS.Batching;
using BelreVo.Platform.Application.ICS.Core;
using BelreVo.Platform.Application.ICS.Core.Collections;
using BelreVo.Platform.Application.ICS.Core.IEnumerableExtensions;
using BelreVo.Platform.Application.ICS.Core.Logging;
using BelreVo.Platform.Application.ICS.General;
using BelreVo.Platform.Application.ICS.IO;
using BelreVo.Platform.Application.ICS.Model;
using BelreVo.Platform.Application.ICS.Model.Documents;
using BelreVo.Platform.Application.ICS.Model.DocumentsManager;
using BelreVo.Platform.Application.ICS.Model.Proxies;
using BelreVo.Platform.Application.ICS.Utilities;


namespace BelreVo.Platform.Application.ICS.Application.BatchJobApplication {
	internal sealed class BatchingServiceChartUpdater : IUpdateChart, IDisposable {
		public BatchingServiceChartUpdater(IServiceProvider services, BatchJobInfo jobInfo, ChartDocument currentChartDocument) {
			Contract.Requires(services != null);
			Contract.Requires(jobInfo != null);
			Contract.Requires(currentChartDocument != null);

			this.Services = services;
			this.StylesetFilePath = jobInfo.BatchOptions.StylesetGuiPathInfo;
			_batchJobInfo = jobInfo;
			_interactiveSessionActiveChartDocument = currentChartDocument;
			// Computed once here from the job and the interactive document's path;
			// ApplyIdentifierStateToChartInstance reads it on every call.
			_isTargetingActiveChartDocumentAdapter =
				ActiveChartDocumentChartlistAdapter.IsAdapter(jobInfo, currentChartDocument.DocumentInfo.GuiFilePathInfo);
			// The engine is owned by this updater and disposed in Dispose.
			this.ChartEngine = new ICS_Engine(this.Services, isBatchMode: true);


			IProxyFactory proxyFactory = GetProxyFactory();
			this.FdsChartViewModel = new FdsChartViewModel(this.Services, proxyFactory.GetPropertyLibraryProxy(this.ChartEngine.PropertyLibrary));
			_chartViewModelManager = new ChartViewModelManager(this.Services, this.FdsChartViewModel);
		}


		/// <summary>
		/// Runs synchronously despite its name: only the completion event is deferred to the UI.
		/// The early returns need no event of their own because LoadStylesetImpl and
		/// OpenChartDocument already raised one carrying the error.
		/// </summary>
		public void UpdateChartAsync(FilePathInfo chartFilePath, string ticker) {
			Contract.Requires(ticker != null);

			bool wasTargetingLockedTicker = false;
			using(GetCoordinator().Synchronize()) {
				// Load styleset
				if(!LoadStyleset(this.StylesetFilePath)) {
					return;
				}

				// Open target chart instance
				if(!OpenChartDocument(chartFilePath)) {
					return;
				}

				// Set the PDF font render mode based on the state's preference.
				bool embedFontForPdfExportingChecked = new ControllerStateWrapper(this.Services.GetServiceOrThrow<BelreVo.Platform.Application.ICS.Model.State>(), this.Services.GetServiceOrThrow<IStaticResourceManager>()).EmbedFontForPdfExporting;
				// Passes 2 when the state's embed-font option is on, otherwise 0.
				var waterfallTextModeValue = embedFontForPdfExportingChecked
					? 2
					: 0;
				this.Services.GetServiceOrThrow<IChartWrapper>().SetAttribute("", default(BelreVo.Interop.WelleDorUnicode.SetFlags), "PDFFontRenderMode", waterfallTextModeValue);

				// Assign series to the instance
				ICS_Chart chart = ChartEngine.CurrentChart;
				ApplyIdentifierStateToChartInstance(chart, ticker);

				chart.Update();

				ChartProxy chartProxy = GetProxyFactory().GetChartProxy(chart);
				IcsChartViewModel viewModel = _chartViewModelManager.GenerateChartViewModel(chartProxy);
				// Gives every plot an empty override message for each PlotState value; the local
				// copy fixes the value each lambda captures.
				foreach(PlotState stableP in Enum.GetValues(typeof(PlotState))) {
					PlotState stableCopy = stableP;
					viewModel.Plots.ForEach(plot => plot.AddOverrideEmptyMessage(stableCopy,string.Empty));
				}
				// Read after ApplyIdentifierStateToChartInstance, so it reflects a lock that call
				// may have just set.
				wasTargetingLockedTicker = (!chart.CanAcceptIdentifiers || chart.GetIsIdentifierLocked());
			}

			// Raised after the using block, once synchronization has been released.
			RaiseUpdateChartCompleted(new UpdateChartCompletedEventArgs(wasTargetingLockedTicker));
		}

		private void RaiseUpdateChartCompleted(UpdateChartCompletedEventArgs evtArgs) {
			// The handler is copied to a local so an unsubscribe between the null check and the
			// call cannot null it out.
			UpdateChartCompletedHandler evt = this.UpdateChartCompleted;
			if(evt == null) {
				return;
			}

            GetCoordinator().ScheduleOnUI(() => evt(this, evtArgs));
		}

		public event UpdateChartCompletedHandler UpdateChartCompleted;

		private void ApplyIdentifierStateToChartInstance(ICS_Chart targetChart, string targetTicker) {
			Contract.Requires(targetChart != null);
			Contract.Requires(targetTicker != null);
			// A locked chart keeps its current identifiers; the ticker argument is ignored.
			if(targetChart.GetIsIdentifierLocked()) {
				return;
			}else
			{
				IEnumerable<string> targetTickers = SingletonEnumerable.Create(targetTicker);
				// All three must hold: the chart is the interactive session's document, the job
				// targets that document's adapter, and the chart is in graph-all mode. Only then
				// are the job's full ticker list applied instead of the single ticker.
				bool willTargetingLockedTicker = IsInteractiveSessionActiveChartDocumentFilePath(targetChart.ChartDocumentInfo.GuiFilePathInfo) &&
											_isTargetingActiveChartDocumentAdapter && targetChart.GetIsGraphAllMode();
				if(willTargetingLockedTicker) {
					targetTickers = _batchJobInfo.BatchOptions.Tickers;
				}

				// Nulls and empties are dropped; the first remaining ticker becomes the second
				// argument. Example: Tickers {"", "A", "B"} gives {"A","B"} and {"A"}.
				string[] nonEmptyTickers = targetTickers.ExceptNullOrEmpty().ToArray();
				IdentifiersState identifiersState = IdentifiersState.Empty;
				// When no non-empty ticker remains, the chart gets IdentifiersState.Empty.
				if(nonEmptyTickers.Any()) {
					identifiersState = new IdentifiersState(nonEmptyTickers, nonEmptyTickers.Take(1));
				}

				// Locked series are modified only outside the graph-all case, and the lock is then
				// set to match that case.
				bool willModifyLockedSeries = !willTargetingLockedTicker;
				targetChart.SetPrimaryIdentifiersState(identifiersState, willModifyLockedSeries);
				targetChart.SetIsIdentifierLocked(willTargetingLockedTicker);
			}
		}

		private bool IsInteractiveSessionActiveChartDocumentFilePath(FilePathInfo filePath) {
			// Compares with FilePathInfo's == against the path captured at construction.
			return filePath == _interactiveSessionActiveChartDocument.DocumentInfo.GuiFilePathInfo;
		}

		private bool OpenChartDocument(FilePathInfo chartFilePath) {
			DocumentLoadResult openResult;
			// The interactive session's ChartDocument object is opened directly rather than
			// reloaded from its path.
			if(IsInteractiveSessionActiveChartDocumentFilePath(chartFilePath)) {
				openResult = ChartEngine.ChartsManager.OpenDocument(_interactiveSessionActiveChartDocument);
			} else {
				openResult = ChartEngine.ChartsManager.OpenDocument(BelreVo.Platform.Application.ICS.Model.Documents.ChartDocumentFilePath.SinglePath(chartFilePath), OpenDocumentOptions.None);
			}

			// On failure the completion event carries the load exception and the caller stops.
			if(!openResult.Succeeded) {
				RaiseUpdateChartCompleted(new UpdateChartCompletedEventArgs(openResult.Exception));
				return false;
			}

			return true;
		}

		private bool LoadStyleset(FilePathInfo stylesetFilePath) {
			// The styleset is loaded at most once per updater; later calls skip straight to true.
			if(IsStylesetLoaded) {
				return true;
			}

			if(!LoadStylesetImpl(stylesetFilePath)) {
				return false;
			}
			this.IsStylesetLoaded = true;
			return true;
		}

		private bool LoadStylesetImpl(FilePathInfo stylesetFilePath) {
			// An empty path counts as success, so IsStylesetLoaded becomes true without opening
			// anything.
			if(FilePathInfo.Empty == stylesetFilePath) {
				return true;
			}

			BelreVo.Platform.Application.ICS.Model.State appState = this.Services.GetService<BelreVo.Platform.Application.ICS.Model.State>();
			if(appState == null) {
				// Unlike load errors, this throws out of UpdateChartAsync, and no completion event
				// is raised.
				throw new InvalidOperationException(IcsApplicationStrings.ApplicationStateServiceRequiredError);
			}

			Exception error;
			ChartEngine.StylesetsManager.OpenDocument(stylesetFilePath, out error, true);
			if(error == null) {
				return true;
			}

			RaiseUpdateChartCompleted(new UpdateChartCompletedEventArgs(error));
			return false;
		}

		private IProxyFactory GetProxyFactory() {
			return this.Services.GetServiceOrThrow<IProxyFactory>(IcsApplicationStrings.ProxyFactoryServiceRequiredError);
		}

		private ICoordinator GetCoordinator() {
			return this.Services.GetServiceOrThrow<ICoordinator>(IcsApplicationStrings.CoordinatorServiceRequiredError);
		}

		/// <summary>
		/// Repeated calls do nothing; the view-model manager is released before the
		/// FdsChartViewModel it was built with, then the engine.
		/// </summary>
		public void Dispose() {
			if(IsDisposed) {
				return;
			}

			_chartViewModelManager.Dispose();
			this.FdsChartViewModel.Dispose();
			this.ChartEngine.Dispose();

			IsDisposed = true;
		}

		private bool IsDisposed { get; set; }

		private ICS_Engine ChartEngine { get; set; }

		private IServiceProvider Services { get; set; }

		private bool IsStylesetLoaded { get; set; }

		private FilePathInfo StylesetFilePath { get; set; }

		private FdsChartViewModel FdsChartViewModel { get; set; }

		private readonly ChartDocument _interactiveSessionActiveChartDocument;

		private readonly BatchJobInfo _batchJobInfo;
		private readonly bool _isTargetingActiveChartDocumentAdapter;
		private readonly ChartViewModelManager _chartViewModelManager;

		/// <summary>
		/// Caches a single IcsChartViewModel keyed by the ChartProxy it was built from, so repeated
		/// updates of the same proxy reuse it.
		/// </summary>
		private sealed class ChartViewModelManager : IDisposable {
			public ChartViewModelManager(IServiceProvider services, FdsChartViewModel fdsChartPresenter) {
				Contract.Requires(services != null);
				Contract.Requires(fdsChartPresenter != null);

				_services = services;
				_fdsChartPresenter = fdsChartPresenter;
			}

			public IcsChartViewModel GenerateChartViewModel(ChartProxy chartProxy) {
				Contract.Requires(chartProxy != null);
				IcsChartViewModel viewModel;
				// The proxy is compared with ==; a different proxy causes the cached view model to
				// be replaced.
				if(_viewModelToken == chartProxy) {
					viewModel = _viewModel;
				} else {
					// The previous view model is disposed before its replacement is created.
					if(_viewModel != null) {
						_viewModel.Dispose();
					}

					_viewModel = IcsChartViewModel.CreateViewModel(_services, chartProxy, _fdsChartPresenter);
					_viewModelToken = chartProxy;
					viewModel = _viewModel;
				}

				return viewModel;
			}

			/// <summary>
			/// Disposes only the cached view model; the FdsChartViewModel belongs to the outer
			/// class, which disposes it itself.
			/// </summary>
			public void Dispose() {
				if(_isDisposed) {
					return;
				}

				if(_viewModel != null) {
					_viewModel.Dispose();
				}

				_isDisposed = true;
			}

			private readonly IServiceProvider _services;
			private readonly FdsChartViewModel _fdsChartPresenter;
			private bool _isDisposed;
			private ChartProxy _viewModelToken;
			private IcsChartViewModel _viewModel;
		}
	}
}
