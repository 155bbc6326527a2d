using System;
using System.Collections;
using System.Collections.Generic;
using System.Collections.Specialized;
using System.Diagnostics.Contracts;
using System.Linq;
using System.Threading.Tasks;
using System.Windows;
using System.Windows.Input;
using System.Windows.Media;
using BelreVo.Platform.Application.ICS.Application.FdsChart;
using BelreVo.Platform.Application.ICS.Application.Infrastructure;
using BelreVo.Platform.Application.ICS.Application.Services;
using BelreVo.Platform.Application.ICS.Application.ToastMessage;
using BelreVo.Platform.Application.ICS.Application.Messages;
using BelreVo.Platform.Application.ICS.Application.Parameters;
using BelreVo.Platform.Application.ICS.Application.Plugins.DataViewPlugin;
using BelreVo.Platform.Application.ICS.Core;
using BelreVo.Platform.Application.ICS.General;
using BelreVo.Platform.Application.ICS.General.ChartTypeBehavior;
using BelreVo.Platform.Application.ICS.General.Drawings;
using BelreVo.Platform.Application.ICS.Model;
using BelreVo.Platform.Application.ICS.Model.Axis;
using BelreVo.Platform.Application.ICS.Model.ChartBasicObjects.Data.DataSource;
using BelreVo.Platform.Application.ICS.Model.Proxies;
using BelreVo.Platform.Application.ICS.Model.Services;
using BelreVo.Platform.Application.ICS.Model.Sliders;
using BelreVo.Platform.Application.ICS.Utilities;
using BelreVo.Platform.WelleDor;
using Plugins = BelreVo.Platform.Application.ICS.Application.Plugins;
using BelreVo.Platform.Application.ICS.Application.IcsChart.SpreadChart;



