/*
 * Drives a two-plot chart. The top plot holds one spread series per primary identifier, and the
 * bottom plot holds the matching yield series plus one comparison yield series for the relative
 * benchmark. Identifier and benchmark state live in a SpreadChartIdentifierManager, and changes
 * reach the chart through bound properties and forwarded events. OnPrimaryIdentifierStateChange
 * diffs the old and new identifiers into RemovePrims and AddPrims calls. Series are built by
 * queuing requests into a DataRequestGroup, running it through the state's DataFetcher, then
 * processing the results, in that order. Templates are loaded and saved through
 * SpreadChartTemplatizer; for saving, the live chart XML is trimmed first and may be written back
 * afterward.
 */
using BelreVo.Platform.Application.ICS.Core;
using BelreVo.Platform.Application.ICS.General;
using BelreVo.Platform.Application.ICS.General.Drawings;
using BelreVo.Platform.Application.ICS.General.IcsPluginFramework;
using BelreVo.Platform.Application.ICS.Model.Axis;
using BelreVo.Platform.Application.ICS.Model.Benchmarks;
using BelreVo.Platform.Application.ICS.Model.ChartTypes.SpreadChart;
using BelreVo.Platform.Application.ICS.Model.Documents;
using BelreVo.Platform.Application.ICS.Model.Services;
using BelreVo.Platform.Application.ICS.ICS_Data_Fetcher;
using BelreVo.Interop.WelleDorUnicode;
using System;
using System.Collections.Generic;
using System.Diagnostics.Contracts;
using System.Linq;
using System.Text;

namespace BelreVo.Platform.Application.ICS.Model
{
    public sealed class ICS_SpreadChart : ICS_Chart
    {
        /// <summary>
        /// Property names registered in the constructor. The comparison-benchmarks and
        /// primary-state names are the chart-side names bound to the identifier manager, and the
        /// spread-option name labels the observable that is created with a YieldMaturity default.
        /// </summary>
        public static readonly string ComparisonBenchmarksPropertyName = "ComparisonBenchmarks";
        public static readonly string SpreadOptionPropertyName = "SpreadOption";
        public static readonly string PrimaryIdentifiersStatePropertyName = "PrimaryIdentifiersState";

        /// <summary>
        /// Mirrors the identifier manager's primary state; its ValueChanged handler turns each
        /// state change into series removals and additions.
        /// </summary>
        private readonly BoundProperty<IdentifiersState> _primaryIdentifiersState;
        private readonly ObservableProperty<SpreadOption> _SpreadOption;

        /// <summary>
        /// Spread series on the top plot and yield series on the bottom plot are kept as parallel
        /// lists. RequestPrimSeries appends one to each, RemovePrims removes by ticker from both,
        /// and ProcessAllPrimSeriesAfterIndex indexes them together, so entry i in both lists
        /// belongs to the same ticker.
        /// </summary>
        List<ICS_Series> m_Plot1SpreadSeries = new List<ICS_Series>();
        List<ICS_Series> m_Plot2YieldSeries = new List<ICS_Series>();
        /// <summary>
        /// Yield series for the relative benchmark on the bottom plot. It is created only when
        /// RequestPrimSeries runs with initialAdd set, it is not removable, and it takes its ticker
        /// from the RelativeTicker setter.
        /// </summary>
        ICS_Series m_Plot2CompYieldSeries = null;

        /// <summary>
        /// Key passed to ChangeChartTypeBehavior after a new chart is built and after a template
        /// loads.
        /// </summary>
        private const string spreadChartBehaviorKey = "SpreadChart";

        SpreadChartIdentifierManager _idManager;
        private readonly BoundCollectionProperty<BenchmarkIdentifierInfo> _relativeBenchmarks;

        /// <summary>
        /// Last relative benchmark ticker; it may hold null, which the getter reports as an empty
        /// string.
        /// </summary>
        private string _relativeTicker;

        public override IdentifiersState PrimaryIdentifiersState=>_primaryIdentifiersState.Value;

        /// <summary>
        /// Validates the state, refreshes custom drawing attributes, hands the state to the
        /// identifier manager, then runs Update. The series themselves are changed by
        /// OnPrimaryIdentifierStateChange, which the constructor subscribes to the bound
        /// primary-state property.
        /// </summary>
        public override void SetPrimaryIdentifiersState(IdentifiersState state, bool setTravellingIdentifiers)
        {
            if(state==null)
            {
                throw new ArgumentNullException("value");
            }
            if(state.ActiveIdentifiers==null)
            {
                throw new ArgumentException("Active identifiers required.");
            }

            GetDrawingToolsManager().UpdateCustomDrawingAttributes();
            _idManager.SetPrimaryIdentifiersState(state, setTravellingIdentifiers);

            Update();
        }

        /// <summary>
        /// No per-series preparation is done before a fetch for this chart type.
        /// </summary>
        protected override void UpdateSeriesBeforeRequestForFetch(ICS_Series newSeries, ICS_Plot parentPlot)
        {
        }

        public SpreadOption SpreadOption => _SpreadOption.Value;
        public List<ICS_Series> Plot1SpreadSeries{ get{ return m_Plot1SpreadSeries; } }
        public List<ICS_Series> Plot2YieldSeries { get { return m_Plot2YieldSeries; } }
        public ICS_Series Plot2CompYieldSeries { get { return m_Plot2CompYieldSeries; } set { m_Plot2CompYieldSeries = value; } }

