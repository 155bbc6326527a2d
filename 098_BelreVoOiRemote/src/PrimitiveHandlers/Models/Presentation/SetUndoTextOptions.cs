using Newtonsoft.Json;

namespace BelreVo.OiRemote.PrimitiveHandlers.Models.Presentation
{
    /// <summary>
    /// Represents options for setting the undo text
    /// </summary>
    public class SetUndoTextOptions
    {
        /// <summary>
        /// The reference of the presentation.
        /// </summary>
        [JsonProperty("presentationRef")]
        public PresentationRef PresentationRef { get; set; }
    }
}
