#region USINGS

using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using BelreVo.Platform.Application.ICS.Core;
using BelreVo.Platform.Application.ICS.General;
using BelreVo.Platform.Application.ICS.General.ChartTypeBehavior;
using BelreVo.Platform.Application.ICS.General.Drawings;
using BelreVo.Platform.Application.ICS.General.Frequency;
using BelreVo.Platform.Application.ICS.Model.Axis;
using BelreVo.Platform.Application.ICS.Model.Documents;
using BelreVo.Platform.Application.ICS.Model.HorizontalZoom;
using BelreVo.Platform.Application.ICS.Model.Property;
using BelreVo.Platform.Application.ICS.Model.Perquency;
using BelreVo.Platform.Application.ICS.Model.TopPanelPlugins;

#endregion

namespace BelreVo.Platform.Application.ICS.Model
{
    /// <summary>
    /// THIS IS AN ABSTRACT BASE CLASS THAT MUST BE OVER - RIDDEN BY A SPECIFIC CHART TYPE
    /// </summary>
    public abstract partial class ICS_Chart : ICS_Object, ISingleDimensionAttributes
    {
        #region PROPERTY INFORMATION

        #region PROPERTY CHART DOCUMENT INFO

        /// <summary>
        /// Document Information - retrieved from chart template. Holds name, description, tags, saved state, and creation time.
        /// </summary>
        public DocumentInfo ChartDocumentInfo
        {
            get { return _chartDocumentInfo.Value; }
            set { _chartDocumentInfo.Value = value; }
        }

        private readonly ObservableProperty<DocumentInfo> _chartDocumentInfo;

        /// <summary>
        /// Sets the chart to the dirty state, guaranteeing that the user will be prompted to save on close.
        /// </summary>
        public void SetChartDirty()
        {
            // Only a Saved document moves to Dirty. A New document stays New, so IsNew and the
            // first-save path are kept. A document that is already Dirty is left as is.
            if (ChartDocumentInfo.DocumentState == DocumentSaveState.Saved)
            {
                ChartDocumentInfo.DocumentState = DocumentSaveState.Dirty;
            }
        }

        /// <summary>
        /// Indicates if chart has been saved
        /// </summary>
        public bool IsNew
        {
            // True only while the document state is New. Saved and Dirty charts both count as not
            // new.
            get { return ChartDocumentInfo.DocumentState == DocumentSaveState.New; }
        }

        #endregion

        #region IsEmpty State

        /// <summary>
        /// Property indicating if chart is in an empty state.
        /// </summary> 
        public bool IsEmpty
        {
            get { return _isEmpty.Value; }
        }

        private readonly TransformedProperty<DocumentInfo, bool> _isEmpty;

        public abstract IdentifiersState PrimaryIdentifiersState { get; }

        public abstract void SetPrimaryIdentifiersState(
            IdentifiersState state,
            bool setTravellingIdentifiers);

        public abstract string PrimaryTicker { get; }

        #endregion
        #endregion

        #region Constants

        /// <summary>
        /// The Currency Id Property name
        /// </summary>
        public const string CurrencyPropertyName = "Currency";

        /// <summary>
        /// The TopPanelEnabled Property name
        /// </summary>
        public const string TopPanelEnabledPropertyName = "TopPanelEnabled";

        /// <summary>
        /// The IsRightPanelOpen Property name
        /// </summary>
        public const string RightPanelPluginEnabledPropertyName = "IsRightPanelEnabled";

        /// <summary>
        /// The StartDate Property name
        /// </summary>
        public const string StartDatePropertyName = "StartDate";

        /// <summary>
        /// The EndDate Property name
        /// </summary>
        public const string EndDatePropertyName = "EndDate";

        /// <summary>
        /// The Plots property name
        /// </summary>
        public const string PlotsPropertyName = "Plots";

        /// <summary>
        /// The Calendar property name
        /// </summary>
        public const string CalendarPropertyName = "Calendar";

        /// <summary>
        /// The HistoricalCalendar property name
        /// </summary>
        public const string HistoricalCalendarPropertyName = "HistoricalCalendar";

        /// <summary>
        /// The AlternatingBackground Property name
        /// </summary>
        public const string AlternatingBackgroundPropertyName = "AlternatingBackground";

