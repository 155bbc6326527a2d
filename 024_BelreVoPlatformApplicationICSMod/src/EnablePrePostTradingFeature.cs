namespace BelreVo.Platform.Application.ICS.Model
{
    using System.Diagnostics.Contracts;
    using Documents;
    using Newtonsoft.Json;

    /// <summary>
    /// Object containing information for pre and post market trading.
    /// </summary>
    [JsonObject(MemberSerialization.OptIn)]
    public class EnablePrePostTradingFeature : IChartingFeatureData
    {
        /// <summary>
        /// Private readonly field serialized opt-in under this name, so saved documents keep the
        /// key if the field is renamed.
        /// </summary>
        [JsonProperty("IsPrePostTradingEnabled")]
        private readonly bool _isPrePostTradingEnabled;

        /// <summary>
        /// Creates an object that holds whether or not the pre/post market trading is enabled and provides 
        /// serialization and deserialization functionality.
        /// </summary>
        /// <param name="isPrePostTradingEnabled">Determines whether or not pre/post is enabled.</param>
        public EnablePrePostTradingFeature(bool isPrePostTradingEnabled)
        {
            this._isPrePostTradingEnabled = isPrePostTradingEnabled;
        }

        /// <summary>
        /// Gets the feature descriptor
        /// </summary>
        public static ChartingFeatureDescriptor Descriptor
        {
            get
            {
                // The feature identifier is taken from this descriptor on reading; changing these
                // values can leave saved settings unfound.
                return new ChartingFeatureDescriptor("Enable pre/post trading", "Viewing pre/post market trades", 2013, 5, "A");
            }
        }

        /// <summary>
        /// Gets the Pre/Post Trading Feature setting as a boolean.
        /// </summary>
        public bool IsPrePostTradingEnabled
        {
            get { return this._isPrePostTradingEnabled; }
        }

        /// <summary>
        /// Gets the feature descriptor
        /// </summary>
        ChartingFeatureDescriptor IChartingFeatureData.Descriptor
        {
            // The explicit interface member returns the same descriptor as the static property.
            get
            {
                return Descriptor;
            }
        }

        /// <summary>
        /// Helper method to serialize ability to turn pre/post market trading on and off as a
        /// charting feature.
        /// </summary>
        /// <param name="chart">The chart being serialized.</param>
        /// <param name="featureCollection">The feature collection being saved to.</param>
        public static void EnablePrePostTradingSerializationHelper(ICS_Chart chart, ChartingFeatureCollection featureCollection)
        {
            Contract.Requires(chart != null);
            Contract.Requires(featureCollection != null);

            var enablePrePostFeature = new ChartingFeature<EnablePrePostTradingFeature>(new EnablePrePostTradingFeature(chart.IsPrePostTradingEnabled));
            // The value is read from the chart when saving; later changes are not reflected.
            featureCollection.AddFeature(enablePrePostFeature);
        }

        /// <summary>
        /// Helper method for serialization/deserialization providing functionality to check feature collection
        /// for pre/post market trading data and correctly enabling/disabling pre/post trading as dictated
        /// by the feature collection.
        /// </summary>
        /// <param name="chart">The chart that is being deserialized.</param>
        /// <param name="featureCollection">The feature collection to process.</param>
        public static void EnabledPrePostTradingDeserializationHelper(ICS_Chart chart, ChartingFeatureCollection featureCollection)
        {
            Contract.Requires(chart != null);
            Contract.Requires(featureCollection != null);

            // Defaults to off, so a document without this feature turns pre/post trading off
            // instead of leaving the chart's current value.
            var isPrepostEnabled = false;

            ChartingFeature<EnablePrePostTradingFeature> enableChartOverviewFeature;
            if (featureCollection.TryGetFeature(EnablePrePostTradingFeature.Descriptor.FeatureIdentifier, out enableChartOverviewFeature))
            {
                isPrepostEnabled = enableChartOverviewFeature.GetFeature().IsPrePostTradingEnabled;
            }

            // Always assigned, even when the feature is absent.
            chart.IsPrePostTradingEnabled = isPrepostEnabled;
        }
    }
}
