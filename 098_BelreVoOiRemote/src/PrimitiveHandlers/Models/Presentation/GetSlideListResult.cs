using System.Collections.Generic;
using Newtonsoft.Json;

namespace BelreVo.OiRemote.PrimitiveHandlers.Models.Presentation
{
    /// <summary>
    /// Slides starts as an empty list, so a result with no slides serializes as an empty array, not
    /// null.
    /// </summary>
    public class GetSlideListResult
    {
        /// <summary>
        /// An ordered list of metadata for each slide in the target presentation.
        /// </summary>
        [JsonProperty("slides")]
        public List<SlideInfo> Slides { get; set; } = new List<SlideInfo>();
    }
}
