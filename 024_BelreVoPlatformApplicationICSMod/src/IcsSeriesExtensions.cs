using System.Collections.Generic;
using System.Diagnostics.Contracts;
using System.Linq;
using BelreVo.Platform.Application.ICS.Model.DataDefinition;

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
    public static class IcsSeriesExtensions
    {
        public static IDataItemDefinition GetYAbsoluteDefinition(this ICS_Series series)
        {
            Contract.Requires(series != null);

            // Uses only the default primary data source; if the series has none, the call fails on
            // null.
            return series.GetDefaultPrimaryDataSource().GetAbsDefinition();
        }

        public static IEnumerable<ICS_Data> GetAllData(this ICS_Series series)
        {
            Contract.Requires(series != null);

            // Null entries in the data set are filtered out; the query is deferred.
            var allData = from data in series.DataGroup.DataSet

                          where (null != data)
                          select data;

            return allData;
        }
    }
}