        /// <summary>
        /// First active identifier, or an empty string when there are none; it is also published as
        /// the varID global after each identifier change.
        /// </summary>
        public override string PrimaryTicker => PrimaryIdentifiersState.ActiveIdentifiers.FirstOrDefault()??string.Empty;
        /// <summary>
        /// The chart has no real x-axis. The getter returns the shared no-op axis and assignments
        /// are discarded. RequestAddSLSeriesWithTicker passes this axis to every new series.
        /// </summary>
        public override IXAxis XAxis { get{ return NoopAxis.Instance;} set{} }
        

        /// <summary>
        /// Zoom is off for this chart: this returns false, and InitializeNewChart and LoadTemplate
        /// both call SetZoomEnabled(false).
        /// </summary>
        public override bool SupportsZoomPlot()
        {
            return false;
        }

        /// <summary>
        /// Resets the chart to no security while keeping the caller's identifier lock setting. The
        /// lock flag is read first, cleared for the reset if it was set, and then written back with
        /// its original value.
        /// </summary>
        public override void ClearChart()
        {
            base.ClearChart();

            bool isIdentifierLocked = GetIsIdentifierLocked();

            if (isIdentifierLocked)
            {
                SetIsIdentifierLocked(false);
            }

            // Set Spread chart to have no security
            SetPrimaryIdentifiersState(IdentifiersState.Empty,false);
            
            SetIsIdentifierLocked(isIdentifierLocked);

            base.ClearChart();
            

        }
        
        /// <summary>
        /// Wires the identifier manager before anything else, because the bound properties, the
        /// benchmark events and the RelativeBenchmarks setter all go through it. The callback given
        /// to the manager exports the chart's previous identifier state through ISymbolService when
        /// that service is registered, and does nothing otherwise.
        /// </summary>
        public ICS_SpreadChart(ICS_State state, DocumentInfo docInfo, IList<string> attrs, string label, PluginDispatcher dispatcher)
            : base(state, docInfo, attrs, label, dispatcher)
        {
            _idManager = new SpreadChartIdentifierManager(_state,state.ServiceProvider,() =>
            {
                ISymbolService symbolService = _state.ServiceProvider.GetService<ISymbolService>();
                symbolService?.ExportPreviousChartIdentifierState(this);
            });
            IDManager = _idManager;

            _idManager.BenchmarkSelectionsModified += OnBenchmarkSelectionsModified;
            _idManager.BenchmarkTickersChanged += OnBenchmarkTickersChanged;

            // Binding keeps PrimaryIdentifiersState in step with the manager. The change handler
            // is attached right after, so later state changes rebuild the series.
            _primaryIdentifiersState = BindProperty<IdentifiersState>(
                PrimaryIdentifiersStatePropertyName,
                _idManager,
                SpreadChartIdentifierManager.PrimaryIdentifiersStatePropertyName);
            _primaryIdentifiersState.ValueChanged += OnPrimaryIdentifierStateChange;

            _relativeBenchmarks = BindCollection<BenchmarkIdentifierInfo>(
                ComparisonBenchmarksPropertyName,
                _idManager,
                SpreadChartIdentifierManager.RelativeBenchmarksPropertyName);

            // The spread option starts at YieldMaturity, and varYIELD is set from it so the global
            // matches the option before any series fetches.
            _SpreadOption = CreateProperty(SpreadOptionPropertyName, SpreadOption.YieldMaturity);

            _state.SetGlobalVariable("varYIELD", GetSpreadOptionVarString(SpreadOption));

            // Seeds one dynamic benchmark. The setter stores it in the identifier manager and
            // calls Update, so this runs while the chart is still being constructed.
            RelativeBenchmarks = new List<BenchmarkIdentifierInfo>()
            {
                BenchmarkIdentifiersManager.CreateDynamicBenchmark("treasury_spread")
            };

            IDManager = _idManager;

            CanOpenTopPanel = false;
        }

        /// <summary>
        /// Diffs the old and new active identifiers with Except. For old [A, B] and new [B, C],
        /// removedIds is [A] and addedIds is [C]. Removal runs first: for old [A] and new [C],
        /// RemovePrims empties both lists and adds a blank pair, and AddPrims then fills that blank
        /// slot 0 with C instead of appending a second pair. Repeated identifiers collapse because
        /// Except returns distinct values.
        /// </summary>
        void OnPrimaryIdentifierStateChange(object sender, ValueChangedEventArgs<IdentifiersState> args)
        {
            List<string> addedIds = new List<string>(args.NewValue.ActiveIdentifiers.Except(args.OldValue.ActiveIdentifiers));
            List<string> removedIds = new List<string>(args.OldValue.ActiveIdentifiers.Except(args.NewValue.ActiveIdentifiers));

            if(removedIds.Any())
            {
                RemovePrims(removedIds);
            }
            if (addedIds.Any())
            {
                AddPrims(addedIds);
            }

            // Published after the series change, so varID holds the new first identifier, or an
            // empty string when none remain.
            _state.SetGlobalVariable("varID", PrimaryTicker);
            EnsureChartPeriodAndAutoFrequencyForCRD();
            GetDrawingToolsManager().UpdateDrawings(false);
        }

        public override ChartType GetChartType()
        {
            return ChartType.SPREAD;
        }

