/*
 * Acts as the top-level view model for the chart window. The constructor checks and stores the
 * engine and chartlist engine, builds the tab strip, chart creator, shared FDS chart view model
 * and the new and open commands, and binds the Chart property to the engine's current chart. Each
 * change of that chart disposes the previous chart type view model, builds a price, spread or
 * yield-curve one for the new proxy, creates its panes, and updates the chart once its canvas
 * reports the FDS chart initialized. Engine initialization completing on the UI thread sets
 * IsEngineInitialized and logs startup timing, and Dispose releases the messenger registrations,
 * the owned engines and the long-running callbacks.
 */
using System;
using System.Linq;
using System.Windows.Input;
using BelreVo.Platform.Application.ICS.Application.ChartCreation;
using BelreVo.Platform.Application.ICS.Application.FdsChart;
using BelreVo.Platform.Application.ICS.Application.Infrastructure;
using BelreVo.Platform.Application.ICS.Application.IcsChart;
using BelreVo.Platform.Application.ICS.Application.Messages;
using BelreVo.Platform.Application.ICS.Application.Panes;
using BelreVo.Platform.Application.ICS.Application.Services;
using BelreVo.Platform.Application.ICS.Application.TDI;
using BelreVo.Platform.Application.ICS.Application.ToastMessage;
using BelreVo.Platform.Application.ICS.Application.Toolbars.TopToolbars;
using BelreVo.Platform.Application.ICS.Application.Toolbars.TopToolbars.PriceChartTopToolbar;
using BelreVo.Platform.Application.ICS.Application.Toolbars.TopToolbars.SpreadChartTopToolbar;
using BelreVo.Platform.Application.ICS.Core;
using BelreVo.Platform.Application.ICS.General;
using BelreVo.Platform.Application.ICS.General.StartupTimingManager;
using BelreVo.Platform.Application.ICS.IO;
using BelreVo.Platform.Application.ICS.Model;
using BelreVo.Platform.Application.ICS.Model.Documents;
using BelreVo.Platform.Application.ICS.Model.Proxies;
using BelreVo.Platform.Application.ICS.Model.TechnicalParameters;
using GalaSoft.MvvmLight;
using GalaSoft.MvvmLight.Command;
using GalaSoft.MvvmLight.Messaging;
using ViewModelBase = BelreVo.Platform.Application.ICS.Application.Infrastructure.ViewModelBase;

namespace BelreVo.Platform.Application.ICS.Application.ChartApplication
{
    /// <summary>
    /// Owns the engine and chartlist engine passed to the constructor and the FDS chart view model
    /// it builds: Dispose disposes all three.
    /// </summary>
    public class ChartApplicationViewModel : ViewModelBase , IDisposable
    {
        #region Properties

        /// <summary>
        /// These names are passed to CreateProperty and BindProperty in the constructor, and each
        /// one matches the public property it backs.
        /// </summary>
        public const string ChartTypePropertyName = "ChartType";
        public const string NewChartCommandPropertyName = "NewChartCommand";
        public const string OpenChartCommandPropertyName = "OpenChartCommand";
        public const string TabStripPropertyName = "TabStrip";
        public const string ChartCreatorPropertyName = "ChartCreator";
        public const string ChartPropertyName = "Chart";
        public const string IsEngineInitializedPropertyName = "IsEngineInitialized";

        private readonly ObservableProperty<ChartTypeViewModel> _chartType;
        private readonly ObservableProperty<ChartTabStripViewModel> _tabStrip;
        private readonly ObservableProperty<ChartCreatorViewModel> _chartCreator;
        private readonly EngineProxy _engine;
        private readonly ChartlistEngineProxy _chartlistEngine;
        /// <summary>
        /// Bound to the engine's current-chart property; its ValueChanged event drives
        /// OnCurrentChartChanged, which rebuilds ChartType and the panes.
        /// </summary>
        private readonly BoundProperty<ChartProxy> _chart;
        private readonly ObservableProperty<ICommand> _newChartCommand;
        private readonly ObservableProperty<ICommand> _openChartCommand;
        private readonly ObservableProperty<bool> _isEngineInitialized;
        private readonly IPaneManager _paneManager;
        /// <summary>
        /// Exposed as WidthChangedCommand; each executed width is written to the shared
        /// BindableInstancePropertiesService.InstanceWidth by OnWidthChanged.
        /// </summary>
        private readonly RelayCommand<double> _widthCommand;
        
        
        private readonly ToastMessageManagerViewModel _toastMessageManager;
        public ToastMessageManagerViewModel ToastMessageManager => _toastMessageManager;

