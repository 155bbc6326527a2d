using System.Diagnostics.Contracts;
using BelreVo.Platform.Application.ICS.Model.Documents;
using Newtonsoft.Json;

namespace BelreVo.Platform.Application.ICS.Model.Serialization
{
    /// <summary>
    /// A representation of Alternating Background for a given chart object
    /// </summary>
    [JsonObject(MemberSerialization.OptIn)]
    public class AlternatingBackgroundFeature : IChartingFeatureData
    {
        /// <summary>
        /// Gets data from JSON serialization.
        /// </summary>
        [JsonProperty("Data")]
        private readonly AlternatingBackgroundData _data;

        /// <summary>
        /// Gets the alternating background data
        /// </summary>
        public AlternatingBackgroundData Data
        {
            get { return this._data; }
        }

        /// <summary>
        /// Initializes a new instance of the <see cref="AlternatingBackgroundFeature"/> class.
        /// </summary>
        [JsonConstructor]
        private AlternatingBackgroundFeature()
        {
        }

        /// <summary>
        /// Initializes a new instance of the <see cref="AlternatingBackgroundFeature"/> class.
        /// </summary>
        /// <param name="chart">
        /// The chart.
        /// </param>
        private AlternatingBackgroundFeature(ICS_Chart chart)
        {
            // Keeps the chart's own AlternatingBackgroundData object, so later changes to that
            // object show up in this feature.
            this._data = chart.AlternatingBackground;
        }

        /// <summary>
        /// Gets the feature descriptor.
        /// </summary>
        public static ChartingFeatureDescriptor Descriptor
        {
            get
            {
                // The feature identifier taken from this descriptor is the key used to look the
                // feature up again in TryGetFeatureData.
                return new ChartingFeatureDescriptor("AlternatingBackgroundFeature", "Alternating Background Color Feature", 2013, 6, "A");
            }
        }

        /// <summary>
        /// Gets the BelreVo.Platform.Application.ICS.Model.Documents.IChartingFeatureData.Descriptor.
        /// </summary>
        ChartingFeatureDescriptor IChartingFeatureData.Descriptor
        {
            get { return Descriptor; }
        }

        /// <summary>
        /// Extracts the Alternating Background data from the chart object
        /// </summary>
        /// <param name="featureCollection">
        /// The feature collection.
        /// </param>
        /// <param name="chart">
        /// The chart.
        /// </param>
        public static void ExtractFeature(ChartingFeatureCollection featureCollection, ICS_Chart chart)
        {
            Contract.Requires(null != chart);
            Contract.Requires(null != featureCollection);

            var feature = new ChartingFeature<AlternatingBackgroundFeature>(new AlternatingBackgroundFeature(chart));
            featureCollection.AddFeature(feature);
        }

        /// <summary>
        /// Try to retrieve a feature data of given type.
        /// </summary>
        /// <param name="featureCollection"> The feature collection. </param>
        /// <param name="featureData">Returns feature data, if exists.</param>
        /// <typeparam name="T"> The given feature data type. </typeparam>
        /// <returns>
        /// <c>True</c> if feature exists, otherwise returns <c>False</c>.
        /// </returns>
        private static bool TryGetFeatureData<T>(ChartingFeatureCollection featureCollection, out T featureData)
            where T : IChartingFeatureData
        {
            Contract.Requires(featureCollection != null);

            featureData = default(T);
            ChartingFeature<T> feature;
            // Lookup is always by this class's own descriptor identifier, whatever T is.
            if (featureCollection.TryGetFeature(Descriptor.FeatureIdentifier, out feature))
            {
                featureData = feature.GetFeature();
                return true;
            }

            return false;
        }

        /// <summary>
        /// Populates the chart object with the feature data values if the avilable
        /// </summary>
        /// <param name="featureCollection">
        /// The feature collection.
        /// </param>
        /// <param name="chart">
        /// The chart.
        /// </param>
        public static void PopulateChartWithFeature(ChartingFeatureCollection featureCollection, ICS_Chart chart)
        {
            Contract.Requires(null != chart);
            Contract.Requires(null != featureCollection);

            AlternatingBackgroundFeature alternateBackgroundFeature;
            if (TryGetFeatureData(featureCollection, out alternateBackgroundFeature))
            {
                // A stored feature whose Data is null restores the default background; when the
                // feature is absent the chart is left untouched.
                chart.AlternatingBackground = alternateBackgroundFeature.Data ?? AlternatingBackgroundData.Default;
            }
        }
    }
}
