/*
 * Implements a price chart that keeps primary and comparison identifiers, a chart-wide data mode,
 * a currency and a top-panel plugin processor in step with its plots. The constructor connects an
 * identifier manager, and that manager's change events drive ticker propagation, index-value
 * fetches, comparison add and remove, and currency reset; bound and computed properties mirror the
 * manager's state onto the chart. Each data-mode change and plot add, insert or delete ends by
 * republishing per-plot scoped variables to the shared state, and changes to frequency, dates or
 * data mode mark the processor for a benchmark refresh. Saving a template snapshots the native
 * chart XML, strips annotations (and, when not saving for annotation validity, comparison series),
 * serializes, then restores the chart and re-adds comps. Loading a template rebuilds the chart and
 * upgrades templates below version 4.6.
 */
using BelreVo.Interop.EvdaRex;
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.ComponentModel.Composition;
using System.Diagnostics;
using System.Diagnostics.Contracts;
using System.Linq;
using System.Text;
using BelreVo.Interop.WelleDorUnicode;
using BelreVo.Platform.Application.ICS.ICS_Data_Fetcher;
using BelreVo.Platform.Application.ICS.General;
using BelreVo.Platform.Application.ICS.General.Drawings;
using DrawingTools = BelreVo.Platform.Application.ICS.General.Drawings.DrawingTools;
using BelreVo.Platform.Application.ICS.Core;
using BelreVo.Platform.Application.ICS.General.FetcherCache;


using BelreVo.Platform.Application.ICS.General.FetcherCache.TickerMetadata;
using BelreVo.Platform.Application.ICS.General.IcsPluginFramework;


using BelreVo.Platform.Application.ICS.Model.Axis;
using BelreVo.Platform.Application.ICS.Model.Benchmarks;
using BelreVo.Platform.Application.ICS.Model.TopPanelPlugins;
using BelreVo.Platform.Application.ICS.Model.ChartTypes;
using BelreVo.Platform.Application.ICS.Model.ChartTypes.PriceChart;
using BelreVo.Platform.Application.ICS.Model.Documents;
using BelreVo.Platform.Application.ICS.Model.Sliders;
using log4net;

namespace BelreVo.Platform.Application.ICS.Model
{
    /// <summary>
    /// Overrides the base chart's plot, series and template hooks so that scoped variables, data
    /// mode and comparison series stay consistent whenever the chart's structure changes.
    /// </summary>
    public sealed class ICS_PriceChart : ICS_Chart
    {
        # region constructors
        /// <summary>
        /// Construction order matters: IDManager must exist before the bound properties that read
        /// from it, and _primaryActiveIdentifier must be bound before the final SetCurrency call,
        /// because SetCurrency reads PrimaryActiveIdentifier when it builds the currency resolver.
        /// </summary>
        public ICS_PriceChart(ICS_State state, DocumentInfo docInfo, IList<string> attrs, string label, PluginDispatcher dispatcher) : base(state, docInfo, attrs, label, dispatcher)
        {
            // The callback given to the manager asks the symbol service, when one is registered,
            // to export the chart's previous identifier state; when no service is available the
            // callback does nothing.
            IDManager = new PriceChartIdentifierManager(_state, state.ServiceProvider, () =>
            {
                // Retain old data (e.g., from Symbol Copy Paster) even if change is cancelled
                var service = _state.ServiceProvider.GetService<Services.ISymbolService>();
                if (service != null)
                {
                    service.ExportPreviousChartIdentifierState(this);
                }
            });
            // These four handlers make the manager the single source of identifier changes:
            // primary changes re-apply the state, active-identifier changes retarget the plots,
            // preview changes refresh drawings, and comparison changes add or remove comp series.
            IDManager.PrimaryIdentifiersChanged += OnPrimaryIdentifiersChanged;
            IDManager.PrimaryActiveIdentifiersChanged += OnPrimaryActiveIdentifiersChanged;
            IDManager.PreviewPrimaryIdentifiersStateChanged += OnPrimaryPreviewIdentifiersStateChanged;
            IDManager.ComparisonTickersChanged += OnCompTickersChanged;

            // The processor receives this chart and the shared state; it also serves as the
            // top-panel plugin and is told about benchmark and data-mode changes later on.
            PcmProcessor = new PcmPluginProcessor(dispatcher, this, state);

            _needsBenchmark = CreateProperty<bool>("NeedsBenchmark");
            _overrideNeedsBenchmark = CreateProperty<bool>("OverrideNeedsBenchmark");

            _dataMode = CreateProperty<DataMode>(DataModePropertyName);

            // The comparison state binds under its own property name, while the two primary
            // properties name the manager's property explicitly, so the chart-side and
            // manager-side names can differ.
            _comparisonIdentifiersState = BindProperty<IdentifiersState>(ComparisonIdentifiersStatePropertyName, IDManager);
            _primaryIdentifiersState = BindProperty<IdentifiersState>(PrimaryIdentifiersStatePropertyName, IDManager, PriceChartIdentifierManager.PrimaryIdentifiersStatePropertyName);
            _primaryActiveIdentifier = BindProperty<string>(PrimaryActiveIdentifierPropertyName, IDManager, PriceChartIdentifierManager.PrimaryActiveIdentifierPropertyName);

            // Starts as the first plot, or null when the chart has no plots yet; the handler
            // registered below keeps it in step afterwards.
            _pcmPlot = CreateProperty(PcmPlotPropertyName, Plots.FirstOrDefault());

            // True when at least one primary series reports currency support. It is recomputed
            // only when RecomputeSupportsCurrency is called, which happens after series-collection
            // updates and after the active identifier changes.
            _supportsCurrency = ComputeProperty(SupportsCurrencyPropertyName,
                () => GetAllPrimarySeries().Any(s => s.GetSupportsCurrency()));
            // Value changes drive the save, force-local and restore logic in
            // SupportsCurrencyOnValueChanged.
            _supportsCurrency.ValueChanged += SupportsCurrencyOnValueChanged;

            // Any change to the plot collection resets PcmPlot to the first plot, so removing
            // every plot sets it to null.
            _plots.CollectionChanged += (e, a) => PcmPlot = Plots.FirstOrDefault();


            // New charts start in local currency; SetCurrency may still decline the change if the
            // resolver reports that no change is needed.
            SetCurrency(new CurrencyInfo(CurrencyTools.CurrNameLocal));
        }

        /// <summary>
        /// Saves, forces or restores the chart currency as currency support flips. For true to
        /// false, the current currency is saved and the chart is then set to local currency. For
        /// false to true, the saved currency is re-applied if one was ever saved. The save step
        /// runs before the force step, so the currency in use before the switch to local is the one
        /// that gets kept.
        /// </summary>
        void SupportsCurrencyOnValueChanged(object sender, ValueChangedEventArgs<bool> valueChangedEventArgs)
        {
            if (valueChangedEventArgs.OldValue)    // save currency when children lose right to reset currency info
            {
                _previousCurrencyInfo = CurrencyResolver.GetCurrencyInfo();
            }
            if (!valueChangedEventArgs.NewValue)   // force to local currency if no children can have non-local currency
            {
                SetCurrency(CurrencyInfo.LocalCurrency);
            }
            if (valueChangedEventArgs.NewValue && _previousCurrencyInfo != null)    // restore currency when a child gains right to retain currency info
            {
                SetCurrency(_previousCurrencyInfo);
            }
        }

        /// <summary>
        /// Holds the currency that was in effect when support was last lost; it stays null until
        /// that first happens, and in that case nothing is restored.
        /// </summary>
        private CurrencyInfo _previousCurrencyInfo;

        #endregion

