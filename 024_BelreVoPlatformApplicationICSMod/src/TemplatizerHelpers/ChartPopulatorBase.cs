/*
 * Builds a live chart object from a saved chart template. The constructor reads the series
 * behaviour JSON from the template's ICS plot options into a series-info map, then builds a
 * hierarchy map of the template's series and data. It also creates the series and
 * custom-annotation deserializers and hands them the shared dictionaries. Derived classes
 * implement PopulateChart by calling the protected steps: variables, properties, plots, series,
 * data objects, annotations, identifiers. Order matters: MapIcsVariables must fill the variable
 * map before AddPlot, AddAnnotations or data creation read it, and InitializePlots only finds
 * plots that AddAllPlots has already added. Data objects are created either from the template's
 * own ICS data elements or from its raw chart data. Each one is recorded in the chart's data
 * collection and in a per-series lookup. That lookup is later consulted to adjust related High/Low
 * data.
 */
namespace BelreVo.Platform.Application.ICS.Model.TemplatizerHelpers
{
    using System;
    using System.Collections.Generic;
    using System.Diagnostics.CodeAnalysis;
    using System.Diagnostics.Contracts;
    using System.Linq;
    using System.Runtime.CompilerServices;
    using System.Windows.Media;
    using Application.Services;
    using Core;
    using Core.LoggerExtensions;
    using BelreVo.Interop.MidaTia;
    using BelreVo.Platform.Application.ICS.General;
    using BelreVo.Platform.Application.ICS.Model.ChartTypes;
    using BelreVo.Platform.Application.ICS.Utilities;
    using BelreVo.Utilities.Atlas;
    using Linq;
    using log4net;
    using DataDefinition;
    using Documents;
    using General.ChartTypeBehavior;
    using General.FetcherCache.TickerMetadata;
    using IcsChartTemplateLib;
    using ChartBasicObjects.Series;
    using Model.Axis;
    using Model.ChartReport;
    using Newtonsoft.Json;
    using Property;
    using Property.Definition;
    using Serialization;
    using Serialization.SeriesBehaviorSerialization;
    using SeriesDeserializer;
    using TechnicalParameters;
    using BelreVo.Interop.WelleDorUnicode;
    using Model.ChartTypes.YieldCurve.Serialization;
    using Model.Services;
    using Model.Perquency;
    using EnumExtensionMethods = BelreVo.Platform.Application.ICS.Core.EnumExtensionMethods;
    using SeriesBehavior = BelreVo.Platform.Application.ICS.Model.ChartBasicObjects.Series.SeriesBehavior;

    /// <summary>
    /// Base for template-to-chart populators, parameterised by template and chart type; it also
    /// serves as the label provider passed to the series deserializer, resolving labels through
    /// GetLabel and the overridable ResolveLabel.
    /// </summary>
    [SuppressMessage(
        "NDepend",
        "ND8300:CyclomaticComplexityAvoidMethodWithTooManyRelationalAndLogicalOperators",
        Justification = "Cleaning up code gets dropped from the backlog")]
    public abstract class ChartPopulatorBase<TTemplate, TChart> : ILabelProvider where TTemplate : ChartTemplate where TChart : ICS_Chart
    {
        /// <summary>
        /// Being a static field of a generic class, one logger instance exists per closed generic
        /// type, but every instance of the same TTemplate/TChart pair shares it.
        /// </summary>
        protected static readonly ILog Log = LogManager.GetLogger(typeof(ChartPopulatorBase<TTemplate, TChart>));

        /// <summary>
        /// Gives access to the service provider, global variables, the property library, the series
        /// collection and the underlying chart wrapper used throughout population.
        /// </summary>
        protected readonly ICS_State _state;

        /// <summary>
        /// Passed on to the series deserializer, the custom annotation deserializer and
        /// PrimaryYAxisFeature.Populate; this class itself does not branch on it.
        /// </summary>
        private readonly bool _isPrototypeTemplate;

        /// <summary>
        /// The chart being filled; every populate step writes into it and several read back from
        /// it, such as its primary ticker, plots and axis factory.
        /// </summary>
        protected readonly TChart _chart;

        /// <summary>
        /// Read-only source of truth for population; the only template objects changed are drawing
        /// tool parents, chart data tickers and the series behaviours held in the series-info map.
        /// </summary>
        protected readonly TTemplate _chartTemplate;

        /// <summary>
        /// Optional features serialized with the template; the reconciliation helpers read it to
        /// adjust frequency, dates, series behaviours, technical indicators, y-axis position and
        /// the chart report.
        /// </summary>
        protected readonly ChartingFeatureCollection _chartingFeatureCollection;

        /// <summary>
        /// Keyed by variable Id; MapIcsVariables overwrites on duplicate Ids so the last one in the
        /// template wins. Plot types, annotation lists, data type names, per-data frequency,
        /// needs-ticker flags and fallback series types are all looked up here, so lookups before
        /// mapping find nothing.
        /// </summary>
        protected readonly IDictionary<string, IcsVariable> _icsVariableMap = new Dictionary<string, IcsVariable>();

        /// <summary>
        /// Keyed by series name and filled with Dictionary.Add during construction, so two series
        /// with the same name anywhere in the ICS plots throw ArgumentException. Later steps
        /// replace entries when a series behaviour's data source references are rewritten.
        /// </summary>
        private readonly IDictionary<string, SeriesInfo> _icsSeriesInfoMap = new Dictionary<string, SeriesInfo>();

        /// <summary>
        /// The series values to be upgraded to technical parameters.
        /// Example key: varOHLC_STOCHASTIC_SLOW_D_PERIODS
        /// </summary>
        private readonly IDictionary<string, IDictionary<string, string>> _seriesValuesToBeUpgradedToTechnicalParams =
            new Dictionary<string, IDictionary<string, string>>();

        /// <summary>
        /// Outer key is a series name, inner key the data's Y name or child id;
        /// AddSeriesToIcsDataMapping fills it and AddDataUsingFdsChartTemplate reads it to find
        /// sibling High/Low data of a series.
        /// </summary>
        private readonly IDictionary<string, IDictionary<string, ICS_Data>> _seriesAndChildIdToDataMap =
            new Dictionary<string, IDictionary<string, ICS_Data>>();

        /// <summary>
        /// Records annotation collection names already pushed to the chart so that AddUserAnnotData
        /// sends each name at most once, even when several series reach the same annotation data.
        /// </summary>
        private readonly ISet<string> _customAnnotationsAddedToChart = new HashSet<string>();

        /// <summary>
        /// Old and new text pairs handed to ReplaceMultiple by ConvertVariableName, mapping
        /// numbered variable ids onto their unnumbered form, for example SD1 and SD2 both onto SD.
        /// </summary>
        private static readonly List<Pair<string, string>> _variableNameReplacements = new List<Pair<string, string>>
        {
            new Pair<string, string>("SD1", "SD"),
            new Pair<string, string>("ED1", "ED"),
            new Pair<string, string>("FRQ1", "FRQ"),
            new Pair<string, string>("CCY1", "CCY"),
            new Pair<string, string>("CAL1", "CAL"),
            new Pair<string, string>("ID1", "ID"),
            new Pair<string, string>("DB1", "DB"),
            new Pair<string, string>("SPL1", "SPL"),
            new Pair<string, string>("SPN1", "SPN"),
            new Pair<string, string>("SD2", "SD"),
            new Pair<string, string>("ED2", "ED"),
            new Pair<string, string>("FRQ2", "FRQ")
        };

        /// <summary>
        /// Pairs handed to ReplaceMultiple by FixUpFormula to turn '#' tokens into 'var' variable
        /// names. Longer tokens such as #SD1 and #ZOOM_START come before prefixes like #SD; if the
        /// replacement runs in list order, moving #SD earlier would turn #SD1 into varSD1 instead
        /// of varSD.
        /// </summary>
        private static readonly List<Pair<string, string>> _formulaReplacements = new List<Pair<string, string>>
        {
            new Pair<string, string>("#ZOOM_SD", "varZOOM_SD"),
            new Pair<string, string>("#ZOOM_ED", "varZOOM_ED"),
            new Pair<string, string>("#REL_BM", "varREL_BM"),
            new Pair<string, string>("#BM_CCY", "varBM_CCY"),
            new Pair<string, string>("#REL_VAL", "varREL_VAL"),
            new Pair<string, string>("#INDEX_VALUE_RADIO", "varINDEX_VALUE_RADIO"),
            new Pair<string, string>("#INDEX_DATE_RADIO", "varINDEX_DATE_RADIO"),
            new Pair<string, string>("#REL_CALC_RADIO", "varREL_CALC_RADIO"),
            new Pair<string, string>("#INDEX_VALUE", "varINDEX_VALUE"),
            new Pair<string, string>("#INDEX_TICKER", "varINDEX_TICKER"),
            new Pair<string, string>("#INDEX_DATE", "varINDEX_DATE"),
            new Pair<string, string>("#BENCHMARK_TICKER", "varBENCHMARK_TICKER"),
            new Pair<string, string>("#COMPARE_TO_TICKERS", "varCOMPARE_TO_TICKERS"),
            new Pair<string, string>("#SD1", "varSD"),
            new Pair<string, string>("#ED1", "varED"),
            new Pair<string, string>("#FRQ1", "varFRQ"),
            new Pair<string, string>("#CCY1", "varCCY"),
            new Pair<string, string>("#SPL1", "varSPL"),
            new Pair<string, string>("#SPN1", "varSPN"),
            new Pair<string, string>("#CAL1", "varCAL"),
            new Pair<string, string>("#SD2", "varSD"),
            new Pair<string, string>("#ED2", "varED"),
            new Pair<string, string>("#FRQ2", "varFRQ"),
            new Pair<string, string>("#STARTDATE", "varSD"),
            new Pair<string, string>("#ENDDATE", "varED"),
            new Pair<string, string>("#FREQ", "varFRQ"),
            new Pair<string, string>("#CURR", "varCCY"),
            new Pair<string, string>("#SPLIT", "varSPL"),
            new Pair<string, string>("#SPINOFF", "varSPN"),
            new Pair<string, string>("#CALENDAR", "varCAL"),
            new Pair<string, string>("#ZOOM_START", "varZOOM_SD"),
            new Pair<string, string>("#ZOOM_END", "varZOOM_ED"),
            new Pair<string, string>("#SD", "varSD"),
            new Pair<string, string>("#ED", "varED"),
            new Pair<string, string>("#FRQ", "varFRQ"),
            new Pair<string, string>("#CCY", "varCCY"),
            new Pair<string, string>("#SPL", "varSPL"),
            new Pair<string, string>("#SPN", "varSPN"),
            new Pair<string, string>("#TMZ", "varTMZ"),
            new Pair<string, string>("#RET", "varRET"),
            new Pair<string, string>("#CAL", "varCAL")
        };

        /// <summary>
        /// Built once from the template's chart hierarchy; answers name-to-series, name-to-data and
        /// data-to-parent-series lookups, and collects the mapping from template series and data to
        /// the ICS_Data objects created for them.
        /// </summary>
        protected readonly FdsChartToIcsSeriesDataMap FdsChartHierarchyAndSeriesToDataMap;

        /// <summary>
        /// Turns template series into ICS_Series for AddSeries; it is constructed with the shared
        /// maps and this populator.
        /// </summary>
        private readonly ISeriesDeserializer<AlvatecChartTemplateSeriesDeserializerInput> _seriesDeserializer;

        /// <summary>
        /// Used by AddSeries for series whose names are recognised as annotations instead of the
        /// regular series deserializer.
        /// </summary>
        private readonly ICustomAnnotationMetadataDeserializer<Series> _customAnnotationDeserializer;

        [SuppressMessage(
            "NDepend",
            "ND2212:AssignedValueIsNeverUsed",
            Justification = "Code needs refactoring. To Also resolve Codacy Backlog please")]
        protected ChartPopulatorBase(ICS_State state, TChart chart, TTemplate chartTemplate, ChartingFeatureCollection chartingFeatureCollection, bool isPrototypeTemplate)
        {
            // State, chart, template and feature collection are preconditions; isPrototypeTemplate
            // is the only argument without one.
            Contract.Requires(null != state);
            Contract.Requires(null != chart);
            Contract.Requires(null != chartTemplate);
            Contract.Requires(null != chartingFeatureCollection);

            this._state = state;
            this._chart = chart;
            this._chartTemplate = chartTemplate;
            this._isPrototypeTemplate = isPrototypeTemplate;
            this._chartingFeatureCollection = chartingFeatureCollection;

            // Runs before the deserializers are built so the series-info map is already complete
            // when it is handed over; a series behaviour JSON that cannot be deserialized makes
            // the constructor throw FormatException.
            this.HydrateSeriesInfoMap();

            // The hierarchy map must exist before either deserializer is created because both
            // receive it.
            var hierarchyMap = ChartDocumentHierarchyMap.GenerateMap(this._chartTemplate.Chart);
            this.FdsChartHierarchyAndSeriesToDataMap = new FdsChartToIcsSeriesDataMap(hierarchyMap);
            // The same dictionary instances held in the fields are passed here, together with this
            // populator.
            this._seriesDeserializer = new AlvatecChartTemplateSeriesDeserializer(
                this._chart,
                chartTemplate,
                this._state,
                this._icsVariableMap,
                this._icsSeriesInfoMap,
                this._seriesAndChildIdToDataMap,
                this._seriesValuesToBeUpgradedToTechnicalParams,
                this.FdsChartHierarchyAndSeriesToDataMap,
                this,
                chartingFeatureCollection,
                this._isPrototypeTemplate);
            // Receives the variable map, the hierarchy map, whether the chart is new and the
            // prototype flag.
            this._customAnnotationDeserializer = new CustomAnnotationMetadataDeserializer.AlvatecChartTemplateCustomAnnotationDeserializer(
                this._icsVariableMap,
                this.FdsChartHierarchyAndSeriesToDataMap,
                this._chart.IsNew,
                this._isPrototypeTemplate);
        }

