using Newtonsoft.Json;

namespace BelreVo.OiRemote.PrimitiveHandlers.Models.Presentation
{
    /// <summary>
    /// Represents the options for adding a slide to a presentation.
    /// </summary>
    public class AddSlidePrimitiveOptions
    {
        /// <summary>
        /// The target slide ID. If specified, the new slide will be added after this slide.
        /// </summary>
        public string TargetSlideId { get; set; }

        /// <summary>
        /// The name of the slide layout to use.
        /// </summary>
        public string LayoutName { get; set; }

        /// <summary>
        /// The name of the slide master to use.
        /// </summary>
        public string SlideMasterName { get; set; }

        /// <summary>
        /// The reference of the presentation.
        /// </summary>
        public PresentationRef PresentationRef { get; set; }
    }

    /// <summary>
    /// Represents the options for setting the slide layout of a slide.
    /// </summary>
    public class SetSlideLayoutPrimitiveOptions
    {
        /// <summary>
        /// The name of the slide master where the slide layout is stored and where changing the slide layout will look for it.
        /// </summary>
        public string SlideMasterName { get; set; }

        /// <summary>
        /// The reference of the presentation.
        /// </summary>
        public PresentationRef PresentationRef { get; set; }
    }

    /// <summary>
    /// Represents the result of adding a slide.
    /// </summary>
    public class AddSlidePrimitiveResult
    {
        /// <summary>
        /// The ID of the newly added slide.
        /// </summary>
        [JsonProperty("slideId")]
        public string SlideId { get; }

        /// <summary>
        /// Initializes <see cref="AddSlidePrimitiveResult"/>.
        /// </summary>
        public AddSlidePrimitiveResult(string slideId)
        {
            // No null check is made here. A null id is serialized as "slideId": null because the
            // property carries no NullValueHandling setting.
            SlideId = slideId;
        }
    }

    /// <summary>
    /// Represents the options for adding tags to a presentation.
    /// </summary>
    public class AddTagsOptions
    {
        /// <summary>
        /// The reference of the presentation.
        /// </summary>
        [JsonProperty("presentationRef")]
        public PresentationRef PresentationRef { get; set; }
    }

    /// <summary>
    /// Represents the result of adding a presentation.
    /// </summary>
    public class AddPresentationResult
    {
        /// <summary>
        /// The OpenDoc presentation id.
        /// </summary>
        [JsonProperty("openPresentationId")]
        public string OpenPresentationId { get; set; }

        /// <summary>
        /// The full name of the presentation.
        /// </summary>
        [JsonProperty("fullName")]
        public string FullName { get; set; }

        /// <summary>
        /// The name of the presentation (alias for FullName).
        /// </summary>
        [JsonProperty("name")]
        public string Name => FullName;
    }
}