        public override IChartStateSnapshot GetChartStateSnapshot()
        {
            return new SpreadChartStateSnapshot(this);
        }

        /// <summary>
        /// Builds the template with the compare-to and benchmark flags set inside the using block,
        /// plus an environment string of benchmark ids. Benchmarks are visited in reverse order.
        /// Each one writes its DynamicID, an equals sign, every resolved id followed by a plus, and
        /// a bar: DynamicID d with resolved ids X and Y yields d=X+Y+|, and one with no resolved
        /// ids yields d=|. The error text is empty, and the header is a fixed two-line block.
        /// </summary>
        public override ExcelConnectData GetExcelConnectData()
        {
            Dictionary<string, string> vars = new Dictionary<string, string>();
            vars.Add("varCOMPARE_TO_TICKERS", "TRUE");
            vars.Add("varBENCHMARK_TICKER", "TRUE");

            using (new TemporaryStateSetter(vars, _state))
            {
                string template = GetTemplate(false,ChartingFeatureCollection.Empty);
                string error = String.Empty;
                StringBuilder env = new StringBuilder();
                
                foreach (BenchmarkIdentifierInfo info in this.RelativeBenchmarks.Reverse())
                {
                    env.Append(info.DynamicID + "=");
                    foreach (string curr in info.ResolvedIDs)
                    { env.Append(curr + "+"); }
                    env.Append("|");
                }

                StringBuilder sb = new StringBuilder();
                sb.AppendLine("BOF;ICS;1.0");
                sb.AppendLine("EOF");
                string xlConnectHeader = sb.ToString();

                return new ExcelConnectData(template, error, env.ToString(), xlConnectHeader);
            }
        }

        /// <summary>
        /// Builds a fresh chart: two plots with their headings, a blank prim pair plus the
        /// comparison yield series, then the current and imported identifiers. The plot checks
        /// throw rather than continue because the steps below index Plots[0] and Plots[1].
        /// </summary>
        public override void InitializeNewChart()
        {
            AddNewPlot("ICS Plot", true);
            AddNewPlot("ICS Plot", true);

            if (Plots.Count < 2)
            {
                throw new Exception("After adding two plots in spread chart, the number of plots in the chart is still less than 2");
            }

            //Spread on top, yield on bottom
            ICS_Plot spreadPlot = Plots[0];
            ICS_Plot yieldPlot = Plots[1];

            if (spreadPlot == null || yieldPlot == null)
            {
                throw new Exception("Neither of the plots in Spread chart should be null.");
            }

            //Set Heading 1 and Heading 1 text here
            spreadPlot.ObjectAttributes.ChangeUserAttribute("Heading1", "true");
            spreadPlot.ObjectAttributes.ChangeUserAttribute("Heading1Text", "Spread vs. <IC_NAME_REL>");

            yieldPlot.ObjectAttributes.ChangeUserAttribute("Heading1", "true");
            yieldPlot.ObjectAttributes.ChangeUserAttribute("Heading1Text", "Yield");

            BuildChart();

            // Add series
            DataRequestGroup fqlRequests = new DataRequestGroup();
            // Passing initialAdd as true here is what creates m_Plot2CompYieldSeries; this is the
            // only call in this class that passes true. It runs before AddPrims so that slot 0
            // exists for AddPrims to fill.
            AddPrimSeries(string.Empty, fqlRequests, true);

            GetDrawingToolsManager().DeactivateDrawingTool(DrawingTools.Crosshairs);

            SetZoomEnabled(false);

            // Adds series for whatever identifiers the state already holds; while the blank pair
            // is still empty, the first of them takes slot 0.
            AddPrims(PrimaryIdentifiersState.ActiveIdentifiers);

            ISymbolService symbolService = _state.ServiceProvider.GetService<ISymbolService>();
            if (symbolService != null)
            {
                // Goes through SetPrimaryIdentifiersState so the imported identifiers reach the
                // series via OnPrimaryIdentifierStateChange.
                SetPrimaryIdentifiersState(symbolService.GetImportIdentfiers(ChartType.SPREAD),false);
            }

            ChangeChartTypeBehavior(spreadChartBehaviorKey);

            //size plots 
            _state.GetChart().SetAttribute(string.Empty, SetFlags.SET_NO_FLAGS, "ResizeEnabled", "False");
            SizePlots();
            _state.GetChart().SetAttribute(string.Empty, SetFlags.SET_NO_FLAGS, "ResizeEnabled", "True");
            _state.GetIcsChart().RaiseChartEvent(new RefreshALVATECChart());
        }

