/*
 * Wraps a plot proxy and its chart proxy as a view model, binding plot-level and chart-level
 * properties and pushing them into the chart as attributes on the plot and on its x axis. The plot
 * proxy's series become series view models, and their collection is watched so that removed items
 * are disposed and the axis crosshair labels are re-anchored. The start date, end date, intraday,
 * tick mode and alternating background properties all feed one recompute, SetDateAttributes, which
 * sets axis thresholds, the alternating background and the date-range axis attributes. The first
 * application of several settings waits, through ICoordinator.ContinueOnUI, until the property or
 * proxy it reads is initialized. The empty-plot message comes from a per-state override or,
 * failing that, from the parent chart.
 */
using System;
using System.Collections.Generic;
using System.Collections.Specialized;
using System.Diagnostics.Contracts;
using System.Linq;
using System.Threading.Tasks;
using BelreVo.Interop.WelleDorUnicode;
using BelreVo.Platform.Application.ICS.Application.FdsChart;
using BelreVo.Platform.Application.ICS.Application.Services;
using BelreVo.Platform.Application.ICS.Core;
using BelreVo.Platform.Application.ICS.Extensions.DateTimeExtensions;
using BelreVo.Platform.Application.ICS.General;
using BelreVo.Platform.Application.ICS.Model;
using BelreVo.Platform.Application.ICS.Model.Proxies;
using BelreVo.Platform.Application.ICS.Model.Services;
using BelreVo.Platform.Application.ICS.Utilities;
using log4net;

namespace BelreVo.Platform.Application.ICS.Application.IcsChart
{
    /// <summary>
    /// IcsPlotViewModel provides bindable properties/methods to expose data/functionality that
    /// are common for the Fds Chart Plot object, and the Series Collection attached to it.
    /// </summary>
    public class IcsPlotViewModel : FdsChartObjectViewModel
    {
        private static readonly ILog Log = LogManager.GetLogger(typeof(IcsPlotViewModel));
        /// <summary>
        /// _plotProx supplies the plot name, the series and the plot-level bound properties;
        /// _chartProx supplies the chart-wide date range and alternating background shared with the
        /// series view models.
        /// </summary>
        protected readonly PlotProxy _plotProx;
        protected readonly ChartProxy _chartProx;
        protected readonly IcsChartViewModel _chartParent;

        /// <summary>
        /// The same name is used to create the flag and to register its computed value over the
        /// series, which ties the plot's flag to each series' HasPendingOperations.
        /// </summary>
        public const string HasPendingOperationsPropertyName = "HasPendingOperations";
        /// <summary>
        /// Starts false and is recomputed from the series collection, so it is true while any
        /// series view model reports pending operations.
        /// </summary>
        protected readonly ObservableProperty<bool> _hasPendingOperations;
        /// <summary>
        /// Holds one view model per series proxy in the plot proxy's series collection, each built
        /// by TransformSeriesProxyIntoViewModel.
        /// </summary>
        private readonly TransformedCollectionProperty<SeriesProxy, IcsSeriesViewModel> _series;

        private readonly BoundProperty<bool> _axisCrosshairLabelsEnabled;
        private readonly BoundProperty<bool> _isHidden;
        private readonly BoundProperty<bool> _isTickMode;
        private readonly BoundProperty<bool> _isIntraday;
        private readonly BoundProperty<ContextRelativeDate> _startDate;
        private readonly BoundProperty<ContextRelativeDate> _endDate;
        private readonly BoundProperty<AlternatingBackgroundData> _alternatingBackground;
        private readonly BoundProperty<PlotTitleColors> _titleColors;

        //Collection of messages whhich need to be overridden for a specific state. This is a design workaround for listing charts 
        //which only apply to Tearsheet.
        private readonly Dictionary<PlotState, string> _overridenMessages = new Dictionary<PlotState, string>();

        #region Properties

        /// <summary>
        /// Set only at the end of Dispose; the series transform checks it so that view models
        /// created after disposal are disposed at once.
        /// </summary>
        private bool IsDisposed { get; set; }

