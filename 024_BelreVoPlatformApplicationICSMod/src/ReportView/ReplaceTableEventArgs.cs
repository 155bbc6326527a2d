using System;
using System.Collections.Generic;
using System.Diagnostics.Contracts;
using System.Linq;
using BelreVo.Platform.Application.ICS.Core;
using BelreVo.Platform.Application.ICS.Extensions.DateTimeExtensions;
using BelreVo.Platform.Application.ICS.General;
using BelreVo.Platform.Application.ICS.General.Axis;
using BelreVo.Platform.Application.ICS.General.DataViewPlugin;
using BelreVo.Platform.Application.ICS.General.IcsPluginFramework;
using BelreVo.Platform.Application.ICS.Model.ChartBasicObjects.Data;
using BelreVo.Platform.Application.ICS.Model.Services;
using BelreVo.Platform.Application.ICS.Core.Collections;

using IComparable = System.IComparable;

namespace BelreVo.Platform.Application.ICS.Model.ReportView
{
    /// <summary>
    ///     Holds all data necessary to replace the existing grid.
    /// </summary>
    public class ReplaceTableEventArgs : ProcessorEventArgs
    {
        private readonly IList<IComparable> _masterDates;
        private readonly IList<ColumnData> _columns;

        /// <summary>
        ///     Column title for the date axis.
        /// </summary>
        private readonly ReportViewTitle _datesColumnTitle;

        private readonly bool _hasIntradayData;
        private readonly bool _containsDayRollover;

        private readonly XAxisType _xAxisType;

        /// <summary>
        /// Contruct new Replace Table Data
        /// </summary>
        /// <param name="chart">The the current chart</param>
        public ReplaceTableEventArgs(ICS_Chart chart)
        {
            if (null == chart) throw new ArgumentNullException("chart");

            _masterDates = new List<IComparable>();
            _columns = new List<ColumnData>();

            _hasIntradayData = TableHelpers.HasIntradayData(chart);
            _xAxisType = TableHelpers.HasTenorAxis(chart) ? XAxisType.Tenor : XAxisType.NoOp;
            _datesColumnTitle = GetMasterColumnTitle(chart);

            // The capacity is only a hint; series without primary data add no buckets.
            List<DataBucketSnapshot> allTheData = new List<DataBucketSnapshot>(chart._icsDataObjects.Count);

            foreach (var plot in chart.Plots)
            {
                foreach (var series in plot.Series)
                {
                    var primaryData = series.ActiveIcsData.FirstOrDefault(data => data.IsPrimaryData());
                    if (null != primaryData)
                    {
                        var unscaledPrimaryData = primaryData.GetUnscaledDataPoints().ToList();

                        foreach (var data in series.DataGroup.DataSet)
                        {
                            if (TableHelpers.IsDataValidForDataGrid(data))
                            {
                                // Index 0 takes every point, since the whole table is rebuilt.
                                allTheData.Add(new DataBucketSnapshot(data, primaryData, unscaledPrimaryData, 0));
                            }
                        }
                    }
                }
            }

            // Create buckets for the data located at every index that an co-responds with to the master dates.
            var dataBucket = new Dictionary<string, List<CellData>>(allTheData.Count);
            // Fill in the missing data.
            foreach (var dataTab in allTheData)
            {
                if (!dataBucket.ContainsKey(dataTab.AssociatedIcsDataName))
                    dataBucket.Add(dataTab.AssociatedIcsDataName, new List<CellData>());
            }

            #region Combine Dates
            // Create a priority que based on the contents of allTheData
            PriorityQueue<DataBucketSnapshot> yIndexerQueue = new PriorityQueue<DataBucketSnapshot>(DataBucketSnapshot.DecendingByTopItem);

            // Load data into the queue.
            foreach (var tab in allTheData)
            {
                yIndexerQueue.Enqueue(tab);
            }

            Dictionary<IComparable, int> dateIndexerMap = new Dictionary<IComparable, int>();
            while (yIndexerQueue.Any())
            {
                var nextBucket = yIndexerQueue.Dequeue();
                var dataPoint = nextBucket.Pop();

                IComparable masterDate = dataPoint.X.Value;

                // Default index for a date equal to the last one added, which skips the dictionary
                // lookup for runs of the same date.
                int indexValue = _masterDates.Count - 1;

                // Add a new master date only if it is neither the last one added nor already in
                // the map; the map catches a date that returns after other dates.
                if (!(masterDate.Equals(_masterDates.LastOrDefault()))
                    && !dateIndexerMap.TryGetValue(masterDate, out indexValue))
                {
                    _masterDates.Add(masterDate);
                    dateIndexerMap[masterDate] = _masterDates.Count - 1;
                    indexValue = _masterDates.Count - 1;
                }

                // Cells hold an index into _masterDates rather than the date, so all columns line
                // up on one shared row list.
                dataBucket[nextBucket.AssociatedIcsDataName].Add(new CellData(indexValue, dataPoint.Y.Value));

                // push the bucket back in if it has any content.
                if (nextBucket.Any())
                    yIndexerQueue.Enqueue(nextBucket);
            }
            #endregion

            // Add normal data first.
            foreach (var bucket in dataBucket)
            {
                _columns.Add(CreateColumnData(chart, bucket.Key, bucket.Value));
            }

            // Stays true when there are no dates or when either end is not a DateTime, such as
            // tenor values.
            _containsDayRollover = true;
            if (_masterDates.Any())
            {
                // The first and last dates are the ends of the merged sequence, so only these two
                // are compared.
                var begin = _masterDates.FirstOrDefault() as DateTime?;
                var end = _masterDates.LastOrDefault() as DateTime?;
                if (begin != null && end != null)
                {
                    // Throws if the host settings service is not registered.
                    var timeZone = chart.State.ServiceProvider.GetServiceOrThrow<IHostSettingsService>().TimeZone;
                    _containsDayRollover = DateTimeExtensions.ContainsDayRollover(begin.Value, end.Value, timeZone);
                }
            }
        }

