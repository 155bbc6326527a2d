using DMInterfaces.Pitchbook.Models.PrimitivesApi;
using Newtonsoft.Json;

namespace BelreVo.OiRemote.PrimitiveHandlers.Models.Presentation
{
    /// <summary>
    /// Parameters for the presentation.modifyShape primitive.
    /// All shape properties (Top, Left, Width, Height, Fill, Line, Glow, Shadow)
    /// are optional. Only properties with a non-null value are applied;
    /// null properties are left unchanged on the target shape.
    /// </summary>
    public class ModifyShape
    {
        /// <summary>Identifies the target shape by Id, position, or name within its parent slide.</summary>
        [JsonProperty("shapeRef")]
        public ShapeRef ShapeRef { get; set; }

        /// <summary>Vertical position of the shape's top edge, in points from the slide top.</summary>
        [JsonProperty("top", NullValueHandling = NullValueHandling.Ignore)]
        public float? Top { get; set; }

        /// <summary>Horizontal position of the shape's left edge, in points from the slide left.</summary>
        [JsonProperty("left", NullValueHandling = NullValueHandling.Ignore)]
        public float? Left { get; set; }

        /// <summary>Width of the shape, in points.</summary>
        [JsonProperty("width", NullValueHandling = NullValueHandling.Ignore)]
        public float? Width { get; set; }

        /// <summary>Height of the shape, in points.</summary>
        [JsonProperty("height", NullValueHandling = NullValueHandling.Ignore)]
        public float? Height { get; set; }

        /// <summary>Fill properties to apply. Null properties within this object are not changed.</summary>
        [JsonProperty("fill", NullValueHandling = NullValueHandling.Ignore)]
        public ShapeFillFormat Fill { get; set; }

        /// <summary>Outline (line) properties to apply. Null properties within this object are not changed.</summary>
        [JsonProperty("line", NullValueHandling = NullValueHandling.Ignore)]
        public ShapeLineFormat Line { get; set; }

        /// <summary>Glow effect properties to apply. Null properties within this object are not changed.</summary>
        [JsonProperty("glow", NullValueHandling = NullValueHandling.Ignore)]
        public ShapeGlowFormat Glow { get; set; }

        /// <summary>Shadow effect properties to apply. Null properties within this object are not changed.</summary>
        [JsonProperty("shadow", NullValueHandling = NullValueHandling.Ignore)]
        public ShapeShadowFormat Shadow { get; set; }
    }
}
