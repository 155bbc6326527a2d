using Newtonsoft.Json;

namespace BelreVo.OiRemote.PrimitiveHandlers.Models.Presentation
{
    /// <summary>
    /// Represents the options for inserting slides from a base64 deck.
    /// </summary>
    public class InsertSlidesFromBase64PrimitiveOptions
    {
        /// <summary>
        /// The target slide ID. If present, the slides will be inserted after this slide.
        /// </summary>
        public string TargetSlideId { get; set; }

        /// <summary>
        /// The reference of the target presentation.
        /// </summary>
        [JsonProperty("presentationRef")]
        public PresentationRef PresentationRef { get; set; }
    }

    /// <summary>
    /// Represents the result of opening a presentation from a base64 string.
    /// </summary>
    public class OpenPresentationFromBase64Result
    {
        /// <summary>
        /// The OpenDoc ID of the presentation.
        /// </summary>
        [JsonProperty("openPresentationId")]
        public string OpenPresentationId { get; set; }

        /// <summary>
        /// The full name of the presentation.
        /// </summary>
        [JsonProperty("fullName")]
        public string FullName { get; set; }

        /// <summary>
        /// The name of the presentation.
        /// </summary>
        [JsonProperty("name")]
        public string Name => FullName;
    }
}