        /// <summary>
        /// The same processor object serves as the top-panel plugin, so enabling the panel and the
        /// PCM logic act on one instance.
        /// </summary>
        internal override ITopPanelPlugin TopPanelPlugin
        { get { return PcmProcessor; } }

        /// <summary>
        /// The current Pcm Plot.
        /// Only one can exist at a time.
        /// Exposed as a component to get a C1 dialog to use its observable collection
        /// </summary>
        public PcmPluginProcessor PcmProcessor { get; private set; }

        /// <summary>
        /// A price chart exposes no real x-axis; every read returns the shared no-op axis, and any
        /// assignment is ignored.
        /// </summary>
        public override IXAxis XAxis
        {
            get { return NoopAxis.Instance; }
            set { /*no-op */ }
        }

        /// <summary>
        /// With no default plot the handler returns before the base handler runs. The relative
        /// benchmark ID is set to the active identifier before the base handler, so base logic and
        /// the processor see the current primary ticker.
        /// </summary>
        protected override void OnTopPanelEnabledPropertyChanged(object sender, ValueChangedEventArgs<bool> args)
        {
            if (DefaultPlot == null)
            {
                return;
            }

            DefaultPlot.RelativeBenchmarks.RelativeID = PrimaryActiveIdentifier;
            base.OnTopPanelEnabledPropertyChanged(sender, args);

            if (args.NewValue)
            {
                PcmProcessor.EnablePcmPlugin();
            }
            else
            {
                PcmProcessor.DisablePcmPlugin();
            }
        }

        /// <summary>
        /// The top panel can open only when the base allows it, an active primary identifier
        /// exists, and the PCM plot holds at least one price series; for example, a PCM plot that
        /// contains only comp series fails this check.
        /// </summary>
        protected override bool ComputeCanOpenTopPanel()
        {
            return base.ComputeCanOpenTopPanel()
                   && !string.IsNullOrEmpty(PrimaryActiveIdentifier)
                   && PcmPlot != null
                   && PcmPlot.Series.Any(child => child is ICS_PriceSeries);
        }

        #region properties

        /// <summary>
        /// Only the plot-collection handler sets this value, so it always follows the first plot.
        /// </summary>
        public ICS_Plot PcmPlot
        {
            get { return _pcmPlot.Value; }
            private set { _pcmPlot.Value = value; }
        }

        /// <summary>
        /// Any frequency assignment marks benchmarks for refresh before the base setter runs, even
        /// if the new value equals the old one.
        /// </summary>
        public override FrequencySetting Frequency
        {
            get { return base.Frequency; }
            set
            {
                PcmProcessor.NeedBenchmarkUpdate = true;
                base.Frequency = value;
            }
        }

        /// <summary>
        /// Same rule as for Frequency: each start-date assignment marks the benchmarks as stale.
        /// </summary>
        public override ContextRelativeDate StartDate
        {
            get { return base.StartDate; }
            protected set
            {
                PcmProcessor.NeedBenchmarkUpdate = true;
                base.StartDate = value;
            }
        }

        /// <summary>
        /// Same rule as for Frequency: each end-date assignment marks the benchmarks as stale.
        /// </summary>
        public override ContextRelativeDate EndDate
        {
            get { return base.EndDate; }
            protected set
            {
                PcmProcessor.NeedBenchmarkUpdate = true;
                base.EndDate = value;
            }
        }

        public override ChartType GetChartType()
        {
            return ChartType.PRICE;
        }

        /// <summary>
        /// The manager receives the new home exchange before the base reacts, so identifier
        /// resolution uses the new exchange.
        /// </summary>
        protected override void OnHomeExchangeChanged()
        {
            IDManager.UpdateHomeExchange(HomeExchange);
            base.OnHomeExchangeChanged();
        }

        public override IChartStateSnapshot GetChartStateSnapshot()
        {
            return new PriceChartStateSnapshot(this);
        }

        /// <summary>
        /// Refreshes custom-ticker index values after a period change. Only plots indexed to a
        /// custom ticker queue requests, all requests run in one fetch, and each such plot then
        /// reads its own result. This is skipped on an unbuilt chart, but the benchmark flag and
        /// the scoped variables are updated in every case.
        /// </summary>
        public override void HandlePeriodChange()
        {
            var group = new DataRequestGroup();
            if (IsChartBuilt())
            {
                foreach (var plot in Plots)
                {
                    if (plot.IsPlotUsingCustomTickerIndex())
                    {
                        plot.RequestIndexValue(group);
                    }
                }

                _state.DataFetcher.Execute(group);

                foreach (var plot in Plots)
                {
                    if (plot.IsPlotUsingCustomTickerIndex())
                    {
                        plot.ProcessIndexValue(group);
                    }
                }

                // false means no chart refresh event is raised here.
                IndexedParamsUpdate(false);
            }

            PcmProcessor.NeedBenchmarkUpdate = true;

            UpdatePlotOptionVariables();
        }

        /// <summary>
        /// Builds the data needed to link the chart to Excel. Both variables are set to "TRUE" only
        /// for the duration of the using block, so the generated template reflects
        /// compare-to-tickers and benchmark settings.
        /// </summary>
        public override ExcelConnectData GetExcelConnectData()
        {
            var tempVars = new Dictionary<string, string>();                // Sets T=RELATIVE & R=PerfectMatch
            tempVars.Add("varCOMPARE_TO_TICKERS", "TRUE");
            tempVars.Add("varBENCHMARK_TICKER", "TRUE");
            using (new TemporaryStateSetter(tempVars, _state))
            {
                string plotOptsString = GetTemplate(false, ChartingFeatureCollection.Empty);

                string template_str = string.Empty;                         // Currently blank

                StringBuilder sb = new StringBuilder();                     // Sets R= <CompanyName> 
                // Each benchmark becomes "ID=resolved+resolved+|". For example, DynamicID B with
                // resolved IDs X and Y gives "B=X+Y+|"; each resolved ID keeps a trailing plus
                // sign.
                foreach (var info in IDManager.GetComparisonBenchmarks())
                {
                    sb.Append(info.DynamicID + "=");
                    foreach (var id in info.ResolvedIDs)
                    {
                        sb.Append(id + "+");
                    }
                    sb.Append("|");
                }
                var gsString = sb.ToString();

                // Writes a "BOF;ICS;1.0" header, then one line per comparison series in the form
                // "CSN;primaryName;compName;compTicker;", then "EOF". Series without comps, and
                // null entries, add no lines.
                var seriesSb = new StringBuilder();         // Sets RS and RC
                seriesSb.AppendLine("BOF;ICS;1.0");
                foreach (var series in GetAllSeries())
                {
                    if (series != null && series.GetComps().Count > 0)
                    {
                        foreach (var compSeries in series.GetComps())
                        {
                            // AppendFormat places the newline after a final semicolon, so each CSN
                            // line ends with ";" followed by the newline.
                            seriesSb.AppendFormat("CSN;{0};{1};{2};{3}", series.Name, compSeries.Name, compSeries.Ticker, Environment.NewLine);
                        }
                    }
                }
                seriesSb.AppendLine("EOF");

                var serialized_comp_series_names_and_idents = seriesSb.ToString();

                return new ExcelConnectData(plotOptsString, gsString, template_str, serialized_comp_series_names_and_idents);
            }
        }
        #endregion

        #region Initialization and Templates