        public bool HasPendingOperations
        {
            get { return _hasPendingOperations.Value; }
            private set { _hasPendingOperations.Value = value; }
        }

        internal IcsChartViewModel ChartParent => _chartParent;

        public IEnumerable<IcsSeriesViewModel> Series => _series.Value;

        public bool AxisCrosshairLabelsEnabled => _axisCrosshairLabelsEnabled.Value;

        /// <summary>
        /// Every x-axis attribute in this class targets this name; a plot named P1 gives
        /// FC_P1_X_AXIS.
        /// </summary>
        public string XAxisName => $"FC_{Name}_X_AXIS";

        private bool IsHidden => _isHidden.Value;

        public bool IsTickMode => _isTickMode.Value;

        private bool IsIntraday => _isIntraday.Value;

        private ContextRelativeDate StartDate => _startDate.Value;

        private ContextRelativeDate EndDate => _endDate.Value;

        private AlternatingBackgroundData AlternatingBackground => _alternatingBackground.Value;

        public PlotTitleColors TitleColors => _titleColors.Value;

        private PlotState _plotState;

        /// <summary>
        /// Each assignment recomputes the empty message, even when the state does not change; the
        /// constructor assigns it from the parent chart, so a message is set during construction.
        /// </summary>
        public PlotState PlotState
        {
            get { return _plotState; }
            set
            {
                _plotState = value;
                UpdateEmptyMessage();
            }
        }

        /// <summary>
        /// Method to override the Empty Plot Message for a particular plot state
        /// </summary>
        public void AddOverrideEmptyMessage(PlotState ps, string overrideEmptyMessage)
        {
            // The indexer replaces an existing override for the same state instead of throwing on
            // a duplicate key.
            _overridenMessages[ps] = overrideEmptyMessage;
            UpdateEmptyMessage();
        }

        /// <summary>
        /// Method to override the Empty Plot Message for a particular plot state
        /// </summary>
        public void RemoveOverrideEmptyMessage(PlotState ps)
        {
            // Removing a state that has no override is a no-op, but the message is still
            // refreshed.
            _overridenMessages.Remove(ps);
            UpdateEmptyMessage();
        }

        /// <summary>
        /// Updates the Empty Plot Message according to the given plot state
        /// </summary>
        public void UpdateEmptyMessage()
        {
            // The lookup uses the current PlotState, so an override shows only while the plot is
            // in that state; other states fall back to the parent chart's CurrentEmptyPlotMessage.
            string emptyMessage;

            //There are cases when we need to overrride the empty message depending on plot state
            if (!_overridenMessages.TryGetValue(PlotState, out emptyMessage))
            {
                //If not, we decide the message using the principles of precedence among various plot state
                emptyMessage = _chartParent.CurrentEmptyPlotMessage();
            }

            SetEmptyMessage(emptyMessage);
        }

        #endregion


        #region IcsIsVisible

        public bool IsVisible
        {
            // Visibility is stored as the user attribute Visible on the plot object;
            // OnDisabledChange drives it from IsHidden.
            get { return GetObjectAttribute<bool>("Visible"); }
            set
            {
                SetObjectAttribute(new Attribute<bool>(AttributeType.User, "Visible", value));
            }
        }

        #endregion

        #region IcsEmptyMessage
        /// <summary>
        /// Sets the message to display when there is no data to display.
        /// </summary>
        /// <param name="message">Message to display when there is no data available.</param>
        private void SetEmptyMessage(string message)
        {
            // Written as a user attribute under FdsChartConstants.EmptyPlotMessage on this plot
            // object.
            Attribute<string> emptyMessageAttr = new Attribute<string>(
                AttributeType.User,
                FdsChartConstants.EmptyPlotMessage,
                message
                );

            SetObjectAttribute(emptyMessageAttr);
        }

        #endregion

        #region IcsPlotViewModel Initialization

