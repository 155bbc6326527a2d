/*
 * Converts a WPF Size to and from a JSON object with Width and Height. Reading goes through a
 * dictionary and needs both keys. An empty Size is read back as 0 by 0, which is not Size.Empty.
 */
using System;
using System.Collections.Generic;
using System.Windows;
using Newtonsoft.Json;

namespace BelreVo.Platform.Application.ICS.General.Serialization
{
    /// <summary>
    /// Writes a <see cref="Size"/> as {"Width":w,"Height":h} (device-independent units, 1/96 inch)
    /// and reads it back. An empty size is written with zero width and height.
    /// </summary>
    public class SizeJsonConverter : JsonConverter
    {
        public override bool CanConvert(Type objectType)
        {
            return objectType == typeof(Size);
        }

        public override void WriteJson(JsonWriter writer, object value, JsonSerializer serializer)
        {
            var size = (Size)value;
            writer.WriteStartObject();
            writer.WritePropertyName("Width");
            // Size.Empty holds negative infinity in both dimensions, so zero is written in its
            // place.
            writer.WriteValue(size.IsEmpty ? 0.0 : size.Width);
            writer.WritePropertyName("Height");
            writer.WriteValue(size.IsEmpty ? 0.0 : size.Height);
            writer.WriteEndObject();
        }

        public override object ReadJson(JsonReader reader, Type objectType, object existingValue, JsonSerializer serializer)
        {
            // Key order is free, extra keys are ignored, and names match case-sensitively.
            var values = serializer.Deserialize<Dictionary<string, double>>(reader);
            double width, height;
            if (values == null || !values.TryGetValue("Width", out width) || !values.TryGetValue("Height", out height))
                throw new JsonSerializationException("A size needs Width and Height.");
            // The Size constructor throws ArgumentException for a negative width or height.
            return new Size(width, height);
        }
    }
}