        /// <summary>
        /// Called only just after chart creation for a new chart.
        /// </summary>
        public override void InitializeNewChart()
        {
            // add editable plot
            AddNewPlot("ICS Plot", true);

            // build chart
            BuildChart();

            // Turn off drawing for new charts
            GetDrawingToolsManager().DeactivateDrawingTool(DrawingTools.AnnotationSelector);

            // turn off zoom for new charts
            SetZoomEnabled(false);

            // Use the symbol service to set the primary ID state of the chart
            var symbolService = _state.ServiceProvider.GetService<Services.ISymbolService>();
            // The symbol service is optional; when it is absent the new chart keeps whatever
            // primary identifiers it already has.
            if (symbolService != null)
            {
                // false means travelling identifiers are not set from this import.
                SetPrimaryIdentifiersState(symbolService.GetImportIdentfiers(ChartType.PRICE), false);
            }

            // New charts always end in the "Historical" chart-type behavior, after the build and
            // the identifier import.
            ChangeChartTypeBehavior("Historical");
        }

        /// <summary>
        /// An unknown series name is ignored without error.
        /// </summary>
        public void SetSeriesCurrency(string seriesName, CurrencyInfo currency)
        {
            var series = GetSeries(seriesName);
            if (series != null)
            {
                series.SetCurrency(currency);
            }
        }

        /// <summary>
        /// The base update runs first, so currency support is recomputed against the new series
        /// set.
        /// </summary>
        protected override void OnSeriesCollectionUpdated()
        {
            base.OnSeriesCollectionUpdated();
            RecomputeSupportsCurrency();
        }

        public bool SupportsCurrency { get { return _supportsCurrency.Value; } }

        internal void RecomputeSupportsCurrency()
        {
            // Needed because the computed property does not track series changes by itself;
            // callers that change series tickers or plots must trigger it.
            _supportsCurrency.Recompute();
        }

        /// <summary>
        /// Loads a template into the chart. The sequence is: add the template data, upgrade legacy
        /// content, refresh comps, build, add annotations, then apply styling, gaps and events. An
        /// empty or null XML string returns false before any chart state changes.
        /// </summary>
        public override bool LoadTemplate(string xml_in, IChartStateSnapshot state, ChartingFeatureCollection chartingFeatureCollection, bool isPrototypeTemplate = false)
        {
            Contract.Requires(chartingFeatureCollection != null);
            if (string.IsNullOrEmpty(xml_in)) return false;

            var templatizer = new PriceChartTemplatizer(_state, this, xml_in, chartingFeatureCollection, isPrototypeTemplate);
            // Name counters reset before the templatizer adds series and plots, so their names are
            // numbered from the start again.
            _state.ResetSeriesAndPlotNameCounters();
            templatizer.AddTemplateDataToChart();

            // Upgrading runs after the template data is added, because it inspects the loaded
            // series, plots and variables, and before BuildChart, so the chart is built from the
            // upgraded settings.
            UpgradeLegacyTemplate(templatizer);

            // set some crucial flags
            UpdateCompSeriesAndIdentifiers();

            // build plots chart (may have none)
            BuildChart(false);

            //add user drawings
            templatizer.AddUserAnnotationToChart();

            // turn zoom off for templates
            SetZoomEnabled(false, false);

            // make sure plot style is properly handled
            _state.GetStyleset().DoCrosshairStyling();
            _state.GetStyleset().UpdateCrosshairsTooltip();

            // turn gaps off/on
            bool gapsEnabled = true;
            // If SHOW_GAP is absent, TryGetBool leaves the default of true in place and gaps
            // remain enabled.
            _state.StateImpl.TryGetBool("SHOW_GAP", ref gapsEnabled);
            ChangePlotGaps(gapsEnabled, false);

            // Raising the collection update also recomputes currency support through
            // OnSeriesCollectionUpdated before the top-panel check runs.
            RaiseSeriesCollectionUpdated();
            SetCanOpenTopPanel();

            _state.GetIcsChart().RaiseChartEvent(new RefreshALVATECChart());

            return true;
        }

        /// <summary>
        /// Applies version-gated upgrades in order: below 4.1, compare-to-tickers properties are
        /// replaced; below 4.5, legacy data-mode, index and relative settings are mapped onto plots
        /// and chart frequency; below 4.6, bad text-box series are culled. A 4.3 template gets only
        /// the last two steps, a 4.5 template only the third, and a 3.9 template all three.
        /// </summary>
        private void UpgradeLegacyTemplate(PriceChartTemplatizer templatizer)
        {
            // DO NOT LOAD LEGACY VERSIONS OF CHART - END USER CANNOT UPGRADE SO THEY CANNOT SAVE AGAIN
            Globals.VersionInfo vInfo = templatizer.GetVersionInfo();
            // Invalid versions throw here, before any upgrade step changes the chart.
            ThrowOnInvalidVersions(vInfo);

            if (vInfo.Major < 4 || (vInfo.Major == 4 && vInfo.Minor < 1))
            {
                if (_state.GetVariable("varCOMPARE_TO_TICKERS") == "TRUE")      // in compare to tickers mode, need to replace the Active properties
                {
                    ReplaceV1CompSeriesPropertiesWithV2();
                }
            }

            // handle issue where indexing no longer happens across exchange intra-day charts, set dynamically instead
            if (vInfo.Major < 4 || (vInfo.Major == 4 && vInfo.Minor < 5))
            {
                // Both legacy values are read up front, even though they are used only when a
                // default plot exists.
                bool legacyCompareToTicker = templatizer.GetLegacyCompareToTicker();
                var legacyDataMode = templatizer.GetLegacyDataMode();
                
                if (DefaultPlot != null)
                {
                    PlotDataModeOptions dataModeOptions;
                    bool setIndexValAsMax = false;
                    // setIndexValAsMax becomes true only in legacy compare-to-ticker mode, and
                    // only when some primary series on the default plot is both comparable and
                    // indexable; otherwise indexed and absolute legacy modes map to Index and
                    // Absolute.
                    if (legacyCompareToTicker)
                    {
                        // check for primary series
                        foreach (var series in DefaultPlot.GetPrimarySeriesList())
                        {
                            if (series.IsComparable && series.IsIndexable)
                            {
                                setIndexValAsMax = true;
                                break;
                            }
                        }
                    }
                    // The legacy mode is mapped to plot options. Indexed gives IndexOnCompMode or
                    // Index. Absolute gives IndexOnCompMode or AbsOnCompMode. Relative gives
                    // Relative, and any other value gives AbsOnCompMode.
                    switch (legacyDataMode)
                    {
                        case DataMode.IND_MODE:
                            dataModeOptions = setIndexValAsMax ? PlotDataModeOptions.IndexComps : PlotDataModeOptions.Index;
                            break;
                        case DataMode.ABS_MODE:
                            dataModeOptions = setIndexValAsMax ? PlotDataModeOptions.IndexComps : PlotDataModeOptions.Absolute;
                            break;
                        case DataMode.REL_MODE:
                            dataModeOptions = PlotDataModeOptions.Relative;
                            break;
                        default:
                            dataModeOptions = PlotDataModeOptions.Absolute;
                            break;
                    }
                    // Value is the fallback, so a missing or unrecognized radio value indexes to a
                    // plain value.
                    var indexValueType = IndexValueType.Value;
                    switch (_state.GetVariable("varINDEX_VALUE_RADIO"))
                    {
                        case "PRIMARY_ID":
                            indexValueType = IndexValueType.PrimaryIdentifier;
                            break;
                        case "PRICE":
                            indexValueType = IndexValueType.CustomIdentifier;
                            break;
                        case "varINDEX_VALUE":
                            indexValueType = IndexValueType.Value;
                            break;
                    }
                    double indexValue;
                    // An empty or non-numeric templatizer index value falls back to
                    // IndexInfo.DefaultIndexValue().
                    if (!double.TryParse(templatizer.IndexValue, out indexValue))
                    {
                        indexValue = IndexInfo.DefaultIndexValue();
                    }
                    IndexInfo indexInfo;
                    var dateMode = _state.GetVariable("varINDEX_DATE_RADIO");
                    // Indexing at "START", or an unset radio, uses an Absolute context date built
                    // without an explicit date; any other radio value uses the template's stored
                    // index date.
                    if (dateMode == "START" || string.IsNullOrEmpty(dateMode))
                    {
                        indexInfo = IndexInfo.CreateIndexInfo(indexValueType, indexValue,
                            new ContextRelativeDate(ContextRelativeDateEnum.Absolute),
                            templatizer.IndexTicker
                            );
                    }
                    else
                    {
                        indexInfo = IndexInfo.CreateIndexInfo(indexValueType, indexValue,
                            new ContextRelativeDate(templatizer.IndexDate),
                            templatizer.IndexTicker
                            );
                    }
                    // The template's single relative benchmark is applied to the default plot and
                    // then read back, and a null result becomes an empty string for the relative
                    // calculation.
                    var relativeBenchmarkStr = new List<BenchmarkIdentifierInfo> { templatizer.RelativeBenchmark };
                    DefaultPlot.SetBenchmarks(relativeBenchmarkStr);
                    var idString = DefaultPlot.RelativeBenchmark ?? string.Empty;

                    RelativeInfo relInfo;
                    // "NORMAL", a missing radio and any unknown value all use index-based relative
                    // calculation; only "DIVIDE" and "SUBTRACT" select the other calculations.
                    switch (_state.GetVariable("varREL_CALC_RADIO"))
                    {
                        case "NORMAL":
                            relInfo = RelativeInfo.UseIndex(idString);
                            break;
                        case "DIVIDE":
                            relInfo = RelativeInfo.DivideByBenchmark(idString);
                            break;
                        case "SUBTRACT":
                            relInfo = RelativeInfo.SubtractBenchmark(idString);
                            break;
                        default:
                            relInfo = RelativeInfo.UseIndex(idString);
                            break;
                    }
                    var dataModeInfo = PlotDataModeInfo.CreatePlotDataInfo(dataModeOptions, indexInfo, relInfo);
                    DefaultPlot.SetDataMode(dataModeInfo, false);
                    // Only the default plot receives the legacy data mode; every other plot is set
                    // to Absolute but shares the same index and relative settings.
                    foreach (var plot in Plots)
                    {
                        if (plot != DefaultPlot)
                        {
                            plot.SetDataMode(PlotDataModeInfo.CreatePlotDataInfo(PlotDataModeOptions.Absolute, indexInfo, relInfo), false);
                        }
                    }
                }
                // The frequency upgrade runs for every template below 4.5, even when there is no
                // default plot.
                UpgradeChartToHaveChartFrequency();
            }

            // Beyond charting can show invalid (and unsaveable) states
            // We need to remove text boxes that are treated as tickers
            if (vInfo.Major < 4 || (vInfo.Major == 4 && vInfo.Minor < 6))
            {
                // Each name returned by the templatizer removes all series objects carrying that
                // name.
                foreach (var thisSeries in templatizer.CullBadSeriesTextBoxData())
                {
                    _seriesObjects.RemoveWhere(x => x.Name == thisSeries);
                }
            }
        }
        /// <summary>
        /// The global relative-pass flag is cleared and the chart is switched to absolute mode
        /// before the base clear. SetDataMode still fetches index values for the current plots at
        /// this point.
        /// </summary>
        public override void ClearChart()
        {
            _state.SetGlobalVariable("varREL_PASS_ID", "FALSE");
            SetDataMode(DataMode.ABS_MODE);
            base.ClearChart();
        }

