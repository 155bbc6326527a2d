/*
 * Base view model for a chart's top toolbar. It exposes chart and engine state to the view through
 * bound, observable and computed properties, and turns toolbar actions into commands that resolve
 * a service and forward the request. The constructor does all the wiring: it binds properties to
 * the chart and engine, creates every command, and registers operation-manager callbacks that
 * drive a delayed busy spinner. It also registers the toolbar with IChartActivatedService. Dispose
 * undoes the callback registrations and the service registration, so it must be called before the
 * toolbar is dropped.
 */
using System;
using System.Collections.Generic;
using System.Linq.Expressions;
using System.Threading.Tasks;
using System.Windows.Input;
using BelreVo.Platform.Application.ICS.Application.Exporting;
using BelreVo.Platform.Application.ICS.Application.Messages;
using BelreVo.Platform.Application.ICS.Application.Parameters.UI;
using BelreVo.Platform.Application.ICS.Application.Services;
using BelreVo.Platform.Application.ICS.Core;
using BelreVo.Platform.Application.ICS.General;
using BelreVo.Platform.Application.ICS.General.ChartTypeBehavior;
using BelreVo.Platform.Application.ICS.General.Utilities;
using BelreVo.Platform.Application.ICS.IO;
using BelreVo.Platform.Application.ICS.Model;
using BelreVo.Platform.Application.ICS.Model.Batching;
using BelreVo.Platform.Application.ICS.Model.Documents;
using BelreVo.Platform.Application.ICS.Model.Proxies;
using BelreVo.Platform.Dialogs;
using GalaSoft.MvvmLight.Command;
using GalaSoft.MvvmLight.Messaging;
using System.Windows.Threading;
using System.Linq.Expressions;
using BelreVo.Platform.Application.ICS.Application.ChartCreation;
using BelreVo.Platform.Application.ICS.Application.BatchingDialog;
using BelreVo.Platform.Application.ICS.Application.Dialogs;
using BelreVo.Platform.Application.ICS.Application.Infrastructure;
using BelreVo.Platform.Application.ICS.Application.BatchJobApplication;
using BelreVo.Platform.Application.ICS.Application.Parameters;
using BelreVo.Platform.Application.ICS.Application.DebugViews.FdsChart;
using BelreVo.Platform.Application.ICS.Utilities;
namespace BelreVo.Platform.Application.ICS.Application.Toolbars.TopToolbars
{
    /// <summary>
    /// Abstract, so a concrete toolbar supplies the chart, engine, chartlist engine and service
    /// provider. The collapse widths are virtual so a subclass can change the thresholds.
    /// </summary>
    public abstract class TopToolbarViewModel : ViewModelBase, IDisposable
    {
        #region Fields

        /// <summary>
        /// The chart every binding and most commands act on; it is fixed at construction.
        /// </summary>
        private readonly ChartProxy _chart;
        /// <summary>
        /// Read only by Batch, to find the active chartlist for the batch dialog.
        /// </summary>
        private readonly ChartlistEngineProxy _clEngine;
        /// <summary>
        /// Source of the ActiveStylesetPath and IsTopToolbarVisible bindings; it also receives the
        /// ticks-observer state and is handed to the debug parameter controller.
        /// </summary>
        private readonly EngineProxy _engine;

        /// <summary>
        /// In milliseconds; becomes the spinner timer's interval. An ordinary operation shows the
        /// spinner only if it is still running when this delay has passed.
        /// </summary>
        private const int SpinnerDelay = 200;
        /// <summary>
        /// Name of a user-level environment variable that TicksObserverEnabled reads once.
        /// </summary>
        private const string _tickCheckEnvirmentVar = "ICS_CHECK_TICK";
        /// <summary>
        /// Null means the environment variable has not been read yet; after the first read it holds
        /// the cached answer.
        /// </summary>
        private bool? _ticksObserverEnabled;
        /// <summary>
        /// A DispatcherTimer raises Tick on the dispatcher of the thread that created it, so
        /// ShowSpinner is set on that thread.
        /// </summary>
        private readonly DispatcherTimer _spinnerTimer = new DispatcherTimer();
        /// <summary>
        /// Fixed 650 unless a subclass overrides it.
        /// </summary>
        public virtual double CollapseWidthRightPanel
        {
            get { return 650; }
        }

        /// <summary>
        /// Fixed 700 unless a subclass overrides it.
        /// </summary>
        public virtual double CollapseWidthNewOpenSaveChart
        {
            get { return 700; }
        }
        /// <summary>
        /// Resolved on every access; GetServiceOrThrow makes a missing registration fail at the
        /// call instead of returning null.
        /// </summary>
        private IDeveloperToolService DeveloperTools
        {
            get { return Services.GetServiceOrThrow<IDeveloperToolService>(); }
        }
        public bool TicksObserverEnabled
        {
            get
            {
                // The lookup runs only on the first get; later changes to the variable are not
                // seen by this instance.
                if (_ticksObserverEnabled == null)
                {
                    // Only the exact string "1" enables the observer; an unset variable or any
                    // other value gives false.
                    _ticksObserverEnabled = Environment.GetEnvironmentVariable(_tickCheckEnvirmentVar, EnvironmentVariableTarget.User) == "1";
                }

                // Never null at this point, because the branch above has just assigned it.
                return _ticksObserverEnabled.GetValueOrDefault();
            }
        }


        /// <summary>
        /// Read from EnvironmentFlag on every get; nothing is cached here.
        /// </summary>
        public bool AreDeveloperToolsEnabled
        {
            get { return EnvironmentFlag.AreDeveloperToolsEnabled; }
        }

