/*
 * Opt-in JSON form of a Transformation: its Name plus a ParameterMapSerializationProxy built from
 * its ParameterMap. Transformation's proxy constructor performs the reverse conversion.
 */
using Newtonsoft.Json;
using System.Diagnostics.Contracts;

#pragma warning disable 1591

namespace BelreVo.Platform.Application.ICS.Model.SeriesMathandTransforms.Serialization
{
    [JsonObject(MemberSerialization.OptIn)]
    public class SeriesTransformationSerializationProxy
    {
        [JsonProperty("Name")]
        public string Name { get; private set; }

        [JsonProperty("ParameterMap")]
        public ParameterMapSerializationProxy ParameterMap { get; private set; }

        [JsonConstructor]
        private SeriesTransformationSerializationProxy()
        {
        }

        public SeriesTransformationSerializationProxy(Transformation transformation)
        {
            Contract.Requires(transformation != null);
            Name = transformation.Name;
            // The transformation's ParameterMap must be set, because the map proxy requires a
            // non-null map.
            ParameterMap = new ParameterMapSerializationProxy(transformation.ParameterMap);
        }
    }
}
