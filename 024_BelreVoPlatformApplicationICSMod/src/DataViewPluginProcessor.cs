/*
 * Connects a chart to a data-view (report grid) plugin in both directions. Chart events are turned
 * into processor events that go to the PluginDispatcher, and view-model events from the dispatcher
 * are turned into changes on the chart. The constructor wires up both directions and
 * DisconnectEvents undoes that wiring. Most chart events are dropped while _state.DataViewOpen is
 * false. Which data belongs in the grid is decided by IsDataValidForDataGrid, through
 * GetAllGridDataObjects, and data is looked up by its Y or X name.
 */
namespace BelreVo.Platform.Application.ICS.Model
{
    using System;
    using System.Collections.Generic;
    using System.Diagnostics.Contracts;
    using System.Linq;

    using BelreVo.Platform.Application.ICS.Model.ReportView;

    using BelreVo.Platform.Application.ICS.General;
    using BelreVo.Platform.Application.ICS.General.ChartEventArgs;
    using BelreVo.Platform.Application.ICS.General.DataViewPlugin;
    using BelreVo.Platform.Application.ICS.General.DataViewPlugin.EventArgs;
    using BelreVo.Platform.Application.ICS.General.IcsPluginFramework;

    using BelreVo.Platform.Application.ICS.Model.ChartBasicObjects;
    using BelreVo.Platform.Application.ICS.Model.ChartBasicObjects.Data;

    public class DataViewPluginProcessor : Processor
    {
        private readonly ICS_Chart _chart;
        private readonly PluginDispatcher _pluginDispatcher;
        /// <summary>
        /// Shared controller state; only its DataViewOpen flag is read here, to decide whether grid
        /// updates are sent.
        /// </summary>
        private ControllerStateWrapper _state;

        public DataViewPluginProcessor(PluginDispatcher pluginDispatcher, ICS_Chart chart, ControllerStateWrapper state)
        {
            if (chart == null)
            {
                throw new ArgumentNullException("Tried to initialize the DataViewPluginProcessor with a null chart");
            }
            if (pluginDispatcher == null)
            {
                throw new ArgumentNullException("Tried to initialize the DataViewPluginProcessor with a null pluginDispatcher");
            }
            if (state == null)
            {
                throw new ArgumentNullException("Tried to initialize the DataViewPluginProcessor with a null state");
            }

            _chart = chart;
            _pluginDispatcher = pluginDispatcher;
            _state = state;

            // Registers, in the base Processor's HandledEventTypes collection, the view-model
            // event types this processor accepts from the dispatcher.
            this.HandledEventTypes.Add(typeof(DataViewModelEventArgs));
            this.HandledEventTypes.Add(typeof(DeleteSeriesDataViewModelEventArgs));
            this.HandledEventTypes.Add(typeof(SetSeriesVisiblityEventArgs));
            this.HandledEventTypes.Add(typeof(ModifyAxisEventArgs));
            this.HandledEventTypes.Add(typeof(RequestRefreshEventArgs));
            this.HandledEventTypes.Add(typeof(ToggleReportViewOptionalDataEventArgs));

            // Must run before the ClearDataEventArgs below, because the dispatcher only receives
            // processor events once AttatchEvents has subscribed it to ProcessorEvent.
            this.AttatchEvents();

            // An open data view may still show rows from earlier, so it is emptied straight away.
            if (this._state.DataViewOpen)
            {
                this.RaiseProcessorEvent(this, new ClearDataEventArgs());
            }
        }

        /// <summary>
        /// Makes three subscriptions, each of which DisconnectEvents removes again.
        /// </summary>
        private void AttatchEvents()
        {
            this.ProcessorEvent += _pluginDispatcher.HandleProcessorEvent;
            _pluginDispatcher.ViewModelEvent += this.HandleViewModelEvent;
            _chart.IcsChartEventRaised += OnChartEvent;
        }

        public void DisconnectEvents()
        {
            // Raised before unsubscribing so that the dispatcher still receives the clear request.
            this.RaiseProcessorEvent(this, new ClearDataEventArgs());
            this.ProcessorEvent -= _pluginDispatcher.HandleProcessorEvent;
            _pluginDispatcher.ViewModelEvent -= this.HandleViewModelEvent;
            _chart.IcsChartEventRaised -= OnChartEvent;
        }