        public bool UsingMockRealTime
        {
            get { return EnvironmentFlag.UseMockRTSource; }
        }

        public ChartProxy Chart
        {
            get { return _chart; }
        }

        /// <summary>
        /// Passed to CreateProperty as the name under which change notification is raised.
        /// </summary>
        private const string TicksObserverStartedPropertyName = "TicksObserverStarted";
        private readonly ObservableProperty<bool> _ticksObserverStarted;
        public bool TicksObserverStarted
        {
            // Returns the local observable value, not a value read back from the engine.
            get { return _ticksObserverStarted.Value; }
            set
            {
                // The local value is set first, so change notification goes out before the engine
                // is told through SetTicksObserverStarted.
                _ticksObserverStarted.Value = value;
                _engine.SetTicksObserverStarted(value);
            }
        }




        /// <summary>
        /// Bound to _chart under the name FillEmptyBins; the getter reads whatever value the
        /// binding last reported.
        /// </summary>
        private readonly BoundProperty<bool> _fillEmptyBins;

        public bool FillEmptyBins
        {
            get { return _fillEmptyBins.Value; }
            // The setter never assigns _fillEmptyBins. It only asks the chart to change, and
            // neither returned task is awaited, so the getter can still show the old value right
            // after a set.
            set
            {
                Chart.SetFillEmptyBinsAsync(value);
                // Required to recompute cache table query.
                Chart.UpdateAsync();
            }
        }

        /// <summary>
        /// Written by the instance-width binding set up in the constructor.
        /// </summary>
        private double _toolbarWidth;
        public double ToolbarWidth
        {
            get { return _toolbarWidth; }
            set
            {
                // Each set raises change notification, even when the value is unchanged.
                _toolbarWidth = value;
                OnPropertyChanged(nameof(ToolbarWidth));
            }
        }

        /// <summary>
        /// Bound to _chart under the name IsRightPanelEnabled.
        /// </summary>
        private readonly BoundProperty<bool> _isRightPanelEnabled;

        public bool IsRightPanelEnabled
        {
            get { return _isRightPanelEnabled.Value; }
            // As with FillEmptyBins, the setter does not touch _isRightPanelEnabled; the getter
            // follows the chart through the binding.
            set
            {
                // Updates the chart returns a task, but we don't need to know
                // when everything is finished.
                _chart.SetRightPanelEnabledAsync(value);
            }
        }

        private const string IsTopToolbarVisiblePropertyName = "IsTopToolbarVisible";
        /// <summary>
        /// Bound to the engine under a key that differs from the property name, so the view reads
        /// the engine's value directly.
        /// </summary>
        private readonly BoundProperty<bool> _isTopToolbarVisible;
        /// <summary>
        /// Read-only; the toolbar cannot hide itself through this property.
        /// </summary>
        public bool IsTopToolbarVisible
        {
            get { return _isTopToolbarVisible.Value; }
        }


        private const string ShowSpinnerPropertyName = "ShowSpinner";
        /// <summary>
        /// Whether or not to show a spinner overlay instead of the actions buttons.
        /// There is a 200ms hold that happens before being on to avoid flashing.
        /// </summary>
        private readonly ObservableProperty<bool> _showSpinner;
        /// <summary>
        /// The private setter means only the timer tick and the operation callbacks can change it.
        /// </summary>
        public bool ShowSpinner
        {
            get { return _showSpinner.Value; }
            private set { _showSpinner.Value = value; }
        }

        public const string ActiveStylesetPathPropertyName = "ActiveStylesetPath";
        /// <summary>
        /// Protected, so subclasses can reach the binding itself; the engine source key is the same
        /// name as the property.
        /// </summary>
        protected BoundProperty<FilePathInfo> _activeStylesetPath;
        public FilePathInfo ActiveStylesetPath
        {
            get { return _activeStylesetPath.Value; }
        }

        /// <summary>
        /// Backs ChartTypeBehavior through the chart binding. CanDownloadToExcel depends on it, so
        /// any change of behavior recomputes that flag.
        /// </summary>
        private readonly BoundProperty<ChartBehavior> _chartTypeOptions;
        public ChartBehavior ChartTypeBehavior
        {
            get { return _chartTypeOptions.Value; }
        }

        private const string ChartCreatorPropertyName = "ChartCreator";
        /// <summary>
        /// Assigned a single ChartCreatorViewModel in the constructor and not replaced afterwards.
        /// </summary>
        private readonly ObservableProperty<ChartCreatorViewModel> _chartCreator;
        public ChartCreatorViewModel ChartCreator
        {
            get { return _chartCreator.Value; }
        }

        /// <summary>
        /// This and the next two parameter view models are created once in the constructor, each
        /// wrapping a parameter object built on the same chart.
        /// </summary>
        public ChartCurrencyParameterViewModel ChartCurrencyParameter { get; private set; }

        public PrimaryIdentifierParameterViewModel PrimaryIdentifierParameter { get; private set; }

        public PeriodToolbarViewModel PeriodToolbar { get; private set; }

        #endregion

        #region Constructors

