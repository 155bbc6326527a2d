using Newtonsoft.Json;

namespace BelreVo.OiRemote.PrimitiveHandlers.Models.Presentation
{
    /// <summary>Shadow effect properties to apply to a shape. Null properties are not modified.</summary>
    public class ShapeShadowFormat
    {
        /// <summary>Shadow blur radius in points. Larger values produce a softer shadow.</summary>
        [JsonProperty("blur", NullValueHandling = NullValueHandling.Ignore)]
        public float? Blur { get; set; }

        /// <summary>Shadow color. Hex RGB string.</summary>
        [JsonProperty("color", NullValueHandling = NullValueHandling.Ignore)]
        public string Color { get; set; }

        /// <summary>Horizontal offset of the shadow, in points. Positive values shift the shadow right.</summary>
        [JsonProperty("offsetX", NullValueHandling = NullValueHandling.Ignore)]
        public float? OffsetX { get; set; }

        /// <summary>Vertical offset of the shadow, in points. Positive values shift the shadow down.</summary>
        [JsonProperty("offsetY", NullValueHandling = NullValueHandling.Ignore)]
        public float? OffsetY { get; set; }

        /// <summary>Shadow transparency from 0.0 (fully opaque) to 1.0 (fully transparent).</summary>
        [JsonProperty("transparency", NullValueHandling = NullValueHandling.Ignore)]
        public float? Transparency { get; set; }
    }
}
