/*
 * Adapts the ICS charting engine to a hosting window. The constructor stores the collaborators and
 * creates the shell view model and a dictionary-backed state. StartupAsync builds a CommandCenter
 * and, when its startup finishes, caches the services, engine, coordinator, data fetcher and
 * engine proxy that every later call depends on. LoadChartAsync then chains the styleset, the
 * chart document, the checkpoint changes, the reference data and result capture. Close raises a
 * cancellable Closing event, captures the exported chart into Result when changes are accepted,
 * and disposes the command center.
 */
namespace BelreVo.Platform.Application.ICS.Coi
{
    #region Using Directives

    using System;
    using System.Collections;
    using System.Collections.Generic;
    using System.Diagnostics.Contracts;
    using System.Linq;
    using System.Threading;
    using System.Threading.Tasks;
    using System.Windows.Threading;
    using BelreVo.Platform.Application.ICS.Application;
    using BelreVo.Platform.Application.ICS.Application.Exporting;
    using BelreVo.Platform.Application.ICS.Application.Services;
    using BelreVo.Platform.Application.ICS.Application.Shell;
    using BelreVo.Platform.Application.ICS.Application.TDI;
    using BelreVo.Platform.Application.ICS.Coi.Referencing;
    using BelreVo.Platform.Application.ICS.Core;
    using BelreVo.Platform.Application.ICS.General;
    using BelreVo.Platform.Application.ICS.General.Exporting;
    using BelreVo.Platform.Application.ICS.Model;
    using BelreVo.Platform.Application.ICS.Model.Documents;
    using BelreVo.Platform.Application.ICS.Model.Proxies;
    using BelreVo.Platform.Application.ICS.ICS_Data_Fetcher;
    using BelreVo.Interop.BelreVoApp;
    using BelreVo.Platform.ApplicationInterface;
    using IChartWrapper = BelreVo.Platform.Application.ICS.General.IChartWrapper;

    #endregion

    /// <summary>
    /// Coi Application architecture.
    /// </summary>
    /// <remarks>
    /// The IcsCoiApplication serves as an adapter to ICS for use in the Coi application.
    /// </remarks>
    internal class IcsCoiApplication : ObservableBase, IChartingApplication
    {
        #region Member variables

        /// <summary>
        /// Represents a timer that will determine when processing startup has ended.
        /// </summary>
        private readonly IStartupTimer _timer;

        /// <summary>
        /// The window
        /// </summary>
        private readonly IApplicationWindow _window;

        /// <summary>
        /// Object to manage ICS event handling.
        /// </summary>
        private CommandCenter _commandCenter;

        /// <summary>
        /// ViewModel for the Application Shell.
        /// </summary>
        private readonly ShellViewModel _shellViewModel;

        /// <summary>
        /// Represents whether the application has been changed.
        /// </summary>
        private bool _applicationDirty;

        /// <summary>
        /// Never null: the constructor starts it empty and the setter turns null into an empty
        /// sequence.
        /// </summary>
        private IEnumerable<string> _activeSymbols;

        private IHostApplicationSettings _hostApplicationSettings;

        /// <summary>
        /// Set once in the constructor to a DictionaryApplicationState and never replaced by this
        /// class.
        /// </summary>
        private IApplicationStateEnumerable _applicationState;

        private readonly IServiceProviderPopulator _serviceProviderPopulator;

        #region ICS Services

        /// <summary>
        /// These five are assigned only in the StartupAsync continuation and stay null until it has
        /// run.
        /// </summary>
        private IServiceProvider _services;
        private ICoordinator _coordinator;
        private ICS_Engine _engine;
        private EngineProxy _engineProxy;
        private DataFetcher _dataFetcher;

        #endregion

        /// <summary>
        /// Represents whether the application is runnning.
        /// </summary>
        private bool _isRunning;

        /// <summary>
        /// Stays null until PrepareResult's export finishes; a failed export leaves it unchanged.
        /// </summary>
        private IcsCoiResult _result;
        
        #endregion

        #region Accessor Methods

        /// <summary>
        /// Gets the Shell view model.
        /// </summary>
        public ShellViewModel ShellViewModel
        {
            get { return this._shellViewModel; }
        }

        public IEnumerable<string> ActiveSymbols
        {
            get { return this._activeSymbols; }
            set { this.SetProperty(ref this._activeSymbols, value ?? Enumerable.Empty<string>()); }
        }

