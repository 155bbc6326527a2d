using System.Collections.Generic;
using BelreVo.OiRemote.PrimitiveHandlers.Services.Converters;
using Newtonsoft.Json;

namespace BelreVo.OiRemote.PrimitiveHandlers.Models.Presentation
{
    /// <summary>
    /// Primitive options for exporting a slide as a base64-encoded .deck file.
    /// </summary>
    public class ExportSlideAsBase64PrimitiveOptions
    {
        /// <summary>
        /// The presentation ref of a presentation that is the source of the exported slide.
        /// </summary>
        public PresentationRef PresentationRef { get; set; }

        /// <summary>
        /// The slide ID of the slide to export from the source presentation.
        /// </summary>
        public string SlideId { get; set; }
    }

    /// <summary>
    /// Primitive options for exporting a presentation as a base64-encoded .deck file.
    /// </summary>
    public class ExportPresentationAsBase64PrimitiveOptions
    {
        /// <summary>
        /// The presentation ref of a presentation to export as a .deck.
        /// </summary>
        public PresentationRef PresentationRef { get; set; }
        
        /// <summary>
        /// The slide IDs to export in the .deck. If not present, then the presentation is entirely exported.
        /// </summary>
        public IList<string> SlideIds { get; set; }
    }

    /// <summary>
    /// Result for getting a slide image as base64.
    /// </summary>
    public class GetSlideImageAsBase64Result
    {
        /// <summary>
        /// The base64 encoded image of the slide.
        /// </summary>
        [JsonProperty("imageBase64")]
        public string ImageBase64 { get; set; }

        /// <summary>
        /// The OpenDoc ID of the slide.
        /// </summary>
        [JsonProperty("slideId")]
        public string SlideId { get; set; }

        /// <summary>
        /// The actual width of the rendered image in pixels.
        /// </summary>
        [JsonProperty("width")]
        public int? Width { get; set; }

        /// <summary>
        /// The actual height of the rendered image in pixels.
        /// </summary>
        [JsonProperty("height")]
        public int? Height { get; set; }
    }

    /// <summary>
    /// Options for getting slide images as base64.
    /// </summary>
    public class GetSlideImagesAsBase64PrimitiveOptions
    {
        /// <summary>
        /// The presentation ref containing the slides.
        /// </summary>
        public PresentationRef PresentationRef { get; set; }

        /// <summary>
        /// Optional list of OpenDoc slide IDs to render. If not specified, all slides are rendered.
        /// </summary>
        public IList<string> SlideIds { get; set; }

        /// <summary>
        /// Optional target width in pixels. If not specified, uses the slide's native width.
        /// </summary>
        public int? Width { get; set; }

        /// <summary>
        /// Optional target height in pixels. If not specified, uses the slide's native height.
        /// </summary>
        public int? Height { get; set; }
    }
}