        public ICommand WidthChangedCommand => _widthCommand;

        private void OnWidthChanged(double newWidth)
            => Services.GetServiceOrThrow<BindableInstancePropertiesService>().InstanceWidth = newWidth;

        /// <summary>
        /// Looked up from Services on every access rather than stored in a field, so IsChartLoading
        /// and EnableUI always read the shared service's current state.
        /// </summary>
        private BindableInstancePropertiesService BindableProperties => Services.GetServiceOrThrow<BindableInstancePropertiesService>();
        /// <summary>
        /// The constructor's WeakForwardProperty call relays the service's UIEnabled changes as
        /// change notification for this property.
        /// </summary>
        public bool EnableUI => BindableProperties.UIEnabled;



        #endregion

        #region Locals

        /// <summary>
        /// Created once in the constructor and handed to every chart type view model built in
        /// OnCurrentChartChanged, so successive charts share one FDS chart; it is disposed in
        /// Dispose.
        /// </summary>
        private FdsChartViewModel FdsChartViewModel { get; set; }

        public EngineProxy Engine => _engine;
        public ChartProxy Chart => _chart.Value;

        /// <summary>
        /// Refreshes the current chart.
        /// </summary>
        public void Refresh()
        {
            FdsChartViewModel.TryRefresh();
        }

        /// <summary>
        /// Performs "Quick Print," which brings up the print dialog for the chart.
        /// </summary>
        public void QuickPrint()
        {
            FdsChartViewModel.QuickPrint();
        }

        /// <summary>
        /// Flag to know if the communications engine was initialized.
        /// </summary>
        public bool IsEngineInitialized
        {
            // Starts false and is set true only by the continuation of the engine's
            // EnsureInitializedAsync in the constructor.
            get { return this._isEngineInitialized.Value; }
            private set { this._isEngineInitialized.Value = value; }
        }

        public bool IsChartLoading
        {
            // Stored in the shared service; set to false in OnChartTypeInitialized once the canvas
            // reports the FDS chart initialized.
            get => BindableProperties.IsChartLoading;
            private set => BindableProperties.IsChartLoading = value;
        }


        /// <summary>
        /// Communications engine for charts.
        /// </summary>
        public ChartlistEngineProxy ChartlistEngine => _chartlistEngine;

        /// <summary>
        /// View model of the selected chart type.
        /// </summary>
        public ChartTypeViewModel ChartType
        {
            get { return this._chartType.Value; }
            private set { this._chartType.Value = value; }
        }

        /// <summary>
        /// Tab strip logic.
        /// </summary>
        public ChartTabStripViewModel TabStrip
        {
            get { return this._tabStrip.Value; }
        }

        /// <summary>
        /// Chart Creator object.
        /// </summary>
        public ChartCreatorViewModel ChartCreator
        {
            get { return this._chartCreator.Value; }
        }

        /// <summary>
        /// Create a new chart.
        /// </summary>
        public ICommand NewChartCommand
        {
            get { return this._newChartCommand.Value; }
        }

        /// <summary>
        /// Open a chart.
        /// </summary>
        public ICommand OpenChartCommand
        {
            get { return this._openChartCommand.Value; }
        }

        public PaneCollection Panes => _paneManager.Panes;

        public void ShowPane(string paneId) => _paneManager.ShowPane(paneId);

        public bool IsLeftHandPaneExpanded
        {
            // Stored in the engine's state wrapper, not in an observable property here, so the
            // setter raises change notification itself; any ShowPaneMessage sets it true.
            get { return Engine.StateWrapper.LHPOpen; }
            set { Engine.StateWrapper.LHPOpen = value; OnPropertyChanged(nameof(IsLeftHandPaneExpanded)); }
        }

        public IApplicationWindow ApplicationWindow => Services.GetServiceOrThrow<IApplicationWindow>();

        #endregion

        #region Constructors

