using System;
using System.Collections.Generic;
using System.Diagnostics.Contracts;
using System.Linq;
using System.Threading;
using System.Threading.Tasks;
using BelreVo.Platform.Application.ICS.Application.Logging;
using BelreVo.Platform.Application.ICS.Application.Panes;
using BelreVo.Platform.Application.ICS.Application.ScriptBuilderApplication;
using BelreVo.Platform.Application.ICS.Application.Services;
using BelreVo.Platform.Application.ICS.Application.TDI;
using BelreVo.Platform.Application.ICS.ICS_Data_Fetcher.BelrevoApiWrapper;
using BelreVo.Platform.Application.ICS.Core;
using BelreVo.Platform.Application.ICS.Core.Logging;
using BelreVo.Platform.Application.ICS.Core.Services;
using BelreVo.Platform.Application.ICS.General;
using BelreVo.Platform.Application.ICS.IO;
using BelreVo.Platform.Application.ICS.Model;
using BelreVo.Platform.Application.ICS.Model.Documents;
using BelreVo.Platform.Application.ICS.Model.DocumentsManager;
using BelreVo.Platform.Application.ICS.Model.Drawings.ConfigurationOptions;
using BelreVo.Platform.Application.ICS.Model.SYVAREL;
using BelreVo.Platform.Application.ICS.Model.SYVAREL.ContentGenerator;
using BelreVo.Platform.Application.ICS.Model.SYVAREL.ContentPopulator;
using BelreVo.Platform.Application.ICS.Model.Logging;
using BelreVo.Platform.Application.ICS.Model.Proxies;
using BelreVo.Platform.Application.ICS.Model.Services;
using BelreVo.Platform.ApplicationInterface;
using BelreVo.Utilities.Atlas;
using LoggingConstants = BelreVo.Platform.Application.ICS.Application.Logging.LoggingConstants;

namespace BelreVo.Platform.Application.ICS.Application
{
    /// <summary>
    /// This is the grand orchestrator for application startup. It consolidates:
    ///
    /// 1.) All application startup
    /// 2.) All application startup logic
    /// </summary>
    /// <remarks>
    /// Do not add members that are of the following type: IDisposable
    ///
    /// Do this at your own peril.
    /// </remarks>
    sealed class StartupConductor
    {
        /// <summary>
        /// The loading state startup timer section.
        /// </summary>
        private const string LoadingStateSection = "Loading State";

        /// <summary>
        /// The current chart application.
        /// </summary>
        private readonly IChartingApplication _application;

        /// <summary>
        /// The window.
        /// </summary>
        private readonly IApplicationWindow _window;

        /// <summary>
        /// The event handler for the closing event of the main app.
        /// </summary>
        private readonly EventHandler<ClosingEventArgs> _closingEventHandler;

        /// <summary>
        /// The fault listener instance.
        /// </summary>
        private readonly IFaultListener _faultListener;

        /// <summary>
        /// The concrete starup timer.
        /// </summary>
        private readonly IStartupTimer _timer;

        /// <summary>
        /// The startup task.
        /// </summary>
        private Task<ContextBag> _startupTask;

        ///<summary>
        /// Populates the service providers with the application services.
        ///</summary>
        private readonly IServiceProviderPopulator _serviceProviderPopulator;

        /// <summary>
        /// Orchestrates what thread work should be scheduled on.
        /// </summary>
        private readonly ICoordinator _coordinator;

        /// <summary>
        /// Informs the application of a termination request. Normally, this is priovided by
        /// the top level caller, however, this component does not have the ability to terminate
        /// itself.
        /// </summary>
        private readonly CancellationToken _token;

        /// <summary>
        /// Provides refresh capability when called.
        /// </summary>
        private readonly Action _chartRefreshAction;

        /// <summary>
        /// The script builder application.
        /// </summary>
        private readonly IScriptBuilderApplication _scriptBuilderApplication;

        /// <summary>
        /// The user interface service provider.
        /// </summary>
        private readonly ServiceProvider _uiServiceProvider;

        /// <summary>
        /// The model services provider.
        /// </summary>
        private readonly ServiceProvider _modelServiceProvider;

        ///<summary>
        /// The SYVAREL directive for the current startup.
        ///</summary>
        private SyvarelDirectives _syvarelDirective;

        /// <summary>
        /// The state.
        /// </summary>
        private State _state;

        /// <summary>
        /// The state wrapper.
        /// </summary>
        private ControllerStateWrapper _stateWrapper;

        /// <summary>
        /// The state manager.
        /// </summary>
        private IStateManager _stateManager;

        /// <summary>
        /// The engine.
        /// </summary>
        private ICS_Engine _engine;

        /// <summary>
        /// The engine proxy.
        /// </summary>
        private EngineProxy _engineProxy;

        /// <summary>
        /// The chartlist engine.
        /// </summary>
        private ChartlistEngine _chartlistEngine;

        /// <summary>
        /// The chartlist engine proxy.
        /// </summary>
        private ChartlistEngineProxy _chartlistEngineProxy;

        /// <summary>
        /// Initializes a new instance of the <see cref="StartupConductor"/> class. Constructs an instance
        /// of StartupConductor with all of it's required dependancies provided.
        /// </summary>
        /// <param name="ctorParams">
        /// Contains all the parameters that this class will require.
        /// </param>
        internal StartupConductor(ConstructorParameters ctorParams)
        {
            // validate params
            Contract.Requires(ctorParams.Application != null);
            Contract.Requires(ctorParams.Window != null);
            Contract.Requires(ctorParams.UIServices != null);
            Contract.Requires(ctorParams.ModelServices != null);
            Contract.Requires(ctorParams.Coordinator != null);
            Contract.Requires(ctorParams.ServicePopulator != null);
            Contract.Requires(ctorParams.FaultListener != null);
            Contract.Requires(ctorParams.ChartRefreshAction != null);
            Contract.Requires(ctorParams.StartupTimer != null);

            _application = ctorParams.Application;
            _window = ctorParams.Window;
            _closingEventHandler = ctorParams.ClosingEventHandler;
            _faultListener = ctorParams.FaultListener;
            _chartRefreshAction = ctorParams.ChartRefreshAction;
            _timer = ctorParams.StartupTimer;
            _uiServiceProvider = ctorParams.UIServices;
            _modelServiceProvider = ctorParams.ModelServices;
            _coordinator = ctorParams.Coordinator;
            _serviceProviderPopulator = ctorParams.ServicePopulator;
            _token = ctorParams.ShutdownSignal;
            _scriptBuilderApplication = ctorParams.ScriptBuilderApplication;
        }

        /// <summary>
        /// A structure containing all the parameters required by StartupConductor.
        /// </summary>
        public struct ConstructorParameters
        {
            /// <summary>
            /// Gets or sets the current chart application.
            /// </summary>
            public IChartingApplication Application { get; set; }

            /// <summary>
            /// Gets or sets the script builder application.
            /// </summary>
            public IScriptBuilderApplication ScriptBuilderApplication { get; set; }

            /// <summary>
            /// Gets or sets the window.
            /// </summary>
            public IApplicationWindow Window { get; set; }