        /// <summary>
        /// The order of setup matters. The bindings and properties read by the computed
        /// CanDownloadToExcel must exist before it is created, and the toolbar registers with
        /// IChartActivatedService last, once it is fully built.
        /// </summary>
        protected TopToolbarViewModel(ChartProxy chart, EngineProxy engine, ChartlistEngineProxy clEngine, IServiceProvider services) : base(services)
        {
            _chart = chart;
            _clEngine = clEngine;
            _engine = engine;
            // Starts false; the engine is not told about this initial value, only about later
            // sets.
            _ticksObserverStarted = CreateProperty(TicksObserverStartedPropertyName, false);

            _fillEmptyBins = BindProperty<bool>(nameof(FillEmptyBins), _chart);
            _isRightPanelEnabled = BindProperty<bool>(nameof(IsRightPanelEnabled), _chart);
            _chartTypeOptions = BindProperty<ChartBehavior>(nameof(ChartTypeBehavior), _chart);
            // The overload with a source name binds to the engine's ActiveStylesetPath entry.
            _activeStylesetPath = BindProperty<FilePathInfo>(ActiveStylesetPathPropertyName, _engine, ActiveStylesetPathPropertyName);

            // Refresh forces a chart update; the returned task is not awaited, so the command
            // returns at once.
            _refreshCommand = new StrongRelayCommand(() =>
                {
                    chart.ForceUpdateAsync();
                });
            _batchCommand = new RelayCommand(Batch);

            _showSpinner = CreateProperty(ShowSpinnerPropertyName, false);

            _helpCommand = new RelayCommand(HelpCommandHandler);
            _launchApplicationSettingsCommand = new StrongRelayCommand(() =>
                {
                    // IChartingApplication is resolved when the command runs, not at construction,
                    // so the latest shell view model is used.
                    services.GetService<IChartingApplication>().ShellViewModel.ChartApplication.LaunchApplicationSettingsDialog();
                });

            // The file manager is launched through IDialogServices, which is also resolved only
            // when the command runs.
            _manageChartsCommand = new StrongRelayCommand(() => services.GetService<IDialogServices>().LaunchFileManager());
            _changeStylesetCommand = new StrongRelayCommand(ChangeStylesetCommandHandler);
            // The engine key passed here is the source; IsTopToolbarVisiblePropertyName is the
            // name raised to the view.
            _isTopToolbarVisible = BindProperty<bool>(IsTopToolbarVisiblePropertyName, engine, "ICS$SHOW_TOP_TOOLBAR");
            // Param setup
            PrimaryIdentifierParameter = new PrimaryIdentifierParameterViewModel(services, new PrimaryIdentifierParameter(chart));
            ChartCurrencyParameter = new ChartCurrencyParameterViewModel(services, new ChartCurrencyParameter(chart));
            PeriodToolbar = new PeriodToolbarViewModel(services, new PeriodToolbarParameter(chart));
            // Command setup
            _copyAsCommand = new RelayCommand<CopyAs>(CopyAsCommandHandler);
            _exportToExcelCommand = new RelayCommand<ExportToExcel>(ExportToExcelCommandHandler);
            //Chart Type Things
            _currentBehaviorKeys = ComputeProperty<IEnumerable<string>>(nameof(CurrentBehaviorKeys), Services.GetService<IStaticResourceManager>().ChartTypeBehaviors.GetAllKeys);

            // Takes IChartsServices from the provider with GetServiceOrThrow, so construction
            // fails if that service is not registered.
            _chartCreator = CreateProperty(ChartCreatorPropertyName, new ChartCreatorViewModel(Services.GetServiceOrThrow<IChartsServices>()));

            _openChartCommand = new RelayCommand(OpenCommandHandler);
            _saveChartCommand = new RelayCommand(SaveCommandHandler);
            _saveChartAsCommand = new RelayCommand(SaveChartAsCommandHandler);
            _chartOptionsCommand = new RelayCommand(ChartOptionsCommandHandler);

            // Debug Commands
            _dumpTemplateCommand = new RelayCommand<bool>(DumpTemplateCommandHandler);
            _dumpAllFormulaMetadataFetchesCommand = new RelayCommand(DumpAllFormulaMetadataFetchesCommandHandler);
            _dumpChartFqlFetchesCommand = new RelayCommand(DumpChartFqlFetchesCommandHandler);
            _dumpChartTimeSalesFetchesCommand = new RelayCommand(DumpChartTimeSalesFetchesCommandHandler);
            _dumpAllBenchmarkResolutionsCommand = new RelayCommand(DumpAllBenchmarkResolutionsCommandHandler);
            _importTemplateCommand = new RelayCommand(ImportTemplateCommandHandler);
            _exportTemplateBeforeLoadingCommand = new RelayCommand(ExportTemplateBeforeLoadingCommandHandler);
            _exportChartJsonBeforeLoadingCommand = new RelayCommand(ExportChartDocumentBeforeLoadingCommandHandler);

            _dumpChartDocumentCommand = new RelayCommand(DumpChartDocumentCommandHandler);
            _importChartDocumentCommand = new RelayCommand(ImportChartDocumentCommandHandler);
            _dumpAllBehaviorsCommand = new RelayCommand(DumpAllBehaviorsCommandHandler);
            _dumpBehaviorCommand = new RelayCommand(DumpBehaviorCommandHandler);
            _loadBehaviorCommand = new RelayCommand(LoadBehaviorCommandHandler);
            // The string parameter is the behavior key handed to the chart.
            _setChartBehaviorCommand = new RelayCommand<string>(SetChartBehaviorCommandHandler);

            _showFdsChartDebugLog = new RelayCommand(ShowFdsChartDebugLogCommandHandler);
            _launchMockRTController = new RelayCommand(LaunchMockRTControllerCommandHandler);
            _launchDebugParameterControllerCommand = new RelayCommand(LaunchDebugParameterControllerCommandHandler);
            _dumpApplicationStateCommand = new RelayCommand(DumpApplicationStateCommandHandler);
            _saveLocalChartDocumentToOnlineCommand = new StrongRelayCommand(SaveAsLocalDocumentToOnlineHandler);
            _saveActiveChartlistDocumentToLocalDiskCommand = new RelayCommand(SaveActiveChartlistDocumentToLocalDiskCommandHandler);
            _toggleAutomationVisualizerCommand = new RelayCommand(ToggleAutomationVisualizerCommandHandler);
            _saveDrawingToolConfigOptionCommand = new RelayCommand(SaveDrawingToolConfigOptionCommandHandler);
            _loadDrawingToolConfigOptionCommand = new RelayCommand(LoadDrawingToolConfigOptionCommandHandler);
            _saveNewChartlistFromFolderCommand = new RelayCommand(NewChartlistFromFolderCommandHandler);
            // Init

            Services.GetServiceOrThrow<BindableInstancePropertiesService>().WeakBind(this, x => x.InstanceWidth, newWidth => ToolbarWidth = newWidth);
            // Long-running operations show the spinner immediately through OnLongRunningBegin.
            Services.GetServiceOrThrow<IOperationManager>().AddBehaviorCallbacks(OperationBehavior.LongRunning, OnLongRunningBegin, OnLongRunningEnd);
            // Other operations only start the delay timer. Both kinds end through
            // OnLongRunningEnd, and Dispose must remove these exact delegate pairs.
            Services.GetServiceOrThrow<IOperationManager>().AddBehaviorCallbacks(OperationBehavior.None, OnAnyOperationBegin, OnLongRunningEnd);

            // Trace: an operation with behavior None that starts at 0 ms and ends at 150 ms stops
            // the timer before its first tick, so no spinner appears. One that ends at 300 ms
            // shows the spinner from 200 ms to 300 ms.
            _spinnerTimer.Interval = TimeSpan.FromMilliseconds(SpinnerDelay);
            // The tick shows the spinner and stops the timer, so each Start produces at most one
            // tick.
            _spinnerTimer.Tick += (_, __) =>
            {
                ShowSpinner = true;
                _spinnerTimer.Stop();
            };

            // These do not update live. We will use the value the first time they are queried.
            _caccessSupportsExcelConnect = new ObservableAsynchronousLazy<bool>(false, () =>
                (CaccessUtilities.HasCode("00INHOUSE")
                    || !CaccessUtilities.HasCode("00NEL"))
                && (CaccessUtilities.HasCode("00ECI")
                    || CaccessUtilities.HasCode("00ECW")));

            // True only when the access-code check passed, a chart behavior is set, and that
            // behavior does not disable Excel connect. A null behavior gives false.
            _canDownloadToExcel = ComputeProperty(nameof(CanDownloadToExcel),
                () => _caccessSupportsExcelConnect.Value && ChartTypeBehavior != null && !ChartTypeBehavior.DisableExcelConnect);
            // Recomputes whenever ChartTypeBehavior raises change notification on this view model.
            _canDownloadToExcel.AddDependency(this, nameof(ChartTypeBehavior));
            // Recomputes whenever the lazy raises PropertyChanged, such as when its deferred value
            // becomes available, so the flag can turn true after construction.
            _caccessSupportsExcelConnect.PropertyChanged += (_, __) => _canDownloadToExcel.Recompute();

            // Evaluated once here from a registry setting and an access code, so IsEconVisible
            // never changes for this instance.
            _caccessConvertEconCharts = Core.Registry.RegistryAccessor.Instance.EconChartTypeEnabled &&
                CaccessUtilities.HasCode("01ICC");

            // Registered last, once every command and binding exists; Dispose unregisters it.
            Services.GetServiceOrThrow<IChartActivatedService>().AddTopToolbar(this);
        }