        /// <summary>
        /// Resolved on every read, not cached: a non-empty ChartTypeBehaviorKey is looked up in the
        /// static resource manager's behaviours, while a null or empty key yields
        /// ChartTypeDefinition.Default.
        /// </summary>
        protected ChartTypeDefinition ChartTypeBehavior
        {
            // GetServiceOrThrow raises when no IStaticResourceManager is registered, but only for
            // templates that carry a key.
            get
            {
                string chartTypeBehaviorKey = this._chartTemplate.ICSChartOptions.ChartTypeBehaviorKey;
                if(!string.IsNullOrEmpty(chartTypeBehaviorKey))
                {
                    return this._state.ServiceProvider.GetServiceOrThrow<IStaticResourceManager>().ChartTypeBehaviors.GetChartTypeDefintion(chartTypeBehaviorKey);
                }

                return ChartTypeDefinition.Default;
            }
        }

        /// <summary>
        /// Implemented by each derived populator to run the protected steps in its required order
        /// and return the custom annotations gathered by AddSeries.
        /// </summary>
        internal abstract void PopulateChart(out IList<CustomAnnotationMetadata> customAnnotations, IEnumerable<string> tickersToGroupForMetadata);

        /// <summary>
        /// Collects candidate tickers from the imported identifier state, the template's primary
        /// tickers and benchmarks, plot relative tickers and the caller's list, and queues metadata
        /// fetches for at most 50 of them.
        /// </summary>
        protected void QueueTickerMetadataRequest(IEnumerable<string> incomingTickers)
        {
            Contract.Requires(incomingTickers != null);

            // GetService may return null, in which case no imported identifiers contribute and
            // only template and incoming tickers are queued.
            IdentifiersState idState = IdentifiersState.Empty;
            ISymbolService importService = this._state.ServiceProvider.GetService<ISymbolService>();
            if(importService != null)
            {
                idState = importService.GetImportIdentfiers(this._chart.GetChartType());
            }

            //Get every ticker that comes from the template
            //Do not want to ask for metadata for the local market index, it is private and we have no metadata
            IEnumerable<string> ics1Tickers =
                this._chartTemplate.ICSChartOptions.IcsPlots.Plots.SelectMany(
                    plot =>
                    plot.RelativeBenchmarks.Benchmarks.Select(bm => bm.BenchmarkValue)).Except("localmarketindex");
            // Union keeps the first occurrence and drops repeats, so the order below sets
            // priority: active imported ids, active template tickers, incoming, relative custom
            // tickers, benchmarks, all template tickers, then remaining imported ids. Null and
            // empty entries are dropped after the unions. With 60 distinct tickers, Take(50)
            // discards the last 10 in that order, which are the inactive imported identifiers
            // first.
            IEnumerable<string> tickersToGet =
                idState.ActiveIdentifiers
                    .Union(this._chartTemplate.PrimaryTickers.Where(pt => pt.IsActive).Select(pt => pt.Ticker))
                    .Union(incomingTickers)
                    .Union(this._chartTemplate.ICSChartOptions.IcsPlots.Plots.Select(plot => plot.PlotDataMode.RelativeCustomTicker)) // for roamer id handling
                    .Union(ics1Tickers)
                    .Union(this._chartTemplate.PrimaryTickers.Select(pt => pt.Ticker))
                    .Union(idState.Identifiers)
                    .Where(ticker => !string.IsNullOrEmpty(ticker))
                    .Take(50); // 50 to match what we do in naviagtion;

            // Throws if no TickerMetadataCache is registered; only the first 50 tickers are handed
            // to it, as the Take above caps the sequence.
            this._state.ServiceProvider.GetServiceOrThrow<TickerMetadataCache>().QueueTickerMetadataFetchJobs(tickersToGet);
        }

        /// <summary>
        /// Copies the template's stats display state onto the chart, then writes the template's
        /// correlation and stats settings into the shared series property category of the property
        /// library.
        /// </summary>
        protected void SetSeriesProperties()
        {
            SeriesFdsChartPropertyCategory seriesProperties = this._state.GetPropertyLibrary().SeriesProperties;
            SetFdsStatsState(this._chartTemplate.FdsStatsState);

            SetSeriesPropertiesInfo(this._chartTemplate.SeriesPropertiesInfo, seriesProperties.FDSStatsSeriesPropertyInfo, seriesProperties.CorrelSeriesPropertyInfos);
        }

        /// <summary>
        /// Returns the template's drawing tools whose own series and whose primary series are both
        /// deserializable, after repairing their parent chains. The name dictionary is built first
        /// so chain walks can see every tool; a later tool with a duplicate name replaces the
        /// earlier one there.
        /// </summary>
        protected IList<SeriesDrawingData> GetSeriesDrawingToolsFromTemplate()
        {
            var drawingToolsByName = new Dictionary<string, SeriesDrawingTool>();
            foreach(SeriesDrawingTool tool in this._chartTemplate.SeriesDrawingTools)
            {
                drawingToolsByName[tool.Name] = tool;
            }

            var allValidSeriesOnTemplate =
                new HashSet<string>(this.GetSeriesThatCanBeDeserialized().Select(fdsChartSeries => fdsChartSeries.Name));

            var seriesDrawingToolDrawingData = new List<SeriesDrawingData>();

            // Parent repair runs on every tool before filtering, so even tools that are dropped
            // from the result have their Parent rewritten.
            foreach(SeriesDrawingTool curTool in this._chartTemplate.SeriesDrawingTools)
            {
                this.FixSeriesDrawingToolParentChain(drawingToolsByName, curTool);

                var asSeriesDrawingData = new SeriesDrawingData(curTool);

                // Both names must be in the deserializable set: a tool whose primary series lacks
                // data children or parents is discarded even if the tool itself is valid.
                if(allValidSeriesOnTemplate.Contains(asSeriesDrawingData.Name)
                   && allValidSeriesOnTemplate.Contains(asSeriesDrawingData.Series))
                {
                    seriesDrawingToolDrawingData.Add(asSeriesDrawingData);
                }
            }

            return seriesDrawingToolDrawingData;
        }

        /// <summary>
        /// For templates older than FixedIncestuouslyTaintedSeriesDrawingToolParentChain, repoints
        /// a tool and every drawing tool above it to the first ancestor that is not a drawing tool.
        /// Example: C's parent is B, B's parent is A, A's parent is series S1. The walk pushes B
        /// then A and stops at S1. A's Parent S1 becomes the new parent, and B and C are set to S1.
        /// </summary>
        private void FixSeriesDrawingToolParentChain(
            IDictionary<string, SeriesDrawingTool> seriesDrawingToolsByFdsChartSeriesName,
            SeriesDrawingTool seriesDrawingTool)
        {
            if(this._chartTemplate.Version >= Globals.Versions.FixedIncestuouslyTaintedSeriesDrawingToolParentChain)
            {
                // No need to modify the parent structure if it has the correct disconnect removed already.
                return;
            }

            var drawingToolParents = new Stack<SeriesDrawingTool>();
            const int MaxAncestralDepthOfFamilyTree = 100;

            SeriesDrawingTool currentDescendent = seriesDrawingTool;

            // At most 100 parent lookups are made; on the 101st pass the loop throws
            // InvalidOperationException, so a cycle such as A to B to A ends in an exception
            // instead of spinning forever.
            for(int iteration = 0; iteration <= MaxAncestralDepthOfFamilyTree; iteration++)
            {
                if(iteration == MaxAncestralDepthOfFamilyTree)
                {
                    throw new InvalidOperationException(
                        $"Reached maximum recursion limit '{MaxAncestralDepthOfFamilyTree}' for series drawing tool '{seriesDrawingTool
                            .Name
                        }'");
                }

                SeriesDrawingTool currentAscendant;

                // The walk stops at the first parent name that is not a drawing tool, and that
                // name becomes the target parent.
                if(!seriesDrawingToolsByFdsChartSeriesName.TryGetValue(currentDescendent.Parent, out currentAscendant))
                {
                    break;
                }

                drawingToolParents.Push(currentAscendant);
                currentDescendent = currentAscendant;
            }

            // The stack's top is the highest drawing tool reached; its Parent is the non-tool
            // ancestor. Popping it here means that tool itself is not reassigned, since it already
            // points there.
            var newLegalGuardian = drawingToolParents.Count > 0 ? drawingToolParents.Pop().Parent : string.Empty;

            // Reached when the starting tool's parent is not a drawing tool, or when the top tool
            // has an empty parent; nothing is rewritten in either case.
            if(string.Empty == newLegalGuardian)
            {
                return; // No need to modify since there is no parent anyway
            }

            while(drawingToolParents.Count > 0)
            {
                SeriesDrawingTool offspringOfFiliationHypothesizedTo = drawingToolParents.Pop();
                offspringOfFiliationHypothesizedTo.Parent = newLegalGuardian;
            }

            seriesDrawingTool.Parent = newLegalGuardian;
        }

        /// <summary>
        /// Applies per-series composite return and weighting options from the template. Series not
        /// on the chart are logged and skipped, and a value is applied only when the series
        /// supports it and the text matches an enum description.
        /// </summary>
        protected void AddCompositeOptions()
        {
            foreach(CompositeOptionsSeries currentCompositeSeriesOption in this._chartTemplate.CompositeOptions)
            {
                ICS_Series seriesToModify = this._chart.GetSeries(currentCompositeSeriesOption.Name);

                if(seriesToModify == null)
                {
                    Log.Error($"Composite Options element refers to unknown series: {currentCompositeSeriesOption.Name}");
                    continue;
                }

                // modify series composite options!
                if(seriesToModify.SupportsCompositeReturns)
                {
                    var compositeReturns = currentCompositeSeriesOption.CompositeReturns;
                    // A null value or text that matches no CompositeReturnsOptions description
                    // leaves the series' current setting untouched.
                    if(compositeReturns != null
                       && EnumExtensionMethods.TryGetEnumFromDescription(
                           typeof(CompositeReturnsOptions), compositeReturns, out CompositeReturnsOptions compositeReturnOption))
                    {
                        seriesToModify.SetCompositeReturns(compositeReturnOption);
                    }
                }

                if(seriesToModify.SupportsCompositeWeightings)
                {
                    var compositeWeightings = currentCompositeSeriesOption.CompositeWeightings;
                    // Same rule for weightings: null or unmatched description text is ignored
                    // without logging.
                    if(compositeWeightings != null
                       && EnumExtensionMethods.TryGetEnumFromDescription(
                           typeof(CompositeWeightingOptions), compositeWeightings, out CompositeWeightingOptions
                               compositeWeightingOption))
                    {
                        seriesToModify.SetCompositeWeightings(compositeWeightingOption);
                    }
                }
            }
        }

        /// <summary>
        /// True only when the template's SyncMode equals "true" in any letter case and the resolved
        /// chart type behaviour allows toggling graph-all mode; "1" or "yes" give false.
        /// </summary>
        protected bool GetSyncMode()
        {
            return !string.IsNullOrEmpty(this._chartTemplate.SyncMode)
                                              && string.Equals(this._chartTemplate.SyncMode, "true", StringComparison.OrdinalIgnoreCase) &&
                                              this.ChartTypeBehavior.ChartTypeBehavior.CanToggleGraphAllMode;
        }

        protected virtual void SetSyncMode()
        {
            this._chart.SetIsGraphAllMode(this.GetSyncMode());
        }

        /// <summary>
        /// A null or empty template frequency keeps whatever frequency the chart already has; the
        /// intraday helper runs either way and may still change it from the feature collection.
        /// </summary>
        protected void SetChartFrequency()
        {
            string frequency = this._chartTemplate.ICSChartOptions.Frequency;
            if(!string.IsNullOrEmpty(frequency))
            {
                this._chart.Frequency = FrequencySetting.GetOrCreate(frequency);
            }

            IntradayFrequencyFeatureReconciliationHelper.IntradayFrequencyDeserializationHelper(this._chartingFeatureCollection, this._chart);
        }

        /// <summary>
        /// The x-axis JSON is turned into XAxisInfo and resolved through the chart's axis factory;
        /// an empty value leaves the existing x axis in place, and invalid JSON throws from
        /// Json.NET.
        /// </summary>
        protected void SetChartXAxis()
        {
            string xAxisInfoAsJson = this._chartTemplate.ICSChartOptions.XAxisInfo;
            if(!string.IsNullOrEmpty(xAxisInfoAsJson))
            {
                var xAxisInfo = JsonConvert.DeserializeObject<XAxisInfo>(xAxisInfoAsJson);
                this._chart.XAxis = this._chart.AxisFactory.GetOrCreate(xAxisInfo);
            }
        }

