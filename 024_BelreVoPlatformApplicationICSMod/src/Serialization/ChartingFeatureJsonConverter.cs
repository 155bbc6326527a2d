using System;
using System.Diagnostics.Contracts;
using BelreVo.Platform.Application.ICS.Model.Documents;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;

namespace BelreVo.Platform.Application.ICS.Model.Serialization
{
    /// <summary>
    /// JsonConverter used to deserialize a <see cref="ChartingFeature"/> from a JSON source. 
    /// </summary>
    class ChartingFeatureJsonConverter : JsonConverter
    {
        /// <summary>
        /// Reads the "FeatureBlob" property as type T; a missing blob throws before anything is
        /// built.
        /// </summary>
        private static T CreateFeatureData<T>(JObject jObject) where T : IChartingFeatureData
        {
            Contract.Requires(jObject != null);
            // for a given IChartingFeatureData, take its FeatureBlob blob from the jObject and deserialize
            // into the specific object type. 
            var featureData = jObject["FeatureBlob"].ToObject<T>();
            return featureData;
        }

        // route the JSON that is known to be from a particular IChartingFeatureData type and convert it to the
        // known ChartingFeatureObject and return the newly created instance.
        private static ChartingFeature<T> CreateChartingFeature<T>(JObject jObject)
            where T : IChartingFeatureData
        {
            Contract.Requires(jObject != null);
            var featureData = CreateFeatureData<T>(jObject);
            // The descriptor comes from the JSON, not from the feature type, so the saved version
            // data is kept.
            var chartingFeature = new ChartingFeature<T>(CreateChartingFeatureDescriptor(jObject), featureData);

            return chartingFeature;
        }

        private static ChartingFeatureDescriptor CreateChartingFeatureDescriptor(JObject jObject)
        {
            Contract.Requires(jObject != null);
            var descriptor = jObject["Descriptor"].ToObject<ChartingFeatureDescriptor>();
            return descriptor;
        }

        // Guess which IChartingFeatureData object it is based on the type tag in the incoming JSON
        // and deserialize into the object instance that can route to the actual feature data. 
        // Note that HEADER information from derived feature data classes is also serialized (i.e. Descriptor). 

        /// <summary>
        /// Serialize to string
        /// </summary>
        /// <param name="writer">JsonWriter</param>
        /// <param name="value">Object value</param>
        /// <param name="serializer">JsonSerializer</param>
        public override void WriteJson(JsonWriter writer, object value, JsonSerializer serializer)
        {
#pragma warning disable 618
            serializer.Serialize(writer, value);
#pragma warning restore 618
        }

        /// <summary>
        /// Deserialize from string
        /// </summary>
        /// <param name="reader">JsonReader</param>
        /// <param name="objectType">type</param>
        /// <param name="existingValue">Object</param>
        /// <param name="serializer">JsonSerializer</param>
        /// <returns>ChartingFeature</returns>
        public override Object ReadJson(JsonReader reader, Type objectType, object existingValue, JsonSerializer serializer)
        {
            // The whole object is loaded first so the type tag can be read before choosing the
            // target type, whatever the property order.
            JObject jObject = JObject.Load(reader);
            // A missing tag gives null, which falls to the default branch.
            string featureBlobType = (string)jObject.Property("FeatureBlobType");

            // Each tag must equal the identifier of its feature descriptor; a feature added
            // without a case here is lost on reading.
            switch (featureBlobType)
            {
                case "SeriesBehaviorsFeature":
                    {
                        return CreateChartingFeature<SeriesBehaviorSerialization.SeriesBehaviorsFeature>(jObject);
                    }
                case "DrawingToolDateTimeFeature":
                    {
                        return CreateChartingFeature<Drawings.DrawingToolDateTimeFeature>(jObject);
                    }
                case "IntradayFrequencyFeature":
                    {
                        return CreateChartingFeature<Perquency.IntradayFrequencyFeature>(jObject);
                    }
                case "FixedTimeFeature":
                    {
                        return CreateChartingFeature<FixedTimeFeature>(jObject);
                    }
                case "ZoomPlotChartingFeature":
                    {
                        return CreateChartingFeature<HorizontalZoom.ZoomPlotChartingFeature>(jObject);
                    }
                case "EnablePrePostTradingFeature":
                    {
                        return CreateChartingFeature<EnablePrePostTradingFeature>(jObject);
                    }
                case "AlternatingBackgroundFeature":
                    {
                        return CreateChartingFeature<AlternatingBackgroundFeature>(jObject);
                    }
                case "SeriesColorsFeature":
                    return CreateChartingFeature<SeriesColorSettings.SeriesColorsFeature>(jObject);

                case "PrimaryYAxisFeature":
                    return CreateChartingFeature<Axis.PrimaryYAxisFeature>(jObject);

                case "UserHasHiddenSeriesFeature":
                    {
                        return CreateChartingFeature<UserHasHiddenSeriesFeature>(jObject);
                    }
                case "PreviousCloseFeature":
                    {
                        return CreateChartingFeature<SeriesBehaviorSerialization.FieldBinStrategyFeatures.PreviousCloseFeature>(jObject);
                    }
                case "TechnicalIndicatorsFeature":
                    {
                        return CreateChartingFeature<TechnicalIndicatorsFeature.TechnicalIndicatorsFeature>(jObject);
                    }
                case "SeriesTransformationsFeature":
                    {
                        return CreateChartingFeature<SeriesMathandTransforms.SeriesTransformationsFeature>(jObject);
                    }
                case "YieldCurveRealtimeFeature":
                    {
                        return CreateChartingFeature<ChartTypes.YieldCurve.Serialization.YieldCurveRealtimeFeature>(jObject);
                    }
                case "ChartReportFeature":
                    {
                        return CreateChartingFeature<ChartReport.ChartReportFeature>(jObject);
                    }
                default:
                    // Unknown tags give an empty placeholder feature, so files with newer or
                    // unknown features still load.
                    return new ChartingFeature<EmptyChartingFeature>(EmptyChartingFeature.Descriptor, EmptyChartingFeature.Instance);
            }
        }

        /// <summary>
        /// Convert to ChartingFeature
        /// </summary>
        /// <param name="objectType">type</param>
        /// <returns>true / false</returns>
        public override bool CanConvert(Type objectType)
        {
            // CanWrite is false, so Json.NET never calls WriteJson and features are written by
            // default serialization.
            return typeof(ChartingFeature).IsAssignableFrom(objectType);
        }

        /// <summary>
        /// Can write
        /// </summary>
        public override bool CanWrite => false;
    }
}
