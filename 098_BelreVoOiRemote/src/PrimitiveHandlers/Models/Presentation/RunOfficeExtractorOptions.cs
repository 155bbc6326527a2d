using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Querying.Queries;
using BelreVo.OiRemote.PrimitiveHandlers.Models.Presentation.OfficeExtractor;
using Newtonsoft.Json;

namespace BelreVo.OiRemote.PrimitiveHandlers.Models.Presentation
{
    /// <summary>
    /// Represents the Office Extractor options.
    /// </summary>
    public class RunOfficeExtractorOptions
    {
        /// <summary>
        /// The filters of the Office Extractor.
        /// </summary>
        public FiltersDto Filters { get; set; }

        /// <summary>
        /// The reference of the presentation.
        /// </summary>
        [JsonProperty("presentationRef")]
        public PresentationRef PresentationRef { get; set; }
    }

    /// <summary>
    /// Represents the alternative Office Extractor options.
    /// </summary>
    public class RunOfficeExtractorOptions2
    {
        /// <summary>
        /// The query of the Office Extractor.
        /// </summary>
        public PresentationQuery Query { get; set; }

        /// <summary>
        /// The reference of the presentation.
        /// </summary>
        [JsonProperty("presentationRef")]
        public PresentationRef PresentationRef { get; set; }
    }
}
