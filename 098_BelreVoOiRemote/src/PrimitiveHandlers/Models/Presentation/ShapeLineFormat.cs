using Newtonsoft.Json;

namespace BelreVo.OiRemote.PrimitiveHandlers.Models.Presentation
{
    /// <summary>Outline (line/border) properties to apply to a shape. Null properties are not modified.</summary>
    public class ShapeLineFormat
    {
        /// <summary>Background color of the line. Hex RGB string.</summary>
        [JsonProperty("backgroundColor", NullValueHandling = NullValueHandling.Ignore)]
        public string BackgroundColor { get; set; }

        /// <summary>Foreground (line) color. Hex RGB string.</summary>
        [JsonProperty("foregroundColor", NullValueHandling = NullValueHandling.Ignore)]
        public string ForegroundColor { get; set; }

        /// <summary>Line transparency from 0.0 (fully opaque) to 1.0 (fully transparent).</summary>
        [JsonProperty("transparency", NullValueHandling = NullValueHandling.Ignore)]
        public float? Transparency { get; set; }

        /// <summary>Whether the line is visible. Set to false to hide the line without removing it.</summary>
        [JsonProperty("visible", NullValueHandling = NullValueHandling.Ignore)]
        public bool? Visible { get; set; }

        /// <summary>Line weight (thickness) in points.</summary>
        [JsonProperty("weight", NullValueHandling = NullValueHandling.Ignore)]
        public float? Weight { get; set; }
    }
}
