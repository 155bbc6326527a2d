/*
 * Builds a ContextRelativeDate from a JSON object that holds an optional FQL string and a required
 * CRDEnum string. A non-empty FQL takes precedence, otherwise the parsed enum value is used.
 * Writing is handed to the passed serializer.
 */
using System;
using BelreVo.Platform.Application.ICS.General;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;

namespace BelreVo.Platform.Application.ICS.Model.Serialization
{
    /// <summary>
    /// Converter class that allows the Newtonsoft Json deserializer to know how to create
    /// a ContextRelativeDate instance out of raw "parseable" data. 
    /// </summary>
    public class ContextRelativeDateConverter : JsonConverter
    {
        public override void WriteJson(JsonWriter writer, object value, JsonSerializer serializer)
        {
            serializer.Serialize(writer, value);
        }

        public override object ReadJson(JsonReader reader, Type objectType, object existingValue, JsonSerializer serializer)
        {
            JObject JObj = JObject.Load(reader);
            JToken contextRelativeDateString = JObj["FQL"];
            JToken contextRelativeDateEnum = JObj["CRDEnum"];

            // FQL may be absent or null, but any other non-string token type is rejected.
            if (contextRelativeDateString != null && contextRelativeDateString.Type != JTokenType.String && contextRelativeDateString.Type != JTokenType.Null)
              throw new FormatException("Unable to get 'FQL' Json Key");

            // CRDEnum is checked and parsed even when FQL is set, so a bad enum fails the read
            // although its value would then go unused.
            if (contextRelativeDateEnum.Type != JTokenType.String)
                throw new FormatException("Unable to get 'CRDEnum' Json Key");

            string objCalcEndDateStr = contextRelativeDateString == null ? null : contextRelativeDateString.Value<string>();

            string crdEnumValue = contextRelativeDateEnum.Value<string>();
            ContextRelativeDateEnum enumValue;
            try
            {
                // The parse ignores case, and any parse failure is rewrapped as a FormatException
                // with the original as its inner exception.
                enumValue = (ContextRelativeDateEnum)Enum.Parse(typeof(ContextRelativeDateEnum), crdEnumValue, true);
            }
            catch (Exception ex)
            {
                throw new FormatException("unable to parse ContextRelativeDateEnum enum", ex);
            }

            // An empty FQL string counts as absent, so an object with FQL set to "" is built from
            // the enum.
            if (!String.IsNullOrEmpty(objCalcEndDateStr))
            {
                return new ContextRelativeDate(objCalcEndDateStr);
            }
            else
            {
                return new ContextRelativeDate(enumValue);
            }
        }

        public override bool CanConvert(Type objectType)
        {
            return typeof(ContextRelativeDate).IsAssignableFrom(objectType);
        }
    }
}
