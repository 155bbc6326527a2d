using Microsoft.Office.Interop.PowerPoint;
using System.Collections.Generic;

namespace BelreVo.Utilities.Office.OiRemote.Interfaces
{
    /// <summary>
    /// Ability to add/get/update tags for PowerPoint presentations
    /// </summary>
    public interface IPresentationTagger
    {
        /// <summary>
        /// Add tags keys and values to the open presentation
        /// </summary>
        /// <param name="presentation">if provided, will use this presentation when adding the tags</param>
        /// <param name="tags">dictionary of key/value pairs to add to the presentation</param>
        void AddPresentationTags(Presentation presentation, IReadOnlyDictionary<string, string> tags);

        /// <summary>
        /// Returns a dictionary of tags on the presentation
        /// </summary>
        /// <param name="presentation">presentation to return the tags from</param>
        IReadOnlyDictionary<string, string> GetPresentationTags(Presentation presentation);
    }
}
