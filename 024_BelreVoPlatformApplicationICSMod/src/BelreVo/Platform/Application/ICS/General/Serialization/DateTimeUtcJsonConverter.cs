/*
 * Serializes DateTime and DateTime? through Json.NET. On writing, the value is normalized to UTC
 * and written as an "o" string. On reading, Date tokens, DateTimeOffset values and strings all
 * become DateTime values with Kind Utc. Null is accepted only for the nullable type, and any other
 * token throws JsonSerializationException.
 */
using System;
using System.Globalization;
using Newtonsoft.Json;

namespace BelreVo.Platform.Application.ICS.General.Serialization
{
    /// <summary>
    /// Writes a <see cref="DateTime"/> as a round-trip UTC string ("2020-01-31T14:30:00.0000000Z")
    /// and reads it back with Kind Utc. Local times are converted to UTC first; times of
    /// unspecified kind are taken to be UTC already.
    /// </summary>
    public class DateTimeUtcJsonConverter : JsonConverter
    {
        public override bool CanConvert(Type objectType)
        {
            return objectType == typeof(DateTime) || objectType == typeof(DateTime?);
        }

        public override void WriteJson(JsonWriter writer, object value, JsonSerializer serializer)
        {
            if (value == null)
            {
                writer.WriteNull();
                return;
            }

            // With Kind Utc, the "o" format ends in Z. A Local 15:30 on a UTC+1 machine is written
            // as 14:30:00.0000000Z.
            writer.WriteValue(ToUtc((DateTime)value).ToString("o", CultureInfo.InvariantCulture));
        }

        public override object ReadJson(JsonReader reader, Type objectType, object existingValue, JsonSerializer serializer)
        {
            switch (reader.TokenType)
            {
                case JsonToken.Null:
                    // A null for a non-nullable DateTime is an error rather than
                    // DateTime.MinValue.
                    if (objectType == typeof(DateTime?))
                        return null;
                    throw new JsonSerializationException("A null cannot be read as a DateTime.");
                case JsonToken.Date:
                    // The reader already parsed the text (DateParseHandling.DateTime).
                    return ToUtc(reader.Value is DateTimeOffset offset ? offset.UtcDateTime : (DateTime)reader.Value);
                case JsonToken.String:
                    var text = (string)reader.Value;
                    // An empty string means null only for DateTime?. For DateTime it falls through
                    // to TryParse, which fails and throws.
                    if (string.IsNullOrEmpty(text) && objectType == typeof(DateTime?))
                        return null;
                    DateTime parsed;
                    // AssumeUniversal takes text with no offset as UTC. AdjustToUniversal shifts
                    // text with one, so "2020-01-31T15:30:00+01:00" becomes 14:30.
                    if (!DateTime.TryParse(text, CultureInfo.InvariantCulture,
                            DateTimeStyles.AdjustToUniversal | DateTimeStyles.AssumeUniversal, out parsed))
                        throw new JsonSerializationException(string.Format("'{0}' is not a date.", text));
                    // Forces Kind Utc whatever kind the parse produced.
                    return DateTime.SpecifyKind(parsed, DateTimeKind.Utc);
                default:
                    throw new JsonSerializationException("Unexpected token " + reader.TokenType + " for a DateTime.");
            }
        }

        private static DateTime ToUtc(DateTime value)
        {
            switch (value.Kind)
            {
                case DateTimeKind.Local:
                    // Uses the local time zone of the machine running the code.
                    return value.ToUniversalTime();
                case DateTimeKind.Unspecified:
                    // Only the label changes: the clock value is kept as it is.
                    return DateTime.SpecifyKind(value, DateTimeKind.Utc);
                default:
                    return value;
            }
        }
    }
}