        /// <summary>
        /// Each template property goes through AddProperty, which itself drops incomplete and
        /// series-pattern properties.
        /// </summary>
        protected void AddFdsProperties()
        {
            foreach(AlvatecProperty prop in this._chartTemplate.Chart.Properties)
            {
                this.AddProperty(prop);
            }
        }

        /// <summary>
        /// Only a null key is skipped here, so an empty key is still passed to
        /// ChangeChartTypeBehavior, unlike the ChartTypeBehavior getter which treats empty as
        /// default.
        /// </summary>
        protected void SetChartTypeBehavior()
        {
            if(this._chartTemplate.ICSChartOptions.ChartTypeBehaviorKey != null)
            {
                this._chart.ChangeChartTypeBehavior(this._chartTemplate.ICSChartOptions.ChartTypeBehaviorKey);
            }
        }

        /// <summary>
        /// Context-relative dates are applied only as a pair; if either is null, neither is set.
        /// The fixed-time feature helper then runs using the date resolution service, which must be
        /// registered.
        /// </summary>
        protected void SetChartDates()
        {
            string contextRelativeStartDate = this._chartTemplate.ICSChartOptions.ContextRelativeStartDate;
            string contextRelativeEndDate = this._chartTemplate.ICSChartOptions.ContextRelativeEndDate;
            if(contextRelativeStartDate != null && contextRelativeEndDate != null)
            {
                this._chart.SetStartDate(contextRelativeStartDate);
                this._chart.SetEndDate(contextRelativeEndDate);
            }

            FixedTimeFeature.FixedTimeFeatureDeserializationHelper(this._chartingFeatureCollection, this._chart, this._state.ServiceProvider.GetServiceOrThrow<IDateResolutionService>());
        }

        protected void SetPrePostTrading()
        {
            EnablePrePostTradingFeature.EnabledPrePostTradingDeserializationHelper(this._chart, this._chartingFeatureCollection);
        }

        /// <summary>
        /// A template series is deserializable only if the hierarchy map lists it both among series
        /// with data children and among series with parents; Intersect also removes duplicates.
        /// </summary>
        protected IEnumerable<Series> GetSeriesThatCanBeDeserialized()
        {
            return this.FdsChartHierarchyAndSeriesToDataMap.FdsChartSeriesWithDataChildren.Intersect(
                this.FdsChartHierarchyAndSeriesToDataMap.FdsChartSeriesWithParents);
        }

