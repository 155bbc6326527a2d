/*
 * Wraps a feature payload together with its descriptor for JSON storage. The abstract base keeps
 * the payload untyped and records the payload's runtime type name. The generic subclass ties the
 * payload to an IChartingFeatureData type and casts it back when read. Serialization is opt-in, so
 * only the three marked properties are written, and the type is routed through
 * ChartingFeatureJsonConverter.
 */
using System.Diagnostics.Contracts;
using BelreVo.Platform.Application.ICS.Model.Serialization;
using Newtonsoft.Json;

namespace BelreVo.Platform.Application.ICS.Model.Documents
{
    /// <summary>
    /// Information about a feature of the charting document.
    /// </summary>
    /// <remarks>ICS also uses these as metadata for embedded objects</remarks>
    [JsonConverter(typeof(ChartingFeatureJsonConverter))]
    [JsonObject(MemberSerialization.OptIn)]
    public abstract class ChartingFeature
    {
        private readonly ChartingFeatureDescriptor _descriptor;
        private readonly object _featureBlob;
        private readonly string _featureBlobType;

        [JsonProperty("Descriptor")]
        public ChartingFeatureDescriptor Descriptor
        {
            get
            {
                return _descriptor;
            }
        }

        /// <summary>
        /// Protected, so outside code reaches the payload only through GetFeature of the generic
        /// subclass.
        /// </summary>
        [JsonProperty("FeatureBlob")]
        protected object FeatureBlob
        {
            get
            {
                return _featureBlob;
            }
        }

        [JsonProperty("FeatureBlobType")]
        public string FeatureBlobType
        {
            get
            {
                return _featureBlobType;
            }
        }

        protected ChartingFeature(ChartingFeatureDescriptor descriptor, IChartingFeatureData featureBlob)
        {
            Contract.Requires(descriptor != null);
            Contract.Requires(featureBlob != null);
            _descriptor = descriptor;
            _featureBlob = featureBlob;
            _featureBlobType = featureBlob.GetType().Name; // this is used for error reporting only
        }
    }

    public class ChartingFeature<T> : ChartingFeature
        where T : IChartingFeatureData
    {
        /// <summary>
        /// The descriptor is taken from the payload itself, so wrapper and payload carry the same
        /// descriptor.
        /// </summary>
        public ChartingFeature(T featureBlob)
            : base(featureBlob.Descriptor, featureBlob)
        {
        }

        public ChartingFeature(ChartingFeatureDescriptor descriptor, T featureBlob)
            : base(descriptor, featureBlob)
        {
        }

        public T GetFeature()
        {
            // Both constructors accept only a T, so the stored payload is a T when built through
            // them.
            return (T)FeatureBlob;
        }
    }
}