            /// <summary>
            /// Gets or sets the user interface service provider.
            /// </summary>
            public ServiceProvider UIServices { get; set; }

            /// <summary>
            /// Gets or sets the model services provider.
            /// </summary>
            public ServiceProvider ModelServices { get; set; }

            /// <summary>
            /// Gets or sets the coordinator.
            /// </summary>
            public ICoordinator Coordinator { get; set; }

            /// <summary>
            /// Gets or sets the service populator.
            /// </summary>
            public IServiceProviderPopulator ServicePopulator { get; set; }

            /// <summary>
            /// Gets or sets the closing event handler.
            /// </summary>
            public EventHandler<ClosingEventArgs> ClosingEventHandler { get; set; }

            /// <summary>
            /// Gets or sets the fault listener.
            /// </summary>
            public IFaultListener FaultListener { get; set; }

            /// <summary>
            /// Gets or sets the chart refresh action.
            /// </summary>
            public Action ChartRefreshAction { get; set; }

            /// <summary>
            /// Gets or sets the startup timer.
            /// </summary>
            public IStartupTimer StartupTimer { get; set; }

            /// <summary>
            /// Gets or sets the signal to inform the startup tasks to/that the application is terminating.
            /// </summary>
            public CancellationToken ShutdownSignal { get; set; }
        }

        /// <summary>
        /// Creates a startup task based on services and context information
        /// provided during construction time.
        /// </summary>
        /// <returns>
        /// A preconfigured startup task.
        /// </returns>
        public Task<ContextBag> CreateStartupTask()
        {
            // idempotent constructor
            if (_startupTask == null)
            {
                _startupTask = CreateStartupTaskImpl();
            }

            return _startupTask;
        }

        /// <summary>
        /// Creates a startup task based on services and context information
        /// provided during construction time.
        /// </summary>
        /// <returns>
        /// A preconfigured startup task.
        /// </returns>
        private Task<ContextBag> CreateStartupTaskImpl()
        {
            // UI TAGGING HAS BEEN EXTREMELY USEFUL. DO NOT DELETE.
            PrepareMissionCriticalAxioms();
            ScheduleThreadTagging();

            // Startup runs as a chain of tasks alternating between the model thread and the UI
            // thread. Each step that writes a field (_state, _engine, _engineProxy,
            // _chartlistEngine, _syvarelDirective) must finish before any step that reads it, and
            // the OnlyOnRanToCompletion continuations enforce that order. If a link faults, every
            // later link is skipped rather than run against unset fields.
            Task modelTaskP1 = _coordinator.ScheduleOnModel(() => GroupZeroModelPartOne(), TaskCreationOptions.None);
            // Then chains GroupOneFullWeave and waits for the task it returns. So
            // groupZeroUITaskP2 completes only after the UI, model and UI steps of group one have
            // all finished, not just after GroupZeroUIPartTwo.
            Task groupZeroUITaskP2 = _coordinator.ContinueOnUI(modelTaskP1, () => GroupZeroUIPartTwo(), TaskContinuationOptions.OnlyOnRanToCompletion).Then(() => GroupOneFullWeave());
            Task modelTaskP2 = _coordinator.ContinueOnModel(groupZeroUITaskP2, () => GroupTwoModelThread(), TaskContinuationOptions.OnlyOnRanToCompletion);
            // uiTaskP1 and uiTaskP2 both wait on modelTaskP2 alone, so neither is ordered against
            // the other. uiTaskP1 builds the engine proxy, and uiTaskP2 loads tab and script
            // builder state.
            Task uiTaskP1 = _coordinator.ContinueOnUI(modelTaskP2, () => GroupThreeUIThreadPartOne(), TaskContinuationOptions.OnlyOnRanToCompletion);
            Task uiTaskP2 = _coordinator.ContinueOnUI(modelTaskP2, () => GroupThreeUIThreadPartTwo(), TaskContinuationOptions.OnlyOnRanToCompletion);
            // The chartlist engine is built only after the chart model fast load in
            // GroupThreeModelThread. That load in turn waits for the tab state loaded in uiTaskP2.
            Task modelTaskP3 = _coordinator.ContinueOnModel(uiTaskP2, () => GroupThreeModelThread(), TaskContinuationOptions.OnlyOnRanToCompletion);
            Task modelTaskP4 = _coordinator.ContinueOnModel(modelTaskP3, () => GroupThreeModelThreadPartThree(), TaskContinuationOptions.OnlyOnRanToCompletion);
            // Group five needs both the engine proxy from uiTaskP1 and the chartlist engine from
            // modelTaskP4. It therefore waits on both branches.
            Task groupThreeP1 = Tasks.WhenAll(new[] { uiTaskP1, modelTaskP4 });
            Task uiTaskP3 = _coordinator.ContinueOnUI(groupThreeP1, () => GroupFiveUIThreadPartOne(), TaskContinuationOptions.OnlyOnRanToCompletion);
            // On a normal startup HydrateModelFromSyvarel only logs a no-op entry. On an SYVAREL
            // startup it opens the requested chartlist, style set and chart, and it needs the
            // chartlist services registered in modelTaskP4.
            Task hydrateModelTask = modelTaskP4.Then(HydrateModelFromSyvarel);
            Task syvarelUITask = _coordinator.ContinueOnUI(hydrateModelTask, () => GroupFiveUIThreadPartTwo(), TaskContinuationOptions.OnlyOnRanToCompletion);
            // The continuation returns the proxy's initialization task, so initEngineProxy
            // completes when initialization has started, not when it has finished.
            // GroupSixModelThread unwraps it itself.
            Task<Task> initEngineProxy = _coordinator.ContinueOnUI<Task>(
                uiTaskP1,
                () =>
                {
                    Contract.Requires(_engineProxy != null);
                    return _engineProxy.EnsureInitializedAsync();
                },
                TaskContinuationOptions.OnlyOnRanToCompletion);

            // GROUP-SIX-PART-ONE AND BEYOND
            Task groupSixModelThreadTask = GroupSixModelThread(initEngineProxy);
            // This is tied to group zero, not to later groups. It builds a task that completes
            // when the initial chart finishes loading. Unwrap makes groupSixP1Task wait for that
            // loading signal rather than for the setup of the watch.
            Task groupSixP1Task =
                _coordinator.ContinueOnUI<Task>(groupZeroUITaskP2, () => GenerateChartDocumentLoadedTask(),
                        TaskContinuationOptions.OnlyOnRanToCompletion).Unwrap();

            // The context bag is produced only when the UI is loaded, SYVAREL tabs are synchronized,
            // the group six model work has been scheduled and the initial chart has finished
            // loading (or was empty).
            Task groupTasks = Tasks.WhenAll(new[] { uiTaskP3, groupSixModelThreadTask, syvarelUITask, groupSixP1Task });

            // If any task in groupTasks faults or is cancelled, this continuation is cancelled.
            // The returned task then ends cancelled rather than faulted, and the fault is reported
            // only through HookUpFailureContinuations.
            Task<ContextBag> bagOTools = _coordinator.ContinueOnUI<ContextBag>(
                groupTasks,
                () =>
                {
                    Contract.Requires(_engine != null);
                    Contract.Requires(_coordinator != null);
                    Contract.Requires(_uiServiceProvider != null);
                    Contract.Requires(_modelServiceProvider != null);
                    return new ContextBag(_engine, _coordinator, _uiServiceProvider, _modelServiceProvider, _scriptBuilderApplication);
                },
                TaskContinuationOptions.OnlyOnRanToCompletion);

            // Don't forget to hook up the continuation points.
            HookUpFailureContinuations(groupZeroUITaskP2, modelTaskP2, uiTaskP2, modelTaskP3, groupThreeP1, hydrateModelTask, groupTasks);
            return bagOTools;
        }

