using System.Collections.Generic;
using System.Diagnostics.Contracts;
using System.Linq;
using BelreVo.Platform.Application.ICS.Core.Serialization.Json;
using BelreVo.Platform.Application.ICS.Model.ChartBasicObjects.Series;
using BelreVo.Platform.Application.ICS.Model.DataDefinition;
using Newtonsoft.Json;

namespace BelreVo.Platform.Application.ICS.Model.Serialization.SeriesBehaviorSerialization.FieldBinStrategyFeatures
{
    /// <summary>
    /// Base class for any feature to document in this particular way.
    /// Note that this feature abstraction only supports intraday mode so
    /// the keyword 'RealTime' and 'TimeSales' are hardcoded since they are the 
    /// minimum modalities an intraday chart would be.
    /// </summary>
    [JsonObject(MemberSerialization.OptIn)]
    public abstract class IntradayFieldBinStrategyFeatureBase
    {
        /// <summary>
        /// Default constructor
        /// </summary>
        protected IntradayFieldBinStrategyFeatureBase()
        {
            // Keys are series ids; one instance collects positions for many series while saving
            // and is queried by the same ids on loading.
            _affectedSeries = new Dictionary<string, DataSourceLocationCollection>();
        }

        /// <summary>
        /// Gets whether this feature has a position to process or not 
        /// </summary>
        public bool IsEmpty
        {
            get { return !_affectedSeries.Any(); }
        }

        /// <summary>
        /// Private but marked JsonProperty, so it is the only state written and read back for the
        /// feature.
        /// </summary>
        [JsonConverter(typeof(DictionaryAsArrayConverter<string, DataSourceLocationCollection>))]
        [JsonProperty("FeaturePositions")]
        private readonly IDictionary<string, DataSourceLocationCollection> _affectedSeries;

        /// <summary>
        /// Algorithm to remove a feature if present from a <see cref="RealTimeDataItemDefinition"/>
        /// </summary>
        /// <param name="rtDef">the definition with possibly the feature on</param>
        /// <param name="newRtDef">the new definition with the feature off</param>
        /// <returns>whether the feature was present and removed successfully</returns>
        protected abstract bool RemoveFeatureIfPresentFromRealTime(RealTimeDataItemDefinition rtDef,
                                                                  out RealTimeDataItemDefinition newRtDef);

        /// <summary>
        /// Algorithm to remove a feature if present from a <see cref="TimeSalesDataItemDefinition"/>
        /// </summary>
        /// <param name="tsDef">the definition with possibly the feature on</param>
        /// <param name="newTsDef">the new definition with the feature off</param>
        /// <returns>whether the feature was present and removed successfully</returns>
        protected abstract bool RemoveFeatureIfPresentFromTimeSales(TimeSalesDataItemDefinition tsDef,
                                                                   out TimeSalesDataItemDefinition newTsDef);

        /// <summary>
        /// Algorithm to turn on the feature over a <see cref="RealTimeDataItemDefinition"/>
        /// </summary>
        /// <param name="rtDef"><see cref="RealTimeDataItemDefinition"/> to which the feature is applied</param>
        /// <returns>the new <see cref="RealTimeDataItemDefinition"/> with the feature applied</returns>
        protected abstract RealTimeDataItemDefinition ApplyFeatureToRealTimeDefinition(
            RealTimeDataItemDefinition rtDef);

        /// <summary>
        /// Algorithm to turn on the feature over a <see cref="TimeSalesDataItemDefinition"/>
        /// </summary>
        /// <param name="rtDef"><see cref="TimeSalesDataItemDefinition"/> to which the feature is applied</param>
        /// <returns>the new <see cref="TimeSalesDataItemDefinition"/> with the feature applied</returns>
        protected abstract TimeSalesDataItemDefinition ApplyFeatureToTimeSalesDefinition(
            TimeSalesDataItemDefinition rtDef);

        /// <summary>
        /// Checks for all the locations of <see cref="DataSourceReference"/> with the feature applied in the
        /// <see cref="SeriesBehavior"/> and register them according to seriesId. Before registering, it removes the feature
        /// from the <see cref="DataSourceReference"/> registered.
        /// </summary>
        /// <param name="seriesId">Series id under which this location will be registered</param>
        /// <param name="originalSb">The original series behavior to turn off feature from</param>
        /// <returns>The new <see cref="SeriesBehavior"/>modified with feature removed in locations that have been registered</returns>
        public SeriesBehavior RegisterAndTrimOffFeature(string seriesId, SeriesBehavior originalSb)
        {
            Contract.Requires(!string.IsNullOrEmpty(seriesId));
            Contract.Requires(originalSb != null);

            RegisterFeaturePositionAlgorithm alg =
                new RegisterFeaturePositionAlgorithm(originalSb,
                                                     new RemoveFeatureIfPresentHandler<RealTimeDataItemDefinition>(RemoveFeatureIfPresentFromRealTime),
                                                     new RemoveFeatureIfPresentHandler<TimeSalesDataItemDefinition>(RemoveFeatureIfPresentFromTimeSales));

            // Locations and NewDataSources are read from the algorithm after construction, so it
            // must finish all of its work in its constructor.
            var newLocs = alg.Locations;
            if (!newLocs.IsEmpty)
            {
                // Dictionary.Add throws on a repeated series id, so each series may be registered
                // only once per instance.
                _affectedSeries.Add(seriesId, newLocs);
                return originalSb.With(dataSources: alg.NewDataSources);
            }
            else
            {
                // When nothing was stripped the series is neither recorded nor rebuilt, so loading
                // later returns it untouched.
                return originalSb;
            }
        }

        /// <summary>
        /// Applies feature to the positions registered under the name given
        /// </summary>
        /// <param name="seriesId">name of the series in which the feature will be processed</param>
        /// <param name="originalSb">Original <see cref="SeriesBehavior"/></param>
        /// <returns>The new <see cref="SeriesBehavior"/> with the feature added</returns>
        public SeriesBehavior ApplyFeature(string seriesId, SeriesBehavior originalSb)
        {
            Contract.Requires(!string.IsNullOrEmpty(seriesId));
            Contract.Requires(originalSb != null);

            // Series not registered while saving are passed through unchanged.
            if (!_affectedSeries.TryGetValue(seriesId, out DataSourceLocationCollection dataSourcePositions))
            {
                return originalSb;
            }

            ApplyFeatureAlgorithm alg =
                new ApplyFeatureAlgorithm(originalSb,
                                          dataSourcePositions,
                                          new ApplyFeatureHandler<RealTimeDataItemDefinition>(ApplyFeatureToRealTimeDefinition),
                                          new ApplyFeatureHandler<TimeSalesDataItemDefinition>(ApplyFeatureToTimeSalesDefinition));

            // NewDataSources holds one entry per original reference in the same order, so
            // replacing the whole list keeps positions aligned.
            return originalSb.With(dataSources: alg.NewDataSources);
        }
    }
}
