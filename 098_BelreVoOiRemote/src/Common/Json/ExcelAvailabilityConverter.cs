/*
 * Json.NET converter that writes ExcelAvailability as its integer value and reads an integer back
 * into the enum. A JSON null reads as null.
 */
using System;
using DMInterfaces.Pitchbook.Models.PrimitivesApi;
using Newtonsoft.Json;

namespace BelreVo.OiRemote.Common.Json
{
    class ExcelAvailabilityConverter : JsonConverter
    {
        public static readonly ExcelAvailabilityConverter Singleton =
            new ExcelAvailabilityConverter();

        public override bool CanConvert(Type objectType) =>
            objectType == typeof(ExcelAvailability);

        public override object ReadJson(JsonReader reader, Type objectType, object existingValue, JsonSerializer serializer)
        {
            if (reader.TokenType == JsonToken.Null)
            {
                return null;
            }

            // A token that cannot be read as an int throws here. Example: 2 becomes
            // (ExcelAvailability)2 with no range check.
            var jtoken = serializer.Deserialize<int>(reader);

            return (ExcelAvailability) jtoken;
        }

        public override void WriteJson(JsonWriter writer, object value, JsonSerializer serializer) =>
            serializer.Serialize(writer, (int) value);
    }
}
