using System;
using System.Collections.Generic;
using System.Linq;

namespace BelreVo.Platform.Application.ICS.Model.ChartBasicObjects.Data
{
    /// <summary>
    /// Helper class to get around existing code.
    /// </summary>
    [Obsolete]
    public static class DataGroupTransitionScaffolding
    {
        /// <summary>
        /// Converts data to <see cref="DataGroup"/>.
        /// </summary>
        /// <param name="objects">The objects.</param>
        /// <returns>Data group.</returns>
        [Obsolete]
        public static IDataGroup ConvertFromObjectsToDataDoNotUse(IEnumerable<ICS_Object> objects)
        {
            // A null sequence yields an empty group rather than an exception.
            if (objects == null)
            {
                return CreateEmptyDataGroupDoNotUse();
            }

            // Cast throws InvalidCastException if any element is not an ICS_Data.
            return new DataGroup(objects.Cast<ICS_Data>().ToList());
        }

        /// <summary>
        /// Converts from data to objects.
        /// </summary>
        /// <param name="dataGroup">The data.</param>
        /// <returns>List of <see cref="ICS_Object"/>.</returns>
        [Obsolete]
        public static IList<ICS_Object> ConvertFromDataGroupToObjectsDoNotUse(IDataGroup dataGroup)
        {
            // A null dataGroup throws here; DataGroup itself never exposes a null DataSet.
            if (dataGroup.DataSet != null)
            {
                return dataGroup.DataSet.Cast<ICS_Object>().ToList();
            }

            return null;
        }

        /// <summary>
        /// Creates an empty <see cref="DataGroup"/>.
        /// </summary>
        /// <returns>Empty <see cref="DataGroup"/>.</returns>
        [Obsolete]
        public static IDataGroup CreateEmptyDataGroupDoNotUse()
        {
            return new DataGroup(new List<ICS_Data>());
        }
    }
}
