using System;
using BelreVo.Interop.WelleDor;
using Newtonsoft.Json;

namespace BelreVo.Platform.Application.ICS.Model.Serialization
{
    /// <summary>
    /// Type specific implementation of <see cref="JsonConverter"/> for the <see cref="FCPosition"/> type
    /// </summary>
    public class FcPositionJsonConverter : JsonConverter
    {
        /// <summary>
        /// These strings are the saved form of FCPosition and are compared exactly on reading, so
        /// renaming one breaks existing files.
        /// </summary>
        private const string Left = "Left";
        private const string Right = "Right";
        private const string Center = "Center";
        private const string Default = "Default";

        /// <summary>
        /// Can convert
        /// </summary>
        /// <param name="objectType">type</param>
        /// <returns>true / false</returns>
        public override bool CanConvert(Type objectType)
        {
            return (objectType == typeof(FCPosition));
        }
        /// <summary>
        /// Write json
        /// </summary>
        /// <param name="writer">Json Writer</param>
        /// <param name="value">Object</param>
        /// <param name="serializer">Json serializer</param>
        public override void WriteJson(JsonWriter writer, object value, JsonSerializer serializer)
        {
            var pos = (FCPosition)value;
            // Any position other than left, right or center is saved as "Default".
            var s = Default;
            switch (pos)
            {
                case FCPosition.FC_POSITION_LEFT:
                    s = Left;
                    break;
                case FCPosition.FC_POSITION_RIGHT:
                    s = Right;
                    break;
                case FCPosition.FC_POSITION_CENTER:
                    s = Center;
                    break;
            }
            writer.WriteValue(s);
        }


        /// <summary>
        /// Read json
        /// </summary>
        /// <param name="reader">Json reader</param>
        /// <param name="objectType">type</param>
        /// <param name="existingValue">Object</param>
        /// <param name="serializer">Json serializer</param>
        /// <returns>FC Position</returns>
        public override object ReadJson(JsonReader reader, Type objectType, object existingValue, JsonSerializer serializer)
        {
            if (objectType != typeof (FCPosition))
            {
                throw new NotSupportedException();
            }
            // Expects the reader to sit on a scalar token; any string that does not match exactly,
            // case included, reads back as FCPosition.Default.
            var s = reader.Value.ToString();
            switch (s)
            {
                case Left:
                    return FCPosition.FC_POSITION_LEFT;
                case Right:
                    return FCPosition.FC_POSITION_RIGHT;
                case Center:
                    return FCPosition.FC_POSITION_CENTER;
            }
            return FCPosition.FC_POSITION_DEFAULT;
        }        
    }               
}
