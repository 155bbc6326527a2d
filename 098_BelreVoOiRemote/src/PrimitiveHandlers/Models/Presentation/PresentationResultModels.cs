using System;
using System.Collections.Generic;
using Newtonsoft.Json;

namespace BelreVo.OiRemote.PrimitiveHandlers.Models.Presentation
{
    /// <summary>
    /// Represents the active presentation context.
    /// </summary>
    public class ActivePresentationContext
    {
        /// <summary>
        /// The presentation context.
        /// </summary>
        [JsonProperty("presentation", NullValueHandling = NullValueHandling.Ignore)]
        public PresentationContext PresentationContext { get; set; } 

        /// <summary>
        /// The slide context.
        /// </summary>
        [JsonProperty("slide", NullValueHandling = NullValueHandling.Ignore)]
        public SlideContext SlideContext { get; set; } 
    }

    /// <summary>
    /// Represents the presentation context.
    /// </summary>
    public class PresentationContext
    {
        /// <summary>
        /// The name of the presentation.
        /// </summary>
        [JsonProperty("name")]
        public string Name { get; set; }

        /// <summary>
        /// The path to the presentation.
        /// </summary>
        [JsonProperty("path")]
        public string Path { get; set; }

        /// <summary>
        /// The full name of the presentation.
        /// </summary>
        [JsonProperty("fullName")]
        public string FullName { get; set; }

        /// <summary>
        /// Whether the presentation is read-only.
        /// </summary>
        [JsonProperty("readOnly")]
        public bool ReadOnly { get; set; }

        /// <summary>
        /// The open presentation ID.
        /// </summary>
        [JsonProperty("openPresentationId")]
        public string OpenPresentationId { get; set; }

        /// <summary>
        /// Whether the presentation has been saved.
        /// </summary>
        [JsonProperty("saved")]
        public bool Saved { get; set; }

        /// <summary>
        /// The creation date of the presentation.
        /// </summary>
        [JsonProperty("creationDate")]
        public DateTime CreationDate { get; set; }

        /// <summary>
        /// The creator ID of the presentation.
        /// </summary>
        [JsonProperty("creatorId")]
        public string CreatorId { get; set; }

        /// <summary>
        /// The tags associated with the presentation.
        /// </summary>
        [JsonProperty("tags")]
        public IReadOnlyDictionary<string, string> Tags { get; set; }
    }

    /// <summary>
    /// Represents the within-deck context for a slide.
    /// </summary>
    public class SlideContext
    {
        /// <summary>
        /// The slide ID.
        /// </summary>
        [JsonProperty("slideId")]
        public string SlideId { get; set; }

        /// <summary>
        /// The slide index (0-indexed).
        /// </summary>
        [JsonProperty("slideIndex")]
        public int SlideIndex { get; set; }

        /// <summary>
        /// The slide number (1-indexed).
        /// </summary>
        [JsonProperty("slideNumber")]
        public int SlideNumber { get; set; }
    }

    /// <summary>
    /// Represents options for deleting slides.
    /// </summary>
    public class DeleteSlidesOptions
    {
        /// <summary>
        /// The presentation reference.
        /// </summary>
        [JsonProperty("presentationRef")]
        public PresentationRef PresentationRef { get; set; }
    }
}
