using System.Collections.Generic;

namespace BelreVo.TaskPane.Panes.OutlookMain.Models
{
    /// <summary>
    /// The selected item's HTML as the page receives it (JSON): its text, the tags of the images
    /// kept in the cache, and the cache's id (to fetch an image or delete the cache).
    /// </summary>
    public class HtmlContent
    {
        public string Text { get; set; }
        public List<string> PositionTags { get; set; }
        public string CacheID { get; set; }
    }
}