        /// <summary>
        /// The Label
        /// </summary>
        public string Label
        {
            set
            {
                _label = value;
                // The event carries the chart Name, not the new label text. It is raised on every
                // assignment, even when the value is unchanged.
                this.RaiseChartEvent(new LabelChangeEventArgs(this.Name));
            }

            get
            {
                return _label;
            }
        }

        /// <summary>
        /// The DoesUserWantTopPanelOpen property name
        /// </summary>
        public const string DoesUserWantTopPanelOpenPropertyName = "DoesUserWantTopPanelOpen";

        /// <summary>
        /// The CanTopPanelOpen property name
        /// </summary>
        public const string CanTopPanelOpenPropertyName = "CanTopPanelOpen";

        public const string ChartDocumentInfoPropertyName = "ChartDocumentInfo";
        public const string CanAcceptIdentifersPropertyName = "CanAcceptIdentifiers";
        public const string IsEmptyPropertyName = "IsEmpty";
        public const string ChartTypeBehaviorPropertyName = "ChartTypeBehavior";

        /// <summary>
        /// The unique name of a specific ICS_ChartTypeBehavior object.
        /// </summary>
        public const string ChartTypeBehaviorKeyPropertyName = "ChartTypeBehaviorKey";

        /// <summary>
        /// The property name for the Chart Template's Name
        /// </summary>
        public const string NamePropertyName = "Name";

        /// <summary>
        /// The public name of the property that indicates which data ids should be requested by default
        /// </summary>
        public const string DefaultEnabledDataIdsPropertyName = "DefaultEnabledDataIds";

        /// <summary>
        /// The public name of the property that is set to the ZoomPlot if it exists or null otherwise.
        /// </summary>
        public const string ZoomPlotPropertyName = "ZoomPlot";

        public const string IsPrePostTradingEnabledPropertyName = "IsPrePostTradingEnabled";
        public const string SupportsComparisonPropertyName = "SupportsComparison";
        public const string FillEmptyBinsPropertyName = "FillEmptyBins";
        public const string PrimaryYAxisPositionPropertyName = "PrimaryYAxisPosition";
        public const string ChartIdPropertyName = "ICS_CHART_ID";

        #endregion

        #region FIELD SIZE


        #endregion

        #region Fields

        public IDictionary<string, int> DecimalPrecision = new Dictionary<string, int>();

        private readonly ObservableProperty<ChartCurrencyResolver> _currency;
        private readonly ObservableProperty<string> _calendar;
        private readonly ObservableProperty<string> _homeExchange;
        private readonly ObservableProperty<bool> _isTypeAheadPrimaryOnly;
        private readonly ObservableProperty<TimeZoneInfo> _timeZone;

        private static int _chartChannelIdCounter;
        private readonly ObservableProperty<int> _chartChannelId;
        private readonly ComputedProperty<ZoomPlot> _zoomPlot;
        protected readonly ObservableCollectionProperty<ICS_Plot> _plots;
        protected readonly ComputedProperty<bool> _isTopPanelEnabled;
        protected readonly ComputedProperty<bool> _supportsComparison;
        private readonly ObservableProperty<bool> _doesUserWantTopPanelOpen;
        private readonly ObservableCollectionProperty<string> _defaultEnabledOptionalDataIds;
        private readonly ObservableProperty<bool> _canOpenTopPanel;
        private readonly ComputedProperty<bool> _canAcceptIdentifiers;
        protected readonly ObservableCollectionProperty<ICS_Series> _seriesObjects;
        internal IcsDataList _icsDataObjects;

        internal Dictionary<String, System.Collections.Generic.List<ICS_Annotation> > m_mAnnotations;

        protected bool m_bChartIsBuilt = false;

        private bool m_bOverriddenlXLabel = false;

        private string _label;
        private bool _queueUpdateDrawings;
        private readonly ObservableProperty<YAxisPosition> _primaryYAxisPosition;
        private readonly ObservableProperty<string> _chartTypeBehaviorKey;
        private readonly ObservableProperty<ChartBehavior> _chartTypeBehavior;
        private PlotDefinition _plotDefinitionDefault;
        private readonly ObservableProperty<AlternatingBackgroundData> _alternatingBackground;