        // returns the XML of the generated chart.
        // this code will execute code in FDSChart to alter the state of the calling FDSChart.
        private string GetPreppedXML(bool wantValidAG)
        {
            string xmlout = string.Empty;

            // The untouched native XML is captured first so the chart can be restored afterwards;
            // if it is empty, the method returns without modifying the chart.
            string NativeFDSChartData = _state.GetChart().ObjectAction<string>(String.Empty, ActionFlags.ACTION_NO_FLAGS, "GetXMLString", String.Empty);

            if (string.IsNullOrEmpty(NativeFDSChartData)) return string.Empty;

            // Both branches remove annotations before capturing XML and then re-request and
            // process annotation data. Only the second branch also removes comparison series,
            // serializes in serialization mode, and corrects the XML.
            if (wantValidAG)
            {
                RemoveAllAnnotations(false, false);

                xmlout = _state.GetChart().ObjectAction<string>(String.Empty, ActionFlags.ACTION_NO_FLAGS, "GetXMLString", String.Empty);
                if (string.IsNullOrEmpty(xmlout)) return string.Empty;

                var group = new DataRequestGroup();
                RequestAnnotationUpdate(group, false);
                _state.DataFetcher.Execute(group);
                ProcessAnnotationUpdate(group);
            }
            else
            {
                RemoveAllAnnotations(false, false);
                RemoveCompsFromAlvatecChart();      // we will re-add the derived comparison series correctly (as additional plot series per plot) on future commands
                // The handle enters serialization mode when constructed and exits it when
                // disposed, so the plots leave serialization mode even on the early return inside
                // this block.
                using (new SerializationModeDisposableHandle(this))
                {
                    xmlout = _state.GetChart().ObjectAction<string>(String.Empty, ActionFlags.ACTION_NO_FLAGS, "GetXMLString", String.Empty);
                    if (string.IsNullOrEmpty(xmlout)) return string.Empty;

                    xmlout = CorrectAlvatecChartXmlWithMissingAlvatecChartSeriesChildren(xmlout);
                }

                var group = new DataRequestGroup();
                RequestAnnotationUpdate(group, false);
                _state.DataFetcher.Execute(group);
                ProcessAnnotationUpdate(group);
            }

            // restore chart to correct state
            if (!UpdateWhenAlvatecChartXmlRequiresCorrectionDueToMissingAlvatecChartSeriesChildren(NativeFDSChartData))
            {
                _state.GetChart().ObjectAction(String.Empty, ActionFlags.ACTION_NO_FLAGS, "SetXMLString", NativeFDSChartData);
                _state.ServiceProvider.GetServiceOrThrow<ISliderStable>().RefreshAllSliders();
                _state.GetChart().Refresh();
                RaiseReplaceAllDataPoints();
            }
            return xmlout;
        }

        // creates the template string as well as append comparision comp info at the end
        /// <returns>A boolean indicating whether or not the template could be written successfully.</returns>
        protected override string GetTemplateImpl(bool wantValidAG, ChartingFeatureCollection chartingFeatureCollection)
        {
            // Get XML from fdscharting os pu chart with comparison data removed
            // if we are storing the string we want the annotations to be correct
            string xml = GetPreppedXML(wantValidAG);

            // A null result tells the caller that no template could be produced from the chart's
            // XML.
            if (string.IsNullOrEmpty(xml))
            {
                return null;
            }

            var pt = new PriceChartTemplatizer(_state, this, xml, chartingFeatureCollection, false);
            var templateOut = pt.GetTemplateXml(wantValidAG);

            // Comparison series removed during XML preparation are re-added only after the
            // templatizer has produced its output, so they never appear in the saved template.
            AddCompsToChart();

            // return the xml
            return templateOut;
        }