        /// <summary>
        /// Returns a task whose result is false when the saved initial chart is empty and nothing
        /// will load. The result is true once IsChartLoading has changed from true to false. The
        /// task never completes if loading was not running when the watch began and never starts
        /// later.
        /// </summary>
        private Task GenerateChartDocumentLoadedTask()
        {
            var tcs = new TaskCompletionSource<bool>();
            // The state wrapper is read on the model thread. The loading flag is then watched on
            // the UI thread.
            Task<bool> isEmptyChartLoadingTask = _coordinator.ScheduleOnModel(() => _stateWrapper.InitialChartDocument == ChartDocument.Empty, TaskCreationOptions.None);
            _coordinator.ContinueOnUI(
                isEmptyChartLoadingTask,
                isEmptyChartLoading =>
                {
                    if (isEmptyChartLoading)
                    {
                        tcs.SetResult(false);
                        return;
                    }

                    // SYVAREL only
                    var bind = _uiServiceProvider.GetServiceOrThrow<BindableInstancePropertiesService>();
                    // For SYVAREL the flag is set to true here, before the watch starts. A later
                    // false from the SYVAREL chart load then counts as the true-to-false transition.
                    if (_syvarelDirective.IsLoadedFromSyvarel)
                    {
                        // SYVAREL INJECTION
                        bind.IsChartLoading = true;
                    }

                    // Completes once IsChartLoading changes from true to false.
                    bool isChartLoadingOldValue = bind.IsChartLoading;
                    IDisposable disposableHandle = null;
                    // disposableHandle is assigned before the callback can see a completing
                    // transition. The callback disposes of it after SetResult, so it fires only
                    // once. Any earlier value just updates the remembered old value.
                    disposableHandle = bind.WeakBind<BindableInstancePropertiesService, bool>(bind, b => b.IsChartLoading, isChartLoadingNewValue =>
                    {
                        if (isChartLoadingOldValue && !isChartLoadingNewValue)
                        {
                            tcs.SetResult(true);
                            Contract.Assert(disposableHandle != null);
                            disposableHandle.Dispose();
                        }
                        else
                        {
                            isChartLoadingOldValue = isChartLoadingNewValue;
                        }
                    }, false);
                }, TaskContinuationOptions.OnlyOnRanToCompletion);
            return tcs.Task;
        }

        /// <summary>
        /// The hook up failure continuations.
        /// </summary>
        /// <param name="tasks">
        /// The tasks.
        /// </param>
        private void HookUpFailureContinuations(params Task[] tasks)
        {
            foreach (Task knownTask in tasks)
            {
                // ExecuteSynchronously reports the fault on the thread that completed the task.
                // NotOnCanceled skips cancellation caused by an earlier fault, because that fault
                // was already reported at its own join point.
                knownTask
                .ContinueWith(
                    ant =>
                    {
                        _faultListener.SignalCriticalFault(ant.Exception);
                    },
                    TaskContinuationOptions.NotOnRanToCompletion
                    | TaskContinuationOptions.NotOnCanceled
                    | TaskContinuationOptions.ExecuteSynchronously
                );
            }
        }

        /// <summary>
        /// Prepares the mission critical axioms.
        /// </summary>
        private void PrepareMissionCriticalAxioms()
        {
            // Services must exist before anything else runs. _state is read from them, and every
            // later group resolves services from both providers.
            CreateServices();

            // Enforced requirements
            HookupClosingEvent();

            // Ensures
            Contract.Ensures(_serviceProviderPopulator != null);
        }

        /// <summary>
        /// Schedules thread tagging work on the application threads.
        /// </summary>
        private void ScheduleThreadTagging()
        {
            // These tagging tasks are not chained or awaited. They only label the two threads for
            // the startup timer and are queued ahead of group zero.
            _coordinator.ScheduleOnUI(() => { _timer.TagThread(ThreadTag.UIThread); }, TaskCreationOptions.None);
            _coordinator.ScheduleOnModel(() => { _timer.TagThread(ThreadTag.ModelThread); }, TaskCreationOptions.None);
        }

        /// <summary>
        /// The model only operations which should be ran on group zero.
        /// </summary>
        private void GroupZeroModelPartOne()
        {
            CheckIfFendemexIsRunning();
        }

        /// <summary>
        /// Operations which should be ran on the UI thread for group zero.
        /// </summary>
        private void GroupZeroUIPartTwo()
        {
            // Runs on the UI thread because the chart wrapper is resolved from the UI service
            // provider.
            EnableFdsChartStateLogging();
            RegisterLazyBatchingServices();

            // If we aren't syvarel, we should populate the directive. If SYVAREL, then the SYVAREL
            // LifecycleController will currently set this as a part of its load.
            if (_syvarelDirective == null)
            {
                CreateSyvarelDirective();
            }

            Contract.Ensures(_syvarelDirective != null);
        }

        /// <summary>
        /// The full group-one (1) weave.
        /// </summary>
        /// <returns>
        /// The <see cref="Task"/>.
        /// </returns>
        private Task GroupOneFullWeave()
        {
            // Prepares _stateWrapper and _stateManager synchronously, before the UI and model
            // halves of state loading are scheduled, because both halves read them.
            GroupOneAgnostic();

            // Workspace state is loaded on the UI thread first, then application state on the
            // model thread, then the toolbar is applied from state on the UI thread.
            Task task1 = _coordinator.ScheduleOnUI(() => GroupOneUI(), TaskCreationOptions.None);
            Task task2 = _coordinator.ContinueOnModel(
                task1,
                () => GroupOneModel(),
                TaskContinuationOptions.OnlyOnRanToCompletion);
            return _coordinator.ContinueOnUI(task2, () => GroupOneUIPartTwo(), TaskContinuationOptions.OnlyOnRanToCompletion);
        }

        private void GroupOneAgnostic()
        {
            LoadStatePrep();
            Contract.Ensures(_state != null);
            Contract.Ensures(_stateManager != null);
        }

        private void GroupOneUI()
        {
            LoadStateUISide();
        }

        private void GroupOneModel()
        {
            LoadStateModelSide();
        }

        private void GroupOneUIPartTwo()
        {
            InitializeApplicationFromState();
        }

        private void GroupTwoModelThread()
        {
            // The engine is constructed after the data fetcher service is registered. The date
            // resolution and symbol services need the engine, so they are registered after it.
            CreateAndRegisterDataFetcherService();
            CreateEngine();
            CreateAndRegisterDateResolutionService();
            CreateAndRegisterSymbolService();
            Contract.Ensures(_engine != null);
        }

