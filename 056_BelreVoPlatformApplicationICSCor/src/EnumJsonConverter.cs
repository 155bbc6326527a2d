/*
 * Lets Json.NET write an enum of type T as its member name and read it back from a string. Writing
 * fails for values with no single named member; reading accepts only string tokens and only for
 * exactly type T.
 */
using System;
using Newtonsoft.Json;
using System.Diagnostics.Contracts;
using System.Runtime.Serialization;

namespace BelreVo.Platform.Application.ICS.Core {
    /// <summary>
    /// This custom json converter is used instead of EnumStringConverter since Json cannot do inversion on null Values
    /// It is based on the EnumStringConverter from Json library
    /// https://github.com/JamesNK/Newtonsoft.Json/blob/master/Src/Newtonsoft.Json/Converters/StringEnumConverter.cs
    /// </summary>
    public class EnumJsonConverter<T>: JsonConverter where T: struct {
        public override void WriteJson(JsonWriter writer, object value, JsonSerializer serializer) {
            Enum e = value as Enum;
            if (e == null) {
                throw new SerializationException(String.Format("Unable to cast object {0} to Enum type", value));
            }

            // Enum.GetName returns null for a value with no named constant in T, such as an
            // undefined number or a combination of flags, and the next check turns that into an
            // exception.
            string enumName = Enum.GetName(typeof (T), e);
            if (String.IsNullOrEmpty(enumName)) {
                throw new SerializationException(String.Format("Unable to serialize Enum by name {0}", value));
            }

            writer.WriteValue(enumName);
        }

        public override object ReadJson(JsonReader reader, Type objectType, object existingValue, JsonSerializer serializer) {
            // Any token other than a string, including a JSON null or a number, is rejected here
            // rather than converted.
            if (objectType != typeof(T) || !( reader.ValueType == typeof(string) )) {
                throw new InvalidOperationException("Cannot read JSON");
            }
            T val;
            if (!EnumExtensionMethods.TryParse<T>((string)reader.Value, out val)) {
                throw new SerializationException("Unable to deserialize Enum by name");
            }
            return val;
        }

        public override bool CanConvert(Type objectType) {
            // The IsEnum check lets T be constrained only to struct while still refusing value
            // types that are not enums.
            return typeof(T).IsEnum && objectType == typeof(T);
        }
    }
}
