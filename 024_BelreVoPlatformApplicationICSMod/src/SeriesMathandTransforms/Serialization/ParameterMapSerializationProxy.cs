/*
 * Builds a JSON snapshot of a ParameterMap. The public constructor wraps each Parameter in a
 * ParameterSerializationProxy under the same index in a new dictionary, and Json.NET uses the
 * private constructor and private setter to restore Params.
 */
using System.Collections.Generic;
using System.Diagnostics.Contracts;
using Newtonsoft.Json;
using BelreVo.Platform.Application.ICS.General;

#pragma warning disable 1591

#pragma warning disable 1591

namespace BelreVo.Platform.Application.ICS.Model.SeriesMathandTransforms.Serialization
{
    public class ParameterMapSerializationProxy
    {
        [JsonProperty("Params")]
        public Dictionary<int, ParameterSerializationProxy> Params { get; private set; }

        /// <summary>
        /// Json.NET calls this constructor, and Params stays null until the serializer sets it from
        /// the "Params" key.
        /// </summary>
        [JsonConstructor]
        private ParameterMapSerializationProxy()
        {
        }

        public ParameterMapSerializationProxy(ParameterMap parameterMap)
        {
            Contract.Requires(parameterMap != null);

            var newParams = new Dictionary<int, ParameterSerializationProxy>();
            foreach (var pair in parameterMap.Params)
            {
                newParams.Add(pair.Key, new ParameterSerializationProxy(pair.Value));
            }

            Params = newParams;
        }
    }
}
