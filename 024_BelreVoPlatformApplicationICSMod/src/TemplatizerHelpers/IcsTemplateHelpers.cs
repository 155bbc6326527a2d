namespace BelreVo.Platform.Application.ICS.Model.TemplatizerHelpers
{
    using System;
    using System.Collections.Generic;
    using System.Linq;
    using System.Diagnostics.Contracts;
    using IcsChartTemplateLib;
    using Platform.Application.ICS.Core;
    using Platform.Application.ICS.General;

    /// <summary>
    /// Contract class for ICustomAnnotationMetadataDeserializer; the Code Contracts tools read the
    /// Requires and Ensures here, and the body is never run as real logic.
    /// </summary>
    [ContractClassFor(typeof(ICustomAnnotationMetadataDeserializer<>))]
    internal abstract class ICustomAnnotationMetadataDeserializerContract<T> : ICustomAnnotationMetadataDeserializer<T>
    {
        public CustomAnnotationMetadata DeserializeCustomAnnotations(T input)
        {
            // For reference types this means a null input is rejected; for value types it also
            // rejects the type's default value.
            Contract.Requires(!EqualityComparer<T>.Default.Equals(input, default(T)));
            Contract.Ensures(Contract.Result<CustomAnnotationMetadata>() != null);

            // The return value is a placeholder. The Ensures above sets the rule that real
            // implementations never return null.
            return null;
        }

        public abstract bool TryDeserializeCustomAnnotations(T input, out CustomAnnotationMetadata customAnnotations);
    }

    /// <summary>
    /// Empty contract class, so ISeriesDeserializer carries no contract conditions.
    /// </summary>
    [ContractClassFor(typeof(ISeriesDeserializer<>))]
    internal abstract class ISeriesDeserializerContract<T> : ISeriesDeserializer<T>
    {
        public abstract bool TryDeserializeSeries(T input, out ICS_Series icsSeries);
    }

    /// <summary>
    /// Collection of helper methods for manipulating data associated with the template xml and the chart data 
    /// </summary>
    public static class PopulatorUtils
    {
        /// <summary>
        /// Check to see if the ChartData is for x-dimensional data
        /// </summary>
        /// <param name="data">A ChartData element</param>
        /// <param name="series">The series from which ChartData was retrieved</param>
        /// <returns>true if the data is x-dimensional, false otherwise</returns>
        public static bool IsDataXDimensional(ChartData data, Series series)
        {
            Contract.Requires(data != null);
            Contract.Requires(series != null);

            // The child IDs are copied into a list so the string overload can index into them.
            return PopulatorUtils.IsDataXDimensional(data.Id, new List<string>(series.ChildIds));
        }

        /// <summary>
        /// Check to see if the ChartData is for x-dimensional data
        /// </summary>
        /// <param name="dataName">Name of the ChartData element</param>
        /// <param name="seriesChildrenIds">The chart data children IDs</param>
        /// <returns>true if the data is x-dimensional, false otherwise</returns>
        public static bool IsDataXDimensional(string dataName, IList<string> seriesChildrenIds)
        {
            Contract.Requires(seriesChildrenIds != null);
            Contract.Requires(dataName != null);
            // Data counts as x-dimensional only when the series has at least three children and
            // the second child ID matches dataName exactly, using an ordinal comparison. With two
            // or fewer children the result is always false.
            return seriesChildrenIds.Count > 2 && (seriesChildrenIds[1] != null && seriesChildrenIds[1].Equals(dataName, StringComparison.Ordinal));
        }

    }
}
