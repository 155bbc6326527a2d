/*
 * Adds to the shared shape-section filter a choice of which master shapes to extract, keyed by
 * shape identifier alone.
 */
using System.Collections.Generic;
using System.Linq;

namespace BelreVo.OfficeExtractor.PowerPoint.Core.Filtering
{
    public class MasterShapesFilterOptions : ShapeSectionFilterOptions
    {
        /// <summary>
        /// Shapes to extract.
        /// </summary>
        public IList<OfficeExtractorMasterShapeRef> IncludeRefs { get; set; }
            
        public bool ShouldExtractShape(string shapeId)
        {
            if (!Include.GetValueOrDefault(true)) return false;

            // A null list selects every shape; an empty list selects none.
            return IncludeRefs == null || IncludeRefs.Any(r => r.Matches(shapeId));
        }
    }
}
