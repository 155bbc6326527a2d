/*
 * Opt-in JSON form of a Parameter: only Name and Value are written. They are copied from a
 * Parameter by the public constructor, or set by Json.NET through the private constructor and
 * setters.
 */
using System.Diagnostics.Contracts;
using Newtonsoft.Json;
using BelreVo.Platform.Application.ICS.General;

#pragma warning disable 1591

#pragma warning disable 1591

namespace BelreVo.Platform.Application.ICS.Model.SeriesMathandTransforms.Serialization
{
    [JsonObject(MemberSerialization.OptIn)]
    public class ParameterSerializationProxy
    {
        [JsonProperty("Name")]
        public string Name { get; private set; }

        [JsonProperty("Value")]
        public string Value { get; private set; }

        [JsonConstructor]
        private ParameterSerializationProxy()
        {
        }

        public ParameterSerializationProxy(Parameter parameter)
        {
            // The parameter must not be null; null or empty strings are copied unchanged.
            Contract.Requires(parameter != null);
            Name = parameter.Name;
            Value = parameter.Value;
        }
    }
}