        public bool ApplicationDirty
        {
            get { return this._applicationDirty; }
            set { this.SetProperty(ref this._applicationDirty, value); }
        }

        public IApplicationStateEnumerable State
        {
            get { return this._applicationState; }
            private set { this.SetProperty(ref this._applicationState, value); }
        }
        
        public IHostApplicationSettings HostApplicationSettings
        {
            get { return this._hostApplicationSettings; }
            private set { this.SetProperty(ref this._hostApplicationSettings, value); }
        }

        /// <summary>
        /// Gets the Result.
        /// </summary>
        /// <value>The result.</value>
        public IcsCoiResult Result
        {
            get { return this._result; }
            private set { this.SetProperty(ref this._result, value); }
        }
        #endregion

        #region Constructors and Destructors

        /// <summary>
        /// Initializes a new instance of the <see cref="IcsCoiApplication"/> class.
        /// </summary>
        /// <param name="startupTimer">
        /// The startup Timer.
        /// </param>
        /// <param name="window">The window</param>
        /// <param name="serviceProviderPopulator">The service provider populator</param>
        /// <param name="hostSettings">The settings provided by the host</param>
        internal IcsCoiApplication(IStartupTimer startupTimer, IApplicationWindow window, IServiceProviderPopulator serviceProviderPopulator, IHostApplicationSettings hostSettings)
        {
            Contract.Requires(startupTimer != null);
            Contract.Requires(window != null);
            Contract.Requires(serviceProviderPopulator != null);
            Contract.Requires(hostSettings != null);

            // Set directly rather than through the property, because the object is still being
            // built.
            this._activeSymbols = Enumerable.Empty<string>();

            this._timer = startupTimer;
            this._window = window;
            this._serviceProviderPopulator = serviceProviderPopulator;

            this._shellViewModel = new ShellViewModel();
            this.HostApplicationSettings = hostSettings;

            // The state object supplied to collaborators is this in-memory dictionary.
            this.State = new DictionaryApplicationState();

            // Dispatcher.CurrentDispatcher belongs to the calling thread, so the fetcher gets the
            // constructing thread's dispatcher; the object should be created on the UI thread.
            FetcherWrapper.Instance.SetUIDispatcher(Dispatcher.CurrentDispatcher);
        }

        #endregion

        #region Events

        public event EventHandler<ClosingEventArgs> Closing;

        #endregion

        #region IChartingApplication Implementation

        #region Membership

        /// <summary>
        /// The interface close always accepts changes, so it captures a result.
        /// </summary>
        void IChartingApplication.Close()
        {
            this.Close(acceptChanges: true);
        }

        public void Close(bool acceptChanges)
        {
            // Closing before startup or a second time returns at once without raising Closing.
            if (!this._isRunning)
                return;

            var closingArgs = new ClosingEventArgs();
            this.OnClosing(closingArgs);

            // A cancelled close leaves the application running with its command center intact, so
            // Close can be called again.
            if (closingArgs.Cancel)
                return;

            // Cleared before the result is captured and the command center disposed, so a nested
            // Close call returns early.
            this._isRunning = false;

            if (acceptChanges)
                this.PrepareResult();

            this._commandCenter.Dispose();
        }

        #endregion

        #region Eventing

        /// <summary>
        /// This is a no-op.
        /// </summary>
        public void EnableListeningToEvents()
        {
            // Is a no-op.
        }

        /// <summary>
        /// This is a no-op.
        /// </summary>
        public void DisableListeningToEvents()
        {
            // Is a no-op.
        }

        #endregion

        #endregion

        #region Public Members

