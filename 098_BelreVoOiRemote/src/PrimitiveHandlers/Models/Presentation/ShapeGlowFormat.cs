using Newtonsoft.Json;

namespace BelreVo.OiRemote.PrimitiveHandlers.Models.Presentation
{
    /// <summary>Glow effect properties to apply to a shape. Null properties are not modified.</summary>
    public class ShapeGlowFormat
    {
        /// <summary>Glow color. Hex RGB string.</summary>
        [JsonProperty("color", NullValueHandling = NullValueHandling.Ignore)]
        public string Color { get; set; }

        /// <summary>Glow radius in points. Larger values produce a wider, softer glow.</summary>
        [JsonProperty("radius", NullValueHandling = NullValueHandling.Ignore)]
        public float? Radius { get; set; }

        /// <summary>Glow transparency from 0.0 (fully opaque) to 1.0 (fully transparent).</summary>
        [JsonProperty("transparency", NullValueHandling = NullValueHandling.Ignore)]
        public float? Transparency { get; set; }
    }
}