        /// <summary>
        /// Adds saved annotations from ICS variables to the chart. Variables whose Id names a
        /// template series that cannot be deserialized are skipped; variables whose Id is not a
        /// series at all still pass.
        /// </summary>
        protected void AddAnnotations()
        {
            // Standard series, drawing tools, etc.
            IEnumerable<string> allSeriesParents = FdsChartHierarchyAndSeriesToDataMap.AllSeries.Keys;

            IEnumerable<string> seriesIdsThatAreDeserializeable = this.GetSeriesThatCanBeDeserialized().Select(seriesItem => seriesItem.Name);

            // All series keys minus the deserializable ones; a set makes the per-variable Contains
            // check constant time.
            ISet<string> seriesThatHaveNotBeenDeserialized = new HashSet<string>(allSeriesParents.Except(seriesIdsThatAreDeserializeable));

            foreach(IcsVariable ics1 in this._icsVariableMap.Values.Where(item => !seriesThatHaveNotBeenDeserialized.Contains(item.Id)))
            {
                foreach(Annotation curAnnotation in ics1.Annotations)
                {
                    // Annotation names the state cannot resolve to an id yield null and are
                    // silently skipped.
                    int? annotValue = this._state.GetAnnotationValueFromString(curAnnotation.AnnotationName);
                    if(annotValue.HasValue)
                    {
                        var catalog = this._state.ServiceProvider.GetServiceOrThrow<IStaticResourceManager>();
                        // Old-style annotations keep only their id with an empty filter list;
                        // newer ones carry filters, checkboxes, colours, sizes, marker, text and
                        // arguments.
                        if(curAnnotation.Old)
                        {
                            var annot = new SelectedAnnotation(annotValue.Value, new List<string>(), catalog);
                            this._chart.AddAnnotationToChart(annot, ics1.Id, true);
                        }
                        else
                        {
                            var annot =
                                new SelectedAnnotation(
                                    annotValue.Value,
                                    curAnnotation.FilterList,
                                    curAnnotation.Filter,
                                    curAnnotation.CheckBoxes,
                                    curAnnotation.AnnotColor,
                                    curAnnotation.TextColor,
                                    curAnnotation.AnnotSize,
                                    curAnnotation.TextSize,
                                    curAnnotation.MarkerType,
                                    curAnnotation.Text,
                                    curAnnotation.Arguments,
                                    catalog);

                            this._chart.AddAnnotationToChart(annot, ics1.Id, true);
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Adds every template plot in order, then updates plot chart type behaviours once after
        /// all are in place.
        /// </summary>
        protected void AddAllPlots()
        {
            foreach(var curPlot in this._chartTemplate.Chart.Plots)
            {
                this.AddPlot(curPlot);
            }

            this._chart.UpdatePlotChartTypeBehaviors();
        }

        /// <summary>
        /// Must run before AddPlot, AddAnnotations and data creation; a plot with no variable entry
        /// is not created at all.
        /// </summary>
        protected void MapIcsVariables()
        {
            foreach(IcsVariable ics1 in this._chartTemplate.IcsVariables)
            {
                this._icsVariableMap[ics1.Id] = ics1;
            }
        }

        /// <summary>
        /// Applies the template's global variables through SetVariable, with the first variable
        /// whose normalised id is varFRQ moved to the end. Example: [#FRQ1, varCCY, varCAL] becomes
        /// [varCCY, varCAL, #FRQ1]. ToList gives a private copy, so the template's own list order
        /// is unchanged.
        /// </summary>
        protected void SetFdsVariables()
        {
            var fdsVariables = this._chartTemplate.FdsVariables.ToList();

            // Make sure that variables related to the date/frequency range come after the market and cal variables, as they
            // depend on those variables to create the token value
            AlvatecVariable frqVariable = fdsVariables.Find(var => this.NormalizeName(var.Id) == "varFRQ");
            if(frqVariable != null)
            {
                fdsVariables.Remove(frqVariable);
                fdsVariables.Add(frqVariable);
            }

            foreach(AlvatecVariable @var in fdsVariables)
            {
                this.SetVariable(@var);
            }
        }

        protected void SetEndOfLineLabels()
        {
            this._chart.EndOfLineLabelsMode = this._chartTemplate.EndOfLineLabelMode;
        }

        /// <summary>
        /// Copies stats display type and label position from the template's stats state onto the
        /// chart.
        /// </summary>
        protected void SetFdsStatsState(AlvatecStatsState state)
        {
            this._chart.StatsDisplayMode = state.StatsDisplayType;
            this._chart.LabelPos = state.LabelPosition;
        }

        /// <summary>
        /// Runs the per-plot initialisation for each ICS plot option whose name matches a plot
        /// already on the chart; names with no chart plot are skipped, so this must follow
        /// AddAllPlots.
        /// </summary>
        protected void InitializePlots()
        {
            foreach(IcsPlot curPlot in this._chartTemplate.ICSChartOptions.IcsPlots.Plots)
            {
                if(this._chart.TryGetPlot(curPlot.Name, out ICS_Plot plotObj))
                {
                    this.InitIcsPlotObject(plotObj, curPlot);
                }
            }
        }

        /// <summary>
        /// Each template chart attribute is passed to the chart's user attributes one at a time, in
        /// template order.
        /// </summary>
        protected void SetChartAttributes()
        {
            foreach(var attribute in this._chartTemplate.Chart.Attributes)
            {
                this._chart.ObjectAttributes.ChangeUserAttribute(attribute);
            }
        }

        /// <summary>
        /// Copies correlation modes and stats settings from the template onto the library property
        /// infos. Only the names CORREL and R-SQUARED are accepted; any other correlation info
        /// throws NotImplementedException.
        /// </summary>
        protected void SetSeriesPropertiesInfo(
            SeriesPropertiesInfo spi,
            FdsStatsSeriesFdsChartPropertyInfo fsspi,
            IEnumerable<CorrelSeriesFdsChartPropertyInfo> cpis)
        {
            if(spi == null)
            {
                throw new ArgumentNullException("spi");
            }

            if(fsspi == null)
            {
                throw new ArgumentNullException("fsspi");
            }

            if(cpis == null)
            {
                throw new ArgumentNullException("cpis");
            }

            foreach(var cpi in cpis)
            {
                if(cpi.Name == "CORREL")
                {
                    cpi.CorrelationMode = spi.CorrelationPropertyInfo.CorrelationMode;
                }
                else if(cpi.Name == "R-SQUARED")
                {
                    cpi.CorrelationMode = spi.RSquaredPropertyInfo.CorrelationMode;
                }
                else
                {
                    throw new NotImplementedException();
                }
            }

            // ShowCustomStats is always overwritten, whereas date format and decimal places below
            // are only overwritten when the template supplies them.
            fsspi.ShowCustomStats = spi.AlvatecStatsPropertyInfo.ShowCustomStats;

            if(string.IsNullOrEmpty(spi.AlvatecStatsPropertyInfo.StatsDateFormat) == false)
            {
                fsspi.StatsDateFormat = spi.AlvatecStatsPropertyInfo.StatsDateFormat;
            }

            if(spi.AlvatecStatsPropertyInfo.StatsDecimalPlaces.HasValue)
            {
                fsspi.StatsDecimalPlaces = spi.AlvatecStatsPropertyInfo.StatsDecimalPlaces.Value;
            }

            // Custom stats named in the template are switched on; none are switched off, so a stat
            // already enabled stays enabled even if absent from the template.
            foreach(SeriesFdsChartPropertyInfo info in fsspi.CustomStats.Where(cs => spi.AlvatecStatsPropertyInfo.ALVATECStats.Contains(cs.Name)))
            {
                info.IsStatEnabled = true;
            }
        }

        /// <summary>
        /// Normalises variable ids through the numbered-suffix replacement list, e.g. FRQ2 to FRQ.
        /// </summary>
        protected static string ConvertVariableName(string name)
        {
            return name.ReplaceMultiple(_variableNameReplacements);
        }

        /// <summary>
        /// Rewrites '#' tokens to 'var' names and makes sure the formula ends with ';'. Example:
        /// "X(#SD)" becomes "X(varSD);", while a formula already ending in ';' gets no second one.
        /// </summary>
        protected static string FixUpFormula(string formula)
        {
            string convertedFormula = formula.ReplaceMultiple(_formulaReplacements);
            if(!convertedFormula.EndsWith(";"))
            {
                convertedFormula += ";";
            }

            return convertedFormula;
        }

        /// <summary>
        /// Takes the series' second child id as its X-dimension data id. Example: ChildIds ["d1",
        /// "x1", "lbl"] gives "x1"; fewer than two children returns false with a null id.
        /// </summary>
        protected static bool GetXDimensionFromSeries(Series series, out string xDimension)
        {
            Contract.Requires(series != null);
            Contract.Requires(series.ChildIds != null);

            IEnumerable<string> seriesChildren = series.ChildIds;

            xDimension = seriesChildren.ElementAtOrDefault(1);
            return xDimension != null;
        }

        /// <summary>
        /// Splits a chart data's attributes into build and app lists, dropping any MENUXML entry. A
        /// LABEL attribute supplies the label and is also kept in the list; with several LABEL
        /// entries the last wins, and none leaves the label empty.
        /// </summary>
        private static void GenerateAttributesAndLabel(
            ChartData data,
            out IList<string> attributeList,
            out IList<string> appAttributeList,
            out string label)
        {
            attributeList = new List<string>();
            appAttributeList = new List<string>();
            label = string.Empty;
            foreach(string attribute in data.Attributes)
            {
                KeyValuePair<string, string> pair = FdsChartUtilities.GenerateAttributePair(attribute);
                if(!pair.Key.Equals("MENUXML", StringComparison.OrdinalIgnoreCase))
                {
                    attributeList.Add(attribute);
                }

                if(pair.Key.Equals("LABEL", StringComparison.OrdinalIgnoreCase))
                {
                    label = pair.Value;
                }
            }

            foreach(string attribute in data.AppAttributes)
            {
                KeyValuePair<string, string> pair = FdsChartUtilities.GenerateAttributePair(attribute);
                if(!pair.Key.Equals("MENUXML", StringComparison.OrdinalIgnoreCase))
                {
                    appAttributeList.Add(attribute);
                }
            }
        }

        /// <summary>
        /// Ordinal, case-sensitive match of the data id against the series' direct child ids.
        /// </summary>
        private static bool IsDataImmediateChildOfSeries(ChartData data, Series parentSeries)
        {
            return parentSeries.ChildIds.Any(dataItem => data.Id.Equals(dataItem, StringComparison.Ordinal));
        }

        /// <summary>
        /// Switches GET_FQL_ARRAY calls to GET_FQL_ARRAY_UQ, then applies token rewriting and the
        /// trailing ';'.
        /// </summary>
        private static string SynthesizeFqlFormula(ChartData data)
        {
            return ChartPopulatorBase<TTemplate, TChart>.FixUpFormula(data.Formula.Replace("GET_FQL_ARRAY(", "GET_FQL_ARRAY_UQ("));
        }

        /// <summary>
        /// Maps the template's data type description text onto the DataType enum through its
        /// descriptions.
        /// </summary>
        private static DataType DetectDataType(ChartData data)
        {
            return (DataType)typeof(DataType).GetEnumFromDescription(data.DataType);
        }

        /// <summary>
        /// Builds an FQL-only definition from the X and Y formulas and types, with real-time and
        /// intraday parts left empty; used when the series behaviour has no data source of its own.
        /// </summary>
        private static DataItemDefinition GenerateDataItemDefinition(ChartData yDimensionData, string icsDataType, TimeSpan cacheTime, ChartData xDimensionData, bool needsTicker, bool supportsFiscalFrequencies)
        {
            string xFormula = SynthesizeFqlFormula(xDimensionData);
            string yFormula = SynthesizeFqlFormula(yDimensionData);

            DataType xType = DetectDataType(xDimensionData);
            DataType yType = DetectDataType(yDimensionData);

            return new DataItemDefinition(
                icsDataType,
                new FqlDataItemDefinitions(xFormula, yFormula, cacheTime),
                RealTimeDataItemDefinitions.Empty,
                IntradayDataItemDefinitions.Empty,
                new DataTypes(xType, yType),
                needsTicker,
                supportsFiscalFrequencies);
        }

        /// <summary>
        /// The variable's Type names the data; data without a variable, or with an empty type,
        /// falls back to "ICS Data".
        /// </summary>
        private static string GetIcsDataType(ChartData data, IDictionary<string, IcsVariable> variableMap)
        {
            IcsVariable icsVariable;
            string icsDataType = "ICS Data";
            if(variableMap.TryGetValue(data.Id, out icsVariable) && icsVariable != null && !string.IsNullOrEmpty(icsVariable.Type))
            {
                icsDataType = icsVariable.Type;
            }

            return icsDataType;
        }

        /// <summary>
        /// Assigns each data child a type name that is unique within every parent series.
        /// X-dimension data always keeps its type; a repeat type in the same series is replaced by
        /// a GUID after all children are seen. Example: series S has d1 and d2 both of type
        /// "Price". d1 keeps "Price" and d2 gets a new GUID. Data children without a parent series
        /// get no entry at all.
        /// </summary>
        protected static IDictionary<ChartData, string> GenerateIdsForDataUpgrade(IDictionary<string, IcsVariable> variableMap, FdsChartToIcsSeriesDataMap fdsChartHierarchyMapAndSeriesToDataMap, IEnumerable<ChartData> dataChildren)
        {
            var dataChildToIcsDataText = new Dictionary<ChartData, string>();
            var seriesToUniqueIcsDatas = new Dictionary<Series, ISet<string>>();
            var dataChildrenWithDuplicateIcsDataNames = new HashSet<ChartData>();
            foreach(ChartData curDataChild in dataChildren)
            {
                IEnumerable<Series> seriesParentsOfData;
                if(!fdsChartHierarchyMapAndSeriesToDataMap.TryGetFdsChartSeriesParentsOfFdsChartData(curDataChild, out seriesParentsOfData))
                {
                    continue;
                }

                var icsDataType = GetIcsDataType(curDataChild, variableMap);
                foreach(var curSeriesParentOfDataChild in seriesParentsOfData)
                {
                    ISet<string> icsDatasForSeries;
                    if(!seriesToUniqueIcsDatas.TryGetValue(curSeriesParentOfDataChild, out icsDatasForSeries))
                    {
                        icsDatasForSeries = new HashSet<string>();
                        seriesToUniqueIcsDatas.Add(curSeriesParentOfDataChild, icsDatasForSeries);
                    }

                    // X-dimension data is not added to the series' set, so it never blocks a Y
                    // data of the same type.
                    if(PopulatorUtils.IsDataXDimensional(curDataChild, curSeriesParentOfDataChild))
                    {
                        dataChildToIcsDataText[curDataChild] = icsDataType;
                    }
                    else if(icsDatasForSeries.Contains(icsDataType))
                    {
                        dataChildrenWithDuplicateIcsDataNames.Add(curDataChild);
                    }
                    else
                    {
                        icsDatasForSeries.Add(icsDataType);
                        dataChildToIcsDataText[curDataChild] = icsDataType;
                    }
                }
            }

            // Runs after the loop so that a child flagged under any parent gets a GUID, even if
            // another parent had already given it the plain type name.
            foreach(ChartData curDataWithDupeId in dataChildrenWithDuplicateIcsDataNames)
            {
                // No series has this ICSDataName, so we can use it uniquely across the chart - will be mangled later to be unique per series!
                var uniqueIcsDataName = Guid.NewGuid().ToString();
                dataChildToIcsDataText[curDataWithDupeId] = uniqueIcsDataName;
            }

            return dataChildToIcsDataText;
        }

        /// <summary>
        /// Starts from the global varFRQ value and uses the variable's own Frequency instead when
        /// the data id has a variable with a non-empty one.
        /// </summary>
        private static FrequencySetting GetFrequency(string dataId, IDictionary<string, IcsVariable> variableMap, ICS_State state)
        {
            var varFrqValue = state.GetVariable("varFRQ");
            IcsVariable icsVariable;
            if(variableMap.TryGetValue(dataId, out icsVariable) && icsVariable != null
               && !string.IsNullOrEmpty(icsVariable.Frequency))
            {
                varFrqValue = icsVariable.Frequency;
            }

            return FrequencySetting.GetOrCreate(varFrqValue);
        }

        /// <summary>
        /// Defaults to true; only a variable with an explicit NeedsTicker value can turn it off.
        /// </summary>
        private static bool GetNeedsTicker(string fdsDataId, IDictionary<string, IcsVariable> variableMap)
        {
            IcsVariable icsVariable;
            if(variableMap.TryGetValue(fdsDataId, out icsVariable))
            {
                if(icsVariable != null)
                {
                    if(icsVariable.NeedsTicker.HasValue)
                    {
                        return icsVariable.NeedsTicker.Value;
                    }
                }
            }

            return true;
        }

        /// <summary>
        /// Series whose behaviour cannot be resolved are treated as not supporting fiscal
        /// frequencies.
        /// </summary>
        private bool GetWhetherSeriesSupportsFiscalFrequenciesFromSeriesInTemplate(Series fdsChartTemplateSeries)
        {
            SeriesBehavior behavior = GetSeriesBehaviorFromSeriesInTemplate(fdsChartTemplateSeries);

            if(behavior == null)
            {
                return false;
            }

            return behavior.SupportsFiscalFrequencies;
        }

        /// <summary>
        /// Sets each chart data's ticker to the chart's primary ticker, then creates its ICS data.
        /// The id lookup assumes generatedIds came from GenerateIdsForDataUpgrade over the same
        /// data; both skip data without parent series, so every remaining key is present.
        /// </summary>
        protected void CycleThroughFdsChartDataAndCreateIcsData(IEnumerable<SeriesDrawingData> seriesDrawingData, IEnumerable<ChartData> chartData, IDictionary<ChartData, string> generatedIds)
        {
            foreach(ChartData curDataChild in chartData)
            {
                // This writes onto the template's data object, and the value later reaches the new
                // data object through SetTicker.
                curDataChild.Ticker = this._chart.PrimaryTicker;

                IEnumerable<Series> seriesParentsOfData;
                if(!this.FdsChartHierarchyAndSeriesToDataMap.TryGetFdsChartSeriesParentsOfFdsChartData(
                       curDataChild,
                       out seriesParentsOfData))
                {
                    // Drawing tools are not series, but we're deserializing data that could end up being drawn on
                    // a drawing tool onto the chart
                    continue;
                }

                this.AddDataUsingFdsChartTemplate(curDataChild, generatedIds[curDataChild], seriesParentsOfData, seriesDrawingData);
            }
        }

        /// <summary>
        /// Registers a template property in the property library's template properties. Incomplete
        /// properties and names matching the series property pattern are skipped. Formulas are
        /// rewritten unless the symbol is "Not a Formula", and every property is stored with a
        /// String result type.
        /// </summary>
        protected void AddProperty(AlvatecProperty prop)
        {
            if(prop == null || prop.Name == null || prop.Formula == null)
            {
                return;
            }

            string formula = prop.Formula;
            // The trimmed symbol selects the id type below, e.g. "  Relative ID " maps to
            // RelativeId.
            string type = prop.Symbol == null ? string.Empty : prop.Symbol.Trim();
            bool notFormula = type == "Not a Formula";

            if(!notFormula)
            {
                // this has to be done to get the cached version, otherwise when we fix up the formula we're changing the key and adding a dupicate to the XQL cache
                formula = ChartPopulatorBase<TTemplate, TChart>.FixUpFormula(formula);
            }

            // exclude series properties, we want only template properties
            if(Globals.MatchesSeriesPropertyPattern(prop.Name))
            {
                return;
            }

            FdsChartPropertyIdType idType;
            string customId = string.Empty;
            string propName = prop.Name;
            // Known symbols map to fixed id types; any other symbol text becomes a custom id that
            // keeps that text as its identifier.
            switch(type)
            {
                case "None":
                case "":
                    idType = FdsChartPropertyIdType.None;
                    break;
                case "varID":
                case "Primary ID":
                    idType = FdsChartPropertyIdType.PrimaryId;
                    break;
                case "varREL_BM":
                case "Relative ID":
                    idType = FdsChartPropertyIdType.RelativeId;
                    break;

                case "Not a Formula":
                    idType = FdsChartPropertyIdType.NotAFormula;
                    break;

                default:
                    {
                        if(Globals.MatchesSeriesPropertyPattern(propName))
                        {
                            idType = FdsChartPropertyIdType.SeriesId;
                        }
                        else
                        {
                            idType = FdsChartPropertyIdType.CustomId;
                            customId = type;
                        }
                    }
                    break;
            }

            var fdsChartPropertyDefinition =
                FdsChartPropertyDefinition.CreateVersion1FdsChartPropertyDefinition(
                    propName,
                    formula,
                    idType,
                    FdsChartPropertyResultType.String,
                    customId);

            this._state.GetPropertyLibrary().TemplateProperties.AddProperty(fdsChartPropertyDefinition);
        }

        /// <summary>
        /// Pushes raw annotation values and attributes directly onto the underlying chart under the
        /// annotation's name, doing nothing for a name already pushed. The name is recorded before
        /// the attributes are set.
        /// </summary>
        protected void AddUserAnnotData(string annotName, AddFlags addFlags, string dataId, IList<string> data, IList<string> attrs, IList<string> appAttrs)
        {
            if(this._customAnnotationsAddedToChart.Contains(annotName))
            {
                return;
            }

            // Values are parsed with double.TryParse in the current culture; text that fails to
            // parse becomes 0, so "1.5" becomes 1.5f and "n/a" becomes 0f.
            if(addFlags == AddFlags.ADD_FLOAT_DATA)
            {
                IList<float> floatData = new List<float>();
                foreach(string curDataValue in data)
                {
                    double x;
                    double.TryParse(curDataValue, out x);
                    floatData.Add((float)x);
                }

                this._state.GetChart().AddObject(annotName, ObjectType.FC_SERIES, AddFlags.ADD_FLOAT_DATA, dataId, floatData);
            }
            else if(addFlags == AddFlags.ADD_STRING_DATA || addFlags == AddFlags.ADD_STRING_DATA)
            {
                this._state.GetChart().AddObject(annotName, ObjectType.FC_SERIES, addFlags, dataId, data);
            }
            else if(addFlags == AddFlags.ADD_FLOAT_DATA)
            {
                IList<float> floatData = new List<float>();
                foreach(string curDataValue in data)
                {
                    double x;
                    double.TryParse(curDataValue, out x);
                    floatData.Add((float)x);
                }

                this._state.GetChart().AddObject(annotName, ObjectType.FC_SERIES, addFlags, dataId, floatData);
            }
            else if(addFlags == AddFlags.ADD_NO_FLAGS)
            {
                IList<float> floatData = new List<float>();
                foreach(string curDataValue in data)
                {
                    double x;
                    double.TryParse(curDataValue, out x);
                    floatData.Add((float)x);
                }

                this._state.GetChart().AddObject(annotName, ObjectType.FC_SERIES, addFlags, dataId, floatData);
            }

            this._customAnnotationsAddedToChart.Add(annotName);

            this._state.GetChart().SetAttributes(annotName, SetFlags.SET_BATCH_FLAG, attrs);
            this._state.GetChart().SetAttributes(annotName, SetFlags.SET_APP_FLAGS, appAttrs);
        }

        /// <summary>
        /// Creates a plot object for a template plot from the series already on the chart and
        /// inserts it ordered by its minYFactor attribute. Series ids not found on the chart are
        /// skipped; the plot's series counters are updated from each found series.
        /// </summary>
        protected void AddPlot(Plot plot)
        {
            string newPlotName = plot.Name;
            string fullPlotId = string.Empty;
            IList<string> attributes = plot.Attributes.ToList();
            IList<ICS_Series> seriesForPlot = new List<ICS_Series>();

            // Counters are initialised even if the plot is later abandoned because it has no
            // variable entry.
            this._state.InitializeNewPlotInCounters(newPlotName);

            foreach(var curSeriesId in plot.ChildIds)
            {
                ICS_Series curSeriesObj = this._chart.GetSeries(curSeriesId);
                if(curSeriesObj == null)
                {
                    continue;
                }

                seriesForPlot.Add(curSeriesObj);
                this._state.UpdateNextSeriesCounterNum(newPlotName, curSeriesObj.Name, curSeriesObj.GetSeriesAutoColorIndex());
                // Series whose GetAxis() returns 3 are reported to the state through
                // AddedUserBothAxis.
                if(curSeriesObj.GetAxis() == 3)
                {
                    this._state.AddedUserBothAxis(newPlotName);
                }
            }

            // The plot's variable supplies its type; without one the method returns before any
            // plot is created.
            var variable = new IcsVariable();
            if(this._icsVariableMap.ContainsKey(plot.Name))
            {
                variable = this._icsVariableMap[plot.Name];
            }
            else
            {
                return;
            }

            string plotType = variable.Type;

            // Defaults to NoopAxis; only a matching ICS plot option with non-empty x-axis JSON
            // gives the plot its own axis.
            IXAxis plotXAxis = NoopAxis.Instance;
            IcsPlot icsPlotOld = null;
            if(this._chartTemplate.ICSChartOptions.TryGetPlot(plot.Name, out icsPlotOld))
            {
                if(string.IsNullOrEmpty(icsPlotOld.XAxisInfo) == false)
                {
                    var xAxisInfo = JsonConvert.DeserializeObject<XAxisInfo>(icsPlotOld.XAxisInfo);
                    plotXAxis = this._chart.AxisFactory.GetOrCreate(xAxisInfo);
                }
            }

            ICS_Plot plotObj = ICS_Factories.CreatePlotObject(this._state, plotType, newPlotName, attributes, seriesForPlot, fullPlotId, plotXAxis);

            // A missing or unparsable minYFactor counts as 0 for the new plot and for each
            // existing plot below.
            double plotLowestMinimumYFactor = 0;
            string plotLowestMinimumYFactorStr;
            if(plotObj.ObjectAttributes.TryGetAttributeValue("minYFactor", out plotLowestMinimumYFactorStr))
            {
                double.TryParse(plotLowestMinimumYFactorStr, out plotLowestMinimumYFactor); // note if it fails, we'll use 0
            }

            bool added = false;
            if(this._chart.Plots.Count != 0)
            {
                // Scans from the last plot backwards and inserts right after the first plot whose
                // factor is at least the new one. Example: existing factors [5, 3, 1] and new 2: 1
                // is skipped, 3 matches, so the result is [5, 3, 2, 1]. Equal factors put the new
                // plot after the existing one; a new factor above all, such as 6, finds no slot
                // and goes to AddPlot.
                for(int counter = this._chart.Plots.Count - 1; counter >= 0; counter--)
                {
                    double existingPlotLowestMinimumYFactor = 0;

                    string existingPlotLowestMinimumYFactorStr;
                    if(this._chart.Plots[counter].ObjectAttributes.TryGetAttributeValue(
                        "minYFactor",
                        out existingPlotLowestMinimumYFactorStr))
                    {
                        double.TryParse(existingPlotLowestMinimumYFactorStr, out existingPlotLowestMinimumYFactor);
                    }

                    if(plotLowestMinimumYFactor <= existingPlotLowestMinimumYFactor)
                    {
                        this._chart.InsertPlotAt(counter + 1, plotObj);
                        added = true;
                        break;
                    }
                }
            }

            if(false == added)
            {
                this._chart.AddPlot(plotObj);
            }
        }

        /// <summary>
        /// Deserializes one template series and returns whether it was added. Annotation names go
        /// only to the custom annotation deserializer and are collected into customAnnotations; all
        /// others go to the series deserializer. Those are added to the chart with the series name
        /// counter updated.
        /// </summary>
        [SuppressMessage(
            "NDepend",
            "ND8300:CyclomaticComplexityAvoidMethodWithTooManyRelationalAndLogicalOperators",
            Justification = "Cleaning up code gets dropped from the backlog")]
        protected bool AddSeries(Series series, IList<SeriesDrawingData> tools, IList<CustomAnnotationMetadata> customAnnotations, bool useTemplateTicker = false)
        {
            if(TemplatizerUtils.IsAnnotation(series.Name))
            {
                CustomAnnotationMetadata curAnnotation;
                if(this._customAnnotationDeserializer.TryDeserializeCustomAnnotations(series, out curAnnotation))
                {
                    customAnnotations.Add(curAnnotation);
                    return true;
                }
            }
            else
            {
                var deserializerInput = new AlvatecChartTemplateSeriesDeserializerInput
                                        {
                                            DrawingTools = tools,
                                            Series = series,
                                            UseTemplateTicker = useTemplateTicker
                                        };

                ICS_Series curSeriesObj;
                if(this._seriesDeserializer.TryDeserializeSeries(deserializerInput, out curSeriesObj))
                {
                    this._chart.AddSeries(curSeriesObj);
                    this._state.UpdateNextSeriesNameNum(series.Name);
                    return true;
                }
            }

            return false;
        }

        /// <summary>
        /// Label provider entry point; the attributes are materialised once into a list before the
        /// overridable resolver sees them.
        /// </summary>
        public string GetLabel(string rawLabel, IEnumerable<string> attributes, SeriesBehavior behavior)
        {
            return this.ResolveLabel(rawLabel, attributes.ToList(), behavior);
        }

        /// <summary>
        /// Returns the raw label unchanged; derived populators override this to resolve variables
        /// or attributes into the label.
        /// </summary>
        protected virtual string ResolveLabel(string label, IList<string> attrs, SeriesBehavior behavior)
        {
            return label;
        }

        /// <summary>
        /// Indexes a SeriesInfo for every ICS series that has behaviour JSON, then lets the series
        /// behaviour, technical indicator and yield-curve real-time feature helpers adjust the map.
        /// The technical indicator step may also record values in the parameter-upgrade dictionary.
        /// </summary>
        private void HydrateSeriesInfoMap()
        {
            foreach(IcsPlot plot in this._chartTemplate.ICSChartOptions.IcsPlots.Plots)
            {
                foreach(SeriesGroup seriesGroup in plot.SeriesGroups)
                {
                    foreach(IcsSeries curSeries in seriesGroup.Series)
                    {
                        // Series without behaviour JSON get no entry here; data creation from ICS
                        // elements later requires an entry for every series it enumerates.
                        if(curSeries.SeriesBehaviorJson == null)
                        {
                            continue;
                        }

                        try
                        {
                            var seriesBehavior = JsonConvert.DeserializeObject<SeriesBehavior>(curSeries.SeriesBehaviorJson);
                            this._icsSeriesInfoMap.Add(curSeries.Name, new SeriesInfo(seriesBehavior));
                        }
                        catch(JsonSerializationException ex)
                        {
                            // A JsonSerializationException is rethrown as FormatException, keeping
                            // the original as inner exception.
                            throw new FormatException("Could not deserialize SeriesBehavior JSON", ex);
                        }
                    }
                }
            }

            ChartSeriesBehaviorsReconciliationHelper.ChartSeriesBehaviorsDeserializationHelper(this._icsSeriesInfoMap, this
                ._chartingFeatureCollection);

            Serialization.TechnicalIndicatorsFeature.TechnicalIndicatorsFeature.DeserializeTechnicalIndicatorSeriesBehaviors(
                this._state.ServiceProvider.GetServiceOrThrow<ISeriesLibrary>(),
                this._icsSeriesInfoMap,
                this._chartingFeatureCollection,
                this._seriesValuesToBeUpgradedToTechnicalParams);

            YieldCurveRealtimeFeatureReconciliationHelper.HelpWithDeserialization(this._icsSeriesInfoMap, this._chartingFeatureCollection);
        }

        /// <summary>
        /// Stable partition of the parent series: those listing the data as a direct child come
        /// first, others follow in their original order. Example: [S1 indirect, S2 direct, S3
        /// indirect] yields S2, S1, S3. The first parent visited is the one that gets the
        /// template's own collection names in AddDataUsingFdsChartTemplate.
        /// </summary>
        private static IEnumerable<Series> GetFdsSeriesParentsOrdered(IEnumerable<Series> unorderedFdsSeriesParents, ChartData yFdsDataChild)
        {
            var seriesDeferredToEnd = new List<Series>();
            foreach(Series currentSeries in unorderedFdsSeriesParents)
            {
                if(IsDataImmediateChildOfSeries(yFdsDataChild, currentSeries))
                {
                    yield return currentSeries;
                }
                else
                {
                    seriesDeferredToEnd.Add(currentSeries);
                }
            }

            foreach(Series currentSeries in seriesDeferredToEnd)
            {
                yield return currentSeries;
            }
        }

        /// <summary>
        /// Resolves each drawing tool's name to its template series, skipping names the hierarchy
        /// map does not know; evaluated lazily on each enumeration.
        /// </summary>
        private static IEnumerable<Series> TakeASeriesDrawingDataAndFindItsCorrespondingFdsChartSeriesObjectOnTheFdsChartTemplate(IEnumerable<SeriesDrawingData> seriesDrawingData, FdsChartToIcsSeriesDataMap hierarchyMap)
        {
            foreach(var curSeriesDrawingData in seriesDrawingData)
            {
                Series curDrawingSeriesObj;
                if(hierarchyMap.TryGetFdsChartSeriesFromName(curSeriesDrawingData.Name, out curDrawingSeriesObj))
                {
                    yield return curDrawingSeriesObj;
                }
            }
        }

        /// <summary>
        /// Removes parents whose name belongs to a drawing tool, so drawing-tool series never get
        /// their own ICS data and instead share their primary series' data.
        /// </summary>
        private static IEnumerable<Series> FilterOutFdsChartSeriesObjectsByRemovingFdsChartSeriesObjectsThatCorrespondToSeriesDrawingSeries(IEnumerable<Series> allSeriesParents, IEnumerable<Series> allKnownDrawingTools)
        {
            var setOfDrawingTools = new HashSet<string>(allKnownDrawingTools.Select(item => item.Name));
            return allSeriesParents.Where(series => !setOfDrawingTools.Contains(series.Name));
        }

        /// <summary>
        /// Yields the template series of every drawing tool whose primary series name matches,
        /// ordinal and case-sensitive, skipping tools unknown to the hierarchy map.
        /// </summary>
        private static IEnumerable<Series> GetDrawingToolsAssociatedWithThisSeries(Series primarySeries, IEnumerable<SeriesDrawingData> allKnownDrawingTools, FdsChartToIcsSeriesDataMap hierarchyMap)
        {
            foreach(var curSeriesDrawingData in allKnownDrawingTools)
            {
                if(primarySeries.Name.Equals(curSeriesDrawingData.Series, StringComparison.Ordinal))
                {
                    Series curDrawingSeriesObj;
                    if(hierarchyMap.TryGetFdsChartSeriesFromName(curSeriesDrawingData.Name, out curDrawingSeriesObj))
                    {
                        yield return curDrawingSeriesObj;
                    }
                }
            }
        }

        /// <summary>
        /// Non-empty x-axis JSON on the data element is resolved through the axis factory;
        /// otherwise the data gets NoopAxis.
        /// </summary>
        private static IXAxis DeserializeXAxis(AxisFactory axisFactory, IcsData dataElement)
        {
            // The XAxis belongs to the chart not the individual data.
            if(!string.IsNullOrEmpty(dataElement.XAxisInfo))
            {
                var xAxisInfo = JsonConvert.DeserializeObject<XAxisInfo>(dataElement.XAxisInfo);
                return axisFactory.GetOrCreate(xAxisInfo);
            }

            return NoopAxis.Instance;
        }

        /// <summary>
        /// Turns the key/value attribute pairs stored for the X and Y dimensions into the attribute
        /// string form used by the chart objects.
        /// </summary>
        private static void GatherAttributesFromIcsDataTemplateElement(IcsData dataElement, out IList<string> xAttributes, out IList<string> yAttributes)
        {
            var xAttrsXml = dataElement.DataDimensions.XDimension.AlvatecChartAttributes.AttributeKeyValuePairs;
            var yAttrsXml = dataElement.DataDimensions.YDimension.AlvatecChartAttributes.AttributeKeyValuePairs;

            xAttributes = new List<string>();
            foreach(var attributeObj in xAttrsXml)
            {
                xAttributes.Add(Attributes.GetAttrAsString(new KeyValuePair<string, string>(attributeObj.Key, attributeObj.Value)));
            }

            yAttributes = new List<string>();
            foreach(var attributeObj in yAttrsXml)
            {
                yAttributes.Add(Attributes.GetAttrAsString(new KeyValuePair<string, string>(attributeObj.Key, attributeObj.Value)));
            }
        }

        /// <summary>
        /// Data is not transformable when its data source reference has a draw-style role that is a
        /// colour or label role; the descriptor id is swapped first when the yield-curve real-time
        /// feature is present.
        /// </summary>
        private static bool DetectIsTransformable(IcsData dataElement, SeriesBehavior behavior, bool hasYieldCurveRTFeature)
        {
            return
                !behavior.GetDataSourceReferenceFromId(
                    hasYieldCurveRTFeature
                        ? YieldCurveRealtimeFeatureReconciliationHelper.SwapDescriptor(dataElement.DataSourceDescriptorId)
                        : dataElement.DataSourceDescriptorId)
                    .DrawStyleRoles.Values.Any(item => DrawStyleCategoryHelper.IsColorRole(item) || DrawStyleCategoryHelper.IsLabelRole(item));
        }

        /// <summary>
        /// Creates an ICS data object from a stored ICS data element using the series behaviour's
        /// matching data source. A missing data source reference raises FormatException through the
        /// logger. The X dimension's object id is used as the series collection name and the Y
        /// dimension's as the data name.
        /// </summary>
        [SuppressMessage(
            "NDepend",
            "ND2212:AssignedValueIsNeverUsed",
            Justification = "Code needs refactoring. To Also resolve Codacy Backlog please")]
        private static ICS_Data CreateDataFromIcsDataTemplateElement(IcsData dataElement, IcsSeries seriesParent, ICS_State state, AxisFactory axisFactory, SeriesBehavior behavior, IDictionary<string, IcsVariable> variableMap, ChartingFeatureCollection featureCollection)
        {
            // The yield-curve real-time feature changes which descriptor id is looked up, both
            // here and in DetectIsTransformable.
            var hasYieldCurveRTFeature = featureCollection.GetFeature<YieldCurveRealtimeFeature>("YieldCurveRealtimeFeature") != null;

            string dataSourceReferenceId =
                hasYieldCurveRTFeature
                    ? YieldCurveRealtimeFeatureReconciliationHelper.SwapDescriptor(dataElement.DataSourceDescriptorId)
                    : dataElement.DataSourceDescriptorId;

            DataSourceReference dataSourceReference;
            if(!behavior.TryGetDataSourceReferenceFromId(dataSourceReferenceId, out dataSourceReference))
            {
                Log.CreateExceptionAndThrow<FormatException>($"Could not deserialize DataSourceReference Id: {dataSourceReferenceId}", s => new FormatException(s));
            }

            IList<string> xAttributes;
            IList<string> yAttributes;

            GatherAttributesFromIcsDataTemplateElement(dataElement, out xAttributes, out yAttributes);

            var icsDataObjSeriesId = dataElement.DataDimensions.XDimension.AlvatecChartObjectId;
            var icsDataObjDataId = dataElement.DataDimensions.YDimension.AlvatecChartObjectId;

            IXAxis dataXAxis = DeserializeXAxis(axisFactory, dataElement);

            bool isTransformable = DetectIsTransformable(dataElement, behavior, hasYieldCurveRTFeature);

            var icsDataCollectionNames = new FdsChartDataNameInfo(icsDataObjSeriesId, icsDataObjDataId);

            ICS_Data icsDataObj = ICS_Factories.CreateDataObject(state, dataSourceReference.DataSource, icsDataCollectionNames, dataXAxis, isTransformable);

            ApplyChartDataAttributes(icsDataObj, yAttributes, xAttributes);
            // The per-data frequency is looked up by the Y name, which is the template's data id,
            // so an ICS variable with that id can override the global varFRQ.
            var individualFrequency = GetFrequency(icsDataObj.Y.Name, variableMap, state);
            icsDataObj.UpdateIndividualFrequency(individualFrequency);

            return icsDataObj;
        }

        /// <summary>
        /// For templates older than AddedReportViewInfo, rewrites the data source references of
        /// every ICS series behaviour before data objects are created from them.
        /// </summary>
        protected void UpgradeIcsObjectBeforeAdding()
        {
            foreach(IcsSeries series in this._chartTemplate.ICSChartOptions.IcsPlots.Plots.SelectMany(plot => plot.SeriesGroups)
                .SelectMany(seriesGroup => seriesGroup.Series))
            {
                if(this._chartTemplate.Version < Globals.Versions.AddedReportViewInfo)
                {
                    UpgradeDataSourceReferenceForReportViewInfo(series);
                }
            }
        }

        /// <summary>
        /// Lazily yields (series name, data object) pairs for every ICS data element under every
        /// plot's series groups. Nothing runs, and no exception surfaces, until the caller
        /// enumerates. A series with no entry in the series-info map aborts the enumeration with
        /// FormatException, even when it has no data elements.
        /// </summary>
        [SuppressMessage(
            "NDepend",
            "ND2212:AssignedValueIsNeverUsed",
            Justification = "Code needs refactoring. To Also resolve Codacy Backlog please")]
        private IEnumerable<Tuple<string, ICS_Data>> DeserializeIcsDataUsingIcsChartTemplate(
            ICSChartOptions icsChartOptions,
            ICS_State state,
            AxisFactory axisFactory,
            IDictionary<string, IcsVariable> variableMap,
            IDictionary<string, SeriesInfo> seriesInfoMap)
        {
            var plotSeriesGroupSeriesEnumaration = icsChartOptions.IcsPlots.Plots
                .SelectMany(plot => plot.SeriesGroups, (plot, seriesGroup) => new { plot, seriesGroup })
                .SelectMany(a => a.seriesGroup.Series, (a, series) => series);

            foreach(IcsSeries curSeries in plotSeriesGroupSeriesEnumaration)
            {
                SeriesInfo seriesInfo;
                if(!seriesInfoMap.TryGetValue(curSeries.Name, out seriesInfo))
                {
                    Log.CreateExceptionAndThrow<FormatException>(
                        $"Could not find SeriesInfo for series parent: {curSeries.Name}",
                        s => new FormatException(s));
                }

                foreach(IcsData dataElement in curSeries.IcsDatas.Datas)
                {
                    var newDataObj = CreateDataFromIcsDataTemplateElement(dataElement, curSeries, state, axisFactory, seriesInfo.Behavior, variableMap, this._chartingFeatureCollection);

                    var childData = new Tuple<string, ICS_Data>(curSeries.Name, newDataObj);
                    yield return childData;
                }
            }
        }

        /// <summary>
        /// Groups drawing tools by the name of their primary series; a set per series collapses
        /// repeated entries that compare equal.
        /// </summary>
        private static IDictionary<string, ISet<SeriesDrawingData>> MapPrimarySeriesToSeriesDrawingTools(IEnumerable<SeriesDrawingData> drawingData)
        {
            var primarySeriesNameToSeriesDrawingTools = new Dictionary<string, ISet<SeriesDrawingData>>();
            foreach(var currentDrawingToolsData in drawingData)
            {
                var primarySeriesId = currentDrawingToolsData.Series;
                ISet<SeriesDrawingData> childrenSeriesDrawingToolData;
                if(!primarySeriesNameToSeriesDrawingTools.TryGetValue(primarySeriesId, out childrenSeriesDrawingToolData))
                {
                    childrenSeriesDrawingToolData = new HashSet<SeriesDrawingData>();
                    primarySeriesNameToSeriesDrawingTools.Add(primarySeriesId, childrenSeriesDrawingToolData);
                }

                childrenSeriesDrawingToolData.Add(currentDrawingToolsData);
            }

            return primarySeriesNameToSeriesDrawingTools;
        }

        /// <summary>
        /// Adds every data object built from the template's ICS data elements to the chart and
        /// records it under its series and Y name. It is also recorded under each drawing tool of
        /// that series whose template series lists the Y name as a child, so tool and series share
        /// the same object.
        /// </summary>
        protected void AddIcsDataUsingFdsChartTemplate(IEnumerable<SeriesDrawingData> allKnownDrawingTools)
        {
            IEnumerable<Tuple<string, ICS_Data>> icsDataFromTemplate =
                this.DeserializeIcsDataUsingIcsChartTemplate(this._chartTemplate.ICSChartOptions,
                    this._state,
                    this._chart.AxisFactory,
                    this._icsVariableMap,
                    this._icsSeriesInfoMap);
            IDictionary<string, ISet<SeriesDrawingData>> primarySeriesIdToDrawingTools =
                MapPrimarySeriesToSeriesDrawingTools(allKnownDrawingTools);
            foreach(Tuple<string, ICS_Data> icsDataInfoPair in icsDataFromTemplate)
            {
                string seriesParent = icsDataInfoPair.Item1;
                ICS_Data icsData = icsDataInfoPair.Item2;
                this.AddIcsDataObjectToChartCollection(icsData, seriesParent, icsData.Y.Name);

                // is this a series drawing and does it depend on 'seriesParent'?
                ISet<SeriesDrawingData> drawingDataForSeriesParent;

                if(primarySeriesIdToDrawingTools.TryGetValue(seriesParent, out drawingDataForSeriesParent))
                {
                    foreach(SeriesDrawingData drawingDataOfSeriesParent in drawingDataForSeriesParent)
                    {
                        if(IsDataChildOfDrawingTool(drawingDataOfSeriesParent.Name, icsData))
                        {
                            this.AddSeriesToIcsDataMapping(icsData, drawingDataOfSeriesParent.Name, icsData.Y.Name);
                        }
                    }
                }
            }
        }

        /// <summary>
        /// True only if the drawing tool is a known template series and the data's Y name is one of
        /// its child ids.
        /// </summary>
        private bool IsDataChildOfDrawingTool(string drawingToolName, ICS_Data data)
        {
            Series value;
            return this.FdsChartHierarchyAndSeriesToDataMap.TryGetFdsChartSeriesFromName(drawingToolName, out value)
                    && value.ChildIds.Contains(data.Y.Name);
        }

        /// <summary>
        /// Creates one ICS data object per non-drawing-tool parent series of a Y-dimension chart
        /// data, pairing it with that series' X data. A missing or blank X id, or an X id absent
        /// from the hierarchy, raises FormatException. Annotation data is pushed raw instead, and
        /// that return ends the whole method so later parents are not visited.
        /// </summary>
        [SuppressMessage(
            "NDepend",
            "ND2212:AssignedValueIsNeverUsed",
            Justification = "Code needs refactoring. To Also resolve Codacy Backlog please")]
        protected void AddDataUsingFdsChartTemplate(
            ChartData yDimensionData,
            string icsDataType,
            IEnumerable<Series> seriesParentsOfData,
            IEnumerable<SeriesDrawingData> allKnownDrawingTools)
        {
            // if any parent is an X-dimensional series, skip
            if(seriesParentsOfData.Any(seriesParent => PopulatorUtils.IsDataXDimensional(yDimensionData, seriesParent)))
            {
                return;
            }

            // Drawing-tool series are removed from the parents; they receive the created data
            // through the mapping loop at the end instead.
            var allPrimarySeriesTied =
                TakeASeriesDrawingDataAndFindItsCorrespondingFdsChartSeriesObjectOnTheFdsChartTemplate(allKnownDrawingTools, this.FdsChartHierarchyAndSeriesToDataMap);
            var seriesParentsOrdered = GetFdsSeriesParentsOrdered(FilterOutFdsChartSeriesObjectsByRemovingFdsChartSeriesObjectsThatCorrespondToSeriesDrawingSeries(seriesParentsOfData, allPrimarySeriesTied), yDimensionData);

            // False only while handling the first parent; after that the same chart data is
            // shared, so later parents keep generated collection names. Example: d7 under S2
            // (direct) and S1 becomes S2 with the template's collection names, then S1 with names
            // derived from its name and definition.
            bool thisDataIsShared = false;
            foreach(Series curSeriesParent in seriesParentsOrdered)
            {
                string xDimensionDataId;
                if(!GetXDimensionFromSeries(curSeriesParent, out xDimensionDataId) || string.IsNullOrWhiteSpace(xDimensionDataId))
                {
                    Log.CreateExceptionAndThrow<FormatException>("No X-Dimensional Data Detected For Series", s => new FormatException(s));
                }

                ChartData xDimensionData;
                if(!this.FdsChartHierarchyAndSeriesToDataMap.TryGetFdsChartDataFromName(xDimensionDataId, out xDimensionData))
                {
                    Log.CreateExceptionAndThrow<FormatException>(
                        $"Could not get FDS-Chart FC_Data object for {xDimensionDataId}",
                        s => new FormatException(s));
                }

                // When the current data is a Price or Close type, sibling High/Low data already
                // mapped for this series whose definition is not real-time valid get their HIGH_1
                // or LOW_1 field set in place of LAST_DATE_1.
                var shouldDowngrade = icsDataType == "Price"
                                      || icsDataType == "Close";

                foreach(var childIdEntry in yDimensionData.ChildIds)
                {
                    IDictionary<string, ICS_Data> seriesAndChildIdtoDataMapping;
                    ICS_Data icsDataOfInterest;
                    // The Y data's child ids are the keys looked up in this series' data map; ids
                    // with no mapped data are ignored.
                    if(this._seriesAndChildIdToDataMap.TryGetValue(curSeriesParent.Name, out seriesAndChildIdtoDataMapping)
                       && seriesAndChildIdtoDataMapping.TryGetValue(childIdEntry, out icsDataOfInterest) && shouldDowngrade)
                    {
                        if(icsDataOfInterest.Type == "High"
                           && !icsDataOfInterest.GetAbsDefinition().IsRealTimeValid)
                        {
                            icsDataOfInterest.SetFieldName("LAST_DATE_1", "HIGH_1");
                        }
                        else if(icsDataOfInterest.Type == "Low"
                                && !icsDataOfInterest.GetAbsDefinition().IsRealTimeValid)
                        {
                            icsDataOfInterest.SetFieldName("LAST_DATE_1", "LOW_1");
                        }
                    }
                }

                IList<string> yDataChildAttributesAsXQLized;
                IList<string> ySeriesAttributesAsTextFormula;
                string yLabel;
                GenerateAttributesAndLabel(yDimensionData, out yDataChildAttributesAsXQLized, out ySeriesAttributesAsTextFormula, out yLabel);

                // A non-empty template Name wins over any LABEL attribute for the Y label, and
                // likewise for X below.
                if(!string.IsNullOrEmpty(yDimensionData.Name))
                {
                    yLabel = yDimensionData.Name;
                }

                IList<string> xDataChildAttributesAsXQLized;
                IList<string> xSeriesAttributesAsTextFormula;
                string xLabel;
                GenerateAttributesAndLabel(xDimensionData, out xDataChildAttributesAsXQLized, out xSeriesAttributesAsTextFormula, out xLabel);

                if(!string.IsNullOrEmpty(xDimensionData.Name))
                {
                    xLabel = xDimensionData.Name;
                }

                string xCollectionName = xDimensionData.Id;

                DataType fdsChartYDimensionDataType = DetectDataType(yDimensionData);
                string yCollectionName = yDimensionData.Id;

                // Annotation data skips descriptor creation: the Y and X values and attributes are
                // pushed directly with add flags taken from the data type's
                // FdsChartAddFlagAttribute.
                if(TemplatizerUtils.IsAnnotation(yCollectionName))
                {
                    IList<string> yData = yDimensionData.Di.ToList();
                    AddFlags dataTypeForAdd = fdsChartYDimensionDataType.GetAttribute<FdsChartAddFlagAttribute>().Flag;
                    AddUserAnnotData(yCollectionName, dataTypeForAdd, yLabel, yData, yDataChildAttributesAsXQLized, ySeriesAttributesAsTextFormula);

                    DataType fdsChartXDimensionDataType = DetectDataType(xDimensionData);
                    IList<string> xData = xDimensionData.Di.ToList();

                    AddUserAnnotData(xCollectionName, fdsChartXDimensionDataType.GetAttribute<FdsChartAddFlagAttribute>().Flag, xLabel, xData, xDataChildAttributesAsXQLized, xSeriesAttributesAsTextFormula);
                    return;
                }

                // The series behaviour's data source for this type name is preferred; null means
                // the default behaviour or no matching reference.
                DataSourceDescriptor textDescriptor = this.GetDataSourceDescriptorFromSeriesInTemplate(curSeriesParent, icsDataType);

                var needsTicker = GetNeedsTicker(yDimensionData.Id, this._icsVariableMap);

                var supportsFiscalFrequencies = this.GetWhetherSeriesSupportsFiscalFrequenciesFromSeriesInTemplate(curSeriesParent);

                // Generate our own descriptor
                if(textDescriptor == null)
                {
                    var itemDefinition = GenerateDataItemDefinition(yDimensionData, icsDataType, TimeSpan.FromSeconds(900), xDimensionData, needsTicker, supportsFiscalFrequencies);

                    var fdsChartInfo = new FdsChartInfo(
                        new DataSourceLabelInfo(xLabel, false),
                        new DataSourceLabelInfo(yLabel, false),
                        Attributes.GetAttrsAsDictionary(xSeriesAttributesAsTextFormula),
                        Attributes.GetAttrsAsDictionary(yDataChildAttributesAsXQLized));

                    textDescriptor = new DataSourceDescriptor(itemDefinition, fdsChartInfo);
                }
                else if (this._chartTemplate.Version < Globals.Versions.MovedSupportsTickerToDataItemDefinition)
                {
                    // Code added to fix IC3 templates that don't have this property
                    //`SupportsTicker` now moves to DataItemDefinition, check if we need to port this value over
                    var curDefForDescriptor = textDescriptor.Definition;
                    if (curDefForDescriptor is DataItemDefinition)
                    {
                        curDefForDescriptor = (curDefForDescriptor as DataItemDefinition).With(needsTicker: needsTicker, supportsFiscalFrequencies: supportsFiscalFrequencies);
                    }

                    textDescriptor = textDescriptor.With(curDefForDescriptor);
                    this.UpdateDataSourceDescriptorForSeriesInTemplate(curSeriesParent, textDescriptor);
                }

                IXAxis dataXAxis = NoopAxis.Instance;
                IcsData icsDataXml = null;

                // The ICS data element is looked up by the name built from the X and Y ids; only
                // one with non-empty x-axis JSON gives the data its own axis.
                this._chartTemplate.ICSChartOptions.TryGetIcsData(IcsData.BuildName(xDimensionData.Id, yDimensionData.Id), out icsDataXml);
                if(icsDataXml != null && string.IsNullOrEmpty(icsDataXml.XAxisInfo) == false)
                {
                    var axisJson = JsonConvert.DeserializeObject<XAxisInfo>(icsDataXml.XAxisInfo);
                    dataXAxis = this._chart.AxisFactory.GetOrCreate(axisJson);
                }

                // Data sitting at the series' label or colour child position is not transformable.
                // A series with too few children to have that position counts as no match, so
                // short child lists leave the data transformable.
                bool isTransformable = (curSeriesParent.ChildIds.Count <= FdsChartConstants.IndexOfSeriesLabelChild
                                        || curSeriesParent.ChildIds[FdsChartConstants.IndexOfSeriesLabelChild] != yDimensionData.Id) &&
                                       (curSeriesParent.ChildIds.Count <= FdsChartConstants.IndexOfSeriesColorChild
                                        || curSeriesParent.ChildIds[FdsChartConstants.IndexOfSeriesColorChild] != yDimensionData.Id);

                var icsDataCollectionNames = ICS_Data.GenerateAlvatecChartDataNames(curSeriesParent.Name, textDescriptor.Definition);

                if(!thisDataIsShared)
                {
                    // Only a direct child uses the template X id as its series collection name;
                    // the Y collection name is always the template data id for the first parent.
                    if(IsDataImmediateChildOfSeries(yDimensionData, curSeriesParent))
                    {
                        icsDataCollectionNames = icsDataCollectionNames.With(xCollectionName, null);
                    }

                    icsDataCollectionNames = icsDataCollectionNames.With(null, yCollectionName);
                }

                var newDataObj = ICS_Factories.CreateDataObject(this._state, textDescriptor, icsDataCollectionNames, dataXAxis, isTransformable);

                // The ticker comes from the chart data, which
                // CycleThroughFdsChartDataAndCreateIcsData set to the chart's primary ticker.
                newDataObj.SetTicker(yDimensionData.Ticker);

                ApplyChartDataAttributes(newDataObj, yDataChildAttributesAsXQLized, xDataChildAttributesAsXQLized);

                var individualFrequency = GetFrequency(yDimensionData.Id, this._icsVariableMap, this._state);
                newDataObj.UpdateIndividualFrequency(individualFrequency);

                // The new object is recorded in the chart's data list, the per-series lookup, the
                // hierarchy map for this parent, and then for each drawing tool attached to this
                // parent.
                this.AddIcsDataObjectToChartCollection(newDataObj, curSeriesParent.Name, yDimensionData.Id);
                this.FdsChartHierarchyAndSeriesToDataMap.AddFdsChartSeriesToIcsDataMapping(curSeriesParent, yDimensionData, newDataObj);

                foreach(Series currentDrawingSeries in GetDrawingToolsAssociatedWithThisSeries(curSeriesParent, allKnownDrawingTools, this.FdsChartHierarchyAndSeriesToDataMap))
                {
                    this.FdsChartHierarchyAndSeriesToDataMap.AddFdsChartSeriesToIcsDataMapping(currentDrawingSeries, yDimensionData, newDataObj);
                }

                thisDataIsShared = true;
            }
        }

        /// <summary>
        /// Prefers the behaviour indexed from the template; otherwise asks the state's series
        /// collection for the series type named by the series' ICS variable, using an empty type
        /// when no variable exists.
        /// </summary>
        private SeriesBehavior GetSeriesBehaviorFromSeriesInTemplate(Series seriesInTemplate)
        {
            Contract.Requires(seriesInTemplate != null);

            var curSeriesName = seriesInTemplate.Name;

            // We want the series behavior from the chart template, of which the _icsVariableMap and _icsSeriesInfoMap
            // are the ICS representations that I extracted.
            SeriesInfo curSeriesInfo;
            if(!this._icsSeriesInfoMap.TryGetValue(curSeriesName, out curSeriesInfo))
            {
                IcsVariable ics1Var = null;
                this._icsVariableMap.TryGetValue(curSeriesName, out ics1Var);
                var seriesType = ics1Var != null ? ics1Var.Type : string.Empty;
                curSeriesInfo = this._state.GetSeriesCollection().getSeries(seriesType);
            }

            SeriesBehavior curSeriesBehavior = curSeriesInfo.Behavior;
            return curSeriesBehavior;
        }

        /// <summary>
        /// Returns the data source descriptor the series behaviour holds under the given type name,
        /// or null for the library's default behaviour, compared by reference, or when no reference
        /// has that id.
        /// </summary>
        private DataSourceDescriptor GetDataSourceDescriptorFromSeriesInTemplate(Series seriesParentOfData, string icsDataType)
        {
            Contract.Requires(icsDataType != null);

            DataSourceDescriptor curDataSourceDescriptor = null;
            var seriesBehavior = this.GetSeriesBehaviorFromSeriesInTemplate(seriesParentOfData);
            if(object.ReferenceEquals(this._state.ServiceProvider.GetServiceOrThrow<ISeriesLibrary>().DefaultSeriesBehavior, seriesBehavior))
            {
                // The default series behavior won't have DataSourceReferences as it is a default behavior.
                return null;
            }

            DataSourceReference dataSourceReference;
            if(seriesBehavior.TryGetDataSourceReferenceFromId(icsDataType, out dataSourceReference))
            {
                curDataSourceDescriptor = dataSourceReference.DataSource;
            }

            return curDataSourceDescriptor;
        }

        /// <summary>
        /// Replaces the data source reference whose definition shares the descriptor's DataItemId
        /// with one carrying the new descriptor. The rebuilt reference is appended after the other
        /// references. A new SeriesInfo is stored under the series name; with no match nothing
        /// changes.
        /// </summary>
        private void UpdateDataSourceDescriptorForSeriesInTemplate(Series seriesParentOfData, DataSourceDescriptor descriptor)
        {
            Contract.Requires(seriesParentOfData != null);
            Contract.Requires(descriptor != null);

            SeriesBehavior behavior = this.GetSeriesBehaviorFromSeriesInTemplate(seriesParentOfData);
            if(behavior == null)
            {
                return;
            }

            var dataSourceReferences = behavior.DataSourceReferences;
            DataSourceReference itemMatch = null;
            var dataSources = new List<DataSourceReference>();

            foreach(var dataSourceReference in dataSourceReferences)
            {
                if(dataSourceReference.DataSource.Definition.DataItemId == descriptor.Definition.DataItemId)
                {
                    itemMatch = dataSourceReference;
                }
                else
                {
                    dataSources.Add(dataSourceReference);
                }
            }

            if(null == itemMatch)
            {
                return;
            }

            itemMatch = itemMatch.With(dataSource: descriptor);
            dataSources.Add(itemMatch);
            behavior = behavior.With(dataSources: dataSources);
            this._icsSeriesInfoMap[seriesParentOfData.Name] = new SeriesInfo(behavior);
        }

        /// <summary>
        /// Rebuilds each data source reference of the series behaviour: the third With argument is
        /// true only for references without a colour draw-style role, and the fourth is false.
        /// Series with no info or no behaviour are left alone.
        /// </summary>
        private void UpgradeDataSourceReferenceForReportViewInfo(IcsSeries seriesParentOfData)
        {
            // We want the series behavior from the chart template, of which the _icsVariableMap and _icsSeriesInfoMap
            // are the ICS 1 representations that I extracted.
            SeriesInfo curSeriesInfo = null;

            if(!this._icsSeriesInfoMap.TryGetValue(seriesParentOfData.Name, out curSeriesInfo) || curSeriesInfo == null)
            {
                return;
            }

            var curSeriesBehavior = curSeriesInfo.Behavior;
            if(curSeriesBehavior == null)
            {
                return;
            }

            var dataSourceReferences = curSeriesBehavior.DataSourceReferences;
            var correctedDataSourceReferences = new List<DataSourceReference>();
            foreach(var dataSourceReference in dataSourceReferences)
            {
                var containsColor =
                    dataSourceReference.DrawStyleRoles.Values.Any(DrawStyleCategoryHelper.IsColorRole);

                correctedDataSourceReferences.Add(dataSourceReference.With(null, null, !containsColor, false, null));
            }

            curSeriesBehavior = curSeriesBehavior.With(dataSources: correctedDataSourceReferences);

            this._icsSeriesInfoMap[seriesParentOfData.Name] = new SeriesInfo(curSeriesBehavior);
        }

        /// <summary>
        /// ICS attributes go to user attributes, all others to build attributes, for both the X and
        /// Y parts; the key is taken from each attribute string's key/value split.
        /// </summary>
        private static void ApplyChartDataAttributes(ICS_Data dataObj, IList<string> yAttributes, IList<string> xAttributes)
        {
            // exclude ICS 1.0 attributes - handled by the classes themselves
            // Only build includes ICS 1.0 attributes right now
            dataObj.X.ObjectAttributes.SetBuildAttributes(
                xAttributes.Where(x => !Attributes.IsIcsAttr(FdsChartUtilities.GenerateAttributePair(x).Key)).ToList());
            dataObj.X.ObjectAttributes.SetUserAttributes(
                xAttributes.Where(x => Attributes.IsIcsAttr(FdsChartUtilities.GenerateAttributePair(x).Key)).ToList());
            dataObj.Y.ObjectAttributes.SetBuildAttributes(
                yAttributes.Where(y => !Attributes.IsIcsAttr(FdsChartUtilities.GenerateAttributePair(y).Key)).ToList());
            dataObj.Y.ObjectAttributes.SetUserAttributes(
                yAttributes.Where(y => Attributes.IsIcsAttr(FdsChartUtilities.GenerateAttributePair(y).Key)).ToList());
        }

        /// <summary>
        /// Appends to the chart's data list without a duplicate check, then records the per-series
        /// lookup.
        /// </summary>
        private void AddIcsDataObjectToChartCollection(ICS_Data data, string parentSeries, string nameKey)
        {
            this._chart._icsDataObjects.Add(data);
            this.AddSeriesToIcsDataMapping(data, parentSeries, nameKey);
        }

        /// <summary>
        /// Creates the inner dictionary on first use for a series; a later call with the same
        /// series and key replaces the earlier data.
        /// </summary>
        private void AddSeriesToIcsDataMapping(ICS_Data data, string parentSeries, string nameKey)
        {
            IDictionary<string, ICS_Data> nameKeyToData;
            if(!this._seriesAndChildIdToDataMap.TryGetValue(parentSeries, out nameKeyToData))
            {
                nameKeyToData = new Dictionary<string, ICS_Data>();
                this._seriesAndChildIdToDataMap[parentSeries] = nameKeyToData;
            }

            nameKeyToData[nameKey] = data;
        }

        /// <summary>
        /// Applies the template's id-lock flag, with GetIsIdLocked's rule, to the chart.
        /// </summary>
        protected void SetIsIdLocked(ChartTemplate ct)
        {
            var isIdLocked = this.GetIsIdLocked(ct);

            this._chart.SetIsIdentifierLocked(isIdLocked);
        }

        /// <summary>
        /// Applies the numbered-suffix replacements and then turns every '#' into "var". Example:
        /// "#SD1" becomes "#SD", then "varSD".
        /// </summary>
        private string NormalizeName(string id)
        {
            string newName = ChartPopulatorBase<TTemplate, TChart>.ConvertVariableName(id);
            return newName.Replace("#", "var");
        }

        /// <summary>
        /// Locked only when IdLocked equals "TRUE" in any letter case; null or any other text means
        /// unlocked.
        /// </summary>
        protected bool GetIsIdLocked(ChartTemplate ct)
        {
            return ct.ICSChartOptions.IdLocked != null && string.Equals(
                ct.ICSChartOptions.IdLocked,
                "TRUE",
                StringComparison.OrdinalIgnoreCase);
        }

        /// <summary>
        /// Applies one template variable to the state and the chart. Null values are ignored,
        /// "LOCAL" currency becomes empty, and the "PRIMARY ID" radio value becomes "PRIMARY_ID".
        /// Two alias names are renamed only if the target already exists in the variable list.
        /// Example: #CCY1 = "LOCAL" sets global varCCY to "" and the chart currency to
        /// CurrencyInfo("").
        /// </summary>
        protected void SetVariable(AlvatecVariable @var)
        {
            string varName = this.NormalizeName(@var.Id);
            string varVal;

            if(@var.CurrentValue == null)
            {
                return;
            }

            varVal = (@var.CurrentValue ?? string.Empty);

            if(varName == "varCCY" && varVal == "LOCAL")
            {
                varVal = "";
            }

            if(varName == "varINDEX_VALUE_RADIO" && varVal == "PRIMARY ID")
            {
                varVal = "PRIMARY_ID";
            }

            // Aliases varPASS_REL_ID and varSAVE_DEFAULT_TICKER are dropped entirely when the
            // state's variable list has no varREL_PASS_ID or varDEFAULT_SAVE entry.
            IDictionary<string, string> varList = this._state.GetVarList();
            if("varPASS_REL_ID" == varName)
            {
                if(!varList.ContainsKey("varREL_PASS_ID"))
                {
                    return;
                }

                varName = "varREL_PASS_ID";
            }

            if("varSAVE_DEFAULT_TICKER" == varName)
            {
                if(!varList.ContainsKey("varDEFAULT_SAVE"))
                {
                    return;
                }

                varName = "varDEFAULT_SAVE";
            }

            // Ids, zoom dates, split, spin-off, calendar, return, weighting and cache settings are
            // not written as global variables; calendar is still applied to the chart below.
            if(varName != "varID" && varName != "varID_NAME" && varName != "#ID1" && varName != "varREL_BM"
                && varName != "varREL_BM_NAME" && varName != "varZOOM_SD" && varName != "varZOOM_ED"
                && varName != "varSPL" && varName != "varSPN" && varName != "varCAL" && varName != "ICS$DEFAULT_CACHE_MAX_LIFE"
                && varName != "ICS$DEFAULT_CACHE_MODE" && varName != "varRET"
                && varName != "varWGT")
            {
                this._state.SetGlobalVariable(varName, varVal);
            }

            // Calendar is checked separately because it is excluded from globals yet still drives
            // the chart; SD, ED, FRQ and CCY are written both globally and onto the chart.
            if("varCAL" == varName)
            {
                this._chart.Calendar = varVal;
            }

            if("varSD" == varName)
            {
                // Here we need to deal with Choosen Dates as set on calender
                this._chart.SetStartDate(varVal);
            }
            else if("varED" == varName)
            {
                this._chart.SetEndDate(varVal);
            }
            else if("varFRQ" == varName)
            {
                this._chart.Frequency = FrequencySetting.GetOrCreate(varVal);
            }
            else if("varCCY" == varName)
            {
                this._chart.SetCurrency(new CurrencyInfo(varVal));
            }
        }

        /// <summary>
        /// Builds a series group from the named series that exist on the chart, with a technical
        /// parameter manager covering all their parameters. The back-reference on each series is
        /// set only when more than one name was requested, counting requested names rather than
        /// found series. Raises the series collection update once.
        /// </summary>
        internal ICS_SeriesGroup CreateSeriesGroupFromSeries(string seriesGroupId, ICS_Plot parentPlot, IEnumerable<string> seriesNames)
        {
            var seriesNameList = seriesNames.ToList();
            var technicalParameterNames = new List<string>();
            var seriesList = new List<ICS_Series>();

            // Gather all of the series in the list that are in the chart
            // and then populate our data structures with the necessary
            // series in the chart.
            foreach(string seriesName in seriesNameList)
            {
                ICS_Series seriesFromChart = this._chart.GetSeries(seriesName);
                if(seriesFromChart != null)
                {
                    seriesList.Add(seriesFromChart);
                    technicalParameterNames.AddRange(seriesFromChart.TechnicalParametersManager.TechnicalParametersDefinition.TechnicalParameters);
                }
            }

            // Create the technical parameter manager for the series group based on the
            // technical parameters of all the series involved.
            var definition = new TechnicalParametersDefinition(technicalParameterNames);
            var seriesGroup = new ICS_SeriesGroup(seriesGroupId, new GroupTechnicalParameterManager(definition, this._state.Wrapper));

            // If there are is more than one series in the series group then set the series group.
            // Otherwise, don't add the series group as all series are added to their own series group.
            bool hasMultipleSeries = seriesNameList.Count > 1;

            // Add the series to the series group.
            foreach(ICS_Series series in seriesList)
            {
                seriesGroup.Add(series);
                if(hasMultipleSeries)
                {
                    series.SeriesGroup = seriesGroup;
                }
            }

            // Raise the series collection up to update the UI
            this._chart.RaiseSeriesCollectionUpdated();

            return seriesGroup;
        }

        /// <summary>
        /// For each series group in the plot options except the placeholder "False Series Group",
        /// builds the group and populates its technical indicators. Any parameters recorded for the
        /// parameter upgrade are passed along. Plot title colours are then read from JSON with a
        /// custom converter when present.
        /// </summary>
        protected virtual void InitIcsPlotObject(ICS_Plot plotObj, IcsPlot plotXml)
        {
            if(plotObj == null || plotXml == null)
            {
                return; // nothing to do
            }

            // Create the technical indicators for the series groups that are being
            // used for technical indicators.
            foreach(SeriesGroup seriesGroup in plotXml.SeriesGroups)
            {
                if(seriesGroup.Id == "False Series Group")
                {
                    // this is not a series group that exists, don't try to populate it.
                    continue;
                }

                var createdSeriesGroup = this.CreateSeriesGroupFromSeries(seriesGroup.Id, plotObj, seriesGroup.Series.Select(ser => ser.Name));

                Serialization.TechnicalIndicatorsFeature.TechnicalIndicatorsFeature.PopulateTechnicalIndicatorsForSeriesGroups(
                    this._chartingFeatureCollection,
                    createdSeriesGroup,
                    seriesGroup.Series,
                    this._seriesValuesToBeUpgradedToTechnicalParams);
            }

            if(plotXml.PlotTitleColorsJson != null)
            {
                plotObj.TitleColors = JsonConvert.DeserializeObject<PlotTitleColors>(plotXml.PlotTitleColorsJson, new PlotTitleColorsConverter());
            }
        }

        protected void PopulatePrimaryYAxisPosition()
        {
            PrimaryYAxisFeature.Populate(this._chart, this._chartTemplate, this._chartingFeatureCollection, this._state, this._isPrototypeTemplate);
        }

        protected void PopulateChartReport()
        {
            ChartReportFeature.Populate(this._chart, this._chartingFeatureCollection);
        }

        /// <summary>
        /// Uses the saved default ticker only when varDEFAULT_SAVE is exactly "TRUE",
        /// case-sensitive, and varDEFAULT_TICKER is not empty; the ref argument is changed only on
        /// success.
        /// </summary>
        private bool UseDefaultTicker(ref string defaultTicker)
        {
            var varDefaultSave = this._state.GetVariable("varDEFAULT_SAVE");
            if(varDefaultSave != "TRUE")
            {
                return false;
            }

            var varDefaultTicker = this._state.GetVariable("varDEFAULT_TICKER");
            if(varDefaultTicker == string.Empty)
            {
                return false;
            }

            defaultTicker = varDefaultTicker;
            return true;
        }

        /// <summary>
        /// Imported ids are merged only when the template is neither id-locked nor in sync
        /// (graph-all) mode.
        /// </summary>
        private bool ShouldImportIds()
        {
            return !this.GetIsIdLocked(this._chartTemplate) && !this.GetSyncMode();
        }

        /// <summary>
        /// Without a registered ISymbolService there are no imported identifiers.
        /// </summary>
        private IdentifiersState GetImportedState(ChartType type)
        {
            var importService = this._state.ServiceProvider.GetService<ISymbolService>();
            if(importService == null)
            {
                return IdentifiersState.Empty;
            }

            return importService.GetImportIdentfiers(type);
        }

        /// <summary>
        /// Sets the chart's primary identifiers by precedence: a locked template keeps its own ids
        /// with the flag false. A saved default ticker adds that ticker to the imported ids. Sync
        /// mode keeps the template ids; otherwise imported and template ids are merged.
        /// </summary>
        protected void SetPrimaryIdStateFromTemplateIdsAndTravellingIds(IdentifiersState templateIds)
        {
            var baseIds = this.GetImportedState(this._chart.GetChartType());

            if(this.GetIsIdLocked(this._chartTemplate))
            {
                this._chart.SetPrimaryIdentifiersState(templateIds, false);
                return;
            }

            var defaultTicker = string.Empty;
            if(this.UseDefaultTicker(ref defaultTicker))
            {
                // The default ticker is appended even if already listed, and becomes active only
                // when no imported identifier is active.
                var identifiers = baseIds.Identifiers.ToList();
                var active = baseIds.ActiveIdentifiers.ToList();
                identifiers.Add(defaultTicker);
                if(!active.Any())
                {
                    active.Add(defaultTicker);
                }

                this._chart.SetPrimaryIdentifiersState(
                    new IdentifiersState(identifiers, active),
                    true);
                return;
            }

            if(!this.ShouldImportIds())
            {
                this._chart.SetPrimaryIdentifiersState(templateIds, true);
                return;
            }

            // Imported ids come first and template ids are added without repeats. Example:
            // imported [A, B] with none active and template [B, C] with C active gives [A, B, C]
            // with C active, since template actives are used only when no imported id is active.
            var combinedMasterList = baseIds.Identifiers.Union(templateIds.Identifiers).ToList();

            List<string> combinedActiveList;

            if(baseIds.ActiveIdentifiers.Any())
            {
                combinedActiveList = baseIds.ActiveIdentifiers.ToList();
            }
            else
            {
                combinedActiveList = templateIds.ActiveIdentifiers.ToList();
            }

            this._chart.SetPrimaryIdentifiersState(
                new IdentifiersState(combinedMasterList, combinedActiveList),
                true);
        }
    }
}