        /// <summary>
        /// The xAxis type of this report view.
        /// </summary>
        public XAxisType OverallXAxisType { get { return _xAxisType; } }

        #region Chart Information

        /// <summary>
        /// This property will tell us if we have to display day roll over header data in the grid view window.
        /// </summary>
        public bool ContainsDayRollover
        {
            get { return _containsDayRollover; }
        }

        /// <summary>
        /// This property will tell is if the chart has any intraday data in it.
        /// </summary>
        public bool HasIntradayData
        {
            get { return _hasIntradayData; }
        }

        #endregion

        #region Report View Data

        /// <summary>
        /// This will be sorted by its values settig the index for the cells contained in all of the IcsDataObjects to which they are bound
        /// </summary>
        public IList<IComparable> MasterDates
        {
            get { return _masterDates; }
        }

        /// <summary>
        /// Column title for the date axis we are using in the grid view.
        /// </summary>
        public ReportViewTitle DatesColumnTitle
        {
            get { return _datesColumnTitle; }
        }

        /// <summary>
        ///     The columns that need to be added to the grid view
        /// </summary>
        public IList<ColumnData> Columns
        {
            get { return _columns; }
        }

        #endregion

        /// <summary>
        /// Get the column title to be displayed for the master column.
        /// </summary>
        /// <param name="chart"></param>
        /// <returns></returns>
        private static ReportViewTitle GetMasterColumnTitle(ICS_Chart chart)
        {
            var title = ReportViewTitle.CreateTitle(chart.AlignmentAxisDescription());
            return title;
        }

        /// <summary>
        /// Create a proper ReportView title from the data object passed in.  This will handle the default case of OHLC 
        /// and resolved non default data for us.
        /// </summary>
        /// <param name="data"></param>
        /// <param name="chart"></param>
        /// <returns></returns>
        private static ReportViewTitle CreateReportViewTitle(ICS_Data data, ICS_Chart chart)
        {
            if (null == data) throw new ArgumentNullException("data");
            if (null == chart) throw new ArgumentNullException("chart");


            var series = data.Parent as ICS_Series;
            ReportViewTitle title;

            // The default primary data source is titled from the series label and name; any other
            // data uses its own Y label.
            if (null != series && series.GetDefaultPrimaryDataSource() == data)
            {
                title = ReportViewTitle.CreateUnresolvedTitle(series.Label ?? string.Empty, series.Name, chart.State.GetChart());
            }
            else
            {
                title = ReportViewTitle.CreateTitle(data.Y.Label ?? string.Empty);
            }

            return title;
        }

        /// <summary>
        /// Create new column SortValue from the data passed in.  
        /// </summary>
        /// <param name="columnData"></param>
        /// <returns></returns>
        