        [Obsolete]
        private Dictionary<string, ICS_CompSeries> _deprecatedCompDictionaryDoNotUse;

        private readonly ObservableProperty<EndOfLineLabelsType> _endOfLineLabelsMode;
        private readonly ObservableProperty<StatsDisplayType> _statsDisplayMode;
        private readonly ObservableProperty<LabelPosition> _labelPos;

        // Change events

        public event Action PrimaryPlotDeleted;
        #endregion

        #region Abstract Members

        /// <summary>
        /// This loads the chart from the template. Some parts of it deserialize immediately and
        /// some parts are simply stored for use later.
        /// </summary>
        /// <param name="xml_in">The template text</param>
        /// <param name="state">The state of the chart controller</param>
        /// <param name="chartingFeatureCollection"></param>
        /// <param name="isPrototypeTemplate">
        /// Whether this is a prototype template - defaults to false
        /// </param>
        /// <returns>A bool indicating whether the load was successful or not</returns>
        public abstract bool LoadTemplate(
            string xml_in,
            IChartStateSnapshot state,
            ChartingFeatureCollection chartingFeatureCollection,
            bool isPrototypeTemplate = false);

        public abstract ExcelConnectData GetExcelConnectData();

        protected abstract string GetTemplateImpl(
            bool wantValidAG,
            ChartingFeatureCollection chartingFeatureCollection);

        public abstract ChartType GetChartType();

        public abstract IXAxis XAxis { get; set; }

        /// <summary>
        /// Determines whether this chart supports a zoom plot.
        /// </summary>
        /// <returns>True if the zoom plot is supported, and false otherwise.</returns>
        public abstract bool SupportsZoomPlot();

        /// <summary>
        /// Give the Chart the chance to override backspace usage and delete any selected discrete drawing
        /// </summary>
        /// <returns>
        /// Returns true if it did its own thing.  Returns false if there was no drawing selected or if unsupported chart type.
        /// </returns>
        public abstract bool HandleDeleteKey();

        #endregion

        #region Properties

        internal virtual ITopPanelPlugin TopPanelPlugin
        {
            get
            {
                // Each read returns a new plugin instance. Subclasses override this property to
                // supply a real top panel plugin.
                return new NoTopPanelPlugin();
            }
        }


        public virtual string AlignmentAxisDescription()
        {
            return "Date";
        }

        public virtual bool SuportsSeriesLevelTransformations()
        {
            return false;
        }

        internal bool ZoomPlotEnabled
        {
            get
            {
                // The zoom plot counts as enabled whenever the computed ZoomPlot value is not
                // null.
                return ZoomPlot != null;
            }
        }

        /// <summary>
        /// Enables the ZoomPlot by either adding a new one or returning the existing one.
        /// </summary>
        /// <returns>The ZoomPlot.</returns>
        public ICS_Plot EnableZoomPlot()
        {
            // This makes the call idempotent. A second call returns the existing zoom plot and
            // never adds another one.
            if (ZoomPlotEnabled)
            {
                return ZoomPlot;
            }

            // The zoom plot is created without taking over identifiers from other plots.
            ICS_Plot zoomPlot = AddNewPlot("Zoom Plot", forceRefresh: false);
            
            return zoomPlot;
        }

        /// <summary>
        /// Disables the ZoomPlot by deleting the ZoomPlot if it exists.
        /// </summary>
        public void DisableZoomPlot()
        {
            // Does nothing when no zoom plot exists.
            if (!ZoomPlotEnabled)
            {
                return;
            }

            if (ZoomPlot != null)
            {
                DeletePlot(ZoomPlot.Name);

                // After the zoom plot is deleted, only properties are refreshed.
                UpdatePropertiesOnly();
            }
        }

        private readonly Predicate<ICS_Plot> _isZoomPlotSelector;

        /// <summary>
        /// Gets the ZoomPlot if it exists.
        /// </summary>
        public ZoomPlot ZoomPlot
        {
            get
            {
                return _zoomPlot.Value;
            }
        }

        /// <summary>
        /// Gets the Plots.
        /// </summary>
        public ReadOnlyObservableCollection<ICS_Plot> Plots
        {
            get { return _plots.Value; }
        }

