/*
 * Converts a WPF Rect to and from a JSON object with four named numbers. Writing emits the keys in
 * the order of Keys. Reading loads the object into a dictionary and demands every key. An empty
 * Rect does not survive the round trip: it comes back as a zero-size Rect at the origin, which is
 * not empty.
 */
using System;
using System.Collections.Generic;
using System.Windows;
using Newtonsoft.Json;

namespace BelreVo.Platform.Application.ICS.General.Serialization
{
    /// <summary>
    /// Writes a <see cref="Rect"/> as {"X":x,"Y":y,"Width":w,"Height":h} (device-independent
    /// units, 1/96 inch) and reads it back. An empty rectangle is written as all zeros.
    /// </summary>
    public class RectJsonConverter : JsonConverter
    {
        private static readonly string[] Keys = { "X", "Y", "Width", "Height" };

        public override bool CanConvert(Type objectType)
        {
            return objectType == typeof(Rect);
        }

        public override void WriteJson(JsonWriter writer, object value, JsonSerializer serializer)
        {
            var rect = (Rect)value;
            // Rect.Empty has infinite position and negative infinite size, so zeros are written in
            // its place.
            double[] parts = rect.IsEmpty
                ? new double[4]
                : new[] { rect.X, rect.Y, rect.Width, rect.Height };
            writer.WriteStartObject();
            for (int i = 0; i < Keys.Length; i++)
            {
                writer.WritePropertyName(Keys[i]);
                writer.WriteValue(parts[i]);
            }
            writer.WriteEndObject();
        }

        public override object ReadJson(JsonReader reader, Type objectType, object existingValue, JsonSerializer serializer)
        {
            // Through a dictionary, key order does not matter, extra keys are ignored, and keys
            // match case-sensitively.
            var values = serializer.Deserialize<Dictionary<string, double>>(reader);
            var parts = new double[Keys.Length];
            for (int i = 0; i < Keys.Length; i++)
            {
                // A JSON null yields a null dictionary and throws here, like any missing key.
                if (values == null || !values.TryGetValue(Keys[i], out parts[i]))
                    throw new JsonSerializationException("A rectangle needs X, Y, Width and Height.");
            }
            // The Rect constructor throws ArgumentException for a negative width or height.
            return new Rect(parts[0], parts[1], parts[2], parts[3]);
        }
    }
}