        //NOTE: I want to make it clear that specific plots should be created using derived classes for those plot types
        //      such that they can share underlying data
        //NOTE: Do not call this constructor with a null chartParentVM
        public IcsPlotViewModel(PlotProxy plot, ChartProxy chartProx, IcsChartViewModel chartParentVM, IServiceProvider services)
            : base(services, plot.PlotName)
        {
            // The base constructor has already read plot.PlotName by the time these checks run.
            if (plot == null) { throw new ArgumentNullException("plot"); }
            if (chartProx == null) { throw new ArgumentNullException("chartProx"); }
            if (chartParentVM == null) { throw new ArgumentNullException("chartParentVM"); }

            _chartParent = chartParentVM;
            _plotProx = plot;
            _chartProx = chartProx;

            _hasPendingOperations = CreateProperty(HasPendingOperationsPropertyName, initialValue: false);
            // The collection follows the plot proxy's SeriesPropertyName collection and transforms
            // each proxy as it arrives.
            _series = TransformCollection<SeriesProxy, IcsSeriesViewModel>(
                PlotProxy.SeriesPropertyName, plot,
                TransformSeriesProxyIntoViewModel);

            // The start date, end date and alternating background bind to the chart proxy, so they
            // are chart-wide; the hidden, intraday and tick mode flags below bind to this plot.
            _startDate = BindProperty<ContextRelativeDate>("StartDate", chartProx);
            _endDate = BindProperty<ContextRelativeDate>("EndDate", chartProx);
            _alternatingBackground = BindProperty<AlternatingBackgroundData>("AlternatingBackground", chartProx);

            _isHidden = BindProperty<bool>("IsHidden", plot);
            _isIntraday = BindProperty<bool>("IsIntraday", plot, "IsIntradayMode");
            _isTickMode = BindProperty<bool>("IsTickMode", plot);

            // The first date attributes are applied on the UI thread only after the chart proxy
            // has finished initializing.
            Services.GetServiceOrThrow<ICoordinator>()
                .ContinueOnUI(_chartProx.EnsureInitializedAsync(), SetDateAttributes);

            // Any of these five changes reruns the whole SetDateAttributes recompute instead of
            // patching a single attribute.
            _isIntraday.ValueChanged += (_, __) => SetDateAttributes();
            _alternatingBackground.ValueChanged += (_, __) => SetDateAttributes();
            _startDate.ValueChanged += (_, __) => SetDateAttributes();
            _endDate.ValueChanged += (_, __) => SetDateAttributes();
            _isTickMode.ValueChanged += (_, __) => SetDateAttributes();

            // Computed with Any over the series, so an empty collection yields false.
            _hasPendingOperations.RegisterComputedItemProperty(_series,
                HasPendingOperationsPropertyName, seriesCollection =>
                seriesCollection.Any(series => series.HasPendingOperations));

            // PlotState of the view model. This is initialized with the current plot state of the chart
            PlotState = _chartParent.PlotState;

            // The handler is subscribed before initialization completes, so later changes go
            // through OnAxisCrosshairsLabelEnabledChanged.
            _axisCrosshairLabelsEnabled = BindProperty<bool>(
                PlotProxy.AxisCrosshairLabelsEnabledPropertyName,
                _plotProx);
            _axisCrosshairLabelsEnabled.ValueChanged +=
                OnAxisCrosshairsLabelEnabledChanged;
            _series.CollectionChanged += OnSeriesCollectionChanged;
            var axisCrosshairLabelsInitializeTask =
                _axisCrosshairLabelsEnabled.EnsureInitializedAsync();
            // After initialization, labels are applied only if both the plot's flag and the
            // parent's crosshair are on; otherwise false is passed and labels are turned off.
            Services.GetServiceOrThrow<ICoordinator>()
                .ContinueOnUI(
                    axisCrosshairLabelsInitializeTask,
                    () => ApplyAxisCrosshairsLabelStateImpl(
                        AxisCrosshairLabelsEnabled &&
                        _chartParent.IsCrosshairActivated));

            _titleColors = BindProperty<PlotTitleColors>("TitleColors", _plotProx);
            // Title colors are first applied once their bound value is initialized, and again on
            // each change.
            Services.GetServiceOrThrow<ICoordinator>().ContinueOnUI(_titleColors.EnsureInitializedAsync(), OnTitleColorsChange);
            _titleColors.ValueChanged += (_, __) => OnTitleColorsChange();

            _isHidden.ValueChanged += (_, __) => OnDisabledChange();

            // Set once at construction on the x axis, through the IChartWrapper service.
            Services.GetServiceOrThrow<IChartWrapper>().SetAttribute(XAxisName, SetFlags.ArrayItem, FdsChartConstants.ZoomSliderStickyMode, 2);

            // Initial visibility is applied only after the hidden flag has initialized, so it
            // reflects the loaded value rather than the default.
            Services.GetServiceOrThrow<ICoordinator>().ContinueOnUI(_isHidden.EnsureInitializedAsync(), this.OnDisabledChange);
        }