        private void GroupThreeUIThreadPartOne()
        {
            CreateEngineProxy();
            Contract.Ensures(_engineProxy != null);
        }

        private void GroupThreeUIThreadPartTwo()
        {
            Contract.Requires(_syvarelDirective != null);
            // On an SYVAREL start the tabs and script builder state are not restored from the saved
            // workspace. The tabs are instead set from the SYVAREL chart in
            // SynchronizeTabsFromSYVAREL.
            if (_syvarelDirective.IsLoadedFromSyvarel)
            {
                // Do nothing.
                // SYVAREL INJECTION
            }
            else
            {
                LoadChartTabState();
                _scriptBuilderApplication.LoadScriptBuilderState(_application.State);
            }
        }

        private void GroupThreeModelThread()
        {
            Contract.Requires(_syvarelDirective != null);

            // On an SYVAREL start the saved initial chart and style set are not loaded. The SYVAREL
            // request opens its own chart and style set.
            if (_syvarelDirective.IsLoadedFromSyvarel)
            {
                // Do nothing. SYVAREL INJECTION
            }
            else
            {
                FastLoadChartModel();
            }
        }

        private void GroupThreeModelThreadPartThree()
        {
            CreateChartlistEngine();
            CreateAndRegisterChartlistServices();
        }

        private void GroupFiveUIThreadPartOne()
        {
            CreateChartlistEngineProxy();
            // The chartlist proxy must exist before the pane manager and shell are loaded, because
            // both receive it.
            CreateChartApplicationViewModel();

            Contract.Ensures(_chartlistEngineProxy != null);
            Contract.Ensures(_application.ShellViewModel.IsLoaded);
        }

        private void GroupFiveUIThreadPartTwo()
        {
            if (_syvarelDirective.IsLoadedFromSyvarel)
            {
                // SYVAREL INJECTION
                SynchronizeTabsFromSYVAREL();
            }
        }

        private Task GroupSixModelThread(Task<Task> getEngineProxyInitTask)
        {
            // ant.Result is the proxy's initialization task. The model work below waits for it to
            // finish. The task returned here completes once that work is scheduled, not when it
            // has finished.
            return getEngineProxyInitTask.ContinueWith(
                ant =>
                {
                    Task engineInit = ant.Result;
                    _coordinator.ContinueOnModel(
                        engineInit,
                        () =>
                        {
                            if (!_syvarelDirective.IsLoadedFromSyvarel)
                            {
                                LoadDefaultChartlist();
                            }

                            // Secondary payloads are queued as a separate model thread item. The
                            // chartlist loads above may still be running, and nothing waits on
                            // this item.
                            _coordinator.ScheduleOnModel(
                                () =>
                                {
                                    _uiServiceProvider.GetService<IStaticResourceManager>().FireSecondaryPayloads();
                                },
                                TaskCreationOptions.None);
                        },
                        TaskContinuationOptions.OnlyOnRanToCompletion);
                },
                TaskContinuationOptions.OnlyOnRanToCompletion);
        }

        /// <summary>
        /// Invokes each service constructors.
        /// </summary>
        private void CreateServices()
        {
            Contract.Requires(_serviceProviderPopulator != null);
            Contract.Requires(_modelServiceProvider != null);
            Contract.Requires(_coordinator != null);
            Contract.Requires(_application != null);
            Contract.Requires(_window != null);
            Contract.Requires(_faultListener != null);

            // Invoke constructors for all services.
            _serviceProviderPopulator.PopulateInitialServices(
                _uiServiceProvider,
                _modelServiceProvider,
                _coordinator,
                _application,
                _window,
                _faultListener);

            // this is required syncronous, this must be called since it's an integral object required by
            // SYVAREL to get going
            _state = _uiServiceProvider.GetServiceOrThrow<State>();
        }

        /// <summary>
        /// Adds the event handler for the closing event.
        /// </summary>
        private void HookupClosingEvent()
        {
            _application.Closing += _closingEventHandler;
        }

        /// <summary>
        /// The check if fendemex is running.
        /// </summary>
        private void CheckIfFendemexIsRunning()
        {
            using (_timer.CreateSnapshotScopeGuard("Checking if FENDEMEX is already running"))
            {
                IRunAppWrapper app = _modelServiceProvider.GetServiceOrThrow<IRunAppWrapper>();
                // The timer records whether the other application is online. Any exception faults
                // group zero and stops startup.
                _timer.IsFendemexRunning = app.IsOnline();
            }
        }

        /// <summary>
        /// The enable fds chart state logging.
        /// </summary>
        private void EnableFdsChartStateLogging()
        {
            // Here I purpousefully do not call/build the context bag class. This class partially contains
            // ICS_FdsChartServices, and I do not believe I should leave that overhead for what I
            // believe could be considered a programming error (If this were to exist here, this,
            // StartupConductor would have to be constructed with, and hold, an ICS_EngineServie
            // and ICS_BatchingServices.
            using (_timer.CreateSnapshotScopeGuard("Enabling State Logging on FDSChart"))
            {
                IChartWrapper chartWrapper = _uiServiceProvider.GetServiceOrThrow<IChartWrapper>();
                // Empty object name and default flags address the chart as a whole. The call turns
                // on state logging on the chart control.
                chartWrapper.ObjectAction(string.Empty, default(BelreVo.Interop.WelleDorUnicode.ActionFlags), "EnableStateLogging", "true");
            }
        }

        /// <summary>
        /// The register lazy batching services.
        /// </summary>
        private void RegisterLazyBatchingServices()
        {
            _serviceProviderPopulator.RegisterLazyBatchingServices(
                _uiServiceProvider,
                _modelServiceProvider,
                _application,
                _token);
        }

        /// <summary>
        /// The create syvarel directive.
        /// </summary>
        private void CreateSyvarelDirective()
        {
            // For a non-SYVAREL start the directive is built from the application's launch state
            // with a pass-through logger and an unknown chart type. IsLoadedFromSyvarel is expected
            // to be false in this case.
            _syvarelDirective = new SyvarelDirectives(_application.State, new PassthroughLogManager(string.Empty), ChartType.UNKNOWN);
        }

