/*
 * Models one chart series as an abstract base: it owns a data group of ICS_Data children and many
 * observable or computed properties (label, description, ticker, frequency, dates, currency, axis,
 * visibility, colour setting), and it pushes attributes to the chart through _state.GetChart().
 * Most setters also forward the change to CompsManager so that comparison series follow their
 * parent. An update cycle runs RequestUpdate, which queues FQL requests for active children, then
 * ProcessUpdate. ProcessUpdate takes a new data-channel id, processes the children, raises a full
 * replace of data points, and ends in ReconcileDataAttributesRequested or
 * DrawStyleChangeCompleted. Index, Relative, Absolute and Hide switch m_Mode and apply a copy of
 * one transformation to each transformable child. The constructor builds these pieces in an order
 * that later steps rely on.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.ComponentModel;
using System.Diagnostics;
using System.Diagnostics.Contracts;
using System.Globalization;
using System.Linq;
using System.Text;
using System.Windows.Media;
using System.Xml;
using BelreVo.Interop.WelleDorUnicode;
using BelreVo.Platform.Application.ICS.Application.Services;
using BelreVo.Platform.Application.ICS.Core;
using BelreVo.Platform.Application.ICS.Core.IEnumerableExtensions;
using BelreVo.Platform.Application.ICS.General;
using BelreVo.Platform.Application.ICS.General.ChartTypeBehavior;
using BelreVo.Platform.Application.ICS.General.Drawings;
using BelreVo.Platform.Application.ICS.General.EaTorvozoService;
using BelreVo.Platform.Application.ICS.General.FetcherCache.TickerMetadata;
using BelreVo.Platform.Application.ICS.General.TradingRecord;
using BelreVo.Platform.Application.ICS.General.Utilities;
using BelreVo.Platform.Application.ICS.ICS_Data_Fetcher;
using BelreVo.Platform.Application.ICS.ICS_Data_Fetcher.EconAnalysis;
using BelreVo.Platform.Application.ICS.Model.Axis;
using BelreVo.Platform.Application.ICS.Model.ChartBasicObjects;
using BelreVo.Platform.Application.ICS.Model.ChartBasicObjects.Attribute;
using BelreVo.Platform.Application.ICS.Model.ChartBasicObjects.Data;
using BelreVo.Platform.Application.ICS.Model.ChartBasicObjects.Data.Transformation;
using BelreVo.Platform.Application.ICS.Model.ChartBasicObjects.Series;
using BelreVo.Platform.Application.ICS.Model.DataDefinition;
using BelreVo.Platform.Application.ICS.Model.Drawings;
using BelreVo.Platform.Application.ICS.Model.FdsChart;
using BelreVo.Platform.Application.ICS.Model.HorizontalZoom;
using BelreVo.Platform.Application.ICS.Model.Logging;
using BelreVo.Platform.Application.ICS.Model.Perquency;
using BelreVo.Platform.Application.ICS.Model.Property;
using BelreVo.Platform.Application.ICS.Model.SeriesColorSettings;
using BelreVo.Platform.Application.ICS.Model.SeriesMathandTransforms;
using BelreVo.Platform.Application.ICS.Model.Services;
using BelreVo.Platform.Application.ICS.Model.TechnicalParameters;
using BelreVo.Platform.Application.ICS.Utilities;
using BelreVo.Platform.ApplicationInterface;
using log4net;
using ChartTypeSeriesBehavior = BelreVo.Platform.Application.ICS.General.ChartTypeBehavior.SeriesBehavior;
using SeriesBehavior = BelreVo.Platform.Application.ICS.Model.ChartBasicObjects.Series.SeriesBehavior;
using EnumExtensionMethods = BelreVo.Platform.Application.ICS.Core.EnumExtensionMethods;

namespace BelreVo.Platform.Application.ICS.Model
{
    /// <summary>
    /// the series abstract class
    /// </summary>
    public abstract class ICS_Series : ICS_Object, ISingleDimensionAttributes
    {
        /// <summary>
        /// Shared by all series instances; it records attribute mismatches found during
        /// reconciliation and warnings when a data-mode change finds no Y data.
        /// </summary>
        private static readonly ILog Log = LogManager.GetLogger(typeof (ICS_Series));

        private static EnvironmentFlag tranformAllData = new EnvironmentFlag("ICS_ENABLE_OHLC_TRANSFORMATIONS");

        /// <summary>
        /// Entries are upper-cased when the set is built, and AddFqlVariableOverrides upper-cases
        /// each incoming key before the lookup, so the check ignores case. varCCY and varFRQ are
        /// also the names FormulaContains searches for in the constructor to decide currency and
        /// frequency support.
        /// </summary>
        private static readonly ISet<string> _forbiddenFqlVariableOverrideKeys = new HashSet<string>
        {
            "varSD".ToUpperInvariant(),
            "varED".ToUpperInvariant(),
            "varCCY".ToUpperInvariant(),
            "varFRQ".ToUpperInvariant()
        };

        /// <summary>
        /// These strings name observable properties and their change notifications. ComputeProperty
        /// dependencies and external listeners match on them, so renaming one silently cuts those
        /// links.
        /// </summary>
        public static readonly string DescriptionPropertyName = "Description";
        public static readonly string AxisPropertyName = "Axis";
        public static readonly string IsRelablePropertyName = "IsRelable";
        public static readonly string IsIndexablePropertyName = "IsIndexable";
        public static readonly string IsComparablePropertyName = "IsComparable";
        public static readonly string IsHideInRelAndIndPropertyName = "IsHideInRelAndInd";
        public static readonly string SeriesTickerPropertyName = "SeriesTicker";
        public static readonly string SourceFrequenciesPropertyName = "SourceFrequencies";
        public static readonly string ConversionmethodPropertyName = "ConversionMethod";
        public static readonly string DistributionMethodPropertyName = "DistributionMethod";
        public static readonly string NAHandlingMethodPropertyName = "NAHandlingMethod";
        public static readonly string MnemonicPropertyName = "Mnemonic";

        /// <summary>
        /// Declared const rather than static readonly, so they can be used wherever a compile-time
        /// constant is required; they serve the same role as the strings above.
        /// </summary>
        public const string SeriesGroupPropertyName = "SeriesGroup";
        public const string ChartTypeBehaviorPropertyName = "ChartTypeBehavior";
        public const string StartDatePropertyName = "StartDate";
        public const string EndDatePropertyName = "EndDate";
        public const string ColorSettingPropertyName = "ColorSetting";
        public const string SupportedColorSettingTypesPropertyName = "SupportedColorSettingTypes";
        public const string IsIntradayModePropertyName = "IsIntradayMode";
        public const string IsTickModePropertyName = "IsTickMode";

        /// <summary>
        /// m_originalSeriesInfo keeps the SeriesInfo handed to the constructor and is what
        /// GetDefaultSeriesInfo and GetMenuInfo read. m_seriesInfo is a separate object built from
        /// it, and SetCompare, SetIndex and SetRelative mutate only m_seriesInfo.
        /// </summary>
        protected SeriesInfo m_originalSeriesInfo;
        protected SeriesInfo m_seriesInfo;

        /// <summary>
        /// Holds the one child whose data source id equals the behaviour's primary data source id.
        /// The constructor picks it with SingleOrDefault, so it is null when no child matches.
        /// </summary>
        private readonly ICS_Data _dataWithPrimaryId;
        /// <summary>
        /// Both flags are fixed once in the constructor, from whether the series formula or any
        /// non-colour child's FQL contains varCCY or varFRQ. They are never recomputed, even if the
        /// formula changes later.
        /// </summary>
        private readonly bool _supportsCurrency;
        private readonly bool _supportsFrequency;

        /// <summary>
        /// These plain strings are written to the chart as DESCRIPTION-like attributes: m_sUnits,
        /// m_sTransName and m_sRelInfo become UNITS, TRANSNAME and RELINFO in AddMyselfToChart.
        /// TRANSNAME and RELINFO are then rewritten by the data-mode methods.
        /// </summary>
        protected string m_sDescription;
        protected string m_sTransName;
        protected string m_sUnits;
        protected string m_sRelInfo;

        /// <summary>
        /// Selections recorded through AddAnnotationInfo and RemoveAnnotationInfo. The menu's
        /// annotation IDs come from the chart instead (GetAnnotationMenuInfo), not from this list.
        /// </summary>
        private List<SelectedAnnotation> _annotationInfoList;
        /// <summary>
        /// Keyed by the drawing tool type's description string, with one list of drawings per type.
        /// RemoveDrawingTool deletes a key once its list becomes empty, so a present key always has
        /// at least one drawing.
        /// </summary>
        protected Dictionary<string, List<SeriesDrawingData>> m_drawingToolChildren;

        /// <summary>
        /// The period manager owns frequency and start/end dates. _frequency is bound to its
        /// Frequency property, so period-manager changes surface as this series'
        /// FrequencyPropertyName notifications, which the intraday and tick computed properties
        /// depend on.
        /// </summary>
        private readonly SeriesPeriodManager _periodManager;
        private readonly BoundProperty<FrequencySetting> _frequency;

        /// <summary>
        /// Non-empty only while comps exist on a multiple-identifier-compatible series. It stores
        /// the label from before the first comp was added, and RemoveComps restores that label once
        /// the last comp is gone.
        /// </summary>
        private string _singleIdentifierLabel;

        public abstract bool IsEditable { get; }

        public abstract bool IsDoubleClickable { get; }

        public abstract bool IsPlotEnumerable { get; }

        #region Changed Events

        #region Reconcile Data Attributes

        /// <summary>
        /// Backing field written only through the ActiveDrawStyle private setter, so that every
        /// change also recomputes the supported colour setting types.
        /// </summary>
        private IcsDrawStyle activeDrawStyle;

        /// <summary>
        /// Subscribers are held by WeakAwareEvent. TryInvoke's result tells
        /// RaiseReconcileDataAttributesRequested whether anyone handled the request.
        /// </summary>
        private readonly WeakAwareEvent<EventArgs> _reconcileDataAttributesRequested =
            new WeakAwareEvent<EventArgs>();

        internal event EventHandler<EventArgs> ReconcileDataAttributesRequested
        {
            add { _reconcileDataAttributesRequested.Add(value); }
            remove { _reconcileDataAttributesRequested.Remove(value); }
        }

        /// <summary>
        /// When no subscriber is invoked, nobody will call ReconcileDataAttributes, so the
        /// completion event is raised directly here. Either way, listeners of
        /// DrawStyleChangeCompleted still hear about the draw style after an update.
        /// </summary>
        private void RaiseReconcileDataAttributesRequested()
        {
            if (!_reconcileDataAttributesRequested.TryInvoke(this, EventArgs.Empty))
            {
                RaiseDrawStyleChangeCompleted();
            }
        }

        #endregion Reconcile Data Attributes
        #region DrawStyle Changed Event

        public IcsDrawStyle ActiveDrawStyle
        {
            get { return this.activeDrawStyle; }
            // The setter runs during construction (ActiveDrawStyle = drawStyle) before
            // _supportedColorSettingTypes is created further down. Hence the null guard: without
            // it the constructor would throw.
            private set
            {
                this.activeDrawStyle = value;
                
				if (_supportedColorSettingTypes != null)
               {
                   _supportedColorSettingTypes.Recompute();
               }
            }
         }

        private readonly WeakAwareEvent<DrawStyleChangedEventArgs> _drawStyleChangeCompleted =
            new WeakAwareEvent<DrawStyleChangedEventArgs>();

        internal event EventHandler<DrawStyleChangedEventArgs> DrawStyleChangeCompleted
        {
            add { this._drawStyleChangeCompleted.Add(value); }
            remove { this._drawStyleChangeCompleted.Remove(value); }
        }

        /// <summary>
        /// dataAttributes is keyed first by data-dimension name, then by attribute name. For every
        /// dimension of data currently on the chart that has an entry, each chart-side value is
        /// copied into the model. A difference is logged first, and a missing model value counts as
        /// a difference. Dimensions with no entry are left untouched.
        /// </summary>
        public void ReconcileDataAttributes(IDictionary<string, IDictionary<string, string>> dataAttributes)
        {
            foreach (IcsDataDimension dataDimension in DataOnFdsChart.SelectMany(data => data.DataDimensions))
            {
                string name = dataDimension.Name;

                if (dataAttributes.ContainsKey(name))
                {
                    AttributesManager objectAttributes = dataDimension.ObjectAttributes;

                    foreach (var pair in dataAttributes[name])
                    {
                        var key = pair.Key;

                        // Skip frequency attributes
                        if (key.Equals(FdsChartConstants.Frequency, StringComparison.OrdinalIgnoreCase))
                        {
                            // Frequency is compared case-insensitively and never copied back, so
                            // the model's own frequency setting is not overwritten by what the
                            // chart reports.
                            continue;
                        }

                        var newValue = pair.Value;

                        string oldValue;
                        // The mismatch test covers two cases: the model lacks the attribute
                        // (TryGetAttributeValue fails) or the strings differ by ordinal equality.
                        // For example, chart "2" against model "2.0" is logged.
                        if (!objectAttributes.TryGetAttributeValue(key, out oldValue) || (newValue != oldValue))
                        {
                            var message = string.Format(
                                "Attribute value mismatch. FC_OBJECT Name = '{0}' | Attribute Name = '{1}' | FDSChart Value = '{2}' | Model Value = '{3}'",
                                name, key, newValue, oldValue);
                            Log.Error(message);
                            LogUsageUtilities.LogAsRawValue("AttributeValueMismatch", message);
                        }

                        // Applied whether or not a mismatch was logged, so after this loop the
                        // model's user attributes equal the chart's values for every reported key
                        // except frequency.
                        objectAttributes.ChangeUserAttribute(key, newValue);
                    }
                }
            }

            // Raised even when dataAttributes is empty or matched nothing, because the caller of
            // ReconcileDataAttributesRequested relies on this completion event.
            RaiseDrawStyleChangeCompleted();
        }

        #endregion DrawStyle Changed Event
        #region DataPoints Changed Event (Data Rendering)

        /// <summary>
        /// A channel id tags every data-points and draw-style event so that listeners can relate
        /// them to one update cycle; -1 marks a series whose channel is disconnected during
        /// serialization.
        /// </summary>
        private const int DisconnectedDataChannelId = -1;
        private int _seriesDataChannelCount = 0;
        private int _seriesDataChannelId = 0;
        private int _inactiveDataChannelId;

        /// <summary>
        /// Post-increment means the first call returns 0 and leaves the count at 1, the next
        /// returns 1, and so on. ProcessUpdate calls this at the start of each cycle.
        /// </summary>
        private int GenerateSeriesDataChannelId()
        {
            _seriesDataChannelId = this._seriesDataChannelCount++;
            return _seriesDataChannelId;
        }

        /// <summary>
        /// Saves the live id and switches to -1, so events built while serializing carry the
        /// disconnected id. ReconnectDataChannelId reverses it. For example, id 4 becomes -1 with 4
        /// saved, then returns to 4.
        /// </summary>
        private void DisconnectDataChannelId()
        {
            _inactiveDataChannelId = _seriesDataChannelId;
            _seriesDataChannelId = DisconnectedDataChannelId;
        }

        private void ReconnectDataChannelId()
        {
            _seriesDataChannelId = _inactiveDataChannelId;
            _inactiveDataChannelId = DisconnectedDataChannelId;
        }
        
        private int GetSeriesChannelId()
        {
            return _seriesDataChannelId;
        }

        /// <summary>
        /// Builds the payload of DrawStyleChangeCompleted. It returns null when the active draw
        /// style maps no roles to data, and otherwise generates chart data objects for every mapped
        /// data item from the start (start point null). The primary item is identified by
        /// reference.
        /// </summary>
        public DrawStyleChangedEventArgs GenerateDrawStyleChangedEventArgs()
        {
            var primaryData = GetPrimaryDataSource();
            var roleMap = TryGetDrawStyleRoleMapOrDefault(this.ActiveDrawStyle);

            if (roleMap == null)
            {
                return null;
            }

            var dataToAddAndUpdates =
                FdsChartDataGenerator.Generate(
                    roleMap.Select(item => item.Value),
                    data => ReferenceEquals(data, primaryData),
                    null);

            // The arguments carry the current channel id, draw style, treat-as-index flag, unknown
            // chart objects, names of drawing series sharing this data, and the
            // role-to-data-source-id pairs. A receiver can therefore rebuild the series without
            // further queries.
            return new DrawStyleChangedEventArgs(
                GetSeriesChannelId(),
                this.ActiveDrawStyle,
                this.IsTreatAsIndex,
                this.UnknownFdsChartObjects,
                this.GetChildSeriesNamesSharingData(),
                roleMap
                    .Select(kvp => new KeyValuePair<string, string>(kvp.Key, kvp.Value.GetDataSourceId()))
                    .ToArray(),
                dataToAddAndUpdates);
        }

        private void RaiseDrawStyleChangeCompleted()
        {
            var eventArgs = GenerateDrawStyleChangedEventArgs();

            if (eventArgs == null)
            {
                return;
            }

            _drawStyleChangeCompleted.Invoke(this, eventArgs);
        }

        /// <summary>
        /// Like the draw-style payload, but starting at startDataPoint. It covers every data item
        /// on the chart rather than only mapped roles, and returns an empty sequence when none is
        /// on the chart.
        /// </summary>
        private IEnumerable<AddFdsChartDataObjectParameters> GenerateFdsChartDataAsOf(DataPoint startDataPoint)
        {
            var dataSources = this.DataOnFdsChart.ToArray();
            if (dataSources.Length < 1)
            {
                return Enumerable.Empty<AddFdsChartDataObjectParameters>();
            }

            var primaryData = GetPrimaryDataSource();

            return FdsChartDataGenerator.Generate(dataSources, data => ReferenceEquals(data, primaryData), startDataPoint);
        }

        /// <summary>
        /// Translates a change reported by one child into a series-level event. It finds the first
        /// affected point in the child, regenerates data from that point, and locates the same X
        /// value in the primary data. It returns null at each step that cannot be completed, so
        /// callers must check for null.
        /// </summary>
        private SeriesDataPointsChangedEventArgs GenerateSeriesDataPointsChangedEventArgs(
            ICS_Data sender, DataPointsChangedEventArgs args)
        {
            Contract.Requires(sender != null);
            Contract.Requires(args != null);

            // Scaled points are used so that the X value compared below is in the same terms as
            // the primary data's scaled points.
            var firstAffectedDataPoint = sender.GetScaledDataPointAt(args.FirstAffectedIndex);

            // Currently, single dimension transformations although allowed to be added to the Data, 
            // are not supported by the DataPoints Events
            if (firstAffectedDataPoint == null)
            {
                return null;
            }

            var data = GenerateFdsChartDataAsOf(firstAffectedDataPoint);
            if (!data.Any())
            {
                return null;
            }

            // Example: a volume child changes from its index 5, whose X is 14 March. If 14 March
            // sits at index 7 of the primary data, startIndex is 7, because receivers index by the
            // primary data's positions, not the sender's.
            var startIndex = GetPrimaryDataSource().GetScaledDataPoints()
                .FirstIndexOf(dp => object.Equals(dp.X.Value, firstAffectedDataPoint.X.Value));

            if (startIndex < 0)
            {
                // missing X index, skipping updating data
                return null;
            }

            // Each generated data object becomes a DataPayload keyed by its name. The label is
            // included so that chart-level listeners can identify the series without a lookup.
            return new SeriesDataPointsChangedEventArgs(
                data.Select(paramObj => new DataPayload(paramObj.Name, paramObj.DataArray)),
                args.DataOperation,
                GetSeriesChannelId(),
                startIndex,
                args.IsRequired,
                this.Label);
        }

        #region Subscribers

        private readonly WeakAwareEvent<SeriesDataPointsChangedEventArgs> _dataPointsChanged =
            new WeakAwareEvent<SeriesDataPointsChangedEventArgs>();

        internal event EventHandler<SeriesDataPointsChangedEventArgs> DataPointsChanged
        {
            add { this._dataPointsChanged.Add(value); }
            remove { this._dataPointsChanged.Remove(value); }
        }

        #endregion //Subscribers

        /// <summary>
        /// Called from OnDataItemDataPointsChanged and RaiseReplaceAllDataPoints only after the
        /// arguments have been checked for null.
        /// </summary>
        private void RaiseDataPointsChanged(SeriesDataPointsChangedEventArgs args)
        {
            _dataPointsChanged.Invoke(this, args);
        }

        #endregion DataPoints Changed Event

        #endregion Changed Events

        #region X axis modeling

        /// <summary>
        ///     Gets the x axis object for this series
        /// </summary>
        public virtual IXAxis XAxis { get; private set; }

        #endregion

        /// <summary>
        /// Gets the behavior of this series as defined in DataItems.xml. Returned behavior may be null.
        /// </summary>
        /// <value>The behavior.</value>
        internal SeriesBehavior SeriesBehavior
        {
            // Read through m_seriesInfo, so it reflects the per-instance copy rather than the
            // original info.
            get { return this.m_seriesInfo.Behavior; }
        }

        public void SetChartDirty()
        {
            // A no-op when the series is not attached to a chart.
            if (_state.GetIcsChart() != null)
            {
                _state.GetIcsChart().SetChartDirty();
            }
        }

        // Chart Type Behavior
        private readonly ObservableProperty<ChartTypeSeriesBehavior> _chartTypeOptions;

        /// <summary>
        /// A placeholder that can be used to control chart type behavior.
        /// Since there is not enough information to know if a series should be able to be compared to or
        /// composited with other series, this option *does* account for that info.
        /// </summary>
        public ChartTypeSeriesBehavior ChartTypeBehavior
        {
            // Stored in an observable property so that IsComparable and
            // UserCanModifyDataModeSettings, which depend on ChartTypeBehaviorPropertyName,
            // recompute when it is assigned.
            get { return _chartTypeOptions.Value; }
            set { _chartTypeOptions.Value = value; }
        }

        /// <summary>
        /// The extra FQL VariableOverrides.
        /// </summary>
        private readonly IDictionary<string, string> _fqlVariableOverrides;

        /// <summary>
        /// FqlVariables that are defined by the series
        /// </summary>
        public static ISet<string> ForbiddenFqlVariableOverrideKeys
        {
            // Returns the shared static set itself, not a copy, so every series checks against the
            // same four keys.
            get { return _forbiddenFqlVariableOverrideKeys; }
        }

        /// <summary>
        /// Additional FQL variables that are passed in when creating an FDS_DATA object
        /// </summary>
        public virtual IEnumerable<KeyValuePair<string, string>> GetFqlVariableOverrides()
        {
            // Returns the live dictionary; callers see later additions, such as the varDATAMODE
            // entry written whenever m_Mode changes.
            return _fqlVariableOverrides;
        }

        /// <summary>
        /// Each key is upper-cased only for the forbidden check; it is stored with its own casing,
        /// and a repeated key overwrites the earlier value. If a forbidden key appears partway
        /// through, entries before it are already stored when the ArgumentException is thrown.
        /// </summary>
        public void AddFqlVariableOverrides(IEnumerable<KeyValuePair<string, string>> overrides)
        {
            Contract.Requires(overrides != null);

            foreach (KeyValuePair<string, string> newOverride in overrides)
            {
                if (ForbiddenFqlVariableOverrideKeys.Contains(newOverride.Key.ToUpperInvariant()))
                {
                    throw new ArgumentException("Tried to override a reserved key");
                }

                _fqlVariableOverrides[newOverride.Key] = newOverride.Value;
            }
        }

        /// <summary>
        /// Captured FDS Chart items that the model was not aware of when being created from a base/template chart.
        /// </summary>
        private readonly ISet<string> _unknownFdsChartObjects;

        /// <summary>
        /// FDS Chart items that the model was not aware of when being created from a base/template chart.
        /// </summary>
        internal IEnumerable<string> UnknownFdsChartObjects
        {
            // Returns a fresh copy, so callers cannot add to or clear the captured names; only
            // AddUnknownFdsChartElement grows the set.
            get { return new HashSet<string>(_unknownFdsChartObjects); }
        }

        internal void AddUnknownFdsChartElement(string name)
        {
            // Adding a name already present has no effect, because the backing store is a set.
            _unknownFdsChartObjects.Add(name);
        }

        public void ClearAllFqlVariableOverrides()
        {
            // Also drops varDATAMODE and the relative-mode variables; they return only when m_Mode
            // is set again or a relative transformation is generated.
            _fqlVariableOverrides.Clear();
        }

        #region AxisNum handling

        public const string AxisNumPropertyName = "AxisNum";
        private readonly ObservableProperty<int> _axisNum;

        internal int AxisNum
        {
            // AxisNum feeds GetSelectedAxis, but _selectedAxis registers no dependency on it, so
            // the setter recomputes it by hand; skipping that would leave SelectedAxis stale.
            get { return _axisNum.Value; }
            set
            {
                _axisNum.Value = value;
                _selectedAxis.Recompute();
            }
        }

        #endregion AxisNum handling

        public virtual IEnumerable<ICS_Data> DataOnFdsChart
        {
            get
            {
                // Asks the active draw style for a transaction ticket on every read and copies its
                // data sources into a new list. Nothing is cached, and ActiveDrawStyle must be set
                // or this throws.
                var transactionTicket = this.ActiveDrawStyle.GetDrawStyleTransactionTicket(this);

                var allActiveData = new List<ICS_Data>();

                foreach (var data in transactionTicket.DataSources)
                {
                    allActiveData.Add(data);
                }
                return allActiveData;
            }
        }

        /// <summary>
        /// A data item is shown in the Data Grid/View if and only if it is referenced by the SeriesBehavior for the series and has IsDisplayed flag set to true.
        /// </summary>
        /// <param name="data"></param>
        /// <returns></returns>
        internal bool IsReportViewData(ICS_Data data)
        {
            // A data item appears in the grid only if the series behaviour references its data
            // source id, that reference is marked IsShownInReportView, and the item does not play
            // a colour role in the active draw style's category.
            SeriesBehavior seriesBehavior = SeriesBehavior;

            DataSourceReference dataSourceReference;
            if (!seriesBehavior.TryGetDataSourceReferenceFromId(data.GetDataSourceId(), out dataSourceReference))
            {
                return false; // No defined DataSourceReference
            }

            string role;
            bool isColorData = false;
            // Each link is null-checked because a draw style may lack a category, and a reference
            // may define no roles. In those cases the item is simply not treated as colour data.
            if (ActiveDrawStyle != null
                && ActiveDrawStyle.DrawStyleCategory != null
                && dataSourceReference.DrawStyleRoles != null
                && dataSourceReference.DrawStyleRoles.TryGetValue(ActiveDrawStyle.DrawStyleCategory.Type, out role))
            {
                isColorData = role.IsColorRole();
            }

            return dataSourceReference.IsShownInReportView && !isColorData;
        }

        /// <summary>
        /// A data item is optional to show if the DataSourceReference is referenced in the SeriesBehavior for the series as IsReportViewOptional.
        /// </summary>
        /// <param name="data"></param>
        /// <returns></returns>
        internal bool IsOptionalReportViewData(ICS_Data data)
        {
            // Unlike IsReportViewData, the optional flag ignores draw-style roles entirely; only
            // the data source reference decides.
            DataSourceReference dataSourceReference;
            if (!SeriesBehavior.TryGetDataSourceReferenceFromId(data.GetDataSourceId(), out dataSourceReference))
            {
                return false;
            }

            return dataSourceReference.IsReportViewOptional;
        }

        internal virtual IEnumerable<ICS_Data> DataForDataView
        {
            get
            {
                // Starts from chart data that is mandatory in the report view, then adds optional
                // items unless forced out of the grid. The HashSet keeps an item listed once even
                // if it qualifies both ways.
                var set = new HashSet<ICS_Data>(DataOnFdsChart.Where(IsReportViewData));
                foreach (var data in DataGroup.DataSet.WhereNotNull())
                {
                    if (IsOptionalReportViewData(data))
                    {
                        if (!data.IsForcedOutOfDataGrid)
                        {
                            set.Add(data);
                        }
                    }
                }
                return set;
            }
        }

        /// <summary>
        /// Re-evaluated on each enumeration. Because IsActive consults the chart, the data view and
        /// the top panel, the result can change between two loops over it.
        /// </summary>
        public IEnumerable<ICS_Data> ActiveIcsData { get { return DataGroup.DataSet.Where(data => data != null && IsActive(data)); } }

        /// <summary>
        /// IsActive walks every value of this enum, so adding a context here automatically widens
        /// what counts as active data.
        /// </summary>
        private enum DataContext { FdsChart, DataView, PCM }
        

        [Pure]
        private bool IsActiveInContext(ICS_Data data, DataContext context)
        {
            // Each context answers independently: the chart via draw-style membership, the data
            // view only while it is open, and the top panel only when enabled and its plugin needs
            // the item.
            switch (context)
            {
                case DataContext.FdsChart:
                    return DataOnFdsChart.Contains(data);

                case DataContext.DataView:
                    if (!_state.Wrapper.DataViewOpen)
                    {
                        return false;
                    }

                    return this.DataForDataView.Contains(data);

                case DataContext.PCM:
                    return _state.GetIcsChart().IsTopPanelEnabled && _state.GetIcsChart().TopPanelPlugin.IsNeeded(data);

                default:
                    // Reached only for an enum value with no case above, which the enumeration in
                    // IsActive would otherwise hit silently.
                    throw new ArgumentOutOfRangeException();
            }
        }

        // Note: If this function isn't pure, performance takes a significant hit with all of the debug information.
        [Pure]
        private bool IsActive(ICS_Data data)
        {
            // Tick-frequency data whose definition cannot run in all-ticks mode is never active,
            // whatever context might otherwise claim it.
            if (data.Frequency.IsTickFrequency()            // If the data being fetched is tick-data and...
                && !data.GetAbsDefinition().SupportsAllTicksMode)    // it doesn't support 'all ticks' frequency...
            {
                return false;
            }

            // Returns at the first context that claims the item, so later contexts are not
            // evaluated for it.
            foreach (var usage in typeof(DataContext).EnumAsEnumerable<DataContext>())
            {
                if (IsActiveInContext(data, usage))
                {
                    return true;
                }
            }

            return false;
        }

        private IDataGroup _dataGroup;

        public IDataGroup DataGroup
        {
            // Assigned once in the constructor; later code assumes it is non-null (the constructor
            // contract requires that).
            get { return this._dataGroup; }
        }

        /// <summary>
        /// The constructor sets this to true, so a new series starts in automatic axis selection.
        /// </summary>
        protected bool m_bIsAutoAxis;

        /// <summary>
        /// Access and modify the <c>AutoAxis</c> property of the ics_series
        /// </summary>
        public bool IsAutoAxis
        {
            get { return m_bIsAutoAxis; }
            protected set { m_bIsAutoAxis = value; }
        }

        private bool m_bAuditable;

        public virtual bool IsAuditable
        {
            get { return this.m_bAuditable; }
            // Only an actual change updates the field and sends a SeriesMenuChangedArgs, so
            // repeated assignments of the same value do not spam the UI.
            set
            {
                if (m_bAuditable != value)
                {
                    m_bAuditable = value;

                    // Update UI to propagate IsAuditable change
                    _state.GetIcsChart().RaiseChartEvent(new SeriesMenuChangedArgs(Name, GetMenuInfo()));
                }
            }
        }

        #region Ticker handling
        
        /// <summary>
        /// Two ValueChanged handlers attached in the constructor rebuild the currency resolver and
        /// the menu info whenever the ticker changes.
        /// </summary>
        private readonly ObservableProperty<string> _ticker;
        
        /// <summary>
        /// The model ticker for this series.
        /// </summary>
        public string Ticker
        {
            get { return _ticker.Value; }
            set { _ticker.Value = value; }
        }

        public bool NeedsTicker
        {
            get
            {
                // Relies on the fixed primary-id child rather than the draw style's primary, so
                // the answer does not change with draw style. It is false when no child carries
                // the primary id.
                var dataSource = GetDefaultPrimaryDataSource();
                return dataSource != null && dataSource.NeedsTicker;
            }
        }

        #endregion Ticker handling
        public bool SupportsFiscalFrequencies
        {
            get
            {
                var dataSource = GetDefaultPrimaryDataSource();
                return dataSource != null && dataSource.SupportsFiscalFrequencies;
            }
        }

        /// <summary>
        /// Bound to m_seriesInfo.IsIndexable, so SetIndex writing the info raises this series'
        /// IsIndexable notification without extra code.
        /// </summary>
        private readonly BoundProperty<bool> _isIndexable;
        public bool IsIndexable
        {
            get { return _isIndexable.Value; }
        }

        private readonly BoundProperty<bool> _isRelable;
        public bool IsRelable
        {
            get { return _isRelable.Value; }
        }

        /// <summary>
        /// Initialised from the behaviour's IsHidden flag and later changed only through SetHide.
        /// </summary>
        private readonly ObservableProperty<bool> _isHideInRelAndInd;

        public bool IsHideInRelAndInd
        {
            get
            {
                return _isHideInRelAndInd.Value;
            }
            private set
            {
                _isHideInRelAndInd.Value = value;
            }
        }
   
        /// <summary>
        /// True only when both the series info allows comparison and the chart type behaviour
        /// CanBeCompared; a change to either one triggers recomputation.
        /// </summary>
        private readonly ComputedProperty<bool> _isComparable;
        public bool IsComparable
        {
            get { return _isComparable.Value; }
        }

        private bool _removable;
        public bool Removable
        {
            get { return _removable; }
            set
            {
                // Same pattern as IsAuditable: only a real change is stored and announced to the
                // menu.
                if (_removable != value)
                {
                    _removable = value;

                    // Update UI to propagate Removable change
                    _state.GetIcsChart().RaiseChartEvent(new SeriesMenuChangedArgs(Name, GetMenuInfo()));
                }
            }
        }

        private bool _supportsAnnotations;
        public bool SupportsAnnotations
        {
            get { return _supportsAnnotations; }
            set
            {
                // Only a real change is stored and announced.
                if (_supportsAnnotations != value)
                {
                    _supportsAnnotations = value;

                    // Update UI to propagate Supports Annotations change
                    _state.GetIcsChart().RaiseChartEvent(new SeriesMenuChangedArgs(Name, GetMenuInfo()));
                }
            }
        }

        public bool SupportsPeriod { get { return this.m_seriesInfo.SupportsPeriod; } }
        public bool SupportsYAxis { get { return this.m_seriesInfo.SupportsYAxis; } }

        private readonly ObservableProperty<ICS_SeriesGroup> _seriesGroup;
        public ICS_SeriesGroup SeriesGroup
        {
            get { return _seriesGroup.Value; }
            set
            {
                // Unlike the flags above, this setter always raises the menu event, even when the
                // same group is assigned again. The group's technical parameter is copied so that
                // parameter substitution follows the group, and a null group clears it.
                _seriesGroup.Value = value;
                // Update the technical parameters manager as well.
                if (value == null)
                {
                    TechnicalParametersManager.GroupTechnicalParameter = null;
                }
                else
                {
                    TechnicalParametersManager.GroupTechnicalParameter = _seriesGroup.Value.GroupTechnicalParameter;
                }
                // Update UI to propagate SeriesGroup change
                _state.GetIcsChart().RaiseChartEvent(new SeriesMenuChangedArgs(Name, GetMenuInfo()));
            }
        }

        /// <summary>
        /// Public name under which the menu snapshot is observed; _seriesMenuInfo is refreshed by
        /// chart events, ticker changes and composite option changes.
        /// </summary>
        public const string SeriesMenuInfoPropertyName = "SeriesMenuInfo";
        private readonly ObservableProperty<SeriesMenuInfo> _seriesMenuInfo;

        private static readonly string DataModePropertyName = "DataMode";
        private readonly ObservableProperty<DataMode> _dataMode;
        /// <summary>
        /// Every assignment also writes a varDATAMODE FQL override, so data fetched after a mode
        /// change is requested with the new mode. varDATAMODE is not a forbidden key, so this never
        /// throws.
        /// </summary>
        protected DataMode m_Mode {
            get 
            { 
                return _dataMode.Value;
            }
            set 
            {
                _dataMode.Value = value;

                var fqlVariableSettings = new Dictionary<string, string> 
                { 
                    { "varDATAMODE", value.GetNameForFqlVariable() } 
                };

                AddFqlVariableOverrides(fqlVariableSettings);
            }
        }

        private SeriesTransformationsList _seriesTransformations;
        /// <summary>
        /// Per-series transformation list; AddOrRemovePlotModeTransdformationIfNeeded inserts or
        /// removes plot-mode entries and pushes the list to the children.
        /// </summary>
        public SeriesTransformationsList SeriesTransformations { get { return _seriesTransformations; } }

        /// <summary>
        /// gets selectedAnnotation
        /// </summary>
        /// <returns></returns>
        public HashSet<int> GetAnnotationMenuInfo()
        {

            // Without a chart there is nothing to ask, so an empty set is returned rather than
            // null.
            if (_state.GetIcsChart() == null)
            {
                return new HashSet<int>();
            }

            // The chart tracks selection by series name; the IDs are collected into a set, so
            // duplicate selections collapse to one.
            var step1 = _state.GetIcsChart().GetSelectedAnnotations(Name);
            var step2 = step1.Select((annot) => annot.AnnotID);
            var retv = new HashSet<int>(step2);
            return retv;
        }

        /// <summary>
        /// Drawing series are the only kind excluded from series properties.
        /// </summary>
        public bool SupportsSeriesProperty { get { return !(this is DrawingSeries); } }

        /// <summary>
        /// These start with neutral defaults in the constructor and are filled from the econ
        /// service by PopulateEconMembers.
        /// </summary>
        private ObservableProperty<IList<FrequencyUnit>> _sourceFrequencies;
        private ObservableProperty<ConversionMethods> _conversionMethod;
        private ObservableProperty<DistributionMethods> _distributionMethod;
        private ObservableProperty<NAHandling> _naHandlingMethod;

        public IList<FrequencyUnit> SourceFrequencies
        {
            get { return _sourceFrequencies.Value; }
        }

        public ConversionMethods ConversionMethod
        {
            get { return _conversionMethod.Value; }
            set { _conversionMethod.Value = value; }
        }

        public DistributionMethods DistributionMethod
        {
            get { return _distributionMethod.Value; }
            set { _distributionMethod.Value = value; }
        }

        public NAHandling NAHandlingMethod
        {
            get { return _naHandlingMethod.Value; }
            set { _naHandlingMethod.Value = value; }
        }

        private ObservableProperty<string> _mnemonic;
        public string Mnemonic
        {
            get { return _mnemonic.Value; }
            set { _mnemonic.Value = value; }
        }

        #region Comp Series Manager Properties

        /// <summary>
        /// Virtual and settable, but the constructor assigns it before LabelFormatString is first
        /// set, because that setter and most others forward to it.
        /// </summary>
        public virtual CompSeriesManager CompsManager { get; set; }

        private SeriesAttributesManager GetSeriesAttributesManager()
        {
            // Series attribute calls (SetAttribute) need the subclass that knows about comps; the
            // constructor installs it in place of the plain AttributesManager, so this throws only
            // if that replacement did not happen.
            var attributesManager = this.ObjectAttributes as SeriesAttributesManager;

            if (attributesManager == null)
            {
                throw new InvalidOperationException("ObjectAttributes was not successfully overridden for this series.");
            }

            return attributesManager;
        }

        #endregion Comp Series Manager Properties

        #region Shared Data/Copy On Write

        /// <summary>
        /// Return the names of the child drawing series that share data with this series
        /// </summary>
        public IEnumerable<string> GetChildSeriesNamesSharingData()
        {
            // Add all child series
            foreach (var pair in this.m_drawingToolChildren.Values)
            {
                // An iterator: nothing runs until enumerated, and each enumeration walks the
                // current drawing tools. Only tools whose behaviour says they refer to the primary
                // series data are yielded.
                foreach (var drawingTool in pair)
                {
                    if (drawingTool.ToolType.GetBehavior().RefersToPrimarySeriesData)
                    {
                        yield return drawingTool.Name;
                    }
                }
            }
        }

        #endregion Shared Data/Copy On Write

        #region User/Model State

        internal bool UserHasHiddenSeries
        {
            // Feeds IsSeriesVisible through its dependency on UserHasHiddenSeriesPropertyName.
            get { return _userHasHiddenSeries.Value; }
            set { _userHasHiddenSeries.Value = value; }
        }

        internal bool InvalidForCurrentYCSpreadMode
        {
            get { return _invalidForCurrentYCSpreadMode.Value; }
            set { _invalidForCurrentYCSpreadMode.Value = value; }
        }

        /// <summary>
        /// Whether or not the series is visible.
        /// Note: this is a combination of model state, user state and hide on the plot
        /// </summary>
        public bool IsSeriesVisible
        {
            // Recomputed from user state, spread-mode validity, intraday and tick mode, and data
            // mode; a change triggers FixVisibility.
            get { return _isSeriesVisible.Value; }
        }

        /// <summary>
        /// Dependency names registered on _isSeriesVisible; a property must raise exactly these
        /// names for visibility to follow it.
        /// </summary>
        const string UserHasHiddenSeriesPropertyName = "UserHasHiddenSeries";
        const string InvalidForCurrentYCSpreadModePropertyName = "InvalidForCurrentYCSpreadMode";
        public const string IsSeriesVisiblePropertyName = "IsSeriesVisible";

        private readonly ObservableProperty<bool> _userHasHiddenSeries;
        private readonly ObservableProperty<bool> _invalidForCurrentYCSpreadMode;
        private readonly ComputedProperty<bool> _isSeriesVisible;
    
        #endregion User/Model State

        private readonly TechnicalParameters.SeriesTechnicalParameterManager _technicalParametersManager;
        /// <summary>
        /// The manager is created near the end of the constructor, so the label and description
        /// setters null-check it and fall back to the raw format string until then.
        /// </summary>
        public virtual TechnicalParameters.SeriesTechnicalParameterManager TechnicalParametersManager
        {
            get { return _technicalParametersManager; }
        }

        /// <summary>
        /// Determine if a series is "incompatible" with the current frequency
        /// </summary>
        /// <returns></returns>
        internal virtual bool IsIncompatibleWithFrequency()
        {
            // A series is incompatible only when the resolved frequency is intraday and its
            // behaviour does not support intraday data.
            return this.IsIntradayMode && !this.SupportsIntradayFrequencies;
        }

        private bool CurrentDataModeShouldHideSeries()
        {
            // Hide mode is the only data mode that hides a series.
            return this.m_Mode == DataMode.HID_MODE;
             
        }

        internal bool CanSeriesBeVisible()
        {
            // Model-side reasons to hide, independent of the user's choice: an invalid yield-curve
            // spread mode, hide data mode, or an unsupported intraday frequency.
            if (InvalidForCurrentYCSpreadMode ||CurrentDataModeShouldHideSeries() || IsIncompatibleWithFrequency())
            {
                return false;
            }

            return true;
        }

        private bool ComputeIsSeriesVisible()
        {
            // Visible only when the user has not hidden the series and none of the model-side
            // reasons apply.
            return  !UserHasHiddenSeries
                && CanSeriesBeVisible();
        }

        #region COLOR THRESHOLD
        private string _colorThreshold = string.Empty;

        public string ColorThreshold
        {
            get { return _colorThreshold; }
            // Null is normalised to empty, so ProcessUpdateImpl can test emptiness alone before
            // sending thresholds to the chart.
            set { _colorThreshold = value ?? string.Empty; }
        }
        #endregion COLOR THRESHOLD    
        #region End of Line Labels

        /// <summary>
        /// Indicates whether the series references data shared with another series
        /// </summary>
        public virtual bool IsReferencingSharedData
        {
            // The base series owns its data. When a subclass returns true,
            // IsManagingFdsChartDataInUI reports false.
            get { return false; }
        }

        public virtual SeriesEndOfLineLabelsMode EndOfLineLabelsMode
        {
            // Composed of the series' displayed mode, the chart-level mode and NeedsTicker.
            // Writers always build a new SeriesEndOfLineLabelsMode rather than mutating one.
            get { return _endOfLineLabelsMode.Value; }
            protected set { _endOfLineLabelsMode.Value = value; }
        }

        internal virtual void SetSeriesEndOfLineLabelsMode(EndOfLineLabelsType newMode)
        {
            try
            {
                // Logging happens only when the mode actually changes the displayed value.
                bool isNotDisplayedMode = newMode != EndOfLineLabelsMode.DisplayedMode;
                // We log price y-axis series when they are not HZ zoom series
                bool isNotPriceAxisHzSeries = Parent is ZoomPlot;
                // isNotPriceAxisHzSeries is true exactly when the parent is a ZoomPlot, so series
                // on zoom plots are not logged.
                if (isNotDisplayedMode && !isNotPriceAxisHzSeries)
                {
                    bool isCustom = newMode == EndOfLineLabelsType.Custom;
                    string customValue = String.Empty;
                    if (isCustom)
                    {
                        // The custom label text lives in an attribute and is read only for the
                        // Custom type; otherwise the logged string stays empty.
                        ObjectAttributes.TryGetAttributeValue(SeriesQuickLabelAttribute.Text.GetFdsAttribute(), out customValue);
                    }

                    LogUsageUtilities.TryLogAsJsonValue(LoggingConstants.UsageLogging, "SetSeriesEOLLabel",
                        () => new
                            {
                                SeriesName = SeriesBehavior.Id,
                                SeriesValue = newMode.ToString(),
                                SeriesDataFQL = GetYDataFqlForDecorating(),
                                SeriesLabelIsCustom = isCustom,
                                SeriesLabelCustomString = customValue,
                                ParentPath = UsageLogging.GetSeriesChartParentPath(this),
                                ParentType = UsageLogging.GetSeriesChartParentType(this),
                                IsCompSeries = this is ICS_CompSeries
                            });
                }
            }
            catch (Exception ex)
            {
                // The try/catch covers only the usage log, so a logging failure never blocks the
                // mode change that follows.
                LogUsageUtilities.LogLoggingException(LoggingConstants.UsageLogging, ex, "SetSeriesEOLLabel");
            }

            // Runs after logging and regardless of its outcome. The chart-level mode and
            // NeedsTicker are re-read here, so the composite stays consistent, and comps get the
            // same type.
            EndOfLineLabelsMode = new SeriesEndOfLineLabelsMode(newMode, _state.GetIcsChart().EndOfLineLabelsMode, this.m_seriesInfo.NeedsTicker);
            CompsManager.SetEndOfLineLabelsFromParent(newMode);
        }

        internal void OnChartEndOfLineLabelsChange(EndOfLineLabelsType newValue)
        {
            // Keeps the series' own displayed mode and refreshes only the chart-level part, read
            // from the chart itself.
            EndOfLineLabelsMode = new SeriesEndOfLineLabelsMode(EndOfLineLabelsMode.DisplayedMode, _state.GetIcsChart().EndOfLineLabelsMode, this.m_seriesInfo.NeedsTicker);
        }

        public static readonly string EndOfLineLabelsModePropertyName = "EndOfLineLabelsMode";
        
        private readonly ObservableProperty<SeriesEndOfLineLabelsMode> _endOfLineLabelsMode;

        #endregion End of Line Labels

        public SeriesMenuInfo SeriesMenuInfo { get { return _seriesMenuInfo.Value; } }
        /// <summary>
        /// The fixed primary-id child, independent of draw style; may be null when no child matched
        /// at construction.
        /// </summary>
        public virtual ICS_Data GetDefaultPrimaryDataSource() { return _dataWithPrimaryId; }
        
        /// <summary>
        /// Unlike GetDefaultPrimaryDataSource, the answer depends on the active draw style and on
        /// what is on the chart. Drawing series instead take the data set element at index 2, or
        /// null when there are fewer than three elements.
        /// </summary>
        private ICS_Data GetPrimaryDataSource()
        {
            if (this is DrawingSeries)
            {
                return DataGroup.DataSet.ElementAtOrDefault(2);
            }

            ICS_Data data;
            // Returns null when the draw style designates no primary among the chart data; callers
            // such as RemoveMyselfFromFdsChart and FixVisibility check for that.
            if (DrawStyleRoleHelpers.TryGetPrimaryDataForDrawStyle(SeriesBehavior, ActiveDrawStyle, DataOnFdsChart, out data))
            {
                return data;
            }

            return null;
        }

        /// <summary>
        /// Get a ICS_Adapter object of the information in this data series for use in CreateFDSChartBase
        /// </summary>
        /// <returns></returns>
        public ICS_Adapter GetAdapter(string ticker)
        {
            // An adapter describes the series to chart-creation code; ticker, chart start and end
            // dates, and the single data item are filled together.
            ICS_Adapter adapter = new ICS_Adapter();

            ICS_Adapter.Data adapterData = this.GetAdapterDataItem(ticker);

            if (adapterData != null)
            {
                adapter.Ticker = ticker;
                // Dates are written as FQL-compliant strings taken from the chart, not from the
                // series' own period.
                adapter.StartDate = _state.GetIcsChart().StartDate.GetFqlCompliantString();
                adapter.EndDate = _state.GetIcsChart().EndDate.GetFqlCompliantString();
                adapter.DataItems = new ICS_Adapter.Data[] { adapterData };
            }

            return adapter;
        }

        internal ICS_Adapter.Data GetAdapterDataItem(string ticker)
        {
            ICS_Adapter.Data adapterData = null;

            // Name, description, translation name, resolved frequency id and currency are copied
            // as they are now; later changes to the series do not reach the adapter.
            adapterData = new ICS_Adapter.Data();
            adapterData.Name = this.Name;
            adapterData.Description = this.Description;
            adapterData.TransName = this.GetTransName();

            adapterData.Frequency = this.GetFullyResolvedFrequency().ResolvedId;
            adapterData.Currency = this.CurrencyResolver.SerializedCurrency;
            adapterData.IsDefaultedCurrency = this.CurrencyResolver.IsDefaulted;

            adapterData.NeedsTicker = this.NeedsTicker;

            var primaryData = this.GetDefaultPrimaryDataSource();
            if (primaryData != null)
            {
                // The formula is the primary data's Y FQL, normalised and then passed through a
                // ternary search tree of the current technical parameters, so parameter values are
                // replaced inside the formula text. It is left unset when there is no primary
                // data.
                string tempFormula = primaryData.GetAbsDefinition().FqlDataItem.Y.FqlCode;
                tempFormula = ICS_Adapter.Data.NormalizeFormula(tempFormula);

                // using the ternary to eliminate redundant values
                var tree = new BelreVo.Platform.Application.ICS.General.TernarySearchTree<string>(false, this.TechnicalParametersManager.GetParameterList());
                tempFormula = BelreVo.Platform.Application.ICS.General.FqlUtils.ReplaceValues(tempFormula, tree);

                adapterData.Formula = tempFormula;
            }

            return adapterData;
        }

        private void DisconnectFromDataSource()
        {
            // Every non-null child is disconnected, not only the active ones.
            ApplyActionToNonNullData(data => data.DisconnectFromDataSource());
        }

        private FrequencySetting ResolveChartFrequency()
        {
            var resolvedChartFrequency = Frequency;
            // First step: ChartFrequency defers to the chart's frequency. Example: series
            // ChartFrequency, chart daily, gives daily; chart Automatic falls through to the next
            // step.
            resolvedChartFrequency = resolvedChartFrequency == FrequencySetting.ChartFrequency ? 
                _state.GetIcsChart().Frequency 
                : resolvedChartFrequency;

            // Second step: Automatic is replaced by a frequency derived from the series dates.
            return resolvedChartFrequency == FrequencySetting.Automatic ? 
                GetAutomaticFrequency() 
                : resolvedChartFrequency;
        }

        public override void RequestUpdate(bool updateChildren, DataRequestGroup fqlRequests)
        {
            // With children, all data is disconnected before only the active data queues new
            // requests, so inactive data stays disconnected. Auditability requests are queued for
            // the default primary data.
            if (updateChildren)
            {
                DisconnectFromDataSource();
                foreach (var data in ActiveIcsData)
                {
                    data.RequestUpdate(true, fqlRequests);
                }

                RequestAuditabilityUpdate(fqlRequests);
            }

            // Attribute property requests and the label refresh happen even without children, so a
            // label-only update still resolves parameter text.
            RequestAttributePropsUpdate(fqlRequests, false);
            RequestLabelUpdate();
        }

        protected void RequestLabelUpdate()
        {
            // Re-resolves label and description from their format strings with the current
            // parameter values; the format strings themselves stay unchanged.
            Label = ChartBasicObjects.Data.Utilities.ResolveFqlFAndSubstituteVaribles(TechnicalParametersManager.GetParameterList(), LabelFormatString);
            Description = ChartBasicObjects.Data.Utilities.ResolveFqlFAndSubstituteVaribles(TechnicalParametersManager.GetParameterList(), DescriptionFormatString);
        }

        protected virtual void RequestAuditabilityUpdate(DataRequestGroup fqlRequests)
        {
            // Uses the fixed primary-id child.
            GetDefaultPrimaryDataSource().RequestAuditabiltyUpdate(fqlRequests);
        }

        public override void ProcessUpdate(bool updateChildren, DataRequestGroup fqlRequests)
        {
            // A new channel id is taken first, so every event raised during this cycle, including
            // the replace-all and draw-style events, carries the same new id.
            GenerateSeriesDataChannelId();

            // When the implementation reports failure, auditability is switched off.
            if (!ProcessUpdateImpl(updateChildren, fqlRequests))
            {
                // Processing update failed and request group was not properly reseted 
                IsAuditable = false;
            }

            ProcessAttributePropsUpdate(fqlRequests, false);

            // Last step: asks subscribers to reconcile attributes; without subscribers the
            // draw-style completion event is raised directly.
            RaiseReconcileDataAttributesRequested();
        }

        internal void RaiseReplaceAllDataPoints()
        {
            // Skipped when nothing is active. The event covers the draw style's primary data from
            // index 0 with a Replace operation, so receivers rebuild the whole series.
            if (ActiveIcsData.Any())
            {
                // The arguments may be null (no scaled point, no chart data, or an X not found),
                // in which case nothing is raised.
                var argsToRaise = GenerateSeriesDataPointsChangedEventArgs(
                                    GetPrimaryDataSource(),
                                    new DataPointsChangedEventArgs(DataOperationType.Replace, 0, false));
                if (argsToRaise != null)
                {
                    this.RaiseDataPointsChanged(argsToRaise);
                }
            }
        }

        private bool ProcessUpdateImpl(bool updateChildren, DataRequestGroup fqlRequests)
        {
            if (updateChildren)
            {
                // Each active child's handler is removed before it processes and added back
                // afterwards. Per-change events during processing are therefore not forwarded, and
                // the series ends with exactly one subscription per child, followed by a single
                // replace-all.
                foreach (var data in ActiveIcsData)
                {
                    data.DataPointsChanged -= OnDataItemDataPointsChanged;
                    data.ProcessUpdate(true, fqlRequests);
                    ConnectDataPointsChangedEvent(data);
                }

                RaiseReplaceAllDataPoints();
            }

            var defaultPrimaryDataSource = this.GetDefaultPrimaryDataSource();
            // The condition reads: unless a primary exists and has invalid data. When the primary
            // has invalid data, auditability is forced off; otherwise it is recomputed from the
            // requests.
            if (!(defaultPrimaryDataSource != null && !defaultPrimaryDataSource.HasValidData()))
            {
                this.IsAuditable = ProcessAuditabilityUpdate(fqlRequests);
            }
            else
            {
                this.IsAuditable = false; // Order of methods matter not. Disable IP if data is invalid.
            }

            // The tooltip is rebuilt before children announce their updates, so listeners reacting
            // to those events see the new tooltip.
            UpdateTooltip();
            foreach (var data in NonNullDataChildren)
            {
                data.RaiseDataUpdatedChartEvent();
            }

            // will eventually go into the next update cycle and add colors according to thresholds.
            if (!string.IsNullOrEmpty(ColorThreshold))
            {
                // Re-sent every cycle because threshold colouring is applied on the following
                // chart update.
                this._state.GetChart().SetColorThresholdAttributes(Name, ColorThreshold);
            }

            return true; // Processing update succeeded
        }
        
        internal virtual void EnsureActivatedDataAreOnFdsChartAndUpdated()
        {
            // The base class only asks for reconciliation; subclasses may override to do more.
            this.RaiseReconcileDataAttributesRequested();
        }

        /// <summary>
        /// If the draw style is not defined, attempt to resolve a draw style
        /// Throws exception if a valid draw style cannot be set.
        /// </summary>
        internal void EnsureDrawStyleIsSet()
        {
            // The ticket may resolve a different draw style than the current one, such as a
            // fallback, and that resolved style is what becomes active.
            var transactionTicket = this.ActiveDrawStyle.GetDrawStyleTransactionTicket(this);
            this.ActiveDrawStyle = transactionTicket.DrawStyle;
        }

        /// <summary>
        /// If the draw style is not defined, attempt to resolve a draw style
        /// </summary>
        internal bool TryEnsureDrawStyleIsSet()
        {
            DrawStyleTransactionTicket drawStyleSet;
            // On failure the active draw style is left unchanged and false is returned, instead of
            // throwing like EnsureDrawStyleIsSet.
            if (!this.ActiveDrawStyle.TryGetDrawStyleTransactionTicket(this, out drawStyleSet))
            {
                return false;
            }

            this.ActiveDrawStyle = drawStyleSet.DrawStyle;

            return true;
        }

        protected virtual bool ProcessAuditabilityUpdate( DataRequestGroup fqlRequests)
        {
            // Uses the fixed primary-id child.
            return GetDefaultPrimaryDataSource().IsAuditable(fqlRequests);
        }

        /// <summary>
        /// handle mouse clicking points on the iconic series
        /// </summary>
        /// <param name="date"></param>
        public void HandleOnPick(string date)
        {
            // sample: "syvarel://belrevo/News?action=set_identifier&identifier=EAIEX-US&STARTDATE=03/02/2014&ENDDATE=03/12/2014&WINDOW=POPUP"
            var ticker = GetTicker();

            DateTime convertedDate;

            // An unparseable date does nothing. DateTime.TryParse here uses the current culture,
            // while the output dates are written with the invariant culture.
            if (DateTime.TryParse(date, out convertedDate))
            {
                // to improve user experience, we'll pad date range to see articles surrounding the selected date.
                var endDate = convertedDate.ToString("MM/dd/yyyy", DateTimeFormatInfo.InvariantInfo);
                // The window is ten days ending on the picked date. Example: picked 03/12/2014
                // gives STARTDATE 03/03/2014 and ENDDATE 03/12/2014.
                var startDate = convertedDate.AddDays(-9).ToString("MM/dd/yyyy", DateTimeFormatInfo.InvariantInfo);

                var sb = new StringBuilder("syvarel://belrevo/News?action=set_identifier&identifier=");
                sb.Append(ticker);
                sb.Append("&STARTDATE=");
                sb.Append(startDate);
                sb.Append("&ENDDATE=");
                sb.Append(endDate);
                sb.Append("&WINDOW=POPUP");

                // Process.Start opens the URI through the shell's registered handler for the syvarel
                // scheme.
                Process.Start(sb.ToString());
            }
        }

        #region start/end dates

        /// <summary>
        /// Maps the period manager's raw ContextRelativeDate to a resolver built by crdResolver in
        /// the constructor, so readers always get a resolver tied to the chart and date services.
        /// </summary>
        private readonly TransformedProperty<ContextRelativeDate, ContextRelativeDateResolver> _startDate;

        /// <summary>
        /// start date of the series
        /// </summary>
        public ContextRelativeDateResolver StartDate
        {
            get { return _startDate.Value; }
            // Unwraps the resolver back to its ContextRelativeDate, because the period manager
            // stores raw dates. Unlike SetStartDate, comps are not updated.
            protected set { _periodManager.SetStartDate(value.Date); }
        }

        private readonly TransformedProperty<ContextRelativeDate, ContextRelativeDateResolver> _endDate;
        /// <summary>
        /// end date of the series
        /// </summary>
        public ContextRelativeDateResolver EndDate
        {
            get { return _endDate.Value; }
            protected set { _periodManager.SetEndDate(value.Date); }
        }

        ///<summary>
        /// Sets the start date of this series
        ///</summary>
        ///<param name="newDate">New date to set</param>
        public void SetStartDate(ContextRelativeDate newDate)
        {
            Contract.Requires(newDate != null);

            // The period manager is updated before comps, so comps read the parent's new period.
            _periodManager.SetStartDate(newDate);
            CompsManager.SetStartDateFromParent(newDate);
        }

        ///<summary>
        /// Sets the end date of this series
        ///</summary>
        ///<param name="newDate">New date to set</param>
        public void SetEndDate(ContextRelativeDate newDate)
        {
            Contract.Requires(newDate != null);
            
            // Same order as SetStartDate: own period first, then comps.
            _periodManager.SetEndDate(newDate);
            CompsManager.SetEndDateFromParent(newDate);
        }

        public string GetSeriesId()
        {
            // Read from the mutable per-instance info.
            return this.m_seriesInfo.getSeriesId();
        }

        #endregion start/end dates

        /// <summary>
        /// Gets the series link
        /// </summary>
        /// <returns></returns>
        public virtual string GetAuditLink(int index)
        {
            var primaryData = this.GetDefaultPrimaryDataSource();
            // NA.Val stands in for a link when there is no primary-id child.
            return primaryData != null ? primaryData.GetAuditLink(index) : NA.Val;
        }

        /// <summary>
        /// Gets the axis number of this series
        /// </summary>
        public int GetAxis()
        {
            // Returns the stored axis number as is, with no right-axis swap and no auto mapping,
            // unlike GetSelectedAxis.
            return AxisNum;
        }

        /// <summary>
        /// Used to set the axis of this series
        /// </summary>
        public virtual void SetAxis(int axis)
        {
            // interface does not have the parameter "rawFdsChartValue", so pass in false
            SetAxis(axis, false, false);
        }

        public virtual void SetAxis(int axis, bool forceRefresh, bool rawFdsChartValue)
        {
            // In auto mode the requested axis is only a hint: SetAutoAxis may override it based on
            // data mode and index date.
            if (this.IsAutoAxis)
            {
                SetAutoAxis(axis);
            }
            else
            {
                SetUserAxis(axis, rawFdsChartValue);
            }

            // Apply change to comp series, too
            CompsManager.SetAxisFromParent((int)GetSelectedAxis(), !this.IsAutoAxis, rawFdsChartValue);

            // 'ics.xml' states that outliers key value pair is valid only for axis '1' or '2';
            // since changing the axis value can change the number of allowable outliers for the Plot,
            // we should re-apply the correct outliers value at this time
            // NOTE: Have to access Parent directly here because GetPlotNum was causing a null over-reference on GetSeriesNums
            ICS_VolumePlot volumePlot = this.Parent as ICS_VolumePlot;
            if (volumePlot != null)
            {
                // A volume plot's allowed outlier count depends on the axis, so it is re-applied
                // after every axis change.
                volumePlot.HandleOutliers();
            }

            // N.B. This is a workaround for the issue of multiple charts appearing blank after adding an RSI
            // indicator, then adding a subseries such as a low indicator. see TFS 399540
            if (forceRefresh)
            {
                // Optional full chart refresh requested by callers that need the chart redrawn
                // immediately.
                this._state.GetIcsChart().RaiseChartEvent(new RefreshALVATECChart());
            }
        }

        #region Color Number Modeling

        /// <summary>
        /// Access the <c>seriesColorNumber</c> property of the ics_series
        /// </summary>
        public int GetSeriesAutoColorIndex()
        {
            // The constructor starts the index at -1, so a warning is logged until
            // SetSeriesAutoColorIndex assigns a real number; the value is still returned.
            if (SeriesAutoColorIndex < 0)
            {
                Log.Warn(string.Format("Series {0} has an invalid series num", Name));
            }

            return SeriesAutoColorIndex;
        }

        /// <summary>
        /// Internal Color index ('0', '1', '2', etc.) assigned by the chart to the series; 
        /// the index associated to the current valid style set (stylesets or custom styles)
        /// </summary>
        internal const string SeriesAutoColorIndexPropertyName = "SeriesAutoColorIndex";
        /// <summary>
        /// Observable so that changes raise SeriesAutoColorIndexPropertyName; writes go through
        /// SetSeriesAutoColorIndex to keep the chart in step.
        /// </summary>
        private int SeriesAutoColorIndex
        {
            get { return _seriesAutoColorIndex.Value; }
            set { _seriesAutoColorIndex.Value = value; }
        }

        private readonly ObservableProperty<int> _seriesAutoColorIndex;

        /// <summary>
        /// Sets the <c>seriesColorNumber</c> property of the ics_series
        /// </summary>
        public virtual void SetSeriesAutoColorIndex(int seriesColorNumber)
        {
            // Negative values are rejected by contract; -1 is reserved for the not-yet-assigned
            // state.
            Contract.Requires(seriesColorNumber >= 0);

            SeriesAutoColorIndex = seriesColorNumber;
            
            // Ensure the updated series color number is also applied to FDS Chart
            _state.GetChart().SetAttribute(this.Name, SetFlags.SET_NO_FLAGS,
                FdsChartConstants.SeriesNumber, seriesColorNumber);

            // If any of the parent series has drawing tools, set the series color number as well.
            foreach (var drawing in this.m_drawingToolChildren.SelectMany(dt => dt.Value))
            {
                var drawingSeries = _state.GetIcsChart().GetSeries(drawing.Name) as SeriesDrawingSeries;
                if (drawingSeries != null)
                {
                    drawingSeries.SetSeriesAutoColorIndex(seriesColorNumber);
                }
            }
        }

        #endregion Color Number Modeling
        #region Series specific attribs

        /// <summary>
        /// Adds series specific attributes to the FDS chart
        /// </summary>
        public void UpdateSeriesSpecificStyles()
        {
            // Axis 1 maps to the bare axis name. Examples: AxisNum 1 gives "OnYAxis=Y", 2 gives
            // "OnYAxis=Y2", 0 gives "OnYAxis=Y0".
            string axisNumberString = this.AxisNum != 1
                ? this.AxisNum.ToString(CultureInfo.InvariantCulture)
                : string.Empty;

            // Assign all ics.xml default attribute modeling here.
            var seriesDefaultStyles = new List<string>
            {
                { string.Format("OnYAxis=Y{0}", axisNumberString) }
            };

            // Sent with application flags, separate from the style attributes written by
            // StylizeMe.
            _state.GetChart().SetAttributes(this.Name, SetFlags.SET_APP_FLAGS, seriesDefaultStyles);
        }

        /// <summary>
        /// Adds stylesheet or custom user styles
        /// </summary>
        private void StylizeMe()
        {
            // A style section is looked up by series name; its presence decides between stylesheet
            // styles and plain defaults.
            XmlNode currentNode = this._state.GetStyleSection(this.Name);

            if (currentNode != null)
            {
                StylizeMeSpecial(currentNode);
            }
            else // if there isn't a special node set up in the xml, just use the default.
            {
                StylizeMeDefault();
            }
        }


        private void StylizeMeSpecial(XmlNode currentNode)
        {
            var attributesUsedInStyleSheet = new Dictionary<string, string>();
            // Reads the Attr nodes under FDSAppAttributes, resolving the fdsch prefix through the
            // state's namespace manager.
            XmlNodeList tempAttrList = currentNode.SelectNodes("fdsch:FDSAppAttributes/fdsch:Attr", this._state.GetNamespaceManager());

            // StoreDefaults fills attributesUsedInStyleSheet with the name/value pairs the
            // stylesheet defines.
            this._state.GetStyleset().StoreDefaults(tempAttrList, attributesUsedInStyleSheet);

            // Existing style attributes are cleared first, so attributes from an earlier styling
            // do not linger.
            this.ObjectAttributes.ClearStyleAttributes();
            foreach (var kvp in attributesUsedInStyleSheet)
            {
                this.ObjectAttributes.ChangeStyleAttribute(kvp.Key, kvp.Value);
            }

            // Apply any default attributes not specified in the stylesheet
            foreach (var kvp in this._state.GetSeriesDefaultStyles().ExceptKeys(attributesUsedInStyleSheet.Keys))
            {
                ObjectAttributes.ChangeStyleAttribute(kvp.Key, kvp.Value);
            }

            // The combined style set is pushed to the chart in one call.
            _state.GetChart().SetAttributes(this.Name, SetFlags.SET_NO_FLAGS, this.ObjectAttributes.GetStyleAttributes());
        }

        private void StylizeMeDefault()
        {
            // Without a stylesheet section, only the state's default styles apply, after the same
            // clearing step.
            this.ObjectAttributes.ClearStyleAttributes();

            // Add default styles
            foreach (var kvp in this._state.GetSeriesDefaultStyles())
            {
                ObjectAttributes.ChangeStyleAttribute(kvp.Key, kvp.Value);
            }

            _state.GetChart().SetAttributes(this.Name, SetFlags.SET_NO_FLAGS, this.ObjectAttributes.GetStyleAttributes());
        }
        #endregion Series specific attribs

        #region CompositeWeightings

        public bool SupportsCompositeWeightings
        {
            // Read from the per-instance info.
            get { return m_seriesInfo.SupportsCompositeWeightings; }
        }

        public const string CompositeWeightingsPropertyName = "CompositeWeightings";
        private ObservableProperty<CompositeWeightingOptions> _compositeWeightings;

        public CompositeWeightingOptions CompositeWeightings
        {
            get { return _compositeWeightings.Value; }
            protected set
            {
                // The menu snapshot is rebuilt, because it embeds the current weightings.
                _compositeWeightings.Value = value;
                _seriesMenuInfo.Value = GetMenuInfo();
            }
        }

        public virtual void SetCompositeWeightings(CompositeWeightingOptions options)
        {
            CompositeWeightings = options;
            // Own value first, then comps.
            CompsManager.SetCompositeWeightingFromParent(options);
        }

        #endregion

        #region CompositeReturns

        public bool SupportsCompositeReturns
        {
            // Read from the per-instance info.
            get { return m_seriesInfo.SupportsCompositeReturns; }
        }

        public const string CompositeReturnsPropertyName = "CompositeReturns";
        private readonly ObservableProperty<CompositeReturnsOptions> _compositeReturns;
        
        public CompositeReturnsOptions CompositeReturns
        {
            get { return _compositeReturns.Value; }
            protected set
            {
                // The menu snapshot embeds the returns option, so it is rebuilt here.
                _compositeReturns.Value = value;
                _seriesMenuInfo.Value = GetMenuInfo();
            }
        }

        public virtual void SetCompositeReturns(CompositeReturnsOptions options)
        {
            CompositeReturns = options;
            // Own value first, then comps.
            CompsManager.SetCompositeReturnsFromParent(options);
        }

        #endregion

        #region DataMode/DataModeSettings
        
        public const string UserCanModifyDataModeSettingsPropertyName = "UserCanModifyDataModeSettings";
        /// <summary>
        /// Computed from the behaviour flag, the parent plot's ability to change data mode and the
        /// chart type's advanced options. It recomputes when ChartTypeBehavior or Parent changes.
        /// </summary>
        private readonly ComputedProperty<bool> _userCanModifyDataModeSettings;

        /// <summary>
        /// Allows the UI to know if it should write the transformation options  in the scenarios where we don't
        /// already support them (yield curves, UI PCM, etc..)
        /// </summary>
        public bool UserCanModifyDataModeSettings
        {
            get { return _userCanModifyDataModeSettings.Value; }
        }

        #endregion

        internal virtual SeriesMenuInfo GetMenuInfo()
        {
            // Adding series is offered on every chart type except yield curve.
            var supportsAddSeries = _state.GetIcsChart().GetChartType() != ChartType.YIELD_CURVE;

            // A fresh snapshot of the current state; receivers hold a value that does not follow
            // later changes.
            return new SeriesMenuInfo
             {
                 SupportsDuplicate = true,
                 SupportsRemove = Removable,
                 SupportsPeriod = SupportsPeriod,
                 SupportsAddSeries = supportsAddSeries,
                 SupportsAnnotation = SupportsAnnotations,
                 SuportsDrawStyle = true,
                 SuportsFrequency = GetSupportsFrequency(),
                 SupportsFiscal = SupportsFiscalFrequencies,
                 IsAuditable = IsAuditable,
                 SeriesId = GetSeriesId(),
                 SupportsYAxis = SupportsYAxis,
                 YAxis = GetSelectedAxis(),
                 GroupName = SeriesGroup != null ? SeriesGroup.Id : string.Empty,

                 Frequency = Frequency,
                 SupportsChangeCurrency = GetSupportsCurrency(),
                 CurrencySetting = CurrencyResolver.DisplayCurrency,
                 
                 SupportsCompositeReturns = this.SupportsCompositeReturns,
                 SupportsCompositeWeightings = this.SupportsCompositeWeightings,
                 CompositeReturns = CompositeReturns,
                 CompositeWeightings = CompositeWeightings,

                 SupportsCreateTimeSeries = m_originalSeriesInfo.getSeriesId() == "Yield Curve",
                 SupportsTransformations = _state.GetIcsChart().ChartTypeBehavior.CanResampleEconSeries
             };
        }

        private readonly ComputedProperty<AxisType> _selectedAxis;

        public AxisType SelectedAxis
        {
            get { return _selectedAxis.Value; }
        }
        /// <summary>
        /// Gets the int representing the YAxis on which this series is graphed
        /// </summary>
        /// <returns></returns>
        public AxisType GetSelectedAxis()
        {
            // Starts from the raw axis number cast to AxisType and then maps it for display.
            var selectedAxis = (AxisType)this.AxisNum;
            if (IsAutoAxis)
            {
                // Auto mode reports AXIS_AUTO regardless of the stored number.
                selectedAxis = AxisType.AXIS_AUTO; //auto is labeled with 0
            }
            else if (this._state.GetIcsChart().PrimaryYAxisPosition == YAxisPosition.Right)
            {
                // With the primary axis on the right, axes 1 and 2 are swapped for display, so a
                // stored AXIS_LEFT is shown as AXIS_RIGHT and vice versa. Other axis numbers pass
                // through.
                if (this.AxisNum == 1 || this.AxisNum == 2) // if Y or Y2
                {
                    if (selectedAxis == AxisType.AXIS_RIGHT)
                        selectedAxis = AxisType.AXIS_LEFT;
                    else if (selectedAxis == AxisType.AXIS_LEFT)
                        selectedAxis = AxisType.AXIS_RIGHT;
                }
            }

            return selectedAxis;
        }

        /// <summary>
        /// Adds this series to the chart.
        /// </summary>
        public void AddMyselfToChart()
        {
            // The series object must exist on the chart before any attribute can be set on it, so
            // it is added first with its label.
            _state.GetChart().AddObject(Name, ObjectType.FC_SERIES, AddFlags.ADD_NO_FLAGS, this.Label);

            // Assigns the data attributes
            this.EnsureActivatedDataAreOnFdsChartAndUpdated();
            
            // These four attributes do not come from FQL; NAME is the company name from the ticker
            // metadata cache for the current ticker.
            var fqlIndependentAttributes = new Dictionary<string, string>
            { 
                { "UNITS", m_sUnits },
                { "TRANSNAME", m_sTransName },
                { "RELINFO", m_sRelInfo },
                { "NAME", this._state.ServiceProvider.GetServiceOrThrow<TickerMetadataCache>().GetMetadata(this.Ticker).CompanyName },
            };

            _state.GetChart().SetAttributes(
                this.Name, 
                SetFlags.SET_BATCH_FLAG | SetFlags.SET_APP_FLAGS,
                fqlIndependentAttributes);
            

            // Styles go first, then series-specific styles (the axis), then custom attributes,
            // then PostAdd.
            StylizeMe();
            UpdateSeriesSpecificStyles();

            ApplyCustomAttributesToChart();

            PostAdd();

            // Build attributes are sent before user attributes, so where keys overlap, the user
            // value is the last one sent.
            _state.GetChart().SetAttributes(this.Name, SetFlags.SET_APP_FLAGS,
                ObjectAttributes.GetBuildAttributes());

            _state.GetChart().SetAttributes(this.Name, SetFlags.SET_APP_FLAGS,
                ObjectAttributes.GetUserAttributes());
            
            // The series number is written after user attributes so the modelled colour index is
            // what the chart ends with.
            SetExplicitlyModeledAttributesToChart();
            
            // Property-library properties for series are applied last, once all attributes are
            // present.
            this._state.GetPropertyLibrary().SeriesProperties.SetPropertiesToChart(this);
        }

        /// <summary>
        /// Removes this series from the chart.
        /// </summary>
        public void RemoveMyselfFromFdsChart()
        {
            var chart = _state.GetChart();

            // When the series manages its own chart data, the primary X and Y data objects are
            // kept while the series and its other children are deleted.
            var allowCustomDeletion = IsManagingFdsChartDataInUI;
            if (allowCustomDeletion)
            {
                var primaryData = GetPrimaryDataSource();
                if (primaryData == null)
                {
                    // Without a primary there is nothing to keep, so the series falls back to a
                    // full delete with children.
                    allowCustomDeletion = false;
                }
                else
                {
                    chart.DeleteObjectWithChildExceptForSpecifiedFcData(
                        this.Name,
                        new List<string> { primaryData.X.Name, primaryData.Y.Name });
                }
            }

            if (!allowCustomDeletion)
            {
                // A full delete removes the series and every child data object.
                chart.DeleteObject(this.Name, DeleteFlags.DELETE_WITH_CHILD_FLAG);
            }
        }

        /// <summary>
        /// Check if this series is hidden in Rel and Index modes.
        /// </summary>
        /// <returns></returns>
        public bool GetHide()
        {
            // Same value as IsHideInRelAndInd, exposed as a method.
            return this.IsHideInRelAndInd;
        }

        /// <summary>
        /// Checks if this series is able to be indexed.
        /// </summary>
        /// <returns></returns>
        public bool GetIndex()
        {
            // Read from the per-instance info, which SetIndex mutates.
            return m_seriesInfo.IsIndexable;
        }

        /// <summary>
        /// Checks if this series is able to be relativized.
        /// </summary>
        /// <returns></returns>
        public bool GetRelative()
        {
            return m_seriesInfo.IsRelable;
        }

        /// <summary>
        /// Checks if this series performs division when relativized.
        /// </summary>
        /// <returns></returns>
        public bool GetDivide()
        {
            // Read from the per-instance info; relative mode divides when this is true.
            return m_seriesInfo.getDivide();
        }

        /// <summary>
        /// Checks if this series can be queried for currency.
        /// </summary>
        /// <returns></returns>
        public virtual bool GetSupportsCurrency()
        {
            // The ticker's real-time FX support is checked first; without it no other currency is
            // offered.
            var realTimeCurrencyNotSupported = _state.ServiceProvider.GetServiceOrThrow<TickerMetadataCache>()
                .GetMetadata(Ticker).SupportsRtFxConversion == FxConversionType.DoesNotSupportConversion;
            if (realTimeCurrencyNotSupported)
            {
                return false;
            }

            // If we are in intraday and the exchange/ticker does not have an FX currency associated with RT data,
            // we disable the option to view data in other currencies. This is due to the fact that we cannot convert
            // an intraday currency to any type other than the PRIMARY currency, so it's pointless for the user to see
            // an option they can't ever use.
            if (GetFullyResolvedFrequency().IsIntraday())
            {
                // Intraday also needs a real-time exchange currency; NA.Val or empty disables the
                // option.
                var rtCurrency = _state.ServiceProvider.GetServiceOrThrow<TickerMetadataCache>()
                    .GetMetadata(Ticker).RtExchangeCurrencyIsoCode;
                if (rtCurrency == NA.Val || string.IsNullOrEmpty(rtCurrency))
                    return false;
            }

            // Otherwise the answer falls back to whether the formula uses varCCY, as decided at
            // construction.
            return this._supportsCurrency;
        }

        public virtual bool SupportsIntradayFrequencies
        {
            // Evaluated on first access only, through Lazy; the constructor defers it because
            // SeriesBehavior is readable only after m_seriesInfo is set.
            get { return _supportsIntradayFrequencies.Value; }
        }

        private Lazy<bool> _supportsIntradayFrequencies;

        /// <summary>
        /// Checks if this series' formula contains a certain variable.
        /// </summary>
        /// <param name="val"></param>
        /// <returns></returns>
        protected bool FormulaContains(string val)
        {
            // The series FQL is parsed for data mappings first; a match there returns true without
            // looking at the children.
            if (FqlUtils.ParseOutDataMappings(_state.GetIcsChart().GetDataMapping(false), m_seriesInfo.getFQLString()).Contains(val))
            {
                return true;
            }

            // Then each non-null child that does not serve as colour data is searched, so colour
            // formulas cannot switch on currency or frequency support.
            foreach (var data in DataGroup.DataSet)
            {
                if (data != null && !IsUsedAsColor(data) && data.ParsedFqlContains(val))
                {
                    return true;
                }
            }

            return false;
        }

        private bool IsUsedAsColor(ICS_Data data)
        {
            // A Color-typed item counts as colour data outright; otherwise the answer depends on
            // its roles.
            if (data.Type == "Color")
            {
                return true;
            }

            DataSourceReference dataSourceReference;
            if (!this.SeriesBehavior.TryGetDataSourceReferenceFromId(data.GetDataSourceId(), out dataSourceReference))
            {
                return false; // No defined DataSourceReference
            }

            // Any colour role in any draw style marks the item, not only a role under the active
            // draw style.
            foreach (var role in dataSourceReference.DrawStyleRoles.Values)
            {
                if (role.IsColorRole())
                {
                    return true;
                }
            }

            return false;
        }
        
        /// <summary>
        /// Gets the formula used to decorate the Y data.
        /// </summary>
        public virtual string GetYDataFqlForDecorating()
        {
            // Uses the fixed primary-id child's requested Y FQL.
            return GetDefaultPrimaryDataSource().GetRequestedYFqlCode();
        }

        protected virtual bool GetSupportsFrequency()
        {
            // Fixed at construction from whether the formula uses varFRQ.
            return _supportsFrequency;
        }

        /// <summary>
        /// Starts or stops comparing of the series 
        /// </summary>
        /// <param name="value">true if comparing</param>
        /// <returns> true if the value was changed</returns>
        public bool SetCompare(bool value)
        {
            // Computed before the info changes and against IsComparable, which also needs
            // ChartTypeBehavior.CanBeCompared. Example: CanBeCompared false means IsComparable is
            // already false, so SetCompare(false) returns false even if the info flag was true.
            var changed = IsComparable != value;

            m_seriesInfo.IsComparable = value;

            if (value) // series will become comparable
            {
                var iclChart = _state.GetIcsChart();
                // Becoming comparable adds a comp for each non-primary graphed identifier the
                // chart's ID manager knows.
                iclChart.AddCompToSeries(this, iclChart.IDManager.NonPrimaryGraphedIdentifiers.ToList());
                return changed;
            }
            else // Series no longer comparable
            {
                // Comps are removed keeping their overrides and with colour renumbering, then the
                // plot is switched toward absolute mode.
                RemoveAllComps(true, true);
                ApplyAutoIndexMode(false);
                return changed;
            }
        }

        /// <summary>
        /// Adds or removes Hide mode from the plot level for this series.  Also hides/restores the series from Rel or Index modes.
        /// </summary>
        /// <param name="value"></param>
        public virtual void SetHide(bool value)
        {
            // The flag is stored before the mode logic, so the Index and Relative calls below see
            // it when restoring.
            IsHideInRelAndInd = value;

            // Hiding switches to hide mode only when the series is not in absolute mode; in
            // absolute mode only the flag changes.
            if (value && this.m_Mode != DataMode.ABS_MODE) // Hide Series
            {
                this.m_Mode = DataMode.HID_MODE;
            }
            else if (this.m_Mode == DataMode.HID_MODE && !value) // Restore Previous Mode
            {
                var parent = Parent as ICS_Plot;
                // On un-hide, the mode is re-derived from the parent plot's effective mode, so the
                // series rejoins what the plot shows now rather than its pre-hide mode.
                switch (parent.EffectiveDataMode)
                {
                    case DataMode.IND_MODE:
                        this.Index(parent.Name, false);
                        break;
                    case DataMode.REL_MODE:
                        this.Relative(parent.Name, false, false);
                        break;
                    case DataMode.ABS_MODE:
                    default:
                        this.Absolute(false);
                        break;
                }
            }

            // Comps follow in every case, including when no mode change happened here.
            CompsManager.SetHideFromParent(value);
        }

        public SeriesCurrencyResolver CurrencyResolver
        {
            get
            {
                // The constructor sets a default resolver; it is replaced wholesale rather than
                // mutated, so each replacement raises ValueChanged.
                return _currency.Value;
            }
            protected set
            {
                _currency.Value = value;
            }
        }

        private readonly ObservableProperty<SeriesCurrencyResolver> _currency;
        public virtual void SetCurrency(CurrencyInfo currCode)
        {
            // Returns early when the resolver says the new code would not change anything, so no
            // events fire.
            if (!Model.CurrencyResolver.ShouldCurrencyBeChanged(this.CurrencyResolver, currCode))
            {
                return;
            }

            // Built with the current ticker and British currency setting; assigning it triggers
            // OnCurrencyCodeSettingChanged, which raises the UI events.
            this.CurrencyResolver = new SeriesCurrencyResolver(currCode, _state.BritishCurrencySetting, Ticker, _state.GetIcsChart(), _state.ServiceProvider.GetServiceOrThrow<TickerMetadataCache>());
            CompsManager.SetCurrencyFromParent(currCode);
        }

        public void DefaultCurrency()
        {
            // Replaces the resolver with the chart default, and comps default as well.
            this.CurrencyResolver = SeriesCurrencyResolver.CreateDefault(_state.GetIcsChart(), _state.ServiceProvider.GetServiceOrThrow<TickerMetadataCache>());
            CompsManager.DefaultCurrencyFromParent();
        }

        private void OnCurrencyCodeSettingChanged(object sender, ValueChangedEventArgs<SeriesCurrencyResolver> args)
        {
            // this could be null when we are cloning series
            if (_state.GetIcsChart() == null)
            {
                return;
            }
            
            RaiseCurrencyChangedChartEvents();
        }

        public void UpdateChart()
        {
            _state.GetIcsChart().Update(null, true, true);
        }

        public void UpdatePropertiesOnly()
        {
            _state.GetIcsChart().UpdatePropertiesOnly();
        }

        protected void ResetCurrency()
        {
            // It's already the default, so no need to reset it.
            if (this.CurrencyResolver.IsDefaulted)
            {
                return;
            }

            var oldCurrencyInfo = this.CurrencyResolver.GetCurrencyInfo();

            // Don't use DefaultCurrency() here since the child comps might not have fetched the Ticker metadata at this point in time
            this.CurrencyResolver = new SeriesCurrencyResolver(oldCurrencyInfo, _state.BritishCurrencySetting, Ticker, _state.GetIcsChart(), _state.ServiceProvider.GetServiceOrThrow<TickerMetadataCache>());
            CompsManager.SetCurrencyFromParent(oldCurrencyInfo);
        }

        public const string CurrencyPropertyName = "Currency";

        private void RaiseCurrencyChangedChartEvents()
        {
            // Emit an event that this series's currency menu changed
            _state.GetIcsChart().RaiseChartEvent(new SeriesCurrencyChangedArgs(Name, CurrencyPropertyName));
            _state.GetIcsChart().RaiseChartEvent(new SeriesMenuChangedArgs(Name, GetMenuInfo()));
        }

        /// <summary>
        /// Handles the event that British Currency Setting changes. Updates the Currency Setting Menu and Charting Objects.
        /// </summary>
        public void OnBritishCurrencyChange()
        {
            // ResetCurrency may do nothing when the currency is defaulted, but the property change
            // and chart events below are raised regardless.
            ResetCurrency();

            OnPropertyChanged(CurrencyPropertyName);
            RaiseCurrencyChangedChartEvents();
        }

        private void ApplyAutoIndexMode(bool toIndex)
        {
            // We don't know anything about this series
            var parent = this.Parent as ICS_Plot;
            // Without a plot parent there is no plot mode to toggle.
            if (parent == null)
            {
                return;
            }

            var modeHasBeenApplied = false;

            // Must toggle automatically between index and absolute
            if (toIndex)
            {
                // Both plot calls report whether they changed the mode; when they did not, the
                // plot re-applies its current mode so this series picks up the right
                // transformation.
                modeHasBeenApplied = parent.ApplyIndexModeForIndexOnCompMode();
            }
            else
            {
                modeHasBeenApplied = parent.ApplyAbsoluteModeForIndexOnCompMode();
            }

            // If Series is not being applied x-axis transformation
            // Manually move plot onto series that needs to be applied x-axis transformation
            if (!modeHasBeenApplied)
            {
                parent.ReApplyCurrentDataModeForSeriesModeChange();
            }
        }

        
        /// <summary>
        /// Sets whether this series is able to be indexed
        /// </summary>
        /// <param name="value"></param>
        public void SetIndex(bool value)
        {
            // The info is updated first, because the transformation check reads GetIndex.
            m_seriesInfo.IsIndexable = value;

            // Plot-mode transformations are added or removed before the plot mode is toggled, so
            // the toggle acts on the updated list.
            AddOrRemovePlotModeTransdformationIfNeeded();
            ApplyAutoIndexMode(value);
        }
        /// <summary>
        /// Sets whether this series is able to be relativeized.
        /// </summary>
        /// <param name="value"></param>
        public void SetRelative(bool value)
        {
            // Unlike SetIndex, the plot's index/absolute toggle is not applied; the plot simply
            // re-applies its current mode.
            m_seriesInfo.IsRelable = value;
            AddOrRemovePlotModeTransdformationIfNeeded();


            var parent = this.Parent as ICS_Plot;
            // We don't know anything about this series
            if (parent == null)
            {
                return;
            }

            parent.ReApplyCurrentDataModeForSeriesModeChange();
        }

        /// <summary>
        /// Puts this series into Index mode. Transforms the datapoints and updates the plot's user attributes information.
        /// </summary>
        /// <param name="plotName">name of the parent <c>ICS_Plot</c></param>
        /// <param name="forTemplate"></param>
        /// <remarks>Index mode is above and beyond Relative mode functionality; it is actually built on top of the basis of Relative mode.</remarks>
        public virtual void Index(string plotName, bool forTemplate = false)
        {
            // Index mode decides single-dimension handling in GetTransformableData; outside a plot
            // or for IND, only the primary is transformed.
            var transformableData = GetTransformableData(DataMode.IND_MODE);

            if (!transformableData.Any())
            {
                Log.WarnFormat("Could not put series {0} into indexed mode because it has no valid Y data", Name);
                return;
            }

            // see if we can put this series into indexed mode in the first place
            if (this.IsHideInRelAndInd)
            {
                // Series flagged to hide in relative and index modes go to hide mode instead, and
                // the index setup below is skipped.
                this.Hide();
                return;
            }

            // Setting the mode also writes the varDATAMODE override.
            m_Mode = DataMode.IND_MODE;
            
            m_sTransName = "(INDEX)";
            // TRANSNAME and RELINFO are sent with the batch flag, together with the other
            // mode-related attributes.
            _state.GetChart().SetAttribute(Name, SetFlags.SET_BATCH_FLAG, "TRANSNAME", m_sTransName);
            UpdateRelativeInfo();

            // this is a workaround for the case of modifying the series after its data has been retrieved - this will happen
            // when the user index's a single series from the price chart menu as they need to manually update the chart data by clicking on the update
            // button. One day when we implicitly update the data, we should not need the ischartdataupdateneeded
            if (!forTemplate)
            {
                //Both of the following must be dispatched in the same order as the compsManager for a given series to fix the advanced chart for iPad
                IndexTransformation indexTransformation = GenerateIndexTransformation();
                
                foreach (var data in transformableData)
                {
                    // One transformation is generated from the primary data and each item gets its
                    // own copy, so items never share a transformation instance.
                    IIntradayTransformation newTransformation = indexTransformation.Copy();
                    data.ApplyIntradayTransformations(new List<IIntradayTransformation> { newTransformation });
                }
            }

            SeriesSpecificIndexedChanges();

            // Propagate to all comps
            CompsManager.IndexFromParent(plotName, forTemplate);
        }

        private IndexTransformation GenerateIndexTransformation()
        {
            ICS_Data dataToTransform = GetTransformDataSource();

            double transformFactor;
            ContextRelativeDate date;

            // Both the index value and the index date must be available from the primary data, or
            // an InvalidOperationException is thrown.
            if (!dataToTransform.GetIndexCalculationValue(out transformFactor) || !dataToTransform.GetIndexDate(out date))
            {
                throw new InvalidOperationException("Index mode only available on price charts");
            }

            return new IndexTransformation(transformFactor, date, Type, 0.0);
        }

        /// <summary>
        /// Puts this series into both Relative and Index mode. Transforms the datapoints and updates the plot's user attributes information.
        /// </summary>
        /// <param name="plotName">name of the parent <c>ICS_Plot</c></param>
        /// <param name="bypassRevertToLine">don't revert the plot to a line</param>
        /// <param name="forTemplate"></param>
        public virtual void Relative(string plotName, bool bypassRevertToLine = false, bool forTemplate = false)
        {
            // Relative mode is single-dimension only when the series does not divide and the
            // plot's calc method is normal or empty.
            var dataToTransform = GetTransformableData(DataMode.REL_MODE);

            if (!dataToTransform.Any())
            {
                Log.Warn(string.Format("Could not put series {0} into relative mode because it has no valid Y data", Name));
                return;
            }

            // see if we can put this series into relative mode in the first place
            if (this.IsHideInRelAndInd)
            {
                // Same rule as Index: series flagged to hide in relative and index modes go to
                // hide mode instead.
                this.Hide();
                return;
            }

            m_Mode = DataMode.REL_MODE;
            // Relative mode clears TRANSNAME rather than labelling it.
            m_sTransName = "";
            _state.GetChart().SetAttribute(this.Name, SetFlags.SET_BATCH_FLAG, "TRANSNAME", m_sTransName);
            UpdateRelativeInfo();

            // this is a workaround for the case of modifying the series after its data has been retrieved - this will happen
            // when the user relative's a single series from the price chart menu as they need to manually update the chart data by clicking on the update
            // button. One day when we implicitly update the data, we should not need the ischartdataupdateneeded
            if (!forTemplate)
            {
                // Both of the following must be dispatch in the same order as the compsManager for a given series
                // in order to fix the advanced chart for iPad.
                RelativeTransformation relativeTransformation = GenerateRelativeTransformation();

                // Each item gets its own copy of one generated transformation.
                foreach (var data in dataToTransform)
                {
                    IIntradayTransformation newTransformation = relativeTransformation.Copy();
                    data.ApplyIntradayTransformations(new List<IIntradayTransformation> { newTransformation });
                }
            }

            SeriesSpecificRelativeChanges();

            // Propagate to all comps
            CompsManager.RelativeFromParent(plotName, forTemplate);
        }

        private RelativeTransformation GenerateRelativeTransformation()
        {
            var nonFqlAttributes = new Dictionary<string,string>();

            var dataToTransform = GetTransformDataSource();
            // A dividing series forces the DIVIDE calc mode; otherwise the primary data's own
            // relative calc method is used.
            var divide = m_seriesInfo.getDivide() ? "DIVIDE" : "";


            var fqlRelativeCalcMethod = RelativeTransformation.GetRelativeCalculationMethodFromCalcMode(String.IsNullOrEmpty(divide) ? dataToTransform.GetRelativeCalcMethod() : divide);

            nonFqlAttributes.Add("varRelativeCalcMethod", fqlRelativeCalcMethod.FqlString());

            double transformFactor;
            ContextRelativeDate date;

            // Throws when the primary lacks an index value or date. The FQL overrides collected so
            // far are stored only after this point, so a failure leaves them unchanged.
            if (!dataToTransform.GetIndexCalculationValue(out transformFactor) || !dataToTransform.GetIndexDate(out date))
            {
                throw new InvalidOperationException("Relative mode only available on price charts");
            }

            var ticker = GetRelativeTicker();
            var type = Type;
            
            // The transformation carries the relative ticker from the plot and the primary Y FQL.
            RelativeTransformation relativeTransf = new RelativeTransformation(date, transformFactor, ticker, fqlRelativeCalcMethod, type, 0.0, dataToTransform.GetAbsDefinition().FqlDataItem.Y.FqlCode);

            nonFqlAttributes.Add("varREL_DATA", dataToTransform.GetRelativeBaseFqlCode());

            // varRelativeCalcMethod and varREL_DATA become FQL overrides, so later data requests
            // carry the relative settings.
            AddFqlVariableOverrides(nonFqlAttributes);

            return relativeTransf;
        }

        /// <summary>
        /// Puts a series into Absolute mode, transforming the datapoints, updating plot's user attributes information.
        /// </summary>
        /// <param name="forTemplate"></param>
        public virtual void Absolute(bool forTemplate = false)
        {
            // An Absolute Applied Comp is putting itself into absolute mode. Let its parent tell it to do that.
            if (this.m_Mode == DataMode.ABS_MODE)
            {
                // A series already in absolute mode only tells its comps to switch, without
                // re-sending attributes or transformations.
                CompsManager.AbsoluteFromParent(forTemplate);
                return;
            }

            var transformableData = GetTransformableData(DataMode.ABS_MODE);

            if (!transformableData.Any())
            {
                // A series with no transformable data stays in its current mode.
                Log.Warn(string.Format("Could not put series {0} into absolute mode because it has no valid Y data", Name));
                return;
            }

            // Unlike Index and Relative, the hide-in-rel-and-index flag is not consulted here.
            m_Mode = DataMode.ABS_MODE;
            m_sTransName = "";
            _state.GetChart().SetAttribute(this.Name, SetFlags.SET_BATCH_FLAG, "TRANSNAME", m_sTransName);
            UpdateRelativeInfo();

            // this is a workaround for the case of modifying the series after its data has been retrieved - this will happen
            // when the user relative's a single series from the price chart menu as they need to manually update the chart data by clicking on the update
            // button. One day when we implicitly update the data, we should not need the ischartdataupdateneeded
            if (!forTemplate)
            {
                // Ensure the transformations match up with the Child Comp series for proper AdvancedChart rendering
                var absoluteTransformation = new AbsoluteTransformation();

                foreach (var data in transformableData)
                {
                    // Each item gets its own copy of the absolute transformation, so comps and the
                    // parent use matching transformations.
                    IIntradayTransformation newTransformation = absoluteTransformation.Copy();
                    data.ApplyIntradayTransformations(new List<IIntradayTransformation> { newTransformation });
                }
            }

            SeriesSpecificAbsoluteChanges();

            // Propagate to all comps
            CompsManager.AbsoluteFromParent(forTemplate);
        }

        /// <summary>
        /// Puts the series into Hide mode, transforming the datapoints, updating plot's user attributes information.
        /// </summary>
        public virtual void Hide()
        {
            // if the series is already being hidden, we don't need to change the transform
            if (this.m_Mode == DataMode.HID_MODE) return;

            // Only the mode changes; no transformation is applied and no attribute is sent, and
            // comps follow.
            m_Mode = DataMode.HID_MODE;
            CompsManager.HideFromParent();
        }

        #region Single/Multiple Mode Label Title

        private bool IsSeriesMultipleIdentifierLabelMaskCompatible()
        {
            // A multiple-identifier label mask is required.
            if (string.IsNullOrEmpty(m_seriesInfo.Behavior.MultipleIdentifierLabelMask))
            {
                return false;
            }

            //only the Yield Curve and YC Spread qualify at this point for storing a single identifier.
            if ("Yield Curve".Equals(m_seriesInfo.getSeriesId(), StringComparison.OrdinalIgnoreCase) 
                || "Yield Curve Spread".Equals(m_seriesInfo.getSeriesId(), StringComparison.OrdinalIgnoreCase))
            {
                return true;
            }

            return false;
        }

        /// <summary>
        /// Label becomes the ic_name/identifier, ex. ibm-us, when there are no comps.  As soon as the Label changes to anything besides
        /// the identifier text does label become a single identifier mode and _titleSingle will hold the value of the ic_name
        /// from when the series was a single and is used here to return the older name as the series comps are cleared.
        /// </summary>
        /// <returns></returns>
        public bool IsLabelInSingleIdentifierMode()
        {
            // True whenever no pre-comp label is stored, that is null or empty.
            return string.IsNullOrEmpty(_singleIdentifierLabel);
        }

        /// <summary>
        /// Gets the single or multiple label from the target series.  Copies the label property if the target is in multiple id mode (algorithmically computed).
        /// Otherwise if the target is in single id mode,
        ///     If this series is also in multiple id mode, take the label, or
        ///     If this series is in single id mode, take the singleId
        /// </summary>
        /// <param name="other"></param>
        internal void CopySeriesState(ICS_Series other)
        {
            // The label is stored as the single-identifier label only when both this series and
            // the other have comps.
            var parentHasComps = GetComps().Any();
            var otherHasComps = other.GetComps().Any();
            if (parentHasComps && otherHasComps)
            {
                _singleIdentifierLabel = Label;
            }
        }

        #endregion Single/Multiple Mode Label Title

        /// <summary>
        /// Adds a Comp to this series.
        /// </summary>
        /// <param name="compList">List of Comp tickers to add</param>
        public virtual IList<ICS_CompSeries> AddComp(IList<string> compList)
        {
            // Metadata fetches for the new comp tickers are queued before the comps are created.
            _state.ServiceProvider.GetServiceOrThrow<TickerMetadataCache>().QueueTickerMetadataFetchJobs(compList);

            var newComps = CompsManager.AddComp(compList, _state);
            // The label switches to the multiple-identifier mask only on the first comps added to
            // a compatible series still in single mode, so later additions do not wrap the label
            // again.
            if (newComps.Any() && IsSeriesMultipleIdentifierLabelMaskCompatible() && IsLabelInSingleIdentifierMode())
            {
                _singleIdentifierLabel = Label;

                // The mask is formatted with the old label as {0}. For example, a hypothetical
                // mask "{0} and others" on label "X" gives "X and others"; both the model
                // attribute and the chart get the new label.
                LabelFormatString = string.Format(m_seriesInfo.Behavior.MultipleIdentifierLabelMask, Label);
                ObjectAttributes.ChangeUserAttribute(LabelPropertyName, Label);
                _state.GetChart().SetAttribute(this.Name, SetFlags.SET_NO_FLAGS, LabelPropertyName, Label);
            }

            // Refreshed because the tooltip format depends on whether comps exist.
            UpdateTooltip();

            return newComps;
        }

        /// <summary>
        /// Removes Comps from this Series.
        /// </summary>
        /// <param name="compList">List of tickers of comps to remove</param>
        /// <param name="preserveCompOverrides">whether to maintain the comp's external changes</param>
        /// <param name="recalculateSeriesColorNumbers">Whether to recalculate comp series colors. This is true by default.
        /// It should be turned off if the calling code will be re-computing anyway, e.g. it is currently removing a significant number of comps.
        /// </param>
        public virtual IList<string> RemoveComps(IList<string> compList, bool preserveCompOverrides, bool recalculateSeriesColorNumbers)
        {
            // An empty list returns at once with an empty result; no tooltip or renumbering work
            // is done.
            if (compList.Count == 0)
            {
                return new List<string>();
            }

            IList<ICS_CompSeries> removed;
            // The two paths differ in whether the comps' external overrides are kept.
            if (preserveCompOverrides)
            {
                removed = CompsManager.RemoveCompPreserveOverrides(compList, _state);
            }
            else
            {
                removed = CompsManager.RemoveCompDeleteOverrides(compList, _state);
            }

            var removedComps = removed.Select(cseries => cseries.Name).ToList();
            


            // Once the last comp is gone on a compatible series, the stored single label becomes
            // the label format again and the stored value is cleared, which puts the series back
            // in single mode.
            if (removedComps.Any() && IsSeriesMultipleIdentifierLabelMaskCompatible() && CompsManager.CompCount == 0)
            {
                LabelFormatString = _singleIdentifierLabel;
                _singleIdentifierLabel = null;
                ObjectAttributes.ChangeUserAttribute(LabelPropertyName, Label);
                _state.GetChart().SetAttribute(this.Name, SetFlags.SET_NO_FLAGS, LabelPropertyName, Label); 
            }

            UpdateTooltip();
            var parent = Parent as ICS_Plot;
            if (parent != null)
            {
                // Series numbers and children are removed inside the plot's batch scope, so the
                // series-collection changes are handled as one batch.
                using (parent.GetBatchSeriesCollectionChangeScopeGuard())
                {
                    foreach (var name in removedComps)
                    {
                        this._state.RemoveSeriesNumber(parent.Name, name);
                        parent.RemoveChild(name);
                    }
                }
            }

            var icsChart = _state.GetIcsChart();
            
            icsChart.RemoveChartLevelCompData(removedComps);
            
            // Renumbering can be skipped by callers that will renumber anyway.
            if (recalculateSeriesColorNumbers && parent != null)
            {
                icsChart.RenumberSeries(new List<string> { parent.Name });
            }

            // Removed comps delete their own chart objects last, after model and chart-level data
            // are cleaned up.
            foreach (var cseries in removed)
            {
                cseries.RemoveMyselfFromFdsChart();
            }

            return removedComps;
        }

        public virtual IList<string> RemoveAllComps(bool preserveCompOverrides, bool recalculateSeriesColorNumbers)
        {
            // All current comp tickers are passed, so the same rules apply as for a partial
            // removal.
            return this.RemoveComps(CompsManager.GetCompTickers(), preserveCompOverrides, recalculateSeriesColorNumbers);
        }

        /// <summary>
        /// Gets the comps added to this series.
        /// </summary>
        /// <returns></returns>
        public virtual IList<ICS_CompSeries> GetComps()
        {
            // Delegates to the comps manager's list.
            return CompsManager.GetComps();
        }

        /// <summary>
        /// Gets the comp series name of the comp whose ticker is provided.
        /// </summary>
        /// <returns></returns>
        public string GetCompSeriesName(string compTicker)
        {
            string name = string.Empty;

            // Returns the empty string when the ticker is not a comp of this series.
            ICS_CompSeries cseries = CompsManager.GetComp(compTicker);
            if (cseries != null)
            {
                name = cseries.Name;
            }

            return name;
        }

        /// <summary>
        /// Access the <c>mode</c> property of the ics_series
        /// </summary>
        public DataMode GetMode()
        {
            // The current data mode, read through the observable property.
            return m_Mode;
        }

        /// <summary>
        /// Returns whether the axis for this series is selected by the user.
        /// </summary>
        public bool GetAxisSelectionType()
        {
            // True means the user chose the axis.
            return !IsAutoAxis;
        }

        public void SetAxisHack(AxisType axis)
        {
            // Delegates the change to the chart's ChangeAxis by series name.
            _state.GetIcsChart().ChangeAxis(Name, axis);
        }

        /// <summary>
        /// Changes if the axis in which this series is graphed on is automatically decided or manually (user defined) decided.
        /// </summary>
        public void ChangeAxisSelectionType(bool type)
        {
            // Switching from auto to user resets the axis number to 0 before leaving auto mode.
            if (IsAutoAxis && type) //you are changing this value from auto to user
            {
                AxisNum = 0;
            }
            // type true means user-selected, so IsAutoAxis becomes its negation.
            IsAutoAxis = !type; //if false(for user selected) pass in true to MANUAL category and vice versa

            _state.GetIcsChart().RaiseChartEvent(new SeriesMenuChangedArgs(Name, GetMenuInfo()));
        }

        /// <summary>
        /// Clears out the Axis that this series is to be graphed on.
        /// </summary>
        public void ClearAxis()
        {
            // Setting AxisNum also recomputes SelectedAxis.
            AxisNum = 0;
        }

        /// <summary>
        /// Access the YAxisAP property on this ics_series
        /// </summary>
        public AxisGroup GetAxisGroup()
        {
            // Read from the per-instance info.
            return this.m_seriesInfo.AxisGroup;
        }

        /// <summary>
        /// Temporarily changes the Axis that this series is to be graphed on to Both.
        /// </summary>
        public void TempChangeAxisToBoth()
        {
            // Writes Y3 to both the model and the chart; ResetAxisFromBoth undoes it.
            ObjectAttributes.ChangeUserAttribute("OnYAxis", "Y3");
            _state.GetChart().SetAttribute(this.Name, SetFlags.SET_NO_FLAGS, "OnYAxis", "Y3");
        }

        /// <summary>
        /// Returns Axis to the Axis that it was graphed on previously.
        /// </summary>
        public void ResetAxisFromBoth()
        {
            // Re-applies the stored axis through SetAxis; in auto mode this goes through
            // SetAutoAxis, which may choose differently.
            SetAxis(this.AxisNum, false, false);
        }

        /// <summary>
        /// Gets the list of arguments modeled for this series.
        /// </summary>
        public IList<string> GetArgs()
        {
            // Read from the per-instance info.
            return m_seriesInfo.getArgs();
        }

        public void SetTransName(string transName)
        {
            m_sTransName = transName;
            // Also sent to the chart with the batch flag.
            _state.GetChart().SetAttribute(this.Name, SetFlags.SET_BATCH_FLAG, "TRANSNAME", m_sTransName);
        }

        public string GetTransName()
        {
            return m_sTransName;
        }
        
        /// <summary>
        /// Method for updating the Legend Label (a.k.a. Description) for this series.
        /// </summary>
        /// <param name="label"></param>
        public void UpdateLabel(string label)
        {
            // The description keeps the raw text, while the label format is derived with
            // GetLabelString using NeedsTicker; the user attribute gets the legend label, which is
            // the default label on yield-curve charts.
            DescriptionFormatString = label;
            LabelFormatString = label.GetLabelString(this.NeedsTicker);
            ObjectAttributes.ChangeUserAttribute(LabelPropertyName, GetLegendLabel());
        }

        private string _descriptionFormatString;
        /// <summary>
        /// Without the technical parameter manager (early in construction), the raw value becomes
        /// the description; the constructor re-resolves it once the manager exists.
        /// </summary>
        public string DescriptionFormatString
        {
            get { return _descriptionFormatString; }
            set
            {
                _descriptionFormatString = value;

                if (this.TechnicalParametersManager != null)
                {
                    Description = ChartBasicObjects.Data.Utilities.ResolveFqlFAndSubstituteVaribles(this.TechnicalParametersManager.GetParameterList(), _descriptionFormatString);
                }
                else
                {
                    Description = value;
                }
            }
        }

        private readonly ObservableProperty<string> _description;
        public string Description
        {
            // Observable, so listeners follow description changes.
            get { return _description.Value; }
            set { _description.Value = value; }
        }

        /// <summary>
        /// Sets the ticker of this series.
        /// </summary>
        /// <param name="ticker"></param>
        public void SetTicker(string ticker)
        {
            // Null becomes the empty string.
            if (string.IsNullOrEmpty(ticker))
            {
                this.Ticker = string.Empty;
            }
            else
            {
                this.Ticker = ticker;
            }

            // Every non-null child gets the same normalised ticker.
            foreach (var dataItem in this.NonNullDataChildren)
            {
                dataItem.SetTicker(this.Ticker);
            }
        }

        /// <summary>
        /// Gets the ticker of this series.
        /// </summary>
        public string GetTicker()
        {
            // Same value as the Ticker property.
            return this.Ticker;
        }

        /// <summary>
        /// Fills in the rel info to the series and then sets the series' REL_INFO property.
        /// </summary>
        public void UpdateRelativeInfo()
        {
            // The relative ticker's company name is looked up even outside relative mode;
            // GetRelativeTicker throws when there is no plot and the chart is not a price chart.
            var ticker = this._state.ServiceProvider.GetServiceOrThrow<TickerMetadataCache>().GetMetadata(GetRelativeTicker()).CompanyName;

            if (m_Mode == DataMode.REL_MODE)
            {
                // In relative mode RELINFO reads "Relative to " followed by the company name;
                // otherwise it is cleared.
                m_sRelInfo = "Relative to " + ticker;
                _state.GetChart().SetAttribute(this.Name, SetFlags.SET_BATCH_FLAG, "RELINFO", m_sRelInfo);
            }
            else
            {
                m_sRelInfo = "";
                _state.GetChart().SetAttribute(this.Name, SetFlags.SET_BATCH_FLAG, "RELINFO", m_sRelInfo);
            }

            // Comps refresh their own relative info after the parent.
            CompsManager.UpdateRelativeInfoFromParent();
        }

        public SeriesInfo GetDefaultSeriesInfo()
        {
            // The info as passed to the constructor, unaffected by later setters.
            return m_originalSeriesInfo;
        }

        private readonly ComputedProperty<int> _plotNumber;
        public int PlotNumber
        {
            get
            {
                // Recomputed on every read, because plot membership can change without a
                // notification this property depends on.
                _plotNumber.Recompute();
                return _plotNumber.Value;
            }
        }

        public static readonly string SeriesNumberPropertyName = "SeriesNumber";
        private readonly ComputedProperty<int> _seriesNumber;
        public int SeriesNumber
        {
            get
            {
                // Recomputed on every read, as with PlotNumber.
                _seriesNumber.Recompute();
                return _seriesNumber.Value;
            }
        }

        /// <summary>
        /// Gets the Number of this Series in relation to the Series' parent Plot. 
        /// </summary>
        public virtual int GetSeriesNum()
        {
            var parent = Parent as ICS_Plot;
            // -1 when the series is not in a plot.
            return parent == null ? -1 : parent.GetSeriesNum(this);
        }

        public void ApplyCurrentChartTypeBehavior()
        {
            var chartTypeDefinitionCollection = _state.ServiceProvider.GetServiceOrThrow<IStaticResourceManager>().ChartTypeBehaviors;

            var chartTypeBehaviorKey = _state.GetIcsChart().ChartTypeBehaviorKey;
            // Options are chosen by chart-type key, plot number and series number, so the same
            // series can behave differently in another position.
            var options = chartTypeDefinitionCollection.GetSeriesChartTypeDefinitionOrDefinitionDefault(chartTypeBehaviorKey, PlotNumber, SeriesNumber);

            ChartTypeBehavior = options.ChartTypeBehavior;
            
            var comps = GetComps();
            // The i-th comp gets the i-th comparison option; comps beyond the option count get a
            // default behaviour. Example: 3 comps and 2 options give the third comp a new default.
            for (int i = 0; i < comps.Count; i++)
            {
                var comp = comps[i];
                if (i < options.ComparisonSeriesOptions.Count)
                {
                    comp.ChartTypeBehavior = options.ComparisonSeriesOptions[i];
                }
                else
                {
                    comp.ChartTypeBehavior = new ChartTypeSeriesBehavior();
                }
            }
        }

        public SeriesDefinition GetCurrentChartTypeDefintion()
        {
            // Collects the current behaviours in comp order, mirroring
            // ApplyCurrentChartTypeBehavior.
            IList<ChartTypeSeriesBehavior> comparisonSeries = new List<ChartTypeSeriesBehavior>();
            foreach (var comp in GetComps())
            {
                comparisonSeries.Add(comp.ChartTypeBehavior);
            }
            return new SeriesDefinition(ChartTypeBehavior, comparisonSeries);
        }
    
        /// <summary>
        /// Gets the comp series number for a given comp series (series name will be '2_0')
        /// </summary>
        public int GetCompSeriesNum(ICS_CompSeries compSeries)
        {
            // Delegates to the comps manager.
            return CompsManager.GetCompSeriesNum(compSeries);
        }

        /// <summary>
        /// Retrieves the tooltip string
        /// </summary>
        /// <returns>returns the string used in building the description</returns>
        public virtual string GetTooltip()
        {
            // The multiple-identifier tooltip mask is used as soon as any comp exists.
            if (CompsManager.CompCount > 0)
            {
                return m_seriesInfo.Behavior.MultipleIdentifierTooltipSeries;
            }

            return m_seriesInfo.Behavior.TooltipSeries;
        }

        /// <summary>
        /// This will update the tooltip.  It checks that if there are comps added for the series, to format the tooltip using
        /// comp specific formatting.
        /// </summary>
        public virtual void UpdateTooltip()
        {
            // The mask is formatted with the series name as {0}; an empty result falls back to the
            // description.
            string convertedDescFormat = String.Format(GetTooltip(), this.Name);
            if (string.IsNullOrEmpty(convertedDescFormat))
            {
                convertedDescFormat = this.Description;
            }
            // The tooltip line is the text followed by markup that asks the chart for Y data of
            // dimension 0 at this object's crosshair index.
            this._tooltip = String.Format("{0}: <FDSProperty name=\"{1}\" dimension=\"{2}\" object=\"{3}\" index=\"<FDSProperty name=\"FDSCrosshairIndex\" object=\"{3}\">\">\n",
                convertedDescFormat, "FDSDataY", 0, Name);

            if (CompsManager.CompCount > 0)
            {
                // With a multiple-identifier mask, each comp's tooltip is appended after the
                // series line.
                if (!string.IsNullOrEmpty(m_seriesInfo.Behavior.MultipleIdentifierTooltipSeries))
                {
                    var sb = new StringBuilder(_tooltip);
                    foreach (var compSeries in CompsManager.GetComps())
                    {
                        sb.Append(compSeries.Tooltip);
                    }

                    this._tooltip = sb.ToString();
                }
                else //probabaly related to yield curve. 
                {
                    // Without such a mask, the series line built above is discarded. The tooltip
                    // restarts from the description, a line with the company name and ticker in
                    // brackets, and each comp's tooltip.
                    var sb = new StringBuilder(Description);
                    sb.Append("\n");
                    var seriesTitle = string.Empty;
                    {
                        // primary data c-name and ticker
                        var primaryDataSB = new StringBuilder(this._state.ServiceProvider.GetServiceOrThrow<TickerMetadataCache>().GetMetadata(GetTicker()).CompanyName).Append(" (");
                        
                        primaryDataSB.Append(GetTicker());
                        primaryDataSB.Append(")");
                        
                        seriesTitle = string.Format("{0}: <FDSProperty name=\"{1}\" dimension=\"{2}\" object=\"{3}\" index=\"<FDSProperty name=\"FDSCrosshairIndex\" object=\"{3}\">\">\n",
            primaryDataSB.ToString(), "FDSDataY", 0, Name);
                    }
                    sb.Append(seriesTitle); // Add the series title for the primary series.

                    foreach (var compSeries in CompsManager.GetComps())
                    {
                        sb.Append(compSeries.Tooltip);
                    }

                    this._tooltip = sb.ToString();
                }
            }
        }

        #region Drawing Tools

        /// <summary>
        /// Adds a drawing tool to this series.
        /// </summary>
        /// <param name="drawingTool">drawing tool</param>
        /// <returns>true if successful</returns>
        public virtual bool AddDrawingTool(SeriesDrawingData drawingTool)
        {
            // Drawings are grouped by their tool type's description string.
            var toolName = drawingTool.ToolType.GetDescription();

            //before pushing back, check if the thing exists within the dictionary.
            List<SeriesDrawingData> drawings;
            // An existing list is appended to; otherwise a new single-item list is created, so no
            // key maps to null. Both paths return true.
            if (m_drawingToolChildren.TryGetValue(toolName, out drawings))
            {
                drawings.Add(drawingTool);
                return true;
            }

            //creates a new entry for the dictionary, makes sure we have no null entries   
            drawings = new List<SeriesDrawingData> { drawingTool };
            m_drawingToolChildren[toolName] = drawings;
            
            return true;
        }

        /// <summary>
        /// This method removes the specified drawing tool from a series.
        /// </summary>
        /// <param name="drawingTool">drawing tool</param>
        public virtual void RemoveDrawingTool(SeriesDrawingData drawingTool)
        {
            // A missing type is ignored.
            var toolName = drawingTool.ToolType.GetDescription();

            List<SeriesDrawingData> drawings;
            if (!m_drawingToolChildren.TryGetValue(toolName, out drawings))
            {
                return;
            }

            // Removes only the first drawing with the same name, skipping null entries.
            for (var i = 0; i < drawings.Count; i++)
            {
                var drawing = drawings[i];
                if (drawing == null || drawing.Name != drawingTool.Name)
                {
                    continue;
                }

                drawings.RemoveAt(i);
                break;
            }

            // An emptied list removes its key, keeping HasDrawingTool accurate.
            if (drawings.Count == 0)
            {
                m_drawingToolChildren.Remove(toolName);
            }
        }

        /// <summary>
        /// Checks if a series has the given type of drawing tool as a child.
        /// </summary>
        /// <param name="type">description of the drawing tool</param>
        /// <returns>true, if drawing is on series</returns>
        public bool HasDrawingTool(string type)
        {
            // Takes the description string, the same key AddDrawingTool uses.
            return m_drawingToolChildren.ContainsKey(type);
        }

        /// <summary>
        /// Gets an IEnumerable of SeriesDrawingData for each type of drawing tool.
        /// </summary>
        public IEnumerable<SeriesDrawingData> GetDrawingTools()
        {
            // Flattens every type's list into one sequence.
            return m_drawingToolChildren.Values.Flatten();
        }

        /// <summary>
        /// Gets a enumerable collection of all drawing tools of a given type for this Series.
        /// </summary>
        /// <param name="toolType">either a string or a DrawingTypes Enum</param>
        /// <returns>IEnumerable of SeriesDrawingData</returns>
        public List<SeriesDrawingData> GetDrawingToolsOfType(DrawingTools toolType)
        {
            List<SeriesDrawingData> toolsOfType;
            // Returns null, not an empty list, when the type has no drawings.
            return m_drawingToolChildren.TryGetValue(toolType.GetDescription(), out toolsOfType) ? toolsOfType : null;
        }

        #endregion Drawing Tools

        /// <summary>
        /// Changes the drawing style of a series.
        /// </summary>
        public virtual void ChangeDrawStyle(IcsDrawStyle drawStyle)
        {
            // The draw style's integer value, as a string, is recorded as a user attribute.
            Contract.Requires(drawStyle != null);
            // Set FDS Chart Attribute
            string val = drawStyle.GetFdsChartDrawStyleCastedToIntToString();
            this.ObjectAttributes.ChangeUserAttribute(FdsChartConstants.DrawStyle, val);

            // The ticket may resolve a different draw style, and that one becomes active, which
            // also recomputes the supported colour settings.
            var drawStyleSet = drawStyle.GetDrawStyleTransactionTicket(this);
            ActiveDrawStyle = drawStyleSet.DrawStyle;
            
            // Apply changes to comps
            CompsManager.ChangeDrawStyleFromParent(drawStyle);
        }

        #region Annotations

        public virtual void AddAnnotationInfo(SelectedAnnotation annotInfo)
        {
            // No duplicate check; the same annotation can be added twice.
            _annotationInfoList.Add(annotInfo);
        }

        public virtual void RemoveAnnotationInfo(SelectedAnnotation annotInfo)
        {
            _annotationInfoList.Remove(annotInfo);
        }

        public virtual void ClearAnnotationInfo()
        {
            _annotationInfoList.Clear();
        }

        #endregion Annotations

        public virtual IEnumerable<ICS_Series> SetAttribute(string attributeName, string attributeValue)
        {
            // The attributes manager returns the other series affected by the change, and this
            // series is appended at the end.
            return GetSeriesAttributesManager().ChangeUserAttributeGetAffected(attributeName, attributeValue).Concat(new List<ICS_Series>() { this });
        }

        #region isTickMode | isInraDayMode

        /// <summary>
        /// Both are recomputed when this series' or the chart's frequency changes.
        /// </summary>
        private readonly ComputedProperty<bool> _isTickMode;
        private readonly ComputedProperty<bool> _isIntradayMode;

        public bool IsTickMode
        {
            get { return _isTickMode.Value; }
        }

        public bool IsIntradayMode
        {
            get { return _isIntradayMode.Value; }
        }

        private void UpdateChildrenWithResolvedFrequency()
        {
            // The frequency is resolved once and then given to every non-null child.
            var resolvedFrequency = GetFullyResolvedFrequency();
            foreach (var data in NonNullDataChildren)
            {
                data.UpdateIndividualFrequency(resolvedFrequency);
            }
        }

        protected void SetFrequencyOnlyBypass(FrequencySetting frequency)
        {
            // Don't reevaluate the period on the plot, since that could cause the frequency to change because we involde RequestFrequencyUpdate in the plot
            if (this._frequency.Value.Equals(frequency))
            {
                return;
            }

            _periodManager.SetFrequency(frequency);
        }

        public virtual FrequencySetting Frequency
        {
            get
            {
                return _periodManager.Frequency;
            }
            // The remaining steps run even when the frequency is unchanged: drawings update,
            // children update, the menu refreshes and comps follow.
            set
            {
                SetFrequencyOnlyBypass(value);
                _state.GetIcsChart().QueueUpdateDrawings();
                UpdateChildrenWithResolvedFrequencyAndRaiseSeriesMenuEvent();

                CompsManager.UpdateIndividualFrequencyFromParent(value);
            }
        }

        protected void UpdateChildrenWithResolvedFrequencyAndRaiseSeriesMenuEvent()
        {
            UpdateChildrenWithResolvedFrequency();
            // Children are updated before the menu event, so the menu reads resolved frequencies.
            _state.GetIcsChart().RaiseChartEvent(new SeriesMenuChangedArgs(Name, GetMenuInfo()));
        }

        /// <summary>
        /// Whether or not the series uses one value per frequency.
        /// I so just exit early
        /// If it is frequency setting chart/auto/blank, just ask the plot for the period
        /// It will either use its own or the chart's
        /// Then just validate that this series works at that period.
        /// Also make sure to propogate the frequency if need be!
        /// </summary>
        /// <remarks>
        /// Equispaced <br />
        /// - Supports one value per frequency<br />
        /// Non uniquely equispaced (tick)<br />
        /// - Uses trade records to select first and last possible value for the frequency<br />
        /// - Uses the origonal/last equal or before to populate intermediate frequency valeus
        /// - Some tick frequencies may not have data...
        /// </remarks>
        internal void ReevaluateFrequency()
        {
            // Only chart-following, automatic or intraday frequencies need re-evaluation; fixed
            // historical ones return at once.
            if (this.Frequency != FrequencySetting.ChartFrequency
                && !this.Frequency.IsAutomatic()
                && this.Frequency.Type != FrequencyType.Intraday)
            {
                return;
            }

            // Ensure our current frequency will be valid, due to switching to em-school
            // console and removing non real time frequencies,
            // and qcc (common stock) adding a time series with a different frequency of
            // prices.
            _periodManager.ValidatePeriod();
            UpdateChildrenWithResolvedFrequency();
            // Comps re-evaluate recursively.
            foreach (ICS_CompSeries cseries in this.CompsManager.GetComps())
            {
                cseries.ReevaluateFrequency();
            }
        }

        #region ICS_Object Implementation

        public override void UpdateIndividualFrequency(FrequencySetting newFreq)
        {
            // Null or blank means Automatic.
            if (FrequencySetting.IsNullOrBlank(newFreq))
            {
                newFreq = FrequencySetting.Automatic;
            }

            this.Frequency = newFreq;
        }

        #endregion

        /// <summary>
        /// Uses the chartWrapper's frequency rather than the series chart's frequency.
        /// Returns a frequency that is not chart frequency or auto frequency.
        /// </summary>
        internal FrequencySetting GetFullyResolvedFrequency()
        {
            // Example: series ChartFrequency with chart Automatic resolves from the series dates;
            // with chart daily it gives daily.
            if (this.Frequency == FrequencySetting.ChartFrequency)
            {
                var resolvedFreq = _state.GetIcsChart().Frequency;
                return (resolvedFreq == FrequencySetting.Automatic) ? GetAutomaticFrequency() : resolvedFreq;
            }
            else if (this.Frequency == FrequencySetting.Automatic)
            {
                // Automatic is resolved from the series dates.
                return this.GetAutomaticFrequency();
            }

            return this.Frequency;
        }

        private FrequencySetting GetAutomaticFrequency()
        {
            // End-of-day auto frequency is computed from the resolved start and end dates.
            var resolvedFreq = this._state.ServiceProvider.GetServiceOrThrow<IFrequencyService>()
                .ResolveEndOfDayAutoFrequencyFromDates(StartDate.GetResolvedCRD(), EndDate.GetResolvedCRD());

            // When the dates give no answer, the state's own automatic frequency is used.
            if (resolvedFreq.Equals(FrequencySetting.Blank))
            {
                resolvedFreq = this._state.GetAutomaticFrequency(); 
            }
            return resolvedFreq;
        }

        #endregion

        public virtual void SetFdsStats(ref List<ChartAttribute> attrs)
        {
            var attr = new ChartAttribute { ObjectName = Name, AttributeName = LabelPropertyName };

            string statName = "FDS_STATS".MakeTag();
            // don't add twice.
            if (this.Label.Contains(statName))
            {
                return;
            }

            // The label format is updated (and comps with it), and the attribute is added to the
            // caller's list.
            attr.AttributeValue = Label + statName;
            LabelFormatString = attr.AttributeValue;
            attrs.Add(attr);
        }

        public void RemoveFdsStats(ref List<ChartAttribute> attrs)
        {
            var attr = new ChartAttribute { ObjectName = Name, AttributeName = LabelPropertyName };

            string statName = "FDS_STATS".MakeTag();

            // Without the tag there is nothing to remove and the list is untouched.
            if (!this.Label.Contains(statName))
            {
                return;
            }

            // Every occurrence of the tag is removed.
            attr.AttributeValue = Label.Replace(statName, string.Empty);
            LabelFormatString = attr.AttributeValue;
            attrs.Add(attr);
        }

        public static DataItemDefinition GetDataItemDefinitionFromSeriesInfo(SeriesInfo xInfo, SeriesInfo yInfo)
        {
            // FQL strings come from both infos, the cache time from the Y info.
            var fqlDefinition = new FqlDataItemDefinitions(xInfo.getFQLString(), yInfo.getFQLString(), yInfo.getCacheTime());

            var xDataItem = (DataItemDefinition)xInfo.Behavior.PrimaryDataSourceReference.DataSource.Definition;
            var yDataItem = (DataItemDefinition)yInfo.Behavior.PrimaryDataSourceReference.DataSource.Definition;

            // HACK: for now we hard-code x to Date. we can't really do anything else 
            // since we are undercommitted to the date_axis term
            var xType = xInfo.getSeriesId() == "Date"
                ? DataType.Date
                : DataType.Float;
            var yType = yInfo.getSeriesId() == "Date"
                ? DataType.Date
                : DataType.Float;

            // Real-time fields are the X field of the X item and the Y field of the Y item.
            var xFieldName = xDataItem.RealTimeDataItem.X.RealTimeField;
            var yFieldName = yDataItem.RealTimeDataItem.Y.RealTimeField;
            var realTimeDefinition = new RealTimeDataItemDefinitions(xFieldName, yFieldName);

            // Intraday definitions use the Y part of both items.
            var xIntrady = xDataItem.IntradayDataItem.Y;
            var yIntraday = yDataItem.IntradayDataItem.Y;
            var intradayDefinition = new IntradayDataItemDefinitions(xIntrady, yIntraday);

            // The id and NeedsTicker come from the Y info.
            var sharedInfo = new DataItemDefinition(
                yInfo.getSeriesId(),
                fqlDefinition,
                realTimeDefinition,
                intradayDefinition,
                new DataTypes(xType, yType),
                yInfo.NeedsTicker,
                false,
                true, null);

            return sharedInfo;
        }

        private IEnumerable<ICS_Data> GetTransformableData(DataMode newDataMode)
        {
            // Single-dimension mode restricts transformation to the primary data.
            var isSingleDimensionMode = IsSingleDimensionTranformationMode(newDataMode);
            var primaryData = GetDefaultPrimaryDataSource();

            if (isSingleDimensionMode)
            {
                // Otherwise every non-null transformable child is included, and the primary is
                // included even if not transformable.
                return new List<ICS_Data> { primaryData };
            }

            return DataGroup.DataSet.WhereNotNull().Where(d => d.IsTransformable || ReferenceEquals(d, primaryData));
        }

        private ICS_Data GetTransformDataSource()
        {
            // Transformations are always generated from the fixed primary-id child.
            return GetDefaultPrimaryDataSource();
        }

        #region Name and Label

        private readonly string _name;

        public string Name
        {
            // Set once in the constructor.
            get { return _name; }
        }

        private string _labelFormatString;

        public string LabelFormatString
        {
            get { return _labelFormatString; }
            set
            {
                // The raw format is kept; the label is the resolved form when parameters exist,
                // otherwise the raw value.
                _labelFormatString = value;

                if (this.TechnicalParametersManager != null)
                {
                    Label = ChartBasicObjects.Data.Utilities.ResolveFqlFAndSubstituteVaribles(this.TechnicalParametersManager.GetParameterList(), _labelFormatString);
                }
                else
                {
                    Label = value;
                }

                // Comps get the raw format string, not the resolved label.
                CompsManager.SetLabelFormatFromParent(value);
            }
        }

        public const string LabelPropertyName = "Label";
        private readonly ObservableProperty<string> _label;

        public string Label
        {
            get { return _label.Value; }
            set
            {
                // Every label change also updates the model's label user attribute and, with a
                // chart, raises LabelChangeEventArgs.
                _label.Value = value;
                ObjectAttributes.ChangeUserAttribute(FdsChartConstants.Label, value);

                if (_state.GetIcsChart() != null)
                {
                    _state.GetIcsChart().RaiseChartEvent(new LabelChangeEventArgs(Name));
                }
            }
        }

        private static string GenerateLabel(string label, IDictionary<string, string> attributeDictionary)
        {
            string labelAttribute;
            // An explicit label wins; only an empty one falls back to the label attribute from the
            // attribute list.
            if (string.IsNullOrEmpty(label) && attributeDictionary.TryGetValue(FdsChartConstants.Label, out labelAttribute))
            {
                return labelAttribute;
            }

            return label;
        }

        #endregion Name and Label

        #region Object Attributes

        /// <summary>
        /// Replaced in the constructor by a SeriesAttributesManager once CompsManager exists.
        /// </summary>
        public AttributesManager ObjectAttributes { get; protected set; }

        private void CreateAndInitializeObjectAttributes(ICS_State state, IEnumerable<KeyValuePair<string, string>> attributeDictionary)
        {
            // A temporary plain manager with an empty dispatcher lets the label and style setters
            // work before the series attributes manager exists.
            ObjectAttributes = new AttributesManager(state, this,
                new AttributeDispatcher<ICS_Series>(this, new Dictionary<string, AttributeDispatchInfo<ICS_Series>>()));
            InitializeObjectAttributes(attributeDictionary);
            // The label is still empty at this point, so the build label starts out empty.
            ObjectAttributes.ChangeBuildAttribute(FdsChartConstants.Label, Label);
        }

        protected void InitializeObjectAttributes(IEnumerable<KeyValuePair<string, string>> attrs)
        {
            // A null list leaves attributes unchanged.
            if (attrs == null)
            {
                return;
            }

            var userAttributes = new Dictionary<string, string>();
            var buildAttributes = new Dictionary<string, string>();

            foreach (var attr in attrs)
            {
                // ICS attributes become user attributes, others build attributes; a repeated key
                // keeps the last value.
                if (Attributes.IsIcsAttr(attr.Key))
                {
                    userAttributes[attr.Key] = attr.Value;
                }
                else
                {
                    buildAttributes[attr.Key] = attr.Value;
                }
            }

            ObjectAttributes.SetUserAttributes(userAttributes);
            ObjectAttributes.SetBuildAttributes(buildAttributes);
        }

        internal void ClearStyles()
        {
            ObjectAttributes.ClearStyleAttributes();
            // The chart is also asked to reset attributes to defaults, and the series is marked as
            // not yet stylised.
            _state.GetChart().ObjectAction(Name, ActionFlags.ACTION_NO_FLAGS, FdsChartConstants.ResetAttrDefault, string.Empty);
            _beenStylized = false;
        }

        #endregion Object Attributes

        private IEnumerable<ICS_Data> AllNonNullDataChildren()
        {
            // Distinct, so an item placed in several slots appears once.
            return DataGroup.DataSet.WhereNotNull().Distinct();
        }

        private bool IsSingleDimensionTranformationMode(DataMode newDataMode)
        {
            // Examples: ABS gives false; no plot gives true; REL with divide or a calc method
            // other than NORMAL gives false; IND, HID and normal REL give true.
            if (newDataMode == DataMode.ABS_MODE)
            {
                return false;
            }

            var parentPlot = Parent as ICS_Plot;
            if (parentPlot == null)
            {
                return true;
            }

            if (newDataMode == DataMode.REL_MODE)
            {
                if (m_seriesInfo.getDivide())
                {
                    return false;
                }

                var calcMethod = parentPlot.EffectiveDataModeInfo.RelativeInfo.GetCalcMethod();
                if (calcMethod != "NORMAL" && !string.IsNullOrEmpty(calcMethod))
                {
                    return false;
                }
            }

            return true;
        }

        #region Color Settings

        private readonly ObservableProperty<ISeriesColorSetting> _colorSetting;
        private readonly ComputedProperty<IEnumerable<ColorSettingType>> _supportedColorSettingTypes;

        public virtual ISeriesColorSetting ColorSetting
        {
            // Changes raise ColorSettingPropertyName.
            get { return _colorSetting.Value; }
            set
            {
                // Null is rejected by contract.
                Contract.Requires(value != null);
                _colorSetting.Value = value;
            }
        }

        public IEnumerable<ColorSettingType> SupportedColorSettingTypes
        {
            get { return _supportedColorSettingTypes.Value; }
        }

        private IEnumerable<ColorSettingType> ComputeValidColorSettingTypes()
        {
            var supportedTypes = new HashSet<ColorSettingType>();

            // Every ColorSettingType value is tested against this series.
            foreach (var settingType in typeof(ColorSettingType).EnumAsEnumerable<ColorSettingType>())
            {
                if (ColorSettingTypesExtensions.IsSettingSupported(settingType, this))
                {
                    supportedTypes.Add(settingType);
                }
            }

            return supportedTypes;
        }

        public virtual bool TryGetDrawStyleRoleMap(IcsDrawStyle drawStyle, out IDictionary<string, ICS_Data> roleToDataMap)
        {
            // Extra Y roles are excluded in single-dimension mode, and the colour role when the
            // colour setting is invalid for the draw style.
            var mappingOptions = new DrawStyleRoleHelpers.DrawStyleMappingOptions
            {
                ExcludeAdditionalYRoles = IsSingleDimensionTranformationMode(m_Mode),
                ExcludeColorRole = !ColorSetting.IsSettingValidForSeries(this, drawStyle),
                SelectedColorRoleType = ColorSetting.AssociatedRoleName(drawStyle)
            };

            // All non-null children are candidates.
            return DrawStyleRoleHelpers.TryGetDrawStyleMappings(SeriesBehavior, drawStyle, AllNonNullDataChildren(), mappingOptions, out roleToDataMap);
        }

        public IDictionary<string, ICS_Data> TryGetDrawStyleRoleMapOrDefault(IcsDrawStyle drawStyle)
        {
            IDictionary<string, ICS_Data> roleMap;
            // Uses ActiveDrawStyle.
            if (!TryGetDrawStyleRoleMap(ActiveDrawStyle, out roleMap))
            {
                roleMap = new Dictionary<string, ICS_Data>();
            }

            // An empty map is reported as null, so callers need only one check.
            if (!roleMap.Any())
            {
                return null;
            }

            return roleMap;
        }

        public virtual bool SupportsSeriesColoringFramework
        {
            // Subclasses may opt out.
            get { return true; }
        }

        #endregion Color Settings

        /// <summary>
        /// Builds the series. Fields are assigned in an order later steps need: overrides before
        /// m_Mode, attributes before the label, CompsManager before LabelFormatString, DataGroup
        /// before FormulaContains, and colour types before InitializeColorSetting.
        /// </summary>
        protected ICS_Series(ICS_State state,
            IDataGroup dataGroup,
            SeriesInfo info,
            string name,
            IList<string> attrs,
            string label,
            EndOfLineLabelsType endOfLineLabels,
            IcsDrawStyle drawStyle,
            IXAxis xAxis = null,
            SeriesTransformationsList seriesTransformations = null)
            : base(state)
        {
            // Non-null children must have unique data source ids, so the primary lookup below
            // finds at most one.
            Contract.Requires(dataGroup != null);
            Contract.Requires(dataGroup.DataSet.WhereNotNull().GroupBy(data => data.GetDataSourceId()).All(grp => grp.Count() == 1));
            Contract.Requires(drawStyle != null);
            Contract.Requires(!string.IsNullOrEmpty(name));

            this._fqlVariableOverrides = new Dictionary<string, string>();
            this._unknownFdsChartObjects = new HashSet<string>();

            IsAutoAxis = true;

            m_sDescription = string.Empty;
            m_sTransName = string.Empty;
            m_sUnits = string.Empty;
            m_sRelInfo = string.Empty;
            _removable = true;
            _supportsAnnotations = true;

            _annotationInfoList = new List<SelectedAnnotation>();
            m_drawingToolChildren = new Dictionary<string, List<SeriesDrawingData>>();

            _colorThreshold = String.Empty;
            _descriptionFormatString = string.Empty;
            _labelFormatString = string.Empty;

            #region Series Attribute State
            // -1 marks a colour index not yet assigned.
            _seriesAutoColorIndex = CreateProperty(SeriesAutoColorIndexPropertyName, -1);

            // Deferred because SeriesBehavior reads m_seriesInfo, which is set later.
            this._supportsIntradayFrequencies = new Lazy<bool>(() => SeriesBehavior.SupportsIntradayMode());

            _dataMode = CreateProperty(DataModePropertyName, DataMode.ABS_MODE);
            // Setting the mode needs _fqlVariableOverrides from above, because it writes
            // varDATAMODE.
            m_Mode = DataMode.ABS_MODE;
            _colorSetting = CreateProperty(ColorSettingPropertyName, (ISeriesColorSetting) new SolidColorSetting(true, default(Color)));

            // A no-op axis is used when none is given.
            this.XAxis = xAxis ?? NoopAxis.Instance;

            _periodManager = new SeriesPeriodManager(_state.ServiceProvider, _state.GetIcsChart());

            _frequency = BindProperty<FrequencySetting>(FrequencyPropertyName, this._periodManager, FrequencyPropertyName);

            // Set early; the setter null-guards the colour types not yet created.
            this.ActiveDrawStyle = drawStyle;

            // Banned attributes are removed before the dictionary is built.
            ExtractBannedAttributes(ref attrs);
            var attributeDictionary = Attributes.GetAttrsAsDictionary(attrs);

            _name = name;
            _label = CreateProperty(LabelPropertyName, string.Empty);
            CreateAndInitializeObjectAttributes(state, attributeDictionary);
            // Needed before the first LabelFormatString assignment, which forwards to comps.
            CompsManager = new CompSeriesManager(this, state.ServiceProvider.GetServiceOrThrow<TickerMetadataCache>());

            // The label comes from the argument or the attribute list.
            LabelFormatString = GenerateLabel(label, attributeDictionary);
            StylizeMe();

            _dataGroup = dataGroup;
            // IC_NAME tags are turned into NAME tags, and the label format is rebuilt from the
            // resolved label.
            LabelFormatString = Label.Replace(Util.MakeTag("IC_NAME"), Util.MakeTag("NAME")); // Make sure label keeps 'NAME()' in case it was torn off by IdManager

            _axisNum = CreateProperty(AxisNumPropertyName, 0);

            // The series attributes manager replaces the temporary one, and attributes are loaded
            // again.
            ObjectAttributes = new SeriesAttributesManager(state, this, CompsManager);
            InitializeObjectAttributes(attributeDictionary);

            // The build label is removed and the legend label set as a user attribute.
            this.ObjectAttributes.RemoveBuildAttribute(FdsChartConstants.Label);
            this.ObjectAttributes.ChangeUserAttribute(FdsChartConstants.Label, GetLegendLabel());

            _description = CreateProperty(DescriptionPropertyName, string.Empty);
            #endregion

            if (info == null)
            {
                // Without info the constructor stops here, and properties created below stay null.
                return;
            }

            // The short name is the default description; a non-empty label overrides it.
            DescriptionFormatString = info.getShortName();

            m_originalSeriesInfo = info;
            _type = m_originalSeriesInfo.getSeriesId();

            if (!string.IsNullOrEmpty(label))
            {
                this.DescriptionFormatString = label.GetDescFromLabel();
            }

            // Int16.MaxValue with the bit at the colour child's index cleared. For example, if
            // that index were 2, the mask would be 32767 − 4 = 32763.
            ushort tempTooltipMask = (ushort)(Int16.MaxValue & ~(1 << FdsChartConstants.IndexOfSeriesColorChild));

            this.ObjectAttributes.ChangeUserAttribute("TooltipDataMask", tempTooltipMask.ToString(CultureInfo.InvariantCulture));
            this.ObjectAttributes.ChangeUserAttribute("TooltipLabelMask", "0");

            bool needsTicker = false;
            foreach (var item in dataGroup.DataSet.Where(item => item != null))
            {
                // Children forward data-point changes and property changes to this series.
                ConnectDataPointsChangedEvent(item);
                item.PropertyChanged += OnChildEvent;

                needsTicker = needsTicker || item.NeedsTicker;
            }

            _chartTypeOptions = CreateProperty(ChartTypeBehaviorPropertyName, new ChartTypeSeriesBehavior());

            // The per-instance info is built from the passed info and observed for IsComparable
            // changes.
            m_seriesInfo = new SeriesInfo(info);
            // Because SeriesInfo is a mutable object passed from full chart to full chart and is treated
            // like an observable object, we need to also observe it
            m_seriesInfo.PropertyChanged += OnChildEvent;

            // Builds a resolver for each date using the chart and the date and trading-record
            // services.
            Func<ContextRelativeDate, ContextRelativeDateResolver> crdResolver = 
            (crd) => new ContextRelativeDateResolver(crd, _state.GetIcsChart(), _state.ServiceProvider.GetServiceOrThrow<IDateResolutionService>(), _state.ServiceProvider.GetServiceOrThrow<TradingRecordCache>());
            this._startDate = this.TransformProperty<ContextRelativeDate, ContextRelativeDateResolver>(StartDatePropertyName,
                this._periodManager,
                crdResolver,
                StartDatePropertyName);

            this._endDate = this.TransformProperty<ContextRelativeDate, ContextRelativeDateResolver>(EndDatePropertyName,
                this._periodManager,
                crdResolver,
                EndDatePropertyName);
            this._userHasHiddenSeries = CreateProperty(UserHasHiddenSeriesPropertyName, false);
            
            _ticker = CreateProperty(SeriesTickerPropertyName, string.Empty);

            // Depends on the info's IsComparable and on ChartTypeBehavior.
            _isComparable = ComputeProperty<bool>(IsComparablePropertyName, () => m_seriesInfo.IsComparable && ChartTypeBehavior.CanBeCompared);
            _isComparable.AddDependency(m_seriesInfo, "IsComparable");
            _isComparable.AddDependency(this, ChartTypeBehaviorPropertyName);

            _isRelable = BindProperty<bool>(IsRelablePropertyName, m_seriesInfo, "IsRelable");
            _isIndexable = BindProperty<bool>(IsIndexablePropertyName, m_seriesInfo, "IsIndexable");
            // Reads SeriesBehavior, now available.
            _isHideInRelAndInd = CreateProperty(IsHideInRelAndIndPropertyName, SeriesBehavior.IsHidden);

            // Starts with the chart's default currency resolver.
            _currency = CreateProperty(CurrencyPropertyName, SeriesCurrencyResolver.CreateDefault(_state.GetIcsChart(), _state.ServiceProvider.GetServiceOrThrow<TickerMetadataCache>()));
            _plotNumber = ComputeProperty<int>("PlotNumber", GetPlotNum);
            _seriesNumber = ComputeProperty<int>(SeriesNumberPropertyName, GetSeriesNum);

            _seriesGroup = CreateProperty<ICS_SeriesGroup>(SeriesGroupPropertyName);

            // Parent changes recompute numbering, chart type options and transformations.
            ParentChanged += OnParentChanged;

            _ticker.ValueChanged += (_, __) =>
            {
                // Handlers run in registration order: currency reset first, then menu info.
                ResetCurrency();
            };

            _ticker.ValueChanged += (_, __) =>
                                    {
                                        _seriesMenuInfo.Value = GetMenuInfo();
                                    };

            _currency.ValueChanged += OnCurrencyCodeSettingChanged;

            this._compositeReturns = CreateProperty(CompositeReturnsPropertyName, CompositeOptions.ReturnsDefault);
            this._compositeWeightings = CreateProperty(CompositeWeightingsPropertyName, CompositeOptions.WeightingDefault);

            this._userCanModifyDataModeSettings = ComputeProperty<bool>(UserCanModifyDataModeSettingsPropertyName, ComputeCanUserModifyDataModeSetting);
            this._userCanModifyDataModeSettings.AddDependency(this, ChartTypeBehaviorPropertyName);
            this._userCanModifyDataModeSettings.AddDependency(this, ParentPropertyName);

            _seriesMenuInfo = CreateProperty<SeriesMenuInfo>(SeriesMenuInfoPropertyName);
            // The menu info is recomputed when a SeriesMenuChangedArgs names this series.
            _state.GetIcsChart().IcsChartEventRaised += (s, e) =>
                {
                    if (e is SeriesMenuChangedArgs && ((SeriesMenuChangedArgs)e).SeriesName == this.Name)
                    {
                        _seriesMenuInfo.Value = GetMenuInfo();
                    }
                };

            #region End of Line Labels

            var defaultStyles = _state.GetSeriesDefaultStyles();
            var quickLabelsDefault = false;
            // A true SeriesQuickLabel default style overrides the given end-of-line type with
            // Custom.
            if (defaultStyles.ContainsKey("SeriesQuickLabel"))
            {
                FdsChartUtilities.TryParseTemplateBool(defaultStyles["SeriesQuickLabel"], ref quickLabelsDefault);
            }

            _endOfLineLabelsMode = CreateProperty(EndOfLineLabelsModePropertyName,
                                                  new SeriesEndOfLineLabelsMode(
                                                      quickLabelsDefault ? EndOfLineLabelsType.Custom : endOfLineLabels,
                                                      this._state.GetIcsChart().EndOfLineLabelsMode,
                                                      m_seriesInfo.NeedsTicker));

            #endregion End of Line Labels

            _selectedAxis = ComputeProperty<AxisType>(AxisPropertyName, GetSelectedAxis);
        
            // retrieve the primary serie(s) for this series, since we could be attached to never before seen primary
            var idOfPrimaryDataSource = SeriesBehavior.PrimaryDataSourceReference.DataSource.Definition.DataItemId;

            _supportsAnnotations = info.SupportsAnnotations;
            _removable = info.Removable;

            // Null when no child has the primary id.
            _dataWithPrimaryId = DataGroup.DataSet.WhereNotNull()
                .Where(data => data.GetDataSourceId().Equals(idOfPrimaryDataSource, StringComparison.Ordinal))
                .SingleOrDefault();
            // Needs DataGroup and m_seriesInfo, both set above.
            _supportsCurrency = this.FormulaContains("varCCY");
            _supportsFrequency = this.FormulaContains("varFRQ");

            _isIntradayMode = ComputeProperty(IsIntradayModePropertyName, ComputeIsIntradayMode);
            _isIntradayMode.AddDependency(this, FrequencyPropertyName);
            _isIntradayMode.AddDependency(_state.GetIcsChart(), FrequencyPropertyName);

            _isTickMode = ComputeProperty(IsTickModePropertyName, ComputeIsTickMode);
            _isTickMode.AddDependency(this, FrequencyPropertyName);
            _isTickMode.AddDependency(_state.GetIcsChart(), FrequencyPropertyName);
            
            _invalidForCurrentYCSpreadMode = CreateProperty(InvalidForCurrentYCSpreadModePropertyName, false);

            // FixVisibility runs immediately and on each visibility change.
            this._isSeriesVisible = ComputeProperty(IsSeriesVisiblePropertyName, ComputeIsSeriesVisible);
            _isSeriesVisible.AddDependency(this, UserHasHiddenSeriesPropertyName);
            _isSeriesVisible.AddDependency(this, InvalidForCurrentYCSpreadModePropertyName);
            _isSeriesVisible.AddDependency(this, IsIntradayModePropertyName);
            _isSeriesVisible.AddDependency(this, IsTickModePropertyName);
            _isSeriesVisible.AddDependency(this, DataModePropertyName);
            _isSeriesVisible.ValueChanged += (_, __) => FixVisibility();
            FixVisibility();

            // Must exist before InitializeColorSetting reads it.
            _supportedColorSettingTypes = ComputeProperty(SupportedColorSettingTypesPropertyName, ComputeValidColorSettingTypes);
            _supportedColorSettingTypes.AddDependency(this, IsIntradayModePropertyName);

            this.InitializeColorSetting();

            // Created last, then the label and description are re-resolved with its parameters.
            _technicalParametersManager = new SeriesTechnicalParameterManager(info.Behavior.TechnicalParameter, this._state.Wrapper, null);

            this.Label = ChartBasicObjects.Data.Utilities.ResolveFqlFAndSubstituteVaribles(TechnicalParametersManager.GetParameterList(), this.LabelFormatString);
            
            this.Description = ChartBasicObjects.Data.Utilities.ResolveFqlFAndSubstituteVaribles(TechnicalParametersManager.GetParameterList(), this.DescriptionFormatString);

            #region Updates from Eg-s

            // Given transformations are kept; otherwise an empty list is used.
            if (seriesTransformations != null)
            {
                _seriesTransformations = seriesTransformations;
            }
            else
            {
                _seriesTransformations = new SeriesTransformationsList();
            }

            // Additional econ properties;
            _sourceFrequencies = CreateProperty<IList<FrequencyUnit>>(SourceFrequenciesPropertyName, new List<FrequencyUnit>());

            _conversionMethod = CreateProperty(ConversionmethodPropertyName, ConversionMethods.None);
            _distributionMethod = CreateProperty(DistributionMethodPropertyName, DistributionMethods.Even);
            _naHandlingMethod = CreateProperty(NAHandlingMethodPropertyName, NAHandling.CarryForward);
            _mnemonic = CreateProperty(MnemonicPropertyName, string.Empty);

            #endregion
        }
        
        protected void PopulateEconMembers()
        {
            // Only charts that can resample econ series query the service.
            if (!_state.GetIcsChart().ChartTypeBehavior.CanResampleEconSeries) return;

            var eaService = _state.ServiceProvider.GetServiceOrThrow<EaServiceTorvozoProtocolFactory>();
            var request = EaServiceMnemonicPropertiesRequest.CreatePostRequest();
            // The request uses the draw style's primary Y FQL and the resolved frequency id.
            request.AddFqlItem(GetPrimaryDataSource().GetAbsDefinition().FqlDataItem.Y.FqlCode,
                GetFullyResolvedFrequency().Id);

            var response = eaService.CreateProtocol<List<EaServiceMnemonicPropertiesResponse>>()
                .Execute(request);

            // Returns when the response or its data is null or empty.
            if (response?.ResponseData?.Any() != true) return;

            var mnemonicResponse = response.ResponseData.First();
            // Frequencies are added to the existing list without clearing it.
            foreach (string freq in mnemonicResponse.SourceFrequencies)
            {
                _sourceFrequencies.Value.Add(FrequencyUnit.GetOrCreate(freq, FrequencyType.Historical));
            }

            // Each field is updated only when present or parsable; otherwise the earlier value
            // stays.
            if (mnemonicResponse.Mnemonic != null)
            {
                _mnemonic.Value = mnemonicResponse.Mnemonic;
            }

            ConversionMethods conversion;
            if (typeof(ConversionMethods).TryGetEnumFromDescription(mnemonicResponse.ConversionMethod, out conversion))
            {
                _conversionMethod.Value = conversion;
            }

            DistributionMethods distribution;
            if (typeof(DistributionMethods).TryGetEnumFromDescription(mnemonicResponse.DistributionMethod, out distribution))
            {
                _distributionMethod.Value = distribution;
            }

            NAHandling naHandling = default(NAHandling);
            if (EnumExtensionMethods.TryParse(mnemonicResponse.NaHandling, out naHandling))
            {
                _naHandlingMethod.Value = naHandling;
            }
        }

        public virtual void AddOrRemovePlotModeTransdformationIfNeeded()
        {
            // exclude scenarios where we don't store series transformations
            if(!_state.GetIcsChart().SuportsSeriesLevelTransformations())
            {
                return;
            }

            var defaultPrimaryDataSource = GetDefaultPrimaryDataSource();
            
            if (defaultPrimaryDataSource == null)
            {
                return;
            }

            var isSeriesTransformationsUpdated = false;

            // Precedence is (not relative and not index) or the plot cannot change mode; when
            // true, every plot-mode transformation is removed.
            if (!GetRelative() && !GetIndex() || !GetParentPlotBehavior().CanChangeDataMode) // should not have PlotModeTransformation in _seriesTransformations
            {
                // The index advances only when nothing was deleted, so consecutive matches are all
                // removed.
                for (var i = 0; i < this._seriesTransformations.Transformations.Count; )
                {
                    if (PlotModeTransformation.IsPlotModeTransformation(_seriesTransformations.Transformations[i].Name))
                    {
                        isSeriesTransformationsUpdated = true;
                        _seriesTransformations.DeleteTransformation(i);
                    }
                    else
                    {
                        ++i;
                    }
                }
            }
            else if (this._seriesTransformations.Transformations.All(t => !PlotModeTransformation.IsPlotModeTransformation(t.Name)) && 
                     !PlotModeTransformation.ContainsPlotModeTransformation(defaultPrimaryDataSource.GetAbsDefinition().FqlDataItem.Y.FqlCode)) 
                     // should have PlotModeTransformation in _seriesTransformations
            {
                isSeriesTransformationsUpdated = true;
                this._seriesTransformations.InsertTransformation(0, new PlotModeTransformation());
            }

            // Update data with transformation
            if (isSeriesTransformationsUpdated)
            {
                // After a change, the list is pushed to transformable children and the primary.
                foreach (var data in NonNullDataChildren.Where(d => d.IsTransformable || d == defaultPrimaryDataSource))
                {
                    data.SetSeriesTransformations(this._seriesTransformations);
                }
            }
        }

        protected virtual void InitializeColorSetting()
        {
            // Legacy up/down support hack
            if (Type == "Price" || Type == "Volume")
            {
                if (_state.Wrapper.SeriesColors)
                {
                    if (SupportedColorSettingTypes.Contains(ColorSettingType.UpDown))
                    {
                        var customAttributeFetcher = this._state.ServiceProvider.GetServiceOrThrow<IHostSettingsService>();
                        ColorSetting = new UpDownColorSetting(
                            customAttributeFetcher.UpColor,
                            customAttributeFetcher.DownColor,
                            customAttributeFetcher.NeutralColor);
                    }
                    else
                    {
                        ColorSetting = new LegacyUpDownColorSetting();
                    }
                }
            }
            else if (SupportedColorSettingTypes.Contains(ColorSettingType.LegacyUpDown))
            {
                ColorSetting = new LegacyUpDownColorSetting();
            }
        }

        protected virtual bool SupportsNonUniqueFrequency()
        {
            // Subclasses may override.
            return true;
        }
        
        protected void FixVisibility()
        {
            // The event names the primary-id child's Y object, raised only when a draw-style
            // primary exists.
            if (GetPrimaryDataSource() != null)
            {
                _state.GetIcsChart().RaiseChartEvent(new DataUpdatedEventArgs(GetDefaultPrimaryDataSource().Y.Name));
            }
        }

        protected void ConnectDataPointsChangedEvent(ICS_Data dataItem)
        {
            // Paired with the removal in ProcessUpdateImpl.
            dataItem.DataPointsChanged += OnDataItemDataPointsChanged;
        }

        #region isIntradayModeHelpers

        private bool ComputeIsTickMode()
        {
            // Tick mode means the resolved frequency does not guarantee unique values.
            return !GetFullyResolvedFrequency().GuaranteesUniqueValues();
        }

        private bool ComputeIsIntradayMode()
        {
            // Intraday is decided by the resolved frequency's type.
            return GetFullyResolvedFrequency().Type == FrequencyType.Intraday;
        }

        private bool ComputeIsTreatAsIndexMode()
        {
            // Periods with fixed dates remain in time order
            if (this.StartDate.GetResolvedCRD().IsFixedTime
                || this.EndDate.GetResolvedCRD().IsFixedTime)
            {
                return false;
            }

            // Otherwise tick mode is treated as index.
            return this.IsTickMode;
        }
        
        public bool IsTreatAsIndex
        {
            get { return ComputeIsTreatAsIndexMode(); }
        }

        #endregion

        private void OnDataItemDataPointsChanged(object sender, DataPointsChangedEventArgs args)
        {
            Contract.Requires(sender is ICS_Data);

            // The sender must be an ICS_Data.
            var metaData = (ICS_Data)sender;

            // Null arguments are dropped.
            var argsToRaise = GenerateSeriesDataPointsChangedEventArgs(metaData, args);
            if (argsToRaise == null)
            {
                return;
            }

            // Raised on this series and on the chart with the same arguments.
            RaiseDataPointsChanged(argsToRaise);

            this._state.GetIcsChart().RaiseChartEvent(argsToRaise);
        }

        internal virtual void EnterSerializationMode()
        {
            // Events then carry -1 until ExitSerializationMode.
            this.DisconnectDataChannelId();
        }

        internal virtual void ExitSerializationMode()
        {
            // Restores the saved id.
            this.ReconnectDataChannelId();
        }

        private void ExtractBannedAttributes(ref IList<string> attrs)
        {
            // Null or empty lists are left alone.
            if (attrs == null || !attrs.Any())
            {
                return;
            }

            var retVal = new List<string>(attrs.Count);

            foreach (var attr in attrs)
            {
                var result = Attributes.GetAttrAsPair(attr);
                var attrKey = result.Key;
                // Attributes banned from the attributes manager are removed.
                if (!SeriesAttributeHelper.IsAttributeBannedFromAttributesManager(this, attrKey))
                {
                    retVal.Add(attr);
                }
            }

            // The caller's list reference is replaced.
            attrs = retVal;
        }

        private void SetExplicitlyModeledAttributesToChart()
        {
            // Writes the colour index to the chart.
            _state.GetChart().SetAttribute(Name, SetFlags.SET_NO_FLAGS, FdsChartConstants.SeriesNumber, this.SeriesAutoColorIndex);
        }

        private PlotBehavior GetParentPlotBehavior()
        {
            var parentPlot = this.Parent as ICS_Plot;
            if (parentPlot == null)
            {
                // A default permitting everything when there is no plot.
                return new PlotBehavior(true, true, true);
            }

            return parentPlot.ChartTypeBehavior;
        }

        private bool ComputeCanUserModifyDataModeSetting()
        {
            var parentPlotBehavior = GetParentPlotBehavior();

            // All three conditions must hold.
            return this.m_seriesInfo.Behavior.UserCanModifyDataModeSettings 
                && parentPlotBehavior.CanChangeDataMode
                && ChartTypeBehavior.SupportsAdvancedOptions;
        }

        private void OnParentChanged(object sender, ValueChangedEventArgs<ICS_Object> e)
        {
            var oldParent = e.OldValue as ICS_Plot;
            var newParent = e.NewValue as ICS_Plot;

            if (e.OldValue != null)
            {
                // Unsubscribes from the old plot and subscribes to the new one so series numbers
                // follow sibling changes.
                oldParent.OnSeriesCollectionChange -=
                    WeakEventHandler.Wrap(this, new EventHandler((_, __) => OnSiblingsChanged()));
            }

            if (e.NewValue != null)
            {
                newParent.OnSeriesCollectionChange +=
                    WeakEventHandler.Wrap(this, new EventHandler((_, __) => OnSiblingsChanged()));
            }
            // Numbering, chart type options and transformations are refreshed.
            _seriesNumber.Recompute();
            UpdateChartTypeOptions();
            
            AddOrRemovePlotModeTransdformationIfNeeded();
        }

        private void OnSiblingsChanged()
        {
            // Keeps SeriesNumber current.
            _seriesNumber.Recompute();
        }

        private void UpdateChartTypeOptions()
        {
            var chartTypeDefinitionCollection = this.State.ServiceProvider.GetServiceOrThrow<IStaticResourceManager>().ChartTypeBehaviors;

            var chartTypeBehaviorKey = this.State.GetIcsChart().ChartTypeBehaviorKey;
            // Same lookup as ApplyCurrentChartTypeBehavior.
            var options = chartTypeDefinitionCollection.GetSeriesChartTypeDefinitionOrDefinitionDefault(chartTypeBehaviorKey, PlotNumber, SeriesNumber);

            ChartTypeBehavior = options.ChartTypeBehavior;

            // When the chart type disallows auto axis, user mode is forced and the axis
            // recomputed.
            if (!ChartTypeBehavior.CanUseAutoAxis)
            {
                /* Make sure Chart Type change doesn't prevent user
                 * from switching axis */
                IsAutoAxis = false;
                this._selectedAxis.Recompute();
            }
        }

        private int GetPlotNum()
        {
            var parent = this.Parent as ICS_Plot;
            // -1 without a plot.
            return parent == null ? -1 : parent.PlotNumber;
        }

        public string GetRelativeTicker()
        {
            var plot = this.Parent as ICS_Plot;
            if (plot == null)
            {
                // Without a plot, the price chart's default plot is used; otherwise this throws.
                var chart = this.State.GetIcsChart() as ICS_PriceChart;
                if (chart == null)
                {
                    throw new InvalidOperationException("Relative Mode in price chart only");
                }
                plot = chart.DefaultPlot;
            }
            
            // The plot's relative info supplies the ticker.
            var customTicker = plot.EffectiveDataModeInfo.RelativeInfo.CustomTicker;
            return customTicker;
        }

        private void HandleSeriesInfoEvent(string propertyName)
        {
            // Only IsComparable is forwarded.
            if (propertyName == "IsComparable")
            {
                this.OnPropertyChanged(propertyName);
            }
        }

        protected void OnChildEvent(object sender, PropertyChangedEventArgs e)
        {
            // Handles events from children and from the info.
            this.HandleSeriesInfoEvent(e.PropertyName);
        }

        protected virtual void PostAdd()
        {
            // Announces the label after the series is added.
            this._state.GetIcsChart().RaiseChartEvent(new LabelChangeEventArgs(Name));
        }

        protected virtual void ApplyCustomAttributesToChart()
        {
            // do absolutely nothing in the base class
        }

        public bool GetIndexDate(out ContextRelativeDate indexDate)
        {
            // Default until found.
            indexDate = ContextRelativeDate.Default;

            var parentPlot = this.Parent as ICS_Plot;

            if (parentPlot == null)
            {
                // Without a plot, the price chart's default plot is used.
                var chart = this.State.GetIcsChart() as ICS_PriceChart;

                if (chart != null)
                {
                    indexDate = chart.DefaultPlot.EffectiveDataModeInfo.IndexInfo.GetFqlCompliantStartDate(this._state);
                    return true;
                }
                // False only without a plot on a non-price chart.
                return false;
            }

            indexDate = parentPlot.EffectiveDataModeInfo.IndexInfo.GetFqlCompliantStartDate(this._state);
            
            return true;
        }
        protected void SetAutoAxis(int axisNum)
        {
            // Non-intraday index or relative mode chooses the axis from the index date.
            if (GetFullyResolvedFrequency().Type != FrequencyType.Intraday && // Intraday supports overlap
                (DataMode.IND_MODE == this.m_Mode || DataMode.REL_MODE == this.m_Mode)) //if CHART_TYPE is Index or Relative
            {
                ContextRelativeDate indexDate;
                GetIndexDate(out indexDate);
                // An absolute date or "0/-1/0" picks left; otherwise right.
                if (ContextRelativeDateEnum.Absolute == indexDate.DateEnum || "0/-1/0" == indexDate.GetFqlCompliantString())
                {
                    if (YAxisPosition.Right != _state.GetIcsChart().PrimaryYAxisPosition)
                    {
                        // The swaps here and in SetUserAxis cancel, so AxisNum ends the same as
                        // with a left primary.
                        SetUserAxis((int)AxisType.AXIS_LEFT, /*rawFdsChartValue*/false);
                    } 
                    else 
                    {
                        SetUserAxis((int)AxisType.AXIS_RIGHT, /*rawFdsChartValue*/false);
                    }
                } 
                else
                {
                    if (YAxisPosition.Right != _state.GetIcsChart().PrimaryYAxisPosition) 
                    {
                        SetUserAxis((int)AxisType.AXIS_RIGHT, /*rawFdsChartValue*/false);
                    } 
                    else 
                    {
                        SetUserAxis((int)AxisType.AXIS_LEFT, /*rawFdsChartValue*/false);
                    }
                }
            }
            else //CHART_TYPE set to NORMAL
            {
                // Normal mode uses the requested axis.
                if (YAxisPosition.Right != _state.GetIcsChart().PrimaryYAxisPosition) 
                {
                    SetUserAxis(axisNum, /*rawFdsChartValue*/false);
                }
                else
                {
                    var otherAxisNum = ((int)AxisType.AXIS_RIGHT == axisNum) ? (int)AxisType.AXIS_LEFT : (int)AxisType.AXIS_RIGHT;
                    SetUserAxis(otherAxisNum, /*rawFdsChartValue*/false);
                }
            }
        }

        internal void UpdateChartAxis()
        {
            // Axis 1 maps to "Y", others to "Y" plus the number.
            if (AxisNum != 1)
            {
                this.ObjectAttributes.ChangeUserAttribute("OnYAxis", string.Format("Y{0}", AxisNum));
                _state.GetChart().SetAttribute(Name, SetFlags.SET_NO_FLAGS, "OnYAxis", string.Format("Y{0}", AxisNum));
            }
            else
            {
                this.ObjectAttributes.ChangeUserAttribute("OnYAxis", "Y");
                _state.GetChart().SetAttribute(Name, SetFlags.SET_NO_FLAGS, "OnYAxis", "Y");
            }

            // Axis and menu events follow.
            _state.GetIcsChart().RaiseChartEvent(new SeriesAxisChangedEventArgs(Name));

            // Update UI options
            _state.GetIcsChart().RaiseChartEvent(new SeriesMenuChangedArgs(Name, GetMenuInfo()));
        }

        protected void SetUserAxis(int axis, bool rawFdsChartValue)
        {
            // Raw values skip the right-primary swap.
            if (_state.GetIcsChart().PrimaryYAxisPosition == YAxisPosition.Right && !rawFdsChartValue)
            {
                if (axis == (int)AxisType.AXIS_RIGHT)
                {
                    axis = (int)AxisType.AXIS_LEFT;
                }
                else if (axis == (int)AxisType.AXIS_LEFT)
                {
                    axis = (int)AxisType.AXIS_RIGHT;
                }
            }

            // Sets the axis number, then updates the chart.
            AxisNum = axis;
            UpdateChartAxis();
        }
        
        public void DisconnectAllDataFromDataSource()
        {
            // Distinct children are disconnected.
            foreach (var data in AllNonNullDataChildren())
            {
                data.DisconnectFromDataSource();
            }
        }

        protected string GetLegendLabel()
        {
            // Yield Curve series have blank labels; they use the Description as the name
            if (_state.GetIcsChart().GetChartType() == ChartType.YIELD_CURVE)
            {
                return ICS_SpreadChart.GetDefaultLabel();
            }
            
            return Label;
        }

        public int GetMyStoredSeriesNumber(string parentName)
        {
            // Read from the state.
            return this._state.GetMyStoredSeriesNumber(parentName, this.Name);
        }

        public int GetNextSeriesNumber(string parentName)
        {
            // Spread series on yield curves use the three-argument overload.
            if (_state.GetIcsChart().GetChartType() == ChartType.YIELD_CURVE
                && this.Description == "Spread")
            {
                return _state.GetNextSeriesNumber(parentName, this.Name, 1);
            }
            else
            {
                return _state.GetNextSeriesNumber(parentName, this.Name);
            }
        }

        private void SeriesSpecificAbsoluteChanges()
        { 
            // do nothing
        }
        private void SeriesSpecificRelativeChanges()
        {
            // do nothing
        }
        private void SeriesSpecificIndexedChanges()
        {
            // do nothing
        }

        /// <summary>
        /// Compared exactly.
        /// </summary>
        internal bool IsPriceSeries { get { return SeriesBehavior.Id == "Price"; } }
        internal bool IsVolumeSeries { get { return SeriesBehavior.Id == "Volume"; } }

        private IEnumerable<ICS_Data> NonNullDataChildren
        {
            // Not distinct.
            get { return DataGroup.DataSet.Where(data => data != null); }
        }

        private void ApplyActionToNonNullData(Action<ICS_Data> action)
        {
            // Runs the action on each non-null child.
            foreach (var data in NonNullDataChildren)
            {
                action(data);
            }
        }

        internal virtual List<ChartAttribute> ClearAllAttributesProperties(bool clearChildren)
        {
            var attrs = new List<ChartAttribute>();

            // Children are cleared first, then the series.
            if (clearChildren)
            {
                ApplyActionToNonNullData(data => attrs.AddRange(data.ClearAllAttributesProperties(true)));
            }

            attrs.AddRange(ObjectAttributes.ClearAllAttributes());

            return attrs;
        }

        internal IList<ICS_Object> GetAllChildrenObjects()
        {
            var childReferences = new List<ICS_Object>();
            // Collects the children.
            ApplyActionToNonNullData(data => childReferences.Add(data));
            return childReferences;
        }

        internal List<ICS_Object> GetPropertyReferencedObjects(FdsChartProperty property, bool countChildren)
        {
            var objectReferences = new List<ICS_Object>();

            // Child references come first.
            if (countChildren)
            {
                ApplyActionToNonNullData(data => objectReferences.AddRange(data.GetPropertyReferencedObjects(property)));
            }

            if (ObjectAttributes.IsPropertyReferenced(property))
            {
                objectReferences.Add(this);
            }

            return objectReferences;
        }

        internal void ProcessAttributePropsUpdateHelper(DataRequestGroup fqlRequests, bool updateChildren)
        {
            // Children are processed first.
            if (updateChildren)
            {
                ApplyActionToNonNullData(data => data.ProcessAttributePropsUpdateHelper(fqlRequests));
            }

            ObjectAttributes.ProcessUpdate(fqlRequests);
        }

        internal override void ProcessAttributePropsUpdate(DataRequestGroup fqlRequests, bool updateChildren)
        {
            // Delegates.
            ProcessAttributePropsUpdateHelper(fqlRequests, updateChildren);
        }

        internal void ReparseProperties()
        {
            // Children reparse first.
            ApplyActionToNonNullData(data => data.ReparseProperties());
            ObjectAttributes.ReparseProperties();
        }

        internal void ReplaceV1CompSeriesPropertiesWithV2()
        {
            // Children first.
            ApplyActionToNonNullData(data => data.ReplaceV1CompSeriesPropertiesWithV2());
            ObjectAttributes.ReplaceV1CompSeriesPropertiesWithV2();
        }

        internal override void RequestAttributePropsUpdate(DataRequestGroup fqlRequests, bool updateChildren)
        {
            // Children first.
            if (updateChildren)
            {
                ApplyActionToNonNullData(data => data.RequestAttributePropsUpdate(fqlRequests, true));
            }

            ObjectAttributes.RequestUpdate(fqlRequests);
        }

        internal void SetChildrensParent()
        {
            // Sets this series as each child's parent.
            ApplyActionToNonNullData(data => data.Parent = this);
        }

        public virtual bool TenorCalculationComponent
        {
            // Subclasses may override.
            get { return true; }
        }

        /// <summary>
        /// Determines whether the underlying data object's circular buffer should be
        /// interrogated when constructing FDSChart objects.
        /// </summary>
        public bool IsManagingFdsChartDataInUI
        {
            get
            {
                // Check to see if we are using our own data or referencing our parents data
                if (IsReferencingSharedData)
                {
                    return false;
                }

                // Check if all required role data was added.
                IDictionary<string, ICS_Data> roleMap;
                if (!TryGetDrawStyleRoleMap(this.ActiveDrawStyle, out roleMap))
                {
                    roleMap = new Dictionary<string, ICS_Data>();
                }

                if (!roleMap.Any())
                {
                    return false;
                }

                return true;
            }
        }
    }
}
