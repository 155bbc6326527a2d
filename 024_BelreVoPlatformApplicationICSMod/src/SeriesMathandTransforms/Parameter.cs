/*
 * Holds one transformation parameter as a mutable name/value pair of strings, and can be rebuilt
 * from its JSON proxy by copying the proxy's Name and Value.
 */
using System.Diagnostics.Contracts;
using BelreVo.Platform.Application.ICS.General;
using BelreVo.Platform.Application.ICS.Model.SeriesMathandTransforms.Serialization;

#pragma warning disable 1591

namespace BelreVo.Platform.Application.ICS.Model.SeriesMathandTransforms
{
    public class Parameter
    {
        public string Name { get; set; }
        public string Value { get; set; }

        public Parameter()
        {
        }

        /// <summary>
        /// The proxy must not be null; its strings are copied as they are, null or empty included.
        /// </summary>
        public Parameter(ParameterSerializationProxy serializationProxy)
        {
            Contract.Requires(serializationProxy != null);
            Name = serializationProxy.Name;
            Value = serializationProxy.Value;
        }
    }
}
