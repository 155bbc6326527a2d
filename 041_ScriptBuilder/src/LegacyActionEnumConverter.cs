using System;
using Newtonsoft.Json;

namespace ScriptBuilder
{
    /// <summary>
    /// Reads the output of scripts saved before outputType: their action "type", written as the
    /// output's name (any case) or number. Anything else reads as NONE, so the script's outputType
    /// is used.
    /// </summary>
    public class LegacyActionEnumConverter : JsonConverter
    {
        public override bool CanConvert(Type objectType)
        {
            return objectType == typeof(OutputType);
        }

        public override object ReadJson(JsonReader reader, Type objectType, object existingValue, JsonSerializer serializer)
        {
            OutputType output;
            if (reader.TokenType == JsonToken.Integer && Enum.IsDefined(typeof(OutputType), Convert.ToInt32(reader.Value)))
            {
                return (OutputType)Convert.ToInt32(reader.Value);
            }
            if (reader.TokenType == JsonToken.String && Enum.TryParse((string)reader.Value, true, out output))
            {
                return output;
            }
            return OutputType.NONE;
        }

        public override void WriteJson(JsonWriter writer, object value, JsonSerializer serializer)
        {
            writer.WriteValue(value.ToString());
        }
    }
}
