using System.Collections.Generic;
using Newtonsoft.Json;
using BelreVo.OiRemote.PrimitiveHandlers.Services.Converters;

namespace BelreVo.OiRemote.PrimitiveHandlers.Models
{
    /// <summary>
    /// Represents a PowerPoint shape with properties.
    /// </summary>
    public class PowerPointShapeModel
    {
        /// <summary>
        /// The slide ID (OpenDoc ID) where the shape is located.
        /// </summary>
        public string SlideId { get; set; }

        /// <summary>
        /// The shape ID.
        /// </summary>
        public string Id { get; set; }

        /// <summary>
        /// The shape name.
        /// </summary>
        public string Name { get; set; }

        /// <summary>
        /// The top position of the shape in points.
        /// </summary>
        public float Top { get; set; }

        /// <summary>
        /// The left position of the shape in points.
        /// </summary>
        public float Left { get; set; }

        /// <summary>
        /// The width of the shape in points.
        /// </summary>
        public float Width { get; set; }

        /// <summary>
        /// The height of the shape in points.
        /// </summary>
        public float Height { get; set; }

        /// <summary>
        /// The tags of the shape as key-value pairs.
        /// </summary>
        [JsonProperty("tags")]
        [JsonConverter(typeof(PreserveDictionaryKeyCaseConverter))]
        public IDictionary<string, string> Tags { get; set; }
    }
}