        /// <summary>
        /// Gets a value indicating whether the TopPanel is enabled or not.
        /// </summary>
        public bool IsTopPanelEnabled
        {
            get { return _isTopPanelEnabled.Value; }
        }

        /// <summary>
        /// Gets a value indicating whether this chart supports comparison mode or not.
        /// </summary>
        public bool SupportsComparison
        {
            get { return _supportsComparison.Value; }
        }

        #region Event Handlers

        private void OnSupportsComparisonChanged(object sender, ValueChangedEventArgs<bool> args)
        {
        }

        #endregion

        protected virtual void OnTopPanelEnabledPropertyChanged(
            object sender,
            ValueChangedEventArgs<bool> args)
        {
        }

        /// <summary>
        /// Indicates whether the user wants the TopPanel open or not.
        /// </summary>
        public bool DoesUserWantTopPanelOpen
        {
            get { return _doesUserWantTopPanelOpen.Value; }
            set
            {
                _doesUserWantTopPanelOpen.Value = value;
                // The value is stored both in the chart property and in the controller state, so
                // the two stay in step.
                StateWrapper.DoesUserWantTopPanelOpen = value;
            }
        }

        //This is to track which data that is added by default. This is applicable only for series and plots that do not sync with Pricing data type selection. This is not the current list of optional data.
        public ISet<string> DefaultEnabledOptionalDataIds
        {
            // Returns a new set built on every call. Changing the returned set does not change the
            // chart. Use SetDefaultEnabledOptionalDataId for changes.
            get
            {
                return new HashSet<string>(_defaultEnabledOptionalDataIds.Value);
            }
        }

        /// <summary>
        /// Adds toSet to, or removes it from, the default-enabled ids. Then every data item from
        /// that source is brought in line across all plots and series. An item is forced out of the
        /// data grid exactly when isOn is false. requiresUpdate is true only if at least one item
        /// actually flipped.
        /// </summary>
        public void SetDefaultEnabledOptionalDataId(string toSet, bool isOn, out bool requiresUpdate)
        {
            if (isOn)
            {
                // Adding an id that is already present, or removing one that is absent, still goes
                // on to walk every data item.
                _defaultEnabledOptionalDataIds.Add(toSet);
            }
            else
            {
                // RemoveWhere drops every entry equal to toSet, so duplicates in the collection
                // are cleared in one call.
                _defaultEnabledOptionalDataIds.RemoveWhere(val => (val == toSet));
            }

            bool hasChangedData = false;
            foreach (var plot in Plots)
            {
                foreach (var series in plot.Series)
                {
                    foreach (ICS_Data data in series.DataGroup.DataSet)
                    {
                        // Null entries in the data set are skipped. The IsForcedOutOfDataGrid ==
                        // isOn test picks only the items whose state disagrees with the requested
                        // setting. Items that already match are left alone and do not count as a
                        // change.
                        if (data != null && data.GetDataSourceId() == toSet && data.IsForcedOutOfDataGrid == isOn)
                        {
                            data.IsForcedOutOfDataGrid = !isOn;
                            // A removal event is raised only for items that were just forced out
                            // of the grid. Items brought back into the grid raise no event here.
                            if(data.IsForcedOutOfDataGrid)
                            {
                                RaiseChartEvent(new DataRemovedEventArgs(data.Y.Name));
                            }
                            hasChangedData = true;
                        }
                    }
                }
            }
            requiresUpdate = hasChangedData;
        }

        /// <summary>
        /// Property indicating if the user can open the top panel.
        /// </summary> 
        public bool CanOpenTopPanel
        {
            get { return _canOpenTopPanel.Value; }
            protected set { _canOpenTopPanel.Value = value; }
        }

        /// <summary>
        /// Indicates if the chart accepts new identifiers.
        /// </summary> 
        public bool CanAcceptIdentifiers
        {
            get { return _canAcceptIdentifiers.Value; }
        }

        /// <summary>
        /// Tells the chart to update the state of the CanOpenTopPanel property.
        /// </summary>
        protected void SetCanOpenTopPanel()
        {
            // Called to refresh CanOpenTopPanel after something its computation depends on has
            // changed. The protected setter means only the chart itself can change the value.
            CanOpenTopPanel = ComputeCanOpenTopPanel();
        }