        /// <summary>
        /// Loads a saved template into this chart. Name counters are reset before the templatizer
        /// adds its data. A null or empty template returns false right after that reset, without
        /// building anything. Otherwise the chart is rebuilt, updated, annotated, styled and
        /// upgraded, and the method returns true.
        /// </summary>
        public override bool LoadTemplate(string xml_in, IChartStateSnapshot state, ChartingFeatureCollection chartingFeatureCollection, bool isPrototypeTemplate = false)
        {
            Contract.Requires(chartingFeatureCollection != null);

            bool loadSuccess = false;

            SpreadChartTemplatizer templatizer = new SpreadChartTemplatizer(_state, this, xml_in, chartingFeatureCollection, isPrototypeTemplate);

            _state.ResetSeriesAndPlotNameCounters();

            if (!String.IsNullOrEmpty(xml_in)) //allow loading spread chart without template
            {
                templatizer.AddTemplateDataToChart();
            }
            else
            {
                return loadSuccess;
            }

            BuildChart(false);
            Update();
            templatizer.AddUserAnnotationToChart();

            SetZoomEnabled(false, false);

            _state.GetStyleset().DoCrosshairStyling();
            _state.GetStyleset().UpdateCrosshairsTooltip();

            // Gaps default to shown; TryGetBool may replace the value from the SHOW_GAP state
            // entry.
            bool showGaps = true;
            _state.StateImpl.TryGetBool("SHOW_GAP", ref showGaps);

            ChangePlotGaps(showGaps, false);
            RaiseSeriesCollectionUpdated();

            //Upgrade chart to latest version changes
            UpgradeLegacyTemplate(templatizer);

            //set chart type behavior
            ChangeChartTypeBehavior(spreadChartBehaviorKey);

            // Added to refresh PropertiesArea.
            _state.GetIcsChart().RaiseChartEvent(new RefreshALVATECChart());
            
            loadSuccess = true;

            return loadSuccess;
        }


        /// <summary>
        /// Applies version-gated fixes to a loaded template after ThrowOnInvalidVersions has
        /// checked the version. Both checks compare major, then minor. A 4.4 template gets both
        /// fixes, a 4.5 template gets only the text-box cleanup, and 4.6 or later gets neither.
        /// </summary>
        private void UpgradeLegacyTemplate(SpreadChartTemplatizer templatizer)
        {
            BelreVo.Platform.Application.ICS.General.Globals.VersionInfo versionInfo = templatizer.GetVersionInfo();

            ThrowOnInvalidVersions(versionInfo);

            #region Pre 4.5 upgrades
            if (versionInfo.Major < 4 || (versionInfo.Major == 4 && versionInfo.Minor < 5))
            {
                // Upgrade chart to have a ChartFrequency. This is just a FetchGroup inclusion for the Prism Template Manager.
                UpgradeChartToHaveChartFrequency();
            }
            #endregion

            #region pre 4.6 upgrades
            if (versionInfo.Major < 4 || (versionInfo.Major == 4 && versionInfo.Minor < 6))
            {
                //this is a dirty hack to exclude overlayed textboxes on the second plot (spread chart version <= 4.5)
                //we need to do it before the crosshair are set as we remove series but leave crosshair data behind
                foreach (string leftOverTextBoxSeries in templatizer.CullBadSeriesTextBoxData())
                {
                    // Copied to a local before the lambda so each RemoveWhere compares against
                    // that iteration's name; every series object with that name is removed.
                    string thisSeries = leftOverTextBoxSeries;
                    _seriesObjects.RemoveWhere(x => x.Name == thisSeries);
                }
            }
            #endregion
        }

        /// <summary>
        /// Produces the chart XML to save, then puts the live chart back. The untouched XML is read
        /// first. Annotations are removed and, for a non-valid save, series beyond the first pair
        /// are deleted from the chart unless varDEFAULT_SAVE is TRUE; then the XML is read again
        /// and annotations are re-requested and processed. Finally, unless the correction check
        /// reports it handled the chart, the first XML is written back and data points are
        /// replaced. Any empty XML read returns an empty string.
        /// </summary>
        private string GetPreppedXML(bool wantValidAG)
        {
            string xmlWithAnnotationsGrabbedCorrectly = string.Empty;
            string xmlWithSeriesMessedUp = _state.GetChart().ObjectAction<string>(string.Empty, ActionFlags.ACTION_NO_FLAGS, "GetXMLString", string.Empty);
            if(String.IsNullOrEmpty(xmlWithSeriesMessedUp))
            {
                return string.Empty;
            }

            if (wantValidAG)
            {
                RemoveAllAnnotations(false, false);
                xmlWithAnnotationsGrabbedCorrectly = _state.GetChart().ObjectAction<string>(string.Empty, ActionFlags.ACTION_NO_FLAGS, "GetXMLString", string.Empty);
                if(String.IsNullOrEmpty(xmlWithAnnotationsGrabbedCorrectly))
                {
                    return string.Empty;
                }
                DataRequestGroup requests = new DataRequestGroup();
                RequestAnnotationUpdate(requests, false);
                _state.DataFetcher.Execute(requests);
                ProcessAnnotationUpdate(requests);
            }
            else
            {
                RemoveAllAnnotations(false, false);

                if(_state.GetVariable("varDEFAULT_SAVE")!="TRUE")
                {
                    ClearSeriesForTemplate();
                }                
                _state.GetIcsChart().RaiseChartEvent(new RefreshALVATECChart());
                xmlWithAnnotationsGrabbedCorrectly = _state.GetChart().ObjectAction<string>(string.Empty, ActionFlags.ACTION_NO_FLAGS, "GetXMLString", string.Empty);
                
                if(String.IsNullOrEmpty(xmlWithAnnotationsGrabbedCorrectly))
                {
                    return string.Empty;
                }

                // Only the non-valid path corrects the trimmed XML for missing series children
                // before the chart is refreshed.
                xmlWithAnnotationsGrabbedCorrectly = CorrectAlvatecChartXmlWithMissingAlvatecChartSeriesChildren(xmlWithAnnotationsGrabbedCorrectly);

                _state.GetIcsChart().RaiseChartEvent(new RefreshALVATECChart());

                DataRequestGroup requests = new DataRequestGroup();
                RequestAnnotationUpdate(requests, false);
                _state.DataFetcher.Execute(requests);
                ProcessAnnotationUpdate(requests);

            }

            // The restore uses the first XML read, which still holds every series that
            // ClearSeriesForTemplate deleted from the chart.
            if (!UpdateWhenAlvatecChartXmlRequiresCorrectionDueToMissingAlvatecChartSeriesChildren(xmlWithSeriesMessedUp))
            {
                _state.GetChart().ObjectAction(string.Empty, ActionFlags.ACTION_NO_FLAGS, "SetXMLString", xmlWithSeriesMessedUp);
                _state.GetIcsChart().RaiseChartEvent(new RefreshALVATECChart());
                RaiseReplaceAllDataPoints();
            }

            return xmlWithAnnotationsGrabbedCorrectly;
        }