        #endregion

        /// <summary>
        /// Visible is always the inverse of IsHidden.
        /// </summary>
        private void OnDisabledChange()
        {
            IsVisible = !IsHidden;
        }


        #region SeriesProxy to SeriesViewModel conversion.

        /// <summary>
        /// Transforms provided series proxy into view model. If IcsPlotViewModel instance is already published Fds Chart,
        /// we also publish provided system idenitfier to Fds Chart.
        /// </summary>
        /// <param name="seriesProxy">Existing series proxy.</param>
        private IcsSeriesViewModel TransformSeriesProxyIntoViewModel(SeriesProxy seriesProxy)
        {
            Contract.Requires(seriesProxy != null);
            // The presenter is keyed by the series name, and the new view model receives this plot
            // as its parent.
            FdsChartSeriesPresenter SeriesViewPresenter = new FdsChartSeriesPresenter(Services, seriesProxy.Name);
            IcsSeriesViewModel newVm = new IcsSeriesViewModel(seriesProxy, _chartProx, this, Services, SeriesViewPresenter);
            // Transforms can still run after this plot is disposed; the new view model is disposed
            // but still returned, so the collection receives an item.
            if (IsDisposed)
            {
                // We want to ensure that the series view model isnt leaked in case Plot View Model is itself disposed.

                newVm.Dispose();
            }

            return newVm;
        }

        #endregion


        #region IcsPlotViewModel daties.

        /// <summary>
        /// Tick mode ignores the span. Attributes in AllAttributes but absent from the chosen set
        /// are reset, so settings from a previous span do not linger: if the last call set
        /// attribute A and the new set lacks A, A is reset.
        /// </summary>
        private void ApplyDateRangeXAxisAttributes(TimeSpan dateSpan)
        {
            IDictionary<string, string> attrSetValues = IsTickMode
                ? DateRangeXAxisAttributes.Default.GetAttributesForTickMode()
                : DateRangeXAxisAttributes.Default.GetAttributesForSpan(dateSpan);
            var attrsToReset = DateRangeXAxisAttributes.Default.AllAttributes.Except(attrSetValues.Keys);
            FdsChartWrapper.SetAttributes(XAxisName, SetFlags.ArrayItem | SetFlags.UserAttribute, attrSetValues);
            FdsChartWrapper.ResetAttributes(XAxisName, attrsToReset);
        }