namespace BelreVo.Platform.Application.ICS.Application.IcsChart
{
    /// <summary>
    /// Common ViewModel super-class for charts in ICS.
    /// </summary>
    /// <invariant>_disposables != null</invariant>
    /// <invariant>_isTopPanelActivated != null</invariant>
    /// <invariant>_plots != null</invariant>
    /// <invariant>_isCrosshairActivated != null</invariant>
    /// <invariant>_chartProxy != null</invariant>
    public abstract class IcsChartViewModel : ViewModelBase
        , IDisposable
    {
        private static readonly log4net.ILog Logger = log4net.LogManager.GetLogger(typeof(IcsChartViewModel));

        public const double AutoGridHeight = -1.0;
        private const double DefaultRightPanelSize = 300;
        private const double MinActiveRightPanelWidth = 100;
        private readonly List<IDisposable> _disposables;
        public const string IsFdsChartInitializedPropertyName = "IsFdsChartInitialized";
        private readonly ObservableProperty<bool> _isFdsChartInitialized;
        public const string HasPendingOperationsPropertyName = "HasPendingOperations";
        private readonly ObservableProperty<bool> _hasPendingOperations;
        private readonly ObservableProperty<double> _rightPanelMin;
        private readonly ObservableProperty<bool> _enableUI;
        private readonly BoundProperty<bool> _zoomPlotEnabled;
        private readonly ObservableProperty<Plugins.DataViewPlugin.ReportViewToolbarViewModel> _reportViewToolbar;
        private readonly ChartProxy _chartProxy;
        private bool _alreadyDisposed;
        private readonly ObservableProperty<DataViewPluginViewModel> _dataViewPluginVM;
        private readonly BoundProperty<bool> _isTopPanelActivated;
        private readonly ObservableProperty<Plugins.PluginViewModelBase> _topPanelPlugin;
        private double _lastRightPanelWidth;
        private readonly ObservableProperty<double> _rightPanelWidth;
        private readonly BoundProperty<bool> _isRightPanelActivated;
        private readonly TransformedCollectionProperty<PlotProxy, IcsPlotViewModel> _plots;
        private readonly BoundProperty<EndOfLineLabelsType> _endOfLineLabelsMode;
        private readonly BoundProperty<bool> _isCrosshairActivated;
        private Dictionary<PlotState, Func<string>> _emptyPlotMessages;

        public const string PlotStatePropertyName = "PlotState";
        private readonly BelreVo.Platform.Application.ICS.Core.ObservableProperty<PlotState> _plotState;

        private const string HasPendingOperationsEmptyPlotMessage = "Awaiting Data";
        private readonly TransformedProperty<ChartBehavior, string> _defaultEmptyPlotMessage;
        private readonly ObservableProperty<double> _topPanelHeight;
        private readonly ToastMessageManagerViewModel _toastMessageManager;
        private readonly int _chartChannelId; // chart channel id is immutable

        public bool IsFdsChartInitialized
        {
            get => _isFdsChartInitialized.Value;
            private set => _isFdsChartInitialized.Value = value;
        }

        /// <summary>
        /// This flag is used to hide the yield curves series area until initial calculations have been
        /// performed after the first draw. See GENT-104103 for more info. 
        /// </summary>
        public bool HasPendingOperations
        {
            get => _hasPendingOperations.Value;
            private set => _hasPendingOperations.Value = value;
        }

        public double RightPanelMinWidth
        {
            get => _rightPanelMin.Value;
            private set => _rightPanelMin.Value = value;
        }

        public bool EnableUI
        {
            get => _enableUI.Value;
            private set => _enableUI.Value = value;
        }

        /// <summary>
        /// Flag that toggles the on/off state of the minimap,
        /// the zoom history panel, and the zoom-to-fit button.
        /// </summary>
        public bool ZoomPlotEnabled => _zoomPlotEnabled.Value;

        public ReportViewToolbarViewModel ReportViewToolbar
        {
            get => _reportViewToolbar.Value;
            private set => _reportViewToolbar.Value = value;
        }

        public DataViewPluginViewModel DataViewPluginVM
        {
            get => _dataViewPluginVM.Value;
            private set => _dataViewPluginVM.Value = value;
        }

        /// <summary>
        /// TopPanel is to visualize additional information about a chart that 
        /// is beyond than what can be represented as an annotation
        /// </summary>
        public bool IsTopPanelActivated => _isTopPanelActivated.Value;

        /// <summary>
        /// set to true to show top panel in chart
        /// </summary>
        private void OnTopPanelActivatedChange(object sender, ValueChangedEventArgs<bool> args)
        {
            // Turning the panel on sets the height to AutoGridHeight (-1), which lets the layout
            // size it. Turning it off sets 0. ActivateTopPanel runs only on the switch to on.
            TopPanelHeight = TopPanelEnabledToHeight(args.NewValue);
            if (args.NewValue)
            {
                ActivateTopPanel();
            }
        }

        /// <summary>
        /// delegate call to chartViewModel subclass
        /// </summary>
        protected virtual void ActivateTopPanel()
        {
            // Overrides that replace this method must set the height themselves, or the panel
            // stays at 0 when it is enabled at load.
            TopPanelHeight = TopPanelEnabledToHeight(true);
        }

        public Plugins.PluginViewModelBase TopPanelPlugin
        {
            get => _topPanelPlugin.Value;
            set => _topPanelPlugin.Value = value;
        }

        /// <summary>
        /// Right panel is the portion of the ICS window that is typically used to display Report view.
        /// For chart variants that have sliders, this panel is also used to hold those sliders.
        /// </summary>
        public double RightPanelWidth
        {
            get => _rightPanelWidth.Value;
            set => _rightPanelWidth.Value = value;
        }

        public bool IsRightPanelActivated
        {
            get => _isRightPanelActivated.Value;
            // The setter does not store the value locally. It asks the proxy to change, and the
            // bound property then raises OnRightPanelActivationChange once the proxy reports the
            // new value.
            set => _chartProxy.SetRightPanelEnabledAsync(value);
        }

        public IEnumerable<IcsPlotViewModel> Plots => _plots.Value;

        public EndOfLineLabelsType EndOfLineLabelsMode
        {
            get => _endOfLineLabelsMode.Value;
            // As with the right panel, the new mode takes effect only when the proxy's bound value
            // changes back.
            set => _chartProxy.SetEndOfLineLabelsModeAysnc(value);
        }

        /// <summary>
        /// Flag that toggles the on/off state of the horizontal and vertical crosshair cursor axes.
        /// </summary>
        public bool IsCrosshairActivated => _isCrosshairActivated.Value;

        public string CurrentEmptyPlotMessage()
        {
            // The lookup table only holds entries for Normal and HasPendingOperations. Any other
            // PlotState value makes this indexer throw KeyNotFoundException.
            return _emptyPlotMessages[PlotState]();
        }

        public PlotState PlotState
        {
            get => _plotState.Value;
            set
            {
                _plotState.Value = value;
                Plots.ForEach(p => p.PlotState = value);
            }
        }

        public string DefaultEmptyPlotMessage => _defaultEmptyPlotMessage.Value;

        private void OnDefaultEmptyPlotMessageChanged(object sender, ValueChangedEventArgs<string> e)
        {
            Plots.ForEach(p => p.UpdateEmptyMessage());
        }

        protected void OnChartEvent(object sender, ICS_ChartEventArgs args)
        {
            // Only refresh and start-interaction events are handled. Every other ICS_ChartEvent is
            // ignored.
            RefreshALVATECChart refreshChartEvent = args as RefreshALVATECChart;
            StartInteractionEventArgs startInteractionEventArgs = args as StartInteractionEventArgs;
            if (refreshChartEvent != null)
            {
                RefreshChart();
            }
            else if (startInteractionEventArgs != null)
            {
                StartInteractionEventArgs startInteractioneArgs = startInteractionEventArgs;

                // This forwards the annotation name to the chart's StartInteraction action,
                // together with fixed arguments.
                this.FdsChartWrapper.ObjectAction(string.Empty, 0, "StartInteraction", new List<string>() { startInteractioneArgs.AnnotationName, "0", "0", "0", "10" });
            }
        }

        /// <summary>
        /// Refresh chart's data
        /// </summary>
        public void RefreshChart()
        {
            FdsChartViewModel.TryRefresh();
        }   // End: "RefreshChart()".

        /// <summary>
        /// In units of pixels.
        /// </summary>
        public double TopPanelHeight
        {
            get => _topPanelHeight.Value;
            set => _topPanelHeight.Value = value;
        }

        public ToastMessageManagerViewModel ToastMessageManager => _toastMessageManager;

        /// <summary>
        /// The chart control
        /// </summary>
        /// <invariant>result != null</invariant>
        internal WelleDorUnicode ChartControl { get; private set; }

        public IChartWrapper FdsChartWrapper { get; private set; }

        public FdsChartViewModel FdsChartViewModel { get; private set; }

        /// <summary>
        /// Handler that is triggered when we toggle the state of 'RightPanel'.
        /// Retention of where the 'right panel-width' was before toggle to false is of
        /// prime-importance. To accomplish this, we also maintain a field
        /// '_lastRightPanelWidth' that is assigned when toggle is set to false. When this
        /// toggle is switched back to On, we set RightPanelWidth to previous value stored in _lastRightPanelWidth.
        /// By default, at application launch and new view creation, the
        /// value for right panel width is set to 300/0 and the toggle has never
        /// actually been toggled off. This toggle event can be switched off by setting the checkbox by the ICS user.
        /// </summary>
        /// <param name="args"></param>
        private void OnRightPanelActivationChange(object sender, ValueChangedEventArgs<bool> args)
        {
            if (!args.NewValue)
            {
                // Store last known width value. If the user toggles the right panel back on, then restore its size.
                _lastRightPanelWidth = RightPanelWidth;
                // The minimum is zeroed first so that the width of 0 is not clamped by the active
                // minimum of 100.
                RightPanelMinWidth = 0;
                RightPanelWidth = 0;
            }
            else
            {
                //just in case its not initialized
                if (DataViewPluginVM == null) CreateReportView();
                // If the panel was never turned off, this restores the default of 300 set in the
                // constructor.
                RightPanelWidth = _lastRightPanelWidth;
                RightPanelMinWidth = MinActiveRightPanelWidth;
            }
        }

        /// <summary>
        /// The more specific proxy types are tried in turn, and each is delegated to its own
        /// view-model factory.
        /// </summary>
        public static IcsChartViewModel CreateViewModel(IServiceProvider services, ChartProxy chart, FdsChartViewModel fdsChartVm)
        {
            {
                PriceChartProxy p = chart as PriceChartProxy;
                if (p != null)
                    return IcsPriceChartViewModel.CreateViewModel(services, p, fdsChartVm);
            }
            {
                SpreadChartProxy sp = chart as SpreadChartProxy;
                if (sp != null)
                    return IcsSpreadChartViewModel.CreateViewModel(services, sp, fdsChartVm);
            }
            {
                BelreVo.Platform.Application.ICS.Model.Proxies.YieldCurveChartProxy yp = chart as BelreVo.Platform.Application.ICS.Model.Proxies.YieldCurveChartProxy;
                if (yp != null)
                    return BelreVo.Platform.Application.ICS.Application.IcsChart.YieldCurveChart.IcsYieldCurveChartViewModel.CreateViewModel(services, yp, fdsChartVm);
            }
            // Any other ChartProxy subtype is rejected here.
            throw new System.ArgumentException("Passed an unexpected type of ChartProxy");
        }

        /// <summary>
        /// Constructor for subclasses
        /// </summary>
        /// <param name="chartProxy">The chart model proxy. Must not be <c>null</c>.</param>
        /// <param name="fdsChartVm">The FDSChart view-model. Must not be <c>null</c>.</param>
        /// <param name="services">Service provider.</param>
        protected IcsChartViewModel(ChartProxy chartProxy, FdsChartViewModel fdsChartVm, IServiceProvider services) : base(services)
        {
            _disposables = new List<IDisposable>();
            {
                _lastRightPanelWidth = DefaultRightPanelSize;
                _emptyPlotMessages = new Dictionary<PlotState, Func<string>>();

                if (chartProxy == null)
                    throw new ArgumentNullException("chartProxy");
                if (fdsChartVm == null)
                    throw new ArgumentNullException("fdsChartVm");

                _chartProxy = chartProxy;
                FdsChartViewModel = fdsChartVm;
                this.ChartControl = this.Services.GetServiceOrThrow<IChartWrapper>().GetUnderlyingChartObject();
                this.FdsChartWrapper = this.Services.GetServiceOrThrow<IChartWrapper>(IcsApplicationStrings.ChartWrapperServiceRequiredError);

                // create properties
                _plotState = CreateProperty<PlotState>(PlotStatePropertyName, PlotState.Normal);

                _isTopPanelActivated = BindProperty<bool>(
                    nameof(IsTopPanelActivated),
                    _chartProxy,
                    nameof(ChartProxy.TopPanelEnabled));
                _isRightPanelActivated = BindProperty<bool>(
                    nameof(IsRightPanelActivated),
                    _chartProxy,
                    nameof(ChartProxy.IsRightPanelPluginEnabled));
                _isCrosshairActivated = BindProperty<bool>(
                    nameof(IsCrosshairActivated),
                    _chartProxy.DrawingToolManager,
                    DrawingToolsManager.IsCrosshairActivePropertyName);
                _endOfLineLabelsMode = BindProperty<EndOfLineLabelsType>(
                    ICS_Chart.EndOfLineLabelsModePropertyName,
                    _chartProxy);

                _rightPanelWidth = CreateProperty("RightPanelWidth", 0.0);
                _topPanelHeight = CreateProperty("TopPanelHeight", 0.0);
                _rightPanelMin = CreateProperty("RightPanelMinWidth", 0.0);
                _enableUI = CreateProperty("EnableUI", true);
                _zoomPlotEnabled = BindProperty<bool>(
                    "ZoomPlotEnabled",
                    chartProxy);

                // Hook up weak event handlers
                _chartProxy.ChartEvent.Add(OnChartEvent);
                // Removing the handler at dispose keeps the proxy from calling back into a
                // disposed view-model.
                _disposables.Add(new DisposableHandle(() => { _chartProxy.ChartEvent.Remove(OnChartEvent); }));

                // default to null values
                _topPanelPlugin = CreateProperty<Plugins.PluginViewModelBase>("TopPanelPlugin");
                _dataViewPluginVM = CreateProperty<DataViewPluginViewModel>("DataViewPluginVM");
                _reportViewToolbar = CreateProperty<Plugins.DataViewPlugin.ReportViewToolbarViewModel>("ReportViewToolbar");

                // set up the empty plot message func lookup table
                _emptyPlotMessages.Add(
                    PlotState.Normal,
                    () => DefaultEmptyPlotMessage
                );
                _emptyPlotMessages.Add(
                    PlotState.HasPendingOperations,
                    () => HasPendingOperationsEmptyPlotMessage
                );

                _toastMessageManager = new ToastMessageManagerViewModel(services);

                _defaultEmptyPlotMessage = TransformProperty<ChartBehavior, string>(
                    nameof(DefaultEmptyPlotMessage),
                    chartProxy,
                    nameof(ChartProxy.ChartTypeBehavior),
                    behavior => behavior.EmptyPlotMessage);
                // When the chart type behavior changes, every plot is told to re-read its empty
                // message.
                _defaultEmptyPlotMessage.ValueChanged += OnDefaultEmptyPlotMessageChanged;

                // The id is copied once, so GetChartChannelId keeps returning it after the proxy
                // changes.
                _chartChannelId = chartProxy.ChartChannelId;

                // Required for setting observable collections.
                _plots = TransformCollection<PlotProxy, IcsPlotViewModel>(
                                ChartProxy.PlotProxiesPropertyName,
                                _chartProxy,
                                ProxyToIcsPlotVMFactory);

                _hasPendingOperations = CreateProperty<bool>(HasPendingOperationsPropertyName, false);
                _hasPendingOperations.ValueChanged += OnHasPendingOperationsChanged;

                // The chart counts as pending while any one plot is pending. It becomes idle only
                // when every plot is idle, and with no plots it is false.
                _hasPendingOperations.RegisterComputedItemProperty<TransformedCollectionProperty<PlotProxy, IcsPlotViewModel>, bool>(
                          _plots,
                          HasPendingOperationsPropertyName,
                          plots => plots.Any(plot => plot.HasPendingOperations));

                // This must come after _plots is created, because the initial value reads Plots.
                _isFdsChartInitialized = CreateProperty<bool>(
                           IsFdsChartInitializedPropertyName,
                           GenerateInitialValueForIsFdsChartInitialized());

                // The right-panel setup runs only after the proxy finishes initializing, and only
                // on the UI thread. If initialization faults or is cancelled, the panel is left at
                // width 0.
                var initTask = _chartProxy.EnsureInitializedAsync();
                //.. continue in UI thread
                // COREDEV-17131 : things from OnInitialized moved here
                this.Services.GetService<ICoordinator>()
                    .ContinueOnUI(initTask, () =>
                    {
                        if (IsRightPanelActivated)
                        {
                            if (DataViewPluginVM == null) CreateReportView();
                            // This mirrors the activation handler, because a panel that is already
                            // enabled at load raises no change event.
                            RightPanelWidth = _lastRightPanelWidth;
                            RightPanelMinWidth = MinActiveRightPanelWidth;
                        }
                    }, TaskContinuationOptions.OnlyOnRanToCompletion);

                _disposables.Add(this.Services.GetServiceOrThrow<BindableInstancePropertiesService>().Bind(b => b.UIEnabled,
                                                                                                           enableUI =>
                                                                                                           {
                                                                                                               this.EnableUI = enableUI;
                                                                                                           }, true));

                _isTopPanelActivated.ValueChanged += OnTopPanelActivatedChange;

                _isRightPanelActivated.ValueChanged += OnRightPanelActivationChange;
                _isCrosshairActivated.ValueChanged += OnCrosshairActivationChange;
                _plots.CollectionChanged += OnPlotCollectionChanged;

                InitFdsChartPresenterEvents();

                GalaSoft.MvvmLight.Messaging.IMessenger messenger = this.Services.GetServiceOrThrow<GalaSoft.MvvmLight.Messaging.IMessenger>();
                messenger.Register<TemplateWarningMessage>(this, OnTemplateWarningReceived);
                // Each messenger registration gets a matching unregister handle, so a disposed
                // chart no longer shows toasts.
                _disposables.Add(new DisposableHandle(() => messenger.Unregister<TemplateWarningMessage>(this, OnTemplateWarningReceived)));

                // Register to messenger in order to receive start date related warning message.
                messenger.Register<StartDateChangedWarningMessage>(this, OnStartDateWarningMessageReceived);
                _disposables.Add(new DisposableHandle(() => messenger.Unregister<StartDateChangedWarningMessage>(this, OnStartDateWarningMessageReceived)));

                messenger.Register<DataErrorMessage>(this, OnDataErrorMessageReceived);
                _disposables.Add(new DisposableHandle(() => messenger.Unregister<DataErrorMessage>(this, OnDataErrorMessageReceived)));

                _zoomPlotEnabled.ValueChanged += (_, args) =>
                {
                    // This is inverted for the same reason as in OnPlotCollectionChanged.
                    ToggleZoomHistory(!args.NewValue);
                };
            }
            // With notifyOnInit, the current axis position is applied immediately as well as on
            // each later change.
            chartProxy.Bind(c => c.PrimaryYAxisPosition, FdsChartViewModel.ApplyPrimaryYAxisPosition, initialize: true);
        }

        private void InitFdsChartPresenterEvents()
        {
            FdsChartViewModel.KeyPressed += OnKeyPressed;
            _disposables.Add(new DisposableHandle(() =>
            {
                FdsChartViewModel.KeyPressed -= OnKeyPressed;
            }));

            FdsChartWrapper.Pick += OnFdsChartObjectPicked;
            _disposables.Add(new DisposableHandle(() =>
            {
                FdsChartWrapper.Pick -= OnFdsChartObjectPicked;
            }));
        }

        private void OnFdsChartObjectPicked(object sender, PickEventArgs args)
        {
            string seriesName = args.Series;
            OnDrawingSeriesPicked(seriesName);
        }

        /// <summary>
        /// Show toast message contain start date related waring message when received it.
        /// </summary>
        private void OnStartDateWarningMessageReceived(StartDateChangedWarningMessage warning)
        {
            // Create the toast message params.
            ToastMessageParameters toastMessageParams = ToastMessageParameters.CreateToastMessageParams(
                warning.Warning,
                warning.Details);

            // Show the toast message on ICS chart
            ToastMessageManager.AddToast(toastMessageParams);
        }

        /// <summary>
        /// Show toast message when received data error.
        /// </summary>
        private void OnDataErrorMessageReceived(DataErrorMessage message)
        {
            // A message must be non-null. Its Message and Details become the toast title and body.
            Contract.Requires(message != null);

            // Create the toast message params.
            ToastMessageParameters toastMessageParams = ToastMessageParameters.CreateToastMessageParams(
                message.Message,
                message.Details);

            // Show the toast message on ICS chart
            ToastMessageManager.AddToast(toastMessageParams);
        }

        private void OnDrawingSeriesPicked(string drawingSeriesName)
        {
            Contract.Requires(drawingSeriesName != null);

            // Annotated rectangles and yield curve annotations never open the edit dialog.
            // SingleOrDefault throws if two remaining drawing series share the picked name.
            DrawingSeriesProxy pickedDrawingSeries = _chartProxy.PlotProxies.SelectMany(plot => plot.Series)
                .OfType<DrawingSeriesProxy>()
                .Where(drawingSeries => drawingSeries.ToolType != DrawingTools.RectangleText
                                        && drawingSeries.ToolType != DrawingTools.YieldCurveAnnotation)
                .SingleOrDefault(series => series.Name == drawingSeriesName);
            // A pick on a non-drawing series, or on one of the excluded tools, is ignored.
            if (pickedDrawingSeries == null)
            {
                return;
            }

            this.Services.GetServiceOrThrow<IDialogServices>().LaunchEditDrawingToolInstanceOptions(pickedDrawingSeries, _chartProxy);
        }

        public int GetChartChannelId()
        {
            return _chartChannelId;
        }

        /// <summary>
        /// The Loading message is only worth showing when some plot has series. With no plots, or
        /// with plots that have no series, the chart counts as initialized at once, because no
        /// pending operation would ever arrive to clear it.
        /// </summary>
        private bool GenerateInitialValueForIsFdsChartInitialized()
        {
            // Initialize value to true if should not display 'Loading' message
            if (!Plots.Any())
            {
                return true;
            }

            if (!Plots.SelectMany(plot => plot.Series).Any())
            {
                return true;
            }

            return false;
        }

        /// <summary>
        /// Respond to `HasPendingOperations` state changes occurring on BelreVo.Platform.Application.ICS.Application.IcsChart.IcsPlotViewModel
        /// * IsFDSChartInitialized
        /// * Slider Refresh
        /// * PlotState
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void OnHasPendingOperationsChanged(object sender, ValueChangedEventArgs<bool> e)
        {
            // This is true only for a true-to-false transition. For example, old true and new
            // false gives true, and old false and new true gives false.
            bool isCompletionOfPendingOperations = e.OldValue && !e.NewValue;

            // Use logical operator that does not short-circuit to prevent possible by-pass of required code execution
            if (!IsFdsChartInitialized & isCompletionOfPendingOperations)
            {
                IsFdsChartInitialized = true;
            }

            if (!e.NewValue)
            {
                // See Requirement-27127
                this.Services.GetServiceOrThrow<ISliderStable>().RefreshAllSliders();
            }

            // Assigning PlotState also pushes the new state to every plot view-model, so each
            // plot's empty message follows the pending state.
            PlotState = e.NewValue ? PlotState.HasPendingOperations : PlotState.Normal;
        }

        private void CreateReportView()
        {
            DataViewPluginVM = new DataViewPluginViewModel(Services);

            // Assign the precision for Total Costs fields.
            DataViewPluginVM.DecimalPrecision = _chartProxy.GetChartDecimalPrecision();
            ReportViewToolbar = new ReportViewToolbarViewModel(_chartProxy, DataViewPluginVM, Services);
            DataViewPluginVM.RefreshAllData();
        }

        private IcsPlotViewModel ProxyToIcsPlotVMFactory(PlotProxy prox)
        {
            // The order matters. Spread plots and zoom plots get their own view-models even inside
            // a yield curve chart, and only the remaining plots follow the chart's type.
            if (prox is BelreVo.Platform.Application.ICS.Model.Proxies.SpreadPlotProxy)
                return new BelreVo.Platform.Application.ICS.Application.IcsChart.YieldCurveChart.IcsYieldCurveSpreadPlotPresenter((BelreVo.Platform.Application.ICS.Model.Proxies.SpreadPlotProxy)prox, this._chartProxy, this, this.Services); // GENT-105146
            if (prox is ZoomPlotProxy)
                return new ZoomPlotViewModel((ZoomPlotProxy)prox, this._chartProxy, this, this.Services);

            // This tests the runtime type of this view-model, not the type of the proxy.
            if (this is BelreVo.Platform.Application.ICS.Application.IcsChart.YieldCurveChart.IcsYieldCurveChartViewModel)
                return new BelreVo.Platform.Application.ICS.Application.IcsChart.YieldCurveChart.IcsCurvesPlotPresenter(prox, (BelreVo.Platform.Application.ICS.Model.Proxies.YieldCurveChartProxy)this._chartProxy, (BelreVo.Platform.Application.ICS.Application.IcsChart.YieldCurveChart.IcsYieldCurveChartViewModel)this, this.Services);

            return new IcsPlotViewModel(prox, _chartProxy, this, Services);
        }

        //Plot collection change handler
        private void OnPlotCollectionChanged(object sender, NotifyCollectionChangedEventArgs args)
        {
            //cleanup from old plots
            foreach (IcsPlotViewModel plot in (args.OldItems == null) ? Enumerable.Empty<IcsPlotViewModel>() : args.OldItems.Cast<IcsPlotViewModel>())
            {
                plot.Dispose();
            }
            // requires the new FContextIDMSet to be available for us to toggle the state properly
            ToggleZoomHistory(!ZoomPlotEnabled);

            // even though last plot always gets a minimap, its toggle switch becomes enabled when more plots are added
            foreach (var plot in Plots)
            {
                plot.ApplyAxisCrosshairsLabelState(plot.AxisCrosshairLabelsEnabled);
                // Crosshair labels and mouse-wheel zoom are reapplied to every plot, not only the
                // new ones, because adding a plot changes what the existing plots offer.
                plot.SetMouseWheelZoomFeature(ZoomPlotEnabled);
            }
        }

        private void ToggleZoomHistory(bool enableZoomHistory)
        {
            foreach (var plot in Plots)
            {
                // The attribute value is bool.ToString(), so it is "True" or "False", set on each
                // plot's x axis.
                FdsChartWrapper.SetAttribute(plot.XAxisName, 0, "ZoomHistoryEnabled", enableZoomHistory.ToString());
            }
        }

        private void OnCrosshairActivationChange(object sender, ValueChangedEventArgs<bool> args)
        {
            //apply crosshairs state to all plots
            foreach (IcsPlotViewModel plot in Plots)
            {
                plot.ApplyAxisCrosshairsLabelState(args.NewValue);
            }
        }

        private void OnTemplateWarningReceived(TemplateWarningMessage msg)
        {
            // The same non-null rule applies here as for data errors.
            Contract.Requires(msg != null);

            // Create the toast message params.
            ToastMessageParameters toastMessageParams = ToastMessageParameters.CreateToastMessageParams(
                msg.Warning,
                msg.Details);

            // Show the toast message on ICS chart
            ToastMessageManager.AddToast(toastMessageParams);
        }

        // handles key strokes from fds chart presenter
        protected virtual void OnKeyPressed(object sender, KeyUpEventArgs e)
        {
            // A Delete on a selected comparison series is swallowed when the registry has a
            // controller for the comparison parameter. In every other case the key goes to the
            // proxy.
            if ((GetSelectedObject() as CompSeriesProxy) != null && KeyInterop.KeyFromVirtualKey(e.CharHit) == Key.Delete)
            {
                IParameterRegistry registry = this.Services.GetServiceOrThrow<IParameterRegistry>();
                ComparisonIdentifierParameter param = new ComparisonIdentifierParameter(_chartProxy);
                IParameterController controller = registry.GetController(param);
                if (controller != null)
                {
                    return; //special handling for deleting comps + keeping their tradeview annos
                } 
            }
            _chartProxy.HandleFdsChartEvent(e);
        }

        /// <returns>
        /// Returns the selected object for the fdschart within the current view.
        /// </returns>
        /// <remarks>
        /// The return value could be a moving average plot or a series or null if nothing is selected.
        /// </remarks>
        private ModelProxy GetSelectedObject()
        {
            var selectedSeries = FdsChartViewModel.GetSelectedObject();
            if (selectedSeries == null)
                return null; //nothing is selected in the current view

            // A selected name is first matched against plot names and only then looked up as a
            // series, so a plot takes precedence when the names clash.
            var movingAvgPlot = _chartProxy.PlotProxies.FirstOrDefault(p => p.PlotName == selectedSeries);
            if (movingAvgPlot != null)
                return movingAvgPlot;

            return _chartProxy.GetSeries(selectedSeries);
        }

        private static double TopPanelEnabledToHeight(bool isEnabled)
        {
            // For example, true gives -1 (auto) and false gives 0 pixels.
            return isEnabled ? AutoGridHeight : 0;
        }

        public void Dispose()
        {
            Dispose(true);
            GC.SuppressFinalize(this);
        }

        /// <summary>
        /// Dispose the managed resources
        /// </summary>
        /// <param name="isDisposing"></param>
        protected virtual void Dispose(bool isDisposing)
        {
            // Dispose is idempotent, so a second call does nothing.
            if (_alreadyDisposed)
            {
                return;
            }

            if (isDisposing)
            {
                // we have always created a dataview plugin, because there is a menu item for it.
                if (DataViewPluginVM != null)
                {
                    DataViewPluginVM.Dispose();
                }

                // may have not created a top hosted plugin.
                if (TopPanelPlugin != null)
                {
                    TopPanelPlugin.Dispose();
                }


                // Plot view-models are disposed before the handles, while the event subscriptions
                // still hold.
                foreach (IcsPlotViewModel plot in Plots)
                {
                    plot.Dispose();
                }

                // These handles remove every event and messenger subscription added in the
                // constructor.
                foreach (IDisposable obj in _disposables)
                {
                    obj.Dispose();
                }

                _disposables.Clear();
            }

            // The disposed flag is set even when isDisposing is false, so managed cleanup is then
            // skipped for good.
            _alreadyDisposed = true;
        }

        private void OnInitialized()
        {
            if (IsTopPanelActivated)
            {
                // A top panel that is already enabled at load raises no change event, so it is
                // activated here.
                ActivateTopPanel();
            }

            //GENT-131849 - pull the neutral color form T0 so secondary yaxis visibility calculation could apply the correct rules to it.
            Color fds_NeutralColor =
                FdsChartUtilities.FdsChartAttributeValueToColor(FdsChartWrapper.GetAttribute<int>(string.Empty, BelreVo.Interop.WelleDorUnicode.GetFlags.GET_NO_FLAGS, $"SeriesColor{0}"));

            Services.GetServiceOrThrow<IHostSettingsService>().NeutralColor = fds_NeutralColor;
        }

        protected static void InitializeChartViewModel(IcsChartViewModel chartViewModel, IServiceProvider services)
        {
            //update properities after view is fully initialized
            services.GetService<ICoordinator>().ContinueOnUI(
                chartViewModel.EnsureInitializedAsync(),
                chartViewModel.OnInitialized,
                TaskContinuationOptions.OnlyOnRanToCompletion
                );
        }

    }
}