        /// <summary>
        /// Deletes the first selected chart object. Its name is the text after the last colon:
        /// "p1:s2" gives "s2", while "p1:" or an ID without a colon gives an empty name, which
        /// matches nothing. Series are checked before plots. The method returns false when the
        /// object is not found or not removable.
        /// </summary>
        public override bool HandleDeleteKey()
        {
            // ICS can't handle deleting multiple items together, instead
            // we'll order them here based on object order in the charts object array
            var selectedObj = _state.GetChart().ObjectAction<string[]>(String.Empty, ActionFlags.ACTION_NO_FLAGS, "GetSelectedObjectList", String.Empty);
            // An empty selection yields an empty ID and therefore an empty name.
            string objectId = selectedObj.ToList().FirstOrDefault() ?? string.Empty;

            // Deleting zoom plot is a special case    
            var lastColon = objectId.LastIndexOf(':');
            string objectName = string.Empty;
            if (lastColon != -1)
            {
                objectName = (lastColon != objectId.Length - 1)
                    ? objectId.Substring(lastColon + 1)
                    : string.Empty;
            }
            ICS_Series series = GetSeries(objectName);
            if (series != null)
            {
                if (!series.ChartTypeBehavior.CanBeRemoved || !series.Removable)
                {
                    return false;
                }
                // Comp series are removed through the identifier state rather than directly, so
                // the comparison identifiers stay consistent with the series.
                if (series is ICS_CompSeries)   // COMP REMOVE
                {
                    RemoveCompSeries(series.Name);
                    return true;
                }

                // SERIES REMOVE
                GetDrawingToolsManager().RemoveDrawingTool(series.Name);

                RemoveSeries(series.Name, true, false);
                return true;
            }
            ICS_Plot plot;
            if (TryGetPlot(objectName, out plot) && plot.ChartTypeBehavior.CanBeRemoved)
            {
                // The zoom plot is disabled rather than deleted.
                if (plot == ZoomPlot) // ZOOM PLOT REMOVE
                {
                    DisableZoomPlot();
                }
                else // PLOT REMOVE
                {
                    DeletePlot(plot.Name);
                }
                return true;
            }
            return false;
        }
        #endregion

        /// <summary>
        /// Retrieves the list of strings that are the evaluated dates in yyyyMMdd format from the actual
        /// relative dates passed.
        /// </summary>
        /// <param name="relDates">The relative dates to translate into absolute dates.</param>
        /// <returns>A list of date strings, each in yyyyMMdd format.</returns>
        public IList<string> AbsoluteDatesFromRelative(IEnumerable<string> relDates)
        {
            // Builds one request per input in the form "DATE_YYYYMMDD(r, r);", runs them all in
            // one fetch, and returns results in input order. A missing or non-string result
            // becomes an empty string, and an empty input still runs the fetch and returns an
            // empty list.
            var fqlGroup = new DataRequestGroup();
            var fqlList = new Collection<FqlRequest>();

            foreach (var r in relDates)
            {
                var fqlReq = new FqlRequest(string.Empty, string.Format("DATE_YYYYMMDD({0}, {1});", r, r));
                fqlList.Add(fqlReq);
                fqlGroup.AddRequest(fqlReq);
            }

            _state.DataFetcher.Execute(fqlGroup);

            return fqlList.Select(req => fqlGroup.GetResult(req).FirstOrDefault() as string ?? string.Empty).ToList();
        }

        /// <summary>
        /// chartName -> plotName -> seriesName
        /// returns the series name of the primary series
        /// </summary>
        public string GetPrimarySeries()
        {
            // Returns the first price series, in SeriesObjects order, whose ticker equals the
            // active primary identifier and whose parent is not the zoom plot; returns null when
            // none matches.
            foreach (var s in SeriesObjects)
            {
                var series = s as ICS_PriceSeries;
                if (series != null && series.GetTicker() == PrimaryActiveIdentifier
                    && !(series.Parent is Model.HorizontalZoom.ZoomPlot))
                {
                    return series.Name;
                }
            }
            return null;
        }

        #region series removal/addition

        private void UpdateCompSeriesAndIdentifiers()
        {
            UpdateCompSeries();
        }

        /// <summary>
        /// The first plot acts as the default plot; this is null when the chart has no plots.
        /// </summary>
        public ICS_Plot DefaultPlot
        {
            get { return Plots.FirstOrDefault(); }
        }
        #endregion

        # region Data Mode/Plot Modes
        /// <summary>
        /// Refreshes index values for every plot before the mode is stored, then recomputes the
        /// benchmark requirement, queues drawing updates and applies the mode to all plots. An
        /// unrecognized mode is still stored, but only logs a warning. The processor is notified
        /// only when the stored mode actually changed.
        /// </summary>
        public void SetDataMode(DataMode mode, bool bypassRevertToLineForRelative = false, bool forTemplate = false)
        {
            // cache previous to test if data mode changed
            DataMode oldDataMode = _dataMode.Value;

            // update stored price chart stored index info
            var group = new DataRequestGroup();
            foreach (var plot in Plots)
            {
                plot.RequestIndexValue(group);
            }
            _state.DataFetcher.Execute(group);

            foreach (var plot in Plots)
            {
                plot.ProcessIndexValue(group);
            }


            // Storing the mode before RefreshNeedsBenchmark matters, because that method reads
            // DataMode.
            _dataMode.Value = mode;

            RefreshNeedsBenchmark();

            QueueUpdateDrawings();

            if (mode == DataMode.IND_MODE)
            {
                // forTemplate reaches only the indexed path; the absolute path always passes
                // false, and the relative path passes only the bypass flag.
                MakeAllIndexed(forTemplate);
            }
            else if (mode == DataMode.REL_MODE)
            {
                MakeAllRelative(bypassRevertToLineForRelative);
            }
            else if (mode == DataMode.ABS_MODE)
            {
                MakeAllAbsolute(false);
            }
            else
            {
                Log.Warn(string.Format("Tried to set price chart {0} to invalid data mode: {1}", Name, mode.ToString()));
            }

            UpdatePlotOptionVariables();
            // DataMode reads the value just stored, so this compares the new mode with the mode
            // cached before the change.
            if (DataMode != oldDataMode)
            {
                PcmProcessor.NeedBenchmarkUpdate = true;
                PcmProcessor.HandleDataModeChange();
            }
        }

        public override bool SuportsSeriesLevelTransformations()
        {
            return true;
        }
        #endregion

        #region Plot handling

        /// <summary>
        /// Each plot add, delete, clear or insert override follows the base call with
        /// UpdatePlotOptionVariables, so the P-prefixed scoped variables always match the current
        /// plot list and numbering.
        /// </summary>
        internal override ICS_Plot AddNewPlot(string plotType, bool forceRefresh)
        {
            var retVal = base.AddNewPlot(plotType, forceRefresh);
            UpdatePlotOptionVariables();
            return retVal;
        }

        internal override void AddPlot(ICS_Plot plot)
        {
            base.AddPlot(plot);
            UpdatePlotOptionVariables();
        }

        /// <summary>
        /// Deleting the first plot makes another plot the default, and that plot is then synced
        /// with the old default's data settings.
        /// </summary>
        internal override void DeletePlot(string plotName)
        {
            var oldDefaultPlot = DefaultPlot;
            base.DeletePlot(plotName);

            // This is a reference comparison, so it detects that a different plot object now comes
            // first.
            if (oldDefaultPlot != DefaultPlot)
            {
                UpdateDefaultPlot(oldDefaultPlot);
            }

            UpdatePlotOptionVariables();
        }

        internal override void ObliterateAllPlots()
        {
            base.ObliterateAllPlots();
            UpdatePlotOptionVariables();
        }

        internal override void InsertAfterPlot(string plotName)
        {
            base.InsertAfterPlot(plotName);
            UpdatePlotOptionVariables();
        }

        public override bool SupportsZoomPlot()
        {
            return true;
        }

        #endregion

        #region scoped variables