        #endregion Constructors

        #region Public Events

        /// <summary>
        /// Fires when this is being activated.
        /// </summary>
        public event EventHandler ChartActivated;

        #endregion Public Events

        #region Internal Methods

        /// <summary>
        /// Raises ChartActivated with the caller's sender rather than this toolbar, and with a new
        /// EventArgs on each call; nothing happens if there are no subscribers.
        /// </summary>
        internal void OnChartActivated(object sender)
        {
            ChartActivated?.Invoke(sender, new EventArgs());
        }

        #endregion Internal Methods

        #region Private Methods

        /// <summary>
        /// Starts the delay for operations that are not marked long-running; the spinner appears
        /// only if the timer ticks before OnLongRunningEnd runs.
        /// </summary>
        private void OnAnyOperationBegin()
        {
            _spinnerTimer.Start();
        }

        /// <summary>
        /// Stops any pending delay so the tick cannot set ShowSpinner again later, then shows the
        /// spinner at once.
        /// </summary>
        private void OnLongRunningBegin()
        {
            _spinnerTimer.Stop();
            ShowSpinner = true;
        }

        /// <summary>
        /// Shared end handler for both operation behaviors: it cancels a pending delay and hides
        /// the spinner.
        /// </summary>
        private void OnLongRunningEnd()
        {
            _spinnerTimer.Stop();
            ShowSpinner = false;
        }

        private void ChangeStylesetCommandHandler()
        {
            // The styleset dialog flow belongs to IStylesetsServices; the returned task is not
            // awaited.
            Services.GetServiceOrThrow<IStylesetsServices>().OpenStylesetAsync();
        }

