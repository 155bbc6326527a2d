using Newtonsoft.Json;

namespace BelreVo.OiRemote.PrimitiveHandlers.Models.Presentation
{
    /// <summary>
    /// Represents the options for adding an image to a slide.
    /// </summary>
    public class AddImageOptions
    {
        /// <summary>
        /// The target slide ID of the slide the image is added to.
        /// </summary>
        public string TargetSlideId { get; set; }

        /// <summary>
        /// The left position of the image. Page Layout Points.
        /// </summary>
        public float? Left { get; set; }

        /// <summary>
        /// The top position of the image. Page Layout Points.
        /// </summary>
        public float? Top { get; set; }

        /// <summary>
        /// The width of the image. Page Layout Points.
        /// </summary>
        public float? Width { get; set; }

        /// <summary>
        /// The height of the image. Page Layout Points.
        /// </summary>
        public float? Height { get; set; }

        /// <summary>
        /// Flag to indicate whether to select the image after adding it.
        /// </summary>
        public bool ShouldSelectImage { get; set; }

        /// <summary>
        /// The reference of the presentation.
        /// </summary>
        [JsonProperty("presentationRef")]
        public PresentationRef PresentationRef { get; set; }

        /// <summary>
        /// The flag to indicate whether to maintain the aspect ratio of the image.
        /// </summary>
        public bool? LockAspectRatio { get; set; }
    }
}