        /// <summary>
        /// If the new default plot is Absolute, it takes the old default's data mode and nothing
        /// else changes. Otherwise every Absolute plot takes that mode instead. For example,
        /// deleting an Indexed first plot from [Indexed, Absolute, Relative] leaves the Absolute
        /// plot as default, and it becomes Indexed.
        /// </summary>
        private void UpdateDefaultPlot(ICS_Plot oldDefaultPlot)
        {
            // Make it so that the new default plot is synchronized with the data settings of the chart
            if (DefaultPlot.DataModeInfo.DataModeSelection == PlotDataModeOptions.Absolute)
            {
                DefaultPlot.SetDataMode(oldDefaultPlot.DataModeInfo, false);
                return;
            }
            foreach (var plot in Plots)
            {
                if (plot.DataModeInfo.DataModeSelection == PlotDataModeOptions.Absolute)
                {
                    plot.SetDataMode(oldDefaultPlot.DataModeInfo, false);
                }
            }
        }

        /// <summary>
        /// Publishes every plot's scoped variables under a "P{number}_" prefix; for example, key K
        /// of plot number 2 becomes "P2_K". The default plot's variables are also set globally
        /// without a prefix. The whole prefixed set is written in one call, and a later plot with
        /// the same number overwrites earlier keys.
        /// </summary>
        public void UpdatePlotOptionVariables()
        {
            var allVars = new Dictionary<string, string>();
            foreach (var plot in Plots)
            {
                var pretext = string.Format("P{0}_", plot.PlotNumber.ToString());
                foreach (var item in plot.GetScopedVaribles())
                {
                    if (plot == DefaultPlot)
                    {
                        _state.SetGlobalVariable(item.Key, item.Value);
                    }
                    allVars[string.Format("{0}{1}", pretext, item.Key)] = item.Value;
                }
            }
            _state.SetObjectScopedVaribles(allVars);
        }

        /// <summary>
        /// Variables are republished after each plot's index parameters update, so the whole set is
        /// rebuilt once per plot. The chart refresh event is raised only when forceRefresh is true.
        /// </summary>
        private void IndexedParamsUpdate(bool forceRefresh)
        {
            foreach (var plot in Plots)
            {
                if (plot != null)
                {
                    plot.UpdateIndexParams();

                    UpdatePlotOptionVariables();
                }
            }
            if (forceRefresh)
            {
                _state.GetIcsChart().RaiseChartEvent(new RefreshALVATECChart());
            }
        }

        #endregion

        #region comparison series
        /// <summary>
        /// Removes the specified SL comparison series on all plots.
        /// </summary>
        public void RemoveCompSeries(string seriesName)
        {
            // A name that is unknown, or that belongs to a non-comp series, only logs a warning.
            var series = GetSeries(seriesName) as ICS_CompSeries;
            if (series == null)
            {
                Log.Warn(string.Format("Failed to remove comp series named: {0} from chart {1}", seriesName, Name));
                return;
            }
            var ticker = series.GetTicker();
            if (!string.IsNullOrEmpty(ticker))
            {
                // The new state drops the ticker from both the identifier list and the active
                // list. The manager then applies it with TickerDeletion, and the comp series are
                // removed through that path rather than directly here. An empty ticker skips this
                // step, and only the tooltip update runs.
                var newState = new IdentifiersState(ComparisonIdentifiersState.Identifiers.Where(x => x != ticker), ComparisonIdentifiersState.ActiveIdentifiers.Where(x => x != ticker));
                IDManager.UpdateComparisonBenchmarksFromState(newState, TickersChangedRemovalType.TickerDeletion);
            }
            _state.GetStyleset().UpdateCrosshairsTooltip();
        }

        /// <summary>
        /// A plot name that is not found returns silently without removing anything. After removal,
        /// a plot whose effective mode is IndexComps re-applies its absolute handling for that
        /// mode, since the series it was indexed to may be gone.
        /// </summary>
        internal override void RemoveSeries(string seriesName, string plotName, bool forceRefresh, bool removeAnnotations, bool doSeriesRenumbering)
        {
            ICS_Plot plot;
            if (!TryGetPlot(plotName, out plot)) return;

            base.RemoveSeries(seriesName, plotName, forceRefresh, removeAnnotations, doSeriesRenumbering);

            // Reset indexation
            if (plot.EffectiveDataModeInfo.DataModeSelection == PlotDataModeOptions.IndexComps)
            {
                plot.ApplyAbsoluteModeForIndexOnCompMode();
            }
        }

        /// <summary>
        /// Only queues fetch requests; the caller must execute fqlRequests and then call
        /// ProcessAddSLSeries. The new series is tied to the active primary identifier, and when
        /// needsTicker is true its comps' requests are queued into the same group before the
        /// series' own requests.
        /// </summary>
        public override ICS_Series RequestAddSLSeries(string plotName, string FqlCode, FrequencySetting freq, string label, bool needsTicker,
            DataRequestGroup fqlRequests, bool supportsFiscal, CurrencyInfo currency, IXAxis xAxis,
            EndOfLineLabelsType endOfLineLabels = EndOfLineLabelsType.None)
        {
            var newSeries = base.RequestAddSLSeriesHelper(plotName, FqlCode, freq, label, needsTicker, supportsFiscal, currency, xAxis, endOfLineLabels);
            newSeries.SetTicker(PrimaryActiveIdentifier);
            if (needsTicker)
            {
                newSeries.SetCompare(true);
                newSeries.CompsManager.RequestUpdate(true, fqlRequests);
            }
            newSeries.RequestUpdate(true, fqlRequests);
            return newSeries;
        }

        /// <summary>
        /// The base processes the series first, and comp results are processed only for comparable
        /// series, which matches the comps requested in RequestAddSLSeries.
        /// </summary>
        public override void ProcessAddSLSeries(ICS_Series newSeries, DataRequestGroup fqlRequests, bool queueSeriesProperty)
        {
            base.ProcessAddSLSeries(newSeries, fqlRequests, queueSeriesProperty);
            if (newSeries.IsComparable)
            {
                newSeries.CompsManager.ProcessUpdate(true, fqlRequests);
            }
        }

        /// <summary>
        /// For a comp series this returns its primary series' name, for any other series its own
        /// name, and for an unknown name an empty string. This differs from the parameterless
        /// overload, which returns null when nothing matches.
        /// </summary>
        public string GetPrimarySeries(string seriesName)
        {
            var series = GetSeries(seriesName);
            var comp = series as ICS_CompSeries;
            return comp == null
                ? (series == null ? string.Empty : series.Name)
                : comp.GetPrimarySeries().Name;
        }

        /// <summary>
        /// Returns a new list on each call; an unknown name gives an empty list rather than null.
        /// </summary>
        public ICollection<string> GetCompareSeries(string primarySeries)
        {
            var compSeries = GetSeries(primarySeries);
            return compSeries == null
                ? new List<string>()
                : new List<string>(compSeries.GetComps().Select(cs => cs.Name));
        }
        #endregion

        #region fdscharting calls

        /// <summary>
        /// Axes are cleared before each plot enters serialization mode; ExitSerializationMode must
        /// follow, and SerializationModeDisposableHandle enforces that pairing.
        /// </summary>
        private void EnterSerializationMode()
        {
            // This allows us to serialize the plot correctly when converting to normal mode
            // Clear axis on all plots
            ClearAllAxes();

            foreach (var plot in Plots)
            {
                plot.EnterSerializationMode();
            }

            _state.GetStyleset().UpdateCrosshairsTooltip();
        }

        /// <summary>
        /// Each plot receives the chart's current DataMode, so it can rebuild its axes for that
        /// mode after serialization.
        /// </summary>
        private void ExitSerializationMode()
        {
            // On converting back to relative mode we need to re-create our axes
            // Clear axis on all plots
            ClearAllAxes();

            foreach (var plot in Plots)
            {
                plot.ExitSerializationMode(DataMode);
            }

            _state.GetStyleset().UpdateCrosshairsTooltip();
        }

