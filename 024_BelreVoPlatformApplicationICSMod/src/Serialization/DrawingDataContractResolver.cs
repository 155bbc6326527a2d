using BelreVo.Platform.Application.ICS.General.Drawings;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using Newtonsoft.Json.Serialization;
using System;
using System.Collections.Generic;
using System.Windows;

namespace BelreVo.Platform.Application.ICS.Model.Serialization
{
    /// <summary>
    /// Helper class for drawing data deserialization. Class used to convert drawing data JSON format to C# object and vice-versa.
    /// </summary>
    public class DrawingDataJsonConverter
    {
        /// <summary>
        /// Serializes a drawing to JSON.
        /// </summary>
        /// <param name="bdd">BaseDrawingData to serialize.</param>
        /// <returns>JSON string.</returns>
        public static string Serialize(BaseDrawingData bdd)
        {
            if (bdd == null) throw new ArgumentNullException("bdd");

            // Only serializable tools are written, so every saved drawing can be recreated later
            // by Create; other tools throw instead of producing JSON that could not be loaded
            // back.
            if (bdd.ToolType.IsSerializableTool())
            {
                return JsonConvert.SerializeObject(bdd);
            }

            throw new JsonSerializationException("Unsupported drawing tool.");
        }

        /// <summary>
        /// Serializes all drawings to JSON.
        /// </summary>
        /// <param name="drawingTools">All non-removed drawing tools.</param>
        /// <returns>JSON string.</returns>
        public static string Serialize(IDictionary<string, IList<BaseDrawingData>> drawingTools)
        {
            // These overloads do not check tool types, so unsupported drawings in the collection
            // are written as they are.
            return JsonConvert.SerializeObject(drawingTools);
        }

        public static string Serialize(IList<BaseDrawingData> drawingTools)
        {
            return JsonConvert.SerializeObject(drawingTools);
        }

        /// <summary>
        /// Deserializes JSON to a drawing object based on type.
        /// </summary>
        /// <typeparam name="T">BaseDrawingData or IDictionary<string, IList<BaseDrawingData>></typeparam>
        /// <param name="json">JSON string.</param>
        /// <returns>Deserialized drawing objects.</returns>
        public static T Deserialize<T>(string json)
        {
            // The converter is applied wherever a BaseDrawingData appears, so T can be one drawing
            // or a collection of them.
            return JsonConvert.DeserializeObject<T>(json, new BaseDrawingDataJsonConverter());
        }
    }

    /// <summary>
    /// Base drawing data JSON converter.
    /// </summary>
    internal class BaseDrawingDataJsonConverter : General.Serialization.JsonCreationConverter<BaseDrawingData>
    {
        /// <summary>
        /// Create the tool type based on drawing type.
        /// </summary>
        /// <param name="objectType">Drawing base type</param>
        /// <param name="jObject">JSON string</param>
        /// <returns>BaseDrawingData based on enum.</returns>
        protected override BaseDrawingData Create(Type objectType, JObject jObject)
        {
            // TOOLTYPE picks the concrete drawing class, so it must be read before any other
            // property can be populated.
            var tools = BaseDrawingData.GetDrawingToolEnum((string)jObject.Property("TOOLTYPE"));
            if (tools.IsSerializableTool())
            {
                var data = DrawingToolFactory.CreateEmptyDrawingTool(tools);
                // Sets the tool type explicitly, so the created object carries the type it was
                // chosen by even before population.
                data.ToolType = tools;
                return data;
            }

            throw new JsonSerializationException("Unsupported drawing tool.");
        }

        /// <summary>
        /// Validates the version of drawing data.
        ///      If a valid version is not found throw an exception.
        /// </summary>
        /// <param name="jObject">JSON string</param>
        /// <param name="target"></param>
        protected override void AssignPropertyPreDefaults(JObject jObject, BaseDrawingData target)
        {
            JToken version = jObject["VERSION"];
            // VERSION takes one of two shapes: a single integer from older saves, or an object
            // mapping class names to versions. Any other shape, including a missing key, is
            // rejected in the final else.
            if (version != null && version.Type == JTokenType.Integer) 
            {
                int versionInt = (int)version;
                // Integer versions above 3 are newer than this reader supports and are refused
                // rather than half-read.
                if (versionInt > 3)
                {
                    throw new FormatException("Invalid version");
                }
            }
            else if (version != null && version.Type == JTokenType.Object)
            {
                // if we have new format that specifies the version per class, perform validation here
                foreach (JProperty jProp in version)
                {
                    // Every entry must be an integer; one non-integer value fails the whole
                    // drawing.
                    if (jProp.Value.Type != JTokenType.Integer)
                    {
                        throw new FormatException("Corrupt version hash");
                    }
                    string key = jProp.Name;
                    int versionInt = jProp.Value.Value<int>();
                    int currentClassVersion = 0;
                    bool keyExists = target.VersionObj.TryGetValue(key, out currentClassVersion);
                    // Rejects a class key that this build does not know, as well as a saved
                    // version newer than the known one. A saved version of 2 against a current
                    // version of 3 passes; 4 against 3 throws.
                    if (currentClassVersion < versionInt || keyExists == false)
                    {
                        throw new FormatException("Invalid version");
                    }
                }
            }
            else
            {
                throw new FormatException("Missing Version key");
            }
        }

