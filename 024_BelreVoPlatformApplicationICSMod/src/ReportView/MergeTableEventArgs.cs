/*
 * Builds the payload for merging changed data into an existing report grid. Each changed payload
 * whose chart data passes the grid check becomes a DataBucketSnapshot that starts at the first
 * affected index. The first valid data fixes the series and the primary points used by every later
 * snapshot. It also sets the x-axis type.
 */
using System.Collections.Generic;
using System.Diagnostics.Contracts;
using System.Linq;
using BelreVo.Platform.Application.ICS.General.Axis;
using BelreVo.Platform.Application.ICS.General.IcsPluginFramework;
using BelreVo.Platform.Application.ICS.Model.ChartBasicObjects.Data;

namespace BelreVo.Platform.Application.ICS.Model.ReportView
{
    /// <summary>
    /// Holds all data necessary to merge a data column into the the existing grid.
    /// </summary>
    public class MergeTableEventArgs : ProcessorEventArgs
    {
        private readonly bool _hasIntradayData;
        private readonly IList<DataBucketSnapshot> _columns;
        private readonly XAxisType _xAxisType;

        /// <summary>
        /// Construct new merge table event args
        /// </summary>
        /// <param name="chart">The current chart</param>
        /// <param name="dataPointsChangedArgs">The full changed args originally delivered by the DataChangedEvent.</param>
        public MergeTableEventArgs(ICS_Chart chart, SeriesDataPointsChangedEventArgs dataPointsChangedArgs)
        {
            if (null == dataPointsChangedArgs) throw new System.ArgumentNullException("dataPointsChangedArgs");

            _columns = new List<DataBucketSnapshot>();
            _hasIntradayData = TableHelpers.HasIntradayData(chart);
            // Starting value only: it is replaced by the series' own axis type once valid data is
            // found.
            _xAxisType = TableHelpers.HasTenorAxis(chart) ? XAxisType.Tenor : XAxisType.NoOp;

            ICS_Series series = null;
            ICS_Data primaryIcsData = null;
            IList<DataPoint> primaryData = null;

            foreach (var payload in dataPointsChangedArgs.DataPayloads)
            {
                //look up the ICS_Data
                ICS_Data icsData = chart._icsDataObjects.FirstOrDefault(d => d.Y.Name == payload.Name);
                // A payload name with no matching chart data gives null here, which the check
                // rejects, so that payload is skipped.
                if (TableHelpers.IsDataValidForDataGrid(icsData))
                {
                    if (null == series)
                    {
                        series = icsData.GetSeriesParent();
                        // First cannot throw here, because the validity check already required a
                        // primary data object in ActiveIcsData.
                        primaryIcsData = series.ActiveIcsData.First(d => d.IsPrimaryData());
                        primaryData = primaryIcsData.GetUnscaledDataPoints().ToList();
                        _xAxisType = series.XAxis.AxisType;
                    }
                    // Each snapshot skips points before FirstAffectedIndex and pairs primary X
                    // values with this data's Y values.
                    _columns.Add(new DataBucketSnapshot(icsData, primaryIcsData, primaryData, dataPointsChangedArgs.FirstAffectedIndex));
                }
            }
        }

        public XAxisType XAxisType { get { return _xAxisType; } }
        
        public bool HasIntradayData { get { return _hasIntradayData; } }

        public IList<DataBucketSnapshot> Columns { get { return _columns; } }
    }
}
