using Microsoft.Office.Interop.PowerPoint;
using System.Collections.Generic;
using DMInterfaces.Pitchbook.Models.PrimitivesApi;

namespace BelreVo.Utilities.Office.OiRemote.Interfaces
{
    /// <summary>
    /// Ability to add/get/update tags for PowerPoint shapes
    /// </summary>
    public interface IShapeTagger
    {
        /// <summary>
        /// Add tags keys and values to the shape
        /// </summary>
        /// <param name="shape">Shape to add the tags to</param>
        /// <param name="tags">dictionary of key/value pairs to add to the shape</param>
        void AddShapeTags(ShapeRef shape, IReadOnlyDictionary<string, string> tags);

        /// <summary>
        /// Returns a string value of tag attached to PowerPoint shape
        /// </summary>
        /// <param name="shapeRef">Shape to retrieve tag value from</param>
        /// <param name="tagName">string of tag to retrieve value from</param>
        string GetTagValue(ShapeRef shapeRef, string tagName);
        /// <summary>
        /// Tags the preslinked component and its title with the given component name and returns
        /// the tagged shapes.
        /// </summary>
        Shape[] AddTagsToPreslinkedComponentAndTitle(ShapeRef shapeRef, string selectedComponentName);
    }
}