        /// <summary>
        /// Throws ArgumentNullException for a null engine or chartlist engine; the service provider
        /// must supply IChartsServices, IPaneManager, IMessenger, IChartTabService and the other
        /// services looked up below.
        /// </summary>
        public ChartApplicationViewModel(IServiceProvider services, EngineProxy engine, ChartlistEngineProxy chartlistEngine)
            : base(services)
        {
            if (engine == null)
                throw new ArgumentNullException(nameof(engine));

            if (chartlistEngine == null)
                throw new ArgumentNullException(nameof(chartlistEngine));

            _chartType = CreateProperty<ChartTypeViewModel>(ChartTypePropertyName);

            var chartsServices = Services.GetServiceOrThrow<IChartsServices>();
            _tabStrip = CreateProperty(TabStripPropertyName, new ChartTabStripViewModel(Services));
            _chartCreator = CreateProperty(ChartCreatorPropertyName, new ChartCreatorViewModel(chartsServices));
            _widthCommand = new RelayCommand<double>(OnWidthChanged);
            _engine = engine;

            // Built before the chart binding below; OnCurrentChartChanged returns early while this
            // is null, so a chart change would otherwise get no chart type view model.
            FdsChartViewModel = new FdsChartViewModel(Services, _engine);

            ICommand newChartCommand = new StrongRelayCommand(NewChart);
            ICommand openChartCommand = new StrongRelayCommand(OpenChart);

            _newChartCommand = CreateProperty(NewChartCommandPropertyName, newChartCommand);
            _openChartCommand = CreateProperty(OpenChartCommandPropertyName, openChartCommand);
            _isEngineInitialized = CreateProperty(IsEngineInitializedPropertyName, false);
            _chartlistEngine = chartlistEngine;


            // Mirrors the engine's current-chart property into Chart; the ValueChanged
            // subscription on the next line routes later changes to OnCurrentChartChanged.
            _chart = BindProperty<ChartProxy>(ChartPropertyName, engine, ICS_Engine.CurrentChartPropertyName);

            _chart.ValueChanged += OnCurrentChartChanged;

            // The continuation runs on the UI thread only when EnsureInitializedAsync completes
            // successfully; a faulted or cancelled initialization leaves IsEngineInitialized false
            // and logs no timing.
            Services.GetService<ICoordinator>().ContinueOnUI(
                engine.EnsureInitializedAsync(),
                () =>
                {
                    IStartupTimer timer = this.Services.GetServiceOrThrow<IStartupTimer>(IcsApplicationStrings.TimerServiceRequiredError);

                    // The property is set inside a snapshot scope named "Showing chart", so the
                    // time spent handling this change is recorded under that name before the final
                    // UI snapshot and log print.
                    using (timer.CreateSnapshotScopeGuard("Showing chart"))
                        this.IsEngineInitialized = true;

                    timer.TakeSnapshot("UI End", StartupTimingManager.Instance.UIStartupToken);
                    timer.PrintToLog();
                }
                , System.Threading.Tasks.TaskContinuationOptions.OnlyOnRanToCompletion);
            _paneManager = Services.GetServiceOrThrow<IPaneManager>();

            // Hook up events so we can display the wait cursor while engine is busy
            Services.GetService<IOperationManager>().AddBehaviorCallbacks(OperationBehavior.LongRunning,
                    OnLongRunningBegin, OnLongRunningEnd);

            // Relays change notification from the shared service's IsChartLoading and UIEnabled to
            // this view model's IsChartLoading and EnableUI.
            BindableProperties.WeakForwardProperty(this, b => b.IsChartLoading, (ChartApplicationViewModel vm) => vm.IsChartLoading, OnPropertyChanged);
            BindableProperties.WeakForwardProperty(this, b => b.UIEnabled, (ChartApplicationViewModel vm) => vm.EnableUI, OnPropertyChanged);
            // Registers for ShowPaneMessage and TechnicalParametersErrorMessage; Dispose undoes
            // this by calling the same method with false.
            ManageMessageRegistration(true);
            // Must be created before the tab-service check below, because
            // OnUnsavedChartsMessageReceived adds its toast through ToastMessageManager, which is
            // null until this line runs.
            _toastMessageManager = new ToastMessageManagerViewModel(services);

            var tabService = Services.GetServiceOrThrow<IChartTabService>();
            // Shows the unsaved-charts toast at construction if confirmed files already exist, and
            // again on each later change whose file set is non-empty; a change to an empty set
            // shows nothing.
            if (tabService.ConfirmedFilesExist.Any())
                OnUnsavedChartsMessageReceived();
            tabService.ConfirmedFilesExistChanged += (_, files) =>
            {
                if (files.Files.Any())
                    OnUnsavedChartsMessageReceived();
            };
        }