        /// <summary>
        /// Loads the chart requested through SYVAREL by <paramref name="newState"/> and hydrates the
        /// model from it.
        /// </summary>
        /// <param name="newState">
        /// The application state to load.
        /// </param>
        public Task LoadNewSyvarelChart(IApplicationState newState)
        {
            SyvarelAction syvarelAction;
            // A request without an action is treated as Create.
            if (!newState.TryExtractAction(out syvarelAction))
            {
                syvarelAction = SyvarelAction.NewChart;
            }

            ILogInfoManager logInfoManager = _uiServiceProvider.GetServiceOrThrow<ILoggingService>().CreateLogger(LoggingConstants.SyvarelStartupLoggingKey);
            if (syvarelAction == SyvarelAction.OpenChart || syvarelAction == SyvarelAction.SetIdentifiers)
            {
                FilePathInfo chartPath;
                // For Load or Edit with a chart path, the document is fetched first. The directive
                // then gets its real chart type. With no path, execution falls through to the
                // unknown-type path below.
                if (newState.TryExtractChartPath(out chartPath))
                {
                        return logInfoManager.TimeTaskAndFlush(
                            LoggingConstants.OverallTime, 
                            () =>
                            {
                                return
                                    logInfoManager.TimeTask<ChartDocument>(
                                            LoggingConstants.GetChartDocument,
                                            () => _uiServiceProvider.GetService<IChartsServices>()
                                                .GetChartDocumentAsync(ChartDocumentFilePath.SinglePath(chartPath), false))
                                        .Then(document =>
                                        {
                                            // The directive is replaced on the UI thread. A
                                            // missing document is logged and raises
                                            // SyvarelException, so the hydration below is skipped.
                                            return _coordinator.ScheduleOnUI(() =>
                                            {
                                                if (document == null)
                                                {
                                                    logInfoManager.AddEntry("SyvarelException", true);
                                                    logInfoManager.AddEntry("FailedChartPath", chartPath);
                                                    throw new SyvarelException(IcsApplicationStrings.ChartPathError);
                                                }

                                                _syvarelDirective = new SyvarelDirectives(newState, logInfoManager, document.ChartType);
                                                return document;
                                            }, TaskCreationOptions.None);
                                        })
                                        .Then(document => HydrateModelFromSyvarel(document));
                            }
                        );
                }
            }

            return logInfoManager.TimeTaskAndFlush(
                LoggingConstants.OverallTime,
                () =>
                {
                    return
                        _coordinator.ScheduleOnUI(() =>
                        {
                            _syvarelDirective = new SyvarelDirectives(newState, logInfoManager, ChartType.UNKNOWN);
                        }, TaskCreationOptions.None)
                        .Then(HydrateModelFromSyvarel);
                }
            );
        }

        /// <summary>
        /// _stateWrapper wraps the same _state object that the state manager loads later. It
        /// therefore reflects values only after loading.
        /// </summary>
        private void LoadStatePrep()
        {
            // State management
            _stateWrapper = new ControllerStateWrapper(_state, _uiServiceProvider.GetServiceOrThrow<IStaticResourceManager>());
            _stateManager = new StateManager();
        }

        /// <summary>
        /// Loads the saved state
        /// </summary>
        private void LoadStateUISide()
        {
            Contract.Requires(_state != null);
            Contract.Requires(_stateManager != null);

            using (_timer.CreateSnapshotScopeGuard("Loading State - UI Side", LoadingStateSection))
            {
                _stateManager.LoadWorkspaceState(_state, _application.State);
            }
        }

        private void InitializeApplicationFromState()
        {
            Contract.Requires(_stateWrapper != null);
            _window.ToolbarVisible = _stateWrapper.IsTopToolbarVisible;
        }

        /// <summary>
        /// Loads the saved state.
        /// </summary>
        private void LoadStateModelSide()
        {
            Contract.Requires(_state != null);
            Contract.Requires(_stateManager != null);

            using (_timer.CreateSnapshotScopeGuard("Loading State - Model Side", LoadingStateSection))
            {
                // The default drawing tool options are read from configurations that
                // LoadApplicationState sets, so this call must come after it.
                _stateManager.LoadApplicationState(_state, _uiServiceProvider.GetServiceOrThrow<IStaticResourceManager>());

                // Description: This needs to called after LoadApplicationState method, due to the fact
                // that load application state path sets the color pickers, which sets the configurations
                // for the various tools (Text, HLine, VLine, etc.)
                IDrawingToolConfigurationOptionService service =
                    _uiServiceProvider.GetServiceOrThrow<IDrawingToolConfigurationOptionService>();
                service.InitializeDefaultOptionsFromApplicationState(
                    _state,
                    _uiServiceProvider.GetServiceOrThrow<IStaticResourceManager>());
            }
        }

        /// <summary>
        /// Creates and registers the data fetcher service.
        /// </summary>
        private void CreateAndRegisterDataFetcherService()
        {
            Contract.Requires(_uiServiceProvider != null);
            Contract.Requires(_modelServiceProvider != null);
            Contract.Requires(_chartRefreshAction != null);

            _serviceProviderPopulator.RegisterDataFetcherService(_uiServiceProvider, _modelServiceProvider, _chartRefreshAction);
        }

        /// <summary>
        /// The create engine.
        /// </summary>
        private void CreateEngine()
        {
            using (_timer.CreateSnapshotScopeGuard("Constructing ICS_Engine"))
            {
                // The engine is built on the model thread using only model services.
                _engine = new ICS_Engine(_modelServiceProvider, false);
            }

            // Usage logging failures are swallowed, so they can never stop startup.
            try
            {
                UsageLogging.LogStartupItems(_engine.StateWrapper);
            }
            catch (Exception)
            {
            }
        }

        /// <summary>
        /// The create and register date resolution service.
        /// </summary>
        private void CreateAndRegisterDateResolutionService()
        {
            Contract.Requires(_uiServiceProvider != null);
            Contract.Requires(_modelServiceProvider != null);
            Contract.Requires(_engine != null);

            using (_timer.CreateSnapshotScopeGuard("Creating Date Resolution Service"))
            {
                _serviceProviderPopulator.RegisterDateResolutionService(_uiServiceProvider, _modelServiceProvider, _engine);
            }
        }

        /// <summary>
        /// Creates the symbol service, wires up its events, and registers it with the service container.
        /// </summary>
        private void CreateAndRegisterSymbolService()
        {
            Contract.Requires(_modelServiceProvider != null);
            Contract.Requires(_coordinator != null);
            Contract.Requires(_engine != null);
            Contract.Requires(_application != null);
            Contract.Requires(_token != null);

            using (_timer.CreateSnapshotScopeGuard("Creating symbol service"))
            {
                _serviceProviderPopulator.RegisterSymbolService(
                    _uiServiceProvider,
                    _modelServiceProvider,
                    _coordinator,
                    _engine,
                    _application,
                    _token);
            }
        }

        /// <summary>
        /// The create engine proxy.
        /// </summary>
        private void CreateEngineProxy()
        {
            using (_timer.CreateSnapshotScopeGuard("Creating EngineProxy"))
            {
                // The engine proxy is created on the UI thread. The engine was already built on
                // the model thread by group two.
                _engineProxy = _uiServiceProvider.GetServiceOrThrow<IProxyFactory>().GetEngineProxy(_engine);
            }
        }

        /// <summary>
        /// Fast loads the default chart model.
        /// </summary>
        private void FastLoadChartModel()
        {
            using (_timer.CreateSnapshotScopeGuard("Fast loading chart model"))
            {
                // Both loads start asynchronously and their tasks are discarded. Completion of the
                // chart load is observed through IsChartLoading in
                // GenerateChartDocumentLoadedTask.
                foreach (Action action in CreateDefaultChartActions())
                {
                    action();
                }
            }
        }

        /// <summary>
        /// The create chartlist engine.
        /// </summary>
        private void CreateChartlistEngine()
        {
            using (_timer.CreateSnapshotScopeGuard("Constructing Chart Lists Engine"))
            {
                // Here we use the engine's version of StateWrapper because part of ChartlistEngine
                // constructor also Intializes part of the engine.
                _chartlistEngine = new ChartlistEngine(_modelServiceProvider, _engine.StateWrapper, _engine.ChartsManager);
            }
        }

