using System;
using System.Collections.Generic;
using System.Diagnostics.CodeAnalysis;
using System.Diagnostics.Contracts;
using System.Linq;
using System.Linq.Expressions;
using System.Threading.Tasks;
using BelreVo.Interop.WelleDorUnicode;
using BelreVo.Platform.Application.ICS.Application.FdsChart;
using BelreVo.Platform.Application.ICS.Application.IcsChart.DrawStyle;
using BelreVo.Platform.Application.ICS.Application.Infrastructure;
using BelreVo.Platform.Application.ICS.Core;
using BelreVo.Platform.Application.ICS.General;
using BelreVo.Platform.Application.ICS.Model;
using BelreVo.Platform.Application.ICS.Model.Proxies;
using BelreVo.Platform.Application.ICS.Model.SeriesColorSettings;

namespace BelreVo.Platform.Application.ICS.Application.IcsChart
{
    /// <summary>
    /// Presents the UI binding of the IcsSeriesViewModel
    /// </summary>
    public partial class IcsSeriesViewModel : ViewModelBase, IDisposable
    {
        /// <summary>
        /// Operations are queued here and run in order, each one rechecking CanExecuteOperation
        /// when it runs, because the series or chart may have changed between enqueue and
        /// execution.
        /// </summary>
        private readonly ObservableViewModelOperationManager _pendingOperationsQueue;
        private readonly FdsChartSeriesPresenter _seriesPresenter;
        private readonly SeriesProxy _series;
        private readonly ChartProxy _chartProx;
        private readonly IcsPlotViewModel _plotParent;
        private readonly BoundProperty<SeriesEndOfLineLabelsMode> _endOfLineLabels;
        private DataProxy[] _dataProxies;
        private readonly BoundProperty<ISeriesColorSetting> _seriesColorSetting;
        /// <summary>
        /// Stays null when the series references shared data; every access through
        /// DataDimensionManager asserts CanManageDataPresenters first.
        /// </summary>
        private DataDimensionManager _dataDimensionManager;
        private readonly BoundProperty<bool> _isSeriesVisible;
        private readonly BoundProperty<int> _axisNum;
        /// <summary>
        /// Property name for HasPendingOperations.
        /// </summary>
        public const string HasPendingOperationsPropertyName = "HasPendingOperations";
        /// <summary>
        /// Gets a value indicating whether this instance has been disposed.
        /// </summary>
        /// <value>
        ///   <c>true</c> if this instance has been disposed; otherwise, <c>false</c>.
        /// </value>
        private bool IsDisposed { get; set; }

        /// <summary>
        /// Gets the DataDimensionManager.
        /// </summary>
        /// <value>
        /// The DataDimensionManager.
        /// </value>
        private DataDimensionManager DataDimensionManager
        {
            get
            {
                // A series that references shared data has no manager of its own, so reaching this
                // with shared data is a contract failure, not a null result.
                Contract.Assert(CanManageDataPresenters);
                return _dataDimensionManager;
            }
        }

        /// <summary>
        /// Gets the color setting bound to this series.
        /// </summary>
        /// <value>
        /// The series color setting.
        /// </value>
        public ISeriesColorSetting SeriesColorSetting
        {
            get { return _seriesColorSetting.Value; }
        }

        /// <summary>
        /// Gets the AxisNum value.
        /// </summary>
        /// <value>
        /// The AxisNum.
        /// </value>
        private int AxisNum
        {
            get { return _axisNum.Value; }
        }

        /// <summary>
        /// Gets or sets the type of the quick series label(End of Line Label).
        /// </summary>
        /// <value>
        /// The quick label Type.
        /// </value>
        public SeriesEndOfLineLabelsMode EndOfLineLabelsMode
        {
            get { return _endOfLineLabels.Value; }
            // Setting only asks the series to change; the getter reflects the new mode once the
            // bound property reports back, and the chart is updated from OnEndOfLineLabelsChange.
            set { _series.SetEndOfLineLabelsAsync(value.DisplayedMode); }
        }

        /// <summary>
        /// Gets a value indicating whether this instance has pending operations.
        /// </summary>
        /// <value>
        ///   <c>true</c> if this instance has pending operations; otherwise, <c>false</c>.
        /// </value>
        public bool HasPendingOperations
        {
            get { return _pendingOperationsQueue.HasOperations; }
        }