        public void OnChartEvent(object sender, ICS_ChartEventArgs args)
        {
            // Handled before the DataViewOpen check, so newly added data whose source id is in
            // DefaultEnabledOptionalDataIds is let into the grid even while the view is closed;
            // the lookup uses the Y name only.
            if (args is DataAddedEventArgs)
            {
                var dataName = ((DataAddedEventArgs)args).DataName;
                var data = _chart._icsDataObjects.FirstOrDefault(d => d.Y.Name == dataName);
                if (data == null)
                {
                    return;
                }

                if (_chart.DefaultEnabledOptionalDataIds.Contains(data.GetDataSourceId()))
                {
                    data.IsForcedOutOfDataGrid = false;
                }
            }

            // Every case below changes the grid, so nothing below runs while the view is closed.
            if (!_state.DataViewOpen)
            {
                return;
            }

            if (args is DataUpdatedEventArgs)
            {
                this.OnICSDataUpdate(((DataUpdatedEventArgs)args));
            }
            else if (args is DataRemovedEventArgs)
            {
                var dataName = ((DataRemovedEventArgs)args).DataName;
                this.RaiseProcessorEvent(
                    this,
                    new DeleteDataEventArgs(dataName));
            }
            else if (args is SeriesAxisChangedEventArgs)
            {
                var seriesName = ((SeriesAxisChangedEventArgs)args).SeriesName;
                var series = _chart.GetSeries(seriesName);
                // Drawing series are never re-axised in the grid; the null check follows because a
                // null series is not a DrawingSeries.
                if (series is DrawingSeries)
                {
                    return;
                }

                if (series == null)
                {
                    return;
                }

                var primaryData = series.GetDefaultPrimaryDataSource();
                if (primaryData == null)
                {
                    return;
                }

                // Collects the column names that move with the series: the primary X and Y names,
                // plus the Y names of the series' other grid data. Union removes duplicates, so
                // primary names "T","P" with child Y names "P","V" give ["T","P","V"].
                var set = new List<string> { primaryData.X.Name, primaryData.Y.Name };

                var childrenDataset = this.GetAllChildrenOfSeries(seriesName)
                    .Where(data => primaryData != data)
                    .Select(data => data.Y.Name);

                var dataSet = set.Union(childrenDataset).ToList();
                if (!dataSet.Any())
                {
                    return;
                }

                this.RaiseProcessorEvent(
                            this,
                            new AxisChangeEventArgs(dataSet, series.GetSelectedAxis()));
            }
            else if (args is LabelChangeEventArgs)
            {
                // The label event's ObjectName is used as the series name in the lookup.
                var label = ((LabelChangeEventArgs)args).ObjectName;
                var series = _chart.GetSeries(label);

                if (series == null)
                {
                    return;
                }

                // Assume no compare series yet
                var primaryData = series.GetDefaultPrimaryDataSource();
                if (primaryData == null)
                {
                    return;
                }

                // Because the primary data source is passed, CreateReportViewTitle takes its
                // unresolved-title branch when that data's Parent is this series.
                this.RaiseProcessorEvent(
                    this,
                    new SeriesParentNameChangeEventArgs(primaryData.Y.Name, this.CreateReportViewTitle(series.GetDefaultPrimaryDataSource())));
            }
            else if (args is ChartUpdateFinshEventArgs)
            {
                this.HandleChartUpdateEnd();
            }
            else if (args is SeriesDataPointsChangedEventArgs)
            {
                // A Merge sends the change itself so the table can be patched, a Replace rebuilds
                // the whole table from the chart, and any other operation is ignored.
                SeriesDataPointsChangedEventArgs seriesPointsChanged = args as SeriesDataPointsChangedEventArgs;

                if (seriesPointsChanged.DataOperation == DataOperationType.Merge)
                {
                    this.RaiseProcessorEvent(this, new MergeTableEventArgs(_chart, seriesPointsChanged));
                }
                else if (seriesPointsChanged.DataOperation == DataOperationType.Replace)
                {
                    this.RaiseProcessorEvent(this, new ReplaceTableEventArgs(_chart));
                }
            }
        }

        /// <summary>
        /// Rebuilds the whole grid table from the chart's current state.
        /// </summary>
        private void HandleChartUpdateEnd()
        {
            this.RaiseProcessorEvent(this, new ReplaceTableEventArgs(_chart));
        }