        public Task StartupAsync()
        {
            Contract.Ensures(Contract.Result<Task>() != null);

            // Only a running instance rejects a start. After a completed Close the flag is false
            // again, and a new CommandCenter would be built.
            if (this._isRunning)
                throw new InvalidOperationException("Application is already started");

            this._isRunning = true;

            // RefreshChart is passed as the refresh action, and it tolerates being called before
            // the services exist.
            CommandCenter.ConstructorParameters parameters = new CommandCenter.ConstructorParameters
            {
                Application = this,
                Window = this._window,
                ServicePopulator = this._serviceProviderPopulator,
                StartupTimer = this._timer,
                ChartRefreshAction = this.RefreshChart
            };

            this._commandCenter = new CommandCenter(parameters);

            // The returned task is this continuation, not the command-center task. It runs
            // whatever the startup outcome: if startup faulted, t.Result rethrows and the returned
            // task faults too. It finishes once OnStartupComplete is scheduled, not necessarily
            // after it has run.
            Task task = this._commandCenter.StartupAsync()
                .ContinueWith(
                    delegate(Task<ContextBag> t)
                    {
                        var bag = t.Result;
                        this._services = bag.UIServices;
                        this._engine = bag.Engine;
                        this._coordinator = bag.Coordinator;

                        // Pull fetcher directly from ICS engine since same-proc.
                        this._dataFetcher = this._engine.GetDataFetcher();

                        IProxyFactory proxyFactory = bag.UIServices.GetServiceOrThrow<IProxyFactory>();
                        this._engineProxy = proxyFactory.GetEngineProxy(this._engine);

                        // Marshal to UI thread so we get UI affinity to be able to load doc into engine.
                        bag.Coordinator.ScheduleOnUI(this.OnStartupComplete);
                    }, 
                    CancellationToken.None,
                    TaskContinuationOptions.ExecuteSynchronously,
                    TaskScheduler.Default);

            return task;
        }

        public Task LoadChartAsync(string activeChartJson, string checkpointXml)
        {
            Contract.Requires(activeChartJson != null);
            Contract.Requires(checkpointXml != null);
            Contract.Ensures(Contract.Result<Task>() != null);

            // This checks only the flag set at the start of StartupAsync. The services and
            // coordinator used below exist only after the startup task completes, so callers must
            // await it first.
            if (!this._isRunning)
                throw new InvalidOperationException("Cannot load a chart before the application is started");

            IChartsServices chartService = this._services.GetServiceOrThrow<IChartsServices>();
            ActiveChartDocument activeChartDoc = ActiveChartDocument.Deserialize(activeChartJson);

            // Apply styleset first to ensure that charts are created with right design controller.
            Task stylesetLoadTask = this.ApplyStylesetAsync(activeChartDoc);

            ChartDocument chartDoc = activeChartDoc.Chart;

            // The chart document load starts only after the styleset task, so the charts pick up
            // the styleset loaded just before.
            Task taskContinuationOnUI = stylesetLoadTask.Then(() => chartService.LoadDocumentAsync(chartDoc));

            // Checkpoint changes go to the chart on the UI thread only if the document loaded. The
            // same XML is then sent to the engine's current chart proxy.
            Task applyCheckpointThenTask = this._coordinator
                .ContinueOnUI(taskContinuationOnUI,
                    () => this.ApplyCheckpointChangesToChart(checkpointXml),
                    TaskContinuationOptions.OnlyOnRanToCompletion)
                .Then(() => this._engineProxy.CurrentChartProxy.ApplyFdsChartChangeCheckpointXmlAsync(checkpointXml, false));

            // The reference data load is a side continuation. The task returned below tracks only
            // PrepareResult, and nothing here orders the two relative to each other.
            this._coordinator.ContinueOnUI(applyCheckpointThenTask,
                () => this._services.GetServiceOrThrow<ReferenceEngine>().Binder.Load(activeChartDoc.ReferenceData),
                TaskContinuationOptions.OnlyOnRanToCompletion);

            // The returned task covers result capture. If any earlier step fails, this
            // continuation doesn't run and Result keeps its previous value.
            return this._coordinator.ContinueOnUI(applyCheckpointThenTask, this.PrepareResult, TaskContinuationOptions.OnlyOnRanToCompletion);
        }

        /// <summary>
        /// Reads the styleset mode from controller state, built from the State and static resource
        /// services. The returned task is either a load of the document's embedded styleset or an
        /// open of the explicit path.
        /// </summary>
        private Task ApplyStylesetAsync(ActiveChartDocument activeChartDoc)
        {
            ControllerStateWrapper controllerState = new ControllerStateWrapper(
                this._services.GetServiceOrThrow<State>(),
                this._services.GetServiceOrThrow<IStaticResourceManager>());

            IStylesetsServices stylesetService = this._services.GetServiceOrThrow<IStylesetsServices>();

            // The styleset stored in the document is used only in Current mode and only if present;
            // otherwise the explicit path from controller state is opened.
            if (controllerState.ActiveChartStyleset.Mode == ActiveChartStylesetMode.Current)
            {
                StylesetDocument sceneDoc = activeChartDoc.Styleset;

                if (sceneDoc != null)
                    return stylesetService.LoadStylesetAsync(sceneDoc);
            }

            return stylesetService.OpenStylesetAsync(controllerState.ActiveChartStyleset.ExplicitStylesetPath);
        }

