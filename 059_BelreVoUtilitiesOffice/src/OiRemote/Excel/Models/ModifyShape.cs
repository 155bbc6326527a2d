using Newtonsoft.Json;

namespace BelreVo.Utilities.Office.OiRemote.Excel.Models
{
    /// <summary>
    /// This class is used to modify the shape and geometry of an Excel shape object.
    /// </summary>
    public class ModifyShape
    {
        /// <summary>
        /// The shape to modify.
        /// </summary>
        [JsonProperty("shape")]
        public ShapeRef Shape { get; set; } = null!;

        /// <summary>
        /// The vertical position (top) of the shape.
        /// </summary>
        [JsonProperty("top", NullValueHandling = NullValueHandling.Ignore)]
        public float? Top { get; set; }

        /// <summary>
        /// The left position (left) of the shape.
        /// </summary>
        [JsonProperty("left", NullValueHandling = NullValueHandling.Ignore)]
        public float? Left { get; set; }

        /// <summary>
        /// The width of the shape.
        /// </summary>
        [JsonProperty("width", NullValueHandling = NullValueHandling.Ignore)]
        public float? Width { get; set; }

        /// <summary>
        /// The height of the shape.
        /// </summary>
        [JsonProperty("height", NullValueHandling = NullValueHandling.Ignore)]
        public float? Height { get; set; }
    }
}
