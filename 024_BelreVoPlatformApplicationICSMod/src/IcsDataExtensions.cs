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
    public static class IcsDataExtensions
    {
        #region Attributes

        /// <summary>
        /// False when the parent is not a series, since the null-conditional gives null, which
        /// never equals data.
        /// </summary>
        public static bool IsPrimaryData(this ICS_Data data)
        {
            Contract.Requires(data != null);
            return (data.Parent as ICS_Series)?.GetDefaultPrimaryDataSource() == data;
        }

        /// <summary>
        /// The point queries are deferred and read the scaled points, not raw values.
        /// </summary>
        public static IEnumerable<object> GetXDataPoints(this ICS_Data data)
        {
            Contract.Requires(data != null);
            return data.GetScaledDataPoints().Select(item => item.X.Value);
        }

        public static IEnumerable<object> GetYDataPoints(this ICS_Data data)
        {
            Contract.Requires(data != null);
            return data.GetScaledDataPoints().Select(item => item.Y.Value);
        }

        /// <summary>
        /// Each point value goes through NaConvert to type T, so NA markers are mapped rather than
        /// cast.
        /// </summary>
        public static IEnumerable<T> GetXDataPointsNaConverted<T>(this ICS_Data data)
        {
            Contract.Requires(data != null);
            return data.GetXDataPoints().Select(Utilities.NaConvert.Convert<T>);
        }

        public static IEnumerable<T> GetYDataPointsNaConverted<T>(this ICS_Data data)
        {
            Contract.Requires(data != null);
            return data.GetYDataPoints().Select(Utilities.NaConvert.Convert<T>);
        }

        public static DataPoint FirstDataPoint(this ICS_Data data)
        {
            Contract.Requires(data != null);
            // Returns null when there are no scaled points; the X/Y accessors below turn that into
            // NA.Val.
            return data.GetScaledDataPoints().FirstOrDefault();
        }

        public static object FirstXDataPoint(this ICS_Data data)
        {
            Contract.Requires(data != null);
            var point = data.FirstDataPoint();
            if (point == null)
            {
                return Utilities.NA.Val;
            }
            return point.X.Value;
        }

        public static object FirstYDataPoint(this ICS_Data data)
        {
            Contract.Requires(data != null);
            var point = data.FirstDataPoint();
            if (point == null)
            {
                return Utilities.NA.Val;
            }
            return point.Y.Value;
        }

        public static DataPoint LastDataPoint(this ICS_Data data)
        {
            Contract.Requires(data != null);
            return data.GetScaledDataPoints().LastOrDefault();
        }

        public static object LastXDataPoint(this ICS_Data data)
        {
            Contract.Requires(data != null);
            var point = data.LastDataPoint();
            if (point == null)
            {
                return Utilities.NA.Val;
            }
            return point.X.Value;
        }

        public static object LastYDataPoint(this ICS_Data data)
        {
            Contract.Requires(data != null);
            var point = data.LastDataPoint();
            if (point == null)
            {
                return Utilities.NA.Val;
            }
            return point.Y.Value;
        }

        /// <summary>
        /// Transformed codes come from GetFQLCode, requested codes from GetRequestedFQLCode; the
        /// two can differ.
        /// </summary>
        public static string GetTransformedYFqlCode(this ICS_Data data)
        {
            Contract.Requires(data != null);
            return data.GetFQLCode().Y.FqlCode;
        }

        public static string GetTransformedXFqlCode(this ICS_Data data)
        {
            Contract.Requires(data != null);
            return data.GetFQLCode().X.FqlCode;
        }

        public static string GetRequestedYFqlCode(this ICS_Data data)
        {
            Contract.Requires(data != null);
            return data.GetRequestedFQLCode().Y.FqlCode;
        }

        public static string GetRequestedXFqlCode(this ICS_Data data)
        {
            Contract.Requires(data != null);
            return data.GetRequestedFQLCode().X.FqlCode;
        }

        /// <summary>
        /// Gets the associated dataitemid for this series' mapping.
        /// Can be an fql definition identifier or a fast attribute.
        /// </summary>
        public static string GetDataSourceId(this ICS_Data data)
        {
            Contract.Requires(data != null);
            return data.GetAbsDefinition().DataItemId;
        }

        #endregion
    }
}