        /// <summary>
        /// Gets a value indicating whether this instance is series visible.
        /// </summary>
        /// <value>
        ///   <c>true</c> if this instance is series visible; otherwise, <c>false</c>.
        /// </value>
        public bool IsSeriesVisible
        {
            get { return _isSeriesVisible.Value; }
        }

        /// <summary>
        /// Gets the data presenters.
        /// </summary>
        public IEnumerable<FdsChartDataPresenter> DataPresenters
        {
            get { return DataDimensionManager.DataPresenters; }
        }

        /// <summary>
        /// Gets the data presenter.
        /// </summary>
        /// <param name="fdsChartObjectName">Name of the FDS chart object.</param>
        public FdsChartDataPresenter GetDataPresenter(string fdsChartObjectName)
        {
            return DataDimensionManager.GetDataPresenter(fdsChartObjectName);
        }

        /// <summary>
        /// Gets the data presenter or throw.
        /// </summary>
        /// <param name="fdsChartObjectName">Name of the FDS chart object.</param>
        public FdsChartDataPresenter GetDataPresenterOrThrow(string fdsChartObjectName)
        {
            return DataDimensionManager.GetDataPresenterOrThrow(fdsChartObjectName);
        }

        /// <summary>
        /// Gets the name.
        /// </summary>
        /// <value>
        /// The name.
        /// </value>
        public string Name
        {
            get { return _seriesPresenter.Name; }
        }

        /// <summary>
        /// Gets the coordinator.
        /// </summary>
        /// <value>
        /// The coordinator.
        /// </value>
        private ICoordinator Coordinator
        {
            get { return Services.GetServiceOrThrow<ICoordinator>(); }
        }

        /// <summary>
        /// Gets the presenter.
        /// </summary>
        /// <value>
        /// The presenter.
        /// </value>
        public FdsChartSeriesPresenter Presenter
        {
            get { return _seriesPresenter; }
        }

        /// <summary>
        /// Gets a value indicating whether this series is an enumerable based one.
        /// </summary>
        public bool IsPlotEnumerable
        {
            get { return _series.IsPlotEnumerable; }
        }

        /// <summary>
        /// Gets a value indicating whether the draw style supports any of the series coloring framework schemes.
        /// </summary>
        /// <value>
        ///   <c>true</c> if the related draw style supports the auto-classification framework; otherwise, <c>false</c>.
        /// </value>
        public bool SupportsSeriesColoringFramework
        {
            get { return _series.SupportsSeriesColoringFramework; }
        }

        /// <summary>
        /// Initializes a new instance of the <see cref="IcsSeriesViewModel"/> class.
        /// </summary>
        /// <param name="series">The series proxy object.</param>
        /// <param name="chartProx">The parent ChartProxy.</param>
        /// <param name="plotParent">The parent IcsPlotViewModel.</param>
        /// <param name="services">The service provider.</param>
        /// <param name="seriesPresenter">The ViewObject associated with this viewmodel.</param>
        public IcsSeriesViewModel(SeriesProxy series, ChartProxy chartProx, IcsPlotViewModel plotParent, IServiceProvider services, FdsChartSeriesPresenter seriesPresenter)
            : base(services)
        {
            Contract.Requires(series != null);
            Contract.Requires(chartProx != null);
            Contract.Requires(plotParent != null);
            Contract.Requires(seriesPresenter != null);

            _seriesPresenter = seriesPresenter;
            _plotParent = plotParent;
            _series = series;
            _chartProx = chartProx;
            // Must be assigned after _series, because CanManageDataPresenters reads _series.
            _dataDimensionManager = CanManageDataPresenters ? new DataDimensionManager(Services, this) : null;
            _endOfLineLabels = BindProperty<SeriesEndOfLineLabelsMode>(ICS_Series.EndOfLineLabelsModePropertyName, _series);
            _axisNum = BindProperty<int>("AxisNum", _series);
            _pendingOperationsQueue = new ObservableViewModelOperationManager(Coordinator);
            // Re-raises HasOperations changes as HasPendingOperations so bindings on this view
            // model see queue state.
            _pendingOperationsQueue.ForwardProperty(this, s => s.HasOperations, t => t.HasPendingOperations, OnPropertyChanged);

            _seriesColorSetting = BindProperty<ISeriesColorSetting>("ColorSetting", series);
            _isSeriesVisible = BindProperty<bool>("IsSeriesVisible", series, "IsSeriesVisible");

            // Weak binding, so the series proxy does not keep this view model alive through the
            // label subscription.
            _series.WeakBind(this, src => src.Label, OnSeriesProxyLabelChanged, true);

            // Handlers are attached before the initialization continuations below, so changes
            // arriving while they run are not missed.
            ManageEvents(connect: true);

            // Each continuation runs on the UI thread and only if its task completed successfully;
            // a faulted or cancelled initialization leaves the chart unchanged.
            Coordinator.ContinueOnUI(_series.EnsureInitializedAsync(), OnSeriesProxyInitialized, TaskContinuationOptions.OnlyOnRanToCompletion);
            Services.GetService<ICoordinator>().ContinueOnUI(_endOfLineLabels.EnsureInitializedAsync(), () =>
                                                                                {
                                                                                    // Axis info must be refreshed before the label mode
                                                                                    // is pushed to the chart, since SetQuickLabel uses
                                                                                    // the mode's axis placement.
                                                                                    RefreshTrueAxis();
                                                                                    Services.GetService<IChartWrapper>().SetQuickLabel(Name, EndOfLineLabelsMode);
                                                                                }, TaskContinuationOptions.OnlyOnRanToCompletion);
            //set series visibility even if an initial value is populate from the server
            Coordinator.ContinueOnUI(_isSeriesVisible.EnsureInitializedAsync(), () => OnIsSeriesVisibleChanged(this, new ValueChangedEventArgs<bool>(false, IsSeriesVisible)), TaskContinuationOptions.OnlyOnRanToCompletion);
        }