        /// <summary>
        /// Returns null rather than an empty template when the prepared XML is empty; otherwise the
        /// templatizer converts the prepared XML.
        /// </summary>
        protected override string GetTemplateImpl(bool wantValidAG, ChartingFeatureCollection chartingFeatureCollection)
        {
            string finalXML = GetPreppedXML(wantValidAG);
            if(string.IsNullOrEmpty(finalXML))
            {
                return null;
            }

            SpreadChartTemplatizer templatizer = new SpreadChartTemplatizer(_state, this, finalXML, chartingFeatureCollection, false);
            return templatizer.GetTemplateXml(wantValidAG);
        }


        /// <summary>
        /// Deletes the first selected object when it resolves to a removable series. The series
        /// name is the text after the last colon: a selection of plot1:Series3 gives Series3, while
        /// plot1: or a name with no colon gives an empty name. Returns false, leaving everything in
        /// place, when no series matches or it cannot be removed. Otherwise the series' drawing
        /// tool is removed before the series itself.
        /// </summary>
        public override bool HandleDeleteKey()
        {
            // Get the currently selected object
            List<string> selection = _state.GetChart().ObjectAction<string[]>(string.Empty, ActionFlags.ACTION_NO_FLAGS, "GetSelectedObjectList", string.Empty).ToList();
            string selected = selection.FirstOrDefault() ?? string.Empty;

            string seriesName=string.Empty;

            int idx = selected.LastIndexOf(':');
            if( idx != -1)
            {
                seriesName = idx != selected.Length-1 ? selected.Substring(idx+1) : string.Empty;
            }
            ICS_Series s =GetSeries(seriesName);

            if (s == null || !s.Removable || !s.ChartTypeBehavior.CanBeRemoved)
            {
                return false;
            }

            GetDrawingToolsManager().RemoveDrawingTool(s.Name);
            RemoveSeries(s.Name, true, false);

            return true;
        }

        /// <summary>
        /// Routes removal by the plot that owns the series. A series found in the spread or yield
        /// list is removed through RemovePrims by its ticker, which drops the matching pair from
        /// both plots, so deleting a yield series also deletes its spread series. Nothing happens
        /// unless the chart has exactly two plots, the series exists and its parent is one of them.
        /// forceUpdate and removeGroup reach only the base call.
        /// </summary>
        public override void RemoveSeries(string seriesName, bool forceUpdate, bool removeGroup)
        {
            if (Plots.Count != 2)
            {
                return;
            }

            ICS_Series series = GetSeries(seriesName);
            if (series == null)
            {
                return;
            }

            ICS_Plot seriesPlot = (ICS_Plot)series.Parent;
            string parentPlotName = string.Empty;
            if(seriesPlot != null)
            {
                parentPlotName = seriesPlot.Name;
            }

            List<ICS_Series> arrayToRemoveFrom = null;
            if (Plots[0].Name == parentPlotName)
            {
                arrayToRemoveFrom = m_Plot1SpreadSeries;
            }
            else if (Plots[1].Name == parentPlotName)
            {
                arrayToRemoveFrom = m_Plot2YieldSeries;
            }
            else
            {
                // we didn't remove a series from the top (spread) or bottom (yield) plots
                return;
            }

            // find the series we're trying to remove, remove it, and exit
            foreach (ICS_Series s in arrayToRemoveFrom)
            {
                if (s.Name == seriesName)
                {
                    string ticker = s.GetTicker();
                    RemovePrims(new string[] { ticker });
                    //Remove series called from RemovePrims() destroys the existing token selection state.hence calling refresh here. 
                    _state.GetIcsChart().RaiseChartEvent(new RefreshALVATECChart());
                    return;
                }
            }

            // For some reason, when changing overlays on the Spread chart we attempt to remove
            // the second SEC_NAME series, which should not be passed to the base RemoveSeries,
            // otherwise we will lose the series name on a refresh. See DE13862
            if (m_Plot2CompYieldSeries.Name == seriesName) { return; }

            // still here, lets let the base class handle and hope for the best...
            base.RemoveSeries(seriesName, forceUpdate, removeGroup);
            //Remove series called in base.RemoveSeries() destroys the existing token selection state.hence calling refresh here.
            _state.GetIcsChart().RaiseChartEvent(new RefreshALVATECChart());

        }

