/*
 * Writes a FormattedTextBlock to JSON as a flat object with Bounds, Text and FontInfo entries, and
 * refuses to read one back. WriteJson builds the bounds from the block's origin and the text's
 * measured size, then passes the resulting dictionary back to the serializer.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows;
using BelreVo.Platform.Application.ICS.Batching;
using Newtonsoft.Json;

namespace BelreVo.Platform.Application.ICS.General.Serialization
{
    public class FormattedTextBlockConverter : JsonConverter
    {

        public override bool CanConvert(Type objectType)
        {
            return (objectType == typeof(FormattedTextBlock));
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
            var block = value as FormattedTextBlock;
            if (block == null)
                throw new ArgumentException("type mismatch on value");

            // A RectJsonConverter is added to the shared serializer only if none is already
            // registered, so repeated writes do not pile up duplicates; the Bounds Rect below is
            // written through it.
            if (!serializer.Converters.OfType<RectJsonConverter>().Any())
                serializer.Converters.Add(new RectJsonConverter());

            serializer.Serialize(writer, 
                new Dictionary<string, object>
                {
                    { "Bounds", new Rect
                    { X = block.Origin.X, Y = block.Origin.Y, Width = block.Text.Width, Height = block.Text.Height } },
                    { "Text", block.Text.Text },
                    { "FontInfo", block.Font }
                });
        }

    }
}
