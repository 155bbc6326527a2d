/*
 * Stores a WPF FontWeight in JSON as a plain integer: writing emits its OpenType weight number,
 * and reading parses that number back and maps it through FontUtils.TryGetFontWeight, falling back
 * to FontWeights.Normal when parsing or mapping fails.
 */
using Newtonsoft.Json;
using System;
using System.Windows;

namespace BelreVo.Platform.Application.ICS.General.Serialization
{
    internal class FontWeightJsonConverter : JsonConverter
    {
        public override bool CanConvert(Type objectType)
        {
            return objectType == typeof(FontWeight);
        }

        public override void WriteJson(JsonWriter writer, object value, JsonSerializer serializer)
        {
            var fontWeight = (FontWeight) value;
            writer.WriteValue(fontWeight.ToOpenTypeWeight());
        }

        public override object ReadJson(JsonReader reader, Type objectType, object existingValue, JsonSerializer serializer)
        {
            if (objectType == typeof(FontWeight))
            {
                // Parsing the token's text form accepts both a numeric token and a quoted one, for
                // example 700 or "700".
                if (!int.TryParse(reader.Value.ToString(), out var fontWeightNumber))
                {
                    return FontWeights.Normal;
                }

                if (!FontUtils.TryGetFontWeight(fontWeightNumber, out var fontWeight))
                {
                    fontWeight = FontWeights.Normal;
                }

                return fontWeight;
            }

            throw new NotImplementedException();
        }
    }
}