        /// <summary>
        /// Reads come from the collection bound to the identifier manager. Writes go to the manager
        /// and run Update, so the value read follows whatever the manager holds.
        /// </summary>
        public IEnumerable<BenchmarkIdentifierInfo> RelativeBenchmarks
        {
            get => _relativeBenchmarks.Value;
            set
            {
                _idManager.RelativeBenchmarks = value;
                Update();
            }
        }        

        public void SetRelativeBenchmarks(IEnumerable<BenchmarkIdentifierInfo> benchmarks)
        {
            RelativeBenchmarks =  benchmarks;
        }

        /// <summary>
        /// Only the setter's side effects connect the benchmark to the chart. When the comparison
        /// series exists, its ticker and the varREL_BM global are set from the getter, so a null
        /// value becomes an empty string in both. Before that series exists, the value is only
        /// stored.
        /// </summary>
        public string RelativeTicker
        {
            get
            {
                return _relativeTicker ?? string.Empty;
            }
            private set
            {
                _relativeTicker = value;
                
                if (Plot2CompYieldSeries != null)
                {
                    Plot2CompYieldSeries.SetTicker(RelativeTicker);
                    _state.SetGlobalVariable("varREL_BM", RelativeTicker);
                }
            }
        }


        public void SetSpreadOption(SpreadOption option)
        {
            SetSpreadOption(option, true);
        }

        /// <summary>
        /// Does nothing when the option is unchanged. Otherwise the option, the varYIELD global and
        /// the drawings are updated. Update runs only when wantRefresh is true; the one-argument
        /// overload passes true.
        /// </summary>
        public void SetSpreadOption(SpreadOption option, bool wantRefresh)
        {
            if(option==SpreadOption)
            {
                return;
            }
            
            _SpreadOption.Value = option;
            _state.SetGlobalVariable("varYIELD", GetSpreadOptionVarString(option));

            // Update relevant drawings
            GetDrawingToolsManager().UpdateDrawings(true);

            if (wantRefresh)
            {
                  Update();
            }
        }

        /// <summary>
        /// Adds a spread and yield pair for each new ticker and fetches them in one batch. It
        /// relies on each list already holding at least one series, since slot 0 is read directly.
        /// For a blank pair and tickers [A, B]: A fills slot 0 and resets the start index to 0, B
        /// is not found so a pair is appended at index 1, and both indices are then processed. A
        /// ticker already present in the spread list is skipped.
        /// </summary>
        void AddPrims(IEnumerable<string> primTickers)
        {
            if (Plots.Count != 2)
            {
                return;
            }

            // Defaults to the current count, so only appended pairs are processed after the fetch.
            int startAddingNewSeriesAtIndex = m_Plot1SpreadSeries.Count;

            DataRequestGroup fqlRequests = new DataRequestGroup();

            foreach (string t in primTickers)
            {
                // add a new prim if the spread chart is empty, or the ticker doesn't already exist
                if (String.IsNullOrEmpty(m_Plot1SpreadSeries[0].GetTicker()))
                {
                    m_Plot1SpreadSeries[0].SetTicker(t);
                    m_Plot2YieldSeries[0].SetTicker(t);

                    startAddingNewSeriesAtIndex = 0;

                    m_Plot1SpreadSeries[0].RequestUpdate(true, fqlRequests);
                    m_Plot2YieldSeries[0].RequestUpdate(true, fqlRequests);
                }
                else
                {
                    bool tickerAlreadyFetched = false;
                    foreach (ICS_Series s in m_Plot1SpreadSeries)
                    {
                        if (s.GetTicker() == t)
                        {
                            tickerAlreadyFetched = true;
                            break;
                        }
                    }
                    if (!tickerAlreadyFetched)
                    {
                        RequestPrimSeries(t, fqlRequests);
                    }
                }
            }

            // update all series that share Plot1SpreadSeries and Plot2YieldSeries's variable overrides
            foreach (ICS_Series s in m_Plot1SpreadSeries.Union(m_Plot2YieldSeries))
            {
                // Each series gets varID overridden with its own ticker, so series for different
                // tickers fetch different data; Union yields each series of both lists once.
                Dictionary<string, string> vars = new Dictionary<string, string>()
                {
                    { "varID", s.GetTicker() }
                };
                s.AddFqlVariableOverrides(vars);
            }

            // Attribute requests join the same group, so one Execute serves both series and
            // attributes; series results are processed before attribute results.
            RequestAttributePropsUpdate(fqlRequests, true);

            _state.DataFetcher.Execute(fqlRequests);
            ProcessAllPrimSeriesAfterIndex(startAddingNewSeriesAtIndex, fqlRequests);

            ProcessAttributePropsUpdate(fqlRequests, true);
        }

        /// <summary>
        /// Removes the pair for each ticker and ignores tickers not in the lists. When both lists
        /// end up empty, a blank pair is added so that AddPrims later has a slot 0 to fill.
        /// </summary>
        void RemovePrims(IEnumerable<string> primTickers)
        {
            foreach (string t in primTickers)
            {
                RemoveSeriesByTicker(m_Plot1SpreadSeries, t);
                RemoveSeriesByTicker(m_Plot2YieldSeries, t);
            }

            DataRequestGroup fqlRequests = new DataRequestGroup();

            // if there's no Prim, leave a blank Base Security in the chart
            if (m_Plot1SpreadSeries.Count < 1 && m_Plot2YieldSeries.Count < 1)
            {
                AddPrimSeries(string.Empty, fqlRequests);
            }


            RequestAttributePropsUpdate(fqlRequests, true);

            _state.DataFetcher.Execute(fqlRequests);
            ProcessAttributePropsUpdate(fqlRequests, true);
        }

