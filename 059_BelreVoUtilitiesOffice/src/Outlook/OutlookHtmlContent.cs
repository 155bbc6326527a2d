namespace BelreVo.Utilities.Office.Outlook
{
    /// <summary>
    /// Class used to send HTML text and it's cache to the bridge
    /// </summary>
    public class OutlookHtmlContent
    {
        /// <summary>
        /// The original HTML Text
        /// </summary>
        public string Text { get; set; }

        /// <summary>
        /// Identifier of the cache entry that goes with Text; nothing here ties it to Cache.
        /// </summary>
        public string CacheID { get; set; }

        /// <summary>
        /// File and folder locations for the cached content; may be left null when no cache exists.
        /// </summary>
        public OutlookHtmlCache Cache { get; set; }
    }

    /// <summary>
    /// Class to store the filepath and folder path for respective cache
    /// </summary>
    public class OutlookHtmlCache
    {
        /// <summary>
        /// File path for cache file
        /// </summary>
        public string FilePath { get; set; }

        /// <summary>
        /// Folder Path of the cache folder
        /// </summary>
        public string FolderPath { get; set; }

        /// <summary>
        /// This variable is used to store cid to image path for CSS background images
        /// </summary>
        public System.Collections.Generic.Dictionary<string, string> MatchingTagImagePath { get; set; }
    }
}