        /// <summary>
        /// Maps the toolbar's export choice to a download mode and target.
        /// </summary>
        private void ExportToExcelCommandHandler(ExportToExcel mode)
        {
            var chartExportService = Services.GetServiceOrThrow<IChartExportService>();

            // These defaults apply to any mode that has no case below, giving fetched codes on a
            // single worksheet.
            var downloadMode = ExcelDownloadMode.FetchCodes;
            var downloadTarget = ExcelDownloadTarget.SingleWorksheet;
            // Example: RawDataSeparate sets both values, giving RawData on SeparateWorksheets;
            // FqlCodes changes only the mode, giving FetchFqlCodes on a SingleWorksheet.
            switch (mode)
            {
                case ExportToExcel.FdsCodesSeparate:
                    downloadTarget = ExcelDownloadTarget.SeparateWorksheets;
                    break;
                case ExportToExcel.RawDataSeparate:
                    downloadMode = ExcelDownloadMode.RawData;
                    downloadTarget = ExcelDownloadTarget.SeparateWorksheets;
                    break;
                case ExportToExcel.RawDataSingle:
                    downloadMode = ExcelDownloadMode.RawData;
                    break;
                case ExportToExcel.FqlCodes:
                    downloadMode = ExcelDownloadMode.FetchFqlCodes;
                    break;
            }

            // The usage payload is built by a delegate passed to TryLogAsJsonValue, after the mode
            // and target are settled.
            LogUsageUtilities.TryLogAsJsonValue(LogUsageUtilities.LogConstants.ChartOps,
                () => new
                {
                    source = "toolbar",
                    connectionType = downloadMode.ToString(),
                    downloadMode = downloadTarget.ToString()
                });

            // The chart export service does the export; the task is not awaited.
            chartExportService.DownloadToExcelAsync(_chart, downloadMode, downloadTarget);
        }

        /// <summary>
        /// Maps the toolbar's copy choice to a clipboard format, logs it, then asks the export
        /// service to copy the chart.
        /// </summary>
        private void CopyAsCommandHandler(CopyAs arg)
        {
            var chartExportService = Services.GetServiceOrThrow<IChartExportService>();
            // Bitmap is used for any choice that has no case below.
            ChartClipboardFormat copyFormat = ChartClipboardFormat.Bitmap;
            switch (arg)
            {
                case CopyAs.Metafile:
                    copyFormat = ChartClipboardFormat.Metafile;
                    break;
                case CopyAs.ActiveChart:
                    copyFormat = ChartClipboardFormat.ActiveChart;
                    break;
            }

            LogUsageUtilities.TryLogAsJsonValue(LogUsageUtilities.LogConstants.ChartOps,
                () => new
                {
                    source = "toolbar",
                    clipboardType = copyFormat.ToString(),
                });

            chartExportService.CopyToClipboardAsync(_chart, copyFormat);
        }

        /// <summary>
        /// Runs the batch dialog and, if it returns a result, starts a print or export job for the
        /// active chart document. The job runs on a batching-services instance that is disposed
        /// when the job's task continues on the UI.
        /// </summary>
        private void Batch()
        {
            var batchingServiceMaker = Services.GetServiceOrThrow<BatchingServicesReferenceManager>();
            var dialogServices = Services.GetServiceOrThrow<IDialogServices>();
            // When no chartlist is active, the dialog gets ChartlistDocument.Empty instead of
            // null.
            ChartlistDocument chartlistDoc = _clEngine.ActiveChartlist ?? ChartlistDocument.Empty;
            var batchVM = dialogServices.LaunchBatchJobDialog(_chart, chartlistDoc);
            // A null result from the dialog ends the method before any batching services are
            // created or preferences saved.
            if (batchVM == null)
            {
                return;
            }
            var batchingService = batchingServiceMaker.CreateNewBatchingServices();

            // Checked after the dialog so that a dismissed dialog never needs batching services.
            if (batchingService == null)
            {
                throw new InvalidOperationException(IcsApplicationStrings.BatchingServiceRequiredError);
            }

            var chartsServices = Services.GetServiceOrThrow<IChartsServices>();
            var operationCoordinator = Services.GetServiceOrThrow<ICoordinator>();
            var appService = Services.GetServiceOrThrow<IApplicationService>();

            var getChartDocumentTask = chartsServices.GetActiveChartDocumentAsync();

            // The continuation runs on the UI only if fetching the document ran to completion; if
            // that task fails or is cancelled, no job is started and the batching services created
            // above are not disposed here.
            operationCoordinator.ContinueOnUI(getChartDocumentTask, (doc) =>
            {
                AsyncBatchJobInfo jobInfo;
                // The dialog's mode picks the job type; each branch takes its settings from the
                // dialog view model.
                if (batchVM.IsPrintMode)
                {
                    jobInfo = batchingService.PrintJobAsync(batchVM.GetPrintInfo(), doc);
                }
                else
                {
                    jobInfo = batchingService.ExportJobAsync(batchVM.GetExportInfo(), doc);
                }

                // Disposes the batching services once the job task continues on the UI, after
                // MonitorBatchJobAsync has been called below.
                operationCoordinator.ContinueOnUI(jobInfo.JobTask, () =>
                {
                    batchingServiceMaker.DisposeBatchingServices();
                });

                // Called in the same continuation that starts the job, so the job id exists before
                // monitoring begins.
                appService.MonitorBatchJobAsync(jobInfo.JobId);
            }, TaskContinuationOptions.OnlyOnRanToCompletion);
            // This block runs right after the document fetch is scheduled and does not wait for
            // it, so preferences are saved even if the job never starts.
            if (batchVM.ShouldSetSelectedBatchPreferencesAsDefault)
            {
                BatchPreferences batchPreferences = batchVM.GenerateBatchPreferences();
                // In chartlist mode the preferences go into the chartlist the dialog selected;
                // otherwise they become the application-wide default.
                if (batchVM.IsChartlistMode)
                {
                    var clService = Services.GetServiceOrThrow<IChartlistsServices>();
                    clService.SaveBatchPreferencesToDocumentAsync(batchVM.GetSelectedChartlistDocument(), batchPreferences);
                }
                else
                {
                    // The application state object is changed in place, and
                    // SaveApplicationStateAsync is then called to save it.
                    var applicationState = appService.GetApplicationState();
                    applicationState.BatchPreferences = batchPreferences;

                    appService.SaveApplicationStateAsync();
                }
            }
        }

