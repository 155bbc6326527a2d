using Newtonsoft.Json;

namespace BelreVo.OiRemote.PrimitiveHandlers.Models.Presentation
{
    /// <summary>Fill properties to apply to a shape. Null properties are not modified.</summary>
    public class ShapeFillFormat
    {
        /// <summary>Background color of the fill. Hex RGB string.</summary>
        [JsonProperty("backgroundColor", NullValueHandling = NullValueHandling.Ignore)]
        public string BackgroundColor { get; set; }

        /// <summary>Fill foreground color. Hex RGB string.</summary>
        [JsonProperty("foregroundColor", NullValueHandling = NullValueHandling.Ignore)]
        public string ForegroundColor { get; set; }

        /// <summary>When true, sets the fill to a solid color using the foreground color (msoFillSolid).</summary>
        [JsonProperty("setSolidColor", NullValueHandling = NullValueHandling.Ignore)]
        public bool? SetSolidColor { get; set; }

        /// <summary>Fill transparency from 0.0 (fully opaque) to 1.0 (fully transparent).</summary>
        [JsonProperty("transparency", NullValueHandling = NullValueHandling.Ignore)]
        public float? Transparency { get; set; }
    }
}