        /// <summary>
        /// None turns the background off. Auto uses factor 0.04 and resets the custom color, while
        /// Custom sets the custom color and resets the factor, so neither mode keeps the other's
        /// attribute. Unknown enum values throw.
        /// </summary>
        private void ApplyAlternatingDaysSetting(AlternatingBackgroundMode effectiveMode)
        {
            switch (effectiveMode)
            {
                case AlternatingBackgroundMode.None:
                {
                    FdsChartWrapper.SetAttribute(XAxisName, SetFlags.ArrayItem, FdsChartConstants.AlternatingBackground, false);
                    break;
                }
                case AlternatingBackgroundMode.Auto:
                {
                    FdsChartWrapper.SetAttribute(XAxisName, SetFlags.ArrayItem, FdsChartConstants.AlternatingBackground, true);
                    FdsChartWrapper.SetAttribute(XAxisName, SetFlags.ArrayItem, FdsChartConstants.IntradayScaleMajorUnitBGStyle, 0);
                    FdsChartWrapper.SetAttribute(XAxisName, SetFlags.ArrayItem, FdsChartConstants.AlternatingBackgroundFactor, 0.04d);
                    FdsChartWrapper.ResetAttribute(XAxisName, FdsChartConstants.IntradayScaleMajorUnitBGColor);
                    break;
                }
                case AlternatingBackgroundMode.Custom:
                {
                    FdsChartWrapper.SetAttribute(XAxisName, SetFlags.ArrayItem, FdsChartConstants.AlternatingBackground, true);
                    FdsChartWrapper.SetAttribute(XAxisName, SetFlags.ArrayItem, FdsChartConstants.IntradayScaleMajorUnitBGStyle, 0);
                    FdsChartWrapper.SetAttribute(XAxisName, SetFlags.ArrayItem, FdsChartConstants.IntradayScaleMajorUnitBGColor, AlternatingBackground.CustomColor.ColorToFdsChartAttributeValue());
                    FdsChartWrapper.ResetAttribute(XAxisName, FdsChartConstants.AlternatingBackgroundFactor);
                    break;
                }
                default:
                {
                    throw new ArgumentOutOfRangeException();
                }
            }
        }

        private void SetDateAttributes()
        {
            // Stays null unless dates are resolved below; later dereferences of info happen only
            // on branches that imply resolution.
            ResolvedPeriodInfo info = null;
            TimeZoneInfo timeZone = Services.GetServiceOrThrow<IHostSettingsService>().TimeZone;
            IChartWrapper localChart = Services.GetServiceOrThrow<IChartWrapper>();

            // Only need to resolve dates if one of the relative date settings is set to a user defined time or the intraday setting is set to true,
            if (StartDate.IsFixedTime
                || EndDate.IsFixedTime
                || IsIntraday)
            {
                // Resolves the relative start and end into absolute times and a date range in the
                // host time zone.
                IDateResolutionService dateSvc = Services.GetServiceOrThrow<IDateResolutionService>();
                TimeZoneInfo tzInfo = Services.GetServiceOrThrow<IHostSettingsService>().TimeZone;
                info = dateSvc.ResolvePeriodInfo(StartDate, EndDate, tzInfo);
            }

            var effectiveMode = this.AlternatingBackground.Mode;
            // Short-circuit keeps info untouched when not intraday; when intraday, info was
            // resolved above. The configured mode is used only for an intraday range crossing a
            // day boundary. For example, a non-intraday plot set to Custom still gets Auto.
            if (!IsIntraday || !info.DateRange.CrossesDayBoundary)
            {
                effectiveMode = AlternatingBackgroundMode.Auto;
            }

            ApplyAlternatingDaysSetting(effectiveMode);

            localChart.ResetAttribute(XAxisName, FdsChartConstants.ThreshMax);

            // A fixed start implies info was resolved. The start is converted to the chart's
            // Julian decimal in the host time zone and becomes the minimum threshold; otherwise
            // the threshold is reset.
            if (StartDate.IsFixedTime)
            {
                double fdsChartTime = info.AbsoluteStartDateTime.ToAlvatecChartJulianDecimal(timeZone);
                localChart.SetAttribute(XAxisName, SetFlags.ArrayItem, FdsChartConstants.ThreshMin, fdsChartTime);
            }
            else
            {
                localChart.ResetAttribute(XAxisName, FdsChartConstants.ThreshMin);
            }

            // Same rule for the end: a fixed end sets the maximum threshold, otherwise it is
            // reset.
            if (EndDate.IsFixedTime)
            {
                double fdsChartTime = info.AbsoluteEndDateTime.ToAlvatecChartJulianDecimal(timeZone);
                localChart.SetAttribute(XAxisName, SetFlags.ArrayItem, FdsChartConstants.ThreshMax, fdsChartTime);
            }
            else
            {
                localChart.ResetAttribute(XAxisName, FdsChartConstants.ThreshMax);
            }

            //Set the x-axis attributes to let FDS chart take care of x-axis
            if (_chartProx.ChartTypeBehaviorKey.Equals("Price", StringComparison.OrdinalIgnoreCase))
            {
                if (!IsIntraday)
                {
                    // Without intraday there is no resolved range, so TimeSpan.MaxValue stands for
                    // the widest span.
                    ApplyDateRangeXAxisAttributes(dateSpan: TimeSpan.MaxValue);
                }
                else
                {
                    // info is non-null here because IsIntraday forced resolution.
                    ApplyDateRangeXAxisAttributes(info.DateRange.TimeSpan);
                }
            }
        }

