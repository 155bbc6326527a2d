/*
 * Reads and writes values of enum T in JSON as their description text, not as names or numbers,
 * using the GetDescription and TryGetEnumFromDescription helpers. An optional default value is
 * returned when incoming text matches no description.
 */
using System;
using Newtonsoft.Json;

namespace BelreVo.Platform.Application.ICS.Core
{
    public class EnumTypeDescriptionJsonConverter<T> : JsonConverter where T : struct  // Workaround: "where T : Enum"
    {
        private readonly T? _defaultEnumValue;

        public EnumTypeDescriptionJsonConverter() : this(null)
        {
        }

        public EnumTypeDescriptionJsonConverter(T? defaultEnumValue)
        {
            _defaultEnumValue = defaultEnumValue;
        }

        /// <summary>
        /// Matches only the exact type T, so a property of type T? is not handled by this
        /// converter.
        /// </summary>
        public override bool CanConvert(Type objectType) => typeof(T).IsEnum && objectType == typeof(T);
        public override void WriteJson(JsonWriter writer, object value, JsonSerializer serializer)
        {
            // Writing throws when the enum value yields a null or empty description.
            var enumDescription = (value as Enum).GetDescription();

            if (string.IsNullOrEmpty(enumDescription))
                throw new JsonSerializationException($"Enum '{value}' has no 'Description' attribute.");

            writer.WriteValue(enumDescription);
        }

        public override object ReadJson(JsonReader reader, Type objectType, object existingValue, JsonSerializer serializer)
        {
            if (objectType == typeof(T) && reader.ValueType == typeof(string))
            {
                Enum enumValue;
                var description = (string) reader.Value;

                if (EnumExtensionMethods.TryGetEnumFromDescription(typeof(T), description, out enumValue))
                    return enumValue;

                if (_defaultEnumValue.HasValue)
                    return _defaultEnumValue;

                throw new JsonSerializationException($"Invalid enum description for '{description}'");
            }

            // Any token that is not a string, such as a number or a JSON null, ends up here.
            throw new NotImplementedException();
        }
    }
}
