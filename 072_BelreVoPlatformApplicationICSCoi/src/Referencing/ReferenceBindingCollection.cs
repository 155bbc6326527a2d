/*
 * A dictionary from parameter descriptor to reference name that serializes through a nested
 * converter as a single "Bindings" object keyed by descriptor Id. Reading maps each Id back to a
 * descriptor through ApplicationParameterFactory, and entries that cannot be resolved are logged
 * and dropped.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using BelreVo.Platform.Application.ICS.Application.Parameters;
using log4net;
using Newtonsoft.Json;

namespace BelreVo.Platform.Application.ICS.Coi.Referencing
{
    [JsonObject(MemberSerialization.OptIn)]
    [JsonConverter(typeof(ReferenceBindingCollection.Converter))]
    internal class ReferenceBindingCollection : Dictionary<ApplicationParameterDescriptor, string>
    {
        private static readonly ILog Log = LogManager.GetLogger(typeof(ReferenceBindingCollection));

        [JsonObject(MemberSerialization.OptIn)]
        private class SerializationProxy
        {
            [JsonProperty("Bindings")]
            public IDictionary<string, string> Bindings;
        }

        private class Converter : JsonConverter
        {
            public override bool CanConvert(Type objectType)
            {
                return objectType == typeof(ReferenceBindingCollection);
            }

            public override object ReadJson(JsonReader reader, Type objectType, object existingValue, JsonSerializer serializer)
            {
                var proxy = serializer.Deserialize<SerializationProxy>(reader);
                return new ReferenceBindingCollection(proxy.Bindings);
            }

            public override void WriteJson(JsonWriter writer, object value, JsonSerializer serializer)
            {
                var collection = (ReferenceBindingCollection)value;
                var proxy = new SerializationProxy
                {
                    Bindings = collection.ToDictionary(p => p.Key.Id, p => p.Value)
                };
                serializer.Serialize(writer, proxy);
            }
        }

		public ReferenceBindingCollection()
		{
        }

        private ReferenceBindingCollection(IDictionary<string, string> bindings)
        {
            // A missing "Bindings" property leaves the proxy's dictionary null, which produces an
            // empty collection.
            if (bindings != null)
            {
                foreach (var binding in bindings)
                {
                    // Pairs with a null key or null value are skipped silently, without logging.
                    if ((binding.Key != null) && (binding.Value != null))
                    {
                        try
                        {
                            var descriptor = ApplicationParameterFactory.GetDescriptor(binding.Key);
                            this[descriptor] = binding.Value;
                        }
                        catch
                        {
                            Log.ErrorFormat("Failed to read reference binding; Key='{0}', Value='{1}'", binding.Key, binding.Value);
                        }
                    }
                }
            }
        }
    }
}
