/*
 * Adds to the shared shape-section filter a choice of which layout shapes to extract, keyed by
 * layout name and shape identifier.
 */
using System.Collections.Generic;
using System.Linq;

namespace BelreVo.OfficeExtractor.PowerPoint.Core.Filtering
{
    public class LayoutShapesFilterOptions : ShapeSectionFilterOptions
    {
        /// <summary>
        /// Shapes to extract.
        /// </summary>
        public IList<OfficeExtractorLayoutShapeRef> IncludeRefs { get; set; }
            
        public bool ShouldExtractShape(string layoutName, string shapeId)
        {
            if (!Include.GetValueOrDefault(true)) return false;

            // A null list selects every shape; an empty list selects none.
            return IncludeRefs == null || IncludeRefs.Any(r => r.Matches(layoutName, shapeId));
        }
    }
}