        #endregion


        #region Axis crosshairs label event handling.

        //Handle the view model axis crosshairs label property change event
        private void OnAxisCrosshairsLabelEnabledChanged(object sender, ValueChangedEventArgs<bool> args)
        {
            // Flag changes reach the chart only while the parent's crosshair is active; otherwise
            // they wait for ApplyAxisCrosshairsLabelState.
            if (_chartParent.IsCrosshairActivated)
            {
                ApplyAxisCrosshairsLabelStateImpl(args.NewValue);
            }
        }

        //Handle the series collection changed events.
        private void OnSeriesCollectionChanged(object sender, NotifyCollectionChangedEventArgs args)
        {
            // OldItems is null for pure additions, hence the empty fallback; removed or replaced
            // series view models are disposed here because this plot owns them.
            foreach (var oldSeriesVm in args.OldItems == null
                ? Enumerable.Empty<IcsSeriesViewModel>()
                : args.OldItems.Cast<IcsSeriesViewModel>())
            {
                oldSeriesVm.Dispose();
            }

            // Re-anchors labels when the series set changes: they go onto the first series if any
            // remain, and are turned off when the collection is empty.
            if (_chartParent.IsCrosshairActivated && AxisCrosshairLabelsEnabled)
            {
                this.ApplyAxisCrosshairsLabelStateImpl(_series.Count > 0);
            }
        }

        /// <summary>
        ///  Applies axis crosshairs label on the first available series instance.
        /// </summary>
        /// <param name="axisCrosshairsEnabled">If true we attempt to enable axis crosshair display, otherwise we try to disable.</param>
        private void ApplyAxisCrosshairsLabelStateImpl(bool axisCrosshairsEnabled)
        {
            // Disabling passes an empty series name and false for this plot.
            if (!axisCrosshairsEnabled)
            {
                _chartParent.FdsChartViewModel.SetOnAxisCrosshairLabelsOn(_plotProx.PlotName, string.Empty, false);
                return;
            }

            // Labels attach to the first series; when enabled with no series, nothing is sent.
            if (_series.Count > 0)
            {
                var firstSeriesVm = _series.First();
                // Passes IsCrosshairActivated as the on flag, so an enable request still sends off
                // while the parent's crosshair is inactive.
                _chartParent.FdsChartViewModel.SetOnAxisCrosshairLabelsOn(_plotProx.PlotName, firstSeriesVm.Name,
                    _chartParent.IsCrosshairActivated);
            }
        }

        /// <summary>
        /// Public entry, gated on the plot's own flag; plots that have labels disabled ignore it.
        /// </summary>
        public void ApplyAxisCrosshairsLabelState(bool axisCrosshairsEnabled)
        {
            if (AxisCrosshairLabelsEnabled)
            {
                this.ApplyAxisCrosshairsLabelStateImpl(axisCrosshairsEnabled);
            }
        }

        #endregion