        /// <summary>
        /// Called when [is series visible changed].
        /// </summary>
        /// <param name="sender">The sender.</param>
        /// <param name="valueChangedEventArgs">The <see cref="ValueChangedEventArgs{Boolean}"/> instance containing the event data.</param>
        private void OnIsSeriesVisibleChanged(object sender, ValueChangedEventArgs<bool> valueChangedEventArgs)
        {
            // Also called once after initialization with the initial value, so the presenter
            // matches even when no change event fires.
            _seriesPresenter.SetSeriesVisibility(valueChangedEventArgs.NewValue);
        }

        /// <summary>
        /// Once the series proxy holds the model's series, the chart's data attributes are brought
        /// in line with it.
        /// </summary>
        private void OnSeriesProxyInitialized()
        {
            ReconcileDataAttributesAsync();
        }

        private void OnSeriesProxyLabelChanged(string label)
        {
            _seriesPresenter.Label = label;
        }

        /// <summary>
        /// Subscribes or unsubscribes events.
        /// </summary>
        /// <param name="connect">if set to <c>true</c> [connect].</param>
        private void ManageEvents(bool connect)
        {
            if (connect)
            {
                _isSeriesVisible.ValueChanged += OnIsSeriesVisibleChanged;
                _endOfLineLabels.ValueChanged += OnEndOfLineLabelsChange;
                _axisNum.ValueChanged += OnAxisNumChange;
                _series.DrawStyleChangeCompleted += OnDrawStyleChangeCompleted;
                _series.ReconcileDataAttributesRequested += OnReconcileDataAttributesRequested;
                _series.DataPointsChanged += OnDataPointsChanged;
            }
            else
            {
                _isSeriesVisible.ValueChanged -= OnIsSeriesVisibleChanged;
                _endOfLineLabels.ValueChanged -= OnEndOfLineLabelsChange;
                _axisNum.ValueChanged -= OnAxisNumChange;
                _series.DrawStyleChangeCompleted -= OnDrawStyleChangeCompleted;
                _series.ReconcileDataAttributesRequested -= OnReconcileDataAttributesRequested;
                _series.DataPointsChanged -= OnDataPointsChanged;
            }
        }

        /// <summary>
        /// Gets a value indicating whether this instance can manage its data presenters or not.
        /// </summary>
        public bool CanManageDataPresenters
        {
            get
            {
                // A series referencing shared data leaves presenter management to another owner,
                // so it has no DataDimensionManager of its own.
                return !_series.IsReferencingSharedData;
            }
        }

        /// <summary>
        /// Handles the ReconcileDataAttributesRequested event of the series.
        /// </summary>
        /// <param name="sender">The source of the event.</param>
        /// <param name="args">The event args.</param>
        private void OnReconcileDataAttributesRequested(object sender, EventArgs args)
        {
            Contract.Requires(!IsDisposed);
            // The returned task is not awaited; failures surface on that task only.
            ReconcileDataAttributesAsync();
        }

