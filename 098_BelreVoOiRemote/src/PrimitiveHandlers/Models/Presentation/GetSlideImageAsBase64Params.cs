using Newtonsoft.Json;

namespace BelreVo.OiRemote.PrimitiveHandlers.Models.Presentation
{
    /// <summary>
    /// Parameters for the presentation.experimental.getSlideImageAsBase64 primitive.
    /// </summary>
    /// <remarks>
    /// Exports a single PPT slide at the specified dimensions as PNG (base64-encoded).
    /// All primitives return camelCase keys e.g. <c>imageBase64</c>, <c>slideId</c>, <c>width</c>, <c>height</c>.
    /// </remarks>
    public class GetSlideImageAsBase64Params
    {
        /// <summary>
        /// Identifier of the slide to export.
        /// Use presentation.getSlidesInfo to obtain slide IDs.
        /// Required — slideId identifies which slide to export.
        /// </summary>
        [JsonProperty("slideId")]
        public string SlideId { get; set; }

        /// <summary>
        /// Width in pixels for the exported image. Non-negative integer value.
        /// </summary>
        [JsonProperty("width")]
        public int? Width { get; set; }

        /// <summary>
        /// Height in pixels for the exported image. Non-negative integer value.
        /// </summary>
        [JsonProperty("height")]
        public int? Height { get; set; }
    }
}
