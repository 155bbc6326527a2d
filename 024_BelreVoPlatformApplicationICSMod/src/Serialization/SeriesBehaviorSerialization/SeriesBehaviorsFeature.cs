using BelreVo.Platform.Application.ICS.Model.ChartBasicObjects.Series;
using BelreVo.Platform.Application.ICS.Model.Documents;
using Newtonsoft.Json;
using System.Collections.Generic;
using System.Diagnostics.Contracts;

namespace BelreVo.Platform.Application.ICS.Model.Serialization.SeriesBehaviorSerialization
{
    /// <summary>
    /// Charting feature with series behaviors for a chart.
    /// </summary>
    [JsonObject(MemberSerialization.OptIn)]
    public class SeriesBehaviorsFeature : IChartingFeatureData
    {
        /// <summary>
        /// Keyed by series name; the map is stored by reference, so later changes to the caller's
        /// dictionary show in what is saved.
        /// </summary>
        [JsonProperty("Behaviors")]
        private readonly IDictionary<string, SeriesBehavior> _behaviors;

        public SeriesBehaviorsFeature(IDictionary<string, SeriesBehavior> behaviors)
        {
            Contract.Requires(behaviors != null, "behaviors != null");

            _behaviors = behaviors;
        }

        /// <summary>
        /// Used when a chart has no saved behaviors, so every lookup misses and callers keep their
        /// own behavior.
        /// </summary>
        public SeriesBehaviorsFeature()
            : this(new Dictionary<string, SeriesBehavior>())
        {
        }

        /// <summary>
        /// Chart serialization feature descriptor.
        /// </summary>
        public static ChartingFeatureDescriptor Descriptor
        {
            get
            {
                // A new descriptor is built on each access; the identifier string is what ties the
                // saved feature to its reader, so it must not change.
                return new ChartingFeatureDescriptor("SeriesBehaviorsForIntradayTransformation", "Intraday updates on techincal indicators", 2013, 5, "A");
            }
        }

        ChartingFeatureDescriptor IChartingFeatureData.Descriptor
        {
            get
            {
                return Descriptor;
            }
        }

        /// <summary>
        /// Tries to the get series behavior for a ICS_Series's name.
        /// </summary>
        /// <param name="seriesName">Target series's name.</param>
        /// <param name="behavior">The returned series behavior.</param>
        /// <returns><c>true</c> if series behavior for named series; otherwise, <c>false</c>.</returns>
        public bool TryGetSeriesBehavior(string seriesName, out SeriesBehavior behavior)
        {
            // Lookup follows the comparer of the stored dictionary, which for the map built on
            // save is the default case-sensitive one.
            return _behaviors.TryGetValue(seriesName, out behavior);
        }

        /// <summary>
        /// Gets the enumerator.
        /// </summary>
        /// <returns>An enumerator for the series names and behaviors.</returns>
        public IEnumerator<KeyValuePair<string, SeriesBehavior>> GetEnumerator()
        {
            return _behaviors.GetEnumerator();
        }
    }
}
