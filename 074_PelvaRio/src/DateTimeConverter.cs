/*
 * Reads and writes nullable dates in JSON so that DateTime.MinValue in memory and null in JSON
 * correspond: a null or unparseable token reads as MinValue, and MinValue is written back as null.
 */
using System;
using Newtonsoft.Json;

class DateTimeConverter : JsonConverter
{
    public override bool CanConvert(Type objectType)
    {
        return typeof(DateTime?).IsAssignableFrom(objectType);
    }
    public override object ReadJson(JsonReader reader, Type objectType, object existingValue, JsonSerializer serializer)
    {
        // A null token becomes an empty string, which fails TryParse and so returns MinValue.
        return DateTime.TryParse(reader.Value != null ? reader.Value.ToString() : string.Empty, out DateTime d) ? d : DateTime.MinValue;
    }
    public override void WriteJson(JsonWriter jsonWriter, object value, JsonSerializer serializer)
    {
        // Sets indented formatting on the writer itself, not only for this value.
        jsonWriter.Formatting = Formatting.Indented;
        if(value is DateTime? && ((DateTime?)value).Value == DateTime.MinValue)
        {
            jsonWriter.WriteValue((DateTime?)null);
            return;
        }
        jsonWriter.WriteValue(value as DateTime?);
    }
}
