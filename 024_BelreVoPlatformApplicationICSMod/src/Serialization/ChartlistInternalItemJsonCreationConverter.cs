/*
 * Picks the concrete chart-list item type while reading a ChartlistInternalItem from JSON: an
 * object whose Children value is an array becomes a group named by SerializeName, and anything
 * else becomes a chart.
 */
using System;
using BelreVo.Platform.Application.ICS.General.Serialization;
using BelreVo.Platform.Application.ICS.Model.Documents;
using Newtonsoft.Json.Linq;

namespace BelreVo.Platform.Application.ICS.Model.Serialization
{
    public class ChartlistInternalItemJsonCreationConverter : JsonCreationConverter<ChartlistInternalItem>
    {
        protected override ChartlistInternalItem Create(Type objectType, JObject jObject)
        {
            var serializeName = (string)jObject.Property("SerializeName");

            // A missing Children key or a null value yields a chart, not a group.
            var isFile = jObject["Children"] is JArray;
            return isFile
                ? (ChartlistInternalItem) new ChartlistInternalGroup(serializeName)
                : (ChartlistInternalItem) new ChartlistInternalChart()
                {
                    // we don't need file path with new Json file organization 
                    SerializedNameInFile = serializeName
                };
        }
    }
}