        /// <summary>
        /// Removes only the first series whose ticker matches. It calls the base RemoveSeries
        /// directly because the override would send the name back into RemovePrims and this method
        /// again. The series is then dropped from the list.
        /// </summary>
        void RemoveSeriesByTicker(List<ICS_Series> seriesArray, string ticker)
        {
            bool foundSeries = false;
            int i;
            for (i = 0; i < seriesArray.Count; ++i)
            {
                if (seriesArray[i].GetTicker() == ticker)
                {
                    foundSeries = true;
                    break;
                }
            }
            if (!foundSeries)
            {
                return;
            }

            base.RemoveSeries(seriesArray[i].Name, false, false);

            seriesArray.RemoveAt(i);
        }

     
        void AddPrimSeries(string ticker, DataRequestGroup fqlRequests)
        {
            AddPrimSeries(ticker, fqlRequests, false);
        }

        /// <summary>
        /// Requests, fetches and processes a prim pair in one step. Processing starts at index 0,
        /// so every pair in the lists is processed again, not only the new one.
        /// </summary>
        void AddPrimSeries(string ticker, DataRequestGroup fqlRequests, bool initialAdd)
        {
            RequestPrimSeries(ticker, fqlRequests, initialAdd);

            _state.DataFetcher.Execute(fqlRequests);
            ProcessAllPrimSeriesAfterIndex(0, fqlRequests, initialAdd);
        }

        void RequestPrimSeries(string ticker, DataRequestGroup fqlRequests)
        {
            RequestPrimSeries(ticker, fqlRequests, false);
        }

        /// <summary>
        /// Queues one spread series on the top plot and one yield series on the bottom plot for the
        /// ticker; with initialAdd it first queues the comparison yield series keyed by VARREL_BM.
        /// Each new series takes its frequency from the first existing series of its own list, or
        /// Automatic when that list is empty. All of them are non-removable and get
        /// SeriesLabelAppendAxis set.
        /// </summary>
        void RequestPrimSeries(string ticker, DataRequestGroup fqlRequests, bool initialAdd)
        {
            if (Plots.Count != 2)
            {
                return;
            }

            string plot1Name = Plots[0].Name;
            string plot2Name = Plots[1].Name;

            // make two new series, one for the spread series
            // and one for the yield series
            FrequencySetting freq = FrequencySetting.Automatic;

            if (initialAdd)
            {
                m_Plot2CompYieldSeries = RequestAddSLSeriesWithTicker(plot2Name, GetYieldFQL("VARREL_BM"), freq, "Yield",true, ticker, fqlRequests);
                m_Plot2CompYieldSeries.Removable = false;
                m_Plot2CompYieldSeries.ObjectAttributes.ChangeUserAttribute("SeriesLabelAppendAxis", "true");
            }
            if (m_Plot1SpreadSeries.Count >= 1)
            {
                freq = m_Plot1SpreadSeries[0].Frequency;
            }
            ICS_Series s = RequestAddSLSeriesWithTicker(plot1Name, GetSpreadFQL(), freq, "Spread", true, ticker, fqlRequests);
            s.Removable = false;
            m_Plot1SpreadSeries.Add(s);
            s.ObjectAttributes.ChangeUserAttribute("SeriesLabelAppendAxis", "true");


            // Reset so the yield series does not inherit the spread series' frequency.
            freq = FrequencySetting.Automatic;
            if (m_Plot2YieldSeries.Count >= 1)
            {
                freq = m_Plot2YieldSeries[0].Frequency;
            }
            s = RequestAddSLSeriesWithTicker(plot2Name, GetYieldFQL("varID"), freq, "Yield", true, ticker, fqlRequests);
            s.Removable = false;
            m_Plot2YieldSeries.Add(s);
            s.ObjectAttributes.ChangeUserAttribute("SeriesLabelAppendAxis", "true");
        }

        void ProcessAllPrimSeriesAfterIndex(int idx, DataRequestGroup fqlRequests)
        {
            ProcessAllPrimSeriesAfterIndex(idx, fqlRequests, false);
        }

        /// <summary>
        /// Processes the comparison series when initialAdd is set, then every pair from idx on. The
        /// loop is bounded by the yield list's count while indexing both lists, which relies on the
        /// two lists having the same length.
        /// </summary>
        void ProcessAllPrimSeriesAfterIndex(int idx, DataRequestGroup fqlRequests, bool initialAdd)
        {
            if (initialAdd)
            {
                ProcessAddSLSeries(m_Plot2CompYieldSeries, fqlRequests, true);
            }

            for (int i = idx; i < m_Plot2YieldSeries.Count; ++i)
            {
                ProcessAddSLSeries(m_Plot1SpreadSeries[i], fqlRequests, true);
                ProcessAddSLSeries(m_Plot2YieldSeries[i], fqlRequests, true);
            }

        }

