using System;

namespace BelreVo.TemplateLibrary
{
    /*
     * Store the template (or repo) metadata. Not the content. We use this so we can detect changes of content,
     * the presencen of a workbook, etc.
     */
    internal class TemplateMetadata
    {
        // Constructor
        public TemplateMetadata(string etag, bool refreshOnOpen, DateTime newUntil)
        {
            // Etag is compared with the locally computed MD5 to decide whether the cached file
            // must be fetched again.
            Etag = etag;
            RefreshOnOpen = refreshOnOpen;
            NewUntil = newUntil;
        }

        public string Etag { get; private set; }
        /// <summary>
        /// NewUntil at DateTime.MinValue means there is no date to show.
        /// </summary>
        public DateTime NewUntil { get; private set; } // To be displayed if not min value
        public bool RefreshOnOpen { get; private set; }    // Should the template be refreshed on opening
    }
}
