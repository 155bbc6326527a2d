/*
 * Models a comparison series that hangs off a primary series and mirrors that series' data, axis,
 * draw style, frequency, currency and attributes until the user changes one of them. The
 * constructor validates the primary, builds the observable properties, then runs
 * InitializeCompState. That step copies the propagating build attributes and then either pulls the
 * whole primary state, when CompInfo.HasDefaultSettings is set, or replays the settings saved in
 * CompInfo. The overriding setters for color, currency, frequency, axis, draw style and
 * end-of-line labels call OverrideCompInfo, which snapshots the current settings into CompInfo and
 * marks the comp as no longer synchronized; the *FromParent methods apply primary values without
 * touching CompInfo. CompInfo is the shared state that also holds annotations and drawing tools,
 * so they can be taken off the chart and put back on a resync.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics.Contracts;
using System.Linq;
using System.Text;
using System.Windows.Media;
using BelreVo.Platform.Application.ICS.Application.Services;
using BelreVo.Platform.Application.ICS.Core;
using BelreVo.Platform.Application.ICS.Core.IEnumerableExtensions;
using BelreVo.Platform.Application.ICS.General;
using BelreVo.Platform.Application.ICS.General.FetcherCache.TickerMetadata;
using BelreVo.Platform.Application.ICS.General.TradingRecord;
using BelreVo.Platform.Application.ICS.ICS_Data_Fetcher;
using BelreVo.Platform.Application.ICS.Model.ChartBasicObjects.Data;
using BelreVo.Platform.Application.ICS.Model.ChartBasicObjects.Data.DataSource;
using BelreVo.Platform.Application.ICS.Model.ChartBasicObjects.Series;
using BelreVo.Platform.Application.ICS.Model.DataDefinition;
using BelreVo.Platform.Application.ICS.Model.TechnicalParameters;
using BelreVo.Platform.Application.ICS.Utilities;
using BelreVo.Interop.WelleDorUnicode;
using DrawStyle = BelreVo.Interop.WelleDor.DrawStyle;
using YAxisPosition = BelreVo.Platform.Application.ICS.Model.Axis.YAxisPosition;

namespace BelreVo.Platform.Application.ICS.Model
{
    /// <summary>
    /// A series that follows one primary series. The primary may not itself be a comp, and this
    /// series refuses to carry comps of its own (see CompsManager).
    /// </summary>
    public class ICS_CompSeries : ICS_Series, ICompSeriesChildBehavior
    {
        /// <summary>
        /// Name under which the primary-series observable property is created, so change
        /// notifications can be matched by this string.
        /// </summary>
        public const string PrimarySeriesPropertyName = "PrimarySeries";
        public const string IsSynchronizedWithPrimaryPropertyName = "IsSynchronizedWithPrimary";
        /// <summary>
        /// Readonly field assigned in the constructor body, which runs after the base constructor.
        /// Any override the base constructor invokes can therefore see it as null, which is why
        /// PrimarySeries uses ?. and several members test for a null primary.
        /// </summary>
        private readonly ObservableProperty<ICS_Series> _primarySeries;
        private readonly ObservableProperty<bool> _isSynchronizedWithPrimary;
        /// <summary>
        /// Set only by SetIDName and used as the leading text of the tooltip when the behavior
        /// supplies no tooltip format. Until then it is null, and StringBuilder treats a null start
        /// value as empty.
        /// </summary>
        private string m_sIDName;
        /// <summary>
        /// Persisted per-comp settings, including saved overrides, annotations and drawing tools.
        /// The constructor rejects null, but it is also readonly-assigned after base construction,
        /// so the CompInfo getter guards against reads that happen earlier.
        /// </summary>
        private readonly CompInfo _compInfo;

        public ICS_Series PrimarySeries => _primarySeries?.Value;

        /// <summary>
        /// The comp always plots against the primary's x axis rather than owning one.
        /// </summary>
        public override Axis.IXAxis XAxis => PrimarySeries.XAxis;

        public bool IsSynchronizedWithPrimary
        {
            get => _isSynchronizedWithPrimary.Value;
            private set => _isSynchronizedWithPrimary.Value = value;
        }

        /// <summary>
        /// Once the primary is set, the primary's manager is shared. In the fallback case each read
        /// builds a new empty manager, so anything stored on it is not kept between calls.
        /// </summary>
        public override SeriesTechnicalParameterManager TechnicalParametersManager
        {
            get
            {
                // I couldn't find a good design to get TechnicalParametersDefinition from the primary data (which is resolved after loading). Therefore, we return empty one.
                return _primarySeries != null
                    ? _primarySeries.Value.TechnicalParametersManager
                    : new SeriesTechnicalParameterManager(DataDefinition.TechnicalParametersDefinition.Empty, _state.Wrapper);
            }
        }

        #region Constructors

        /// <summary>
        /// Order matters: the primary is validated before it is dereferenced, and CompInfo and the
        /// attributes manager are set before InitializeCompState, which reads CompInfo and writes
        /// attributes through ObjectAttributes.
        /// </summary>
        public ICS_CompSeries(ICS_State state, DataGroup dataGroup, string ticker, SeriesInfo seriesInfo, string name,
        FrequencySetting freq, ICS_Series primarySeries, bool createData, CompInfo compInfo, IcsDrawStyle drawStyle, EndOfLineLabelsType endOfLineLabels = EndOfLineLabelsType.LatestValue)
            : base(state, dataGroup, seriesInfo, name, null, string.Empty, endOfLineLabels, drawStyle)
        {
            // Throws for a null primary or a comp primary before any member of primarySeries is
            // read.
            ValidatePrimarySeries(primarySeries);

            if (compInfo == null)
                throw new ArgumentNullException(nameof(compInfo), "CompInfo cannot be set to null.");

            _primarySeries = CreateProperty<ICS_Series>(PrimarySeriesPropertyName, primarySeries);
            _compInfo = compInfo;

            Ticker = ticker;
            DescriptionFormatString = primarySeries.DescriptionFormatString;
            // The label format is derived from the primary's format; the stats tag is appended
            // only when the chart displays stats for all series.
            LabelFormatString = GetCheckedAndFormattedLabel(primarySeries.LabelFormatString, m_seriesInfo.Behavior, PrimarySeries, _state.GetIcsChart().StatsDisplayMode == StatsDisplayType.AllSeries);
            // Replaces the attributes manager; GetCompSeriesAttributesManager and SetAttribute
            // depend on this being a CompSeriesAttributesManager.
            ObjectAttributes = new CompSeriesAttributesManager(state, this);

            // A comp whose CompInfo still has default settings starts synchronized; one restored
            // with overrides starts unsynchronized.
            _isSynchronizedWithPrimary = CreateProperty<bool>(IsSynchronizedWithPrimaryPropertyName, CompInfo.HasDefaultSettings);

            InitializeCompState();
            FixVisibility();
        }

        /// <summary>
        /// Tick mode makes a comp incompatible in addition to whatever the base class rejects.
        /// </summary>
        internal override bool IsIncompatibleWithFrequency()
        {
            return base.IsIncompatibleWithFrequency() || IsTickMode;
        }

        /// <summary>
        /// Builds one child data entry per slot of the primary's DataSet, in the same order, so
        /// indexes line up with the primary. Null slots and data used in a color draw-style role
        /// become null entries; the rest are rebuilt for the comp's ticker. Example: a primary set
        /// [price, null, colorData] yields [newPrice, null, null].
        /// </summary>
        public static IEnumerable<ICS_Data> GetCompChildrenDatasFromPrimary(ICS_State state, string ticker, SeriesInfo seriesInfo, string compName, ICS_Series primarySeries)
        {
            Contract.Requires(primarySeries != null);
            Contract.Requires(seriesInfo != null);
            Contract.Requires(state != null);

            var data = primarySeries.DataGroup;


            // Maps each non-null primary data by its data source id. Dictionary.Add throws
            // ArgumentException if two primary data share an id.
            var primaryDataLookup = new Dictionary<string, ICS_Data>();
            foreach (var value in data.DataSet.WhereNotNull())
            {
                primaryDataLookup.Add(value.GetDataSourceId(), value);
            }

            // Collects primary data that a behavior reference binds to a color role. The HashSet
            // keeps a source named in several roles only once.
            var roleDataSources = new HashSet<ICS_Data>();
            foreach (var dataSourceReference in seriesInfo.Behavior.DataSourceReferences)
            {
                foreach (var pair in dataSourceReference.DrawStyleRoles)
                {
                    if (DrawStyleCategoryHelper.IsColorRole(pair.Value))
                    {
                        ICS_Data daSource;
                        // The reference's DataItemId is matched against data source ids;
                        // references with no matching primary data are skipped.
                        if (primaryDataLookup.TryGetValue(dataSourceReference.DataSource.Definition.DataItemId, out daSource))
                        {
                            roleDataSources.Add(daSource);
                        }
                    }
                }
            }

            var compChildrenDatas = new List<ICS_Data>();
            // Iterates the full set, nulls included, so each output position matches the same
            // primary position.
            foreach (var pData in data.DataSet)
            {
                if (pData == null || roleDataSources.Contains(pData))
                {
                    // A null placeholder keeps the output aligned and tells callers there is no
                    // comp child for this slot.
                    compChildrenDatas.Add(null);
                }
                else
                {
                    var primaryDefinition = pData.GetAbsDefinition();
                    var primaryData = pData;
                    var shortName = seriesInfo.getShortName();
                    // A fresh FQL definition copying the primary's X and Y codes and cache time,
                    // so the comp's definition is its own object rather than the primary's.
                    var localFqlDataItem = new FqlDataItemDefinitions(
                    primaryDefinition.FqlDataItem.X.FqlCode,
                    primaryDefinition.FqlDataItem.Y.FqlCode,
                    primaryDefinition.FqlDataItem.CacheTime
                    );
                    // Throws NotImplementedException for definition types that
                    // ReplaceFqlDefinition does not handle.
                    var localDataItemDefinition = ReplaceFqlDefinition(primaryDefinition, localFqlDataItem);
                    // User attributes override build attributes of the same key in the copied X
                    // and Y attribute sets.
                    var primaryXBuildUserAttributes = GetCollapsedDataAttributes(primaryData.X.ObjectAttributes);
                    var primaryYBuildUserAttributes = GetCollapsedDataAttributes(primaryData.Y.ObjectAttributes);
                    // The default value format is added only when absent, so a format already on
                    // the primary's Y data wins.
                    if (!primaryYBuildUserAttributes.ContainsKey(Globals.FdsChartDefaultValueDataFormatAttribute.Key))
                        primaryYBuildUserAttributes.Add(Globals.FdsChartDefaultValueDataFormatAttribute.Key, Globals.FdsChartDefaultValueDataFormatAttribute.Value);

                    // The X label is taken from the primary data, while the Y label becomes the
                    // series short name.
                    var localDataSourceInfo = new FdsChartInfo(
                        new DataSourceLabelInfo(primaryData.Descriptor.ChartInfo.XLabel.Label, false),
                        new DataSourceLabelInfo(shortName, false),
                        primaryXBuildUserAttributes, primaryYBuildUserAttributes);
                    var localDescriptor = new DataSourceDescriptor(localDataItemDefinition, localDataSourceInfo);

                    // The object is created with the comp's name, the primary's original FQL item,
                    // the primary's x axis and the primary data's transformable flag.
                    var localData = ICS_Factories.CreateDataObject(state, localDescriptor, compName,
                    primaryDefinition.FqlDataItem, primarySeries.XAxis, primaryData.IsTransformable);
                    // The child data carries the comp's ticker, while its definitions come from
                    // the primary.
                    localData.SetTicker(ticker);
                    compChildrenDatas.Add(localData);
                }
            }
            
            return compChildrenDatas;
        }

        /// <summary>
        /// Returns a definition using the given FQL. A plain definition gets the new FQL directly.
        /// A calculation replaces it only inside the transformed historical definition and keeps
        /// the non-transformed definitions. A yield-curve spread is returned unchanged and the FQL
        /// is ignored.
        /// </summary>
        private static IDataItemDefinition ReplaceFqlDefinition(IDataItemDefinition original, FqlDataItemDefinitions fql)
        {
            Contract.Requires(original != null);
            Contract.Requires(fql != null);

            if (original is DataItemDefinition)
            {
                return (original as DataItemDefinition).With(fqlDataItem: fql);
            }
            else if (original is CalculationDataItemDefinition)
            {
                var originalCalc = (original as CalculationDataItemDefinition);
                var originalHist = originalCalc.Historical;
                return originalCalc.With(historical: new CalculationHistoricalDefinition(originalHist.TransformedDefinition.With(fqlDataItem: fql), originalHist.NonTransformedDefinitions));
            }
            else if (original is YieldCurveSpreadDataItemDefinition)
            {
                //returning orignal definition
                return original;
            }
            throw new NotImplementedException("Unknown type of IDataItemDefinition");
        }

        /// <summary>
        /// Merges build then user attributes into one dictionary, so a user value replaces a build
        /// value with the same key. Example: build Color=Red, user Color=Blue gives Color=Blue.
        /// </summary>
        private static Dictionary<string, string> GetCollapsedDataAttributes(AttributesManager attributesManager)
        {
            var collapsedAttrs = Attributes.GetAttrsAsDictionary(attributesManager.GetBuildAttributes());
            foreach (var pair in Attributes.GetAttrsAsDictionary(attributesManager.GetUserAttributes()))
            {
                collapsedAttrs[pair.Key] = pair.Value;
            }
            return collapsedAttrs;
        }

        #endregion

        #region ColorSetting

        public override BelreVo.Platform.Application.ICS.Model.SeriesColorSettings.ISeriesColorSetting ColorSetting
        {
            get
            {
                return base.ColorSetting;
            }
            set
            {
                Contract.Requires(value != null);
                // Stored in CompInfo first, then applied. OverrideCompInfo does not write
                // ColorSetting itself, so this assignment is how the user's color gets saved.
                CompInfo.ColorSetting = value;
                base.ColorSetting = value;
                // Marks the comp as overridden and snapshots the rest of its settings.
                OverrideCompInfo();
            }
        }

        /// <summary>
        /// Same color update as the ColorSetting setter but without OverrideCompInfo, so the sync
        /// flags stay as they are. Used when applying the primary's state or replaying saved
        /// settings.
        /// </summary>
        public void SetSeriesColorAndStaySynchronized(BelreVo.Platform.Application.ICS.Model.SeriesColorSettings.ISeriesColorSetting setting)
        {
            CompInfo.ColorSetting = setting;
            base.ColorSetting = setting;
        }

        #endregion

        #region Comp State Initialization

        /// <summary>
        /// Propagating build attributes are always copied. Then either the full primary state or
        /// the saved overrides are applied, and the dates and composite options are always taken
        /// from the primary. SysPickable is set last, after the attribute sync steps.
        /// </summary>
        private void InitializeCompState()
        {
            SetCompToParentBuildAttr();
            if (CompInfo.HasDefaultSettings)
            {
                SetCompToParentState();
            }
            else
            {
                ApplyCompInfoOverrides();
            }
            InitAlwaysSyncedProperties();
            ObjectAttributes.ChangeUserAttribute("SysPickable", "True");
        }

        private static void ValidatePrimarySeries(ICS_Series primarySeries)
        {
            if (primarySeries == null)
                throw new ArgumentNullException(nameof(primarySeries));

            // Comps are one level deep; a comp as primary is rejected.
            if (primarySeries is ICS_CompSeries)
                throw new NotSupportedException("A Comp cannot have another Comp as its Primary Series.");
        }

        /// <summary>
        /// Relative and index modes also settle the axis afterwards, while absolute and hidden
        /// modes leave it alone. Both relative and index receive an empty plot name. Any other
        /// value throws ArgumentException.
        /// </summary>
        public void InitDataMode(DataMode dataMode)
        {
            switch (dataMode)
            {
                case DataMode.REL_MODE:
                    RelativeFromParent(string.Empty);
                    SetAxisBasedOnSyncState();
                    break;
                case DataMode.IND_MODE:
                    IndexFromParent(string.Empty);
                    SetAxisBasedOnSyncState();
                    break;
                case DataMode.ABS_MODE:
                    AbsoluteFromParent();
                    break;
                case DataMode.HID_MODE:
                    HideFromParent();
                    break;
                default:
                    throw new ArgumentException(dataMode.GetDescription() + " is not a valid DataMode.", nameof(dataMode));
            }
        }

        /// <summary>
        /// With default settings the primary's axis and selection type are copied. Otherwise
        /// CompInfo decides: AXIS_AUTO means automatic selection, and any other axis type counts as
        /// user-selected before the base single-argument SetAxis applies it.
        /// </summary>
        private void SetAxisBasedOnSyncState()
        {
            if (CompInfo.HasDefaultSettings)
            {
                SetAxisFromParent((int)PrimarySeries.GetSelectedAxis(),
                PrimarySeries.GetAxisSelectionType(), false);
            }
            else
            {
                ChangeAxisSelectionType(CompInfo.AxisType != AxisType.AXIS_AUTO);
                base.SetAxis((int)CompInfo.AxisType);
            }
        }
        #endregion

        /// <summary>
        /// Left empty: a comp's color is applied during InitializeCompState, either the
        /// synchronized solid color or CompInfo.ColorSetting.
        /// </summary>
        protected override void InitializeColorSetting()
        {
        }

        public override ICS_Object Parent
        {
            get
            {
                // With no parent of its own, the comp reports the primary's parent.
                if (_parent.Value == null && PrimarySeries != null)
                    return PrimarySeries.Parent;

                return _parent.Value;
            }
            set
            {
                // Code contract: only the primary's own parent may be assigned.
                Contract.Requires(ReferenceEquals(value, PrimarySeries.Parent));
                _parent.Value = value;
            }
        }

        public override CompSeriesManager CompsManager
        {
            get
            {
                // Throws if any comp has been attached to this series, so callers cannot nest
                // comps through this manager.
                if (base.CompsManager.CompCount > 0)
                {
                    throw new InvalidOperationException(
                        "A comparison series cannot have child comparison series.");
                }

                return base.CompsManager;
            }
        }

        public CompInfo CompInfo
        {
            get
            {
                // Reached only when read before the constructor body assigned the field, for
                // example from the base constructor.
                if (_compInfo == null)
                {
                    throw new InvalidOperationException("CompInfo has not yet been properly initialized.");
                }

                return _compInfo;
            }
        }

        /// <summary>
        /// With a MultipleIdentifierLabelMask, labelInput is ignored. If the primary is in
        /// single-identifier mode, the primary's Label is formatted into the mask; otherwise the
        /// primary's Label is used as is. Without a mask, labelInput is kept. Example: mask "{0} X"
        /// and primary label "P" give "P X".
        /// </summary>
        string GetCheckedAndFormattedLabel(string labelInput, SeriesBehavior behavior, ICS_Series primarySeries, bool addStats)
        {
            Contract.Requires(behavior != null);
            Contract.Requires(primarySeries != null);
            Contract.Requires(labelInput != null);

            //wrap with multiple identifier mask
            string label;
            if (!string.IsNullOrEmpty(behavior.MultipleIdentifierLabelMask))
            {
                if (PrimarySeries.IsLabelInSingleIdentifierMode())
                {
                    label = string.Format(behavior.MultipleIdentifierLabelMask, primarySeries.Label);
                }
                else
                {
                    label = primarySeries.Label;
                }
            }
            else
            {
                label = labelInput;
            }

            //add STATS token
            string retVal;
            if (addStats)
            {
                string STATS_TAG = Util.MakeTag("FDS_STATS");
                // The Contains check stops the tag being appended twice when the label is rebuilt
                // from a format that already carries it, as SetIDName does.
                if (!label.Contains(STATS_TAG))
                {
                    label += STATS_TAG;
                }
            }

            return retVal = label;
        }

        /// <summary>
        /// Stores the id used by the tooltip and rebuilds the label format. Each non-null data's Y
        /// label is set to its DataItemId and pushed to the chart as a batch. The tooltip is
        /// refreshed last so it picks up the new id.
        /// </summary>
        public void SetIDName(string idName)
        {
            Contract.Requires(!string.IsNullOrEmpty(idName));

            m_sIDName = idName;
            LabelFormatString = GetCheckedAndFormattedLabel(LabelFormatString, m_seriesInfo.Behavior, PrimarySeries, _state.GetIcsChart().StatsDisplayMode == StatsDisplayType.AllSeries);
            foreach (var data in DataGroup.DataSet)
            {
                if (data != null)
                {
                    var newLabel = data.Descriptor.Definition.DataItemId;
                    data.Y.ObjectAttributes.ChangeUserAttribute(FdsChartConstants.Label, newLabel);
                    data.Y.Label = newLabel;
                    _state.GetChart().SetAttributes(data.Y.Name, SetFlags.SET_BATCH_FLAG | SetFlags.SET_APP_FLAGS, data.Y.ObjectAttributes.GetUserAttributes());
                }
            }

            UpdateTooltip();
        }

        private CompSeriesAttributesManager GetCompSeriesAttributesManager()
        {
            var attributesManager = ObjectAttributes as CompSeriesAttributesManager;
            if (attributesManager == null)
            {
                throw new InvalidOperationException("ObjectAttributes was not successfully overridden for this comp series.");
            }
            return attributesManager;
        }

        /// <summary>
        /// Runs a synchronous fetch of the audit link formula for the comp's ticker, built on the
        /// primary's transformed Y FQL and the given index. Returns the NA value as a string when
        /// the result is null or NA.
        /// </summary>
        public override string GetAuditLink(int index)
        {
            var fqlRequests = new DataRequestGroup();
            var auditLinkFql = new FqlRequest(Ticker,
                FqlUtils.GetAuditLinkFormula(GetYDataFqlForDecorating(), index));
            fqlRequests.AddRequest(auditLinkFql);
            _state.DataFetcher.Execute(fqlRequests);
            var result = fqlRequests.GetResult(auditLinkFql).FirstOrDefault();
            if (result == null || result == NA.Val)
            {
                return (string)NA.Val;
            }
            else
            {
                return result.ToString();
            }
        }

        /// <summary>
        /// Only queues the request; ProcessAuditabilityUpdate reads the answer after the group has
        /// been executed.
        /// </summary>
        protected override void RequestAuditabilityUpdate(DataRequestGroup fqlRequests)
        {
            var fqlRequest = new FqlRequest(Ticker, FqlUtils.GetCanAuditFormula(GetYDataFqlForDecorating()));
            fqlRequests.AddRequest(fqlRequest);
        }

        protected override bool ProcessAuditabilityUpdate(DataRequestGroup fqlRequests)
        {
            // The result is looked up with a request rebuilt from the same ticker and formula as
            // RequestAuditabilityUpdate adds, so the two constructions must stay identical.
            var canAudit = new FqlRequest(Ticker, FqlUtils.GetCanAuditFormula(GetYDataFqlForDecorating()));
            return FqlUtils.HasIsavReturnedTrue(NaConvert.Convert<int>(fqlRequests.GetResult(canAudit).FirstOrDefault()));
        }

        /// <summary>
        /// After the base update, each text-box drawing tool stored in CompInfo refreshes its data
        /// from this series; names that no longer resolve to a SeriesTextBoxSeries are skipped.
        /// </summary>
        public override void ProcessUpdate(bool updateChildren, DataRequestGroup fqlRequests)
        {
            base.ProcessUpdate(updateChildren, fqlRequests);
            foreach (var textSeriesData in CompInfo.SeriesDrawingDataList.OfType<SeriesTextBoxDrawingData>())
            {
                var textSeries = _state.GetIcsChart().GetSeries(textSeriesData.Name) as SeriesTextBoxSeries;
                if (textSeries != null)
                    textSeries.UpdateTextSeriesFdsChartDataFromParentSeries();
            }
        }

        /// <summary>
        /// Uses the primary's default data source Y FQL, but resolves its parameters with this
        /// comp's own fully resolved frequency.
        /// </summary>
        public override string GetYDataFqlForDecorating()
        {
            var transformedFqlY = PrimarySeries.GetDefaultPrimaryDataSource().GetTransformedYFqlCode();
            return _state.ParseFQLParameters(transformedFqlY, 
                GetFullyResolvedFrequency());
        }

        /// <summary>
        /// The comp uses the primary's FQL variable overrides rather than its own.
        /// </summary>
        public override IEnumerable<KeyValuePair<string, string>> GetFqlVariableOverrides()
        {
            return PrimarySeries.GetFqlVariableOverrides();
        }

        public static bool IsOverridableAttr(string attr)
        {
            return CompareSeriesInheritedAttributes.IsOverridable(attr);
        }

        public static bool IsPropagatingAttr(string attr)
        {
            return CompareSeriesInheritedAttributes.IsPropagating(attr);
        }

        /// <summary>
        /// Without a behavior tooltip, the text reads "&lt;id&gt; (&lt;ticker&gt;): " followed by a
        /// nested property showing the Y value, dimension 0, at the crosshair index. With one, the
        /// behavior string is formatted with the series Name as {0} before the same property is
        /// appended.
        /// </summary>
        public override void UpdateTooltip()
        {
            if (string.IsNullOrEmpty(GetTooltip()))
            {
                StringBuilder indexTooltip = new StringBuilder(m_sIDName);

                indexTooltip.Append(" (");
                indexTooltip.Append(Ticker);
                indexTooltip.Append(")");

                _tooltip = string.Format("{0}: <FDSProperty name=\"{1}\" dimension=\"{2}\" object=\"{3}\" index=\"<FDSProperty name=\"FDSCrosshairIndex\" object=\"{3}\">\">\n", indexTooltip.ToString(), "FDSDataY", 0, Name);
            }
            else
            {
                _tooltip = string.Format("{0}: <FDSProperty name=\"{1}\" dimension=\"{2}\" object=\"{3}\" index=\"<FDSProperty name=\"FDSCrosshairIndex\" object=\"{3}\">\">\n", string.Format(GetTooltip(), Name), "FDSDataY", 0, Name);
            }
        }

        public override string GetTooltip()
        {
            return m_seriesInfo.Behavior.MultipleIdentifierTooltipSeries;
        }

        public ICS_Series GetPrimarySeries()
        {
            return PrimarySeries;
        }

        /// <summary>
        /// Comps cannot be duplicated, removed or given their own period, and annotation support
        /// follows the primary.
        /// </summary>
        internal override SeriesMenuInfo GetMenuInfo()
        {
            var seriesMenuInfo = base.GetMenuInfo();
            seriesMenuInfo.IsCompSeries = true;
            seriesMenuInfo.SupportsDuplicate = false;
            seriesMenuInfo.IsAuditable = IsAuditable;
            seriesMenuInfo.SupportsAnnotation = PrimarySeries.SupportsAnnotations;
            seriesMenuInfo.SupportsPeriod = false;
            seriesMenuInfo.SupportsRemove = false;
            return seriesMenuInfo;
        }

        /// <summary>
        /// Valid when a primary exists and either has a ticker or does not need one.
        /// </summary>
        public bool IsBasedOnValidPrimarySeries()
        {
            if (GetPrimarySeries() == null)
                return false;
            return !string.IsNullOrEmpty(GetPrimarySeries().GetTicker()) || !GetPrimarySeries().NeedsTicker;
        }

        /// <summary>
        /// Returns -1 without a primary; otherwise the primary supplies this comp's position among
        /// its comps.
        /// </summary>
        public override int GetSeriesNum()
        {
            if (PrimarySeries == null)
                return -1;
            return PrimarySeries.GetCompSeriesNum(this);
        }

        /// <summary>
        /// Comps are not editable, can be double-clicked, and are excluded from plot enumeration.
        /// </summary>
        public override bool IsEditable
        {
            get
            {
                return false;
            }
        }

        public override bool IsDoubleClickable
        {
            get
            {
                return true;
            }
        }

        public override bool IsPlotEnumerable
        {
            get { return false; }
        }

        #region Static Helpers

        /// <summary>
        /// Attribute policy for comps. Overridable attributes may be saved in
        /// CompInfo.SeriesAttributes and are stripped or reapplied during sync; propagating
        /// attributes are copied from the primary. Attributes not in the table are both. Example:
        /// SeriesColor may be overridden but is not copied, TooltipText is copied but not
        /// overridable, and Menu is neither.
        /// </summary>
        private static class CompareSeriesInheritedAttributes
        {
            public static bool IsOverridable(string attr)
            {
                return !_unInheritedSet.ContainsKey(attr) || _unInheritedSet[attr].IsOverridable;
            }

            public static bool IsPropagating(string attr)
            {
                return !_unInheritedSet.ContainsKey(attr) || _unInheritedSet[attr].IsPropagating;
            }

            private struct CompAttributeRestriction
            {
                public readonly bool IsOverridable;
                public readonly bool IsPropagating;
                public CompAttributeRestriction(bool isOverridable, bool isPropagating)
                {
                    IsOverridable = isOverridable;
                    IsPropagating = isPropagating;
                }
            }

            /// <summary>
            /// Keys use the default Dictionary comparer, so lookups are case-sensitive.
            /// </summary>
            private static Dictionary<string, CompAttributeRestriction> _unInheritedSet = new Dictionary<string, CompAttributeRestriction>
            {
                { "SeriesNumber",       new CompAttributeRestriction(false, false) },
                { "Menu",               new CompAttributeRestriction(false, false) },
                { "MenuXML",            new CompAttributeRestriction(false, false) },
                { "LeftMenu",           new CompAttributeRestriction(false, false) },
                { "LeftMenuXML",        new CompAttributeRestriction(false, false) },
                { "LegendOrderIndex",   new CompAttributeRestriction(false, false) },
                { "TooltipText",        new CompAttributeRestriction(false, true) },
                { "SeriesValueText",    new CompAttributeRestriction(false, false) },
                { "SeriesFootnoteText", new CompAttributeRestriction(false, false) },
                { "SeriesColor",        new CompAttributeRestriction(true, false) },
                { "SysPickable",        new CompAttributeRestriction(false, false) },
            };
        }

        #endregion

        public bool SupportsVariablePeriodFrequency()
        {
            return false;
        }

        #region Comp Resync Functions

        /// <summary>
        /// Every build and user attribute name currently on the comp is reset on the chart before
        /// the state is rebuilt, so stale overrides do not survive. The rebuilt build and user
        /// attributes are then pushed in batch mode, build first.
        /// </summary>
        public void ResyncCompToParent()
        {
            //Clear comp child overrides
            var attrToRemove = Attributes.GetAttrsAsDictionary(ObjectAttributes.GetBuildAttributes()).Keys.ToList();
            attrToRemove.AddRange(Attributes.GetAttrsAsDictionary(ObjectAttributes.GetUserAttributes()).Keys.ToList());
            _state.GetChart().ResetAttributes(Name, attrToRemove);

            ResyncToParentHelper();

            _state.GetChart().SetAttributes(Name, SetFlags.SET_BATCH_FLAG | SetFlags.SET_APP_FLAGS, ObjectAttributes.GetBuildAttributes());
            _state.GetChart().SetAttributes(Name, SetFlags.SET_BATCH_FLAG | SetFlags.SET_APP_FLAGS, ObjectAttributes.GetUserAttributes());
        }

        private void ResyncToParentHelper()
        {
            // CompInfo is reset before the state copy because the axis step inside
            // SetCompToParentState branches on CompInfo.HasDefaultSettings.
            CompInfo.SetDefaultProperties();
            SetCompToParentBuildAttr();
            SetCompToParentState();
            // Set after the primary state has been copied.
            IsSynchronizedWithPrimary = true;
        }

        /// <summary>
        /// Adds or replaces only propagating build attributes; existing comp attributes are not
        /// removed here.
        /// </summary>
        private void SetCompToParentBuildAttr()
        {
            var primaryBuildAttrs = Attributes.GetAttrsAsDictionary(PrimarySeries.ObjectAttributes.GetBuildAttributes());
            foreach (var pAttr in primaryBuildAttrs)
            {
                if (IsPropagatingAttr(pAttr.Key))
                    ObjectAttributes.ChangeBuildAttribute(pAttr.Key, pAttr.Value);
            }
        }

        /// <summary>
        /// Copies frequency, draw style (downgraded if needed), axis and end-of-line labels from
        /// the primary, then applies a solid color without overriding. Overridable user attributes
        /// are stripped and the primary's propagating ones copied, so SeriesColor is removed and
        /// not brought back. Currency is either defaulted or copied, and the label is rebuilt from
        /// the primary's format.
        /// </summary>
        private void SetCompToParentState()
        {
            UpdateIndividualFrequencyFromParent(PrimarySeries.Frequency);
            ChangeDrawStyleFromParent(PrimarySeries.ActiveDrawStyle);
            SetAxisBasedOnSyncState();
            SetEndOfLineLabelsFromParent(PrimarySeries.EndOfLineLabelsMode.DisplayedMode);
            SetSeriesColorAndStaySynchronized(new BelreVo.Platform.Application.ICS.Model.SeriesColorSettings.SolidColorSetting(true, default(Color)));
            RemoveOverrideableAttributes(ObjectAttributes);
            var primaryUserAttrs = Attributes.GetAttrsAsDictionary(PrimarySeries.ObjectAttributes.GetUserAttributes());
            foreach (var pAttr in primaryUserAttrs)
            {
                if (IsPropagatingAttr(pAttr.Key))
                    ObjectAttributes.ChangeUserAttribute(pAttr.Key, pAttr.Value);
            }
            if (PrimarySeries.CurrencyResolver.IsDefaulted)
            {
                DefaultCurrency();
            }
            else
            {
                SetCurrencyFromParent(PrimarySeries.CurrencyResolver.GetCurrencyInfo());
            }
            LabelFormatString = GetCheckedAndFormattedLabel(PrimarySeries.LabelFormatString, m_seriesInfo.Behavior, PrimarySeries, _state.GetIcsChart().StatsDisplayMode == StatsDisplayType.AllSeries);
        }

        /// <summary>
        /// Dates and composite options always mirror the primary, whether or not the comp has
        /// overrides.
        /// </summary>
        private void InitAlwaysSyncedProperties()
        {
            SetStartDateFromParent(PrimarySeries.StartDate.Date);
            SetEndDateFromParent(PrimarySeries.EndDate.Date);
            SetCompositeReturns(PrimarySeries.CompositeReturns);
            SetCompositeWeightings(PrimarySeries.CompositeWeightings);
        }
        #endregion

        protected override bool SupportsNonUniqueFrequency()
        {
            return false;
        }

        #region Overrides
        public override void SetCurrency(CurrencyInfo currCode)
        {
            // An unchanged currency returns early, so it does not mark the comp as overridden.
            if (!BelreVo.Platform.Application.ICS.Model.CurrencyResolver.ShouldCurrencyBeChanged(CurrencyResolver, currCode))
                return;

            base.SetCurrency(currCode);
            OverrideCompInfo();
        }

        internal override void SetSeriesEndOfLineLabelsMode(EndOfLineLabelsType newMode)
        {
            base.SetSeriesEndOfLineLabelsMode(newMode);
            OverrideCompInfo();
        }

        public override void UpdateIndividualFrequency(FrequencySetting newFreq)
        {
            base.UpdateIndividualFrequency(newFreq);
            OverrideCompInfo();
        }

        public override BelreVo.Platform.Application.ICS.General.FrequencySetting Frequency
        {
            get
            {
                return base.Frequency;
            }
            set
            {
                base.Frequency = value;
                OverrideCompInfo();
            }
        }

        /// <summary>
        /// Hiding clears both sync flags without taking a CompInfo snapshot; SetHideFromParent
        /// skips this.
        /// </summary>
        public override void SetHide(bool value)
        {
            CompInfo.HasDefaultSettings = false;
            IsSynchronizedWithPrimary = false;
            base.SetHide(value);
        }

        public override void SetAxis(int axis, bool forceRefresh, bool rawFdsChartValue)
        {
            base.SetAxis(axis, forceRefresh, rawFdsChartValue);
            OverrideCompInfo();
            // Drawing tools on the comp follow its new axis.
            SetAllSeriesDrawingToolsAxis();
        }

        public override void ChangeDrawStyle(IcsDrawStyle drawStyle)
        {
            Contract.Requires(drawStyle != null);
            // The style is downgraded before it is applied, so OverrideCompInfo then saves the
            // downgraded style.
            base.ChangeDrawStyle(GetCompFriendlyDrawStyle(drawStyle));
            OverrideCompInfo();
        }

        public override void AddAnnotationInfo(SelectedAnnotation annotInfo)
        {
            base.AddAnnotationInfo(annotInfo);
            // Mirrored into CompInfo so AddCompAnnotations can put the annotation back on the
            // chart later.
            CompInfo.AnnotationInfoList.Add(annotInfo);
        }

        public override void RemoveAnnotationInfo(SelectedAnnotation annotInfo)
        {
            base.RemoveAnnotationInfo(annotInfo);
            CompInfo.AnnotationInfoList.Remove(annotInfo);
        }

        public override void ClearAnnotationInfo()
        {
            base.ClearAnnotationInfo();
            CompInfo.AnnotationInfoList.Clear();
        }

        public override bool AddDrawingTool(SeriesDrawingData drawingTool)
        {
            var retVal = base.AddDrawingTool(drawingTool);
            // Stored in CompInfo whatever the base call returned, and flagged as managed by its
            // parent series.
            CompInfo.SeriesDrawingDataList.Add(drawingTool);
            drawingTool.IsManagedByParentSeries = true;
            return retVal;
        }

        public override void RemoveDrawingTool(SeriesDrawingData drawingTool)
        {
            base.RemoveDrawingTool(drawingTool);
            CompInfo.SeriesDrawingDataList.Remove(drawingTool);
        }

        /// <summary>
        /// The override goes through the comp's attributes manager and affects only this series,
        /// which is the only series returned.
        /// </summary>
        public override IEnumerable<ICS_Series> SetAttribute(string attributeName, string attributeValue)
        {
            GetCompSeriesAttributesManager().OverrideUserAttribute(attributeName, attributeValue);
            return new List<ICS_Series> { this };
        }
        #endregion

        #region Override Comp Info Functions
        /// <summary>
        /// Marks the comp as overridden and snapshots frequency, draw style, axis, currency and
        /// end-of-line labels into CompInfo. SeriesAttributes is rebuilt from scratch with only the
        /// overridable user attributes. Example: user attributes SeriesColor, Menu and Foo save
        /// SeriesColor and Foo.
        /// </summary>
        public void OverrideCompInfo()
        {
            CompInfo.HasDefaultSettings = false;
            IsSynchronizedWithPrimary = false;
            var currentDrawStyle = ActiveDrawStyle;
            CompInfo.Frequency = Frequency;
            CompInfo.DrawStyle = currentDrawStyle.GetFdsChartDrawStyleCastedToIntToString();
            CompInfo.AxisType = GetSelectedAxis();
            CompInfo.CurrencyCode = CurrencyResolver.GetCurrencyInfo();
            CompInfo.EndOfLineLabels = EndOfLineLabelsMode.DisplayedMode;
            CompInfo.SeriesAttributes.Clear();

            foreach (var pair in ObjectAttributes.GetUserAttributes().Select(pAttr => Attributes.GetAttrAsPair(pAttr)))
            {
                if (IsOverridableAttr(pair.Key))
                    CompInfo.SeriesAttributes[pair.Key] = pair.Value;
            }
        }

        /// <summary>
        /// Does nothing for a comp with default settings. Otherwise it applies the saved axis, the
        /// draw style when its string converts, currency, end-of-line labels and color. Overridable
        /// attributes are stripped and then replaced by the saved ones, with a saved Label entry
        /// used directly as the label format.
        /// </summary>
        public void ApplyCompInfoOverrides()
        {
            if (CompInfo.HasDefaultSettings)
                return;
            SetAxisBasedOnSyncState();
            string label;
            if (!string.IsNullOrEmpty(CompInfo.DrawStyle)
                && IcsDrawStyleInterops.TryConvertFromFdsChartDrawStyleToIcsDrawStyle(CompInfo.DrawStyle, out var drawStyleFromCompInfo))
            {
                base.ChangeDrawStyle(drawStyleFromCompInfo);
            }

            SetCurrencyFromParent(CompInfo.CurrencyCode);
            SetEndOfLineLabelsFromParent(CompInfo.EndOfLineLabels);
            SetSeriesColorAndStaySynchronized(CompInfo.ColorSetting);
            RemoveOverrideableAttributes(ObjectAttributes);

            if (CompInfo.SeriesAttributes.TryGetValue(FdsChartConstants.Label, out label))
            {
                LabelFormatString = label;
            }

            foreach (var pair in CompInfo.SeriesAttributes.Where(pair => IsOverridableAttr(pair.Key)))
            {
                ObjectAttributes.ChangeUserAttribute(pair.Key, pair.Value);
            }
        }

        /// <summary>
        /// Removes every user attribute the comp may override, leaving the non-overridable ones
        /// such as SysPickable.
        /// </summary>
        private void RemoveOverrideableAttributes(AttributesManager objectAttributes)
        {
            var overrideableAttrs = Attributes.GetAttrsAsDictionary(objectAttributes.GetUserAttributes());
            foreach (var pAttr in overrideableAttrs)
            {
                if (IsOverridableAttr(pAttr.Key))
                    objectAttributes.RemoveUserAttribute(pAttr.Key);
            }
        }

        #endregion

        #region Comp Drawing Tool And Annotation Functions

        /// <summary>
        /// The list is copied and cleared before the loop, so CompInfo.AnnotationInfoList can
        /// change while each annotation is added to the chart and recorded in the map.
        /// </summary>
        public void AddCompAnnotations()
        {
            if (CompInfo.AnnotationInfoList.Count > 0)
            {
                var annotations = new List<SelectedAnnotation>(CompInfo.AnnotationInfoList);
                CompInfo.AnnotationInfoList.Clear();
                foreach (var annot in annotations)
                {
                    _state.GetIcsChart().AddAnnotationToChart(annot, Name, addToMap: true);
                }
            }
        }

        /// <summary>
        /// Each stored tool is detached from CompInfo, optionally has its name cleared, and is
        /// pointed at this series before being added to the chart. A result that is not a
        /// SeriesDrawingSeries throws, and tools added before it stay on the chart.
        /// </summary>
        public void AddCompDrawingToolsToChart(bool createNewDrawingSeriesName)
        {
            if (CompInfo.SeriesDrawingDataList.Count > 0)
            {
                var dtManager = _state.GetIcsChart().GetDrawingToolsManager();
                var compDTs = new List<SeriesDrawingData>(CompInfo.SeriesDrawingDataList);
                CompInfo.SeriesDrawingDataList.Clear();
                foreach (var drawing in compDTs)
                {
                    if (createNewDrawingSeriesName)
                    {
                        drawing.Name = string.Empty;
                    }

                    drawing.Series = Name;
                    if (!(dtManager.AddDrawingToolToChart(drawing) is SeriesDrawingSeries))
                    {
                        throw new Exception(
                            string.Format("Could not add the {0} to the Comparison Series.",
                            drawing.ToolType.GetDescription()));
                    }
                }
            }
        }

        /// <summary>
        /// If there are any drawing tools applied to the comp, remove from the chart and store it in CompInfo
        /// so we can re-apply on comp resync
        /// </summary>
        public void RemoveCompDrawingToolsFromChart()
        {
            // Expects every stored name to resolve to a DrawingSeries, whose custom attributes are
            // captured before the tool is removed.
            if (CompInfo.SeriesDrawingDataList.Count > 0)
            {
                var dtManager = _state.GetIcsChart().GetDrawingToolsManager();
                // Extract drawing tools from comp, store somewhere and remove from comp
                var compDTs = new List<SeriesDrawingData>(CompInfo.SeriesDrawingDataList);
                foreach (var dtData in compDTs)
                {
                    (_state.GetIcsChart().GetSeries(dtData.Name) as DrawingSeries).UpdateCustomAttributes();
                    dtManager.RemoveDrawingTool(dtData.Name);
                    //Keep text box in comp info list
                    if (!(dtData is SeriesTextBoxDrawingData))
                        CompInfo.SeriesDrawingDataList.Add(dtData);
                }
            }
        }

        #endregion

        #region Comp State and Sync Helper Functions

        /// <summary>
        /// Rebuilds the resolver from the given currency, the chart's British currency setting and
        /// the comp's ticker. GetServiceOrThrow throws if the ticker metadata cache is not
        /// registered.
        /// </summary>
        public void SetCurrencyFromParent(CurrencyInfo currencyCode)
        {
            CurrencyResolver = new SeriesCurrencyResolver(currencyCode, _state.BritishCurrencySetting, Ticker, _state.GetIcsChart(), _state.ServiceProvider.GetServiceOrThrow<TickerMetadataCache>());
        }

        /// <summary>
        /// The date resolver needs both the date resolution service and the trading record cache; a
        /// missing service throws.
        /// </summary>
        public void SetStartDateFromParent(ContextRelativeDate newStartDate)
        {
            StartDate = new ContextRelativeDateResolver(newStartDate, _state.GetIcsChart(), _state.ServiceProvider.GetServiceOrThrow<IDateResolutionService>(), _state.ServiceProvider.GetServiceOrThrow<TradingRecordCache>());
        }

        public void SetEndDateFromParent(ContextRelativeDate newEndDate)
        {
            EndDate = new ContextRelativeDateResolver(newEndDate, _state.GetIcsChart(), _state.ServiceProvider.GetServiceOrThrow<IDateResolutionService>(), _state.ServiceProvider.GetServiceOrThrow<TradingRecordCache>());
        }

        public void SetCompositeWeightingFromParent(CompositeWeightingOptions compositeWeighting)
        {
            CompositeWeightings = compositeWeighting;
        }

        public void SetCompositeReturnsFromParent(CompositeReturnsOptions compositeReturns)
        {
            CompositeReturns = compositeReturns;
        }

        public void SetLabelFormatFromParent(string labelFormat)
        {
            LabelFormatString = labelFormat;
        }

        public void SetEndOfLineLabelsFromParent(EndOfLineLabelsType type)
        {
            // The displayed mode combines the requested type with the chart-wide mode and whether
            // the series needs a ticker.
            EndOfLineLabelsMode = new SeriesEndOfLineLabelsMode(type, _state.GetIcsChart().EndOfLineLabelsMode, NeedsTicker);
        }

        /// <summary>
        /// Sets the frequency through the bypass, then updates the children and the series menu;
        /// OverrideCompInfo is not reached.
        /// </summary>
        public void UpdateIndividualFrequencyFromParent(FrequencySetting newFreq)
        {
            SetFrequencyOnlyBypass(newFreq);
            UpdateChildrenWithResolvedFrequencyAndRaiseSeriesMenuEvent();
        }

        /// <summary>
        /// A user-selected axis is used as given. For automatic selection on a chart whose primary
        /// Y axis sits on the right, left and right are swapped, and any value other than AXIS_LEFT
        /// becomes AXIS_LEFT. Example: AXIS_LEFT on such a chart becomes AXIS_RIGHT. Drawing tools
        /// then follow.
        /// </summary>
        public void SetAxisFromParent(int axis, bool axisSelected, bool fromTemplate)
        {
            ChangeAxisSelectionType(axisSelected);
            if (axisSelected)
            {
                SetUserAxis(axis, fromTemplate);
            }
            else
            {
                if (_state.GetIcsChart().PrimaryYAxisPosition == YAxisPosition.Right)
                {
                    if ((int)AxisType.AXIS_LEFT == axis)
                    {
                        axis = (int)AxisType.AXIS_RIGHT;
                    }
                    else
                    {
                        axis = (int)AxisType.AXIS_LEFT;
                    }
                }
                SetAutoAxis(axis);
            }
            SetAllSeriesDrawingToolsAxis();
        }

        /// <summary>
        /// Walks every drawing-tool child and copies this series' axis state to each one found as a
        /// SeriesDrawingSeries; others are skipped.
        /// </summary>
        private void SetAllSeriesDrawingToolsAxis()
        {
            foreach (var drawingToolList in m_drawingToolChildren.Values)
            {
                foreach (var drawingTool in drawingToolList)
                {
                    var drawingSeries = _state.GetIcsChart().GetSeries(drawingTool.Name) as SeriesDrawingSeries;
                    if (drawingSeries != null)
                    {
                        drawingSeries.SetAxisStateFrom(this);
                    }
                }
            }
        }

        /// <summary>
        /// On charts whose type does not support multi-dimensional comps, any style whose category
        /// has more than one Y dimension becomes a plain line. Example: a category reporting 4 Y
        /// dimensions falls back to a line, while a 1-dimension style is kept.
        /// </summary>
        private IcsDrawStyle GetCompFriendlyDrawStyle(IcsDrawStyle drawStyle)
        {
            Contract.Requires(drawStyle != null);

            var newDrawStyle = drawStyle;
            if (!State.GetIcsChart().ChartTypeBehavior.SupportsMultiDimensionalComps
               && DrawStyleCategoryHelper.GetDrawStyleCategoryFromFdsChartDrawStyle(drawStyle.FdsChartDrawStyle).YDimensions > 1)
            {
                newDrawStyle = new IcsDrawStyle(LineDrawStyleCategory.Instance, DrawStyle.FC_DRAW_LINE);
            }

            return newDrawStyle;
        }

        /// <summary>
        /// Applies the parent's style with the same downgrade but without OverrideCompInfo.
        /// </summary>
        public void ChangeDrawStyleFromParent(IcsDrawStyle drawStyle)
        {
            base.ChangeDrawStyle(GetCompFriendlyDrawStyle(drawStyle));
        }

        public void ChangeUserAttributeFromParent(string attrName, string attrValue)
        {
            // Non-propagating attributes, such as the comp's menu or series number, are ignored.
            if (IsPropagatingAttr(attrName))
                ObjectAttributes.ChangeUserAttribute(attrName, attrValue);
        }

        /// <summary>
        /// These wrappers run the base mode changes without OverrideCompInfo, so the sync state is
        /// unchanged.
        /// </summary>
        public void IndexFromParent(string plotName, bool forTemplate = false)
        {
            Index(plotName, forTemplate);
        }

        public void RelativeFromParent(string plotName, bool forTemplate = false)
        {
            Relative(plotName, forTemplate);
        }

        public void AbsoluteFromParent(bool forTemplate = false)
        {
            Absolute(forTemplate);
        }

        public void HideFromParent()
        {
            Hide();
        }

        public void UpdateRelativeInfoFromParent()
        {
            UpdateRelativeInfo();
        }

        /// <summary>
        /// Calls the base directly, skipping the flag clearing done by this class's SetHide.
        /// </summary>
        public void SetHideFromParent(bool value)
        {
            base.SetHide(value);
        }
        #endregion
    }
}
