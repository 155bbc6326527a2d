/*
 * Maps the HostContextAppType and HostContextUiType enums to and from lowercase JSON strings for
 * Newtonsoft.Json. Each converter reads a string token and matches its exact text, and writes by
 * matching the enum value. A JSON null reads as null, and a null value writes as JSON null. Any
 * value outside the listed cases throws InvalidOperationException in either direction. Each
 * converter exposes a shared Singleton instance.
 */
using System;
using Newtonsoft.Json;
using BelreVo.OiRemote.HostContext.Enums;

namespace BelreVo.OiRemote.HostContext.Json
{
    internal class HostContextAppTypeConverter : JsonConverter
    {
        /// <summary>
        /// Covers both the plain and the nullable enum, so a null token can be read for a nullable
        /// target.
        /// </summary>
        public override bool CanConvert(Type t) => t == typeof(HostContextAppType) || t == typeof(HostContextAppType?);

        public override object ReadJson(JsonReader reader, Type t, object existingValue, JsonSerializer serializer)
        {
            // Checked before deserializing, so a JSON null yields null instead of reaching the
            // switch and throwing.
            if (reader.TokenType == JsonToken.Null) return null;
            var value = serializer.Deserialize<string>(reader);
            // Matching is exact and case-sensitive, so "Document" or " document" falls through to
            // the throw.
            switch (value)
            {
                case "document":
                    return HostContextAppType.Document;
                case "presentation":
                    return HostContextAppType.Presentation;
                case "spreadsheet":
                    return HostContextAppType.Spreadsheet;
            }
            // The message includes the rejected text; the UiType reader's message does not.
            throw new InvalidOperationException("Cannot unmarshal type AppType: " + value + ".");
        }

        public override void WriteJson(JsonWriter writer, object untypedValue, JsonSerializer serializer)
        {
            if (untypedValue == null)
            {
                serializer.Serialize(writer, null);
                return;
            }
            // Unboxing cast: a value that is not this enum throws InvalidCastException before the
            // switch.
            var value = (HostContextAppType)untypedValue;
            switch (value)
            {
                case HostContextAppType.Document:
                    serializer.Serialize(writer, "document");
                    return;
                case HostContextAppType.Presentation:
                    serializer.Serialize(writer, "presentation");
                    return;
                case HostContextAppType.Spreadsheet:
                    serializer.Serialize(writer, "spreadsheet");
                    return;
            }
            // Reached for an enum value with no case, for example a number cast to
            // HostContextAppType.
            throw new InvalidOperationException($"Cannot marshal type AppType: {value}.");
        }

        /// <summary>
        /// The converter keeps no state, so this one object can be reused.
        /// </summary>
        public static readonly HostContextAppTypeConverter Singleton = new HostContextAppTypeConverter();
    }

    internal class HostContextUiTypeConverter : JsonConverter
    {
        public override bool CanConvert(Type t) => t == typeof(HostContextUiType) || t == typeof(HostContextUiType?);

        public override object ReadJson(JsonReader reader, Type t, object existingValue, JsonSerializer serializer)
        {
            if (reader.TokenType == JsonToken.Null) return null;
            var value = serializer.Deserialize<string>(reader);
            switch (value)
            {
                case "dialog":
                    return HostContextUiType.Dialog;
                case "sidebar":
                    return HostContextUiType.Sidebar;
            }
            throw new InvalidOperationException("Cannot unmarshal type UiType");
        }

        public override void WriteJson(JsonWriter writer, object untypedValue, JsonSerializer serializer)
        {
            if (untypedValue == null)
            {
                serializer.Serialize(writer, null);
                return;
            }
            var value = (HostContextUiType)untypedValue;
            switch (value)
            {
                case HostContextUiType.Dialog:
                    serializer.Serialize(writer, "dialog");
                    return;
                case HostContextUiType.Sidebar:
                    serializer.Serialize(writer, "sidebar");
                    return;
            }
            throw new InvalidOperationException("Cannot marshal type UiType");
        }

        public static readonly HostContextUiTypeConverter Singleton = new HostContextUiTypeConverter();
    }
}