        private void OnUnsavedChartsMessageReceived()
        {
            // The toast's action reaches the chart application through IChartingApplication's
            // shell view model and opens the pane with id Pane.Charts there, rather than calling
            // ShowPane on this instance.
            Action action = () => Services.GetServiceOrThrow<IChartingApplication>().ShellViewModel.ChartApplication.ShowPane("Pane.Charts");
            var parms = ToastMessageParameters.CreateToastMessageWithActionParams("Tabs with unsaved charts were detected. If you'd like to restore them ", "click here", ", otherwise these charts will be discarded.", action, "Tabs will only persist when locked or referencing a saved chart.  When you save the workspace, any tabs referencing unsaved charts will be removed from the tab strip.  We'll retain these charts once, so they can be restored, but if you want to keep the tab in the tabstrip the chart will need to be saved.");
            ToastMessageManager.AddToast(parms);
        }

        #endregion

        #region Event Handlers

        private void OpenChart()
        {
            // Does nothing while the shared UI-enabled flag is false; otherwise starts the open
            // without awaiting the returned task.
            if (!Services.GetServiceOrThrow<BindableInstancePropertiesService>().UIEnabled) return;
            Services.GetService<IChartsServices>().OpenDocumentAsync();
        }

        private void NewChart()
        {
            if (!Services.GetServiceOrThrow<BindableInstancePropertiesService>().UIEnabled) return;
            // Starts a new price chart with an empty name, again without awaiting the returned
            // task.
            Services.GetService<IChartsServices>().NewDocumentAsync(String.Empty, BelreVo.Platform.Application.ICS.General.ChartType.PRICE, false);
        }

        private void OnLongRunningBegin()
        {
            // OverrideCursor sets the wait cursor for the whole application until OnLongRunningEnd
            // resets it to null.
            System.Windows.Input.Mouse.OverrideCursor = System.Windows.Input.Cursors.Wait;
        }

        private void OnLongRunningEnd()
        {
            System.Windows.Input.Mouse.OverrideCursor = null;
        }

        /// <summary>
        /// Both branches use this instance as the recipient, so the false branch removes exactly
        /// the two handlers the true branch added.
        /// </summary>
        private void ManageMessageRegistration(bool register)
        {
            IMessenger messenger = this.Services.GetServiceOrThrow<IMessenger>();

            if (register)
            {
                messenger.Register<ShowPaneMessage>(this, OnShowPaneMessageReceived);
                messenger.Register<TechnicalParametersErrorMessage>(this, OnTechnicalParameterErrorMessageRecieved);
            }
            else
            {
                messenger.Unregister<ShowPaneMessage>(this);
                messenger.Unregister<TechnicalParametersErrorMessage>(this);
            }
        }

        private void OnShowPaneMessageReceived(ShowPaneMessage message)
        {
            // The message content is not read; any ShowPaneMessage just expands the left-hand
            // pane.
            IsLeftHandPaneExpanded = true;
        }

        private void OnTechnicalParameterErrorMessageRecieved(TechnicalParametersErrorMessage error)
        {
            IDialogServices dialogServices = this.Services.GetServiceOrThrow<IDialogServices>();

            // Shows only the error description, with an OK button and an error icon.
            dialogServices.LaunchMessageBox(error.ErrorDescription, System.Windows.MessageBoxButton.OK, System.Windows.MessageBoxImage.Error);
        }

        /// <summary>
        /// Launches Application dialogue.
        /// </summary>
        public void LaunchApplicationSettingsDialog()
        {
            // Sends the request through the messenger together with the engine, so the dialog is
            // opened by whatever handler is registered for ApplicationSettingsDialogMessage.
            Services.GetService<IMessenger>().Send(new ApplicationSettingsDialogMessage(_engine));
        }

        #endregion

        #region Engine handling


