using Newtonsoft.Json;

namespace BelreVo.OiRemote.PrimitiveHandlers.Models.Presentation
{
    /// <summary>
    /// Represents options for ending the undo record
    /// </summary>
    public class EndUndoOptions
    {
        /// <summary>
        /// The reference of the presentation.
        /// </summary>
        [JsonProperty("presentationRef")]
        public PresentationRef PresentationRef { get; set; }
    }
}