        /// <summary>
        /// The create and register chartlist services.
        /// </summary>
        private void CreateAndRegisterChartlistServices()
        {
            Contract.Requires(_uiServiceProvider != null);
            Contract.Requires(_chartlistEngine != null);
            Contract.Requires(_stateWrapper != null);

            using (_timer.CreateSnapshotScopeGuard("Constructing and registering Chartlist Services"))
            {
                _serviceProviderPopulator.RegisterChartlistServices(_uiServiceProvider, _stateWrapper, _chartlistEngine.ChartlistsMgr);
            }
        }

        /// <summary>
        /// The create default chart actions.
        /// </summary>
        /// <returns>
        /// The create default chart actions.
        /// </returns>
        private IEnumerable<Action> CreateDefaultChartActions()
        {
            Contract.Requires(_engine != null);

            Action stylesetAction = () => _uiServiceProvider.GetServiceOrThrow<IStylesetsServices>().LoadInitialStylesetAsync();
            Action chartAction = () => _uiServiceProvider.GetServiceOrThrow<IChartsServices>().LoadInitialChartDocumentAsync(_engine);
            IEnumerable<Action> actions = new List<Action>()
            {
                stylesetAction, 
                chartAction
            };
            return actions;
        }

        /// <summary>
        /// The create initial chart tab.
        /// </summary>
        /// <exception cref="InvalidOperationException">
        /// Could not cast chart tab service to concrete <see cref="ChartTabService"/>.
        /// </exception>
        private void LoadChartTabState()
        {
            Contract.Requires(_state != null);
            using (_timer.CreateSnapshotScopeGuard("Loading initial char tab."))
            {
                // The concrete type is needed for TryLoad. Any other implementation stops startup
                // with an InvalidOperationException.
                var chartTabService = _uiServiceProvider.GetServiceOrThrow<IChartTabService>() as ChartTabService;
                if (chartTabService == null)
                {
                    throw new InvalidOperationException("Could not get concrete ChartTabService.");
                }

                // This wrapper gets an empty resource dictionary, not the static resource manager,
                // and is used only to read TabState.
                var csWrapper = new ControllerStateWrapper(_state, new Dictionary<string, string>());
                chartTabService.TryLoad(csWrapper.TabState);
                // A failure to log the tab count is logged and ignored.
                try
                {
                    UsageLogging.LogChartTabsStrip(chartTabService.Tabs.Count);
                }
                catch (Exception e)
                {
                    Log.Error("Failed to Log chart tab count", e);
                }
            }
        }

        /// <summary>
        /// The create chartlist engine proxy.
        /// </summary>
        private void CreateChartlistEngineProxy()
        {
            Contract.Requires(_chartlistEngine != null);

            using (_timer.CreateSnapshotScopeGuard("Creating ChartlistEngineProxy"))
            {
                _chartlistEngineProxy = _uiServiceProvider.GetServiceOrThrow<IProxyFactory>().GetChartlistEngineProxy(_chartlistEngine);
            }
        }

        /// <summary>
        /// The create chart application view model.
        /// </summary>
        private void CreateChartApplicationViewModel()
        {
            Contract.Requires(_engineProxy != null);

            using (_timer.CreateSnapshotScopeGuard("Creating Charting Application"))
            {
                IPaneManager paneManager = _uiServiceProvider.GetServiceOrThrow<IPaneManager>();
                // The pane manager is loaded before the shell, and the chart application is shown
                // last. ShellViewModel.IsLoaded is expected after this.
                paneManager.Load(_uiServiceProvider, _engineProxy, _chartlistEngineProxy);
                _application.ShellViewModel.Load(_uiServiceProvider, _engineProxy, _chartlistEngineProxy);
                _application.ShellViewModel.ShowChartApplication();
            }
        }

        /// <summary>
        /// If we're loaded from SYVAREL, update the tabs.
        /// </summary>
        private void SynchronizeTabsFromSYVAREL()
        {
            Contract.Requires(_engine != null);

            using (_timer.CreateSnapshotScopeGuard("Synchronizing tabs from SYVAREL directive."))
            {
                IChartTabService chartTabService = _uiServiceProvider.GetServiceOrThrow<IChartTabService>();
                // The active tab points to the engine's current chart, which the SYVAREL load has
                // opened by this point.
                chartTabService.SetChart(chartTabService.Tabs.Active, _engine.CurrentChart.ChartDocumentInfo.GuiFilePathInfo);
            }
        }

        /// <summary>
        /// Used on initial startup, where there is no fetched document. ChartDocument.Empty tells
        /// SyvarelOpenDocument to open by path.
        /// </summary>
        private Task HydrateModelFromSyvarel()
        {
            return HydrateModelFromSyvarel(ChartDocument.Empty);
        }

        private Task HydrateModelFromSyvarel(ChartDocument documentFromUrl)
        {
            Contract.Requires(_syvarelDirective != null);
            Contract.Requires(documentFromUrl != null);
            // Exceptions thrown while building the task are wrapped in SyvarelException. Faults
            // raised later inside the returned task are not wrapped.
            try
            {
                using (_timer.CreateSnapshotScopeGuard("Hydrate model using SYVAREL"))
                {
                    if (_syvarelDirective != null && _syvarelDirective.IsLoadedFromSyvarel)
                    {
                        return CreateSyvarelStartupTask(documentFromUrl);
                    }

                    _uiServiceProvider.GetServiceOrThrow<ILoggingService>().GetLogger(LoggingConstants.SyvarelStartupLoggingKey).AddEntry(LoggingConstants.SyvarelNoOp, true);
                    return Tasks.NoOp;
                }
            }
            catch (Exception ex)
            {
                throw new SyvarelException("Unable to Hydrate SYVAREL", ex);
            }
        }

        ///<summary>
        /// Loads from an <see cref="SyvarelDirectives"/> instance and leverages my supplied callbacks to
        /// advance the SYVAREL startup sequence.
        ///</summary>
        private Task LoadSyvarelDirectives(SyvarelDirectives syvarelDirectives, ChartDocument documentFromFdsUrl)
        {
            Contract.Requires(syvarelDirectives != null);
            Contract.Requires(documentFromFdsUrl != null);
            ILogInfoManager logInfoManager = _uiServiceProvider.GetServiceOrThrow<ILoggingService>().GetLogger(LoggingConstants.SyvarelStartupLoggingKey);
            // The chartlist and style set open in parallel. The chart opens only after both have
            // finished.
            Task opendocumentTask = Tasks.WhenAll(new[]
            {
                logInfoManager.TimeTask(LoggingConstants.OpenChartlist, () => SyvarelOpenChartlistDocument(syvarelDirectives)),
                logInfoManager.TimeTask(LoggingConstants.OpenStyleset, () => SyvarelOpenStylesetDocument(syvarelDirectives))
            });

            Task<bool> syvarelOpenDocumentTask = opendocumentTask.Then(() =>
                logInfoManager.TimeTask<bool>(LoggingConstants.OpenChart, () => SyvarelOpenDocument(syvarelDirectives, documentFromFdsUrl))
            );

            // The cast selects the non-generic Then, so the pane is chosen after the chart opens,
            // whatever its result.
            Task selectPaneTask = ((Task)syvarelOpenDocumentTask).Then(() => logInfoManager.TimeTask(LoggingConstants.SelectPane, () =>
            {
                return _coordinator.ScheduleOnUI(()=> SelectPaneForSyvarel(syvarelDirectives), TaskCreationOptions.None);
            }));

            // SYVAREL INJECTION
            Task syvarelPopulateContent = _coordinator.ContinueOnModel(
                selectPaneTask, () =>
                {
                    logInfoManager.TimeAction(LoggingConstants.PopulateContent, () =>
                    {
                        // Content is populated only when a chart was actually opened, because
                        // _engine.CurrentChart exists only after a chart load.
                        if (syvarelOpenDocumentTask.IsCompleted && syvarelOpenDocumentTask.Result)
                        {
                            // After the chart is opened, since the the chart is being loaded after the engine is created
                            // Further the engine does not have the current chart attribute until it has been chartloaded
                            ApplicationContentPopulator.PopulatetWithContent(_engine.CurrentChart,
                                _modelServiceProvider, syvarelDirectives.Content);
                        }
                    });
                },
                TaskContinuationOptions.OnlyOnRanToCompletion);
            return syvarelPopulateContent;
        }

