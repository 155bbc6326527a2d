/*
 * Selects slide shapes by slide and shape identifier and can name child shapes to extract beneath
 * a selected parent.
 */
using System.Collections.Generic;
using System.Linq;

namespace BelreVo.OfficeExtractor.PowerPoint.Core.Filtering
{
    public class ShapesFilterOptions : ShapeSectionFilterOptions
    {
        /// <summary>
        /// Shapes to extract.
        /// </summary>
        public IList<OfficeExtractorShapeRef> IncludeRefs { get; set; }

        public bool ShouldExtractShape(string slideId, string shapeId)
        {
            if (!Include.GetValueOrDefault(true)) return false;

            // A null list selects every shape; an empty list selects none.
            return IncludeRefs == null || IncludeRefs.Any(r => r.Matches(slideId, shapeId));
        }

        /// <summary>
        /// Returns the first matching reference's non-empty child list, skipping matches whose
        /// lists are null or empty; otherwise returns null. Include is not consulted.
        /// </summary>
        public override ICollection<string> GetChildShapeIds(string parentSlideId, string parentShapeId)
        {
            if (parentSlideId == null || parentShapeId == null || IncludeRefs == null)
            {
                return null;
            }

            foreach (var r in IncludeRefs)
            {
                if (r.Matches(parentSlideId, parentShapeId))
                {
                    if (r.ChildShapeIds?.Count > 0)
                    {
                        return r.ChildShapeIds;
                    }
                }
            }

            return null;
        }
    }
}
