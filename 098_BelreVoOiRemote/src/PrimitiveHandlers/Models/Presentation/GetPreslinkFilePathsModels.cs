using System.Collections.Generic;
using BelreVo.OiRemote.PrimitiveHandlers.Interfaces;
using Newtonsoft.Json;

namespace BelreVo.OiRemote.PrimitiveHandlers.Models.Presentation
{
    /// <summary>
    /// Represents the result of getting Preslink file paths.
    /// </summary>
    public class GetPreslinkFilePathsData
    {
        /// <summary>
        /// List of slides with their shapes and file paths.
        /// </summary>
        [JsonProperty("slides")]
        public IList<SlideFilePathEntry> Slides { get; set; }
    }

    /// <summary>
    /// Represents a slide with its shapes' file paths.
    /// </summary>
    public class SlideFilePathEntry
    {
        /// <summary>
        /// The OpenDoc unique ID of the slide.
        /// </summary>
        [JsonProperty("slideId")]
        public string SlideId { get; set; }

        /// <summary>
        /// List of shapes with their file paths.
        /// </summary>
        [JsonProperty("shapes")]
        public IList<ShapeFilePathEntry> Shapes { get; set; }
    }

    /// <summary>
    /// Represents a shape with its Preslink file paths.
    /// </summary>
    public class ShapeFilePathEntry
    {
        /// <summary>
        /// The OpenDoc shape ID.
        /// </summary>
        [JsonProperty("shapeId")]
        public string ShapeId { get; set; }

        /// <summary>
        /// List of Preslink files in the shape with their resolved file paths.
        /// </summary>
        [JsonProperty("files")]
        public IList<PresLinkFilePathEntry> Files { get; set; }
    }

    /// <summary>
    /// Represents a Preslink file with its resolved file path.
    /// </summary>
    public class PresLinkFilePathEntry
    {
        /// <summary>
        /// The file path to the Preslink file in the presentation folder.
        /// </summary>
        [JsonProperty("filePath")]
        public string FilePath { get; set; }
    }

    /// <summary>
    /// Context data placed in exceptions that occur in underlying handling of Preslink file paths.
    /// </summary>
    public class GetPreslinkFilePathsErrorContext
    {
        /// <summary>
        /// Optional slideId (OpenDoc ID) for the slide that was in context when the error occurred.
        /// </summary>
        [JsonProperty("slideId", NullValueHandling = NullValueHandling.Ignore)]
        public string SlideId { get; }

        /// <summary>
        /// Optional shapeId (OpenDoc ID) for the shape that was in context when the error occurred.
        /// </summary>
        [JsonProperty("shapeId", NullValueHandling = NullValueHandling.Ignore)]
        public string ShapeId { get; }

        /// <inheritdoc />
        public GetPreslinkFilePathsErrorContext(string slideId, string shapeId)
        {
            // Either id may be null, and a null field is left out of the JSON, so the page sees
            // only the position that was known when the error occurred.
            SlideId = slideId;
            ShapeId = shapeId;
        }
    }
}