        /// <summary>
        /// The save, save-as and open handlers hand the whole flow to IChartsServices and do not
        /// await the returned tasks.
        /// </summary>
        private void SaveCommandHandler()
        {
            Services.GetService<IChartsServices>().SaveActiveDocumentAsync();
        }

        private void SaveChartAsCommandHandler()
        {
            Services.GetService<IChartsServices>().SaveActiveDocumentAsAsync();
        }

        private void OpenCommandHandler()
        {
            Services.GetService<IChartsServices>().OpenDocumentAsync();
        }

        /// <summary>
        /// Opens online help for the module and topic stored under two keys in the charting
        /// application's State.
        /// </summary>
        private void HelpCommandHandler()
        {
            IChartingApplication chartingApplication = Services.GetServiceOrThrow<IChartingApplication>();
            // These initial values are always overwritten, because TryGetValue must assign its out
            // arguments.
            object moduleObj = String.Empty;
            object topicObj = String.Empty;

            chartingApplication.State.TryGetValue("OAHelpModule", out moduleObj);
            chartingApplication.State.TryGetValue("OAHelpTopic", out topicObj);

            // A missing entry or a value that is not a string becomes an empty string, so
            // LaunchOnlineAssistant never gets null.
            OnlineUtils.LaunchOnlineAssistant(moduleObj as string ?? String.Empty, topicObj as string ?? String.Empty);
        }

        private void DumpBehaviorCommandHandler()
        {
            Services.GetService<IChartsServices>().SaveChartBehaviorToLocalDisk(this._chart);
        }

        private void SetChartBehaviorCommandHandler(string behaviorKey)
        {
            // The key comes from the command parameter; the returned task is not awaited.
            _chart.SetChartTypeBehaviorKeyAsync(behaviorKey);
        }

        /// <summary>
        /// Backed by the computed property from the constructor; its value changes only when
        /// Recompute is called.
        /// </summary>
        public IEnumerable<string> CurrentBehaviorKeys
        {
            get { return _currentBehaviorKeys.Value; }
        }

        private void DumpAllBehaviorsCommandHandler()
        {
            Services.GetServiceOrThrow<IDeveloperToolService>().ExportAllChartTypeBehaviorsAsync();
        }

        /// <summary>
        /// Recomputes after the load call returns, so CurrentBehaviorKeys includes the newly loaded
        /// behavior.
        /// </summary>
        private void LoadBehaviorCommandHandler()
        {
            Services.GetServiceOrThrow<IChartsServices>().LoadChartTypeBehavior();
            _currentBehaviorKeys.Recompute();
        }

        /// <summary>
        /// activeGraph is the bool command parameter and is passed through unchanged.
        /// </summary>
        private void DumpTemplateCommandHandler(bool activeGraph)
        {
            Services.GetServiceOrThrow<IChartsServices>().SaveChartTemplateToLocalDisk(_chart, activeGraph);
        }

        private void DumpAllFormulaMetadataFetchesCommandHandler()
        {
            Services.GetServiceOrThrow<IDeveloperToolService>().ExportAllFormulaMetadataFetchesAsync();
        }

        private void DumpChartFqlFetchesCommandHandler()
        {
            Services.GetServiceOrThrow<IDeveloperToolService>().ExportAllChartFqlFetchesAsync(this._chart);
        }

        private void SaveAsLocalDocumentToOnlineHandler()
        {
            Services.GetService<IDeveloperToolService>().SaveChartDocumentToOnline();
        }

        /// <summary>
        /// Uses the DeveloperTools property, which throws if the developer tool service is not
        /// registered.
        /// </summary>
        private void SaveActiveChartlistDocumentToLocalDiskCommandHandler()
        {
            DeveloperTools.SaveActiveChartlistDocumentToLocalDiskAsync();
        }

        private void DumpChartTimeSalesFetchesCommandHandler()
        {
            Services.GetServiceOrThrow<IDeveloperToolService>().ExportAllChartTimeSalesFetchesAsync(this._chart);
        }

        private void DumpAllBenchmarkResolutionsCommandHandler()
        {
            Services.GetServiceOrThrow<IDeveloperToolService>().ExportAllBenchmarkResolutionsAsync();
        }

        private void ImportTemplateCommandHandler()
        {
            Services.GetServiceOrThrow<IDeveloperToolService>().LoadTemplateFromLocalDiskAsync();
        }

        private void ImportChartDocumentCommandHandler()
        {
            Services.GetServiceOrThrow<IDeveloperToolService>().LoadChartDocumentFromLocalDiskAsync();
        }

        private void ExportTemplateBeforeLoadingCommandHandler()
        {
            Services.GetServiceOrThrow<IDeveloperToolService>().SaveActiveChartDocumentTemplateXmlBeforeLoadingToLocalDiskAsync();
        }

