/*
 * Models one plot panel of a chart. It owns an ordered, observable collection of series and a set
 * of observable and computed properties: hidden, tick mode, intraday mode, title colours, plot
 * number, data mode and relative benchmark. It mirrors its attributes into the underlying chart
 * through _state.GetChart(). The constructor styles the plot, reads title colours from the
 * incoming attribute list, seeds the relative benchmark manager and wires the computed properties
 * to chart and series changes. Data-mode changes flow from SetDataMode or ApplyCurrentDataMode
 * into the private Index, Relative, Absolute and IndexOnComps routines, which walk the primary
 * series, assign Y axes through DoAxisDetermination and add or reset a reference line. An index
 * value is fetched in three steps: RequestIndexValue queues it, the data fetcher executes it, and
 * ProcessIndexValue reads it back; series collection edits re-evaluate the hidden state and raise
 * a freezable event.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.ComponentModel;
using System.Diagnostics.Contracts;
using System.Globalization;
using System.Linq;
using System.Text;
using System.Xml;
using BelreVo.Platform.Application.ICS.Core;
using BelreVo.Platform.Application.ICS.Core.IEnumerableExtensions;
using BelreVo.Platform.Application.ICS.General;
using BelreVo.Platform.Application.ICS.General.ChartTypeBehavior;
using BelreVo.Platform.Application.ICS.General.FetcherCache.TickerMetadata;
using BelreVo.Platform.Application.ICS.ICS_Data_Fetcher;
using BelreVo.Platform.Application.ICS.Model.Axis;
using BelreVo.Platform.Application.ICS.Model.Benchmarks;
using BelreVo.Platform.Application.ICS.Model.ChartBasicObjects;
using BelreVo.Platform.Application.ICS.Model.ChartBasicObjects.Attribute;
using BelreVo.Platform.Application.ICS.Model.ChartBasicObjects.Data.Transformation;
using BelreVo.Platform.Application.ICS.Model.ChartBasicObjects.Plot;
using BelreVo.Platform.Application.ICS.Model.ChartBasicObjects.Series;
using BelreVo.Platform.Application.ICS.Model.ChartTypes;
using BelreVo.Platform.Application.ICS.Model.Property;
using BelreVo.Platform.Application.ICS.Model.Services;
using BelreVo.Platform.Application.ICS.Model.TechnicalParameters;
using BelreVo.Platform.Application.ICS.Utilities;

using GalaSoft.MvvmLight.Messaging;
using log4net;
using SeriesBehavior = BelreVo.Platform.Application.ICS.Model.ChartBasicObjects.Series.SeriesBehavior;
using BelreVo.Interop.WelleDorUnicode;

namespace BelreVo.Platform.Application.ICS.Model {
    /// <summary>
    /// Most data-mode members throw InvalidOperationException unless Parent is an ICS_PriceChart;
    /// the series, styling and attribute members do not check the parent type.
    /// </summary>
    public class ICS_Plot : ICS_Object, ISingleDimensionAttributes {
        public const string PlotNumberPropertyName = "PlotNumber";
        public const string RelativeBenchmarkPropertyName = "RelativeBenchmark";
        public const string ChartTypeBehaviorPropertyName = "ChartTypeBehavior";
        public const string TitleColorsPropertyName = "TitleColors";
        public const string SeriesPropertyName = "Series";
        public const string IsHiddenPropertyName = "IsHidden";
        public const string IsTickModePropertyName = "IsTickMode";

        /// <summary>
        /// Benchmark key that the constructor seeds into RelativeBenchmarks as a dynamic benchmark,
        /// so a new plot starts with it set before any user choice.
        /// </summary>
        public const string DefaultBenchmark = "localmarketindex";

        private static readonly ILog Log = LogManager.GetLogger(typeof(ICS_Plot));

        public static readonly string DataModeInfoPropertyName = "DataModeInfo";
        public static readonly string AxisCrosshairLabelsEnabledPropertyName = "AxisCrosshairLabelsEnabled";
        public static readonly string HomeExchangePropertyName = "HomeExchange";

        /// <summary>
        /// Axis number of the last series handled by Index, or by Relative when it chose that
        /// series' axis automatically. AddRefLine (through UpdateIndexParams) and ResetRefLine use
        /// it to build the Y or Y2-style attribute name, and it keeps its value across mode
        /// changes.
        /// </summary>
        private int m_iIndexAxis;
        /// <summary>
        /// Data mode this plot last applied; only Index, Relative and Absolute assign it. For plots
        /// following the chart default, EffectiveDataMode reads the default plot's copy of this
        /// field instead.
        /// </summary>
        private DataMode _mode;



        #region DataContext

        public const string IsIntradayModePropertyName = "IsIntradayMode";
        /// <summary>
        /// Recomputed by ComputeIsIntraday when the chart's frequency changes, when the series
        /// collection changes, or when a series reports an IsIntradayMode or IsSeriesVisible
        /// change; the dependencies are registered in the constructor.
        /// </summary>
        private readonly ComputedProperty<bool> _isIntradayMode;
        private readonly ObservableProperty<PlotDataModeInfo> _plotDataMode;
        private readonly ObservableProperty<bool> _isHidden;
        /// <summary>
        /// True when any series is in tick mode; recomputed when a series raises an IsTickMode
        /// change.
        /// </summary>
        private readonly ComputedProperty<bool> _isTickMode;
        private readonly ObservableProperty<PlotTitleColors> _titleColors;
        /// <summary>
        /// Backs OnSeriesCollectionChange. The batch methods and the scope guard freeze and
        /// unfreeze it so that notifications are held off while several series are edited together.
        /// </summary>
        private readonly FreezableEvent _seriesCollectionChanged = new FreezableEvent();
        private readonly ObservableCollectionProperty<ICS_Series> _series;
        private readonly ObservableProperty<bool> _axisCrosshairLabelsEnabled;
        private readonly ObservableProperty<PlotBehavior> _chartTypeBehavior;
        private SeriesDefinition _seriesDefinitionDefault;
        private readonly IXAxis _xAxis;
        private readonly string _name;
        private string _label = string.Empty;
        private readonly ObservableProperty<string> _homeExchange;
        /// <summary>
        /// Index value stored by the last ProcessIndexValue call. EffectiveCalculatedIndexValue
        /// falls back to the configured IndexInfo.Value while this holds NA.Val.
        /// </summary>
        private double _calculationIndexValue = IndexInfo.DefaultIndexValue();
        private readonly ObservableProperty<int> _plotNumber;
        private readonly ObservableProperty<string> _relativeBenchmark;
        /// <summary>
        /// This property gets/sets whether this series is hidden. When hidden, we don't take this series into account when 
        /// calculating the "iMaxPanel" value for any FDS call.
        /// </summary>
        public bool IsHidden {
            get { return _isHidden.Value; }
            // Every assignment calls AdjustXAxisLabel, even when the value does not change. The
            // constructor also hooks _isHidden.ValueChanged to SizePlots, so a change of hidden
            // state resizes the chart's plots; the chart must be available from the state.
            set {
                _isHidden.Value = value;
                _state.GetIcsChart().AdjustXAxisLabel();
            }
        }

        public virtual bool SupportsDrawingTools() {
            return true;
        }

        /// <summary>
        /// Gets whether the plot is in tick mode or not.
        /// </summary>
        public bool IsTickMode {
            get { return _isTickMode.Value; }
        }

        /// <summary>
        /// Only SetDataMode assigns this; plots following the chart default read their effective
        /// info through EffectiveDataModeInfo instead.
        /// </summary>
        public PlotDataModeInfo DataModeInfo {
            get { return _plotDataMode.Value; }
            private set { _plotDataMode.Value = value; }
        }

        public bool IsIntradayMode {
            get {
                return _isIntradayMode.Value;
            }
        }

        /// <summary>
        ///     Gets/sets plot title colors
        /// </summary>
        public PlotTitleColors TitleColors {
            get { return _titleColors.Value; }
            set { _titleColors.Value = value; }
        }

        /// <summary>
        ///     Allows those who want to be notified when the plots collection of child series changes to
        ///     subscibe to this event.
        /// </summary>
        private void RaiseSeriesCollectionChanged() {
            // Hidden state is recomputed before subscribers hear of the change, so handlers see an
            // IsHidden that matches the new set of series.
            ReevaluateDisabled();
            _seriesCollectionChanged.TryRaiseEvent();
        }

        public event EventHandler OnSeriesCollectionChange {
            add { _seriesCollectionChanged.Subscribe(value); }
            remove { _seriesCollectionChanged.Unsubscribe(value); }
        }

        /// <summary>
        ///     Used to stop public events related to series collection change during a batch modification of the set.
        /// </summary>
        public void BeginBatchSeriesCollectionChange() {
            // Pair each call with EndBatchSeriesCollectionChange so that the event is unfrozen
            // again.
            _seriesCollectionChanged.FreezeEvent();
        }

        public void EndBatchSeriesCollectionChange() {
            _seriesCollectionChanged.UnfreezeEvent();
        }

        /// <summary>
        /// Hands the same freeze and unfreeze actions used by the Begin and End batch methods to a
        /// RAIIWrapper.
        /// </summary>
        public RAIIWrapper GetBatchSeriesCollectionChangeScopeGuard() {
            return new RAIIWrapper(
                () => _seriesCollectionChanged.FreezeEvent(),
                () => _seriesCollectionChanged.UnfreezeEvent()
                );
        }

        public NotifyingReadOnlyObservableCollection<ICS_Series> Series
        {
            get { return _series.Value; }
        }

        public bool AxisCrosshairLabelsEnabled {
            get { return _axisCrosshairLabelsEnabled.Value;}
            set {
                // The value must equal _state.Wrapper.ShowOnAxisCrosshairLabels and any other
                // value throws ArgumentException, so this flag can only mirror the wrapper.
                // AddMyselfToChart assigns it from the wrapper for this reason.
                if (_state.Wrapper.ShowOnAxisCrosshairLabels == value) {
                    _axisCrosshairLabelsEnabled.Value = value;
                } else {
                    throw new ArgumentException("AxisCrosshairLabelsEnabled is out of sync with Application State.");
                }                
            }
        }

        /// <summary>
        /// A hidden plot asks for a fixed size of 0, so it takes no room; visible plots are sized
        /// dynamically.
        /// </summary>
        public virtual PlotSizeDescriptor GetPlotSizeDescriptor() {
            if (IsHidden) {
                return PlotSizeDescriptor.CreateForFixedSizing(0.0f);
            }
            return PlotSizeDescriptor.CreateForDynamicSizing();
        }

        public ICS_Chart ChartParent {
            get { return _state.GetIcsChart(); }
        }

        /// <summary>
        ///     Gets/sets the behavior information related to what general type of plots belong
        ///     to this ICS_Plot and how automatic formatting should be applied to the series
        ///     belonging to it.
        /// </summary>
        public PlotBehavior ChartTypeBehavior {
            get { return _chartTypeBehavior.Value; }
            set { _chartTypeBehavior.Value = value; }
        }

        /// <summary>
        ///     Gets or sets the default series defintion.
        ///     This will be used when an existing series type does not match the list of known series types.
        ///     It is also used when converting between chart types.
        /// </summary>
        internal SeriesDefinition SeriesDefinitionDefault {
            get { return _seriesDefinitionDefault;}
            set { _seriesDefinitionDefault = value; }
        }


        public void SetChartDirty() {
            if (_state.GetIcsChart() != null) {
                _state.GetIcsChart().SetChartDirty();
            }
        }

        public IXAxis XAxis {
            get { return _xAxis; }
        }

        public string Name {
            get { return _name; }
        }

        public string Label {
            get { return _label; }
            // The label is always stored, but LabelChangeEventArgs carrying the plot Name is
            // raised only when a chart exists.
            set {
                _label = value;
                if (_state.GetIcsChart() != null) {
                    _state.GetIcsChart().RaiseChartEvent(new LabelChangeEventArgs(Name));
                }
            }
        }

        /// <summary>
        ///     Emmitted when this plot is added to a chart.
        /// </summary>
        public virtual void OnAddedToIcsChart() {}

        /// <summary>
        ///     Emmitted when this plot is removed from a chart.
        /// </summary>
        public virtual void OnRemovedFromIcsChart() {
            
        }

        public AttributesManager ObjectAttributes { get; private set; }

        /// <summary>
        ///     Clears customization on this plot and restores them to their chart default values.
        /// </summary>
        /// <seealso cref="ICS_Chart.PasteCustomizations"/>
        internal void ClearStyles() {
            // Local style attributes are cleared first, then the chart resets this object's
            // attributes to their defaults through ResetAttrDefault, and finally the inherited
            // _beenStylized flag is cleared.
            ObjectAttributes.ClearStyleAttributes();
            _state.GetChart().ObjectAction(Name, ActionFlags.None, FdsChartConstants.ResetAttrDefault, String.Empty);
            _beenStylized = false;
        }

        #endregion DataContext

        #region Operations

        /// <summary>
        /// Order matters here. ObjectAttributes must exist before StylizeMe writes style
        /// attributes, and RelativeBenchmarks must exist before HomeExchange is assigned.
        /// _state.GetIcsChart() must already return the owning chart, because it is dereferenced
        /// several times without a null check.
        /// </summary>
        public ICS_Plot(ICS_State state, string name, IList<string> attrs, IEnumerable<ICS_Series> children, string label, IXAxis xAxis)
            : base(state) {
            
            Contract.Requires(xAxis != null);
            Contract.Requires(!string.IsNullOrEmpty(name));

            _name = name;
            _label = label;

            ObjectAttributes = new AttributesManager(state, this, new AttributeDispatcher<ICS_Plot>(this, AttributeDispatchInfoRegistry.PlotRegistry));
            StylizeMe();

            _xAxis = xAxis;
            // Each plot takes the next number from the state at construction; IncrementPlotNum and
            // DecrementPlotNum shift it later.
            _plotNumber = CreateProperty(PlotNumberPropertyName, _state.GetNextPlotNum());
            _plotDataMode = CreateProperty(DataModeInfoPropertyName, PlotDataModeInfo.CreateAbsolutePlotDataInfo());
            _axisCrosshairLabelsEnabled = CreateProperty(AxisCrosshairLabelsEnabledPropertyName, false);
            _type = "ICS Plot";
            _relativeBenchmark = CreateProperty(RelativeBenchmarkPropertyName, string.Empty);

            _isHidden = CreateProperty(IsHiddenPropertyName, false);
            // When attrs is null this dictionary stays empty. Otherwise every label location gets
            // an entry: for a location whose FDS attribute name is N, the value of NFontColor is
            // read. A value such as "255" becomes SpecificColor(255), parsed with the invariant
            // culture; a missing, empty or NA value becomes TitleColorOption.Default.
            var titleColors = new Dictionary<LabelLocation, TitleColorOption>();
            if (attrs != null) {
                var attrsDictionary = Attributes.GetAttrsAsDictionary(attrs);
                foreach (LabelLocation labelLocation in PlotTitleColors.PlotLabelLocations) {
                    var fdsAttribute = labelLocation.GetAttribute<FdsAttribute>().FdsAttributeName;
                    var fdsAttributeToRead = $"{fdsAttribute}FontColor";
                    if (attrsDictionary.TryGetValue(fdsAttributeToRead, out string fontColorValue) &&
                        !string.IsNullOrEmpty(fontColorValue) &&
                        NaConvert.Convert<int>(fontColorValue) != NA.Val) {
                        titleColors.Add(labelLocation, new SpecificColor(Int32.Parse(fontColorValue, CultureInfo.InvariantCulture)));
                    } else {
                        titleColors.Add(labelLocation, TitleColorOption.Default);
                    }
                }
            }
            _titleColors = CreateProperty(TitleColorsPropertyName, new PlotTitleColors( titleColors));

            _homeExchange = CreateProperty<string>(HomeExchangePropertyName);

            // ApplyCurrentChartTypeBehavior later repeats this lookup with the real PlotNumber and
            // also sets SeriesDefinitionDefault, which the constructor leaves unset.
            var scripts = _state.ServiceProvider.GetServiceOrThrow<IStaticResourceManager>().ChartTypeBehaviors;
            var key = _state.GetIcsChart().ChartTypeBehaviorKey;

            // We create the plot and then ask for the number but there is a
            // potential that the number has been reset when we create this plot
            // So we will just use the key later when asking for the definition
            _chartTypeBehavior = CreateProperty(ChartTypeBehaviorPropertyName, scripts.GetPlotChartTypeDefinitionOrDefinitionDefault(key, -1).ChartTypeBehavior);
            // Only a plot built without an attribute list gets the gap setting. The state's
            // SHOW_GAP value overrides the default of true, and SetPlotGap turns it into a
            // maxXPlotFactor of 0.97 or 1.
            if (attrs == null) {
                var showGap = true; // default
                _state.StateImpl.TryGetBool("SHOW_GAP", ref showGap);
                SetPlotGap(showGap);
            }
            SetClipSubPlot(false);

            // Handlers are attached before SetBenchmarks, so any tickers or selection event raised
            // while the default benchmark is seeded reaches this plot. DataModeInfo, which
            // OnRelativeTickersChanged reads, already exists at this point.
            RelativeBenchmarks = new BenchmarkIdentifiersManager(state.ServiceProvider, BenchmarkIdentifiersManagerMode.SingleActive, false);
            RelativeBenchmarks.BenchmarkSelectionsModified += OnRelativeBenchmarkSelectionsModified;
            RelativeBenchmarks.TickersChanged += OnRelativeTickersChanged;
            RelativeBenchmarks.SetBenchmarks(
                new List<BenchmarkIdentifierInfo> { BenchmarkIdentifiersManager.CreateDynamicBenchmark(DefaultBenchmark) },
                TickersChangedRemovalType.None);
            // Only price charts get their relative ID applied here; on other chart types the
            // constructor does not touch RelativeID.
            if (_state.GetIcsChart() is ICS_PriceChart) {
                ApplyRelativeBenchmarkRelativeId();
            }

            var hostSettingService = state.ServiceProvider.GetServiceOrThrow<IHostSettingsService>();
            // Goes through the HomeExchange setter, which also pushes the exchange into
            // RelativeBenchmarks; that is why the manager is created first.
            HomeExchange = hostSettingService.HomeExchange;

            // Every add, remove or replace in the collection goes through
            // RaiseSeriesCollectionChanged, so hidden state is re-evaluated on each change.
            _series = CreateCollection(SeriesPropertyName, children);
            _series.CollectionChanged += (sender, args) => RaiseSeriesCollectionChanged();

            ////////////////// IntradayMode Computed property /////////////////////////
            _isIntradayMode = ComputeProperty(IsIntradayModePropertyName, ComputeIsIntraday);
            _isIntradayMode.AddDependency(_state.GetIcsChart(), FrequencyPropertyName);
            _isIntradayMode.AddCollectionDependency(this, SeriesPropertyName);
            // Item handlers read _isTickMode only when they run, so assigning it a few lines later
            // works as long as no series raises an IsTickMode change before the constructor ends.
            _series.RegisterItemPropertyChangedHandler(IsIntradayModePropertyName, (sender, args) => _isIntradayMode.Recompute());
            _series.RegisterItemPropertyChangedHandler("IsSeriesVisible", (sender, args) => _isIntradayMode.Recompute());
            _series.RegisterItemPropertyChangedHandler(IsTickModePropertyName, (sender, args) => _isTickMode.Recompute());

            // A change of hidden state resizes all plots of the chart, in addition to the
            // AdjustXAxisLabel call made in the setter.
            _isHidden.ValueChanged += (sender, args) => _state.GetIcsChart().SizePlots();

            _isTickMode = ComputeProperty(IsTickModePropertyName, () => Series.Any(s => s.IsTickMode));
            
        }

        public string HomeExchange {
            get { return _homeExchange.Value; }
            set {
                // The benchmark manager is updated before the stored value changes, so it already
                // holds the new exchange when observers of HomeExchange react.
                RelativeBenchmarks.UpdateHomeExchange(value);
                _homeExchange.Value = value;
            }
        }

        #region Plot/Value Related Methods

        /// <summary>
        ///     Used to set the ticker on this plot. This can result in changes to the comparison
        ///     ticker if the plot type has changed how multiple tickers are/are not allowed.
        /// </summary>
        /// <param name="ticker">The primary identifier</param>
        public void SetTicker(string ticker) {
            // Only series with IsPlotEnumerable true get the ticker. The relative ID is refreshed
            // afterwards because it follows the chart's primary ticker.
            foreach (var series in GetPrimarySeriesList()) {
                series.SetTicker(ticker);
            }
            ApplyRelativeBenchmarkRelativeId();
        }

        /// <summary>
        /// Unlike GetPrimarySeriesList, this keeps series whose IsPlotEnumerable is false;
        /// ResetRefLine and UpdateIndexParams use it so that the modes of those series are checked
        /// too.
        /// </summary>
        private IEnumerable<ICS_Series> GetAllChildSeries()
        {
            return NonNullSeries;
        }

        /// <summary>
        ///     Helper function to get the series within plot.
        ///     This was introduced because we need a place where we can filter out series that are of type drawing.
        ///     Thus everytime you need a list of series in plot you should call this function.
        ///     This is until we either make drawings itself a series or replace IEnumerable implementation
        /// </summary>        
        public IEnumerable<ICS_Series> GetPrimarySeriesList()
        {
            return NonNullSeries.Where(ser => ser.IsPlotEnumerable);
        }


        /// <summary>
        /// Assigns IsHidden on every call, so AdjustXAxisLabel runs each time even when the hidden
        /// state is unchanged.
        /// </summary>
        private void ReevaluateDisabled() {
            IsHidden = ShouldBeDisabled();
        }

        /// <summary>
        /// A plot is disabled only when it has series and every one of them is incompatible with
        /// the current frequency. Example: two series, one of them compatible, give false; an empty
        /// plot also gives false and stays visible.
        /// </summary>
        private bool ShouldBeDisabled() {

            if (Series.Any()) {
               return Series.All(s => s.IsIncompatibleWithFrequency());
            }
            return false;
        }

        /// <summary>
        /// Hidden state is refreshed first. The plot's own attribute properties are requested last,
        /// with updateChildren false, because the loop above already covered the series.
        /// </summary>
        public override void RequestUpdate(bool updateChildren, DataRequestGroup fqlRequests) {
            ReevaluateDisabled();
            if (updateChildren) {
                foreach (var series in NonNullSeries)
                {
                    if (series != null) series.RequestUpdate(true, fqlRequests);
                }
            }
            RequestAttributePropsUpdate(fqlRequests, false);
        }

        /// <summary>
        ///     Calls the service to get the appropriate settings for this plot and set them
        ///     in the proper fields.
        /// </summary>
        public void ApplyCurrentChartTypeBehavior() {
            // Uses the real PlotNumber, so the definition chosen here can differ from the one
            // looked up with -1 in the constructor. Series are updated only after the plot's own
            // behaviour and default definition are set.
            var scripts = _state.ServiceProvider.GetServiceOrThrow<IStaticResourceManager>().ChartTypeBehaviors;
            var key = _state.GetIcsChart().ChartTypeBehaviorKey;
            var chartTypeDefinition = scripts.GetPlotChartTypeDefinitionOrDefinitionDefault(key, PlotNumber);

            //Set the setting based on the definition
            ChartTypeBehavior = chartTypeDefinition.ChartTypeBehavior;
            SeriesDefinitionDefault = chartTypeDefinition.SeriesDefinitionDefault;

            //call the series so they can handle that
            foreach (var series in GetPrimarySeriesList()) {
                series.ApplyCurrentChartTypeBehavior();
            }
        }

        /// <summary>
        /// Series definitions keep the order of the primary series and are combined with this
        /// plot's behaviour and default definition, the same pieces ApplyCurrentChartTypeBehavior
        /// installs.
        /// </summary>
        public PlotDefinition GetCurrentChartTypeDefintion() {
            var definitions = new List<SeriesDefinition>();
            foreach (var series in GetPrimarySeriesList()) {
                definitions.Add(series.GetCurrentChartTypeDefintion());
            }
            return new PlotDefinition(this.ChartTypeBehavior, definitions, this.SeriesDefinitionDefault);
        }


        /// <summary>
        ///     Handles a process update coming from a master chart.
        /// </summary>
        /// <param name="updateChildren">Whether to update child objects.</param>
        public override void ProcessUpdate(bool updateChildren, DataRequestGroup fqlRequests) {
            // Axis reset on data change is switched off directly on the chart while the series
            // process their data. It is switched back on through the user attributes pushed at the
            // end of this method.
            _state.GetChart().SetAttribute<string>(this.Name, SetFlags.None, FdsChartConstants.AxisResetOnDataChange, FdsChartConstants.False);

            if (updateChildren) {
                foreach (var series in NonNullSeries)
                {
                    if (series != null) series.ProcessUpdate(true, fqlRequests);
                }

                // we ask to recalc and if it returns true we now need to
                // recall process update since the axis mins and maxes
                // have been changed.
                if (_xAxis.Recalculate()) {
                    foreach (var series in NonNullSeries)
                    {
                        if (series != null) series.ProcessUpdate(true, fqlRequests);
                    }
                }
            }

            ObjectAttributes.ChangeUserAttribute(FdsChartConstants.AxisResetOnDataChange, FdsChartConstants.True);
            // XBin is off for tick frequencies and on for every other frequency; all user
            // attributes then go to the chart in a single call.
            var freqForXBin = this.ChartParent.Frequency.IsTickFrequency() ? FdsChartConstants.False : FdsChartConstants.True;
            ObjectAttributes.ChangeUserAttribute(FdsChartConstants.XBin, freqForXBin);

            _state.GetChart().SetAttributes(Name, SetFlags.None | SetFlags.SET_APP_FLAGS, this.ObjectAttributes.GetUserAttributes());
            ProcessAttributePropsUpdate(fqlRequests, false);
        }

        /// <summary>
        /// Returns an empty set when no chart exists; otherwise the IDs of this plot's selected
        /// annotations, with any duplicate IDs collapsed by the set.
        /// </summary>
        public HashSet<int> GetAnnotationMenuInfo() {
            if (_state.GetIcsChart() == null) {
                return new HashSet<int>();
            }

            return new HashSet<int>(_state.GetIcsChart().GetSelectedAnnotations(Name).Select(annot => annot.AnnotID));
        }

        #endregion

        #region Series Methods

        /// <summary>
        ///     Calls the service to remove a series from the current chart.
        /// </summary>
        /// <param name="toRemove">The series that is being removed.</param>
        public void RemoveSeries(ICS_Series toRemove) {
            // Removal goes through the chart by name rather than editing _series here.
            _state.GetIcsChart().RemoveSeries(toRemove.Name, Name);
        }

        /// <summary>
        /// Used to add a series to this plot
        /// </summary>
        /// <param name="seriesId">The series ID to add</param>
        public void AddSeries(string seriesId) {
            // The chart adds the series group identified by seriesId under this plot's Name.
            _state.GetIcsChart().AddSeriesGroup(seriesId, Name);
        }

        /// <summary>
        /// Only Frequency is forwarded as this plot's own PropertyChanged; other series property
        /// changes are ignored here.
        /// </summary>
        private void HandleSeriesEvent(string propertyName) {
            if (propertyName == FrequencyPropertyName) {
                OnPropertyChanged(propertyName);
            }
        }

        /// <summary>
        ///     Subscription that allows this plot to inform AppState of series property changes.
        ///     It only passes frequency changes through.
        /// </summary>
        /// <param name="sender">The sender of the changed event</param>
        /// <param name="e">Event parameters</param>
        protected void OnSeriesEvent(object sender, PropertyChangedEventArgs e) {
            HandleSeriesEvent(e.PropertyName);
        }

        /// <summary>
        ///     Determines what axis placement a series will be.
        /// </summary>
        /// <param name="axisGroup">Axis grouping of the series uniquely identifying each group.</param>
        /// <param name="seriesWantingAxis">The series that wants an axis placement</param>
        /// <returns>The axis placement for this series</returns>
        public string GetAxisPlacement(AxisGroup axisGroup, ICS_Series seriesWantingAxis) {
            // Drawing series never get an axis of their own. They recurse with the parent series
            // and its group, so they land wherever the parent would. A drawing without a parent is
            // an error.
            if (seriesWantingAxis is SeriesDrawingSeries) {
                // Drawings just go with the series they are affiliated with.

                var dr = (SeriesDrawingSeries)seriesWantingAxis;
                var parentSeries = dr.ParentSeries;

                if (parentSeries == null)
                {
                    throw new InvalidOperationException(
                        "SeriesDrawingSeries must always have a parent ICS_Series.");
                }

                return GetAxisPlacement(parentSeries.GetAxisGroup(), parentSeries);
            }

            var returnVal = string.Empty;
            // Flags for axes 0 to 49; index 0 is never set, and axis numbers of 50 or more are not
            // recorded.
            var usedAxes = Enumerable.Repeat(false, 50).ToList();


            foreach (var series in GetPrimarySeriesList()) {
                //we need to scan the plot to see which axes are already used.
                //so dont count this as a used axis since this is the series
                //in question.
                if (series != seriesWantingAxis)
                {
                    var axis = series.GetAxis();

                    // The first other series that shares a non-None group and has an axis of 1 or
                    // more decides the answer at once, before later series are scanned. Example: a
                    // group-mate on axis 3 in absolute mode returns "3".
                    if (axisGroup != AxisGroup.None &&
                        axisGroup == series.GetAxisGroup() &&
                        axis >= 1)
                    {
                        // A group-mate in index or relative mode sends this series to the opposite
                        // side: axis 1 returns "2", axis 2 returns "1", and any higher axis is
                        // returned unchanged.
                        if (series.GetMode() == DataMode.IND_MODE || series.GetMode() == DataMode.REL_MODE)
                        {
                            if (axis == 1)
                                return "2";
                            if (axis == 2)
                                return "1";
                            return axis.ToString();
                        }

                        return axis.ToString();
                    }

                    if (axis > 0 && axis < 50)
                        usedAxes[axis] = true; //mark the axis as found
                }
            }

            //if no axes are used yet, give back the first one.
            for (var i = 1; i < 50; i++) {
                    // Picks the lowest unused axis, but anything past 2 collapses to "2". Example:
                    // other series on axes 1 and 2 make 3 the first free slot, so "2" is returned;
                    // with no other series the answer is "1". If axes 1 to 49 are all taken, the
                    // empty string is returned.
                    if (usedAxes[i] == false)
                    {
                        if (i > 2) return "2";
                        return i.ToString();
                    }
            }

            return returnVal;
        }

        /// <summary>
        ///     Helper method to do axis determination.
        /// </summary>
        /// <param name="series">The series to consider axis determination for.</param>
        public void DoAxisDetermination(ICS_Series series) {
            // When the user has both axes present for this plot, the series switches to both axes
            // temporarily and no placement is computed.
            if (_state.UserBothAxesPresent(Name) != 0) {
                series.TempChangeAxisToBoth();
                return;
            }

            if (series.ChartTypeBehavior.CanUseAutoAxis == false)
            {
                // Skips GetAxisPlacement entirely: the choice depends only on
                // PrimaryYAxisPosition, giving axis 2 for a left primary axis and axis 1
                // otherwise.
                var chosenAxisPosition = _state.GetIcsChart().PrimaryYAxisPosition == YAxisPosition.Left ? 2 : 1;
                series.SetAxis(chosenAxisPosition);
                return;
            }

            var axisPlacementString = GetAxisPlacement(series.GetAxisGroup(), series);

            // An empty placement string fails to parse and becomes axis 1. A numeric result
            // outside 0 to 3, such as "7" from a group-mate on axis 7, becomes 4.
            var axisPosition = 0;
            //Ok if it didnt' give us a valid int then use the default value
            if (!int.TryParse(axisPlacementString, out axisPosition))
                axisPosition = 1;
            else if (axisPosition < 0 || axisPosition > 3)
                axisPosition = 4;    //this way next pass through it'll do a calculation

            series.SetAxis(axisPosition);
        }

        #endregion Series Methods

        #region Based on Python methods in icsObjects.py
       

        /// <summary>
        ///     Applies the stylesheet section of this plot, or the default styles when there is none.
        /// </summary>
        internal void StylizeMe() {
            // A stylesheet section keyed by Name takes precedence; without one, the state's plot
            // default styles are used. Both paths replace all style attributes and send them to
            // the chart.
            var styleNode = _state.GetStyleSection(Name);
            if (styleNode == null) {
                StylizeMeDefault();
            } else {
                StylizeMeSpecial(styleNode);
            }
        }

        /// <summary>
        ///     Stylizes special stylesheet to chart
        /// </summary>
        /// <param name="currentNode">current icsxml node</param>
        private void StylizeMeSpecial(XmlNode currentNode) {
            var stylesheetAttrVals = new Dictionary<string, string>();

            // Attr nodes are selected with the state's namespace manager, and StoreDefaults fills
            // stylesheetAttrVals from them.
            XmlNodeList icsAttrs = currentNode.SelectNodes("fdsch:FDSAppAttributes/fdsch:Attr", _state.GetNamespaceManager());
            _state.GetStyleset().StoreDefaults(icsAttrs, stylesheetAttrVals);

            // Set the stylesheet specified attributes
            ObjectAttributes.ClearStyleAttributes();
            // Stylesheet values go in first. The default loop below adds only keys the stylesheet
            // lacks, so defaults never overwrite stylesheet values.
            foreach (var kvp in stylesheetAttrVals) {
                ObjectAttributes.ChangeStyleAttribute(kvp.Key, kvp.Value);
            }
             // Apply assumed defaults
            foreach (var item in _state.GetPlotDefaultStyles().ExceptKeys(stylesheetAttrVals.Keys)) {
                ObjectAttributes.ChangeStyleAttribute(item.Key, item.Value);
            }

            _state.GetChart().SetAttributes(Name, SetFlags.SET_NO_FLAGS | SetFlags.SET_NO_FLAGS, this.ObjectAttributes.GetStyleAttributes());

        }

        /// <summary>
        ///     Stylizes a plot to an applesque default style, when no ics xml exists.
        /// </summary>
        private void StylizeMeDefault() {
            // clear out the current stylesheet attributes
            ObjectAttributes.ClearStyleAttributes();

            // Hardcode the defaults as "Stylesheets" when no custom xml exists
            foreach (var item in _state.GetPlotDefaultStyles()) {
                ObjectAttributes.ChangeStyleAttribute(item.Key, item.Value);
            }
            _state.GetChart().SetAttributes(Name, SetFlags.SET_NO_FLAGS | SetFlags.SET_NO_FLAGS, this.ObjectAttributes.GetStyleAttributes());
        }

        /// <summary>
        /// Registers the plot as an FC_PLOT object, then lists its series names as children, with
        /// null series keeping their slot as an empty string. Style, build and user attributes
        /// follow in that order. Last, the crosshair flag is copied from the wrapper, the only
        /// value its setter accepts.
        /// </summary>
        public void AddMyselfToChart() {
            _state.GetChart().AddObject(Name, ObjectType.FC_PLOT, AddFlags.ADD_NO_FLAGS, Label);
            IList<string> children = new List<string>(GetChildrenNames(true));
            if (children != null) {
                _state.GetChart().SetChildren(Name, children, ChildFlags.None);
            }

            StylizeMe();
            _state.GetChart().SetAttributes(Name, SetFlags.SET_NO_FLAGS | SetFlags.SET_APP_FLAGS, this.ObjectAttributes.GetBuildAttributes());

            _state.GetChart().SetAttributes(Name, SetFlags.SET_NO_FLAGS | SetFlags.SET_APP_FLAGS, this.ObjectAttributes.GetUserAttributes());
            AxisCrosshairLabelsEnabled = _state.Wrapper.ShowOnAxisCrosshairLabels;
        }

        #region Datamode Methods

        /// <summary>
        /// Plots following the chart default borrow the info of the parent price chart's
        /// DefaultPlot. Any explicit selection, including IndexComps, returns this plot's own info.
        /// </summary>
        public PlotDataModeInfo EffectiveDataModeInfo {
            get {
                if (DataModeInfo.DataModeSelection != PlotDataModeOptions.ChartDefault) {
                    return DataModeInfo;
                }
                var parent = Parent as ICS_PriceChart;
                if (parent == null) {
                    throw new InvalidOperationException("Datamode only applies to plots of price charts");
                }
                return parent.DefaultPlot.DataModeInfo;
            }
        }

        //use this to check effective datamode
        public DataMode EffectiveDataMode {
            // Returns this plot's _mode for explicit selections, otherwise the default plot's
            // _mode. Either way it is the mode last applied, not the one requested.
            get {
                //we just have to check that this plot is defauling to chart datamode not that it's
                // index over comps because no matter what the effective datamode is not default
                if (DataModeInfo.DataModeSelection != PlotDataModeOptions.ChartDefault) {
                    return _mode;
                }
                var parent = Parent as ICS_PriceChart;
                if (parent == null) {
                    throw new InvalidOperationException("Datamode only applies to plots of price charts");
                }

                //since we are defaulting to an index over comps we will just default to instead setting the chart value 
                // since he will already have the correcty value we are going to mirror
                return parent.DefaultPlot._mode;
            }
        }

        /// <summary>
        /// For an explicit selection, once ProcessIndexValue has stored 123.4 this returns 123.4;
        /// while the stored value is NA.Val it returns IndexInfo.Value instead. Plots following the
        /// chart default delegate to the default plot's value.
        /// </summary>
        internal double EffectiveCalculatedIndexValue {
            
            get {
                if (DataModeInfo.DataModeSelection != PlotDataModeOptions.ChartDefault) {
                    if (!(_calculationIndexValue == NA.Val)) {
                        return _calculationIndexValue;
                    }
                    return DataModeInfo.IndexInfo.Value;
                }
                var parent = Parent as ICS_PriceChart;
                if (parent == null) {
                    throw new InvalidOperationException("Datamode only applies to plots of price charts");
                }
                //since we are defaulting to an index over comps we will just default to instead setting the chart value 
                // since he will already have the correcty value we are going to mirror
                // the plot will actually store its single thorned calculated value under this var
                return parent.DefaultPlot.EffectiveCalculatedIndexValue;
            }
        }

        /// <summary>
        /// Returns without change only for a plot that has its own selection and is not the default
        /// plot. Plots following the chart default, and the default plot itself, are indexed.
        /// </summary>
        internal void MakeIndexed(bool forTemplate = false) {
            var parent = Parent as ICS_PriceChart;
            if (parent == null) {
                throw new InvalidOperationException("Index Mode only applies to plots of price charts");
            }
            if (DataModeInfo.DataModeSelection != PlotDataModeOptions.ChartDefault && parent.DefaultPlot != this ) {
                return;
            }
            Index(forTemplate);
        }

        internal void RaiseReplaceAllDataPoints() {
            foreach (var series in Series.Where(s => s.IsManagingFdsChartDataInUI)) {
                series.RaiseReplaceAllDataPoints();
            }
        }

        /// <summary>
        /// Same skip rule as MakeIndexed, except that forTemplate bypasses it, so every plot is
        /// made absolute for a template.
        /// </summary>
        internal void MakeAbsolute(bool forTemplate = false) {
            var parent = Parent as ICS_PriceChart;
            if (parent == null) {
                throw new InvalidOperationException("Absolute Mode only applies to plots of price charts");
            }
            if (!forTemplate && 
                DataModeInfo.DataModeSelection != PlotDataModeOptions.ChartDefault && 
                parent.DefaultPlot != this ) {
                return;
            }
            Absolute(forTemplate);
        }

        /// <summary>
        /// Series enter serialization mode before the plot goes absolute with forTemplate true.
        /// ExitSerializationMode expects the data mode that was active before this call.
        /// </summary>
        internal void EnterSerializationMode() {
            foreach (var item in Series)
            {
                item.EnterSerializationMode();
            }
            Absolute(true);
        }

        internal void ExitSerializationMode(DataMode dataModeBeforeSerialization) {
            foreach (var item in Series)
            {
                item.ExitSerializationMode();
            }
            // Re-applies through the plot's own selection, so dataModeBeforeSerialization only
            // matters for plots following the chart default.
            ApplyCurrentDataMode(dataModeBeforeSerialization, true);
        }

        /// <summary>
        /// Uses MakeIndexed's skip rule; bypassRevertToLineForRelative is passed to Relative
        /// unchanged.
        /// </summary>
        internal void MakeRelative(bool bypassRevertToLineForRelative, bool forTemplate = false) {
            var parent = Parent as ICS_PriceChart;
            if (parent == null) {
                throw new InvalidOperationException("Relative Mode only applies to plots of price charts");
            }
            if (DataModeInfo.DataModeSelection != PlotDataModeOptions.ChartDefault && parent.DefaultPlot != this ) {
                return;
            }
            Relative(bypassRevertToLineForRelative, forTemplate);
        }

        public void ApplyCurrentDataMode(DataMode mode, bool forTemplate = false) {
            if (!(Parent is ICS_PriceChart)) {
                throw new InvalidOperationException("Datamode only applies to plots of price charts");
            }
            // An explicit selection ignores mode; only ChartDefault reads it, and a mode other
            // than index, absolute or relative throws. IndexComps lets IndexOnComps choose between
            // index and absolute from the series.
            switch (DataModeInfo.DataModeSelection) {
                case PlotDataModeOptions.ChartDefault:
                    switch (mode) {
                        case DataMode.IND_MODE:
                            Index(forTemplate);
                            break;
                        case DataMode.ABS_MODE:
                            Absolute(forTemplate);
                            break;
                        case DataMode.REL_MODE:
                            Relative(forTemplate, false);
                            break;
                        default:
                            throw new InvalidOperationException("Default chart datamode setting cannot be default");
                    }
                    break;
                case PlotDataModeOptions.Index:
                    Index(forTemplate);
                    break;
                case PlotDataModeOptions.Relative:
                    Relative(forTemplate, false);
                    break;
                case PlotDataModeOptions.Absolute:
                    Absolute(forTemplate);
                    break;
                case PlotDataModeOptions.IndexComps:
                    IndexOnComps(forTemplate);
                    break;
                default:
                    throw new NotImplementedException("Datamode Not Implemented: " + DataModeInfo.DataModeSelection);
            }
        }

        /// <summary>
        ///     This method applies the current data mode. This is a little cheap but simply assumes that the data needed to
        ///     apply the current datamode is accurate and called the respective setup method.
        /// </summary>
        public void ReApplyCurrentDataModeForSeriesModeChange() {
            // Re-runs the routine for the mode already applied; any other _mode value leaves the
            // plot unchanged.
            switch (_mode) {
                case DataMode.REL_MODE:
                    Relative(bypassRevertToLine: false, forTemplate: false);
                    break;
                case DataMode.IND_MODE:
                    Index(false);
                    break;
                case DataMode.ABS_MODE:
                    Absolute(false);
                    break;
            }
        }

        /// <summary>
        ///     This method applies the current data mode. This is a little cheap but simply assumes that the data needed to
        ///     apply the current datamode is accurate and called the respective setup method.
        /// </summary>
        public bool ApplyIndexModeForIndexOnCompMode() {
            // Runs IndexOnComps only under an IndexComps selection and only when the plot is not
            // already indexed, and returns whether the mode changed. IndexOnComps may still go
            // absolute if no series has comps. Example: an absolute plot with an indexable
            // compared series is indexed and returns true.
            return EffectiveDataModeInfo.DataModeSelection == PlotDataModeOptions.IndexComps &&
                   _mode != DataMode.IND_MODE &&   //don't want to bother the chart if nothing needs to be done
                   IndexOnComps();
        }

        /// <summary>
        ///     This method applies the current data mode. This is a little cheap but simply assumes that the data needed to
        ///     apply the current datamode is accurate and called the respective setup method.
        /// </summary>
        public bool ApplyAbsoluteModeForIndexOnCompMode() {
            // Mirrors the index variant but is skipped when the plot is already absolute. Because
            // both call IndexOnComps, the resulting mode depends on HasCompAndIndexable, not on
            // which method was called.
            return EffectiveDataModeInfo.DataModeSelection == PlotDataModeOptions.IndexComps &&
                   _mode != DataMode.ABS_MODE &&    //don't want to bother the chart if nothing needs to be done
                   IndexOnComps();
        }

        /// <summary>
        /// Non-price charts get an empty dictionary. The relative benchmark variables are filled
        /// only while RelativeIdActive holds, and the company name comes from the metadata cache,
        /// which RequestIndexValue asks to fetch in relative mode. Numbers are written with the
        /// invariant culture.
        /// </summary>
        public IDictionary<string, string> GetScopedVaribles() {
            IDictionary<string, string> plotVariables = new Dictionary<string, string>();
            if (Parent is ICS_PriceChart) {
                plotVariables.Add("varINDEX_DATE", EffectiveDataModeInfo.IndexInfo.GetFqlCompliantStartDate(_state).GetFqlCompliantString());
                plotVariables.Add("varINDEX_TICKER", EffectiveDataModeInfo.IndexInfo.CustomTicker);
                plotVariables.Add("varINDEX_VALUE", EffectiveCalculatedIndexValue.ToString(CultureInfo.InvariantCulture));
                plotVariables.Add("varREL_BM", RelativeIdActive() ? EffectiveDataModeInfo.RelativeInfo.CustomTicker : string.Empty); //this is used for icsindex in column headers.
                plotVariables.Add("varREL_BM_NAME", RelativeIdActive() ? _state.ServiceProvider.GetServiceOrThrow<TickerMetadataCache>().GetMetadata(EffectiveDataModeInfo.RelativeInfo.CustomTicker).CompanyName : string.Empty); //used for icsindex in column headers.
                plotVariables.Add("varDATAMODE", _mode.GetNameForFqlVariable());
                plotVariables.Add("varRelativeCalcMethod", RelativeTransformation.GetRelativeCalculationMethodFromCalcMode(EffectiveDataModeInfo.RelativeInfo.GetCalcMethod()).FqlString());
                plotVariables.Add("varREL_DATA", String.Empty); // use the header to fill this in because they have more fancy (dynamc) column header labels.
            }
            return plotVariables;
        }


        /// <summary>
        /// Unlike the Make* methods, this skips a non-default plot that follows the chart default,
        /// because such a plot reads the default plot's value. A Value index needs no request;
        /// identifier types queue one request, for the custom ticker or for the chart's primary
        /// identifier.
        /// </summary>
        public void RequestIndexValue(DataRequestGroup fqlGroup) {
            var parent = Parent as ICS_PriceChart;
            if (parent == null) {
                throw new InvalidOperationException("Datamode only applies to plots of price charts");
            }
            if (DataModeInfo.DataModeSelection == PlotDataModeOptions.ChartDefault && parent.DefaultPlot != this) {
                return;
            }

            switch (DataModeInfo.IndexInfo.ValueType) {
                case IndexValueType.Value:
                    break;
                case IndexValueType.CustomIdentifier:
                case IndexValueType.PrimaryIdentifier:
                    var index = DataModeInfo.IndexInfo.ValueType == IndexValueType.CustomIdentifier
                                   ? DataModeInfo.IndexInfo.CustomTicker
                                   : parent.PrimaryActiveIdentifier;
                    // ProcessIndexValue builds a request from the same identifier and FQL code to
                    // read the result, so both must give the same values between the two calls.
                    var fqlCode = GetIndexValueFqlCode();
                    var fqlRequest = new FqlRequest(index, fqlCode);
                    fqlGroup.AddRequest(fqlRequest);
                    break;
                default:
                    throw new InvalidOperationException("not valid datamode");
            }
            //kick off a metadata request so we get the company name for the index
            //(this is a bit scrappy, it uses the metadata for the relative BM.. could be confusing)
            if (this._mode == DataMode.REL_MODE && !String.IsNullOrEmpty(this.EffectiveDataModeInfo.RelativeInfo.CustomTicker)) {
                _state.ServiceProvider.GetServiceOrThrow<TickerMetadataCache>().QueueTickerMetadataFetchJob(this.EffectiveDataModeInfo.RelativeInfo.CustomTicker);
            }
        }
            

        
        public string GetIndexValueFqlCode(){
            if ( !(Parent is ICS_PriceChart)) {
                throw new InvalidOperationException("Datamode only applies to plots of price charts");
            }

            // A Value index is returned as its number in invariant text. Identifier types use the
            // library's "Price" series expression, or an NA-producing expression when that series
            // is missing. On intraday charts the expression is parsed with daily frequency.
            switch (EffectiveDataModeInfo.IndexInfo.ValueType) {
                case IndexValueType.Value:
                    return EffectiveDataModeInfo.IndexInfo.Value.ToString(CultureInfo.InvariantCulture);
                case IndexValueType.CustomIdentifier:
                case IndexValueType.PrimaryIdentifier:
                    {
                        SeriesBehavior seriesBehavior;
                        var indexValueFqlExpr = _state.ServiceProvider.GetServiceOrThrow<ISeriesLibrary>().TryGetSeries("Price",
                            out seriesBehavior)
                                           ? seriesBehavior.FqlExpression.ToString()
                                           : "FG_NA(varSD,varED,varFRQ);";
                        return _state.GetIcsChart().Frequency.IsIntraday()
                                   ? _state.ParseFQLParameters(indexValueFqlExpr, FrequencySetting.Daily)
                                   : _state.ParseFQLParameters(indexValueFqlExpr);
                    }
                default:
                    throw new InvalidOperationException("not valid datamode");
            }

        }

        /// <summary>
        /// This skip rule matches RequestIndexValue's and must stay identical, or a result would be
        /// read for a request that was never queued.
        /// </summary>
        public void ProcessIndexValue(DataRequestGroup fqlGroup) {
            var parent = Parent as ICS_PriceChart;
            if (parent == null) {
                throw new InvalidOperationException("Datamode only applies to plots of price charts");
            }
            if (DataModeInfo.DataModeSelection == PlotDataModeOptions.ChartDefault && parent.DefaultPlot != this) {
                return;
            }
            var value = IndexInfo.DefaultIndexValue();
            // With a Value index type, the configured IndexInfo.Value is taken directly, whichever
            // branch runs.
            switch (DataModeInfo.IndexInfo.ValueType) {
                case IndexValueType.Value:
                    if (parent.DefaultPlot == this) {
                        double parsedValue;
                        value = double.TryParse(_state.GetVariable("varINDEX_VALUE"), out parsedValue) ? EffectiveDataModeInfo.IndexInfo.Value : EffectiveDataModeInfo.IndexInfo.Value;
                    } else {
                        value = EffectiveDataModeInfo.IndexInfo.Value;
                    }
                    break;
                case IndexValueType.CustomIdentifier:
                case IndexValueType.PrimaryIdentifier:
                    var index = DataModeInfo.IndexInfo.ValueType == IndexValueType.CustomIdentifier
                                   ? DataModeInfo.IndexInfo.CustomTicker
                                   : parent.PrimaryActiveIdentifier;
                    var fqlCode = GetIndexValueFqlCode();
                    var fqlRequest = new FqlRequest(index, fqlCode);
                    // The index value is the first non-NA point of the fetched vector.
                    value = DataVectorHelper.GetFirstNonNAValue(fqlGroup.GetResult(fqlRequest));
                    break;
                default:
                    throw new InvalidOperationException("not valid datamode");

            }
            // Only the default plot publishes the value as the global varINDEX_VALUE and
            // varREL_VAL; every plot keeps its own copy in _calculationIndexValue.
            if (parent.DefaultPlot == this) {
                _state.SetGlobalVariable("varINDEX_VALUE", value.ToString(CultureInfo.InvariantCulture));
                _state.SetGlobalVariable("varREL_VAL", value.ToString(CultureInfo.InvariantCulture));
            }
            _calculationIndexValue = value;
        }

        /// <summary>
        /// True in index mode when the index comes from an identifier. Also true in relative mode
        /// when the relative calculation uses the index value and date and that index comes from an
        /// identifier.
        /// </summary>
        public bool IsPlotUsingCustomTickerIndex() {
            return 
            (EffectiveDataMode == DataMode.IND_MODE && (EffectiveDataModeInfo.IndexInfo.ValueType != IndexValueType.Value)) ||
            (EffectiveDataMode == DataMode.REL_MODE && EffectiveDataModeInfo.RelativeInfo.ValueType == RelativeValueType.UseIndexValueAndDate
                && (EffectiveDataModeInfo.IndexInfo.ValueType != IndexValueType.Value));
        }

        public void SetDataMode(PlotDataModeInfo plotDataModeInfo, bool bypassRevertToLineForRelative = false) {
            var parent = Parent as ICS_PriceChart;
            if (parent == null) {
                throw new InvalidOperationException("Datamode only applies to plots of price charts");
            }
            // The info is stored before anything else, so the chart and EffectiveDataModeInfo
            // already see the new selection during the calls below.
            DataModeInfo = plotDataModeInfo;
            DataMode mode;
            // The default plot drives the chart's mode. A selection that maps to a mode passes
            // straight to the parent; IndexComps becomes index when HasCompAndIndexable holds and
            // absolute otherwise; anything else, such as ChartDefault, throws.
            if (this == parent.DefaultPlot) {
                if (PlotDataModeInfo.GetDataModeFromPlotDataModeOptions(plotDataModeInfo.DataModeSelection, out mode)) {
                    parent.SetDataMode(mode, bypassRevertToLineForRelative);
                } else {
                    if (plotDataModeInfo.DataModeSelection == PlotDataModeOptions.IndexComps) {
                        parent.SetDataMode(HasCompAndIndexable() ? DataMode.IND_MODE : DataMode.ABS_MODE, bypassRevertToLineForRelative);
                        return;
                    }
                    throw new InvalidOperationException("cannot set plot one to default it must have a real datamode");
                }
            } else {
                // Other plots fetch their index value synchronously (request, execute, process)
                // before applying the chart's current mode. They then refresh the parent's plot
                // option variables.
                var requestGroup = new DataRequestGroup();
                RequestIndexValue(requestGroup);
                _state.DataFetcher.Execute(requestGroup);
                ProcessIndexValue(requestGroup);
                ApplyCurrentDataMode(parent.DataMode);
                parent.UpdatePlotOptionVariables();
            }
        }


        /// <summary>
        /// Series reporting GetIndex are indexed and their axis is recorded in m_iIndexAxis; series
        /// flagged by GetHide are hidden. The rest return to absolute if they were indexed or
        /// relative. Automatic axis placement runs whenever GetAxisSelectionType is false.
        /// </summary>
        private void Index(bool forTemplate = false) {
            _mode = DataMode.IND_MODE;

            ApplyRelativeBenchmarkRelativeId();

            var isAnySeriesIndex = false;

            foreach (var series in GetPrimarySeriesList()) {
                if (series.GetIndex()) {
                    isAnySeriesIndex = true;
                    series.Index(Name, forTemplate);
                    if (!series.GetAxisSelectionType()) {
                        DoAxisDetermination(series);
                    }
                    m_iIndexAxis = series.GetAxis();
                } else if (series.GetHide()) {
                    series.Hide();
                } else {
                    if (series.GetMode() == DataMode.IND_MODE || series.GetMode() == DataMode.REL_MODE) {
                        series.Absolute(forTemplate);
                    }
                    if (!series.GetAxisSelectionType()) {
                        DoAxisDetermination(series);
                    }
                }
            }

            // The reference line goes on the last indexed series' axis, and only when at least one
            // series was indexed. Example: indexed series on axes 1 then 2 put the line on axis 2.
            if (isAnySeriesIndex && m_iIndexAxis > 0) {
                AddRefLine(m_iIndexAxis);
            }
        }

        /// <summary>
        /// Follows the same flow as Index, except that m_iIndexAxis changes only when the relative
        /// series' axis was chosen automatically. A manually placed series leaves the earlier value
        /// in place.
        /// </summary>
        private void Relative(bool bypassRevertToLine = false, bool forTemplate = false) {
            _mode = DataMode.REL_MODE;

            ApplyRelativeBenchmarkRelativeId();

            var anySeriesRelative = false;
            foreach (var series in GetPrimarySeriesList()) {
                if (series.GetRelative()) {
                    anySeriesRelative = true;
                    series.Relative(Name, bypassRevertToLine, forTemplate);
                    if (!series.GetAxisSelectionType()) {
                        DoAxisDetermination(series);
                        m_iIndexAxis = series.GetAxis();
                    }
                } else if (series.GetHide()) {
                    series.Hide();
                } else {
                    if (series.GetMode() == DataMode.REL_MODE || series.GetMode() == DataMode.IND_MODE) {
                        series.Absolute(forTemplate);
                    }
                    if (!series.GetAxisSelectionType()) {
                        DoAxisDetermination(series);
                    }
                }
            }
            if (anySeriesRelative && m_iIndexAxis > 0) {
                AddRefLine(m_iIndexAxis);
            }
        }

        /// <summary>
        /// Returns true as soon as one primary series has at least one comp and is indexable.
        /// </summary>
        public bool HasCompAndIndexable() {
            foreach (var series in GetPrimarySeriesList()) {
                if (series.CompsManager.CompCount > 0 && series.IsIndexable) {
                    return true;
                }
            }
            return false;
        }

        /// <summary>
        /// Returns whether the plot's mode changed. Example: an absolute plot whose series gained
        /// an indexable comp is indexed and returns true; a second run returns false. The default
        /// plot also pushes the chosen mode to the parent chart.
        /// </summary>
        private bool IndexOnComps(bool forTemplate = false) {
            var needEmit = false;
            var parent = Parent as ICS_PriceChart;
            if (parent == null) {
                throw new InvalidOperationException("Datamode only applies to plots of price charts");
            }
            if (HasCompAndIndexable()) {
                if (_mode != DataMode.IND_MODE) {
                    needEmit = true;
                }
                Index(forTemplate);
                if (this == parent.DefaultPlot) {
                    parent.SetDataMode(DataMode.IND_MODE, forTemplate);
                }
            } else {
                if (_mode != DataMode.ABS_MODE) {
                    needEmit = true;
                }
                Absolute(forTemplate);
                if (this == parent.DefaultPlot) {
                    parent.SetDataMode(DataMode.ABS_MODE, forTemplate);
                }
            }
            return needEmit;
        }

        /// <summary>
        /// Relative IDs are active in relative mode, or whenever the chart's top panel is enabled
        /// regardless of mode.
        /// </summary>
        private bool RelativeIdActive() {
            return _mode == DataMode.REL_MODE || _state.GetIcsChart().IsTopPanelEnabled;
        }

        /// <summary>
        /// RelativeID follows the chart's primary ticker while active and is cleared otherwise.
        /// Each mode routine calls this right after setting _mode.
        /// </summary>
        private void ApplyRelativeBenchmarkRelativeId() {
            if (RelativeIdActive()) {
                RelativeBenchmarks.RelativeID = _state.GetIcsChart().PrimaryTicker; 
            } else {
                RelativeBenchmarks.RelativeID = string.Empty;
            }
        }

        /// <summary>
        /// Every primary series is made absolute. ResetRefLine then clears the reference value
        /// unless some child series is still indexed or relative.
        /// </summary>
        private void Absolute(bool forTemplate = false) {
            _mode = DataMode.ABS_MODE;
            ApplyRelativeBenchmarkRelativeId();

            foreach (var series in GetPrimarySeriesList()){
                series.Absolute(forTemplate);
                if (!series.GetAxisSelectionType()) {
                    DoAxisDetermination(series);
                }
            }
            ResetRefLine();
        }

        /// <summary>
        ///     Just add a reference line to the plot.
        /// </summary>
        public void AddRefLine(int axis) {
            // The reference value is 0 unless the relative settings use the index value and date,
            // in which case it is the effective calculated index value.
            var refValue = 0.0d;
            if (EffectiveDataModeInfo.RelativeInfo.ValueType == RelativeValueType.UseIndexValueAndDate) {
                refValue = EffectiveCalculatedIndexValue;
            }

            // Axis 1 or lower uses the bare YReference and YReferenceLine names; axis 2 gives
            // Y2Reference and Y2ReferenceLine.
            var axName = "";
            if (axis > 1) {
                axName = axis.ToString();
            }
            var yRef = new StringBuilder("Y").Append(axName).Append("Reference");
            var yRefLine = new StringBuilder("Y").Append(axName).Append("ReferenceLine");

            ObjectAttributes.ChangeUserAttribute(yRef.ToString(), refValue.ToString(CultureInfo.InvariantCulture));
            ObjectAttributes.ChangeUserAttribute(yRefLine.ToString(), "true");

            IList<string> attributeChanges = new List<string>();

            // The builders are extended only after their plain names were recorded. The chart
            // therefore receives strings such as Y2Reference=100 and Y2ReferenceLine=true, while
            // the user attributes hold the bare name with its value.
            attributeChanges.Add(yRef.Append("=").Append(refValue.ToString(CultureInfo.InvariantCulture)).ToString());
            attributeChanges.Add(yRefLine.Append("=true").ToString());
            _state.GetChart().SetAttributes(Name, SetFlags.SET_NO_FLAGS | SetFlags.SET_APP_FLAGS, attributeChanges);
        }

        /// <summary>
        /// Just reset a reference line on the plot.
        /// </summary>
        public void ResetRefLine() {

            //here's the goal.  We are reseting the reference line.  We should do so if
            //and only if there are no series set to mode index or mode relative
            //this means we have to iterate through the series inside us to check
            //if we are or not.
            foreach (var series in GetAllChildSeries()) {
                if (series.GetMode() == DataMode.IND_MODE || series.GetMode() == DataMode.REL_MODE) {
                    return;
                }
            }

            // The name follows m_iIndexAxis from the last index or relative pass. Only the
            // reference value is zeroed; the ReferenceLine flag keeps its value.
            var axName = string.Empty;
            if (m_iIndexAxis > 1) {
                axName = m_iIndexAxis.ToString();
            }
            var yRef = new StringBuilder("Y").Append(axName).Append("Reference");

            ObjectAttributes.ChangeUserAttribute(yRef.ToString(), "0");
            IList<string> attributeChanges = new List<string>();
            attributeChanges.Add(yRef.Append("=0").ToString());
            _state.GetChart().SetAttributes(Name, SetFlags.SET_NO_FLAGS | SetFlags.SET_APP_FLAGS, attributeChanges);
        }

        #endregion



        /// <summary>
        /// Goes through the private PlotNumber setter, so observers of PlotNumber see the change;
        /// the FDS stats tag is also built from this number.
        /// </summary>
        public void IncrementPlotNum() {
            var plotNum = PlotNumber;
            PlotNumber = plotNum + 1;
        }

        public void DecrementPlotNum() {
            var plotNum = PlotNumber;
            PlotNumber = plotNum - 1;
        }

        /// <summary>
        /// Counts from 1 over non-null series whose IsPlotEnumerable is true. Example: in [drawing,
        /// A, null, B], B gives 2; a series outside that count returns -1.
        /// </summary>
        public int GetSeriesNum(ICS_Series series) {
            var num = 0;
            foreach (var currSeries in this.Series) {
                if ((currSeries != null) && (currSeries.IsPlotEnumerable)) {
                    num += 1;
                    if (currSeries == series) {
                        return num;
                    }
                }
            }
            return -1;
        }

        /// <summary>
        ///     Computes the data tooltip for this plot.
        /// </summary>
        public override string Tooltip {
            // Joins the tooltips of visible primary series with no separator and caches the result
            // in _tooltip on every read.
            get {
                var sb = new StringBuilder();
                foreach (var series in GetPrimarySeriesList().Where(x => x.IsSeriesVisible)) {
                    sb.Append(series.Tooltip);
                }
                return _tooltip = sb.ToString();
            }
        }

        /// <summary>
        /// The factor is recorded in the user attributes as well as sent to the chart, so the bulk
        /// push in ProcessUpdate resends the same value.
        /// </summary>
        public void SetPlotGap(bool showGap) {
            var factor = showGap ? "0.97" : "1";
            ObjectAttributes.ChangeUserAttribute("maxXPlotFactor", factor);
            _state.GetChart().SetAttribute<string>(Name, SetFlags.None, "maxXPlotFactor", factor);
        }
        public void SetClipSubPlot(bool clipSubPlot)
        {
            // Stored locally as the text "True" or "False", while the chart receives a bool.
            ObjectAttributes.ChangeUserAttribute("ClipSubPlot", clipSubPlot ? "True" : "False");
            _state.GetChart().SetAttribute<bool>(Name, SetFlags.None, "ClipSubPlot", clipSubPlot);
        }

        /// <summary>
        /// Re-applies parameters to series already indexed or relative, including series outside
        /// the primary list. The reference line is refreshed on m_iIndexAxis when a series is
        /// indexed, or when a relative series uses the index value and date.
        /// </summary>
        public void UpdateIndexParams() {
            bool updateRefLine = false;
            foreach (var series in GetAllChildSeries())
            {
                if (series.GetMode() == DataMode.IND_MODE) {
                    series.Index(Name, false);
                    updateRefLine = true;
                } else if (series.GetMode() == DataMode.REL_MODE) {
                    if (EffectiveDataModeInfo.RelativeInfo.ValueType == RelativeValueType.UseIndexValueAndDate) {
                        updateRefLine = true;
                    }
                    series.Relative(this.Name, false);
                }
            }
            if (updateRefLine) {
                AddRefLine(this.m_iIndexAxis);
            }
        }




        /// <summary>
        /// After construction this changes only through IncrementPlotNum and DecrementPlotNum.
        /// </summary>
        internal int PlotNumber
        {
            get { return _plotNumber.Value; }
            private set { _plotNumber.Value = value; }
        }
        #endregion Python Methods
    
        /// <summary>
        /// Returns the given series unchanged when it is not editable, when its behaviour already
        /// matches, or when the technical parameter check fails. Only otherwise is a copy built and
        /// swapped in.
        /// </summary>
        public ICS_Series ReplaceSeries(ICS_Series originalSeries, SeriesInfo seriesInfo, IList<string> attrs) {
            // Don't replace the series if the original can't (or shouldn't) be edited.
            if (!originalSeries.IsEditable) {
                return originalSeries;
            }

            var currentBehaviorId = originalSeries.SeriesBehavior;
            var newBehaviorId = seriesInfo.Behavior;
            if (currentBehaviorId.Equals(newBehaviorId)) {
                return originalSeries;
            }
            if (!TechnicalParametersHelper.CheckTechnicalParameters(seriesInfo.Behavior.TechnicalParameter, _state.Wrapper, _state.ServiceProvider.GetServiceOrThrow<IMessenger>(), Log, seriesInfo.getSeriesId())) {
                return originalSeries;
            }
            var replaceSeries = ICS_Factories.CopySeriesObject(_state, originalSeries, seriesInfo, attrs);
            ReplaceSeriesImpl(originalSeries, replaceSeries);

            // Comps are paired by position, so the replacement must have at least as many comps as
            // originalSeries.
            var originalComps = originalSeries.GetComps();
            var replaceComps = replaceSeries.GetComps();
            replaceSeries.CopySeriesState(originalSeries);
            if (replaceSeries.IsComparable) {
                var numComps = originalComps.Count;
                var newLabelFormatString = String.Empty;
                if (numComps > 0) {
                    var behavior = replaceSeries.SeriesBehavior;
                    string label;
                    behavior.FdsChartAttributes.TryGetValue("Label", out label);
                    // The label mask is formatted with the behaviour's Label attribute, which is
                    // null when absent. It is applied to the new series and each comp only when
                    // the result is non-empty.
                    newLabelFormatString = string.Format(behavior.MultipleIdentifierLabelMask, label);
                    if (!string.IsNullOrEmpty(newLabelFormatString)) {
                        replaceSeries.LabelFormatString = newLabelFormatString;
                    }
                }

                for (int i = 0; i < numComps; i++) {
                    ReplaceSeriesImpl(originalComps[i], replaceComps[i]);
                    if (!string.IsNullOrEmpty(newLabelFormatString)) {
                        replaceComps[i].LabelFormatString = newLabelFormatString;
                    }
                }
            }

            // Need to refire of data after we have updated the series types
            if (originalSeries.IsComparable != replaceSeries.IsComparable) {
                // A change in comparability re-runs the IndexComps logic, so the plot can flip
                // between index and absolute. These calls do nothing unless the selection is
                // IndexComps.
                if (replaceSeries.IsIndexable) {
                    ApplyIndexModeForIndexOnCompMode();
                } else {
                    ApplyAbsoluteModeForIndexOnCompMode();
                }
            }
            
            
            // The current mode is then re-applied so the new series take part in it, and the chart
            // is told the collection changed.
            ReApplyCurrentDataModeForSeriesModeChange();
            _state.GetIcsChart().RaiseSeriesCollectionUpdated();
            return replaceSeries;
        }

        /// <summary>
        /// The new series is placed at originalSeries' index following the internal AddChild rules;
        /// when the old series was last, that becomes an append. The remove and the add each raise
        /// the collection change event unless a batch is frozen.
        /// </summary>
        private void ReplaceSeriesImpl(ICS_Series originalSeries, ICS_Series newSeries) {
            var originalIndex = Series.IndexOf(originalSeries);
            if (originalIndex < 0) {
                throw new InvalidOperationException(originalSeries.Name + " does not exist");
            }

            RemoveChildAt(originalIndex);
            AddChild(newSeries, originalIndex);

            // Dispose of the originalSeries series
            // Dispose of the original data and remove it from the keep alive
            foreach (var data in originalSeries.DataGroup.DataSet.WhereNotNull()) {
                data.Dispose();
            }

            //Remove group from original and new series
            _state.GetIcsChart().ReplaceSeries(originalSeries, newSeries);
            // After the chart swaps the series, the old group is dissolved: each member's
            // SeriesGroup is cleared before the group itself is emptied.
            var originalSeriesGroup = originalSeries.SeriesGroup;
            if (originalSeriesGroup != null) {
                var series = originalSeriesGroup.Series;
                foreach (var seriesInGroup in series) {
                    seriesInGroup.SeriesGroup = null;
                }
                originalSeriesGroup.Clear();
            }



			//remove the series object property from the existing series and add it to the new one.			
            _state.GetPropertyLibrary().SeriesProperties.RemoveSeries(originalSeries);
            // Registration happens here because the internal AddChild overload does not add series
            // to the property library.
            _state.GetPropertyLibrary().SeriesProperties.AddSeries(newSeries);

            // The new series' style, build and user attributes are sent to the chart in that
            // order.
            _state.GetChart().SetAttributes(newSeries.Name, SetFlags.SET_NO_FLAGS | SetFlags.SET_APP_FLAGS, newSeries.ObjectAttributes.GetStyleAttributes());
            _state.GetChart().SetAttributes(newSeries.Name, SetFlags.SET_NO_FLAGS | SetFlags.SET_APP_FLAGS, newSeries.ObjectAttributes.GetBuildAttributes());
            _state.GetChart().SetAttributes(newSeries.Name, SetFlags.SET_NO_FLAGS | SetFlags.SET_APP_FLAGS, newSeries.ObjectAttributes.GetUserAttributes());
        }

        /// <summary>
        /// A subclass returning false turns SetFdsStats and RemoveFdsStats into no-ops.
        /// </summary>
        protected virtual bool SupportsFdsStats { get { return true; } }

        /// <summary>
        /// Appends a tag made from P{PlotNumber}_S1_FDS_STATS (P2_S1_FDS_STATS for plot 2) to the
        /// header label at pos, and enables the header label. Nothing is added when the tag is
        /// already present, so repeated calls change nothing. Changes are appended to attrs for the
        /// caller, and only the label value is mirrored into the user attributes.
        /// </summary>
        public void SetFdsStats(LabelPosition pos, ref List<ChartAttribute> attrs) {
            if (!SupportsFdsStats) {
                return;
            }
            var attr = ChartWrapper.GetLabelAttribute(Name, LabelLocation.Header, pos);
            string currentAttrValue;
            if (!ObjectAttributes.TryGetAttributeValue(attr.AttributeName, out currentAttrValue)) {
                currentAttrValue = String.Empty;
            }
            var pattern = Util.MakeTag(string.Format("P{0}_" + "S1_" + "FDS_STATS", PlotNumber));
            if (currentAttrValue.Contains(pattern)) {
                return;
            }
            attr.AttributeValue = currentAttrValue + pattern;

            attrs.Add(attr);

            var plotStatsAttr = new ChartAttribute {  ObjectName = Name, AttributeName = LabelLocation.Header.GetAttribute<FdsAttribute>().FdsAttributeName, AttributeValue = "True"};

            attrs.Add(plotStatsAttr);

            ObjectAttributes.ChangeUserAttribute(attr.AttributeName, attr.AttributeValue);

        }

        /// <summary>
        /// Removes every occurrence of the plot's stats tag from the header label. The header flag
        /// set by SetFdsStats is left as it is, and nothing is added to attrs when the tag is
        /// absent.
        /// </summary>
        public void RemoveFdsStats(LabelPosition pos, ref List<ChartAttribute> attrs) {
            if (!SupportsFdsStats) {
                return;
            }
            var attr = ChartWrapper.GetLabelAttribute(Name, LabelLocation.Header, pos);
            string currentAttrValue;
            if (!ObjectAttributes.TryGetAttributeValue(attr.AttributeName, out currentAttrValue)) {
                currentAttrValue = String.Empty;
            }
            var pattern = Util.MakeTag(string.Format("P{0}_" + "S1_" + "FDS_STATS", PlotNumber));
            if (!currentAttrValue.Contains(pattern)) {
                return;
            }

            attr.AttributeValue = currentAttrValue.Replace(pattern, string.Empty);
            attrs.Add(attr);
            ObjectAttributes.ChangeUserAttribute(attr.AttributeName, attr.AttributeValue);
        }

        /// <summary>
        /// With series present, every visible series must be intraday; if none is visible, All over
        /// the empty set yields true. Without series, the chart's frequency type decides.
        /// </summary>
        private bool ComputeIsIntraday() {
            if (Series.Any()) {
                return Series.Where(s => s.IsSeriesVisible).All(s => s.IsIntradayMode);
            }
            return _state.GetIcsChart().Frequency.Type == FrequencyType.Intraday;
        }

        public virtual bool CanBeModifiedByUser
        {
            get { return true; }
        }


        /// <summary>
        /// A valid index whose slot holds a series inserts before it, and a null slot at an index
        /// above 0 is overwritten. Anything else appends: -1, index 0 on a null slot, or an index
        /// past the end. Example: with [A, null, B], index 1 replaces the null with the child.
        /// </summary>
        internal void AddChild(ICS_Series child, int index) {
            if (child != null) {
                child.Parent = this;
            }

            if (index >= 0 && index < Series.Count && Series[index] != null) {
                _series.Insert(index, child);
            } else if (index > 0 && index < Series.Count){
                _series[index] = child;
            } else {
                _series.Add(child);
            }
        }
        /// <summary>
        /// Unlike the internal overload, this subscribes to the child's property changes and
        /// registers it with the property library; child must not be null.
        /// </summary>
        public void AddChild(ICS_Series child) {
            AddChild(child, -1);
            child.PropertyChanged += OnSeriesEvent;
            if (child.SupportsSeriesProperty) {
                _state.GetPropertyLibrary().SeriesProperties.AddSeries(child);
            }
        }

        /// <summary>
        /// Removes only the first series whose name matches ordinally, and stops before the loop
        /// can see the changed collection. A blank name does nothing.
        /// </summary>
        internal void RemoveChild(string childName) {
            if (string.IsNullOrWhiteSpace(childName)) { return; }

            foreach (var series in Series) {
                if (series.Name.Equals(childName, StringComparison.Ordinal)) {
                    _series.Remove(series);
                    break;
                }
            }
        }

        internal void RemoveChildAt(int index) {
            if (index < 0 || index >= Series.Count) {
                throw new ArgumentOutOfRangeException("index");
            }
            _series.RemoveAt(index);
        }

        /// <summary>
        /// Each series' own children come before the series itself, and are collected only when the
        /// series has data in its DataSet.
        /// </summary>
        internal IList<ICS_Object> GetAllChildrenObjects() {
            var childrenObjects = new List<ICS_Object>();
            ApplyActionToNonNullSeries(series => {
                if (series.DataGroup.DataSet.Any()) {
                    childrenObjects.AddRange(series.GetAllChildrenObjects());
                }
                childrenObjects.Add(series);
            });
            return childrenObjects;
        }

        /// <summary>
        /// The children's requests are queued before the plot's own attribute request.
        /// </summary>
        internal override void RequestAttributePropsUpdate(DataRequestGroup fqlRequests, bool updateChildren) {

            if (updateChildren) {
                ApplyActionToNonNullSeries(series => series.RequestAttributePropsUpdate(fqlRequests, true));
            }
            ObjectAttributes.RequestUpdate(fqlRequests);
        }

        internal override void ProcessAttributePropsUpdate(DataRequestGroup fqlRequests, bool updateChildren)
        {
            ProcessAttributePropsUpdateHelper(fqlRequests, updateChildren);
        }

        /// <summary>
        /// Processing order matches RequestAttributePropsUpdate, with children first and the plot's
        /// own attributes last.
        /// </summary>
        internal void ProcessAttributePropsUpdateHelper(DataRequestGroup fqlRequests, bool updateChildren) {
            if (updateChildren) {
                ApplyActionToNonNullSeries(series => series.ProcessAttributePropsUpdateHelper(fqlRequests, true));
            }
            ObjectAttributes.ProcessUpdate(fqlRequests);
        }

        /// <summary>
        /// The children's references come first, then this plot if its own attributes reference the
        /// property.
        /// </summary>
        internal List<ICS_Object> GetPropertyReferencedObjects(FdsChartProperty property, bool countChildren){
            var objectReferences = new List<ICS_Object>();
            if (countChildren) {
                ApplyActionToNonNullSeries(series => objectReferences.AddRange(series.GetPropertyReferencedObjects(property, true)));
            }
            if(ObjectAttributes.IsPropertyReferenced(property)){
                objectReferences.Add(this);
            }

            return objectReferences;
        }

        internal void ReparseProperties() {
            ApplyActionToNonNullSeries(series => series.ReparseProperties());
            ObjectAttributes.ReparseProperties();
        }

        internal void ReplaceV1CompSeriesPropertiesWithV2() {
            ApplyActionToNonNullSeries(series => series.ReplaceV1CompSeriesPropertiesWithV2());
            ObjectAttributes.ReplaceV1CompSeriesPropertiesWithV2();
        }

        /// <summary>
        /// Returns the attributes cleared from the children first and then from this plot.
        /// </summary>
        internal List<ChartAttribute> ClearAllAttributesProperties(bool clearChildren){
            var attributes = new List<ChartAttribute>();
            if (clearChildren) {
                ApplyActionToNonNullSeries(series => attributes.AddRange(series.ClearAllAttributesProperties(true)));
            }
            attributes.AddRange(ObjectAttributes.ClearAllAttributes());

            return attributes;
        }

        /// <summary>
        /// Re-attaches every non-null series to this plot and re-registers its series properties,
        /// the same registration the public AddChild performs.
        /// </summary>
        internal void SetChildrensParent() {
            ApplyActionToNonNullSeries(series =>
            {
                series.Parent = this;
                if (series.SupportsSeriesProperty)
                {
                    _state.GetPropertyLibrary().SeriesProperties.AddSeries(series);
                }
            });
        }

        /// <summary>
        /// A deferred query over the live collection, so each enumeration sees the current series.
        /// </summary>
        private IEnumerable<ICS_Series> NonNullSeries
        {
            get { return Series.Where(series => series != null); }
        }

        private void ApplyActionToNonNullSeries(Action<ICS_Series> action) {
            foreach (var series in NonNullSeries)
            {
                action(series);
            }
        }


        /// <summary>
        ///     Gets a list of the names of all children.
        /// 
        ///     This include Objects already in the Chart that is being represented by 
        ///     this instance of icsObject, and the children specified that aren't yet 
        ///     created.  This is needed for ADDOBJECT.
        /// </summary>
        /// <param name="internalOnly">Whether or not to check external children.</param>
        /// <returns>A sequence of children for this plot.</returns>
        internal IList<string> GetChildrenNames(bool internalOnly) {
            // Null series keep their position as empty strings, so names line up with collection
            // indices. With internalOnly false, the chart's Children attribute is appended without
            // removing duplicates.
            var children = new List<string>();
            foreach (var series in Series) {
                if (series == null) {
                    children.Add(String.Empty);
                } else {
                    children.Add(series.Name);
                }
            }

            if (internalOnly == false) {
                var chartChildren = _state.GetChart().GetAttribute<List<string>>(Name, GetFlags.GET_NO_FLAGS, FdsChartConstants.Children);
                if (chartChildren != null) {
                    children.AddRange(chartChildren);
                }
            }
            return children;
        }

        /// <summary>
        /// Holds the plot's relative benchmark selection in single-active mode; its events feed
        /// OnRelativeTickersChanged and OnRelativeBenchmarkSelectionsModified.
        /// </summary>
        public BenchmarkIdentifiersManager RelativeBenchmarks { get; private set; }

        /// <summary>
        ///     Notifies subscribers of the <see cref="RelativeBenchmark" /> property has changed.
        /// </summary>
        public event EventHandler<RelativeBenchmarkChangedEventArgs> RelativeBenchmarkChanged;

        /// <summary>
        ///     Notifies subscribers when the selection state for the relative benchmark has changed.
        /// </summary>
        public event EventHandler<BenchmarkSelectionsChangedEventArgs> RelativeBenchmarkSelectionsChanged;

        /// <summary>
        ///     Gets the active relative benchmark.
        /// </summary>
        public string RelativeBenchmark {
            get { return _relativeBenchmark.Value; }
            private set { _relativeBenchmark.Value = value; }
        }

        public void SetBenchmarks(IList<BenchmarkIdentifierInfo> benchmarks) {
            RelativeBenchmarks.SetBenchmarks(benchmarks, TickersChangedRemovalType.None);
        }

        /// <summary>
        ///     Notifies subscribers when the active relative benchmark has changed.
        /// </summary>
        private void OnRelativeTickersChanged(Object sender, TickersChangedEventArgs e) {
            // The first active identifier becomes the benchmark, or an empty string when none is
            // active.
            var newBenchmark = e.IdState.ActiveIdentifiers.FirstOrDefault() ?? string.Empty;
            RelativeBenchmark = newBenchmark;
            var parent = Parent as ICS_PriceChart;
            if (parent != null) {

                // For price charts, the processor is flagged for a benchmark update. If the new
                // benchmark differs from the relative ticker, RelativeInfo is rebuilt with the
                // same calculation type and the new ticker, keeping the selection and index info,
                // and is applied through SetDataMode.
                parent.PcmProcessor.NeedBenchmarkUpdate = true;
                //if the new benchmark and the currently selected benchmark are different
                //we need to update our dataMode
                if (newBenchmark != DataModeInfo.RelativeInfo.CustomTicker) {
                    RelativeInfo newRelativeInfo;
                    switch (DataModeInfo.RelativeInfo.ValueType) {
                        case RelativeValueType.DivideByBenchmark:
                            newRelativeInfo = RelativeInfo.DivideByBenchmark(newBenchmark);
                            break;
                        case RelativeValueType.SubtractbyBenchmark:
                            newRelativeInfo = RelativeInfo.SubtractBenchmark(newBenchmark);
                            break;
                        case RelativeValueType.UseIndexValueAndDate:
                            newRelativeInfo = RelativeInfo.UseIndex(newBenchmark);
                            break;
                        default:
                            throw new InvalidOperationException("Invalid relative calculation");
                    }
                    var dataModeInfo = PlotDataModeInfo.CreatePlotDataInfo(DataModeInfo.DataModeSelection,
                                                                           DataModeInfo.IndexInfo,
                                                                           newRelativeInfo);
                    SetDataMode(dataModeInfo);
                }
            }
            // The handler is copied to a local variable so that an unsubscribe between the null
            // check and the call cannot cause a null invocation.
            var evhandler = RelativeBenchmarkChanged;
            if (evhandler != null) {
                evhandler(this, new RelativeBenchmarkChangedEventArgs(RelativeBenchmark, e.IdState));
            }
        }

        /// <summary>
        ///     Notifies subscribers when the state of relative benchmark selections has changed.
        /// </summary>
        private void OnRelativeBenchmarkSelectionsModified(Object sender, BenchmarkSelectionsChangedEventArgs e) {
            // Forwards the manager's event with this plot as the sender.
            var evhandler = RelativeBenchmarkSelectionsChanged;
            if (evhandler != null) {
                evhandler(this, e);
            }
        }


        #endregion
    }
}
