using BelreVo.Platform.Application.ICS.General;
using BelreVo.Platform.Application.ICS.IcsChartTemplateLib;
using BelreVo.Platform.Application.ICS.Model.Documents;
using System.Collections.Generic;
using System.Diagnostics.Contracts;
using System.Linq;

namespace BelreVo.Platform.Application.ICS.Model.TemplatizerHelpers
{
    /// <summary>
    /// This class will be used to implement what's common when populating a chart with a standard template
    /// </summary>
    /// <typeparam name="TTemplate">Standard Chart Template.</typeparam>
    /// <typeparam name="TChart">Standard Chart.</typeparam>
    public abstract class StandardChartPopulator<TTemplate, TChart> : ChartPopulatorBase<TTemplate, TChart>
        where TTemplate : ChartTemplate
        where TChart : ICS_Chart
    {
        #region Constructors

        /// <summary>
        /// Initializes a new instance of the <see cref="StandardChartPopulator{TTemplate,TChart}" /> class.
        /// </summary>
        /// <param name="state">A reference to the ICS State.</param>
        /// <param name="chart">A reference to the Chart we are loading the Template into.</param>
        /// <param name="chartTemplate">A reference to the Chart Template we are loading into the Chart.</param>
        /// <param name="chartingFeatureCollection">Features the ICSX file has or does not have.</param>
        /// <param name="isPrototypeTemplate">Whether or not the current template is an ICSX prototype template.</param>
        protected StandardChartPopulator(ICS_State state, TChart chart, TTemplate chartTemplate, ChartingFeatureCollection chartingFeatureCollection, bool isPrototypeTemplate)
            : base(state, chart, chartTemplate, chartingFeatureCollection, isPrototypeTemplate)
        {
        }

        #endregion Constructors

        #region ChartPopulatorBase Override

        internal override void PopulateChart(
            out IList<CustomAnnotationMetadata> customAnnotations,
            IEnumerable<string> tickersToGroupForMetadata)
        {
            Contract.Requires(tickersToGroupForMetadata != null);

            // Trigger and kick off a fetch for data from the service.
            QueueTickerMetadataRequest(tickersToGroupForMetadata);

            customAnnotations = new List<CustomAnnotationMetadata>();
            // unconditionally set the primary YAxis Position
            PopulatePrimaryYAxisPosition();
            PopulateChartReport();
            SetChartTypeBehavior();
            SetSeriesProperties();
            SetChartAttributes();
            MapIcsVariables();

            // Map fds chart variables
            SetFdsVariables();
            AddFdsProperties();
            // Legacy variables are handled after the FDS properties are read and before data
            // objects are added, which throw if a data child refers to a series that is not in
            // chart.data.
            HandleLegacyVariables();
            // Any Template upgrade to or within ICS objects should be handled within this method.
            UpgradeIcsObjectBeforeAdding();

            IList<SeriesDrawingData> tools = GetSeriesDrawingToolsFromTemplate();
            // Same version rule as the spread chart: 6.5 and any later version, 7.0 included,
            // take the template-data path.
            AddChartDataObjects(tools);

            SetChartXAxis();
            // this must occur after the AddFdsProperties() invokation since
            // it relies on the FdsChartHierarchyAndSeriesToDataMap and the
            // variables related to Y1/Y2 IsRightSide
            // (AddFdsProperties -> FdsChartPropertiesParser.Parse(...))
            // we need this here since "PopulateSeries" also relies on this
            SetEndOfLineLabels();          
            // use old list as reference for creating series and set the id-series mapping
            AddAllSeries(tools, customAnnotations);
            // Plots are added after the series, so each series already exists when its plot is
            // built.
            AddAllPlots();
            AddAnnotations();
            AddCompositeOptions();
            // The identifiers state is set after series and plots exist, so its listeners see a
            // fully built chart.
            SetPrimaryIdentifierState();
            SetChartDates();
            InitializePlots();
            SetChartFrequency();
            SetPrePostTrading();
        }

        #endregion ChartPopulatorBase Override

        #region Patch Methods - remove contents when we no longer care about maintaining

        /// <summary>
        /// Even though there is a try catch for adding data, it still throws an exception if there is a series one
        /// of the data children refers to that is not in chart.data.
        /// </summary>
        protected virtual void HandleLegacyVariables()
        {
        }

        #endregion

        #region Chart Data Objects

        /// <summary>
        /// Use the con file to add data objects to the chart.
        /// </summary>
        /// <param name="seriesDrawingData">Used by AddIcsDataUsingFdsChartTemplate.</param>
        protected void AddChartDataObjects(IEnumerable<SeriesDrawingData> seriesDrawingData)
        {
            // will retain this behavior for now
            if (_chartTemplate.Version.Major > 6 || (_chartTemplate.Version.Major == 6 && _chartTemplate.Version.Minor >= 5))
            {
                AddIcsDataUsingFdsChartTemplate(seriesDrawingData);

                // ICS Variables for annotations are contained in chart.data, but not in Chart.DataPrioritized.
                // Therefore, we need to use chart.data in order to set values for these varaibles.
                List<ChartData> dataFromChartData = _chartTemplate.Chart.Data.Where(data => TemplatizerUtils.IsAnnotation(data.Id)).ToList();
                var fdsChartToDataMap = GenerateIdsForDataUpgrade(_icsVariableMap, FdsChartHierarchyAndSeriesToDataMap, dataFromChartData);

                CycleThroughFdsChartDataAndCreateIcsData(seriesDrawingData, dataFromChartData, fdsChartToDataMap);
            }
            else
            {
                List<ChartData> dataFromChartDataPrioritized = _chartTemplate.Chart.DataPrioritized.ToList();
                var fdsChartToDataMap = GenerateIdsForDataUpgrade(_icsVariableMap, FdsChartHierarchyAndSeriesToDataMap, dataFromChartDataPrioritized);

                CycleThroughFdsChartDataAndCreateIcsData(seriesDrawingData, dataFromChartDataPrioritized, fdsChartToDataMap);
            }
        }

        #endregion Chart Data Objects

        #region Series

        /// <summary>
        /// Set the list of series for this chart.
        /// </summary>
        /// <param name="tools">The list of series drawing tools.</param>
        /// <param name="customAnnotations">Custom Annotations.</param>
        protected void AddAllSeries(IList<SeriesDrawingData> tools, IList<CustomAnnotationMetadata> customAnnotations)
        {
            foreach (var icsRead in GetSeriesThatCanBeDeserialized())
            {
                // Make sure that we're using the right Primary Ticker 
                // (i.e. the one connected to the Primary IdentifiersWell). 
                icsRead.Ticker = _chart.PrimaryTicker;

                AddSeries(icsRead, tools, customAnnotations, false);
            }
        }

        #endregion

        #region IdentifiersWell

        /// <summary>
        /// Set the Primary identifiers state from the values stored in ICS Variables.
        /// </summary>
        protected void SetPrimaryIdentifierState()
        {
            // compute the collection of identifiers
            IList<string> listParsedPrimaryTickers = new List<string>();
            IList<string> travellingList = new List<string>();

            foreach (PrimaryTicker ticker in _chartTemplate.PrimaryTickers)
            {
                listParsedPrimaryTickers.Add(ticker.Ticker);
                if (ticker.IsActive)
                {
                    travellingList.Add(ticker.Ticker);
                }
            }

            // When no primary ticker is marked active, the first one travels; an empty template
            // leaves both lists empty.
            if (!travellingList.Any() && listParsedPrimaryTickers.Any())
            {
                travellingList.Add(listParsedPrimaryTickers.First());
            }

            // compute state and set it in chart
            SetPrimaryIdStateFromTemplateIdsAndTravellingIds(new IdentifiersState(listParsedPrimaryTickers, travellingList));
            SetSyncMode();
            SetIsIdLocked(_chartTemplate);
        }

        #endregion IdentifiersWell
    }
}
