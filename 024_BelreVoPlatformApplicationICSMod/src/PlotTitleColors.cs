/*
 * Stores a chart's title colour settings and converts them to and from JSON. PlotTitleColors keeps
 * one TitleColorOption for each of the four title locations: the main title and subtitles 1 to 3.
 * Each option is one of three subclasses: FollowSeriesColor, FollowStyleset or SpecificColor.
 * PlotTitleColorsConverter reads each location's JSON object twice. The first pass only finds its
 * OptionType, and the second builds the matching subclass. TitleColorOptionsTypeConverter writes
 * the option-type enum as its Description text and parses it back from that text.
 */
namespace BelreVo.Platform.Application.ICS.Model
{
    using System;
    using System.Collections.Generic;
    using System.Diagnostics.Contracts;
    using System.Windows.Media;
    using BelreVo.Platform.Application.ICS.Core;
    using BelreVo.Platform.Application.ICS.General;
    using BelreVo.Platform.Application.ICS.Model.SystemWidePreferences;
    using BelreVo.Platform.Application.ICS.Utilities;
    using Newtonsoft.Json;
    using Newtonsoft.Json.Linq;
    using EnumExtensionMethods = BelreVo.Platform.Application.ICS.Core.EnumExtensionMethods;

    /// <summary>
    /// Opt-in serialization writes only the four JsonProperty fields. Their JSON names are the same
    /// keys that PlotTitleColorsConverter.ReadJson looks up.
    /// </summary>
    [JsonObject(MemberSerialization.OptIn)]
    [Serializable]
    public class PlotTitleColors
    {
        [JsonProperty("MainTitleColors")]
        private readonly TitleColorOption _mainTitleColors;
        [JsonProperty("SubTitle1Colors")]
        private readonly TitleColorOption _subTitle1Colors;
        [JsonProperty("SubTitle2Colors")]
        private readonly TitleColorOption _subTitle2Colors;
        [JsonProperty("SubTitle3Colors")]
        private readonly TitleColorOption _subTitle3Colors;

        /// <summary>
        /// Lists the four locations that have a field here, in the same order as the switch in
        /// GetTitleColor.
        /// </summary>
        public static readonly IEnumerable<LabelLocation> PlotLabelLocations = new[]
        {
            LabelLocation.MainTitle,      LabelLocation.Subtitle1, LabelLocation.Subtitle2, LabelLocation.Subtitle3
        };

        /// <summary>
        /// Maps a location to its stored option. Any LabelLocation other than the four in
        /// PlotLabelLocations throws ArgumentOutOfRangeException.
        /// </summary>
        public TitleColorOption GetTitleColor(LabelLocation titleLocation)
        {
            switch (titleLocation)
            {
                case LabelLocation.MainTitle:
                    return _mainTitleColors;
                case LabelLocation.Subtitle1:
                    return _subTitle1Colors;
                case LabelLocation.Subtitle2:
                    return _subTitle2Colors;
                case LabelLocation.Subtitle3:
                    return _subTitle3Colors;
                default:
                    throw new ArgumentOutOfRangeException();
            }
        }

        /// <summary>
        /// Json.NET calls this parameterless constructor and then fills the readonly fields from
        /// the JsonProperty entries.
        /// </summary>
        [JsonConstructor]
        private PlotTitleColors()
        {
        }

        /// <summary>
        /// A location missing from the dictionary gets its own new FollowStyleset. For example,
        /// passing only a MainTitle entry leaves subtitles 1 to 3 following the styleset. Extra
        /// keys are ignored.
        /// </summary>
        public PlotTitleColors(IDictionary<LabelLocation, TitleColorOption> colorMappings)
        {
            Contract.Requires(colorMappings != null);

            _mainTitleColors = colorMappings.ContainsKey(LabelLocation.MainTitle)
                ? colorMappings[LabelLocation.MainTitle] : new FollowStyleset();
            _subTitle1Colors = colorMappings.ContainsKey(LabelLocation.Subtitle1)
                ? colorMappings[LabelLocation.Subtitle1] : new FollowStyleset();
            _subTitle2Colors = colorMappings.ContainsKey(LabelLocation.Subtitle2)
                ? colorMappings[LabelLocation.Subtitle2] : new FollowStyleset();
            _subTitle3Colors = colorMappings.ContainsKey(LabelLocation.Subtitle3)
                ? colorMappings[LabelLocation.Subtitle3] : new FollowStyleset();
        }