        /// <summary>
        /// Reconciles the data attributes asynchronously.
        /// </summary>
        private Task ReconcileDataAttributesAsync()
        {
            var presenterAttributes = new Dictionary<string, IDictionary<string, string>>();
            foreach (FdsChartDataPresenter dataPresenter in DataPresenters)
            {
                // Add throws if two presenters share a name, so presenter names must be unique
                // within a series.
                presenterAttributes.Add(dataPresenter.Name, dataPresenter.UserAttributes);
            }

            return _series.ReconcileDataAttributesAsync(presenterAttributes);
        }

        /// <summary>
        /// Handles the DrawStyleChangeCompleted event of the _series control.
        /// </summary>
        /// <param name="sender">The source of the event.</param>
        /// <param name="args">The <see cref="DrawStyleChangedEventArgs"/> instance containing the event data.</param>
        private void OnDrawStyleChangeCompleted(object sender, DrawStyleChangedEventArgs args)
        {
            Contract.Requires(!IsDisposed);
            ApplyDrawSyleAsync(args);
        }

        /// <summary>
        /// Handles the DataPointsChanged event of the _series control.
        /// </summary>
        /// <param name="sender">The source of the event.</param>
        /// <param name="args">The <see cref="SeriesDataPointsChangedEventArgs"/> instance containing the event data.</param>
        private void OnDataPointsChanged(object sender, SeriesDataPointsChangedEventArgs args)
        {
            Contract.Requires(!IsDisposed);
            ApplyDataPointsAsync(args);
        }

        /// <summary>
        /// Applies the data points asynchronously.
        /// </summary>
        /// <param name="args">The <see cref="SeriesDataPointsChangedEventArgs"/> instance containing the event data.</param>
        private Task ApplyDataPointsAsync(SeriesDataPointsChangedEventArgs args)
        {
            Contract.Requires(args != null);

            return _pendingOperationsQueue.EnqueueOperation(() =>
                            {
                                if (!CanExecuteOperation())
                                {
                                    return;
                                }

                                // Uses the field directly; CanExecuteOperation does not check
                                // CanManageDataPresenters, so this assumes a series that owns its
                                // data.
                                _dataDimensionManager.ApplyDataValues(args);
                            });
        }

        /// <summary>
        /// Applies the draw style asyncronously.
        /// </summary>
        /// <param name="args">The <see cref="DrawStyleChangedEventArgs"/> instance containing the event data.</param>
        private Task ApplyDrawSyleAsync(DrawStyleChangedEventArgs args)
        {
            return _pendingOperationsQueue.EnqueueOperation(() =>
                        {
                            if (!CanExecuteOperation())
                            {
                                return;
                            }

                            // Draw style changes arriving before data proxies exist are dropped,
                            // not deferred.
                            if (_dataProxies == null)
                            {
                                return;
                            }

                            ApplyDrawSyle(_dataProxies, args);
                        });
        }

        /// <summary>
        /// Applies the draw style.
        /// </summary>
        /// <param name="dataProxies">The data proxies.</param>
        /// <param name="args">The <see cref="DrawStyleChangedEventArgs"/> instance containing the event data.</param>
        private void ApplyDrawSyle(IEnumerable<DataProxy> dataProxies, DrawStyleChangedEventArgs args)
        {
            Contract.Requires(!IsDisposed);
            var parameters = DataDimensionManagerApplyDrawStyleParameters.Create(dataProxies, args, DataDimensionManager.ActiveDrawStyle);
            // The draw style is applied before treat-as-index mode, so the mode acts on the new
            // style.
            DataDimensionManager.ApplyDrawStyle(parameters);
            DataDimensionManager.ApplyIsTreatAsIndexMode(args.IsTreatAsIndex);
        }

        /// <summary>
        /// Called when [axis num change].
        /// </summary>
        /// <param name="sender">The sender.</param>
        /// <param name="args">The <see cref="ValueChangedEventArgs{Int32}"/> instance containing the event data.</param>
        private void OnAxisNumChange(object sender, ValueChangedEventArgs<int> args)
        {
            // A new axis can move the label to the other side, so labels are reapplied, which also
            // refreshes the axis info.
            SetEndOfLineLabels(EndOfLineLabelsMode);
            _plotParent.ApplyAxisCrosshairsLabelState(_plotParent.AxisCrosshairLabelsEnabled);
        }

