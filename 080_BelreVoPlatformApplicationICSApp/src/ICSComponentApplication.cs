/*
 * Hosts the charting component inside a host application. The constructor starts startup timing,
 * applies the user culture from imported preferences, loads the XAML and builds a CommandCenter,
 * and Load then asks that CommandCenter to start up asynchronously. The continuation on that
 * startup stores the engine, the coordinator and the UI and model service providers, and
 * LoadingApplicationTask becomes the gate that host entry points go through. Save runs
 * synchronously only after loading has succeeded, while UpdateState, Print, the PDF script action
 * and early property changes are chained onto the loading task and then scheduled on the UI
 * through the coordinator. Changes to host settings are read on the calling thread and applied to
 * the engine by tasks scheduled on the model side.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.ComponentModel.Composition;
using System.ComponentModel.Composition.Hosting;
using System.Diagnostics;
using System.Diagnostics.CodeAnalysis;
using System.Diagnostics.Contracts;
using System.Threading;
using System.Threading.Tasks;
using System.Windows;
using System.Windows.Threading;
using BelreVo.Platform.Application.ICS.Application.Shell;
using BelreVo.Platform.Application.ICS.Application.Services;
using BelreVo.Platform.ApplicationInterface.Scripting;
using BelreVo.Platform.Application.ICS.Core;
using BelreVo.Platform.Application.ICS.Core.Services;
using BelreVo.Platform.Application.ICS.General;
using BelreVo.Platform.Application.ICS.General.StartupTimingManager;
using BelreVo.Platform.Application.ICS.ICS_Data_Fetcher;
using BelreVo.Platform.Application.ICS.Model;
using BelreVo.Platform.Application.ICS.Model.SYVAREL;
using BelreVo.Platform.Application.ICS.Model.Proxies;
using BelreVo.Platform.Application.ICS.Model.Services;
using BelreVo.Platform.Application.ICS.Model.SystemWidePreferences;
using BelreVo.Platform.ApplicationInterface;
using log4net;

namespace BelreVo.Platform.Application.ICS.Application
{
    // ReSharper disable once UnusedMember.Global
    internal partial class IcsComponentApplication : WpfComponentApplication, Services.IApplicationWindow, IChartingApplication
    {
        /// <summary>
        /// Startup reasons that GetStartupReason picks and LoadImpl records on the startup timer.
        /// </summary>
        private const string LoadedStartupReason = "Workspace Load";
        private const string LaunchedStartupReason = "New Instance";
        private const string SyvarelStartupReason = "SYVAREL";

        private static readonly ILog Log = LogManager.GetLogger(typeof (IcsComponentApplication));

        private readonly IStartupTimer _startupTimer;
        private readonly CommandCenter _commandCenter;

        /// <summary>
        /// Stops FlipEventSwitch from subscribing the two handlers a second time when enabling is
        /// requested again.
        /// </summary>
        private bool _eventsAlreadyHookedUp;

        /// <summary>
        /// Both providers are assigned by the startup continuation in LoadImpl, so code that reads
        /// them checks LoadingApplicationTask first.
        /// </summary>
        private ServiceProvider _uiServiceProvider;
        private ServiceProvider _modelServiceProvider;
        
        private readonly ShellViewModel _shellViewModel;
        private ICS_Engine _engine;
        private ICoordinator _coordinator;

        private readonly HostApplicationSettingsWrapper _hostApplicationSettingsWrapper;

        /// <summary>
        /// Filled by the MEF SatisfyImportsOnce call in the constructor and read right after it to
        /// set the thread cultures.
        /// </summary>
        [Import]
        private ISystemWidePreferences _systemWidePreferences = null;

        /// <summary>
        /// Incremented by each UpdateState call, so only the completion of the most recent call
        /// ends the queueing of symbol changes.
        /// </summary>
        private int _queueIdCounter;

        //IApplicationWindow implementation
        IntPtr Services.IApplicationWindow.Handle
        {
            // The explicit IApplicationWindow members forward to the inherited window members;
            // being explicit, they can only be reached through the interface.
            get { return HostHwnd; }
        }

        double Services.IApplicationWindow.Width
        {
            get
            {
                Contract.Ensures(Contract.Result<double>() >= 0);
                return Width;
            }
            set
            {
                Contract.Requires(value >= 0);
                Width = value;
            }
        }

        double Services.IApplicationWindow.Height
        {
            get
            {
                Contract.Ensures(Contract.Result<double>() >= 0);
                return Height;
            }
            set
            {
                Contract.Requires(value >= 0);
                Height = value;
            }
        }

        string Services.IApplicationWindow.Title
        {
            get
            {
                Contract.Ensures(Contract.Result<string>() != null);
                return Title;
            }
            set
            {
                Contract.Requires(value != null);
                Title = value;
            }
        }

        event EventHandler Services.IApplicationWindow.Activated
        {
            add => this.Activated += value;
            remove => this.Activated -= value;
        }

        event EventHandler Services.IApplicationWindow.Deactivated
        {
            add => this.Deactivated += value;
            remove => this.Deactivated -= value;
        }

        void Services.IApplicationWindow.ReparentWindow(Window window)
        {
            Contract.Requires(window != null);
            base.ReparentWindow(window);
        }

        bool Services.IApplicationWindow.ToolbarVisible
        {
            get { return ToolbarVisible; }
            set { ToolbarVisible = value; }
        }

        public ShellViewModel ShellViewModel => _shellViewModel;

        public Services.IHostApplicationSettings HostApplicationSettings => _hostApplicationSettingsWrapper;

        /// <summary>
        /// The IChartingApplication members likewise forward to the matching base members.
        /// </summary>
        BelreVo.Platform.ApplicationInterface.IApplicationStateEnumerable IChartingApplication.State => base.State;

        IEnumerable<string> IChartingApplication.ActiveSymbols
        {
            get => base.ActiveSymbols;
            set => base.ActiveSymbols = value;
        }

        bool IChartingApplication.ApplicationDirty
        {
            get => ApplicationDirty;
            set => ApplicationDirty = value;
        }

        void IChartingApplication.Close() => Close();
        event EventHandler<BelreVo.Platform.ApplicationInterface.ClosingEventArgs> IChartingApplication.Closing
        {
            add => this.Closing += value;
            remove => this.Closing-= value;
        }

        public IcsComponentApplication()
        {
            // The latch message box is shown before the token timer exists, so time spent waiting
            // for the user to click OK is not counted.
            if (StartupTimingManager.Instance.IsPopupTimingLatchEnabled)
            {
                MessageBox.Show(@"Startup Timing Begins After You Click OK", IcsApplicationStrings.InteractiveChartingDefaultDialogTitle);
            }

            var uiStartupToken = new TokenTimer(
                new TokenTimerDatabase("IC - " + AssemblyInfo.Version + " - Startup"),
                StartupTimingManager.Instance.GetNewInstanceId(),
                StartupTimingManager.Instance.GetCurrentSessionGuid());

            StartupTimingManager.Instance.CheckIn(uiStartupToken);

            _startupTimer = StartupTimer.Create(uiStartupToken);

            // Process is disposable; only its lowercased name is kept for the timing record.
            using (var currentProcess = Process.GetCurrentProcess())
            {
                _startupTimer.HostProcess = currentProcess.ProcessName.ToLowerInvariant();
            }

            // The dispatcher of the thread running this constructor is registered as the fetcher's
            // UI dispatcher.
            FetcherWrapper.Instance.SetUIDispatcher(Dispatcher.CurrentDispatcher);

            _hostApplicationSettingsWrapper = new HostApplicationSettingsWrapper(base.HostApplicationSettings);

            // Composition has to come before the culture lines below, because this call is what
            // assigns _systemWidePreferences.
            AttributedModelServices.SatisfyImportsOnce(new CompositionContainer(new OptimizedAssemblyCatalog(typeof(SystemWidePreferences).Assembly)),
                                                       this);

            // Both cultures are set before the view model, the XAML and the CommandCenter are
            // created, so these are built on this thread under the user's culture.
            Thread.CurrentThread.CurrentCulture = _systemWidePreferences.UserCulture;
            Thread.CurrentThread.CurrentUICulture = _systemWidePreferences.UserCulture;

            _startupTimer.TakeSnapshot("UI Start", StartupTimingManager.Instance.UIStartupToken);

            _shellViewModel = new ShellViewModel();

            using (_startupTimer.CreateSnapshotScopeGuard("Loading XAML"))
            {
                InitializeComponent();
            }

            _startupTimer.TakeSnapshot("Intermediate Snapshot: Post Loading XAML");

            // The CommandCenter receives this object as both its application and its window, and
            // it shares the same startup timer.
            _commandCenter = new CommandCenter(new CommandCenter.ConstructorParameters
            {
                Application = this,
                Window = this,
                ServicePopulator = new ServiceProviderPopulator(_startupTimer),
                StartupTimer = _startupTimer,
                ChartRefreshAction = RefreshChartHack
            });
        }

        /// <summary>
        /// This is a no-op until LoadingApplicationTask has succeeded, because _uiServiceProvider
        /// and _shellViewModel's chart are only set by the startup continuation.
        /// </summary>
        private void RefreshChartHack()
        {
            if (LoadingApplicationTask == null || LoadingApplicationTask.Status != TaskStatus.RanToCompletion)
            {
                return;
            }

            // The wrapper is resolved before the mode check, so a missing IChartWrapper throws
            // even when only the chart application would be refreshed.
            var wrapper = _uiServiceProvider.GetServiceOrThrow<IChartWrapper>();

            if (_shellViewModel.Mode == ApplicationMode.Chart)
            {
                _shellViewModel.ChartApplication.Refresh();
                return;
            }
            wrapper.Refresh();
        }

        /// <summary>
        /// Workspace state is checked first, so state that is both workspace-loaded and SYVAREL is
        /// reported as "Workspace Load".
        /// </summary>
        private string GetStartupReason()
        {
            var stateManager = new StateManager();

            if (stateManager.IsLoadedFromWorkspace(State))
            {
                return LoadedStartupReason;
            }

            return SyvarelDirectives.IsLoadedFromSYVAREL(State) ? SyvarelStartupReason : LaunchedStartupReason;
        }

        //First Task is this->LoadingApplicationTask; Second Task is operationTask
        private bool CanInvokeComponentApplicationEntryPointAction() => !_commandCenter.IsShutdown && LoadingApplicationTask != null;

        private Task InvokeComponentApplicationEntryPointActionAsync(Action operation)
        {
            Contract.Requires(operation != null);

            // Before Load has produced a loading task, or after the CommandCenter has shut down,
            // the operation is dropped and a no-op task is returned in place of queueing it.
            if (!CanInvokeComponentApplicationEntryPointAction())
            {
                return Tasks.NoOp;
            }

            // The operation is chained onto the loading task and then handed to the coordinator
            // for the UI side; the coordinator is assigned inside that loading task, so it is set
            // by the time this runs.
            var coordinatorTask = LoadingApplicationTask.Then(() => _coordinator.ScheduleOnUI(operation.Invoke));
            coordinatorTask.CrashOnException();

            return coordinatorTask;
        }

        /// <summary>
        /// This is the synchronous variant: it runs the operation only if loading has already
        /// succeeded, and otherwise drops it without queueing. Exceptions are rethrown on a new
        /// thread so they crash rather than unwind into the caller.
        /// </summary>
        private void InvokeComponentApplicationEntryPointAction(Action operation)
        {
            Contract.Requires(operation != null);

            if (!CanInvokeComponentApplicationEntryPointAction())
            {
                return;
            }

            // Only a load that completed successfully runs the operation; a load that is still
            // running, faulted or canceled drops it.
            if (LoadingApplicationTask.Status == TaskStatus.RanToCompletion)
            {
                // The operation runs inside the coordinator's Synchronize scope, which is disposed
                // once the operation returns or throws.
                using(_coordinator.Synchronize())
                {
                    try
                    {
                        operation();
                    }
                    catch (Exception ex)
                    {
                        ex.CrashOnNewThread();
                    }
                }
            }
        }

        public override void UpdateState(ApplicationInterface.IApplicationState newState)
        {
            var newStateToLoad = newState;
           
            // Example: two quick calls set the counter to 1 and then 2. When the first load
            // finishes, its captured 1 no longer matches, so queueing continues until the second
            // load finishes and stops it with true.
            _queueIdCounter++;

            // Before startup completes, the provider is null and this call is skipped.
            _uiServiceProvider?.GetServiceOrThrow<ISymbolService>().StartQueueingActiveSymbolsChanged();

            var localCounter = _queueIdCounter;

            InvokeComponentApplicationEntryPointActionAsync(() =>
            {
                // The state load is started on the UI side, and its completion is handled on the
                // model side through ContinueOnModel.
                var loadNewStateTask = _commandCenter.LoadNewStateAsync(newStateToLoad);
                _coordinator.ContinueOnModel(loadNewStateTask, () =>
                {
                    // A failed load stops queueing with false whether or not a newer UpdateState
                    // is pending.
                    if (loadNewStateTask.IsFaulted)
                    {
                        _modelServiceProvider.GetServiceOrThrow<ISymbolService>().StopQueueingActiveSymbolsChanged(false);
                        return;
                    }
                    if (localCounter == _queueIdCounter)
                    {
                        _modelServiceProvider.GetServiceOrThrow<ISymbolService>().StopQueueingActiveSymbolsChanged(true);
                    }
                }, TaskContinuationOptions.ExecuteSynchronously);
            });
        }

        public override void Load()
        {
            try
            {
                // Any exception from starting up is rethrown on a new thread instead of returning
                // to the host.
                LoadImpl();
            }
            catch (Exception ex)
            {
                ex.CrashOnNewThread();
            }
        }

        private void LoadImpl()
        {
            // The reason is set before StartupAsync so the timer holds it for the whole startup.
            _startupTimer.StartupReason = GetStartupReason();

            Task<ContextBag> loadingApplicationFirstTask;

            using (_startupTimer.CreateSnapshotScopeGuard("Loading application. Start up continuation creation"))
            {
                loadingApplicationFirstTask = _commandCenter.StartupAsync();
            }

            // When StartupAsync returns no task, LoadingApplicationTask stays null, which turns
            // every entry point into a no-op and leaves the property-change handlers unhooked.
            if (loadingApplicationFirstTask == null)
            {
                return;
            }

            // The continuation runs only if startup succeeded; otherwise LoadingApplicationTask
            // ends canceled, which the status checks elsewhere treat as a load that did not
            // succeed.
            LoadingApplicationTask = loadingApplicationFirstTask.ContinueWith(
                (t) =>
                {
                    ApplicationContext = t.Result;
                    var overallResult = t.Result;

                    // These fields are assigned here once startup succeeds, so entry points wait
                    // on LoadingApplicationTask before using them.
                    _engine = overallResult.Engine;
                    _coordinator = overallResult.Coordinator;
                    _uiServiceProvider = overallResult.UIServices;
                    _modelServiceProvider = overallResult.ModelServices;

                    _modelServiceProvider.GetServiceOrThrow<IWidgetResolution>().SignalLocalExchangeCannotBeEmpty();

                    // The trailing model task and its UI follow-up only log and take timing
                    // snapshots, marking the end of the startup path on each side; the UI task
                    // runs only if the model task completed.
                    var finishedLoadTask = _coordinator.ScheduleOnModel(() =>
                                                                        {
                                                                            Log.Debug("Last Model Task On Startup Path Executed");
                                                                            _startupTimer.TakeSnapshot("Last Load Model Task");
                                                                        });

                    _coordinator.ContinueOnUI(finishedLoadTask, () =>
                                                                {
                                                                    Log.Debug("Last UI Task On Startup Path Executed");
                                                                    _startupTimer.TakeSnapshot("Last Load UI Task");
                                                                }, TaskContinuationOptions.OnlyOnRanToCompletion);
                }, TaskContinuationOptions.OnlyOnRanToCompletion);

            // Handlers are hooked only after LoadingApplicationTask has been assigned, because
            // both handlers read it straight away.
            EnableListeningToEvents();
        }

        public override void Save()
        {
            // Uses the synchronous variant, so a Save requested before loading succeeds is dropped
            // rather than queued.
            InvokeComponentApplicationEntryPointAction(() => _commandCenter.Save());
        }

        private Task LoadingApplicationTask { get; set; }
        private ContextBag ApplicationContext { get; set; }
       
        public override void Print()
        {
            // Printing is queued behind loading rather than dropped.
            InvokeComponentApplicationEntryPointActionAsync(() =>
                                                            {
                                                                ShellViewModel.ChartApplication.QuickPrint();
                                                            });
        }

        protected override void Shutdown()
        {
            try
            {
                // The CommandCenter is disposed before the settings wrapper, and an exception from
                // either is rethrown on a new thread.
                _commandCenter.Dispose();
                _hostApplicationSettingsWrapper.Dispose();
            }
            catch (Exception ex)
            {
                ex.CrashOnNewThread();
            }
        }

        private void EnableListeningToEvents()
        {
            FlipEventSwitch(true);
        }

        public void DisableListeningToEvents()
        {
            FlipEventSwitch(false);
        }

        private void FlipEventSwitch(bool turnOnEvents)
        {
            if(turnOnEvents && !_eventsAlreadyHookedUp)
            {
                _eventsAlreadyHookedUp = true;
                HostApplicationSettings.PropertyChanged += OnHostSettingsPropertyChanged;
                PropertyChanged += OnApplicationPropertyChanged;
            }
            else if(!turnOnEvents)
            {
                HostApplicationSettings.PropertyChanged -= OnHostSettingsPropertyChanged;
                PropertyChanged -= OnApplicationPropertyChanged;
            }
        }

        private void QueueToRunAfterInitializationCompletes(Action toQueue)
        {
            InvokeComponentApplicationEntryPointActionAsync(toQueue);
        }

        private void OnApplicationPropertyChanged(object sender, PropertyChangedEventArgs e)
        {
            // While loading is still running, OnPropertyChanged is queued with the same property
            // name so that it runs after loading.
            if(!LoadingApplicationTask.IsCompleted)
            {
                QueueToRunAfterInitializationCompletes(() => OnPropertyChanged(e.PropertyName));
                return;
            }
            
            // Only ToolbarVisible is forwarded, to the top toolbar of the engine proxy, and only
            // after a successful load.
            if(e.PropertyName == "ToolbarVisible" && LoadingApplicationTask.Status == TaskStatus.RanToCompletion)
            {
                _uiServiceProvider.GetServiceOrThrow<IProxyFactory>()
                    .GetEngineProxy(_engine)
                    .SetTopToolbarVisibleAsync(ToolbarVisible);
            }
        }

        private void OnHostSettingsPropertyChanged(object sender, PropertyChangedEventArgs e)
        {
            if (!LoadingApplicationTask.IsCompleted)
            {
                // Queued changes call this handler again with the same arguments after loading,
                // when IsCompleted is true and the switch below runs.
                QueueToRunAfterInitializationCompletes(() => OnHostSettingsPropertyChanged(sender, e));
                return;
            }

            if (LoadingApplicationTask.Status != TaskStatus.RanToCompletion)
            {
                return;
            }

            // Each value is read here on the calling thread and captured, then applied in a
            // model-side task; property names not listed are ignored.
            switch (e.PropertyName)
            {
                case "BritishCurrencyUnit":
                    {
                        var unit = HostApplicationSettings.BritishCurrencyUnit;
                        _coordinator.ScheduleOnModel( () =>
                        {
                            _engine.BritishCurrencySetting = unit;
                        });
                        break;
                    }
                case "HomeExchange":
                    {
                        var homeExchange = HostApplicationSettings.HomeExchange;

                        _coordinator.ScheduleOnModel(() =>
                        {
                            // The local exchange in widget resolution is updated before the
                            // engine's home exchange, within the same model task.
                            _modelServiceProvider.GetServiceOrThrow<IWidgetResolution>().UpdateLocalExchange(homeExchange);
                            _engine.HomeExchange = homeExchange;
                        });
                        break;
                    }
                case "TypeAheadPrimaryOnly":
                    {
                        var IsTypeAheadPrimaryOnly = HostApplicationSettings.IsTypeAheadPrimaryOnly;
                        _coordinator.ScheduleOnModel(() =>
                        {
                            _engine.IsTypeAheadPrimaryOnly = IsTypeAheadPrimaryOnly;
                        });
                        break;
                    }

                case "TimeZone":
                    {
                        var tZ = HostApplicationSettings.TimeZone;

                        _coordinator.ScheduleOnModel(() =>
                        {
                            _engine.TimeZone = tZ;
                        });
                        break;
                    }

            }
        }

        [ScriptAction("PDF")]
        public void DownloadToPdfAsScriptBuilderActionAsync(
            [ScriptTickerParameter] string ticker,
            [ScriptFileParameter] string outputfile,
            BelreVo.Platform.ApplicationInterface.Scripting.ScriptResultCallback callback)
        {
            // ApplicationContext is set by the startup continuation, so the queued call finds it
            // filled.
            InvokeComponentApplicationEntryPointActionAsync(
                () => ApplicationContext.ScriptBuilderApplication.DownloadToPdfAsScriptBuilderActionAsync(callback, ticker, outputfile));
        }

        // Hot key functions
        private void OnOpenHotkey(object sender, EventArgs e)
        {
            // Hotkeys act only once the shell view model reports that it is loaded; presses made
            // earlier are ignored.
            if (ShellViewModel.IsLoaded)
            {
                ShellViewModel.ChartApplication.OpenChartCommand.Execute(null);
            }
        }

        private void OnNewHotkey(object sender, EventArgs e)
        {
            if (ShellViewModel.IsLoaded)
            {
                ShellViewModel.ChartApplication.NewChartCommand.Execute(null);
            }
        }

        private void OnPreviousHotkey(object sender, EventArgs e)
        {
            if (ShellViewModel.IsLoaded)
            {
                ShellViewModel.ChartApplication.TabStrip.ActivatePreviousTabCommand.Execute(null);
            }
        }

        private void OnNextHotkey(object sender, EventArgs e)
        {
            if (ShellViewModel.IsLoaded)
            {
                ShellViewModel.ChartApplication.TabStrip.ActivateNextTabCommand.Execute(null);
            }
        }
    }
}