        /// <summary>
        /// Upgrade property post deserialization.
        /// </summary>
        /// <param name="jObject">JSON string</param>
        /// <param name="target"></param>
        protected override void AssignPropertyPostDefaults(JObject jObject, BaseDrawingData target)
        {
            var objType = target.GetType();

            // Only integer (legacy) versions are upgraded here; the per-class version object is
            // already current, so nothing is migrated. AssignPropertyPreDefaults has already
            // thrown if VERSION is missing, so indexing it directly cannot return null here.
            if(jObject["VERSION"].Type == JTokenType.Integer)
            {
                int versionInt = (int)jObject.Property("VERSION");
                target.BaseDrawingUpgradeHelper(jObject, versionInt);

                // The movable-series upgrade runs after the base upgrade, and only for
                // MovableSeriesDrawingData and its subclasses.
                if (typeof(MovableSeriesDrawingData).IsAssignableFrom(objType))
                {
                    var movableSeries = target as MovableSeriesDrawingData;
                    movableSeries.MovableSeriesUpgradeHelper(jObject, versionInt);
                }
            }
        }
    }

    /// <summary>
    /// Drawing Tools JSON converter.
    /// </summary>
    public class DrawingToolsEnumTypeJsonConverter : Core.EnumTypeDescriptionJsonConverter<DrawingTools>
    {
        /// <summary>
        /// Reads the value for drawing tool enum.
        /// </summary>
        public override object ReadJson(JsonReader reader, Type objectType, object existingValue, JsonSerializer serializer)
        {
            // Only string values for DrawingTools are read; any other token or target type throws.
            if (objectType == typeof(DrawingTools) && reader.ValueType == typeof(string))
            {
                var dtEnum = BaseDrawingData.GetDrawingToolEnum((string)reader.Value);
                return dtEnum;
            }

            throw new NotImplementedException();
        }
    }

    /// <summary>
    /// ICS_Adapter.Data JSON converter.
    /// </summary>
    internal class IcsAdapterDataItemsJsonConverter : JsonConverter
    {
        /// <summary>
        /// Determines whether this instance can convert type.
        /// </summary>
        public override bool CanConvert(Type objectType)
        {
            return objectType == typeof(IEnumerable<ICS_Adapter.Data>);
        }

        /// <summary>
        /// Writes the JSON value.
        /// </summary>
        public override void WriteJson(JsonWriter writer, object value, JsonSerializer serializer)
        {
            serializer.Serialize(writer, value);
        }

        /// <summary>
        /// Reads the JSON value.
        /// </summary>
        public override object ReadJson(JsonReader reader, Type objectType, object existingValue, JsonSerializer serializer)
        {
            var items = new List<ICS_Adapter.Data>();
            foreach (var jObject in JArray.Load(reader))
            {
                ICS_Adapter.Data data = new ICS_Adapter.Data();

                // backwards compatibility (drawing data that wasn't deserialized right and saved as string)
                if (jObject.Type == JTokenType.String)
                {
                    data = JsonConvert.DeserializeObject<ICS_Adapter.Data>(jObject.Value<string>());
                }
                // JSON (newer saved drawings)
                else if (jObject.Type == JTokenType.Object)
                {
                    // Populate fills the new instance using the outer serializer's settings and
                    // converters.
                    serializer.Populate(jObject.CreateReader(), data);
                }
                else
                {
                    // Tokens that are neither strings nor objects, such as null or numbers, stop
                    // the whole read.
                    throw new NotImplementedException();
                }

                items.Add(data);
            }
            return items;
        }
    }

    public class IcsAdapterJsonConverter : General.Serialization.JsonCreationConverter<ICS_Adapter>
    {
        protected override ICS_Adapter Create(Type objectType, JObject jObject)
        {
            return new ICS_Adapter();
        }

        protected override void AssignPropertyPreDefaults(JObject jObject, ICS_Adapter target)
        {
            var version = jObject["VERSION"];
            if (version != null && version.Type == JTokenType.Integer)
            {
                // Versions up to and including CurrentVersion are accepted; a missing or
                // non-integer VERSION is refused as well.
                if ((int) version > ICS_Adapter.CurrentVersion)
                {
                    throw new FormatException("Invalid version");
                }
            }
            else
            {
                throw new FormatException("Invalid version");
            }
        }
    }
}