        /// <summary>
        /// Called when [type change] which is the quicklabel type.
        /// </summary>
        /// <param name="sender">The sender.</param>
        /// <param name="args">The <see cref="ValueChangedEventArgs{SeriesEndOfLineLabelsMode}"/> instance containing the event data.</param>
        private void OnEndOfLineLabelsChange(object sender, ValueChangedEventArgs<SeriesEndOfLineLabelsMode> args)
        {

            SetEndOfLineLabels(args.NewValue);
        }

        /// <summary>
        /// Refreshes the TrueAxis.
        /// </summary>
        private void RefreshTrueAxis()
        {
            // Empty object name queries a chart-level attribute; "1" means the Y axis sits on the
            // right.
            bool axisIsOnRight = Services.GetService<IChartWrapper>().GetAttribute<string>("", GetFlags.GET_NO_FLAGS, "YAxisPosition") == "1";
            string axisIsOnString = Services.GetService<IChartWrapper>().GetAttribute<string>(Name, GetFlags.GET_NO_FLAGS, "OnYAxis");
            if (string.IsNullOrEmpty(axisIsOnString))
            {
                // No label axis info is set in this case, so the previous placement stays.
                return;       // Series not attached to a valid Axis
            }

            int axisIsOn;
            // The first character of the attribute is skipped and the rest read as the axis
            // number, e.g. "Y2" gives 2; unparsable text gives 0.
            if (!Int32.TryParse(axisIsOnString.Substring(1), out axisIsOn))
            {
                axisIsOn = 0;   // default to axis[1]
            }
            EndOfLineLabelsMode.SetAxisInfo(axisIsOn, axisIsOnRight);
        }

        /// <summary>
        /// Sets the QuickLabel.
        /// </summary>
        /// <param name="type">The type.</param>
        private void SetEndOfLineLabels(SeriesEndOfLineLabelsMode type)
        {
            RefreshTrueAxis();
            // The checkpoint captures the chart changes made by SetQuickLabel so the chart proxy
            // can be updated from them afterwards.
            var checkpoint = Services.GetService<IChartWrapper>().BeginGetCheckpoint();
            Services.GetService<IChartWrapper>().SetQuickLabel(Name, type);
            Services.GetService<IChartWrapper>().EndGetCheckpoint(checkpoint);

            var checkpointdata = new ChartStateCheckpointParser(checkpoint.CheckpointXML);
            // Not awaited; the local chart is refreshed right away without waiting for the proxy
            // update.
            _chartProx.ApplyChangesFromCheckPointAsync(checkpointdata, false);
            Services.GetServiceOrThrow<IChartWrapper>().Refresh();
        }

        /// <summary>
        /// Performs application-defined tasks associated with freeing, releasing, or resetting unmanaged resources.
        /// </summary>
        public void Dispose()
        {
            Dispose(isDisposing: true);
            GC.SuppressFinalize(this);
        }

        /// <summary>
        /// Releases unmanaged and - optionally - managed resources.
        /// </summary>
        /// <param name="isDisposing">
        /// <c>true</c> to release both managed and unmanaged resources; <c>false</c> to release only unmanaged resources.
        /// </param>
        protected virtual void Dispose(bool isDisposing)
        {
            // Repeat calls are ignored, so Dispose may be called more than once.
            if (IsDisposed)
            {
                return;
            }

            if (isDisposing)
            {
                // Events are unhooked first so no new operations are queued while presenters are
                // being disconnected.
                ManageEvents(false);
                if (CanManageDataPresenters)
                {
                    foreach (FdsChartDataPresenter dataPresenter in DataPresenters)
                    {
                        dataPresenter.DisconnectFromView();
                    }
                }
            }

            IsDisposed = true;
        }

        /// <summary>
        /// Determines whether this instance can execute operation.
        /// </summary>
        private bool CanExecuteOperation()
        {
            if (IsDisposed)
            {
                return false;
            }

            if (!_seriesPresenter.IsConnectedToView)
            {
                return false;
            }

            // The chart availability flag is passed so the chart id can be compared with this
            // proxy's channel; a mismatch means the chart now belongs to a different channel and
            // the queued operation is skipped.
            var chartId = Services.GetServiceOrThrow<IChartWrapper>().GetAttribute<int>("", GetFlags.GET_CHECK_CHART_AVAILABILITY, "ICS_CHART_ID");

            if (chartId != _chartProx.ChartChannelId)
            {
                return false;
            }

            return true;
        }
    }
}
