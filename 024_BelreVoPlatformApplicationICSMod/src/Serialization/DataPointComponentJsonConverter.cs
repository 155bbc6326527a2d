using System;
using BelreVo.Platform.Application.ICS.Core;
using BelreVo.Platform.Application.ICS.General;
using BelreVo.Platform.Application.ICS.Model.Drawings;
using BelreVo.Platform.Application.ICS.General.Serialization;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using EnumExtensionMethods = BelreVo.Platform.Application.ICS.Core.EnumExtensionMethods;

namespace BelreVo.Platform.Application.ICS.Model.Serialization
{
    /// <summary>
    /// Converts a DataPointComponent to a two-property object, "Type" holding the data type's
    /// description and "Value" holding the value; ReadJson parses the same shape back.
    /// </summary>
    public class DataPointComponentJsonConverter : JsonConverter
    {
        /// <summary>
        /// Serialize to Json string
        /// </summary>
        /// <param name="writer">JsonWriter</param>
        /// <param name="value">Component needs to be serialized</param>
        /// <param name="serializer">JsonSerializer</param>
        public override void WriteJson(JsonWriter writer, object value, JsonSerializer serializer)
        {
            DataPointComponent dpc = value as DataPointComponent;
            if (dpc == null)
            {
                // A value that is not a DataPointComponent writes nothing at all, not even a JSON
                // null.
                return;
            }

            // Make a custom Json object
            writer.WriteStartObject();

            // First part of the line, Type of Data
            writer.WritePropertyName("Type"); //Type
            writer.WriteValue(dpc.Type.GetDescription());

            // Second part of the line, Value of Data
            writer.WritePropertyName("Value");
            // Every DataType written here needs a matching case in ReadJson, or saved files will
            // not load back.
            switch (dpc.Type)
            {
                case General.DataType.Float:
                case General.DataType.Int:
                case General.DataType.String:
                case General.DataType.Enum:
                    {
                        writer.WriteValue(dpc.Value);
                        break;
                    }
                case General.DataType.DateTime:
                // Dates are stored as a JSON string that itself contains a UTC-serialized date, so
                // ReadJson must first read a string and then deserialize it again.
                case General.DataType.Date:
                    {
                        // serialize DateTime using UTC
                        writer.WriteValue(JsonConvert.SerializeObject(dpc.Value, new DateTimeUtcJsonConverter()));
                        break;
                    }
                default:
                    // An unknown data type fails the save rather than writing a half-finished
                    // object.
                    throw new ArgumentOutOfRangeException();
            }

                writer.WriteEndObject();
        }

        /// <summary>
        /// Deserialize from Json string
        /// </summary>
        /// <param name="reader">JsonReader</param>
        /// <param name="objectType">Type of Component</param>
        /// <param name="existingValue">null</param>
        /// <param name="serializer">JsonSerializer</param>
        /// <returns>DataPointComponent</returns>
        public override object ReadJson(JsonReader reader, Type objectType, object existingValue, JsonSerializer serializer)
        {
            JObject jsonObj = JObject.Load(reader);
            JToken typeToken = jsonObj["Type"];
            JToken valueToken = jsonObj["Value"];

            DataType dataType;
            // The type must match an enum description exactly; an unknown or missing description
            // throws instead of guessing a type.
            if (!EnumExtensionMethods.TryGetEnumFromDescription(typeof(DataType), typeToken.Value<string>(), out dataType))
            {
                throw new JsonSerializationException("Invalid enum description");
            }

            switch (dataType)
            {
                // If it is customized empty string, return null
                // This will help to check if the value is set when reading from a File
                case General.DataType.String:
                    {
                        // String values are never restored: any String component reads back as
                        // null, whatever was saved in "Value".
                        return null;
                    }
                case General.DataType.DateTime:
                case General.DataType.Date:
                {
                        // The inner string is parsed with the same UTC converter used when
                        // writing, so the stored instant round-trips unchanged.
                        DateTime value = JsonConvert.DeserializeObject<DateTime>(valueToken.Value<string>(), new DateTimeUtcJsonConverter());
                        return DataPointComponentFactory.CreateDataPointComponent(value, dataType);
                }
                case General.DataType.Int:
                {
                    return DataPointComponentFactory.CreateDataPointComponent(valueToken.Value<int>(), dataType);
                }
                case General.DataType.Float:
                {
                    return DataPointComponentFactory.CreateDataPointComponent(valueToken.Value<double>(), dataType);
                }
                case General.DataType.Enum:
                {
                    return DataPointComponentFactory.CreateDataPointComponent(valueToken.Value<string>(), dataType);
                }
                default:
                    throw new ArgumentOutOfRangeException();
                }
            }

        /// <summary>
        /// Convert DataPointComponent
        /// </summary>
        /// <param name="objectType">Type</param>
        /// <returns>true / false</returns>
        public override bool CanConvert(Type objectType)
        {
            return typeof(DataPointComponent).IsAssignableFrom(objectType);
        }
    }
}
