/*
 * Chooses the concrete data item definition class from the DataItemDefinitionType tag before
 * deserializing. Plain and calculation definitions map directly. Custom definitions resolve a CLR
 * type from the CustomType name through CustomDataSourceStore, and only
 * YieldCurveSpreadDataItemDefinition is handled among those.
 */
using System;

using BelreVo.Platform.Application.ICS.General;
using BelreVo.Platform.Application.ICS.Model.ChartBasicObjects.Data.DataSource;
using BelreVo.Platform.Application.ICS.Model.DataDefinition;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using BelreVo.Platform.Application.ICS.Core;

namespace BelreVo.Platform.Application.ICS.Model.Serialization
{
    public class DataItemDefinitionJsonConverter : JsonConverter
    {
        public override void WriteJson(JsonWriter writer, object value, JsonSerializer serializer)
        {
            serializer.Serialize(writer, value);
        }

        public override object ReadJson(JsonReader reader, Type objectType, object existingValue, JsonSerializer serializer)
        {
            JObject j = JObject.Load(reader);
            var key = j.Property("DataItemDefinitionType");
            DataItemDefinitionType dataItemDefinitionType;
            if (key == null)
            {
                // Legacy support for 2.72 and older files, treats all of the data item definitions as default
                dataItemDefinitionType = DataItemDefinitionType.DataItemDefinition;
            }
            else
            {
                // The tag string goes through GetEnumFromDescription rather than Enum.Parse, so it
                // must match what that helper maps.
                dataItemDefinitionType = (DataItemDefinitionType)typeof(DataItemDefinitionType).GetEnumFromDescription((string)key.Value);
            }

            if (dataItemDefinitionType == DataItemDefinitionType.DataItemDefinition)
            {
                // ToObject is called without the passed serializer, so the caller's serializer
                // settings and converters are not used for the body.
                return j.ToObject<DataItemDefinition>();
            }

            if (dataItemDefinitionType == DataItemDefinitionType.CalculationDataItemDefinition)
            {
                return j.ToObject<CalculationDataItemDefinition>();
            }

            if (dataItemDefinitionType == DataItemDefinitionType.CustomDataItemDefinition)
            {
                // The CustomType string names the registered type, and any resolved type other
                // than YieldCurveSpreadDataItemDefinition ends in NotImplementedException.
                Type type = CustomDataSourceStore.GetInstance().GetCustomType((string)j["CustomType"]);

                if (type == typeof(YieldCurveSpreadDataItemDefinition))
                {
                    return j.ToObject<YieldCurveSpreadDataItemDefinition>();
                }

                throw new System.NotImplementedException("Type: " + type + " not supported");
            }

            // Reached for any other DataItemDefinitionType value.
            throw new System.NotImplementedException();
        }

        public override bool CanConvert(Type objectType)
        {
            return typeof(IDataItemDefinition).IsAssignableFrom(objectType);
        }
    }
}
