using System;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using BelreVo.Platform.Application.ICS.Core;
using BelreVo.Platform.Application.ICS.General;
using BelreVo.Platform.Application.ICS.Model.DataDefinition;
using EnumExtensionMethods = BelreVo.Platform.Application.ICS.Core.EnumExtensionMethods;

namespace BelreVo.Platform.Application.ICS.Model.Serialization
{
    /// <summary>
    /// Custom JSON Converter for DataTypes class to ensure that the X and Y values are serialized using <see cref="DescriptionAttribute"/> string values.
    /// This converter is needed because JSON can't directly deserialize simple objects from strings when they don't have the JsonConvert attribute directly on them,
    /// instead we have to create an object that has a JsonProperty attribute on it, and define the conversion using that.
    /// (We can apply the JsonConverter attribute to the Enum DataType and use the default serialization.)
    /// </summary>
    internal class DataTypesJsonConverter : JsonConverter
    {
        #region Public Methods and Operators

        /// <summary>
        /// Serializes the specified DataTypes value using the description string values of X and Y enums.
        /// </summary>
        /// <param name="writer"> The writer. </param>
        /// <param name="value"> The value. </param>
        /// <param name="serializer"> The serializer. </param>
        public override void WriteJson(JsonWriter writer, object value, JsonSerializer serializer)
        {
            // The `as` cast gives null for any other type, and the property reads below would then
            // throw; CanConvert allows only DataTypes.
            var dataType = value as DataTypes;

            writer.WriteStartObject();

            writer.WritePropertyName("X");
            // The enums go through the serializer, so any converter set up for DataType decides
            // how X and Y are written.
            serializer.Serialize(writer, dataType.X);
            writer.WritePropertyName("Y");
            serializer.Serialize(writer, dataType.Y);

            writer.WriteEndObject();
        }

        /// <summary>
        /// Reads the JSON representation using description strings and converts it to a DataTypes value.
        /// </summary>
        /// <param name="reader">The source reader.</param>
        /// <param name="objectType">The object type.</param>
        /// <param name="existingValue">The existing value.</param>
        /// <param name="serializer">The serializer.</param>
        /// <returns>
        /// A new instance of DataTypes based on the values contained in the JSON.
        /// </returns>
        public override object ReadJson(JsonReader reader, Type objectType, object existingValue, JsonSerializer serializer)
        {
            // A missing X or Y property gives a null string, and that parse leaves its value at
            // the enum default.
            var dataTypesJson = JObject.Load(reader);
            var xValueString = (string)dataTypesJson.Property("X");
            var yValueString = (string)dataTypesJson.Property("Y");

            DataType parsedX;
            // The success flags are ignored; a failed parse leaves the default value, which the
            // checks below then replace.
            EnumExtensionMethods.TryGetEnumFromDescription(typeof(DataType), xValueString, out parsedX);
            DataType parsedY;
            EnumExtensionMethods.TryGetEnumFromDescription(typeof(DataType), yValueString, out parsedY);

            // For backward-compatibility, if we get "none" then we assume the older value and map to "Date"
            parsedX = parsedX == DataType.None ? DataType.Date : parsedX;

            // For backward-compatibility, if we get "none" then we assume the older value and map to "Number"
            parsedY = parsedY == DataType.None ? DataType.Float : parsedY;

            return new DataTypes(parsedX, parsedY);
        }

        /// <summary>
        /// Determines whether this instance can convert the specified object type.
        /// </summary>
        /// <param name="objectType">Type of the object.</param>
        /// <returns>
        /// <c>true</c> if this instance can convert the specified object type; otherwise, <c>false</c>.
        /// </returns>
        public override bool CanConvert(Type objectType)
        {
            // Only the exact DataTypes type matches; derived types are not converted.
            return objectType == typeof(DataTypes);
        }

        #endregion
    }
}
