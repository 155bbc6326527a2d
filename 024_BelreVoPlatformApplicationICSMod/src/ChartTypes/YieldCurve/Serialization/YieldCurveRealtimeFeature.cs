/*
 * Carries a map from series name to SeriesBehavior as charting feature data, serialized by
 * Json.NET under the name "Behaviors". The parameterless constructor starts with an empty map, the
 * other keeps the passed dictionary reference, and the lookup and key listing read straight from
 * that dictionary.
 */
using System.Collections.Generic;
using System.Diagnostics.Contracts;
using BelreVo.Platform.Application.ICS.Model.ChartBasicObjects.Series;
using BelreVo.Platform.Application.ICS.Model.Documents;
using Newtonsoft.Json;

namespace BelreVo.Platform.Application.ICS.Model.ChartTypes.YieldCurve.Serialization
{
    public sealed class YieldCurveRealtimeFeature : IChartingFeatureData
    {
        [JsonProperty("Behaviors")]
        private readonly IDictionary<string, SeriesBehavior> _behaviors;

        public const string YieldCurveRealtimeFeatureId = "YieldCurveRealtimeFeature";

        public YieldCurveRealtimeFeature ()
            : this (new Dictionary<string, SeriesBehavior> ())
        {
        }

        public YieldCurveRealtimeFeature (IDictionary<string, SeriesBehavior> behaviors)
        {
            Contract.Requires (behaviors != null);
            _behaviors = behaviors;
        }

        /// <summary>
        /// A new descriptor is built on every read, identified by YieldCurveRealtimeFeatureId so
        /// that feature collections can find this feature by that id.
        /// </summary>
        public ChartingFeatureDescriptor Descriptor
        {
            get
            {
                return new ChartingFeatureDescriptor (YieldCurveRealtimeFeatureId, "Yield Curve Real Time Curves/Spread Series", 2013, 6, "A");
            }
        }

        public bool TryGetSeriesBehavior (string seriesName, out SeriesBehavior behavior)
        {
            return _behaviors.TryGetValue (seriesName, out behavior);
        }

        /// <summary>
        /// Returns the dictionary's own Keys collection rather than a separate copy.
        /// </summary>
        public IEnumerable<string> BehaviorKeys ()
        {
            return _behaviors.Keys;
        }
    }
}
