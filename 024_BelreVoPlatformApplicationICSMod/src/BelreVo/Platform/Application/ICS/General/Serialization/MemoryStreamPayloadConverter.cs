/*
 * Writes a PayloadBlock of MemoryStream to JSON as Bounds and Payload entries, and cannot read one
 * back. Bounds is spelled out as a dictionary of four doubles, so no Rect converter is needed.
 */
using System;
using System.Collections.Generic;
using System.IO;
using BelreVo.Platform.Application.ICS.Batching;
using Newtonsoft.Json;

namespace BelreVo.Platform.Application.ICS.General.Serialization
{
    public class MemoryStreamPayloadConverter : JsonConverter
    {

        public override bool CanConvert(Type objectType)
        {
            return (objectType == typeof (PayloadBlock<MemoryStream>));
        }

        public override bool CanRead
        {
            get { return false; }
        }

        public override object ReadJson(JsonReader reader, Type objectType, object existingValue,
            JsonSerializer serializer)
        {
            throw new NotSupportedException();
        }

        public override void WriteJson(JsonWriter writer, object value, JsonSerializer serializer)
        {
            var block = value as PayloadBlock<MemoryStream>;
            // A null value or one of another type fails here before anything is written.
            if (block == null)
                throw new ArgumentException("type mismatch on value");

            serializer.Serialize(writer,
                new Dictionary<string, object>
                {
                    { "Bounds", new Dictionary<string, double> {{"Left", block.Bounds.Left}, {"Top", block.Bounds.Top}, {"Width", block.Bounds.Width}, {"Height", block.Bounds.Height}} },
                    { "Payload", block.Payload.ToArray() }
                });
        }

    }
}