        /// <summary>
        /// Determines whether or not the chart actually supports a top window.
        /// </summary>
        /// <returns>true if the chart supports the top window, otherwise false.</returns>
        protected virtual bool ComputeCanOpenTopPanel()
        {
            // A TopPanelPlugin value of 0 on the chart type behavior means no top panel can be
            // opened. Subclasses may override this rule.
            return ChartTypeBehavior.TopPanelPlugin != 0;
        }

        /// <summary>
        /// Adds a new series to the chart.  It is used to keep track of all the series that are constructed by a ICS_Plot object.
        /// </summary>
        /// <param name="series">The series to be added.</param>
        internal void AddSeries(ICS_Series series)
        {
            // Every series that a plot constructs is registered here, so the chart holds one list
            // of all series across its plots.
            _seriesObjects.Add(series);
        }

        /// <summary>
        /// Internal access to the list of series.
        /// </summary>
        internal NotifyingReadOnlyObservableCollection<ICS_Series> SeriesObjects
        {
            get
            {
                return _seriesObjects.Value;
            }

            set
            {
                // Assigning a collection replaces the whole contents of the series list instead of
                // appending to it.
                _seriesObjects.Reset(value);
            }
        }

        #endregion
     
        /// <summary>
        /// handles right panel events and sends to registered plugins
        /// </summary>
        public DataViewPluginProcessor DataViewProcessor { get; private set; }

        public AttributesManager ObjectAttributes { get; private set; }

        #region Properties

        public event EventHandler<ICS_ChartEventArgs> IcsChartEventRaised;

        protected ControllerStateWrapper StateWrapper
        {
            get
            {
                return _state.Wrapper;
            }
        }

        #region RightPanelPlugin
        public virtual bool IsRightPanelPluginEnabled
        {
            get { return _isRightPanelPluginEnabled.Value; }
            // Setting this updates three places in order: the property, the controller state, and
            // the data view plugins, which are told about the new visibility.
            set
            {
                _isRightPanelPluginEnabled.Value = value;
                StateWrapper.DataViewOpen = value;
                DataViewProcessor.SignalOnDataViewVisibility(value);
            }
        }

        private readonly ObservableProperty<bool> _isRightPanelPluginEnabled;

        #endregion

        #region Implementation of ISingleDimensionAttributes

        #region StartDate and EndDate

        private readonly BoundProperty<ContextRelativeDate> _StartDate;
        private readonly BoundProperty<ContextRelativeDate> _EndDate;

        #region StartDate

        /// <summary>
        /// The start date, like the end date below, is owned by the period manager. The chart only
        /// forwards reads and writes to it.
        /// </summary>
        public virtual ContextRelativeDate StartDate
        {
            get { return _periodManager.StartDate; }
            protected set { _periodManager.SetStartDate(value); }
        }

        #endregion

        #region EndDate

        public virtual ContextRelativeDate EndDate
        {
            get { return _periodManager.EndDate; }
            protected set { _periodManager.SetEndDate(value); }
        }

        #endregion

        #endregion

        #region Frequency

        private readonly BoundProperty<FrequencySetting> _frequency;
        private readonly ObservableProperty<string> _historicalModeCalendar;
        private readonly ObservableProperty<bool> _isPrePostTradingEnabled;
        private readonly ObservableProperty<FdsStatsSeriesFdsChartPropertyInfo> _fdsStatsSeriesPropertyInfo;
        private readonly ObservableProperty<bool> _fillEmptyBins;
        #endregion
        #endregion

        /// <summary>
        /// Subclasses that override this should still call the base method, so that the data view
        /// processor is disconnected.
        /// </summary>
        public virtual void DisconnectEvents()
        {
            DataViewProcessor.DisconnectEvents();
        }
 
        private void TellChildrenToRecalcFreq()
        {
            ForEachSeriesDo(series => series.ReevaluateFrequency());
        }        

        private readonly ChartPeriodManager _periodManager;

        #region Filling Empty Bins

        public bool FillEmptyBins
        {
            get { return _fillEmptyBins.Value; }
            set { _fillEmptyBins.Value = value; }
        }

        #endregion

        #region Frequency