        private void ExportChartDocumentBeforeLoadingCommandHandler()
        {
            Services.GetServiceOrThrow<IDeveloperToolService>().SaveActiveChartDocumentJsonBeforeLoadingToLocalDiskAsync();
        }

        private void DumpChartDocumentCommandHandler()
        {
            Services.GetServiceOrThrow<IChartsServices>().SaveChartDocumentToLocalDisk();
        }

        private void ChartOptionsCommandHandler()
        {
            // The predicate accepts every type, so the options dialog is not filtered.
            Services.GetService<IMessenger>().Send(new ChartOptionsDialogMessage(_chart, (type) => true));
        }

        private void LaunchMockRTControllerCommandHandler()
        {
            // A new controller view model is created on each invocation and shown through the
            // shell dialog service.
            var viewModel = new MockRealTimeControllerViewModel(Services);
            Services.GetServiceOrThrow<IDialogServices>().LaunchShellDialog(viewModel);
        }

        private void LaunchDebugParameterControllerCommandHandler()
        {
            Services.GetServiceOrThrow<IDeveloperToolService>().LaunchDebugParameterController(this._engine);
        }

        private void DumpApplicationStateCommandHandler()
        {
            Services.GetServiceOrThrow<IDeveloperToolService>().ExportApplicationStateAsync();
        }

        private void ShowFdsChartDebugLogCommandHandler()
        {
            // Each invocation opens a new, separate debug-log window with its own view model; Show
            // returns without waiting for the window to close.
            var viewModel = new FdsChartDebugLogViewModel(Services);
            var view = new FdsChartDebugLogView
            {
                DataContext = viewModel,
            };

            view.Show();
        }

        #endregion Private Methods

        #region Debug Commands
        /// <summary>
        /// Public, unlike the other handlers, so it can be called directly as well as through
        /// ToggleAutomationVisualizerCommand.
        /// </summary>
        public void ToggleAutomationVisualizerCommandHandler()
        {
            Services.GetServiceOrThrow<IDeveloperToolService>().ToggleAutomationVisualizer();
        }

        private void SaveDrawingToolConfigOptionCommandHandler()
        {
            Services.GetServiceOrThrow<IDeveloperToolService>().SaveDrawingToolConfigurationOptionsToLocalDiscAsync();
        }

        private void LoadDrawingToolConfigOptionCommandHandler()
        {
            Services.GetServiceOrThrow<IDeveloperToolService>().LoadDrawingToolConfigurationOptionsFromLocalDiscAsync();
        }

        private void NewChartlistFromFolderCommandHandler()
        {
            Services.GetServiceOrThrow<IDeveloperToolService>().SaveChartlistFromSelectedChartFolderAsync();
        }
        #endregion

        #region Commands
        /// <summary>
        /// Read from the computed property; the view sees changes through its recomputation.
        /// </summary>
        public bool CanDownloadToExcel
        {
            get { return _canDownloadToExcel.Value; }
        }

        private readonly ComputedProperty<bool> _canDownloadToExcel;

        /// <summary>
        /// Fixed at construction from the registry and the access code.
        /// </summary>
        public bool IsEconVisible
        {
            get { return _caccessConvertEconCharts; }
        }

        private readonly ComputedProperty<IEnumerable<string>> _currentBehaviorKeys;

        /// <summary>
        /// Evaluated only on first access to Value, so the access codes are checked once per
        /// instance.
        /// </summary>
        private readonly ObservableAsynchronousLazy<bool> _caccessSupportsExcelConnect;
        private readonly bool _caccessConvertEconCharts;

        /// <summary>
        /// Bound to Batch in the constructor and exposed as BatchCommand.
        /// </summary>
        private readonly RelayCommand _batchCommand;

        public ICommand SaveActiveChartlistDocumentToLocalDiskCommand
        {
            get { return _saveActiveChartlistDocumentToLocalDiskCommand; }
        }

        public ICommand SaveLocalChartDocumentToOnlineCommand
        {
            get { return _saveLocalChartDocumentToOnlineCommand; }
        }

        public ICommand ShowFdsChartDebugLog
        {
            get { return _showFdsChartDebugLog; }
        }

        public ICommand DumpChartDocumentCommand
        {
            get { return _dumpChartDocumentCommand; }
        }


        public ICommand ImportChartDocumentCommand
        {
            get { return _importChartDocumentCommand; }
        }

        public ICommand SetChartBehaviorCommand
        {
            get { return _setChartBehaviorCommand; }
        }

        public ICommand DumpBehaviorCommand
        {
            get { return _dumpBehaviorCommand; }
        }

        public ICommand DumpAllBehaviorsCommand
        {
            get { return _dumpAllBehaviorsCommand; }
        }

        public ICommand LoadBehaviorCommand
        {
            get { return _loadBehaviorCommand; }
        }

        public ICommand DumpTemplateCommand
        {
            get { return _dumpTemplateCommand; }
        }

        public ICommand DumpAllFormulaMetadataFetchesCommand
        {
            get { return _dumpAllFormulaMetadataFetchesCommand; }
        }

        public ICommand DumpChartFqlFetchesCommand
        {
            get { return _dumpChartFqlFetchesCommand; }
        }

        public ICommand DumpChartTimeSalesFetchesCommand
        {
            get { return _dumpChartTimeSalesFetchesCommand; }
        }

        public ICommand DumpAllBenchmarkResolutionsCommand
        {
            get { return _dumpAllBenchmarkResolutionsCommand; }
        }


        public ICommand ImportTemplateCommand
        {
            get { return _importTemplateCommand; }
        }


        public ICommand ExportTemplateBeforeLoadingCommand
        {
            get { return _exportTemplateBeforeLoadingCommand; }
        }

