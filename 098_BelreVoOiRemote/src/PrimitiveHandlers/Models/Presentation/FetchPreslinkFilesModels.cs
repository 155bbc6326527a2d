using System.Collections.Generic;
using BelreVo.OiRemote.PrimitiveHandlers.Interfaces;
using Newtonsoft.Json;

namespace BelreVo.OiRemote.PrimitiveHandlers.Models.Presentation
{
    /// <summary>
    /// Represents the result of fetching Preslink files.
    /// </summary>
    public class FetchPreslinkFilesData
    {
        /// <summary>
        /// The presentation entry.
        /// </summary>
        [JsonProperty("presentation")]
        public PresentationEntry Presentation { get; set; }

        /// <summary>
        /// List of unique linked files.
        /// </summary>
        [JsonProperty("linkedFiles")]
        public IList<LinkedFileEntry> LinkedFiles { get; set; }

        /// <summary>
        /// List of slides with their shapes.
        /// </summary>
        [JsonProperty("slides")]
        public IList<SlideEntry> Slides { get; set; }
    }

    /// <summary>
    /// Represents a presentation entry with its Base64-encoded ZIP file.
    /// </summary>
    public class PresentationEntry
    {
        /// <summary>
        /// The presentation ID.
        /// </summary>
        [JsonProperty("presentationId")]
        public string PresentationId { get; set; }

        /// <summary>
        /// Base64-encoded string of the entire presentation folder ZIP file.
        /// </summary>
        [JsonProperty("zipBase64")]
        public string ZipBase64 { get; set; }

        /// <summary>
        /// The relative file name within the presentation folder (e.g., "abc123/Preslink/PRS40.html").
        /// </summary>
        [JsonProperty("fileName")]
        public string FileName { get; set; }
    }

    /// <summary>
    /// Represents a unique linked file with its Base64-encoded ZIP file.
    /// </summary>
    public class LinkedFileEntry
    {
        /// <summary>
        /// The unique key used to identify this linked file.
        /// </summary>
        [JsonProperty("linkKey")]
        public string LinkKey { get; set; }

        /// <summary>
        /// Base64-encoded string of the entire linked file folder ZIP file.
        /// </summary>
        [JsonProperty("zipBase64")]
        public string ZipBase64 { get; set; }

        /// <summary>
        /// The relative file name within the presentation folder (e.g., "abc123/Linked/xyz789/Source/file.pbx").
        /// </summary>
        [JsonProperty("fileName")]
        public string FileName { get; set; }
    }

    /// <summary>
    /// Represents a slide.
    /// </summary>
    public class SlideEntry
    {
        /// <summary>
        /// The OpenDoc unique ID of the slide.
        /// </summary>
        [JsonProperty("slideId")]
        public string SlideId { get; set; }

        /// <summary>
        /// List of shapes with their linked files.
        /// </summary>
        [JsonProperty("shapes")]
        public IList<ShapeEntry> Shapes { get; set; }
    }

    /// <summary>
    /// Represents a shape with Preslink.
    /// </summary>
    public class ShapeEntry
    {
        /// <summary>
        /// The OpenDoc shape ID.
        /// </summary>
        [JsonProperty("shapeId")]
        public string ShapeId { get; set; }

        /// <summary>
        /// List of Link objects in the shape that are broken as Preslink.
        /// </summary>
        [JsonProperty("linkKeys")]
        public IList<string> LinkKeys { get; set; }
    }

    /// <summary>
    /// Context data placed in exceptions that occur in underlying handling of Preslink files.
    /// </summary>
    public class FetchPreslinkFilesErrorContext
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
        public FetchPreslinkFilesErrorContext(string slideId, string shapeId)
        {
            // Either id may be null when the failure happened outside a slide or shape. The null
            // field is then left out of the JSON.
            SlideId = slideId;
            ShapeId = shapeId;
        }
    }

    /// <summary>
    /// Options for fetching Preslink files.
    /// </summary>
    public class FetchPreslinkFilesOptions
    {
        /// <summary>
        /// Gets or sets a value indicating whether to include the presentation file. Default is true.
        /// </summary>
        [JsonProperty("includePptFile")]
        public bool IncludePptFile { get; set; } = true;
    }
}