        public virtual FrequencySetting Frequency
        {
            get
            {
                return _periodManager.Frequency;
            }

            // Drawings are queued for update before the period manager changes. The auto frequency
            // is then recalculated against the new setting. Listeners are notified only after
            // that, so they read the updated values.
            set
            {
                QueueUpdateDrawings();
                
                _periodManager.SetFrequency(value);

                RecalculateAutoFrequency();
                
                OnPropertyChanged(FrequencyPropertyName);
                // Any active draw-select tool is turned off after every frequency assignment, even
                // when the same value is assigned again.
                GetDrawingToolsManager()
                    .DeactivateDrawingTool(DrawingTools.DrawingToolsDrawSelectTool);
            }
        }

        public FrequencySetting AutomaticFrequency
        {
            get
            {
                return _periodManager.CalculateAutoFrequency();
            }
        }

        public string HistoricalModeCalendar
        {
            get { return _historicalModeCalendar.Value; }
            set { _historicalModeCalendar.Value = value; }
        }

        public bool IsPrePostTradingEnabled
        {
            get { return _isPrePostTradingEnabled.Value; }
            set
            {
                _isPrePostTradingEnabled.Value = value;
                ApplyEffectiveIsPrePostTradingEnabledToDataFetcher();
            }
        }

        /// <summary>
        /// Data is fetched outside regular hours only when the user turned pre/post trading on and
        /// the frequency is not Historical. For example, with the flag on and a Historical
        /// frequency, SetIsOffHour receives false.
        /// </summary>
        private void ApplyEffectiveIsPrePostTradingEnabledToDataFetcher()
        {
            var effectiveValue =
                IsPrePostTradingEnabled &&
                    Frequency.Type != FrequencyType.Historical;

            _state.DataFetcher.SetIsOffHour(effectiveValue);
        }

        /// <summary>
        /// Runs when the frequency property changes. The calendar is switched first. Then the stats
        /// series info learns the new frequency type. Last, the off-hour flag is recomputed,
        /// because it depends on the frequency type as well as on IsPrePostTradingEnabled.
        /// </summary>
        private void OnFrequencyChange(   object sender,
                                          ValueChangedEventArgs<FrequencySetting> args)
        {
            // Daily frequency supports only the local calendar. Switching to Daily always forces
            // Calendar to "LOCAL".
            if (args.NewValue.Type == FrequencyType.Historical)
            {
                //The Daily frequency only supports the Local Calendar. When user switch to Daily from an older frequency, we need to switch to the Local Calendar
                Calendar = "LOCAL";

            }
            else if (args.NewValue.Type == FrequencyType.Historical)
            {
                // In Historical mode the chart calendar follows HistoricalModeCalendar. A later
                // change to HistoricalModeCalendar does not update Calendar until the frequency
                // changes again.
                Calendar = HistoricalModeCalendar;
            }

            FDSStatsSeriesPropertyInfo.SetFrequencyType(args.NewValue.Type);

            // This call is needed here as well as in the IsPrePostTradingEnabled setter. Without
            // it, switching into or out of Historical would leave the data fetcher with a stale
            // off-hour setting.
            ApplyEffectiveIsPrePostTradingEnabledToDataFetcher();
        }

        /// <summary>
        /// The period-change hook runs before drawings are queued for update, so subclass changes
        /// made in the hook are picked up by the drawing update.
        /// </summary>
        public void CheckAndChangeIndexOnPeriodChange()
        {
            HandlePeriodChange();

            QueueUpdateDrawings();
        }

        /// <summary>
        /// Provides an opportunity for chart type plugins to hook into a "HandlePeriodChange" event
        /// </summary>
        /// 
        public virtual void HandlePeriodChange()
        { }

        public FdsStatsSeriesFdsChartPropertyInfo FDSStatsSeriesPropertyInfo
        {
            get
            {
                return _fdsStatsSeriesPropertyInfo.Value;
            }
        }

        internal DateSpan ComputeCurrentDateRange()
        {
            return _periodManager.ComputeCurrentDateRange();
        }
        
        #endregion

        #endregion

        private readonly AxisFactory _axisFactory;

        public AxisFactory AxisFactory
        {
            get { return _axisFactory; }
        }

        private readonly ObservableProperty<string> _name;

        public string Name
        {
            get { return _name.Value; }
            set { _name.Value = value; }
        }
    }
}