        ///<summary>
        /// Handles the loading of an Syvarel document ICS_CHARTLIST.
        ///</summary>
        ///<param name="syvarelDirectives">
        /// The Syvarel directives.
        ///</param>
        ///<returns>
        /// A task that represents the loading of the specifed ICS_CHARTLIST, the all charts list or
        /// the initial chartlist.
        ///</returns>
        private Task SyvarelOpenChartlistDocument(SyvarelDirectives syvarelDirectives)
        {
            Contract.Requires(syvarelDirectives != null);

            FilePathInfo slistPath = syvarelDirectives.Content.ChartlistPath;
            IChartlistsServices chartlistsServices = _uiServiceProvider.GetServiceOrThrow<IChartlistsServices>();

            // SYVAREL INJECTION

            Task returnTask;
            // The all-charts view takes priority over any chartlist path in the request.
            if (syvarelDirectives.Content.LoadAllChartsViewAsChartlist)
            {
                // SYVAREL SHIP-BYPASS
                returnTask = chartlistsServices.OpenAllChartsListAsync();
            }
            else
            {
                if (FilePathInfo.IsPathEmpty(slistPath))
                {
                    // load the initial default chartlist
                    returnTask = chartlistsServices.LoadInitialChartlistDocumentAsync();
                }
                else
                {
                    // Active the document explictly from SYVAREL.
                    returnTask = chartlistsServices.OpenDocumentAsync(path: slistPath, setAsActive: true);
                }
            }

            return returnTask;
        }

        ///<summary>
        /// Handles the loading of an Syvarel document ICS_STYSET.
        ///</summary>
        ///<param name="syvarelDirectives">
        /// The Syvarel directives.
        ///</param>
        ///<returns>
        /// A task that represents the loading of the specifed ICS_STYSET or the initial styleset if
        /// no file is provided.
        ///</returns>
        private Task SyvarelOpenStylesetDocument(SyvarelDirectives syvarelDirectives)
        {
            Contract.Requires(syvarelDirectives != null);

            FilePathInfo stylesetPath = syvarelDirectives.Content.StyleSetPath;
            IStylesetsServices stylesetsServices = _uiServiceProvider.GetServiceOrThrow<IStylesetsServices>();

            Task returnTask;
            if (FilePathInfo.IsPathEmpty(stylesetPath))
            {
                // load default Styleset
                returnTask = stylesetsServices.LoadInitialStylesetAsync();
            }
            else
            {
                returnTask = stylesetsServices.OpenStylesetAsync(stylesetPath);
            }

            return returnTask;
        }

        /// <summary>
        /// Gets The file path for an SYVAREL directives, favoring a file path in the URL first
        /// but if that doesn't exist we use the last used saved state file path
        /// </summary>
        /// <param name="syvarelDirectives">syvarelDirectives</param>
        /// <returns>The file path</returns>
        private FilePathInfo GetFilePath(SyvarelDirectives syvarelDirectives)
        {
            // The request's chart path is used first. Otherwise the saved current template path is
            // used. If neither exists, or the saved value does not parse with the chart extension,
            // the result is FilePathInfo.Empty.
            FilePathInfo filePath = syvarelDirectives.Content.ChartPath;
            if (FilePathInfo.IsPathEmpty(filePath))
            {
                string filePathString = null;
                if (!_state.TryGetString("ICS_WS_CURRENT_TEMPLATE", ref filePathString)
                    || filePathString == null
                    || !GuiPath.TryParseFilePathInfo(filePathString, ".ICS_CHART", out filePath))
                {
                    filePath = FilePathInfo.Empty;
                }
            }

            return filePath;
        }

        ///<summary>
        /// Checks if symbols were provided, ie tickers. If so, set the travelling identifiers.
        ///</summary>
        ///<param name="syvarelDirectives">
        /// The Syvarel Directives instance.
        ///</param>
        ///<param name="chartType">
        /// The chart type.
        ///</param>
        private void SetTravellingIdentifiers(SyvarelDirectives syvarelDirectives, ChartType chartType)
        {
            var existingTravelState = _uiServiceProvider.GetServiceOrThrow<ISymbolService>().GetImportIdentfiers(chartType);

            // Callers check that PrimaryTickers is non-empty, because First throws on an empty
            // list.
            ICollection<string> tickers = syvarelDirectives.Content.ChartContent.Identifiers.PrimaryTickers.ToList();

            // tickers are ostensibly mono-symbolic
            string[] focusedIndicies = new string[] { tickers.First() };
            // The new tickers are merged with the existing travel identifiers, with duplicates
            // removed by Union. Only the first ticker is focused.
            var replacementTravelState = new IdentifiersState(
                existingTravelState.Identifiers.Union(tickers), focusedIndicies);
            _uiServiceProvider.GetServiceOrThrow<ISymbolService>().SetTravellingIdentifiers(chartType, replacementTravelState);
        }

