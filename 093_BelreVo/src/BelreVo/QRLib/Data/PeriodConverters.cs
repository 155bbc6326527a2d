using System;
using Newtonsoft.Json;

namespace BelreVo.QRLib.Data
{
    /// <summary>
    /// A period in a report option's JSON is its displayable text (2018, 2018Q1, 2018H1).
    /// </summary>
    class PeriodConverter : JsonConverter
    {
        public override bool CanConvert(Type objectType)
        {
            return objectType == typeof(Period);
        }

        public override object ReadJson(JsonReader reader, Type objectType, object existingValue, JsonSerializer serializer)
        {
            return new Period((string)reader.Value ?? "");
        }

        public override void WriteJson(JsonWriter writer, object value, JsonSerializer serializer)
        {
            writer.WriteValue(((Period)value).AsString());
        }
    }

    /// <summary>
    /// A date slice in a report option's JSON is its two letters (1D, 3M, 1Y).
    /// </summary>
    class DateSliceConverter : JsonConverter
    {
        public override bool CanConvert(Type objectType)
        {
            return objectType == typeof(DateSlice);
        }

        public override object ReadJson(JsonReader reader, Type objectType, object existingValue, JsonSerializer serializer)
        {
            return new DateSlice((string)reader.Value ?? "");
        }

        public override void WriteJson(JsonWriter writer, object value, JsonSerializer serializer)
        {
            writer.WriteValue(((DateSlice)value).AsString());
        }
    }
}