        /// <summary>
        /// Maps every location to the shared FollowStyleset.Default instance rather than to
        /// separate instances.
        /// </summary>
        public static PlotTitleColors Default = new PlotTitleColors(new Dictionary<LabelLocation, TitleColorOption>
            {
                { LabelLocation.MainTitle, FollowStyleset.Default },
                { LabelLocation.Subtitle1, FollowStyleset.Default },
                { LabelLocation.Subtitle2, FollowStyleset.Default },
                { LabelLocation.Subtitle3, FollowStyleset.Default },
            });
    }

    /// <summary>
    /// Base option that records only which kind of colouring applies. The subclasses add the data
    /// that each kind needs.
    /// </summary>
    [JsonObject(MemberSerialization.OptIn)]
    [Serializable]
    public class TitleColorOption
    {
        [JsonProperty("OptionType")]
        private readonly TitleColorOptions _optionType;

        /// <summary>
        /// Computed from OptionType on each read, so it is never serialized.
        /// </summary>
        public string DisplayName => OptionType.GetDisplayDescription();

        public TitleColorOptions OptionType => _optionType;

        public static readonly TitleColorOption Default = new FollowStyleset();

        /// <summary>
        /// Each subclass passes its fixed option type here, so OptionType tells which subclass to
        /// build during deserialization.
        /// </summary>
        protected TitleColorOption(TitleColorOptions optionType)
        {
            _optionType = optionType;
        }

        /// <summary>
        /// Lets PlotTitleColorsConverter deserialize a bare TitleColorOption just to read its
        /// OptionType before choosing the concrete type.
        /// </summary>
        [JsonConstructor]
        private TitleColorOption()
        {
        }
    }

    [JsonObject(MemberSerialization.OptIn)]
    [Serializable]
    public sealed class FollowSeriesColor : TitleColorOption
    {
        [JsonProperty("SeriesNumberToFollow")]
        private readonly int _seriesNumberToFollow;
        public int SeriesNumberToFollow => _seriesNumberToFollow;

        /// <summary>
        /// Sets the Series type first; Json.NET then fills the JsonProperty fields, including the
        /// series number, after construction.
        /// </summary>
        [JsonConstructor]
        private FollowSeriesColor() : base(TitleColorOptions.Series)
        {
        }

        public FollowSeriesColor(int seriesNumberToFollow) : base(TitleColorOptions.Series)
        {
            _seriesNumberToFollow = seriesNumberToFollow;
        }
    }

    [JsonObject(MemberSerialization.OptIn)]
    [Serializable]
    public sealed class FollowStyleset : TitleColorOption
    {
        /// <summary>
        /// Holds no extra data; Json.NET uses this public constructor when deserializing it.
        /// </summary>
        public FollowStyleset() : base(TitleColorOptions.Styleset)
        {
        }
    }

    [JsonObject(MemberSerialization.OptIn)]
    [Serializable]
    public sealed class SpecificColor : TitleColorOption
    {
        [JsonProperty("Color")]
        private readonly Color _color;
        public Color Color => _color;
        /// <summary>
        /// Converts the stored colour to the chart's integer attribute form on every read.
        /// </summary>
        public int ColorInt => _color.ColorToFdsChartAttributeValue();

        [JsonConstructor]
        private SpecificColor() : base(TitleColorOptions.SpecificColor)
        {
        }

        public SpecificColor(Color color) : base(TitleColorOptions.SpecificColor)
        {
            _color = color;
        }

        /// <summary>
        /// Builds the colour from the chart's integer attribute value through FdsChartUtilities.
        /// </summary>
        public SpecificColor(int colorInt) : base(TitleColorOptions.SpecificColor)
        {
            _color = FdsChartUtilities.FdsChartAttributeValueToColor(colorInt);
        }
    }