        public ICommand ExportChartJsonBeforeLoadingCommand
        {
            get { return _exportChartJsonBeforeLoadingCommand; }
        }

        public ICommand ChartOptionsCommand
        {
            get { return _chartOptionsCommand; }
        }

        public ICommand SaveChartAsCommand
        {
            get { return _saveChartAsCommand; }
        }

        public ICommand SaveChartCommand
        {
            get { return _saveChartCommand; }
        }

        public ICommand OpenChartCommand
        {
            get { return _openChartCommand; }
        }


        /// <summary>
        /// Commands declared as StrongRelayCommand are created with lambdas or method groups in the
        /// constructor; the rest use RelayCommand.
        /// </summary>
        private readonly StrongRelayCommand _launchApplicationSettingsCommand;
        private readonly StrongRelayCommand _refreshCommand;
        private readonly StrongRelayCommand _manageChartsCommand;
        private readonly StrongRelayCommand _changeStylesetCommand;
        private readonly StrongRelayCommand _saveLocalChartDocumentToOnlineCommand;
        private readonly RelayCommand _helpCommand;
        private readonly RelayCommand<CopyAs> _copyAsCommand;
        private readonly RelayCommand<ExportToExcel> _exportToExcelCommand;
        private readonly RelayCommand _saveChartCommand;
        private readonly RelayCommand _saveChartAsCommand;
        private readonly RelayCommand _openChartCommand;
        private readonly RelayCommand _chartOptionsCommand;
        private readonly RelayCommand<bool> _dumpTemplateCommand;
        private readonly RelayCommand _dumpAllFormulaMetadataFetchesCommand;
        private readonly RelayCommand _dumpChartFqlFetchesCommand;
        private readonly RelayCommand _dumpChartTimeSalesFetchesCommand;
        private readonly RelayCommand _dumpAllBenchmarkResolutionsCommand;
        private readonly RelayCommand _importTemplateCommand;
        private readonly RelayCommand _exportTemplateBeforeLoadingCommand;
        private readonly RelayCommand _exportChartJsonBeforeLoadingCommand;
        private readonly RelayCommand _dumpBehaviorCommand;
        private readonly RelayCommand _dumpAllBehaviorsCommand;
        private readonly RelayCommand _loadBehaviorCommand;
        private readonly RelayCommand<string> _setChartBehaviorCommand;
        private readonly RelayCommand _dumpChartDocumentCommand;
        private readonly RelayCommand _importChartDocumentCommand;

        private readonly RelayCommand _showFdsChartDebugLog;
        private readonly RelayCommand _launchMockRTController;
        private readonly RelayCommand _dumpApplicationStateCommand;
        private readonly RelayCommand _launchDebugParameterControllerCommand;
        private readonly RelayCommand _toggleAutomationVisualizerCommand;
        private readonly RelayCommand _saveDrawingToolConfigOptionCommand;
        private readonly RelayCommand _loadDrawingToolConfigOptionCommand;

        private readonly RelayCommand _saveNewChartlistFromFolderCommand;

        private readonly RelayCommand _saveActiveChartlistDocumentToLocalDiskCommand;
        /// <summary>
        /// The public ICommand properties only return the fields assigned in the constructor; no
        /// command is created lazily.
        /// </summary>
        public ICommand RefreshCommand { get { return _refreshCommand; } }
        public ICommand ManageChartsCommand { get { return _manageChartsCommand; } }

        public ICommand ChangeStylesetCommand { get { return _changeStylesetCommand; } }

        public ICommand BatchCommand { get { return _batchCommand; } }
        public ICommand SettingsCommand { get { return _launchApplicationSettingsCommand; } }
        public ICommand HelpCommand { get { return _helpCommand; } }
        public ICommand CopyAsCommand { get { return _copyAsCommand; } }
        public ICommand ExportToExcelCommand { get { return _exportToExcelCommand; } }

        public ICommand LaunchMockRTControllerCommand
        {
            get { return _launchMockRTController; }
        }

        public ICommand DumpApplicationStateCommand
        {
            get { return _dumpApplicationStateCommand; }
        }

        public ICommand LaunchDebugParameterControllerCommand { get { return _launchDebugParameterControllerCommand; } }

        public ICommand ToggleAutomationVisualizerCommand
        {
            get { return _toggleAutomationVisualizerCommand; }
        }

        public ICommand SaveDrawingToolConfigOptionCommand { get { return _saveDrawingToolConfigOptionCommand; } }
        public ICommand LoadDrawingToolConfigOptionCommand { get { return _loadDrawingToolConfigOptionCommand; } }

        public ICommand SaveNewChartlistFromFolderCommand { get { return _saveNewChartlistFromFolderCommand; } }
        #endregion Commands

        /// <summary>
        /// Removes the same delegate pairs added in the constructor, so the operation manager stops
        /// calling back into this instance, then unregisters from IChartActivatedService.
        /// </summary>
        public void Dispose()
        {
            // The removal uses GetService, while the registration used GetServiceOrThrow; both
            // must reach the same operation manager for the removal to match.
            Services.GetService<IOperationManager>().RemoveBehaviorCallbacks(OperationBehavior.LongRunning, OnLongRunningBegin, OnLongRunningEnd);
            Services.GetService<IOperationManager>().RemoveBehaviorCallbacks(OperationBehavior.None, OnAnyOperationBegin, OnLongRunningEnd);
            Services.GetServiceOrThrow<IChartActivatedService>().RemoveTopToolbar(this);
        }
    }
}
