using BelreVo.Utilities.Office.Finster.Types;
using Newtonsoft.Json;

namespace BelreVo.OiRemote.PrimitiveHandlers.Models.Presentation
{
    /// <summary>
    /// Represents the options for performing batch PowerPoint operations.
    /// </summary>
    public class PerformBatchPptOperationsOptions
    {
        /// <summary>
        /// The reference of the presentation.
        /// </summary>
        [JsonProperty("presentationRef")]
        public PresentationRef PresentationRef { get; set; }

        /// <summary>
        /// The charts createMethod.
        /// </summary>
        [JsonProperty("createMethod")]
        public ChartCreateMethod? CreateMethod { get; set; }
    }
}