        /// <summary>
        /// The parser turns the checkpoint XML into a tree of objects, and the walk starts from its
        /// chart root.
        /// </summary>
        private void ApplyCheckpointChangesToChart(string checkpointXml)
        {
            Contract.Requires(checkpointXml != null);

            // Recursively find all the attribute changes from checkpoint XML.
            ChartStateCheckpointParser parser = new ChartStateCheckpointParser(checkpointXml);

            // Apply them all to the chart.
            this.ApplyCheckpointChangesToChart(parser.getChart());
        }

        /// <summary>
        /// Walks the tree depth-first, parent before children. For a chart with a=1 and a child
        /// axis with b=2, it calls SetAttributes(chart, {a:1}) and then SetAttributes(axis, {b:2}).
        /// An object without attributes still gets a call with an empty dictionary.
        /// </summary>
        private void ApplyCheckpointChangesToChart(ChartStateCheckpointParser.ObjectR obj)
        {
            Contract.Requires(obj != null);

            IChartWrapper chart = this._services.GetServiceOrThrow<IChartWrapper>();

            IDictionary<string, string> attrDict = new Dictionary<string, string>();

            // If an attribute name repeats, the later newValue overwrites the earlier one in the
            // dictionary.
            foreach (ChartStateCheckpointParser.AttributeR attr in obj.Attributes)
            {
                attrDict[attr.name] = attr.newValue;
            }

            // The flag tells SetAttributes not to apply templates and styles.
            chart.SetAttributes(obj.name, BelreVo.Interop.WelleDorUnicode.SetFlags.sf_DoNotApplyTemplateAndStyles, attrDict);

            foreach (ChartStateCheckpointParser.ObjectR child in obj.Children)
            {
                this.ApplyCheckpointChangesToChart(child);
            }
        }

        /// <summary>
        /// Scheduled on the UI thread by the startup continuation. It initialises the reference
        /// binder with the engine proxy, hides the chart tabs and sets the app-level prompt-to-save
        /// setting to false.
        /// </summary>
        private void OnStartupComplete()
        {
            this._services.GetServiceOrThrow<ReferenceEngine>().Binder.Initialize(this._engineProxy);
            
            // Disable MDI's tab navigation bar.
            var tabControl = this._services.GetServiceOrThrow<IChartTabService>();
            tabControl.HideTabs();

            var state = this._services.GetServiceOrThrow<State>();
            state.SetBool("ICS$PROMPT_TO_SAVE", false, General.Globals.SettingsLevel_t.APP_LEVEL);
        }

        /// <summary>
        /// _dataFetcher is set only in the startup continuation, so this needs a completed startup.
        /// </summary>
        public void ClearDataFetcherCache()
        {
            this._dataFetcher.ClearCache();
        }

        /// <summary>
        /// Captures result of changes made to chart.
        /// </summary>
        private void PrepareResult()
        {
            // The synchronize scope covers only starting the export and scheduling its
            // continuation, not waiting for the export to finish.
            using (this._coordinator.Synchronize())
            {
                IChartExportService chartExportService = this._services.GetServiceOrThrow<IChartExportService>();
                ChartProxy proxy = this._engineProxy.CurrentChartProxy;

                Task<string> chartXmlTask = chartExportService.PrepareActiveChartAsync(proxy);
                // Result is set on the UI thread, and only if the export ran to completion.
                this._coordinator
                    .ContinueOnUI<string, IcsCoiResult>(chartXmlTask, 
                        chartXml => this.Result = new IcsCoiResult(chartXml), 
                        TaskContinuationOptions.OnlyOnRanToCompletion);
            }
        }

        /// <summary>
        /// Before startup _services is null, and GetService may return null, so either case leaves
        /// this as a no-op instead of throwing.
        /// </summary>
        public void RefreshChart()
        {
            if (this._services != null)
            {
                var chart = this._services.GetService<IChartWrapper>();

                if (chart != null)
                    chart.Refresh();
            }
        }

        #endregion

        #region Helper Methods

        /// <summary>
        /// Handlers get the same args object, so any of them can set Cancel and Close reads it
        /// afterwards.
        /// </summary>
        private void OnClosing(ClosingEventArgs e)
        {
            Contract.Requires(e != null);

            if (this.Closing != null)
                this.Closing(this, e);
        }

        #endregion
    }
}
