using System;
using System.Collections.Generic;
using System.Diagnostics.Contracts;
using System.Linq;
using Newtonsoft.Json;

namespace BelreVo.Platform.Application.ICS.Model.Documents
{
    /// <summary>
    /// Collection of charting features represented by <see cref="ChartingFeature"/> instances.
    /// </summary>
    [JsonObject(MemberSerialization.OptIn)]
    public class ChartingFeatureCollection
    {
        /// <summary>
        /// Keyed by feature identifier, so at most one feature per identifier is kept.
        /// </summary>
        private readonly Dictionary<string, ChartingFeature> _chartingFeatures;

        /// <summary>
        /// Replace makes the serializer hand a whole list to the setter instead of filling the copy
        /// the getter returns.
        /// </summary>
        [JsonProperty("ChartingFeatures", ObjectCreationHandling = ObjectCreationHandling.Replace)]
        private List<ChartingFeature> ChartingFeatures
        {
            get
            {
                // Returns a new list each time; changes to it do not reach the collection.
                return _chartingFeatures.Values.ToList();
            }
            set
            {
                Contract.Requires(value != null);

                foreach (var feature in value)
                {
                    // Sentinel entries are skipped on load; a duplicate identifier in the JSON
                    // makes AddFeature throw.
                    if (!feature.Descriptor.Equals(EmptyChartingFeature.Descriptor))
                    {
                        AddFeature(feature);
                    }
                }
            }
        }

        public ChartingFeatureCollection()
        {
            _chartingFeatures = new Dictionary<string, ChartingFeature>();
        }

        /// <summary>
        /// Registers a charting feature with this storage, so that it can be retrieved with <see cref="GetFeature{T}"/> method.
        /// </summary>
        /// <param name="featureWrapper">A feature description and payload. Must not be null.</param>
        /// <exception cref="System.InvalidOperationException">A feature with the same identifier has already been registered.</exception>
        public void AddFeature(ChartingFeature featureWrapper)
        {
            Contract.Requires(featureWrapper != null);
            Contract.Requires(!String.IsNullOrWhiteSpace(featureWrapper.Descriptor.FeatureIdentifier));
            Contract.Requires(!featureWrapper.Descriptor.Equals(EmptyChartingFeature.Descriptor));

            if (_chartingFeatures.ContainsKey(featureWrapper.Descriptor.FeatureIdentifier))
            {
                // Duplicates throw rather than overwrite; use ReplaceFeature to change an existing
                // entry.
                throw new InvalidOperationException(string.Format("{0} has already been registered!", featureWrapper.Descriptor.FeatureIdentifier));
            }

            _chartingFeatures[featureWrapper.Descriptor.FeatureIdentifier] = featureWrapper;
        }

        /// <summary>
        /// Replace a charting document feature. <see cref="AddFeature"/> to add a new feature.
        /// </summary>
        /// <param name="featureWrapper">A feature description and payload. Must not be null.</param>
        public void ReplaceFeature(ChartingFeature featureWrapper)
        {
            Contract.Requires(featureWrapper != null);
            Contract.Requires(!String.IsNullOrWhiteSpace(featureWrapper.Descriptor.FeatureIdentifier));
            Contract.Requires(!featureWrapper.Descriptor.Equals(EmptyChartingFeature.Descriptor));

            if (!_chartingFeatures.ContainsKey(featureWrapper.Descriptor.FeatureIdentifier))
            {
                throw new InvalidOperationException(string.Format("{0} has not yet been registered!", featureWrapper.Descriptor.FeatureIdentifier));
            }

            _chartingFeatures[featureWrapper.Descriptor.FeatureIdentifier] = featureWrapper;
        }

        /// <summary>
        /// Returns null if the feature with the specified identifier does not exist or if the type of the feature payload
        /// is different from the type specified in generic argument.
        /// </summary>
        /// <typeparam name="T">Type of the feature payload.</typeparam>
        public ChartingFeature<T> GetFeature<T>(string featureIdentifier)
            where T : IChartingFeatureData
        {
            Contract.Requires(featureIdentifier != null);
            ChartingFeature feature;
            _chartingFeatures.TryGetValue(featureIdentifier, out feature);
            // A stored feature whose generic type differs from T gives null, the same as a missing
            // identifier.
            return feature as ChartingFeature<T>;
        }

        /// <summary>
        /// Returns true if the feature with the specified identifier exists and associated with the object of the specified type <typeparamref name="T"/>, puts
        /// the feature in <paramref name="val"/> parameter. Otherwise returns false.
        /// </summary>
        /// <typeparam name="T">Type of the feature payload.</typeparam>
        public bool TryGetFeature<T>(string featureIdentifier, out ChartingFeature<T> val)
            where T : IChartingFeatureData
        {
            val = GetFeature<T>(featureIdentifier);
            return val != null;
        }

        public string ToJson()
        {
            return JsonConvert.SerializeObject(this);
        }

        public static ChartingFeatureCollection FromJson(string json)
        {
            Contract.Requires(!String.IsNullOrEmpty(json));

            ChartingFeatureCollection featureCollection;
            try
            {
                featureCollection = JsonConvert.DeserializeObject<ChartingFeatureCollection>(json);
            }
            catch (JsonException e)
            {
                // JSON errors are rethrown as FormatException so callers catch one exception type.
                throw new FormatException("Unable to deserialize the ChartingFeatureCollection.", e);
            }

            return featureCollection;
        }

        /// <summary>
        /// A new instance each time, so callers can add to it without affecting others.
        /// </summary>
        public static ChartingFeatureCollection Empty => new ChartingFeatureCollection();
    }
}
