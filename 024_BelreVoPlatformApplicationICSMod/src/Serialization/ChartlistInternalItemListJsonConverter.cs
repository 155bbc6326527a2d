/*
 * Reads and writes a sequence of chart-list items as a JSON array, and routes each element through
 * ChartlistInternalItemJsonCreationConverter when reading so that groups and charts keep their
 * concrete types.
 */
using System;
using System.Collections.Generic;
using BelreVo.Platform.Application.ICS.Model.Documents;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;

namespace BelreVo.Platform.Application.ICS.Model.Serialization
{
    public class ChartlistInternalItemListJsonConverter : JsonConverter
    {
        public override bool CanConvert(Type objectType)
        {
            // Only the exact IEnumerable<ChartlistInternalItem> type matches, not List or array
            // types.
            return typeof(IEnumerable<ChartlistInternalItem>) == objectType;
        }

        public override object ReadJson(JsonReader reader, Type objectType, object existingValue,
            JsonSerializer serializer)
        {
            var childItems = new List<ChartlistInternalItem>();

            var array = JArray.Load(reader);
            // A fresh serializer is used, so the caller's serializer settings do not reach the
            // elements.
            var jsonSerializer = new JsonSerializer();

            jsonSerializer.Converters.Add(new ChartlistInternalItemJsonCreationConverter());

            foreach (var child in array)
            {
                var item = child.ToObject<ChartlistInternalItem>(jsonSerializer);
                childItems.Add(item);
            }

            return childItems;
        }

        public override void WriteJson(JsonWriter writer, object value, JsonSerializer serializer)
        {
            writer.WriteStartArray();
            foreach (var item in (value as IEnumerable<ChartlistInternalItem>))
            {
                // Each item is serialized separately by JsonConvert rather than the passed
                // serializer, then inserted raw.
                writer.WriteRawValue(JsonConvert.SerializeObject(item));
            }
            writer.WriteEndArray();
        }
    }
}
