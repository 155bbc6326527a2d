/*
 * Converts configuration options to and from a JSON object with three properties: the descriptor,
 * the value and the value type. WriteJson writes the descriptor first. It then uses the
 * descriptor's OptionType to choose a serialization proxy that mirrors the option's value, and
 * writes the value type last. ReadJson loads the whole object, reads the descriptor first, and
 * uses the same OptionType to decide which proxy or primitive to build and which generic
 * ConfigurationOption to return. Most proxies pair CreateProxyFrom for writing with
 * CreateFromProxy for reading. Proxies nest, so the colour and line proxies are reused inside
 * larger ones.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics.Contracts;
using BelreVo.Interop.WelleDor;
using BelreVo.Platform.Application.ICS.Core;
using BelreVo.Platform.Application.ICS.General.Serialization;
using BelreVo.Platform.Application.ICS.Model.Serialization;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using System.Windows.Media;

namespace BelreVo.Platform.Application.ICS.Model.Drawings.ConfigurationOptions.Serialization
{
    /// <summary>
    /// Json.NET converter for ConfigurationOption values. The OptionType switch in ReadJson and the
    /// one in WriteJson must agree. A type handled by a proxy when writing must be rebuilt from
    /// that same proxy when reading, or saved options will not round-trip.
    /// </summary>
    public class ConfigurationOptionJsonConverter : JsonConverter
    {
        #region Constructor

        public ConfigurationOptionJsonConverter() { }

        #endregion

        #region Constants

        /// <summary>
        /// JSON property name holding the option's value, or its proxy. ReadJson looks values up by
        /// this name, so renaming it stops previously written JSON from being read.
        /// </summary>
        const string ValueId = "Value";

        /// <summary>
        /// JSON property name for the option's ValueType. WriteJson emits it, but ReadJson picks
        /// the target type from the descriptor's OptionType rather than from this property.
        /// </summary>
        const string ValueTypeId = "ValueType";

        /// <summary>
        /// JSON property name for the descriptor. ReadJson needs this property before anything
        /// else, because the descriptor's OptionType drives every later step.
        /// </summary>
        const string DescriptorId = "ConfigurationDescriptor";

        #endregion

        #region JsonConverter Overrides

        /// <summary>
        /// Buffers the whole object so the descriptor can be read before the value, whatever order
        /// the properties appear in the JSON. The returned instance is a
        /// ConfigurationOption&lt;T&gt;, whose T depends on the OptionType.
        /// </summary>
        public override object ReadJson(JsonReader reader, Type objectType, object existingValue, JsonSerializer serializer)
        {
            // Load the entire json object into a JObject object
            var jObject = JObject.Load(reader);

            // The descriptor is materialized with ToObject and without the outer serializer, so
            // only its own attributes and Json.NET's default settings shape how it is read.
            ConfigurationOptionDescriptor descriptor = jObject[DescriptorId].ToObject<ConfigurationOptionDescriptor>();

            // OptionType is the only key used to pick the value's shape. The ValueType property
            // written alongside it is not consulted here.
            ConfigurationOptionType configurationOptionType = descriptor.OptionType;

            // Use the ConfginurationOption type to determine what type of Generic ConfigurationObject to create and return
            switch (configurationOptionType)
            {
                case ConfigurationOptionType.RequiredSeriesLineOptions:
                    {
                        // Deserializes the Value token into the line-options proxy, which also
                        // rebuilds its nested LineColor proxy. CreateFromProxy then turns the
                        // proxy into the domain SeriesLineOptionsInfo.
                        var optionalSeriesLineOptions = SeriesLineOptionsInfoSerializationProxy.CreateFromProxy(jObject[ValueId].ToObject<SeriesLineOptionsInfoSerializationProxy>());
                        return new ConfigurationOption<SeriesLineOptionsInfo>(descriptor, optionalSeriesLineOptions);
                    }

                case ConfigurationOptionType.OptionalSeriesLineOptions:
                    {
                        // Same as the required line options, plus the IsLineEnabled flag carried
                        // by the optional proxy.
                        var optionalSeriesLineOptions = OptionalSeriesLineOptionsInfoSerializationProxy.CreateFromProxy(jObject[ValueId].ToObject<OptionalSeriesLineOptionsInfoSerializationProxy>());
                        return new ConfigurationOption<OptionalSeriesLineOptionsInfo>(descriptor, optionalSeriesLineOptions);
                    }
                 
                case ConfigurationOptionType.StandardDeviationBandsLineOptions:
                    {
                        // The Value holds three nested optional line proxies, one for each
                        // deviation band. All three are rebuilt before the band options object is
                        // created.
                        var deviationLinesOptions = StandardDeviationBandsLineOptionsInfoSerializationProxy.CreateFromProxy(jObject[ValueId].ToObject<StandardDeviationBandsLineOptionsInfoSerializationProxy>());
                        return new ConfigurationOption<StandardDeviationBandsLineOptionsInfo>(descriptor, deviationLinesOptions);
                    }
                    
                case ConfigurationOptionType.SeriesLineColor:
                    {
                        // The colour proxy stores both a series number and an explicit colour.
                        // CreateFromProxy keeps only the one that matches the stored Mode.
                        var colorInfo = SeriesColorInfoSerializationProxy.CreateFromProxy(jObject[ValueId].ToObject<SeriesColorInfoSerializationProxy>());
                        return new ConfigurationOption<SeriesColorInfo>(descriptor, colorInfo);
                    }

                case ConfigurationOptionType.SeriesFillColor:
                    {
                        // When FillEnabled is false, the stored FillColor is discarded and a
                        // disabled fill is produced.
                        var configurationOption = SeriesFillColorInfoSerializationProxy.CreateFromProxy(jObject[ValueId].ToObject<SeriesFillColorInfoSerializationProxy>());
                        return new ConfigurationOption<SeriesFillColorInfo>(descriptor, configurationOption);
                    }
                case ConfigurationOptionType.SeriesFillColorTransparencyOptions:
                    {
                        // Rebuilds the nested fill colour and clamps the stored transparency into
                        // 0 to 100 before building the options object.
                        var fillColorTransparencyOptions = SeriesFillColorTransparencyOptionsInfoSerializationProxy.CreateFromProxy(jObject[ValueId].ToObject<SeriesFillColorTransparencyOptionsInfoSerializationProxy>());
                        return new ConfigurationOption<SeriesFillColorTransparencyOptionsInfo>(descriptor, fillColorTransparencyOptions);
                    }

                case ConfigurationOptionType.ExtendLineDirection:
                    {
                        // Register the JSON converter for the ExtendLineDirection enum
                        var valueSerializer = new JsonSerializer();
                        // A dedicated serializer carries the enum converter, because ToObject
                        // would not otherwise use it. The converter governs how the enum text in
                        // Value maps back to an ExtendLineDirection.
                        valueSerializer.Converters.Add(new EnumTypeDescriptionJsonConverter<ExtendLineDirection>());
                        var extend = jObject[ValueId].ToObject<ExtendLineDirection>(valueSerializer);

                        return new ConfigurationOption<ExtendLineDirection>(descriptor, extend);
                    }

                // These four option types all store a plain JSON boolean. WriteJson reaches them
                // through its default branch, which writes the raw bool Value.
                case ConfigurationOptionType.ToggleOption:
                case ConfigurationOptionType.ToggableOption:
                case ConfigurationOptionType.ToggleDeviationMethodology:
                case ConfigurationOptionType.ToggableDeviationMethodology:
                    {
                        var option = jObject[ValueId].ToObject<bool>();
                        return new ConfigurationOption<bool>(descriptor, option);
                    }

                case ConfigurationOptionType.DataPointComponent:
                    {
                        // Register the JSON converter for the DataPointComponent type
                        var valueSerializer = new JsonSerializer();
                        // The DataPointComponent value is read only through
                        // DataPointComponentJsonConverter, attached to a fresh serializer just for
                        // this token.
                        valueSerializer.Converters.Add(new DataPointComponentJsonConverter());
                        var option = jObject[ValueId].ToObject<DataPointComponent>(valueSerializer);

                        return new ConfigurationOption<DataPointComponent>(descriptor, option);
                    }
                
                case ConfigurationOptionType.DecimalPrecision:
                    {
                        // The concrete DecimalPrecision subtype returned depends on the proxy's
                        // IsAutomatic flag.
                        var decimalPrecision = DecimalPrecisionSerializationProxy.CreateFromProxy(jObject[ValueId].ToObject<DecimalPrecisionSerializationProxy>());
                        return new ConfigurationOption<DecimalPrecision>(descriptor, decimalPrecision);
                    }
                case ConfigurationOptionType.ToggleDecimalPrecision:
                    {
                        // The proxy nests a DecimalPrecision proxy with an IsEnabled flag. Both
                        // are rebuilt, so the same automatic/defined rule applies inside.
                        var toggleDecimalPrecision = ToggleDecimalPrecisionSerializationProxy.CreateFromProxy(jObject[ValueId].ToObject<ToggleDecimalPrecisionSerializationProxy>());
                        return new ConfigurationOption<ToggleDecimalPrecision>(descriptor, toggleDecimalPrecision);
                    }

                case ConfigurationOptionType.FibonacciLevels:
                    {
                        // Rebuilds the list of level values stored under the proxy's
                        // FibonacciLevels property.
                        var fibonacciLevels = FibonacciLevelsSerializationProxy.CreateFromProxy(jObject[ValueId].ToObject<FibonacciLevelsSerializationProxy>());
                        return new ConfigurationOption<FibonacciLevels>(descriptor, fibonacciLevels);
                    }

                case ConfigurationOptionType.ChangeOverRangeSeriesLineOptions:
                {
                    // Reads up and down colours separately, each through the colour proxy's mode
                    // rule, together with a shared width and style.
                    var changeOverRangeSeriesLineOptionsInfo = ChangeOverRangeSeriesLineOptionsInfoSerializationProxy.CreateFromProxy(jObject[ValueId].ToObject<ChangeOverRangeSeriesLineOptionsInfoSerializationProxy>());
                    return new ConfigurationOption<ChangeOverRangeSeriesLineOptionsInfo>(descriptor, changeOverRangeSeriesLineOptionsInfo);
                }

                case ConfigurationOptionType.FibonacciLabels:
                {
                    // Register the JSON converter for the FibonacciLabels enum
                    var valueSerializer = new JsonSerializer();
                    // Like ExtendLineDirection, the enum is read through
                    // EnumTypeDescriptionJsonConverter on a one-off serializer.
                    valueSerializer.Converters.Add(new EnumTypeDescriptionJsonConverter<FibonacciLabels>());
                    var fibonacciLabels = jObject[ValueId].ToObject<FibonacciLabels>(valueSerializer);

                    return new ConfigurationOption<FibonacciLabels>(descriptor, fibonacciLabels);
                }
                case ConfigurationOptionType.SeriesFontOptions:
                {
                    // Rebuilds font family, size, colour and text alignment. The font colour comes
                    // from its own nested proxy.
                    var fontOptions = SeriesFontOptionsInfoSerializationProxy.CreateFromProxy(jObject[ValueId].ToObject<SeriesFontOptionsInfoSerializationProxy>());
                    return new ConfigurationOption<SeriesFontOptionsInfo>(descriptor, fontOptions);
                }

                // If we need to create configuration options that are not simple Boolean values, register it here
                default:
                    // Any OptionType without a case here throws NotImplementedException, with the
                    // type's name in the message. Adding a new option type needs a case here as
                    // well as, where it uses a proxy, a case in WriteJson.
                    throw new NotImplementedException(String.Format("{0} is not yet registered in the ConfigurationOptionJsonConverter", descriptor.OptionType));
            }
        }

        /// <summary>
        /// Claims ConfigurationOption itself and every type assignable to it, so the cast in
        /// WriteJson holds for any value Json.NET routes here.
        /// </summary>
        public override bool CanConvert(Type objectType)
        {
            return typeof(ConfigurationOption).IsAssignableFrom(objectType);
        }

        public override void WriteJson(JsonWriter writer, object value, JsonSerializer serializer)
        {
            // Safe to cast because CanConvert admits only types assignable to ConfigurationOption.
            var configurationOption = (ConfigurationOption) value;

            // Writes the properties in the order descriptor, value, value type. Reading does not
            // depend on this order, because ReadJson loads the whole object first.
            writer.WriteStartObject();

            writer.WritePropertyName(DescriptorId);
            // The descriptor is written with the outer serializer, so any converters registered on
            // it apply here.
            serializer.Serialize(writer, configurationOption.Descriptor);

            writer.WritePropertyName(ValueId);

            // Holds whatever object will be written under Value: a proxy for structured option
            // types, or the raw value in the default branch.
            object serializationProxy;
            switch (configurationOption.Descriptor.OptionType)
            {
                case ConfigurationOptionType.RequiredSeriesLineOptions:
                    {
                        // TranslateOptionOrThrow gives the option typed as
                        // ConfigurationOption<SeriesLineOptionsInfo>. Its Value is then flattened
                        // into the proxy, including the nested colour proxy.
                        serializationProxy = SeriesLineOptionsInfoSerializationProxy.CreateProxyFrom(ConfigurationOption.TranslateOptionOrThrow<SeriesLineOptionsInfo>(configurationOption).Value);
                    }
                    break;
                    case ConfigurationOptionType.OptionalSeriesLineOptions:
                    {
                        // Same as the required line options, with the extra IsLineEnabled flag
                        // copied into the proxy.
                        serializationProxy = OptionalSeriesLineOptionsInfoSerializationProxy.CreateProxyFrom(ConfigurationOption.TranslateOptionOrThrow<OptionalSeriesLineOptionsInfo>(configurationOption).Value);
                    }
                    break;
                case ConfigurationOptionType.StandardDeviationBandsLineOptions:
                    {
                        // Builds one optional line proxy for each of the three deviation lines and
                        // wraps them together.
                        serializationProxy = StandardDeviationBandsLineOptionsInfoSerializationProxy.CreateProxyFrom(ConfigurationOption.TranslateOptionOrThrow<StandardDeviationBandsLineOptionsInfo>(configurationOption).Value);
                    }
                    break;
                case ConfigurationOptionType.SeriesLineColor:
                    {
                        // Records the colour's Mode, series number and explicit colour all at
                        // once, whichever mode is active.
                        serializationProxy = SeriesColorInfoSerializationProxy.CreateProxyFrom(ConfigurationOption.TranslateOptionOrThrow<SeriesColorInfo>(configurationOption).Value);
                    }
                    break;

                case ConfigurationOptionType.SeriesFillColor:
                    {
                        // Both FillColor and FillEnabled are written, so a disabled fill still
                        // carries a colour in the JSON.
                        serializationProxy = SeriesFillColorInfoSerializationProxy.CreateProxyFrom(ConfigurationOption.TranslateOptionOrThrow<SeriesFillColorInfo>(configurationOption).Value);
                    }
                    break;

                case ConfigurationOptionType.SeriesFillColorTransparencyOptions:
                {
                    // Wraps the fill colour proxy and passes the transparency percentage through
                    // unchanged. Clamping happens only when reading.
                    serializationProxy = SeriesFillColorTransparencyOptionsInfoSerializationProxy.CreateProxyFrom(ConfigurationOption.TranslateOptionOrThrow<SeriesFillColorTransparencyOptionsInfo>(configurationOption).Value);
                }
                    break;
                case ConfigurationOptionType.DecimalPrecision:
                    {
                        // Writes Precision and IsAutomatic. When reading, Precision is honoured
                        // only if IsAutomatic is false.
                        serializationProxy = DecimalPrecisionSerializationProxy.CreateProxyFrom(ConfigurationOption.TranslateOptionOrThrow<DecimalPrecision>(configurationOption).Value);
                    }
                    break;

                case ConfigurationOptionType.ToggleDecimalPrecision:
                    {
                        // Nests the DecimalPrecision proxy inside a proxy that also records
                        // IsEnabled.
                        serializationProxy = ToggleDecimalPrecisionSerializationProxy.CreateProxyFrom(ConfigurationOption.TranslateOptionOrThrow<ToggleDecimalPrecision>(configurationOption).Value);
                    }
                    break;

                case ConfigurationOptionType.FibonacciLevels:
                    {
                        // Copies the level values into the proxy's own list before writing.
                        serializationProxy = FibonacciLevelsSerializationProxy.CreateProxyFrom(ConfigurationOption.TranslateOptionOrThrow<FibonacciLevels>(configurationOption).Value);
                    }
                    break;

                case ConfigurationOptionType.ChangeOverRangeSeriesLineOptions:
                    {
                        // Writes both direction colours through the colour proxy, along with the
                        // width and style integers.
                        serializationProxy = ChangeOverRangeSeriesLineOptionsInfoSerializationProxy.CreateProxyFrom(ConfigurationOption.TranslateOptionOrThrow<ChangeOverRangeSeriesLineOptionsInfo>(configurationOption).Value);
                    }
                    break;
                case ConfigurationOptionType.SeriesFontOptions:
                    {
                        // The font options proxy is built through its constructor rather than a
                        // CreateProxyFrom factory. It also creates the nested font colour proxy.
                        serializationProxy = new SeriesFontOptionsInfoSerializationProxy(ConfigurationOption.TranslateOptionOrThrow<SeriesFontOptionsInfo>(configurationOption).Value);
                    }
                    break;
                default:
                    // Reached by the four boolean toggle types, ExtendLineDirection,
                    // DataPointComponent, FibonacciLabels and any other unlisted type. The raw
                    // Value is written with the outer serializer's converters.
                    serializationProxy = configurationOption.Value;
                    break;
            }
            // The proxy's JsonProperty names become the keys of the Value object. Renaming one
            // breaks reading of earlier JSON.
            serializer.Serialize(writer, serializationProxy);

            writer.WritePropertyName(ValueTypeId);
            // Writes ValueType so the stored JSON records it, even though ReadJson chooses the
            // type from the descriptor.
            serializer.Serialize(writer, configurationOption.ValueType);

            writer.WriteEndObject();
        }

        #endregion

        #region Serialization Proxies

        /// <summary>
        /// Proxy for SeriesLineOptionsInfo, written as LineColor, LineWidth and LineStyle. With
        /// OptIn, only the fields marked with JsonProperty are serialized, so the private getters
        /// below add no keys.
        /// </summary>
        [JsonObject(MemberSerialization.OptIn)]
        sealed class SeriesLineOptionsInfoSerializationProxy
        {
            [JsonProperty("LineColor")]
            readonly SeriesColorInfoSerializationProxy _lineColor;

            [JsonProperty("LineWidth")]
            readonly int _lineWidth;

            [JsonProperty("LineStyle")]
            readonly int _lineStyle;

            /// <summary>
            /// Converts the nested colour proxy first, then passes colour, width and style into the
            /// SeriesLineOptionsInfo constructor in that order.
            /// </summary>
            internal static SeriesLineOptionsInfo CreateFromProxy(SeriesLineOptionsInfoSerializationProxy serializationProxy)
            {
                var seriesColor = SeriesColorInfoSerializationProxy.CreateFromProxy(serializationProxy.LineColor);
                return new SeriesLineOptionsInfo(seriesColor, serializationProxy.LineWidth, serializationProxy.LineStyle);
            }

            /// <summary>
            /// Mirror of CreateFromProxy: flattens the domain colour into a colour proxy and copies
            /// width and style.
            /// </summary>
            internal static SeriesLineOptionsInfoSerializationProxy CreateProxyFrom(SeriesLineOptionsInfo seriesLineOptionsInfo)
            {
                return new SeriesLineOptionsInfoSerializationProxy(SeriesColorInfoSerializationProxy.CreateProxyFrom(seriesLineOptionsInfo.LineColor), seriesLineOptionsInfo.LineWidth, seriesLineOptionsInfo.LineStyle);
            }

            /// <summary>
            /// Json.NET creates the proxy through this empty constructor, then fills the readonly
            /// fields by their JsonProperty names.
            /// </summary>
            [JsonConstructor]
            internal SeriesLineOptionsInfoSerializationProxy()
            { }

            /// <summary>
            /// Used only by CreateProxyFrom, so every written proxy has all three fields set.
            /// </summary>
            SeriesLineOptionsInfoSerializationProxy(SeriesColorInfoSerializationProxy lineColor, int lineWidth, int lineStyle)
            {
                _lineColor = lineColor;
                _lineWidth = lineWidth;
                _lineStyle = lineStyle;
            }

            SeriesColorInfoSerializationProxy LineColor
            {
                get { return _lineColor; }
            }

            int LineWidth
            {
                get { return _lineWidth; }
            }

            int LineStyle
            {
                get { return _lineStyle; }
            }
        }

        /// <summary>
        /// Same shape as the required line proxy, plus IsLineEnabled. The standard deviation bands
        /// proxy reuses it for each band line.
        /// </summary>
        [JsonObject(MemberSerialization.OptIn)]
        sealed class OptionalSeriesLineOptionsInfoSerializationProxy
        {
            [JsonProperty("LineColor")]
            readonly SeriesColorInfoSerializationProxy _lineColor;

            [JsonProperty("LineWidth")]
            readonly int _lineWidth;

            [JsonProperty("LineStyle")]
            readonly int _lineStyle;

            [JsonProperty("IsLineEnabled")]
            readonly bool _isLineEnabled;

            /// <summary>
            /// Rebuilds the colour through the colour proxy, then passes colour, width, style and
            /// the enabled flag to OptionalSeriesLineOptionsInfo.
            /// </summary>
            internal static OptionalSeriesLineOptionsInfo CreateFromProxy(OptionalSeriesLineOptionsInfoSerializationProxy serializationProxy)
            {
                return new OptionalSeriesLineOptionsInfo(SeriesColorInfoSerializationProxy.CreateFromProxy(serializationProxy.LineColor), serializationProxy.LineWidth, serializationProxy.LineStyle, serializationProxy.IsLineEnabled);
            }

            /// <summary>
            /// Flattens every field, including the nested colour, so reading back gives an
            /// equivalent OptionalSeriesLineOptionsInfo.
            /// </summary>
            internal static OptionalSeriesLineOptionsInfoSerializationProxy CreateProxyFrom(OptionalSeriesLineOptionsInfo optionalSeriesLineOptionsInfo)
            {
                return new OptionalSeriesLineOptionsInfoSerializationProxy(SeriesColorInfoSerializationProxy.CreateProxyFrom(optionalSeriesLineOptionsInfo.LineColor), optionalSeriesLineOptionsInfo.LineWidth, optionalSeriesLineOptionsInfo.LineStyle, optionalSeriesLineOptionsInfo.IsLineEnabled);
            }

            [JsonConstructor]
            internal OptionalSeriesLineOptionsInfoSerializationProxy()
            { }

            OptionalSeriesLineOptionsInfoSerializationProxy(SeriesColorInfoSerializationProxy lineColor, int lineWidth, int lineStyle, bool isLineEnabled)
            {
                _lineColor = lineColor;
                _lineWidth = lineWidth;
                _lineStyle = lineStyle;
                _isLineEnabled = isLineEnabled;
            }

            SeriesColorInfoSerializationProxy LineColor
            {
                get { return _lineColor; }
            }

            int LineWidth
            {
                get { return _lineWidth; }
            }

            int LineStyle
            {
                get { return _lineStyle; }
            }

            bool IsLineEnabled
            {
                get { return _isLineEnabled; }
            }
        }

        /// <summary>
        /// Proxy for the three deviation band lines. Each line is a full optional line proxy nested
        /// under its own key.
        /// </summary>
        [JsonObject(MemberSerialization.OptIn)]
        sealed class StandardDeviationBandsLineOptionsInfoSerializationProxy
        {
            [JsonProperty("FirstDeviationLine")]
            readonly OptionalSeriesLineOptionsInfoSerializationProxy _firstDeviationLineOptionsInfo;

            [JsonProperty("SecondDeviationLine")]
            readonly OptionalSeriesLineOptionsInfoSerializationProxy _secondDeviationLineOptionsInfo;

            [JsonProperty("ThirdDeviationLine")]
            readonly OptionalSeriesLineOptionsInfoSerializationProxy _thirdDeviationLineOptionsInfo;

            /// <summary>
            /// Converts the first, second and third lines independently, in that order, then
            /// combines them into one StandardDeviationBandsLineOptionsInfo.
            /// </summary>
            internal static StandardDeviationBandsLineOptionsInfo CreateFromProxy(StandardDeviationBandsLineOptionsInfoSerializationProxy serializationProxy)
            {
                var firstDeviation = OptionalSeriesLineOptionsInfoSerializationProxy.CreateFromProxy(serializationProxy.FirstDeviationLineOptionsInfo);
                var secondDeviation = OptionalSeriesLineOptionsInfoSerializationProxy.CreateFromProxy(serializationProxy.SecondDeviationLineOptionsInfo);
                var thirdDeviation = OptionalSeriesLineOptionsInfoSerializationProxy.CreateFromProxy(serializationProxy.ThirdDeviationLineOptionsInfo);

                return new StandardDeviationBandsLineOptionsInfo(firstDeviation, secondDeviation, thirdDeviation);
            }

            /// <summary>
            /// Builds a nested proxy for each band line from the domain object's three line
            /// options.
            /// </summary>
            internal static StandardDeviationBandsLineOptionsInfoSerializationProxy CreateProxyFrom(StandardDeviationBandsLineOptionsInfo optionalSeriesLineOptionsInfo)
            {
                var firstDeviationProxy = OptionalSeriesLineOptionsInfoSerializationProxy.CreateProxyFrom(optionalSeriesLineOptionsInfo.FirstDeviationLineOptions);
                var secondDeviationProxy = OptionalSeriesLineOptionsInfoSerializationProxy.CreateProxyFrom(optionalSeriesLineOptionsInfo.SecondDeviationLineOptions);
                var thirdDeviationProxy = OptionalSeriesLineOptionsInfoSerializationProxy.CreateProxyFrom(optionalSeriesLineOptionsInfo.ThirdDeviationLineOptions);

                return new StandardDeviationBandsLineOptionsInfoSerializationProxy(firstDeviationProxy, secondDeviationProxy, thirdDeviationProxy);
            }

            [JsonConstructor]
            internal StandardDeviationBandsLineOptionsInfoSerializationProxy()
            { }

            /// <summary>
            /// Declares that all three nested proxies are non-null, which CreateProxyFrom satisfies
            /// because it always builds each one.
            /// </summary>
            StandardDeviationBandsLineOptionsInfoSerializationProxy(OptionalSeriesLineOptionsInfoSerializationProxy firstDeviation, OptionalSeriesLineOptionsInfoSerializationProxy secondDeviation, OptionalSeriesLineOptionsInfoSerializationProxy thirdDeviation)
            {
                Contract.Requires(firstDeviation != null, "firstDeviation != null");
                Contract.Requires(secondDeviation != null, "secondDeviation != null");
                Contract.Requires(thirdDeviation != null, "thirdDeviation != null");

                _firstDeviationLineOptionsInfo = firstDeviation;
                _secondDeviationLineOptionsInfo = secondDeviation;
                _thirdDeviationLineOptionsInfo = thirdDeviation;
            }

            OptionalSeriesLineOptionsInfoSerializationProxy FirstDeviationLineOptionsInfo
            {
                get { return _firstDeviationLineOptionsInfo; }
            }

            OptionalSeriesLineOptionsInfoSerializationProxy SecondDeviationLineOptionsInfo
            {
                get { return _secondDeviationLineOptionsInfo; }
            }

            OptionalSeriesLineOptionsInfoSerializationProxy ThirdDeviationLineOptionsInfo
            {
                get { return _thirdDeviationLineOptionsInfo; }
            }
        }

        /// <summary>
        /// Colour proxy shared by the line, change-over-range and deviation proxies. Mode goes
        /// through EnumJsonConverter and ExplicitColor through ColorJsonConverter.
        /// </summary>
        [JsonObject(MemberSerialization.OptIn)]
        sealed class SeriesColorInfoSerializationProxy
        {
            [JsonConverter(typeof(EnumJsonConverter<SeriesColorMode>))]
            [JsonProperty("Mode")]
            readonly SeriesColorMode _mode;

            [JsonProperty("StylesetSeriesNumber")]
            readonly int _stylesetSeriesNumber;

            [JsonProperty("ExplicitColor")]
            [JsonConverter(typeof(ColorJsonConverter))]
            readonly Color _explicitColor;

            [JsonConstructor]
            internal SeriesColorInfoSerializationProxy()
            { }

            SeriesColorInfoSerializationProxy(SeriesColorMode mode, int stylesetSeriesNumber, Color explicitColor)
            {
                _mode = mode;
                _stylesetSeriesNumber = stylesetSeriesNumber;
                _explicitColor = explicitColor;
            }

            /// <summary>
            /// Mode selects which stored field counts. For example, Mode StylesetSeriesNumber with
            /// number 3 gives CreateSeriesNumber(3), and the explicit colour is ignored. Any other
            /// mode falls back to CreateFromColor with ExplicitColor.
            /// </summary>
            internal static SeriesColorInfo CreateFromProxy(SeriesColorInfoSerializationProxy serializationProxy)
            {
                if (serializationProxy.Mode == SeriesColorMode.StylesetSeriesNumber)
                {
                    return SeriesColorInfo.CreateSeriesNumber(serializationProxy.StylesetSeriesNumber);
                }
                return SeriesColorInfo.CreateFromColor(serializationProxy.ExplicitColor);
            }

            /// <summary>
            /// Copies all three fields regardless of mode, so the inactive field is still written
            /// and later ignored when reading.
            /// </summary>
            internal static SeriesColorInfoSerializationProxy CreateProxyFrom(SeriesColorInfo seriesColorInfo)
            {
                return new SeriesColorInfoSerializationProxy(seriesColorInfo.Mode, seriesColorInfo.StylesetSeriesNumber, seriesColorInfo.ExplicitColor);
            }

            public SeriesColorMode Mode
            {
                get { return _mode; }
            }

            public int StylesetSeriesNumber
            {
                get { return _stylesetSeriesNumber; }
            }

            public Color ExplicitColor
            {
                get { return _explicitColor; }
            }
        }

        /// <summary>
        /// Fill colour proxy, written as FillEnabled plus a FillColor converted by
        /// ColorJsonConverter. It is also nested inside the transparency proxy.
        /// </summary>
        [JsonObject(MemberSerialization.OptIn)]
        sealed class SeriesFillColorInfoSerializationProxy
        {
            [JsonProperty("FillEnabled")]
            readonly bool _fillEnabled;

            [JsonProperty("FillColor")]
            [JsonConverter(typeof(ColorJsonConverter))]
            readonly Color _fillColor;

            [JsonConstructor]
            internal SeriesFillColorInfoSerializationProxy()
            { }

            SeriesFillColorInfoSerializationProxy(Color fillColor, bool fillEnabled)
            {
                _fillColor = fillColor;
                _fillEnabled = fillEnabled;
            }

            /// <summary>
            /// For example, FillEnabled false gives CreateFromDisabled whatever FillColor holds,
            /// while FillEnabled true gives CreateFromColor with the stored colour.
            /// </summary>
            internal static SeriesFillColorInfo CreateFromProxy(SeriesFillColorInfoSerializationProxy serializationProxy)
            {
                if (serializationProxy.FillEnabled)
                {
                    return SeriesFillColorInfo.CreateFromColor(serializationProxy.FillColor);
                }
                return SeriesFillColorInfo.CreateFromDisabled();
            }

            internal static SeriesFillColorInfoSerializationProxy CreateProxyFrom(SeriesFillColorInfo seriesFillColorInfo)
            {
                return new SeriesFillColorInfoSerializationProxy(seriesFillColorInfo.FillColor, seriesFillColorInfo.FillEnabled);
            }

            public bool FillEnabled
            {
                get { return _fillEnabled; }
            }

            public Color FillColor
            {
                get { return _fillColor; }
            }
        }

        /// <summary>
        /// Wraps a fill colour proxy under FillColorInfo together with a transparency percentage
        /// stored as a double.
        /// </summary>
        [JsonObject(MemberSerialization.OptIn)]
        class SeriesFillColorTransparencyOptionsInfoSerializationProxy
        {
            [JsonProperty("FillColorInfo")]
            readonly SeriesFillColorInfoSerializationProxy _seriesFillColorSerializationProxy;

            [JsonProperty("FillTransparencyPercentage")]
            readonly double _transparencyPercentage;

            public SeriesFillColorInfoSerializationProxy FillColorInfo
            {
                get
                {
                    return this._seriesFillColorSerializationProxy;
                }
            }

            public double TransparencyPercentage
            {
                get
                {
                    return this._transparencyPercentage;
                }
            }

            [JsonConstructor]
            internal SeriesFillColorTransparencyOptionsInfoSerializationProxy()
            { }

            /// <summary>
            /// The contract declares a non-null fill proxy and a percentage from 0 to 100
            /// inclusive. Only the write path builds proxies this way.
            /// </summary>
            SeriesFillColorTransparencyOptionsInfoSerializationProxy(SeriesFillColorInfoSerializationProxy seriesFillColorInfo, double transparencyPercentage)
            {
                Contract.Requires(seriesFillColorInfo != null, "seriesFillColorInfo != null");
                Contract.Requires(transparencyPercentage >= 0.0, "transparencyPercentage >= 0.0");
                Contract.Requires(transparencyPercentage <= 100.0, "transparencyPercentage <= 100.0");

                this._seriesFillColorSerializationProxy = seriesFillColorInfo;
                this._transparencyPercentage = transparencyPercentage;
            }

            /// <summary>
            /// Reads the nested fill colour first, then sanitizes the percentage, because stored
            /// JSON is not bound by the write-time contract.
            /// </summary>
            internal static SeriesFillColorTransparencyOptionsInfo CreateFromProxy(SeriesFillColorTransparencyOptionsInfoSerializationProxy serializationProxy)
            {
                var fillColorInfo = SeriesFillColorInfoSerializationProxy.CreateFromProxy(serializationProxy.FillColorInfo);

                // Sanitize
                var transparencyPercentage = serializationProxy.TransparencyPercentage;
                // Clamps to the inclusive range 0 to 100. For example, 150 becomes 100, -5 becomes
                // 0, and 42.5 is kept.
                if (transparencyPercentage > 100.0)
                {
                    transparencyPercentage = 100.0;
                }
                else if (transparencyPercentage < 0.0)
                {
                    transparencyPercentage = 0.0;
                }

                return new SeriesFillColorTransparencyOptionsInfo(fillColorInfo, transparencyPercentage);
            }

            /// <summary>
            /// The percentage is passed on unclamped. The constructor's contract states it must
            /// already lie within 0 to 100.
            /// </summary>
            internal static SeriesFillColorTransparencyOptionsInfoSerializationProxy CreateProxyFrom(SeriesFillColorTransparencyOptionsInfo seriesFillColorTransparencyOptions)
            {
                var fillColorInfo = SeriesFillColorInfoSerializationProxy.CreateProxyFrom(seriesFillColorTransparencyOptions.FillColorInfo);

                return new SeriesFillColorTransparencyOptionsInfoSerializationProxy(
                    fillColorInfo,
                    seriesFillColorTransparencyOptions.TransparencyPercentage);
            }
        }

        /// <summary>
        /// Decimal precision proxy, written as Precision plus IsAutomatic.
        /// </summary>
        [JsonObject(MemberSerialization.OptIn)]
        sealed class DecimalPrecisionSerializationProxy
        {
            [JsonProperty("Precision")]
            readonly int _precision;

            [JsonProperty("IsAutomatic")]
            readonly bool _isAutomatic;

            [JsonConstructor]
            internal DecimalPrecisionSerializationProxy()
            { }

            DecimalPrecisionSerializationProxy(int decimalPrecision, bool isAutomatic)
            {
                _precision = decimalPrecision;
                _isAutomatic = isAutomatic;
            }

            internal static DecimalPrecisionSerializationProxy CreateProxyFrom(DecimalPrecision decimalPrecision)
            {
                return new DecimalPrecisionSerializationProxy(decimalPrecision.Precision, decimalPrecision.IsAutomatic);
            }

            /// <summary>
            /// For example, {"Precision":5,"IsAutomatic":false} gives DefinedDecimalPrecision(5).
            /// With IsAutomatic true, the stored Precision is not used and
            /// AutomaticDecimalPrecision is built with a fixed argument of 2.
            /// </summary>
            internal static DecimalPrecision CreateFromProxy(DecimalPrecisionSerializationProxy decimalPrecisionProxy)
            {
                if (decimalPrecisionProxy.IsAutomatic)
                {
                    return new AutomaticDecimalPrecision(2);
                }
                return new DefinedDecimalPrecision(decimalPrecisionProxy.Precision);
            }

            int Precision
            {
                get { return _precision; }
            }

            bool IsAutomatic
            {
                get { return _isAutomatic; }
            }
        }

        /// <summary>
        /// Nests a DecimalPrecision proxy under DecimalPrecision next to an IsEnabled flag.
        /// </summary>
        [JsonObject(MemberSerialization.OptIn)]
        sealed class ToggleDecimalPrecisionSerializationProxy
        {
            [JsonProperty("DecimalPrecision")]
            readonly DecimalPrecisionSerializationProxy _decimalPrecision;

            [JsonProperty("IsEnabled")]
            readonly bool _isEnabled;

            [JsonConstructor]
            internal ToggleDecimalPrecisionSerializationProxy()
            { }

            /// <summary>
            /// Declares a non-null inner proxy. CreateProxyFrom always supplies one by converting
            /// the toggle's DecimalPrecision.
            /// </summary>
            ToggleDecimalPrecisionSerializationProxy(DecimalPrecisionSerializationProxy decimalPrecisionProxy, bool isEnabled)
            {
                Contract.Requires(decimalPrecisionProxy != null, "decimalPrecisionProxy != null");
                _decimalPrecision = decimalPrecisionProxy;
                _isEnabled = isEnabled;
            }

            /// <summary>
            /// The inner precision goes through the same automatic/defined rule as a standalone
            /// DecimalPrecision, then it is paired with IsEnabled.
            /// </summary>
            internal static ToggleDecimalPrecision CreateFromProxy(ToggleDecimalPrecisionSerializationProxy serializationProxy)
            {
                return new ToggleDecimalPrecision(DecimalPrecisionSerializationProxy.CreateFromProxy(serializationProxy.DecimalPrecision), serializationProxy.IsEnabled);
            }

            internal static ToggleDecimalPrecisionSerializationProxy CreateProxyFrom(ToggleDecimalPrecision toggleDecimalPrecision)
            {
                return new ToggleDecimalPrecisionSerializationProxy(
                    DecimalPrecisionSerializationProxy.CreateProxyFrom(toggleDecimalPrecision.DecimalPrecision),
                    toggleDecimalPrecision.IsEnabled);
            }

            internal DecimalPrecisionSerializationProxy DecimalPrecision
            {
                get { return _decimalPrecision; }
            }

            internal bool IsEnabled
            {
                get { return _isEnabled; }
            }
        }

        /// <summary>
        /// Proxy holding the level values as a JSON array of numbers, for example
        /// {"FibonacciLevels":[0.0,0.5,1.0]}.
        /// </summary>
        [JsonObject(MemberSerialization.OptIn)]
        sealed class FibonacciLevelsSerializationProxy
        {
            [JsonProperty("FibonacciLevels")]
            readonly List<double> _fibonacciLevels;

            [JsonConstructor]
            internal FibonacciLevelsSerializationProxy()
            { }

            /// <summary>
            /// Copies the incoming sequence into a new list owned by the proxy, so the levels are
            /// enumerated once, at proxy creation.
            /// </summary>
            FibonacciLevelsSerializationProxy(IEnumerable<double> fibonacciLevels)
            {
                _fibonacciLevels = new List<double>(fibonacciLevels);
            }

            /// <summary>
            /// Hands the proxy's list, as deserialized, to the FibonacciLevels constructor.
            /// </summary>
            internal static FibonacciLevels CreateFromProxy(FibonacciLevelsSerializationProxy serializationProxy)
            {
                return new FibonacciLevels(serializationProxy.FibonacciLevels);
            }

            internal static FibonacciLevelsSerializationProxy CreateProxyFrom(FibonacciLevels toggleDecimalPrecision)
            {
                return new FibonacciLevelsSerializationProxy(toggleDecimalPrecision.Levels);
            }

            IEnumerable<double> FibonacciLevels
            {
                get { return _fibonacciLevels; }
            }
        }

        /// <summary>
        /// Proxy for change-over-range lines: two colour proxies, one for LineUpColor and one for
        /// LineDownColor, plus a shared width and style.
        /// </summary>
        [JsonObject(MemberSerialization.OptIn)]
        sealed class ChangeOverRangeSeriesLineOptionsInfoSerializationProxy
        {
            [JsonProperty("LineUpColor")]
            readonly SeriesColorInfoSerializationProxy _lineUpColor;

            [JsonProperty("LineDownColor")]
            readonly SeriesColorInfoSerializationProxy _lineDownColor;

            [JsonProperty("LineWidth")]
            readonly int _lineWidth;

            [JsonProperty("LineStyle")]
            readonly int _lineStyle;

            /// <summary>
            /// Each direction's colour is converted on its own, so up and down may use different
            /// colour modes.
            /// </summary>
            internal static ChangeOverRangeSeriesLineOptionsInfo CreateFromProxy(ChangeOverRangeSeriesLineOptionsInfoSerializationProxy serializationProxy)
            {
                var lineUpColor = SeriesColorInfoSerializationProxy.CreateFromProxy(serializationProxy.LineUpColor);
                var lineDownColor = SeriesColorInfoSerializationProxy.CreateFromProxy(serializationProxy.LineDownColor);
                var lineWidth = serializationProxy.LineWidth;
                var lineStyle = serializationProxy.LineStyle;

                return new ChangeOverRangeSeriesLineOptionsInfo(lineUpColor, lineDownColor, lineWidth, lineStyle);
            }

            /// <summary>
            /// Mirror of CreateFromProxy. Both colours become nested colour proxies, and width and
            /// style are copied as integers.
            /// </summary>
            internal static ChangeOverRangeSeriesLineOptionsInfoSerializationProxy CreateProxyFrom(ChangeOverRangeSeriesLineOptionsInfo changeOverRangeSeriesLineOptionsInfo)
            {
                var lineUpColor = SeriesColorInfoSerializationProxy.CreateProxyFrom(changeOverRangeSeriesLineOptionsInfo.LineUpColor);
                var lineDownColor = SeriesColorInfoSerializationProxy.CreateProxyFrom(changeOverRangeSeriesLineOptionsInfo.LineDownColor);
                var lineWidth = changeOverRangeSeriesLineOptionsInfo.LineWidth;
                var lineStyle = changeOverRangeSeriesLineOptionsInfo.LineStyle;

                return new ChangeOverRangeSeriesLineOptionsInfoSerializationProxy(lineUpColor, lineDownColor, lineWidth, lineStyle);
            }

            [JsonConstructor]
            internal ChangeOverRangeSeriesLineOptionsInfoSerializationProxy()
            { }

            ChangeOverRangeSeriesLineOptionsInfoSerializationProxy(SeriesColorInfoSerializationProxy lineUpColor, SeriesColorInfoSerializationProxy lineDownColor, int lineWidth, int lineStyle)
            {
                _lineUpColor = lineUpColor;
                _lineDownColor = lineDownColor;
                _lineWidth = lineWidth;
                _lineStyle = lineStyle;
            }

            SeriesColorInfoSerializationProxy LineUpColor
            {
                get { return _lineUpColor; }
            }

            SeriesColorInfoSerializationProxy LineDownColor
            {
                get { return _lineDownColor; }
            }

            int LineWidth
            {
                get { return _lineWidth; }
            }

            int LineStyle
            {
                get { return _lineStyle; }
            }
        }

        /// <summary>
        /// Font colour proxy, written as IsAutomatic plus an ExplicitColor converted by
        /// ColorJsonConverter. It has no CreateProxyFrom; the internal constructor serves the write
        /// path.
        /// </summary>
        [JsonObject(MemberSerialization.OptIn)]
        sealed class FontColorSerializationProxy
        {
            [JsonProperty("IsAutomatic")]
            readonly bool _isAutomatic;

            [JsonProperty("ExplicitColor")]
            [JsonConverter(typeof(ColorJsonConverter))]
            readonly Color _explicitColor;

            /// <summary>
            /// For example, IsAutomatic true gives CreateAutomaticColor and the stored colour is
            /// ignored, while false gives CreateExplicitColor with ExplicitColor.
            /// </summary>
            internal static FontColor CreateFromProxy(FontColorSerializationProxy serializationProxy)
            {
                Contract.Requires(serializationProxy != null, "serializationProxy != null");

                FontColor fontColor;

                if (serializationProxy.IsAutomatic)
                {
                    fontColor = FontColor.CreateAutomaticColor();
                }
                else
                {
                    fontColor = FontColor.CreateExplicitColor(serializationProxy.ExplicitColor);
                }

                return fontColor;
            }

            /// <summary>
            /// Private, so only Json.NET, through the JsonConstructor attribute, uses this
            /// constructor, while reading.
            /// </summary>
            [JsonConstructor]
            FontColorSerializationProxy()
            { }

            /// <summary>
            /// Copies both IsAutomatic and Color, so a colour value is written even for an
            /// automatic font colour.
            /// </summary>
            internal FontColorSerializationProxy(FontColor fontColor)
            {
                Contract.Requires(fontColor != null, "fontColor != null");
                _isAutomatic = fontColor.IsAutomatic;
                _explicitColor = fontColor.Color;
            }

            bool IsAutomatic
            {
                get { return _isAutomatic; }
            }

            Color ExplicitColor
            {
                get { return _explicitColor; }
            }
        }

        /// <summary>
        /// Font options proxy. FontFamily and TextAlignment each go through a dedicated converter,
        /// and the font colour is a nested proxy.
        /// </summary>
        [JsonObject(MemberSerialization.OptIn)]
        sealed class SeriesFontOptionsInfoSerializationProxy
        {
            [JsonProperty("FontColor")]
            readonly FontColorSerializationProxy _fontColor;

            [JsonProperty("FontSize")]
            readonly double _fontSize;

            [JsonProperty("FontFamily")]
            [JsonConverter(typeof(FontFamilyJsonConverter))]
            readonly System.Windows.Media.FontFamily _fontFamily;

            [JsonProperty("TextAlignment")]
            [JsonConverter(typeof(FcPositionJsonConverter))]
            readonly FCPosition _textAlignment;

            /// <summary>
            /// Passes family, size, the rebuilt font colour and alignment to SeriesFontOptionsInfo
            /// in that order.
            /// </summary>
            internal static SeriesFontOptionsInfo CreateFromProxy(SeriesFontOptionsInfoSerializationProxy serializationProxy)
            {
                Contract.Requires(serializationProxy != null, "serializationProxy != null");

                var fontOptionsInfo = new SeriesFontOptionsInfo(serializationProxy.FontFamily, serializationProxy.FontSize, FontColorSerializationProxy.CreateFromProxy(serializationProxy.FontColor), serializationProxy.TextAlignment);
                return fontOptionsInfo;
            }

            /// <summary>
            /// Private parameterless constructor reached only by Json.NET while deserializing.
            /// </summary>
            [JsonConstructor]
            SeriesFontOptionsInfoSerializationProxy()
            { }

            /// <summary>
            /// The write path: WriteJson builds this proxy directly, and it creates the nested font
            /// colour proxy from the domain FontColor.
            /// </summary>
            internal SeriesFontOptionsInfoSerializationProxy(SeriesFontOptionsInfo fontOptionsInfo)
            {
                Contract.Requires(fontOptionsInfo != null, "fontOptionsInfo != null");

                _fontColor = new FontColorSerializationProxy(fontOptionsInfo.FontColor);
                _fontSize = fontOptionsInfo.FontSize;
                _fontFamily = fontOptionsInfo.FontFamily;
                _textAlignment = fontOptionsInfo.TextAlignment;
            }

            FontColorSerializationProxy FontColor
            {
                get { return _fontColor; }
            }

            double FontSize
            {
                get { return _fontSize; }
            }
            
            System.Windows.Media.FontFamily FontFamily
            {
                get { return _fontFamily; }
            }

            FCPosition TextAlignment
            {
                get { return _textAlignment; }
            }
        }

        #endregion
    }
}