        /// <summary>
        /// All three Make methods clear every axis first, then convert each plot, then refresh the
        /// crosshair tooltip.
        /// </summary>
        private void MakeAllAbsolute(bool forTemplate)
        {
            // Clear axis on all plots
            ClearAllAxes();

            foreach (var plot in Plots)
            {
                plot.MakeAbsolute(forTemplate);
            }

            _state.GetStyleset().UpdateCrosshairsTooltip();
        }

        private void MakeAllIndexed(bool forTemplate = false)
        {
            // Clear axis on all plots
            ClearAllAxes();

            // The plot count is read once when the loop starts.
            for (int i = Plots.Count, p = 0; p < i; p++)
            {
                Plots[p].MakeIndexed(forTemplate);
            }
            _state.GetStyleset().UpdateCrosshairsTooltip();
        }

        private void MakeAllRelative(bool bypassRevertToLineForRelative = false, bool forTemplate = false)
        {
            // Clear axis on all plots
            ClearAllAxes();

            for (int i = Plots.Count, p = 0; p < i; p++)
            {
                Plots[p].MakeRelative(bypassRevertToLineForRelative, forTemplate);
            }
            _state.GetStyleset().UpdateCrosshairsTooltip();
        }
        #endregion

        #region OP updates
        /// <summary>
        /// The base preparation runs first; the new series then adopts its parent plot's data mode
        /// before its data is requested.
        /// </summary>
        protected override void UpdateSeriesBeforeRequestForFetch(ICS_Series newSeries, ICS_Plot parentPlot)
        {
            base.UpdateSeriesBeforeRequestForFetch(newSeries, parentPlot);
            UpdateDataModeForNewSeries(newSeries, parentPlot);
        }

        /// <summary>
        /// Uses the parent plot's effective mode rather than the chart's DataMode. A series is
        /// indexed or made relative only if its own flag asks for it, and hiding is applied only in
        /// indexed or relative mode.
        /// </summary>
        private void UpdateDataModeForNewSeries(ICS_Series newSeries, ICS_Plot parentPlot)
        {
            var chartDataMode = parentPlot.EffectiveDataMode;
            // MODE
            if (chartDataMode == DataMode.IND_MODE && newSeries.GetIndex())
            {
                newSeries.Index(parentPlot.Name, false);
            }
            else if (chartDataMode == DataMode.REL_MODE && newSeries.GetRelative())
            {
                newSeries.Relative(parentPlot.Name, false, false);
            }

            if (chartDataMode == DataMode.IND_MODE || chartDataMode == DataMode.REL_MODE)
            {
                if (newSeries.GetHide())
                {
                    newSeries.Hide();
                }
            }
        }
        #endregion

        #region Currency

        /// <summary>
        /// Only apply -currency- if the charts plot allows the setting.  Otherwise it will be rejected
        /// </summary>
        public override void SetCurrency(CurrencyInfo currencyCode)
        {
            // Leaves the resolver unchanged when the resolver check reports no change is needed;
            // otherwise a new resolver is built. It captures the active identifier at this moment,
            // and GetServiceOrThrow throws if no ticker metadata cache is registered.
            if (!Model.CurrencyResolver.ShouldCurrencyBeChanged(CurrencyResolver, currencyCode)) return;

            CurrencyResolver = new ChartCurrencyResolver(currencyCode, _state.BritishCurrencySetting, PrimaryActiveIdentifier,
                _state.ServiceProvider.GetServiceOrThrow<TickerMetadataCache>()
                );
        }
        #endregion

        #region new series code

        /// <summary>
        /// Reads the value bound from the manager. The setter forwards only a differing value to
        /// the manager, and the bound property then picks up the change from it.
        /// </summary>
        public string PrimaryActiveIdentifier
        {
            get
            {
                return _primaryActiveIdentifier.Value;
            }
            private set
            {
                if (_primaryActiveIdentifier.Value != value)
                {
                    IDManager.PrimaryActiveIdentifier = value;
                }
            }
        }

        /// <summary>
        /// Pure pass-throughs to the identifier manager, which owns the identifier lists.
        /// </summary>
        public IEnumerable<string> PrimaryActiveIdentifiers
        {
            get
            {
                return IDManager.PrimaryActiveIdentifiers;
            }
            set
            {
                IDManager.PrimaryActiveIdentifiers = value;
            }
        }

        public IEnumerable<string> PrimaryIdentifiers
        {
            get
            {
                return IDManager.PrimaryIdentifiers;
            }
            set
            {
                IDManager.PrimaryIdentifiers = value;
            }
        }

        public override IdentifiersState PrimaryIdentifiersState
        {
            get
            {
                return _primaryIdentifiersState.Value;
            }
        }

        /// <summary>
        /// Pass-through to the manager; its change events then drive the handlers registered in the
        /// constructor.
        /// </summary>
        public override void SetPrimaryIdentifiersState(IdentifiersState state, bool setTravellingIdentifiers)
        {
            IDManager.SetPrimaryIdentifiersState(state, setTravellingIdentifiers);
        }

        public override string PrimaryTicker
        {
            get { return PrimaryActiveIdentifier; }
        }

        public bool OverrideNeedsBenchmark
        {
            get { return _overrideNeedsBenchmark.Value; }
            set { _overrideNeedsBenchmark.Value = value; }
        }

        public bool NeedsBenchmark
        {
            get { return _needsBenchmark.Value; }
            set { _needsBenchmark.Value = value; }
        }

        /// <summary>
        /// An override leaves NeedsBenchmark exactly as last set; otherwise it becomes true only in
        /// REL_MODE.
        /// </summary>
        public void RefreshNeedsBenchmark()
        {
            if (OverrideNeedsBenchmark)
            {
                return;
            }
            bool needsBM = DataMode == DataMode.REL_MODE;
            NeedsBenchmark = needsBM;
        }

        public PriceChartIdentifierManager IDManager
        {
            // Uses an 'as' cast, so this yields null if the base manager is not a
            // PriceChartIdentifierManager.
            get { return base.IDManager as PriceChartIdentifierManager; }
            private set { base.IDManager = value; }
        }

        public void SetCompBenchmarkIdentifiers(List<BenchmarkIdentifierInfo> benchmarks, TickersChangedRemovalType removalType)
        {
            IDManager.SetComparisonBenchmarks(benchmarks, removalType);
        }

        public IdentifiersState ComparisonIdentifiersState
        {
            get
            {
                return _comparisonIdentifiersState.Value;
            }
        }

        public override void SetIsGraphAllMode(bool isGraphAllMode)
        {
            // This overload of SetIsGraphAllMode preserves the existing behavior of clearing comparison benchmarks when exiting Graph All mode
            SetIsGraphAllMode(isGraphAllMode, false);
        }

        /// <summary>
        /// Returns early if the mode is unchanged. When leaving graph-all mode, comps added by the
        /// processor are removed before the manager switches modes, and the processor is notified
        /// of every actual switch.
        /// </summary>
        internal void SetIsGraphAllMode(bool isGraphAllMode, bool retainCurrentComps)
        {
            if (isGraphAllMode == GetIsGraphAllMode()) return;

            if (!isGraphAllMode)
            {
                PcmProcessor.RemoveAddedComps();
            }
            // We need to update the sync mode retain setting BEFORE applying the new mode
            IDManager.SyncModeRetainCurrentComps = retainCurrentComps;
            IDManager.IsGraphAllMode = isGraphAllMode;
            PcmProcessor.HandleDataModeChange();
        }

        private void OnPrimaryPreviewIdentifiersStateChanged(object sender, IdentifiersStateChangedEventArgs e)
        {
            // Drawing attributes are refreshed only when the preview event reports a change to
            // active identifiers.
            if (e.ActiveIdentifiersChangedArgs != null)
            {
                GetDrawingToolsManager().UpdateCustomDrawingAttributes();
            }
        }

