using System.Collections.Generic;
using System.Diagnostics.Contracts;
using System.Linq;
using BelreVo.Platform.Application.ICS.Model.ChartBasicObjects.Data;

namespace BelreVo.Platform.Application.ICS.Model
{
    /// <summary>
    /// Extensions that provide common behavior on non-(stateful) ICS chart objects.
    /// This is consolidated from the extension methods available in ICS_Model.  Some of the methods wrap the 
    /// stateful properties in the name of abstraction.
    /// </summary>
    /// <remarks>
    /// This behavior does not exist in versions of ICS prior to the industrialized version.  What used to be ICS_Model
    /// is only an intermediate step towards productivizing a ChartModel.  As such, the availability of these extensions is
    /// intentional: the extensions will provide meaningful behavior over the operation based property and class names
    /// implemented in the rest of this layer.  The extensions have been placed here in order to quickly offer a ChartModel-like
    /// API for some of the more common operations.
    /// </remarks>
    public static class IcsChartExtensions
    {
        /// <summary>
        /// Get all data contained by all series in the chart
        /// </summary>
        /// <param name="chart">The chart to retrieve primary series data from</param>
        /// <returns>Collection of all data in the chart</returns>
        public static IEnumerable<ICS_Data> GetAllPrimarySeriesData(this ICS_Chart chart)
        {
            // Walks every plot, then each primary series of that plot, then each data set, keeping
            // that nesting order; null data entries are skipped. The query is deferred and runs on
            // enumeration.
            Contract.Requires(null != chart);

            var allSeriesData = from plot in chart.Plots
                                from series in plot.GetPrimarySeriesList()
                                from data in series.DataGroup.DataSet
                                where (null != data)
                                select data;

            return allSeriesData;
        }
    }
}