        /// <summary>
        /// Handles change of the current chart.
        /// </summary>
        /// <param name="sender">Event sender</param>
        /// <param name="args">Event arguments</param>
        void OnCurrentChartChanged(object sender, ValueChangedEventArgs<ChartProxy> args)
        {
            // Only the new value is used; the old chart type is released through
            // CleanUpCurrentChart in the overload.
            ChartProxy newChart = args.NewValue;
            this.OnCurrentChartChanged(newChart);
        }

        /// <summary>
        /// Handles setting of the ChartType view model based on the proxy.
        /// </summary>
        /// <param name="chart">Chart proxy</param>
        void OnCurrentChartChanged(ChartProxy chart)
        {
            // Clean up whatever we currently have
            this.CleanUpCurrentChart();

            // At this point the old chart type has already been disposed, and no new one or panes
            // are built.
            if (FdsChartViewModel == null)
                return;


            // The chart type view model is chosen by the proxy's runtime type, so a
            // PriceChartProxy gets a PriceChartTypeViewModel; any other proxy, including null,
            // reaches the NotImplementedException below.
            ChartTypeViewModel newChartype = null;
            // Create sub-proxy object for the chart type
            if (chart is PriceChartProxy)
            {
                newChartype = new PriceChartTypeViewModel(this.Services, this._engine, this.ChartlistEngine, (PriceChartProxy)chart, FdsChartViewModel);
            }
            else if (chart is SpreadChartProxy)
            {
                newChartype = new SpreadChartTypeViewModel(this.Services, this._engine, this.ChartlistEngine, (SpreadChartProxy)chart, FdsChartViewModel);
            }
            else if (chart is YieldCurveChartProxy)
            {
                newChartype = new YieldCurveChartTypeViewModel(this.Services, this._engine, this.ChartlistEngine, (YieldCurveChartProxy)chart, FdsChartViewModel);
            }
            else
            {
                throw new NotImplementedException("Chart type not implemented");
            }


            // Panes are created for the new chart before ChartType is replaced, so pane setup runs
            // before change notification for ChartType.
            _paneManager.CreatePanes(chart);


            this.ChartType = newChartype;

            // OnChartTypeInitialized runs on the UI thread only if the chart type's initialization
            // completes successfully; otherwise IsChartLoading is left as it was.
            this.Services.GetServiceOrThrow<ICoordinator>()
                .ContinueOnUI(this.ChartType.EnsureInitializedAsync(), this.OnChartTypeInitialized, System.Threading.Tasks.TaskContinuationOptions.OnlyOnRanToCompletion);

            // This view is now active.
            this.Services.GetServiceOrThrow<IChartActivatedService>().OnActivated(this, EventArgs.Empty);
        }

        private void OnChartTypeInitialized()
        {
            // Each time the callback runs, an economic-analysis chart is updated whatever isInit
            // is; then, only when isInit is true, loading is cleared and the chart is updated, so
            // an economic-analysis chart with isInit true gets UpdateAsync twice.
            this.ChartType.Canvas.WeakBindOnce(this, vm => vm.IsFdsChartInitialized, (isInit) => 
            {
                if (this.Chart.ChartType == BelreVo.Platform.Application.ICS.General.ChartType.ECONOMIC_ANALYSIS)
                {
                    this.Chart.UpdateAsync();
                }
                if (!isInit)
                    return;

                this.IsChartLoading = false;
                this.Chart.UpdateAsync();
            }
            , true);
        }

        private void CleanUpCurrentChart()
        {
            // Disposes but does not clear ChartType; the caller assigns a new one afterwards, and
            // ChartTypeViewModel's own disposed flag makes a second Dispose on the same instance
            // return at once.
            if (ChartType != null)
            {
                ChartType.Dispose();
            }
        }
        #endregion

        #region IDisposable Members


        /// <summary>
        /// Unregisters messages first, then disposes the chart type, both engines and the FDS chart
        /// view model, and finally removes the wait-cursor callbacks added in the constructor.
        /// </summary>
        public void Dispose()
        {
            this.ManageMessageRegistration(register: false);

            this.CleanUpCurrentChart();
            this._engine.Dispose();
            this._chartlistEngine.Dispose();
            this.FdsChartViewModel.Dispose();

            // Remove app host callbacks
            this.Services.GetService<IOperationManager>().RemoveBehaviorCallbacks(OperationBehavior.LongRunning,
                    OnLongRunningBegin, OnLongRunningEnd);
        }

        #endregion
    }
}