        /// <summary>
        /// Deletes the chart objects for every pair after the first, along with each of those
        /// series' drawings, but leaves both lists unchanged; GetPreppedXML may later write the
        /// earlier XML back to the chart.
        /// </summary>
        void ClearSeriesForTemplate()
        {
            // delete all but the first series on the chart (don't remove the actual FDS series though)
            // to prevent them from getting saved to the template
            for (int i = 1; i < m_Plot1SpreadSeries.Count; ++i)
            {
                _state.GetChart().DeleteObject(m_Plot1SpreadSeries[i].Name, DeleteFlags.DELETE_NO_FLAGS);

                // Remove the SL series's associated drawings
                foreach (SeriesDrawingData d in m_Plot1SpreadSeries[i].GetDrawingTools())
                {
                    if (d != null)
                    {
                        _state.GetChart().DeleteObject(d.Name, DeleteFlags.DELETE_NO_FLAGS);
                    }
                }
            }

            for (int i = 1; i < m_Plot2YieldSeries.Count; ++i)
            {
                _state.GetChart().DeleteObject(m_Plot2YieldSeries[i].Name, DeleteFlags.DELETE_NO_FLAGS);

                // Remove the SL series's associated drawings
                foreach (SeriesDrawingData d in m_Plot2YieldSeries[i].GetDrawingTools())
                {
                    if (d != null)
                    {
                        _state.GetChart().DeleteObject(d.Name, DeleteFlags.DELETE_NO_FLAGS);
                    }
                }
            }
        }

        #region Request SL Series With Ticker And GetFQL

        /// <summary>
        /// Creates a locked series on the named plot, sets its ticker and overrides varID with that
        /// ticker so its FQL fetches for this ticker, then queues its update in the request group.
        /// The comparison series' FQL reads VARREL_BM instead, so the varID override does not
        /// decide its data.
        /// </summary>
        ICS_Series RequestAddSLSeriesWithTicker(string plotName, string fqlCode, FrequencySetting freq, string label, bool needsTicker, string ticker, DataRequestGroup fqlRequests)
        {
            ICS_Series newSeries = RequestAddSLSeriesHelper(plotName, fqlCode, freq, label, needsTicker, true /*isLocked*/, CurrencyInfo.Default, XAxis, EndOfLineLabelsType.None);
            newSeries.SetTicker(ticker);

            Dictionary<string, string> localVarList = new Dictionary<string, string>()
            {
                {"varID",ticker }
            };
            newSeries.AddFqlVariableOverrides(localVarList);

            
            // Added command delimiter to use for seriesGroupLabel generation for
            // SL SpreadChart. See DE13865
            newSeries.LabelFormatString = GetDefaultLabel();

            newSeries.RequestUpdate(true, fqlRequests);

            return newSeries;

        }

        /// <summary>
        /// Label format built by Util.MakeTag from NAME; every series from
        /// RequestAddSLSeriesWithTicker uses it.
        /// </summary>
        public static string GetDefaultLabel()
        {
            return Util.MakeTag("NAME");
        }

        /// <summary>
        /// Maps the option to the varYIELD value; any option other than the two listed gives an
        /// empty string.
        /// </summary>
        string GetSpreadOptionVarString(SpreadOption option)
        {
            switch (option)
            {
                case SpreadOption.YieldMaturity: { return "YTM"; }
                case SpreadOption.YieldWorst: { return "YTW"; }
                default: { return string.Empty; }
            }
        }

        // need a variable rename so that we don't override the MAIN_IDENTIFIER variable
        string GetYieldFQL(string variable)
        {
            // The caller chooses which variable holds the ticker: varID for per-identifier yield
            // series and VARREL_BM for the comparison series.
            return "GET_FQL_ARRAY_UQ('" + variable + "',FG_YIELD(VARSD,VARED,VARFRQ,,'VARYIELD'));";
        }

        string GetSpreadFQL()
        {
            // The spread is the primary yield array minus the benchmark yield array, times 100:
            // yields of 4.25 and 3.90 give 35.
            return "(GET_FQL_ARRAY_UQ('varID',FG_YIELD(VARSD,VARED,VARFRQ,,'VARYIELD'))-GET_FQL_ARRAY_UQ('VARREL_BM',FG_YIELD(VARSD,VARED,VARFRQ,,'VARYIELD')))*100;";
        }

        #endregion

        #region BenchmarkCommunication

        /// <summary>
        /// Re-raised from the identifier manager with the original sender and arguments.
        /// </summary>
        public event TickersChangedEventHandler BenchmarkTickersChanged;
        public event BenchmarkSelectionsChangedEventHandler BenchmarkSelectionsModified;

        /// <summary>
        /// Copies the delegate to a local before the null check, so a handler removed in between
        /// cannot cause a null invocation.
        /// </summary>
        private void OnBenchmarkSelectionsModified(object sender, BenchmarkSelectionsChangedEventArgs e)
        {
            BenchmarkSelectionsChangedEventHandler localEvent = BenchmarkSelectionsModified;
            localEvent?.Invoke(sender, e);
        }

        /// <summary>
        /// Updates RelativeTicker from the first active benchmark identifier before forwarding, so
        /// when the comparison series exists, listeners see it already retickered.
        /// </summary>
        private void OnBenchmarkTickersChanged(object sender, TickersChangedEventArgs e)
        {
            RelativeTicker = e.IdState.ActiveIdentifiers.FirstOrDefault();
              
            TickersChangedEventHandler localEvent = BenchmarkTickersChanged;
            localEvent?.Invoke(sender, e);
        }
        #endregion
    }
}
