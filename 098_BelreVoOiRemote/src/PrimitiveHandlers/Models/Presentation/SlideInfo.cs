using System.Collections.Generic;
using Newtonsoft.Json;

namespace BelreVo.OiRemote.PrimitiveHandlers.Models.Presentation
{
    /// <summary>
    /// Number is positional and changes when slides are reordered, while SlideId stays with the
    /// slide. Title, Subtitle, Header and Tags serialize as explicit nulls, so their keys are
    /// always present in the JSON.
    /// </summary>
    public class SlideInfo
    {
        /// <summary>
        /// The PowerPoint internal, unique slide identifier
        /// </summary>
        [JsonProperty("slideId")]
        public string SlideId { get; set; }

        /// <summary>
        /// The 1-based index of the slide in the presentation
        /// </summary>
        [JsonProperty("number")]
        public int Number { get; set; }

        /// <summary>
        /// The text of the slide's title placeholder, or null if absent
        /// </summary>
        [JsonProperty("title", NullValueHandling = NullValueHandling.Include)]
        public string Title { get; set; }

        /// <summary>
        /// The text of the slide's subtitle placeholder, or null if absent
        /// </summary>
        [JsonProperty("subtitle", NullValueHandling = NullValueHandling.Include)]
        public string Subtitle { get; set; }

        /// <summary>
        /// The concatenated header text(s) from the slide's headers/footers, or null if absent
        /// </summary>
        [JsonProperty("header", NullValueHandling = NullValueHandling.Include)]
        public string Header { get; set; }

        /// <summary>
        /// The user-defined key/value tags assigned to the slide, or null if none are present
        /// </summary>
        [JsonProperty("tags", NullValueHandling = NullValueHandling.Include)]
        public Dictionary<string, string> Tags { get; set; }
    }
}
