namespace BelreVo.Platform.Application.ICS.Model
{
    using System;
    using BelreVo.Interop.WelleDor;
    using Newtonsoft.Json;

    /// <summary>
    /// The ICS draw style information.
    /// </summary>
    [JsonObject(MemberSerialization.OptIn)]
    [Serializable]
    public class IcsDrawStyleInfo
    {
        /// <summary>
        /// Gets or sets the draw style.
        /// </summary>
        [JsonProperty("FdsDrawStyle")]
        public DrawStyle DrawStyle { get; set; }

        /// <summary>
        /// Gets or sets the draw style category (type).
        /// </summary>
        [JsonProperty("DrawStyleCategory")]
        public string DrawStyleCategory { get; set; }
    }
}