        /// <summary>
        /// Branches on the concrete event type; a refresh request is handled like the grid opening,
        /// and unmatched types are ignored.
        /// </summary>
        public override void HandleViewModelEvent(object sender, ViewModelEventArgs e)
        {
            if (e is DeleteSeriesDataViewModelEventArgs)
            {
                this.OnSeriesDelete((DeleteSeriesDataViewModelEventArgs)e);
            }
            else if (e is SetSeriesVisiblityEventArgs)
            {
                this.OnSetSeriesVisiblity((SetSeriesVisiblityEventArgs)e);
            }
            else if (e is ModifyAxisEventArgs)
            {
                this.OnModifyAxis((ModifyAxisEventArgs)e);
            }
            else if (e is RequestRefreshEventArgs)
            {
                this.OnGridOpen();
            }
            else if (e is ToggleReportViewOptionalDataEventArgs)
            {
                this.OnToggleReportViewOptionalData((ToggleReportViewOptionalDataEventArgs)e);
            }
        }

        /// <summary>
        /// Only raises grid events; it does not change _state.
        /// </summary>
        public void SignalOnDataViewVisibility(bool isDataViewVisible)
        {
            if (isDataViewVisible)
            {
                this.OnGridOpen();
            }
            else
            {
                this.RaiseProcessorEvent(this, new ClearDataEventArgs());
            }
        }

        private void OnToggleReportViewOptionalData(ToggleReportViewOptionalDataEventArgs toggleReportViewOptionalArgs)
        {
            // Searches all chart data rather than just grid data, because data that has been
            // forced out of the grid must still be found to be toggled back in.
            ICS_Data data = _chart._icsDataObjects.Where(d => d.Y.Name == toggleReportViewOptionalArgs.ToToggle).FirstOrDefault();
            if (data == null)
            {
                return;
            }

            // When data becomes forced out, its column is deleted straight away; in both cases
            // _chart.Update() is then called to recompute.
            data.IsForcedOutOfDataGrid = !data.IsForcedOutOfDataGrid;
            if (data.IsForcedOutOfDataGrid)
            {
                this.RaiseProcessorEvent(
                    this,
                    new DeleteDataEventArgs(data.Y.Name));
            }
            
            _chart.Update();
        }

        /// <summary>
        /// Deletes each distinct series owning the named columns. Comparison series are skipped
        /// unless the event allows it, and they are removed through the price chart, so finding one
        /// on any other chart type throws.
        /// </summary>
        private void OnSeriesDelete(DeleteSeriesDataViewModelEventArgs deleteArgs)
        {
            foreach (var series in this.GetSeriesFromData(deleteArgs.DataNames))
            {
                if (series is ICS_CompSeries)
                {
                    if (!deleteArgs.CanDeleteComparisonSeries)
                    {
                        continue;
                    }

                    var priceChart = _chart as ICS_PriceChart;
                    if (priceChart == null)
                    {
                        throw new InvalidOperationException("A comp series was found on a non-price chart");
                    }

                    priceChart.RemoveCompSeries(series.Name);
                }
                else
                {
                    _chart.RemoveSeries(series.Name, true, false);
                }
            }
        }

        private void OnModifyAxis(ModifyAxisEventArgs modifyAxisArgs)
        {
            // GetSeriesFromData returns each series once, so a series with several named columns
            // changes axis only once.
            foreach (var series in this.GetSeriesFromData(modifyAxisArgs.DataNames))
            {
                _chart.ChangeAxis(series.Name, modifyAxisArgs.Axis);
            }
        }

        /// <summary>
        /// Records the hidden flag on every affected series, then raises a single chart refresh
        /// after the loop.
        /// </summary>
        private void OnSetSeriesVisiblity(SetSeriesVisiblityEventArgs showArgs)
        {
            foreach (var series in this.GetSeriesFromData(showArgs.DataNames))
            {
                series.UserHasHiddenSeries = !showArgs.Visible;
            }

            _chart.RaiseChartEvent(new RefreshALVATECChart());
        }

        /// <summary>
        /// True when the data is not among the parent's DataOnFdsChart, meaning it exists for the
        /// report view only.
        /// </summary>
        private static bool IsReportViewOnlyData(ICS_Data data, ICS_Series dataParent)
        {
            Contract.Requires(data != null);
            Contract.Requires(dataParent != null);

            var isReportViewOnlyData = !new HashSet<ICS_Data>(dataParent.DataOnFdsChart).Contains(data);
            return isReportViewOnlyData;
        }
        /// <summary>
        /// If any grid data exists only for the report view, a full chart Update is run; the loop
        /// stops at the first such data. Otherwise the table is rebuilt directly from current
        /// values.
        /// </summary>
        private void OnGridOpen()
        {
            var dataUpdated = false;
            foreach (var data in this.GetAllGridDataObjects())
            {
                if (data.IsDataValidForDataGrid() && IsReportViewOnlyData(data, data.GetSeriesParent()))
                {
                    dataUpdated = true;
                    break;
                }
            }

            // We always need to check if we have forced out of data grid data
            // because data recompute would also mean that different from point data
            // recompute would also happen which means we cannot rely on that to update the reportview
            if (dataUpdated)
            {
                _chart.Update();
            }
            else
            {
                this.HandleChartUpdateEnd();
            }
        }