        #region plot mousewheel zoom setter method

        ///<summary>
        ///sets/gets Plot's mousewheel zoom state.
        ///</summary>
        /// <param name="enableMouseWheelZoom">If true we enable mousewheel zoom.</param>
        public void SetMouseWheelZoomFeature(bool enableMouseWheelZoom)
        {
            // The attribute takes the string constants True or False, set with the Static flag on
            // the x axis.
            string zoomScrollValue = enableMouseWheelZoom ? FdsChartConstants.True : FdsChartConstants.False;
            FdsChartWrapper.SetAttribute(XAxisName, SetFlags.Static, FdsChartConstants.ZoomMouseScroll, zoomScrollValue);
        }

        #endregion

        #region TitleColor

        /// <summary>
        /// For each plot label location, the color attribute name is the location's
        /// FdsAttributeName followed by FontColor. Unknown option types throw and skip the
        /// remaining locations.
        /// </summary>
        private void OnTitleColorsChange()
        {
            var fdsChart = Services.GetServiceOrThrow<IChartWrapper>();
            foreach (LabelLocation ll in PlotTitleColors.PlotLabelLocations)
            {
                TitleColorOption option = TitleColors.GetTitleColor(ll);

                string titleColorAttributeName = $"{ll.GetAttribute<FdsAttribute>().FdsAttributeName}FontColor";

                switch (option.OptionType)
                {
                    case TitleColorOptions.Styleset:
                    {
                        // Each Styleset location makes its own asynchronous fetch. The result is
                        // applied later on the UI thread, setting the attribute from the styleset
                        // or resetting it when absent.
                        Task<IList<string>> plotStylsetAttributes = _plotProx.GetPlotStylsetAttributesAsync();
                        Services.GetServiceOrThrow<ICoordinator>().ContinueOnUI(plotStylsetAttributes, attrs =>
                        {
                            var atters = Attributes.GetAttrsAsDictionary(attrs);
                            if (atters.ContainsKey(titleColorAttributeName))
                            {
                                fdsChart.SetAttribute(Name, SetFlags.Static, titleColorAttributeName, atters[titleColorAttributeName]);
                            }
                            else
                            {
                                fdsChart.ResetAttribute(Name, titleColorAttributeName);
                            }
                        });
                        break;
                    }
                    case TitleColorOptions.Series:
                    {
                        var followSeriesColor = (FollowSeriesColor)option;
                        // Reads SeriesColorN from the chart with an empty object name, where N is
                        // the followed series number, and copies it to the title.
                        string seriesColor = fdsChart.GetAttribute<string>("", GetFlags.GET_NO_FLAGS, $"SeriesColor{followSeriesColor.SeriesNumberToFollow}");
                        fdsChart.SetAttribute(Name, SetFlags.ArrayItem, titleColorAttributeName, seriesColor);
                        break;
                    }
                    case TitleColorOptions.SpecificColor:
                    {
                        var specificColor = (SpecificColor)option;
                        fdsChart.SetAttribute(Name, SetFlags.ArrayItem, titleColorAttributeName, specificColor.ColorInt);
                        break;
                    }
                    default:
                        throw new ArgumentOutOfRangeException("TitleColorOption changed to an unsupported type");
                }
            }
            // Runs synchronously after the loop, before any Styleset continuation above has
            // completed.
            fdsChart.Refresh();
        }

        #endregion

        protected override ObjectType ViewObjectType => ObjectType.FC_PLOT;

        /// <summary>
        /// Repeated calls return early. Series view models are disposed only on managed disposal,
        /// and IsDisposed is set after the base disposal completes.
        /// </summary>
        protected override void Dispose(bool isDisposing)
        {
            if (IsDisposed)
            {
                return;
            }

            if (isDisposing)
            {
                foreach (var seriesViewModel in Series)
                {
                    seriesViewModel.Dispose();
                }
            }

            base.Dispose(isDisposing);
            IsDisposed = true;
        }
    }
}
