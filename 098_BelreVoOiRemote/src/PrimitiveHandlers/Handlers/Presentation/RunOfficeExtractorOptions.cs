namespace BelreVo.OiRemote.PrimitiveHandlers.Handlers.Presentation
{
    using Models.Presentation;
    using Models.Presentation.OfficeExtractor;
    using Newtonsoft.Json;

    /// <summary>
    /// Object serialized from JSON that has been sent from TypeScript to define the options when running the
    /// Office Extractor.
    /// </summary>
    public class RunOfficeExtractorOptions
    {
        /// <summary>
        /// Gets or sets the filters describing which filters are to be turned on or off.
        /// </summary>
        public FiltersDto Filters { get; set; }

        /// <summary>
        /// Gets or sets the presentation reference describing the file or memory location of the
        /// presentation that is being extracted.
        /// </summary>
        [JsonProperty("presentationRef")]
        public PresentationRef PresentationRef { get; set; }
    }
}