        /// <summary>
        /// This handler only removes columns; valid data raises nothing here.
        /// </summary>
        private void OnICSDataUpdate(DataUpdatedEventArgs dataUpdateArgs)
        {
            var data = this.GetDataRef(dataUpdateArgs.DataName);
            // GetDataRef returns null for data that has become invalid for the grid, so a null
            // lookup means the column is removed.
            if (data == null || !data.IsDataValidForDataGrid())
            {
                this.RaiseProcessorEvent(
                            this,
                            new DeleteDataEventArgs(dataUpdateArgs.DataName));
            }
        }

        /// <summary>
        /// For a comparison series, the parent number comes from its primary series and the
        /// comparison number is its own; for example, comparison 3 on primary 1 in plot 2 gives (2,
        /// 1, 3, …). For other series the comparison number stays null. The plot number always
        /// comes from parentSeries itself.
        /// </summary>
        private static DataViewColumnSortValue CreateColumnSortValue(ICS_Series parentSeries, ICS_Data columnData)
        {
            if (parentSeries == null)
            {
                throw new ArgumentNullException("parentSeries");
            }

            var comparesieries = parentSeries as ICS_CompSeries;
            int parentSeriesNumber;
            int? comparesieriesnumber = null;
            var parentSeriesPlotnumber = parentSeries.PlotNumber;
            if (comparesieries != null)
            {
                parentSeriesNumber = comparesieries.PrimarySeries.SeriesNumber;
                comparesieriesnumber = comparesieries.SeriesNumber;
            }
            else
            {
                parentSeriesNumber = parentSeries.SeriesNumber;
            }

            return new DataViewColumnSortValue(parentSeriesPlotnumber, parentSeriesNumber, comparesieriesnumber, columnData.Y.Name, parentSeries.IsOptionalReportViewData(columnData));
        }

        /// <summary>
        /// Deferred query over grid data whose parent is the named series; an unknown name yields
        /// an empty sequence.
        /// </summary>
        private IEnumerable<ICS_Data> GetAllChildrenOfSeries(string seriesName)
        {
            var series = _chart.GetSeries(seriesName);

            if (series is null)
            {
                return Enumerable.Empty<ICS_Data>();
            }

            return this.GetAllGridDataObjects().Where(data => data.GetSeriesParent() == series);
        }

        /// <summary>
        /// Names with no matching grid data are skipped, and Distinct makes sure each parent series
        /// appears once. Each name is looked up twice, once to filter and once to map.
        /// </summary>
        private IEnumerable<ICS_Series> GetSeriesFromData(IEnumerable<string> names)
        {
            return names.Where(name => GetDataRef(name) != null)
                .Select(name => GetDataRef(name).GetSeriesParent()).Distinct();
        }

        private ICS_Data GetDataRef(string dataName)
        {
            // Exact ordinal match on either the Y or the X name, so a name shared as an X axis by
            // several data objects returns the first of them.
            var data =
                this.GetAllGridDataObjects()
                    .FirstOrDefault(
                        d =>
                        d.Y.Name.Equals(dataName, StringComparison.Ordinal) ||
                        d.X.Name.Equals(dataName, StringComparison.Ordinal));

            if (data == null)
            {
                return null;
            }

            return data;
        }

        /// <summary>
        /// Deferred, so grid membership is checked again each time the result is enumerated.
        /// </summary>
        private IEnumerable<ICS_Data> GetAllGridDataObjects()
        {
            return _chart._icsDataObjects.Where(data => data.IsDataValidForDataGrid());
        }

        /// <summary>
        /// The primary data of its series gets an unresolved title built from the series label
        /// (null becomes empty), the series name and the chart; any other data is titled by its Y
        /// label.
        /// </summary>
        private ReportViewTitle CreateReportViewTitle(ICS_Data data)
        {
            Contract.Requires(data != null);

            ReportViewTitle title;
            ICS_Series seriesParent = data.Parent as ICS_Series;
            if (seriesParent is object && seriesParent.GetDefaultPrimaryDataSource() == data)
            {
                title = ReportViewTitle.CreateUnresolvedTitle(seriesParent.Label ?? string.Empty, seriesParent.Name, _chart.State.GetChart());
            }
            else
            {
                title = ReportViewTitle.CreateTitle(data.Y.Label ?? string.Empty);
            }

            return title;
        }
    }
}
