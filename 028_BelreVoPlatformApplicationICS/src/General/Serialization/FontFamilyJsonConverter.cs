/*
 * Stores a WPF font family in JSON as its name string, and reads such a string back into a new
 * font family.
 */
using Newtonsoft.Json;
using System;
using System.Windows.Media;

namespace BelreVo.Platform.Application.ICS.General.Serialization
{
    /// <summary>
    /// Writes a font family as its name, such as "Arial", and reads it back.
    /// </summary>
    public class FontFamilyJsonConverter : JsonConverter
    {
        public override bool CanConvert(Type objectType)
        {
            return objectType == typeof(FontFamily);
        }

        public override void WriteJson(JsonWriter writer, object value, JsonSerializer serializer)
        {
            writer.WriteValue(((FontFamily) value).Source);
        }

        public override object ReadJson(JsonReader reader, Type objectType, object existingValue, JsonSerializer serializer)
        {
            var name = reader.Value as string;
            // An empty string, a JSON null or any token that is not a string all read as null
            // rather than as a font family.
            return string.IsNullOrEmpty(name) ? null : new FontFamily(name);
        }
    }
}
