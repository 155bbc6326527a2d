using Microsoft.Office.Interop.PowerPoint;
using System.Collections.Generic;

namespace BelreVo.Utilities.Office.OiRemote.Interfaces
{
    /// <summary>
    /// Ability to add/get/update tags for PowerPoint slides
    /// </summary>
    public interface ISlideTagger
    {
        /// <summary>
        /// Add tags keys and values to the slide
        /// </summary>
        void AddSlideTags(string slideId, IReadOnlyDictionary<string,string> tags, Presentation presentation = null);

        /// <summary>
        /// Returns a dictionary of tags on the slide
        /// </summary>
        /// <param name="slideId">The id of the slide to retrieve tags from</param>
        IReadOnlyDictionary<string, string> GetSlideTags(string slideId);

        /// <summary>
        /// Returns a dictionary of tags on the slide
        /// </summary>
        /// <param name="targetSlide">The slide to retrieve tags from</param>
        IReadOnlyDictionary<string, string> GetSlideTags(Slide targetSlide);
    }
}