        private void OnPrimaryIdentifiersChanged(object sender, IdentifiersChangedEventArgs e)
        {
            // Re-applies the current primary state with travelling identifiers left unset.
            SetPrimaryIdentifiersState(PrimaryIdentifiersState, false);
        }

        /// <summary>
        /// Retargets the chart to a new active identifier. It queues metadata for the ticker, sets
        /// varID, fixes period and frequency, and pushes the ticker to every plot before index
        /// values are requested, so those requests use the new ticker. It then refreshes index
        /// parameters with a chart refresh, drawings, currency, tooltips and currency support.
        /// </summary>
        private void OnPrimaryActiveIdentifiersChanged(object sender, ActiveIdentifiersChangedEventArgs e)
        {
            var id = PrimaryActiveIdentifier;
            
            _state.ServiceProvider.GetServiceOrThrow<TickerMetadataCache>().QueueTickerMetadataFetchJobs(new List<string>() { id });
            _state.SetGlobalVariable("varID", id);
            EnsureChartPeriodAndAutoFrequencyForCRD();

            foreach (var plot in Plots)
            {
                plot.SetTicker(id);
            }

            var dataRequestGroup = new DataRequestGroup();
            foreach (var plot in Plots)
            {
                if (plot.DataModeInfo.IndexInfo.ValueType == IndexValueType.PrimaryIdentifier)
                {
                    plot.RequestIndexValue(dataRequestGroup);
                }
            }

            // The fetch is skipped when no plot is indexed to the primary identifier.
            if (dataRequestGroup.FqlGroup.Requests.Count > 0)
            {
                _state.DataFetcher.Execute(dataRequestGroup);
            }

            foreach (var plot in Plots)
            {
                if (plot.DataModeInfo.IndexInfo.ValueType == IndexValueType.PrimaryIdentifier)
                {
                    plot.ProcessIndexValue(dataRequestGroup);
                }
            }

            IndexedParamsUpdate(true);

            QueueUpdateDrawings();
            
            PrimaryActiveIdentifier = id;
            // Currency is reset after the ticker change because the resolver captured the previous
            // active identifier.
            ResetCurrency();
            HandleTooltips();
            RecomputeSupportsCurrency();
        }

        private void HandleTooltips()
        {
            UpdateAllSeriesTooltips();

            _state.GetStyleset().UpdateCrosshairsTooltip();
        }

        private void UpdateAllSeriesTooltips()
        {
            // Each comp's tooltip is updated before its primary series' tooltip.
            foreach (var series in SeriesObjects)
            {
                foreach (var compSeries in series.GetComps())
                {
                    compSeries.UpdateTooltip();
                }
                series.UpdateTooltip();
            }
        }

        /// <summary>
        /// Applies comparison-ticker changes, with removals handled before additions. When the
        /// removal type is None, the removal is still performed, but both lists are first logged as
        /// errors. For example, removed [A] and added [B] logs both tickers, then removes A and
        /// adds B.
        /// </summary>
        private void OnCompTickersChanged(object sender, TickersChangedEventArgs e)
        {
            Contract.Requires(e != null && e.TickersAdded != null && e.TickersRemoved != null);

            var tickersToAdd = e.TickersAdded;
            var tickersToRemove = e.TickersRemoved;

            if (tickersToRemove.Count > 0)
            {
                if (e.RemovalType == TickersChangedRemovalType.None)
                {
                    Log.Error("OnCompTickersChanged");
                    foreach (var x in tickersToAdd)
                    {
                        Log.Error("\t tickersToAdd: " + x);
                    }
                    foreach (var x in tickersToRemove)
                    {
                        Log.Error("\t tickersToRemove: " + x);
                    }
                }
                RemoveComps(tickersToRemove, true, e.RemovalType);
            }
            if (tickersToAdd.Count > 0)
            {
                AddComps(tickersToAdd);
            }
        }
        #endregion
        # region IPropertySource Members

        /// <summary>
        /// The chart-wide mode; plots may have their own effective modes, which
        /// UpdateDataModeForNewSeries uses instead.
        /// </summary>
        public DataMode DataMode { get { return _dataMode.Value; } }
        #endregion

        public override void DisconnectEvents()
        {
            // The processor's events are disconnected before the base chart's events.
            PcmProcessor.DisconnectEvents();
            base.DisconnectEvents();
        }

        /// <summary>
        /// The DebuggerDisplay attributes need compile-time constants, which is why the names used
        /// in them are const strings rather than static readonly fields.
        /// </summary>
        [DebuggerDisplay("{" + PcmPlotPropertyName + "}")]
        private readonly ObservableProperty<ICS_Plot> _pcmPlot;

        private readonly ComputedProperty<bool> _supportsCurrency;

        [DebuggerDisplay("{" + PrimaryActiveIdentifierPropertyName + "}")]
        private readonly BoundProperty<string> _primaryActiveIdentifier;

        public const string PrimaryActiveIdentifierPropertyName = "PrimaryActiveIdentifier";
        /// <summary>
        /// Holds the same text as PrimaryIdentifiersStatePropertyName; this const version is the
        /// one usable in attributes.
        /// </summary>
        public const string PrimaryIdentifiersPropertyName = "PrimaryIdentifiersState";
        /// <summary>
        /// DataModePropertyName is static readonly and so cannot appear in an attribute; the
        /// _dataMode field uses the literal "{DataMode}" instead.
        /// </summary>
        public static readonly string DataModePropertyName = "DataMode";
        public static readonly string PrimaryIdentifiersStatePropertyName = "PrimaryIdentifiersState";

        [DebuggerDisplay("{" + PrimaryIdentifiersPropertyName + "}")]
        private BoundProperty<IdentifiersState> _primaryIdentifiersState;

        //This is an override to the behavior of calculated need benchmark. FAS CHARTS-530.
        [DebuggerDisplay("{OverrideNeedsBenchmark}")]
        private readonly ObservableProperty<bool> _overrideNeedsBenchmark;

        [DebuggerDisplay("{NeedsBenchmark}")]
        private readonly ObservableProperty<bool> _needsBenchmark;

        // Defines a property that can be bound to a similar property on another object
        public const string ComparisonIdentifiersStatePropertyName = "ComparisonIdentifiersState";

        [DebuggerDisplay("{" + ComparisonIdentifiersStatePropertyName + "}")]
        private readonly BoundProperty<IdentifiersState> _comparisonIdentifiersState;

        /// <summary>
        /// Describes the data mode of this chart
        /// </summary>
        [DebuggerDisplay("{DataMode}")]
        private readonly ObservableProperty<DataMode> _dataMode;

        /// <summary>
        /// One shared logger, used for warnings about invalid data modes and comp removal and for
        /// errors about comparison-ticker changes.
        /// </summary>
        private static readonly log4net.ILog Log = log4net.LogManager.GetLogger(typeof(ICS_PriceChart));

        public const string PcmPlotPropertyName = "PcmPlot";
        public const string SupportsCurrencyPropertyName = "SupportsCurrency";

        #region SerializationModeDisposableHandle

        /// <summary>
        /// A RAII class that enters standard serialziation mode on construction and exists standard serialization mode on exit.
        /// </summary>
        sealed class SerializationModeDisposableHandle : IDisposable
        {
            readonly ICS_PriceChart _parent;

            /// <summary>
            /// Entering serialization mode in the constructor and exiting it in Dispose lets a
            /// using block guarantee that the exit happens, even on early returns.
            /// </summary>
            public SerializationModeDisposableHandle(ICS_PriceChart parent)
            {
                _parent = parent;
                _parent.EnterSerializationMode();
            }

            public void Dispose()
            {
                // Exit rebuilds axes for the chart's current DataMode, so the mode must not be
                // changed while the handle is open.
                _parent.ExitSerializationMode();
            }
        }

        #endregion
    }
}