    /// <summary>
    /// Applies to PlotTitleColors and its subclasses. Writing defers to the serializer, while
    /// reading rebuilds each option as its concrete subclass.
    /// </summary>
    public class PlotTitleColorsConverter : JsonConverter
    {
        public override void WriteJson(JsonWriter writer, object value, JsonSerializer serializer)
        {
            serializer.Serialize(writer, value);
        }

        public override object ReadJson(JsonReader reader, Type objectType, object existingValue,
            JsonSerializer serializer)
        {
            JObject jsonObject = JObject.Load(reader);
            var mainColorToken = jsonObject["MainTitleColors"];
            var subTitle1ColorToken = jsonObject["SubTitle1Colors"];
            var subTitle2ColorToken = jsonObject["SubTitle2Colors"];
            var subTitle3ColorToken = jsonObject["SubTitle3Colors"];
            // A key missing from the JSON yields a null token here; the loop below skips it.
            var tokenList = new Dictionary<LabelLocation, JToken>() {
                {LabelLocation.MainTitle, mainColorToken },
                {LabelLocation.Subtitle1, subTitle1ColorToken },
                {LabelLocation.Subtitle2, subTitle2ColorToken },
                {LabelLocation.Subtitle3, subTitle3ColorToken },
            };

            IDictionary<LabelLocation, TitleColorOption> colorMappings = new Dictionary<LabelLocation, TitleColorOption>();
            foreach (var map in tokenList)
            {
                var titleToken = map.Value;
                if (titleToken != null)
                {
                    // First pass: reads only the option type, because the concrete class is not
                    // known yet.
                    var baseTitle = titleToken.ToObject<TitleColorOption>();
                    if (baseTitle != null)
                    {
                        TitleColorOption option;
                        switch (baseTitle.OptionType)
                        {
                            case TitleColorOptions.Series:
                                option = titleToken.ToObject<FollowSeriesColor>();
                                break;
                            case TitleColorOptions.Styleset:
                                option = titleToken.ToObject<FollowStyleset>();
                                break;
                            case TitleColorOptions.SpecificColor:
                                option = titleToken.ToObject<SpecificColor>();
                                break;
                            // An OptionType value outside the three known kinds aborts the whole
                            // read.
                            default:
                                throw new ArgumentOutOfRangeException(
                                    "TitleColorOptions type not within acceptable range");
                        }
                        if (option != null)
                        {
                            colorMappings.Add(map.Key, option);
                        }
                    }
                }
            }
            // Locations left out of colorMappings, whether missing, null or unparsable, fall back
            // to FollowStyleset in the constructor.
            return new PlotTitleColors(colorMappings);
        }

        public override bool CanConvert(Type objectType)
        {
            return typeof(PlotTitleColors).IsAssignableFrom(objectType);
        }
    }

    /// <summary>
    /// Handles only the TitleColorOptions enum and stores its Description text instead of its name
    /// or number.
    /// </summary>
    public class TitleColorOptionsTypeConverter : JsonConverter
    {
        public override bool CanConvert(Type objectType)
        {
            return objectType == typeof(TitleColorOptions);
        }

        public override void WriteJson(JsonWriter writer, object value, JsonSerializer serializer)
        {
            string description = (value as Enum).GetDescription();

            // A member without a Description attribute cannot be written, so this throws rather
            // than writing an empty value.
            if (string.IsNullOrEmpty(description))
            {
                throw new System.MissingFieldException("Enum has no Description attribute");
            }

            writer.WriteValue(description);
        }

        public override object ReadJson(JsonReader reader, Type objectType, object existingValue, JsonSerializer serializer)
        {
            if (objectType != typeof(TitleColorOptions))
            {
                throw new System.NotImplementedException();
            }

            TitleColorOptions enumValue;

            // The token value is taken as description text. For example, the Description of
            // TitleColorOptions.Series maps back to Series.
            string description = reader.Value.ToString();

            if (EnumExtensionMethods.TryGetEnumFromDescription(typeof(TitleColorOptions), description, out enumValue))
            {
                return enumValue;
            }

            // Text that matches no member's Description fails with FormatException instead of
            // yielding a default value.
            throw new FormatException("Invalid enum description");
        }
    }
}