        /// <summary>
        /// Handles the creation, loading, or determines the opening of an SYVAREL or last loaded chart document.
        /// </summary>
        /// <param name="syvarelDirectives">
        /// The Syvarel Directives instance.
        /// </param>
        /// <param name="documentFromFdsUrl">
        /// The document from FDS URL.
        /// </param>
        /// <returns>
        /// A task that represents the opening of the chart document, or a task with a false result if
        /// no document is opened.
        /// </returns>
        private Task<bool> SyvarelOpenDocument(SyvarelDirectives syvarelDirectives, ChartDocument documentFromFdsUrl)
        {
            Contract.Requires(syvarelDirectives != null);
            Contract.Requires(documentFromFdsUrl != null);
            Task<Task<bool>> returnTask = _coordinator.ScheduleOnUI<Task<bool>>(() =>
            {
                // Identifiers and tickers are checked for null and emptiness before
                // SetTravellingIdentifiers, which calls First.
                if (syvarelDirectives.Content.ChartContent.Identifiers != null && syvarelDirectives.Content.ChartContent.Identifiers.PrimaryTickers != null && syvarelDirectives.Content.ChartContent.Identifiers.PrimaryTickers.Any())
                {
                    // Set the supplied tickers as the travelling identifiers.
                    {
                        var chartType = syvarelDirectives.Content.ChartContent.ChartType;
                        // A monthly option chart also sets the stock chart's travel identifiers,
                        // so both chart types receive the tickers.
                        if (chartType.Equals(ChartType.HISTORICAL))
                        {
                            this.SetTravellingIdentifiers(syvarelDirectives, ChartType.PRICE);
                        }

                        this.SetTravellingIdentifiers(syvarelDirectives, chartType);
                    }
                }

                // The result stays false when no document is opened: an unknown action, or Edit or
                // Load with no resolvable path. The pane is still selected, but content is not
                // populated.
                Task<bool> actionTask = Task.FromResult(false);
                SyvarelAction syvarelAction = syvarelDirectives.Content.Action;
                switch (syvarelAction)
                {
                    case SyvarelAction.NewChart:
                        // SYVAREL INJECTION
                        actionTask = _uiServiceProvider.GetService<IChartsServices>().
                            NewDocumentAsync(
                                syvarelDirectives.Content.ChartName,
                                syvarelDirectives.Content.ChartContent.ChartType,
                                fromSyvarel: true,
                                tabLocation: syvarelDirectives.Content.LoadTabOption);

                        break;
                    case SyvarelAction.SetIdentifiers:
                        // SYVAREL INJECTION
                        FilePathInfo filePath = GetFilePath(syvarelDirectives);
                        if (FilePathInfo.IsPathEmpty(filePath))
                        {
                            break;
                        }
                        // An empty-path document means none was fetched from the request, so the
                        // resolved file path is opened instead.
                        if (documentFromFdsUrl.HasEmptyPath())
                        {
                            actionTask = _uiServiceProvider.GetService<IChartsServices>().NewDocumentFromExistingAsync(
                                syvarelDirectives.Content.ChartName,
                                ChartDocumentFilePath.SinglePath(filePath),
                                fromSyvarel: true,
                                tabLocation: syvarelDirectives.Content.LoadTabOption);
                        }
                        else
                        {
                            actionTask = _uiServiceProvider.GetService<IChartsServices>().NewDocumentFromExistingAsync(
                                syvarelDirectives.Content.ChartName,
                                documentFromFdsUrl,
                                fromSyvarel: true,
                                tabLocation: syvarelDirectives.Content.LoadTabOption);
                        }
                        break;
                    case SyvarelAction.OpenChart:
                        // SYVAREL INJECTION
                        FilePathInfo loadFilePath = GetFilePath(syvarelDirectives);
                        if (FilePathInfo.IsPathEmpty(loadFilePath))
                        {
                            break;
                        }

                        var openOption = OpenDocumentOptions.None;
                        if (syvarelDirectives.Content.LoadTabOption == NewTabOptions.NewTab)
                        {
                            openOption = OpenDocumentOptions.NewTab;
                        }

                        if (documentFromFdsUrl.HasEmptyPath())
                        {
                            actionTask = _uiServiceProvider.GetService<IChartsServices>().OpenDocumentAsync(
                                ChartDocumentFilePath.SinglePath(loadFilePath),
                                openOption,
                                fromSyvarel: true);
                        }
                        else
                        {
                            actionTask =
                            _uiServiceProvider.GetService<IChartsServices>().OpenDocumentAsync(documentFromFdsUrl, openOption, fromSyvarel: true);
                        }
                        
                        break;
                    case SyvarelAction.NewChartFromBaseChart:
                        // SYVAREL INJECTION
                        var option = OpenDocumentOptions.None;
                        if (syvarelDirectives.Content.LoadTabOption == NewTabOptions.NewTab)
                        {
                            option = OpenDocumentOptions.NewTab;
                        }

                        // NewTab reopens the saved initial chart's path rather than any path in
                        // the request.
                        actionTask = _uiServiceProvider.GetService<IChartsServices>().OpenDocumentAsync(
                                ChartDocumentFilePath.SinglePath(_stateWrapper.InitialChartDocument.DocumentInfo.GuiFilePathInfo),
                                option, fromSyvarel: true);
                        break;
                    default:
                        break;
                }

                return actionTask;
            }, TaskCreationOptions.None);
            // Unwrap makes the returned task complete when the document operation finishes, not
            // when it is scheduled.
            return returnTask.Unwrap();
        }

        /// <summary>
        /// The do actions after chart list definition loaded.
        /// </summary>
        /// <param name="syvarelDirectives">
        /// The Syvarel Directives instance.
        /// </param>
        private void SelectPaneForSyvarel(SyvarelDirectives syvarelDirectives)
        {
            Contract.Requires(syvarelDirectives != null);

            // Only SYVAREL can select a pane (...currently).
            if (!syvarelDirectives.IsLoadedFromSyvarel)
            {
                return;
            }

            string paneId = syvarelDirectives.Content.PaneId;

            if (!String.IsNullOrWhiteSpace(paneId))
            {
                _application.ShellViewModel.ChartApplication.ShowPane(paneId);
                // The left-hand pane is expanded only when an SYVAREL request names a pane.
                _application.ShellViewModel.ChartApplication.IsLeftHandPaneExpanded = true; // Only time the hand is made visible
            }
        }

        /// <summary>
        /// The create SYVAREL startup procedure task.
        /// </summary>
        /// <returns>
        /// The task loading the SYVAREL directives.
        /// </returns>
        private Task CreateSyvarelStartupTask(ChartDocument documentFromFdsUrl)
        {
            Contract.Requires(_engine != null);
            Contract.Requires(_coordinator != null);
            Contract.Requires(_syvarelDirective != null);
            Contract.Requires(_syvarelDirective.IsLoadedFromSyvarel);
            Contract.Requires(documentFromFdsUrl != null);

            Task loadDirectivesTask;

            using (_timer.CreateSnapshotScopeGuard("Loading initial startup via SYVAREL directives"))
            {
                // The scope guard times only the creation of the task chain, not the asynchronous
                // loading that follows.
                loadDirectivesTask = LoadSyvarelDirectives(_syvarelDirective, documentFromFdsUrl);
            }

            return loadDirectivesTask;
        }

        /// <summary>
        /// The create default chartlist.
        /// </summary>
        private void LoadDefaultChartlist()
        {
            using (_timer.CreateSnapshotScopeGuard("Loading Chartlist"))
            {
                foreach (Action action in CreateDefaultChartlistActions())
                {
                    action();
                }
            }
        }

        /// <summary>
        /// The create default chartlist actions.
        /// </summary>
        /// <returns>
        /// The create default chartlist actions.
        /// </returns>
        private IEnumerable<Action> CreateDefaultChartlistActions()
        {
            // The chartlist load starts asynchronously, and its task is discarded without being
            // awaited.
            Action chartlistAction = () => _uiServiceProvider.GetService<IChartlistsServices>().LoadInitialChartlistDocumentAsync();

            return new List<Action>()
            {
                chartlistAction
            };
        }
    }
}
