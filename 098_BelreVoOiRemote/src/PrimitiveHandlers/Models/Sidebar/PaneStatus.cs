using Newtonsoft.Json;

namespace BelreVo.OiRemote.PrimitiveHandlers.Models.Sidebar
{
    /// <summary>
    /// Represents a Pane Status.
    /// </summary>
    public class PaneStatus
    {
        /// <summary>
        /// Gets or sets a value indicating whether the sidebar is visible.
        /// </summary>
        [JsonProperty("sidebarVisible")]
        public bool SidebarVisible { get; set; }

        /// <summary>
        /// Gets or sets a value indicating whether the pane is selected.
        /// </summary>
        [JsonProperty("paneSelected")]
        public bool PaneSelected { get; set; }

        /// <summary>
        /// Gets or sets a value indicating whether the pane is active.
        /// </summary>
        [JsonProperty("paneActive")]
        public bool PaneActive { get; set; }

        /// <summary>
        /// Gets or sets a value indicating whether the pane tab is visible.
        /// </summary>
        [JsonProperty("paneTabVisible")]
        public bool PaneTabVisible { get; set; }

        /// <summary>
        /// Gets or sets a value indicating whether SelectionChanged() events are being broadcast.
        /// </summary>
        [JsonProperty("broadcastSelectionChanged")]
        public bool BroadcastSelectionChanged { get; set; }
    }
}