        static DataViewColumnSortValue CreateColumnSortValue(ICS_Data columnData)
        {
            if (null == columnData) throw new ArgumentNullException("columnData");

            var parentSeries = columnData.GetSeriesParent();

            // Data without a parent series cannot be sorted into a plot and series, so this is an
            // error.
            if (null == parentSeries)
            {
                throw new ArgumentNullException("parentSeries");
            }

            var compSeries = parentSeries as ICS_CompSeries;
            int seriesNumber;
            int? compSeriesNumber = null;
            var plotNumber = parentSeries.PlotNumber;
            // A computed series sorts under its primary series number and carries its own number
            // as a second key, keeping it next to its primary.
            if (null != compSeries)
            {
                seriesNumber = compSeries.PrimarySeries.SeriesNumber;
                compSeriesNumber = compSeries.SeriesNumber;
            }
            else
            {
                seriesNumber = parentSeries.SeriesNumber;
            }
            var sortValue = new DataViewColumnSortValue(plotNumber,
                                         seriesNumber,
                                         compSeriesNumber,
                                         columnData.Y.Name.FormatPathForDataColumn(),
                                         parentSeries.IsOptionalReportViewData(columnData));
            return sortValue;
        }

        /// <summary>
        ///     Returns a list of optional names to give to the columns of this report that this particular column is accociated
        ///     with.
        ///     <para>
        ///         if this dictionary is null or empty it means that this column will have no additional report view info
        ///     </para>
        ///     <para>
        ///         If this Dictionary contains more than one element it means that this particular column is bound to a computed
        ///         series.
        ///     </para>
        ///     <para>
        ///         When a computed series is bound up to more than one column the report view is charged with providing these
        ///         additional
        ///         columns and displaying it using a special color coding scheme.
        ///     </para>
        /// </summary>
        private static IEnumerable<OptionalReportDataInfo> GetOptionalReportViewData(ICS_Data associatedWith, ICS_Chart chart)
        {
            if (null == associatedWith) throw new ArgumentNullException("associatedWith");
            if (null == chart) throw new ArgumentNullException("chart");

            var parentSeries = associatedWith.GetSeriesParent();
            // Evaluated lazily; ColumnData copies it into a list, which runs the query and builds
            // the titles once.
            return
                parentSeries.DataGroup.DataSet.Where(data => data != null && parentSeries.IsOptionalReportViewData(data))
                            .Select(
                                data =>
                                new OptionalReportDataInfo(data.Y.Name, CreateReportViewTitle(data, chart), data.GetDataSourceId(), !data.IsForcedOutOfDataGrid));
        }

        /// <summary>
        /// Get the data with the provided name from the passed in chart.
        /// </summary>
        /// <param name="chart"></param>
        /// <param name="dataName"></param>
        /// <returns></returns>
        static ICS_Data GetData(ICS_Chart chart, string dataName)
        {
            if (null == chart) throw new ArgumentNullException("chart");

            // First throws if no data in any series of any plot has this name; a name shared by
            // several data objects takes the first found.
            var associatedData =
             chart.Plots.SelectMany(p => p.Series, (p, s) => new { p, s }).SelectMany(a => a.s.DataGroup.DataSet, (a, d) => new { a, d }).Where(a => a.d != null && dataName == a.d.Y.Name).Select(a => a.d).First();
            return associatedData;
        }

        /// <summary>
        /// Create new column data from the associated data and the cell data which will be forwarded to the grid.
        /// </summary>
        /// <param name="chart">current chart.</param>
        /// <param name="associatedIcsDataName"></param>
        /// <param name="cellData"></param>
        /// <returns></returns>
        private static ColumnData CreateColumnData(ICS_Chart chart, string associatedIcsDataName, IList<CellData> cellData)
        {
            if (null == chart) throw new ArgumentNullException("chart");
            if (null == associatedIcsDataName) throw new ArgumentNullException("associatedIcsDataName");
            if (null == cellData) throw new ArgumentNullException("cellData");

            var associatedData = GetData(chart, associatedIcsDataName);
            // The parent series is not null-checked here; CreateColumnSortValue throws if it is
            // missing.
            var parentSeries = associatedData.GetSeriesParent();

            var newColumn = new ColumnData(associatedData.Y.Name.FormatPathForDataColumn(),
                                           CreateReportViewTitle(associatedData, chart),
                                           cellData,
                                           CreateColumnSortValue(associatedData),
                                           parentSeries.GetSelectedAxis(),
                                           associatedData.XAxis.AxisType,
                                           GetOptionalReportViewData(associatedData, chart));

            return newColumn;
        }
    }
}
